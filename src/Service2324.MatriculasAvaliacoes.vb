' Builds the enrolment and grade tables for the export year held in SharedVars, all read from the
' basic-education database. GetMatriculasBasico loads the enrolments of students assigned to
' AppItem.Basica and fills in each row's evaluation key from a second query. It then applies the
' annulment rules: annulments dated before SharedVars.DataFinalPeriodoParaMT are dropped, and
' later ones replace the student's active rows. GetAvaliacoes and GetAvaliacoesDomestico return
' per-line grades for three periods, joined to the subject export mapping, selected by enrolment
' ids or by student ids respectively. GetAverbamentoDomestico turns each student's transition text
' into an integer code. SharedVars must be filled before any of these are called.
Imports InovarDal
Imports InovarMais.Core.SystemExt
Imports InovarServices.WCF
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports InovarMais.Core.SQL
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.Collections

Partial Public Class Service2324

    Public Function GetMatriculasBasico() As DataTable
        ' Lower bound of the enrolment-date window: June 1 of the export year. The upper bound is
        ' SharedVars.DataExportacao, and both are passed as parameters below.
        Dim dataInicioParaFiltro As Date = New Date(SharedVars.AnoExportar, 6, 1)

        ' Keys of the student-to-application map whose value is AppItem.Basica; these become the
        ' student IN list in the main query.
        Dim lIdAluno = SharedVars.alunosPorAplicacao.Where(Function(x) x.Value = InovarMais.Core.Shared.AppItem.Basica).Select(Function(f) f.Key).ToList()

        ' With no Basica students, -1 is added so the generated "IN (...)" clause is never empty
        ' and the SQL stays valid.
        If Not lIdAluno.Any Then
            lIdAluno.Add(-1)
        End If

        ' Turma is joined to Matricula so each enrolment carries its class's school (Fk_Escola)
        ' and can be filtered by AnoLectivo. The literal "0 AS Fk_AvaliacaoMatricula" reserves a
        ' column that the loop below fills from M_AvaliacaoMatriculaTurma.
        Dim sql = InovarDal.DALENSINOBASICO.DB.Select("DISTINCT " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula _
                                                      , DALENSINOBASICO.Matricula.Columns.Fk_Aluno _
                                                      , DALENSINOBASICO.Matricula.Columns.DataMatricula _
                                                      , DALENSINOBASICO.Matricula.Columns.Fk_Nivel _
                                                      , DALENSINOBASICO.Matricula.Columns.EscalaoAbonoFamilia _
                                                      , DALENSINOBASICO.Matricula.Columns.Fk_EncarregadoEducacao _
                                                      , DALENSINOBASICO.Turma.Columns.Fk_Escola _
                                                      , DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula _
                                                      , DALENSINOBASICO.Matricula.Columns.DataMatricula _
                                                      , DALENSINOBASICO.Matricula.Columns.DataSituacaoDaMatricula _
                                                      , DALENSINOBASICO.Matricula.Columns.TrabalhadorEstudante _
                                                      , DALENSINOBASICO.Matricula.Columns.AlunoComNEE _
                                                      , DALENSINOBASICO.Matricula.Columns.CurriculoAlternativo _
                                                      , DALENSINOBASICO.Matricula.Columns.Cei _
                                                      , DALENSINOBASICO.Matricula.Columns.EscalaoAse _
                                                      , DALENSINOBASICO.Matricula.Columns.Aec _
                                                      , DALENSINOBASICO.Matricula.Columns.ReduzTurma _
                                                      , DALENSINOBASICO.Matricula.Fk_TurmaColumn.QualifiedName _
                                                      , DALENSINOBASICO.Matricula.Columns.TemComputador _
                                                      , DALENSINOBASICO.Matricula.Columns.TemInternet _
                                                      , DALENSINOBASICO.Matricula.Columns.DataConclusaoPIEF _
                                                      , DALENSINOBASICO.Matricula.Columns.TransitaExtenso _
                                                      , "0 AS " & DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula _
                                                      , DALENSINOBASICO.Matricula.Columns.IDMatriculaMISI _
                                                      ).From(DALENSINOBASICO.Turma.Schema) _
                                                       .InnerJoin(DALENSINOBASICO.Matricula.Fk_TurmaColumn, DALENSINOBASICO.Turma.Pk_TurmaColumn).BuildSqlStatement()

        ' Filters: the export year, enrolment situations other than 8 and 9, an enrolment date
        ' between the two date parameters, export flag set, and the Basica student list. Ordering
        ' is by student, then by situation code descending.
        sql &= "WHERE (" & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @AnoExportar)" &
            " AND (" & DALENSINOBASICO.Tables.Matricula & "." & DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " NOT IN (8, 9))" &
            " AND (" & New InovarServices.GLOBAL_.UtilService().SQLIsBetweenParam(DALENSINOBASICO.Matricula.DataMatriculaColumn.QualifiedName, "dataInicioParaFiltro", "DataExportacao") & ")" &
            " AND (" & DALENSINOBASICO.Matricula.Columns.ExportaAlunoMISI & " <> 0)" &
            " AND (" & DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " IN (" & lIdAluno.ToCsv() & ")) ORDER BY " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno & ", " & DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " DESC"

        ' The parameter names must match the @AnoExportar, dataInicioParaFiltro and DataExportacao
        ' placeholders written into the SQL above. Both dates are truncated with .Date.
        Dim result As DataTable = Q(BdItem.DALENSINOBASICO, sql, Parameter(Of Integer)("AnoExportar", SharedVars.AnoExportar),
                                   Parameter(Of Date)("dataInicioParaFiltro", dataInicioParaFiltro.Date),
                                   Parameter(Of Date)("DataExportacao", SharedVars.DataExportacao.Date))

        ' Called with False before any result row is edited; the loop below and the annulment
        ' handling both write into result columns.
        result.ColumnsAsReadOnly(False)

        ' Adicionar as avaliações dos módulos
        sql = "select A.* from M_Turma join M_Matricula on PK_Turma = FK_Turma join M_AvaliacaoMatriculaTurma A on PK_Turma = a.FK_Turma and PK_Matricula = A.FK_Matricula where AnoLectivo = @AnoExportar"
        ' All evaluation-per-class rows for the export year come back in one query and are matched
        ' in memory per row, so no query runs per enrolment.
        Dim dtTempAvalMat As DataTable = Q(BdItem.DALENSINOBASICO, sql, Parameter(Of Integer)("AnoExportar", SharedVars.AnoExportar))

        ' Adiciona a avalaçãoMatricula da tabela M_AvaliacaoMatriculaTurma
        ' ao campo FK_AvalicaoMatricula do resultado principal
        For Each dRow As DataRow In result.Rows
            ' Missing keys default to 0 through Try. The pair (enrolment, class) is the lookup key
            ' into dtTempAvalMat.
            Dim pkMatricula As Integer = dRow.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)
            Dim fkTurma As Integer = dRow.Try(DALENSINOBASICO.Matricula.Columns.Fk_Turma, 0)
            ' vai buscar o pk a tabela temporário de avalições por matrícula
            Dim dRowAvaliacaoMatricula() As DataRow = dtTempAvalMat.Select(DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_Matricula & " = " & pkMatricula & " AND " & DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_Turma & " = " & fkTurma)
            ' A non-zero Length counts as True. Only the first matching row is used. With no
            ' match, the row keeps the placeholder 0 from the main query.
            If dRowAvaliacaoMatricula.Length Then
                Dim pk As Int32 = dRowAvaliacaoMatricula.First.Try(DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula, 0)
                dRow(DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula) = pk
            End If
        Next

        ' GRAVAR AS ALTERAÇÕES FEITAS ANTES DE REMOVER AS SITUAÇÕES INDEVIDAS
        result.AcceptChanges()

        result.UnNullify() ' not null columns

        ' Annulled enrolments are picked after the evaluation keys are filled, so rows that are
        ' reactivated later keep their key.
        Dim drAnulados As DataRow() = result.Select(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " = " & SituacaoMatricula.Anulada)

        ' Three lists drive the later steps: enrolments to delete, students whose active rows must
        ' go, and annulled enrolments to turn back into active ones.
        Dim lMatriculasAremover As New List(Of Integer)
        Dim lIdAlunoDesconsiderarOutrasMatriculas As New List(Of Integer)
        Dim anuladosComEstadoPosterior As New List(Of Integer)

        ' identificar matriculas anuladas a remover
        For Each dRow As DataRow In drAnulados
            Dim pkMatricula As Integer = dRow.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)
            Dim fkAluno As Integer = dRow.Try(DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)

            ' An annulment with no situation date defaults to January 1, 1900. It therefore lands
            ' in the removal branch unless the cutoff is earlier still.
            Dim dateSituacaoMatricula As Date = dRow.Try(DALENSINOBASICO.Matricula.Columns.DataSituacaoDaMatricula, New Date(1900, 1, 1))
            ' The comparison is strict. An annulment dated one day before DataFinalPeriodoParaMT
            ' is removed, while one dated on the cutoff day or later is kept and its student
            ' recorded.
            If dateSituacaoMatricula < SharedVars.DataFinalPeriodoParaMT Then
                lMatriculasAremover.Add(pkMatricula)
            Else
                anuladosComEstadoPosterior.Add(pkMatricula)
                lIdAlunoDesconsiderarOutrasMatriculas.Add(fkAluno)
            End If
        Next

        ' The Activa rows of students with a late annulment are selected. This must run before the
        ' reactivation step; otherwise the reactivated rows, now Activa, would be selected and
        ' removed too.
        Dim drDesconsiderarOutrasMatriculas As DataRow() = result.Select(DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " IN (-1, " & lIdAlunoDesconsiderarOutrasMatriculas.ToCsv() & ") AND " & DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " = " & SituacaoMatricula.Activa)

        For Each dRow As DataRow In drDesconsiderarOutrasMatriculas
            ' The loop walks the array returned by Select, not result.Rows, so removing rows does
            ' not disturb the enumeration.
            result.Rows.Remove(dRow)
        Next

        ' Re-selects the late-annulled rows by enrolment key from the table as it stands after the
        ' removals.
        Dim drsAnulados As DataRow() = result.Select(DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " IN (-1, " & anuladosComEstadoPosterior.ToCsv() & ")")

        For Each dRow As DataRow In drsAnulados
            ' The late-annulled enrolment takes the place of the student's removed active rows. It
            ' is reported as Activa, and its situation date is cleared.
            dRow(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula) = SituacaoMatricula.Activa
            dRow(DALENSINOBASICO.Matricula.Columns.DataSituacaoDaMatricula) = DBNull.Value
        Next

        ' The drAnulados variable is reused, now holding only the rows annulled before the cutoff.
        drAnulados = result.Select(DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " IN (-1, " & lMatriculasAremover.ToCsv() & ")")

        For Each dRow As DataRow In drAnulados
            result.Rows.Remove(dRow)
        Next

        ' Runs again because the reactivation step wrote DBNull into DataSituacaoDaMatricula after
        ' the first call.
        result.UnNullify()

        Return result
    End Function

    Private Function GetMatriculasProfissional()

        Return Nothing

    End Function

    Private Function GetMatriculasEFA()

        Return Nothing

    End Function
    Private Function GetMatriculasRecorrente()

        Return Nothing

    End Function

    ''' <summary>
    ''' The join chain runs Matricula → LinhaMatricula → LinhaMatriculaNota (left join, so lines
    ''' without grades keep null notes) → OfertaTurno → OfertaCurricular → Turma. TurmaPrincipal is
    ''' the enrolment's own class, and Pk_Turma is the class of the curricular offer. There is no
    ''' year filter here; the enrolment ids alone decide the scope.
    ''' </summary>
    Private Function GetAvaliacoes(lIdMatricula As IEnumerable(Of Integer)) As DataTable
        Dim strSql As String = InovarDal.DALENSINOBASICO.DB.Select("DISTINCT " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula _
                                                      , DALENSINOBASICO.Matricula.Columns.Fk_Aluno _
                                                      , DALENSINOBASICO.Matricula.Fk_TurmaColumn.QualifiedName & " AS TurmaPrincipal" _
                                                      , DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI _
                                                      , DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI _
                                                      , DALENSINOBASICO.Turma.Columns.Pk_Turma _
                                                      , DALENSINOBASICO.Turma.Columns.Designacao _
                                                      , DALENSINOBASICO.Turma.Columns.Fk_Ano _
                                                      , DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula _
                                                      , DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota1P _
                                                      , DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota2P _
                                                      , DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota3P _
                                                      , DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina _
                                                      ).From(DALENSINOBASICO.Matricula.Schema) _
            .InnerJoin(DALENSINOBASICO.LinhaMatricula.Fk_MatriculaColumn, DALENSINOBASICO.Matricula.Pk_MatriculaColumn) _
            .LeftOuterJoin(DALENSINOBASICO.LinhaMatriculaNota.Fk_LinhaMatriculaColumn, DALENSINOBASICO.LinhaMatricula.Pk_LinhaMatriculaColumn) _
            .InnerJoin(DALENSINOBASICO.OfertaTurno.Pk_OfertaTurnoColumn, DALENSINOBASICO.LinhaMatricula.Fk_OfertaTurnoColumn) _
            .InnerJoin(DALENSINOBASICO.OfertaCurricular.Pk_OfertaCurricularColumn, DALENSINOBASICO.OfertaTurno.Fk_OfertaCurricularColumn) _
            .InnerJoin(DALENSINOBASICO.Turma.Pk_TurmaColumn, DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn) _
                                                      .BuildSqlStatement()
        ' Together with the "is null" condition in WHERE, this left join keeps only enrolment
        ' lines that have no LinhaCompCurricular row.
        strSql += " left outer join " & DALENSINOBASICO.Tables.LinhaCompCurricular & " on " & DALENSINOBASICO.LinhaMatricula.Pk_LinhaMatriculaColumn.QualifiedName & " = " & DALENSINOBASICO.LinhaCompCurricular.Fk_LinhaMatriculaColumn.QualifiedName

        ' The subject export mapping must match both the offer's curricular matrix and the class.
        ' Only mappings with a null or 0 level and AppItem Basica are accepted.
        strSql += " Join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI & " ON " & DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName & " and " & DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName & " and " & "isnull(" & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_NivelColumn.QualifiedName & ", 0) = 0  and " & DALENSINOBASICO.DisciplinaTurmaMISI.AppItemColumn.QualifiedName & " = " & InovarMais.Core.Shared.AppItem.Basica & " "
        ' The per-student mapping parameter is optional, so ParametroDisciplina stays null when
        ' the enrolment has no row for that mapping.
        strSql += " left join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISIAluno & " ON " & DALENSINOBASICO.DisciplinaTurmaMISI.Pk_DisciplinaTurmaMISIColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_DisciplinaTurmaMISIColumn.QualifiedName & " and " & DALENSINOBASICO.Matricula.Pk_MatriculaColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_MatriculaColumn.QualifiedName

        ' Keeps only lines that meet all of these: the enrolment is in the given list, both export
        ' flags are set, the line is not flagged MelhoriaSecundario, its situation is neither
        ' Anulada nor PreInscrição, and it has no LinhaCompCurricular row.
        strSql += " Where " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula _
                    & " In (" & lIdMatricula.ToCsv() & ")" _
                    & " And " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " <> 0 " _
                    & " And " & DALENSINOBASICO.Matricula.Columns.ExportaAlunoMISI & " <> 0 " _
                    & " and " & "isnull(" & DALENSINOBASICO.LinhaMatricula.Columns.MelhoriaSecundario & ", 0) = 0 " _
                    & " And " & DALENSINOBASICO.LinhaMatricula.Columns.Fk_SituacaoMatricula & " not in (" & SituacaoLinhaMatricula.Anulada & ", " & SituacaoLinhaMatricula.PreInscrição & ") " _
                    & " and " & DALENSINOBASICO.LinhaCompCurricular.Columns.Pk_LinhaCompCurricular & " is null"

        ' The enrolment ids are written into the SQL text, so no parameters are needed.
        Dim result As DataTable = Q(BdItem.DALENSINOBASICO, strSql, EmptyParam)

        result.UnNullify()

        Return result
    End Function

    ''' <summary>
    ''' Shares the same select list and join chain as GetAvaliacoes, but scopes by student ids and
    ''' the export year instead of enrolment ids.
    ''' </summary>
    Private Function GetAvaliacoesDomestico(lIdAluno As IEnumerable(Of Integer)) As DataTable
        Dim strSql As String = InovarDal.DALENSINOBASICO.DB.Select("DISTINCT " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula _
                                                      , DALENSINOBASICO.Matricula.Columns.Fk_Aluno _
                                                      , DALENSINOBASICO.Matricula.Fk_TurmaColumn.QualifiedName & " AS TurmaPrincipal" _
                                                      , DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI _
                                                      , DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI _
                                                      , DALENSINOBASICO.Turma.Columns.Pk_Turma _
                                                      , DALENSINOBASICO.Turma.Columns.Designacao _
                                                      , DALENSINOBASICO.Turma.Columns.Fk_Ano _
                                                      , DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula _
                                                      , DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota1P _
                                                      , DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota2P _
                                                      , DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota3P _
                                                      , DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina _
                                                      ).From(DALENSINOBASICO.Matricula.Schema) _
            .InnerJoin(DALENSINOBASICO.LinhaMatricula.Fk_MatriculaColumn, DALENSINOBASICO.Matricula.Pk_MatriculaColumn) _
            .LeftOuterJoin(DALENSINOBASICO.LinhaMatriculaNota.Fk_LinhaMatriculaColumn, DALENSINOBASICO.LinhaMatricula.Pk_LinhaMatriculaColumn) _
            .InnerJoin(DALENSINOBASICO.OfertaTurno.Pk_OfertaTurnoColumn, DALENSINOBASICO.LinhaMatricula.Fk_OfertaTurnoColumn) _
            .InnerJoin(DALENSINOBASICO.OfertaCurricular.Pk_OfertaCurricularColumn, DALENSINOBASICO.OfertaTurno.Fk_OfertaCurricularColumn) _
            .InnerJoin(DALENSINOBASICO.Turma.Pk_TurmaColumn, DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn) _
                                                      .BuildSqlStatement()

        ' Unlike GetAvaliacoes, the mapping join here has no level or AppItem condition, and no
        ' LinhaCompCurricular join is added.
        strSql += " Join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI & " ON " & DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName & " and " & DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName
        strSql += " left join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISIAluno & " ON " & DALENSINOBASICO.DisciplinaTurmaMISI.Pk_DisciplinaTurmaMISIColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_DisciplinaTurmaMISIColumn.QualifiedName & " and " & DALENSINOBASICO.Matricula.Pk_MatriculaColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_MatriculaColumn.QualifiedName

        ' Only line situation Anulada is excluded here, and the MelhoriaSecundario flag is not
        ' checked.
        strSql += " Where " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno _
                    & " In (" & lIdAluno.ToCsv() & ")" _
                    & " And " & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @AnoExportar " _
                    & " And " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " <> 0 " _
                    & " And " & DALENSINOBASICO.Matricula.Columns.ExportaAlunoMISI & " <> 0 " _
                    & " And " & DALENSINOBASICO.LinhaMatricula.Columns.Fk_SituacaoMatricula & " <> " & SituacaoLinhaMatricula.Anulada & " "

        ' @AnoExportar is the only placeholder; the student ids are written into the SQL text.
        Dim result As DataTable = Q(BdItem.DALENSINOBASICO, strSql, Parameter(Of Integer)("AnoExportar", SharedVars.AnoExportar))

        result.UnNullify()

        Return result
    End Function

    ''' <summary>
    ''' Returns one code per student, built from the TransitaExtenso text of the export year's
    ''' non-annulled enrolments.
    ''' </summary>
    Private Function GetAverbamentoDomestico(lIdAluno As List(Of Integer)) As Dictionary(Of Integer, Integer)

        ' DISTINCT applies to the (student, text) pair. A student with two different texts yields
        ' two rows, and the dictionary below keeps whichever is read last.
        Dim dt As DataTable = DALENSINOBASICO.DB.Select("DISTINCT " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno _
                                        ,
                                        DALENSINOBASICO.Matricula.Columns.TransitaExtenso).From(DALENSINOBASICO.Matricula.Schema) _
            .InnerJoin(DALENSINOBASICO.Turma.Pk_TurmaColumn, DALENSINOBASICO.Matricula.Fk_TurmaColumn) _
            .Where(DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar) _
            .And(DALENSINOBASICO.Matricula.Columns.Fk_Aluno).In(lIdAluno) _
            .And(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula).IsNotEqualTo(SituacaoMatricula.Anulada) _
            .ExecuteDataSet().Tables(0)

        Dim result As New Dictionary(Of Integer, Integer)

        For Each dr As DataRow In dt.Rows

            Dim pkAluno As Integer = dr.Try(DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
            ' The text is read without a default value; the Select Case below compares its
            ' uppercase form.
            Dim transita As String = dr.Try(DALENSINOBASICO.Matricula.Columns.TransitaExtenso)

            ' The starting code 5 equals the "Não Aprovado" code, so any text not listed below
            ' also yields 5.
            Dim iTransita As Integer = 5 ' iniciamos com o valor false 

            ' Both sides are uppercased, so the match ignores case. For example, "transita"
            ' becomes "TRANSITA", matches the first case and gives 2, and "em proc. avaliação"
            ' gives 10.
            Select Case transita.ToUpper
                Case "Transita".ToUpper
                    iTransita = 2
                Case "Não Transita".ToUpper
                    iTransita = 3
                Case "Aprovado".ToUpper
                    iTransita = 4
                Case "Não Aprovado".ToUpper
                    iTransita = 5
                Case "CERTIFICADO ESCOLAR".ToUpper
                    iTransita = 12
                Case "EM PROC. AVALIAÇÃO".ToUpper
                    iTransita = 10
            End Select

            ' The indexer assignment adds or overwrites, so a repeated student never raises a
            ' duplicate-key error.
            result(pkAluno) = iTransita

        Next

        Return result

    End Function

End Class
