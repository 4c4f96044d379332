' Gathers per-student data for an export run: exam and final grades, enrolment rows, absence
' counts, identity and guardian records, and translations of internal codes into export codes. The
' query methods read the export window from SharedVars (AnoExportar, DataInicioExportacao,
' DataExportacao), so those must be set before any of them is called. Results are tied together by
' enrolment-line, enrolment and student ids: grades and most absence counts are keyed by
' enrolment-line id, and module absences by a student#module string. The remaining functions
' translate ids and text into export codes, and the lookup ones fall back to a fixed value when
' nothing matches.
Imports InovarServices
Imports InovarMais
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core
Imports InovarServices.EnsinoBasico
Imports InovarDal
Imports SubSonic
Imports InovarDal.DALENSINOBASICO
Imports InovarDal.DALIDENT
Imports InovarDal.DALMISI
Imports System.Text.RegularExpressions

Partial Public Class Service

    ''' <summary>
    ''' Builds an exam grade and a final grade, both as strings, for each enrolment line of the
    ''' given students in the year SharedVars.AnoExportar. Lines come from inner joins through
    ''' enrolment, class, line, shift offer, curricular offer, matrix and course. A line missing any
    ''' link in that chain is left out and gets no entry.
    ''' </summary>
    Private Function GetNotasExameDomestico(lIdAluno As List(Of Int32)) As Dictionary(Of Int32, ClassificacaoExameEFinal)
        Dim dicRet As New Dictionary(Of Int32, ClassificacaoExameEFinal)()
        Dim dtExames = DALENSINOBASICO.DB.Select(LinhaMatricula.Columns.Pk_LinhaMatricula, Matricula.Columns.Fk_Aluno, MatrizCurricular.Columns.Fk_Disciplina, Turma.Columns.AnoLectivo, Curso.Columns.Fk_NivelEnsino) _
                .From(Matricula.Schema) _
                .InnerJoin(Turma.Pk_TurmaColumn, Matricula.Fk_TurmaColumn) _
                .InnerJoin(LinhaMatricula.Fk_MatriculaColumn, Matricula.Pk_MatriculaColumn) _
                .InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn, LinhaMatricula.Fk_OfertaTurnoColumn) _
                .InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn) _
                .InnerJoin(MatrizCurricular.Pk_MatrizCurricularColumn, OfertaCurricular.Fk_MatrizCurricularColumn) _
                .InnerJoin(Curso.Pk_CursoColumn, MatrizCurricular.Fk_CursoColumn) _
                .Where(Matricula.Columns.Fk_Aluno).In(lIdAluno) _
                .And(Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar) _
                .ExecuteDataSet().Tables(0)


        ' With no rows, the exam table is never loaded and an empty dictionary is returned.
        If dtExames.Rows.Count > 0 Then
            ' Every row was filtered to SharedVars.AnoExportar, so reading the year from the first
            ' row is enough to scope the exam load.
            Dim anoLectivo As Int32 = DataRows.Try(dtExames.Rows(0), Turma.Columns.AnoLectivo, 0)

            ' All exam records of the year are loaded once and then searched in memory for each
            ' line, rather than queried line by line.
            Dim notas As List(Of RegistoExame) = New RegistoExameCollection().Where(RegistoExame.Columns.AnoLectivo, anoLectivo).Load().GetList()

            ' One ExamesService instance is reused for every line's final-score calculation.
            Dim classFinal As New ExamesService

            For Each linha As DataRow In dtExames.Rows
                Dim idLM As Int32 = DataRows.Try(linha, LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                Dim idAluno As Int32 = DataRows.Try(linha, Matricula.Columns.Fk_Aluno, 0)
                Dim idDisciplina As Int32 = DataRows.Try(linha, MatrizCurricular.Columns.Fk_Disciplina, 0)
                Dim idNivel As Int32 = DataRows.Try(linha, Curso.Columns.Fk_NivelEnsino, 0)

                ' Find returns the first record matching both student and discipline, and any
                ' further record for the same pair is ignored.
                Dim notasAluno As RegistoExame = notas.Find(Function(nota) nota.Fk_Aluno = idAluno _
                                                                AndAlso nota.Fk_Disciplina = idDisciplina)

                ' A line with no exam record still gets an entry with both grades empty, so
                ' callers can look up any line returned by the query.
                If IsNothing(notasAluno) Then
                    dicRet.Item(idLM) = New ClassificacaoExameEFinal() With {.NotaExame = "", .NotaFinal = ""}
                Else
                    Dim classExame As String = ""
                    Dim alunoExterno As Boolean = False
                    Dim exameMelhorada As String = ""
                    Dim finalMelhorada As String = ""

                    ' The exam grade is the higher of the two phases, and a negative value is
                    ' blanked. For example, phases 12 and -1 give 12.
                    classExame = If(notasAluno.NotaExame1Fase > notasAluno.NotaExame2Fase, notasAluno.NotaExame1Fase, notasAluno.NotaExame2Fase)
                    If classExame < 0 Then : classExame = "" : End If

                    If Not notasAluno Is Nothing Then
                        ' Each phase is passed on separately, with a negative value turned into an
                        ' empty string. With phases 12 and -1, the call below receives 12 and an
                        ' empty string.
                        exameMelhorada = If(notasAluno.NotaExame1Fase < 0, "", notasAluno.NotaExame1Fase)
                        finalMelhorada = If(notasAluno.NotaExame2Fase < 0, "", notasAluno.NotaExame2Fase)
                        alunoExterno = notasAluno.AlunoExterno
                    End If

                    ' The final grade comes from ExamesService, using both phases, the course's
                    ' level, the external-student flag and the line id. False is passed as the
                    ' third argument for every line.
                    Dim classFinalStr As String = classFinal.GetFinalScoreByLinhaMatricula(exameMelhorada, finalMelhorada, False, idNivel, alunoExterno, idLM)
                    ' Item assignment overwrites rather than throwing as Add would, so a line id
                    ' seen twice keeps the last result.
                    dicRet.Item(idLM) = New ClassificacaoExameEFinal() With {.NotaExame = classExame, .NotaFinal = classFinalStr}
                End If

            Next

        End If
        Return dicRet
    End Function

    ''' <summary>
    ''' Returns distinct rows of student, level, enrolment and school year for the given students.
    ''' Only enrolments dated on or before the export date are included, and unlike the grade query
    ''' there is no year filter.
    ''' </summary>
    Private Function GetNumeroDeMatriculasAlunos(lIdAlunos As List(Of Int32)) As DataTable
        ' DISTINCT is carried in as part of the first column's text, so the generated SELECT drops
        ' duplicate rows.
        Dim sqlText As String = DALENSINOBASICO.DB.Select("DISTINCT " & Matricula.Columns.Fk_Aluno, Matricula.Columns.Fk_Nivel, _
                                      Matricula.Columns.Pk_Matricula, Turma.Columns.AnoLectivo) _
            .From(Turma.Schema) _
            .InnerJoin(Matricula.Fk_TurmaColumn, Turma.Pk_TurmaColumn) _
            .BuildSqlStatement()

        ' The WHERE clause is appended to the SQL text built above, because the date comparison
        ' comes from UtilService as SQL text that refers to the @DataExportacao parameter supplied
        ' below.
        sqlText &= " Where " + Matricula.Columns.Fk_Aluno + " In (" & lIdAlunos.ToCsv() & ")" + " and " & _
            (New GLOBAL_.UtilService).SQLDateLessOrEqual(Matricula.DataMatriculaColumn.QualifiedName, "@DataExportacao")

        ' The time of day is dropped from SharedVars.DataExportacao before it is sent as the
        ' parameter.
        Return SQL.Q(SQL.BD.InovarData, sqlText, SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date))
    End Function

    ''' <summary>
    ''' For each enrolment line of the given enrolments, counts absences of type 1 over all dates,
    ''' with no window. The join and GROUP BY yield rows only for lines that have such absences, so
    ''' a line with none has no key and means zero. ToDictionary reads the count through the alias
    ''' I, which must match the name in the SQL.
    ''' </summary>
    Private Function GetFaltasInjustificadasTotais(lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of Int32, Int32)
        Dim lf = SQL.Q(BD.InovarData, _
            "SELECT " & LinhaMatricula.Columns.Pk_LinhaMatricula & ", COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") I" & _
            " FROM " & DALENSINOBASICO.Tables.LinhaMatricula & " JOIN " & DALENSINOBASICO.Tables.MatriculaFaltum & _
            " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula & _
            " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 1" & _
            " AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv() & ")" & _
            " GROUP BY " & LinhaMatricula.Columns.Pk_LinhaMatricula, SQL.EmptyParam).ToDictionary(Of Int32, Int32)(LinhaMatricula.Columns.Pk_LinhaMatricula, "I")
        Return lf
    End Function

    ''' <summary>
    ''' Works like GetFaltasInjustificadasTotais, but for absence type 4 and with the count aliased
    ''' J.
    ''' </summary>
    Private Function GetFaltasJustificadasTotais(lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of Int32, Int32)
        Return SQL.Q(BD.InovarData, _
                     "SELECT " & LinhaMatricula.Columns.Pk_LinhaMatricula & ", COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") J" & _
                     " FROM " & DALENSINOBASICO.Tables.LinhaMatricula & " JOIN " & DALENSINOBASICO.Tables.MatriculaFaltum & _
                     " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula & _
                     " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 4" & _
                     " AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv() & ")" & _
                     " GROUP BY " & LinhaMatricula.Columns.Pk_LinhaMatricula, SQL.EmptyParam) _
                    .ToDictionary(Of Int32, Int32)(LinhaMatricula.Columns.Pk_LinhaMatricula, "J")
    End Function

    ''' <summary>
    ''' Counts type 1 absences per enrolment line, limited to absence dates inside the export
    ''' window. BETWEEN includes both ends, so absences dated on DataInicioExportacao and on
    ''' DataExportacao are both counted.
    ''' </summary>
    Private Function GetFaltasInjustificadas(lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of Int32, Int32)
        Dim lf = SQL.Q(BD.InovarData, _
            "SELECT " & LinhaMatricula.Columns.Pk_LinhaMatricula & ", COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") I" & _
            " FROM " & DALENSINOBASICO.Tables.LinhaMatricula & " JOIN " & DALENSINOBASICO.Tables.MatriculaFaltum & _
            " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula & _
            " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 1" & _
            " AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv() & ")" & _
            " AND " & MatriculaFaltum.Columns.DataFalta & " between @DataInicioExportacao and @DataExportacao " & _
            " GROUP BY " & LinhaMatricula.Columns.Pk_LinhaMatricula, SQL.Parameter("DataInicioExportacao", SharedVars.DataInicioExportacao.Date), _
                             SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date)).ToDictionary(Of Int32, Int32)(LinhaMatricula.Columns.Pk_LinhaMatricula, "I")
        Return lf
    End Function

    ''' <summary>
    ''' The type 4 counterpart of GetFaltasInjustificadas, with the same inclusive date window and
    ''' the same result keyed by line id.
    ''' </summary>
    Private Function GetFaltasJustificadas(lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of Int32, Int32)
        Return SQL.Q(BD.InovarData, _
                     "SELECT " & LinhaMatricula.Columns.Pk_LinhaMatricula & ", COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") J" & _
                       " FROM " & DALENSINOBASICO.Tables.LinhaMatricula & " JOIN " & DALENSINOBASICO.Tables.MatriculaFaltum & _
                       " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula & _
                       " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 4" & _
                       " AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv() & ")" & _
                        " AND " & MatriculaFaltum.Columns.DataFalta & " between @DataInicioExportacao and @DataExportacao " & _
                       " GROUP BY " & LinhaMatricula.Columns.Pk_LinhaMatricula, _
                             SQL.Parameter("DataInicioExportacao", SharedVars.DataInicioExportacao.Date), _
                             SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date)) _
                    .ToDictionary(Of Int32, Int32)(LinhaMatricula.Columns.Pk_LinhaMatricula, "J")
    End Function

    ''' <summary>
    ''' Counts type 1 absences in the export window per student and vocational module instead of per
    ''' line, joining the enrolment table to reach the student id. The key is both ids cast to text
    ''' and joined by '#', so student 123 and module 45 give "123#45", and callers must build the
    ''' same string to look up a count. Absences from a student's several lines in one module add up
    ''' under a single key.
    ''' </summary>
    Private Function GetFaltasInjustificadasModulos(lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of String, Int32)
        Return SQL.Q(BD.InovarData, _
            "SELECT CAST(" & Matricula.Columns.Fk_Aluno & " AS VARCHAR) + '#' + CAST(" & _
            MatriculaFaltum.Columns.Fk_MatrizModuloVocacional & " AS VARCHAR) ID , COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") I" & _
            " FROM " & DALENSINOBASICO.Tables.LinhaMatricula & " JOIN " & DALENSINOBASICO.Tables.Matricula & _
            " ON " & LinhaMatricula.Columns.Fk_Matricula & " = " & Matricula.Columns.Pk_Matricula & _
            " JOIN " & DALENSINOBASICO.Tables.MatriculaFaltum & _
            " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula & _
            " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 1" & _
            " AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv() & ")" & _
            " AND " & MatriculaFaltum.Columns.DataFalta & " between @DataInicioExportacao and @DataExportacao " & _
            " GROUP BY " & Matricula.Columns.Fk_Aluno & ", " & MatriculaFaltum.Columns.Fk_MatrizModuloVocacional, _
                                    SQL.Parameter("DataInicioExportacao", SharedVars.DataInicioExportacao.Date), _
                                    SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date)).ToDictionary(Of String, Int32)("ID", "I")
    End Function

    ''' <summary>
    ''' The type 4 counterpart of GetFaltasInjustificadasModulos, using the same student#module key
    ''' and inclusive window, with the count read from column J.
    ''' </summary>
    Private Function GetFaltasJustificadasModulos(lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of String, Int32)
        Return SQL.Q(BD.InovarData, _
                     "SELECT CAST(" & Matricula.Columns.Fk_Aluno & " AS VARCHAR) + '#' + CAST(" & _
                      MatriculaFaltum.Columns.Fk_MatrizModuloVocacional & " AS VARCHAR) ID , COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") J" & _
                      " FROM " & DALENSINOBASICO.Tables.LinhaMatricula & " JOIN " & DALENSINOBASICO.Tables.Matricula & _
                      " ON " & LinhaMatricula.Columns.Fk_Matricula & " = " & Matricula.Columns.Pk_Matricula & _
                      " JOIN " & DALENSINOBASICO.Tables.MatriculaFaltum & _
                      " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula & _
                      " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 4" & _
                      " AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv() & ")" & _
                      " AND " & MatriculaFaltum.Columns.DataFalta & " between @DataInicioExportacao and @DataExportacao " & _
                      " GROUP BY " & Matricula.Columns.Fk_Aluno & ", " & MatriculaFaltum.Columns.Fk_MatrizModuloVocacional, _
                                             SQL.Parameter("DataInicioExportacao", SharedVars.DataInicioExportacao.Date), _
                                             SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date)) _
            .ToDictionary(Of String, Int32)("ID", "J")
    End Function

    ''' <summary>
    ''' Reads identity and family fields for the given student ids from the InovarIdent database,
    ''' not the InovarData connection used for enrolments and absences.
    ''' </summary>
    Private Function GetIdentificacoes(lId As IEnumerable(Of Int32)) As DataTable
        ' Nascimento is converted with SQL Server style 105, which parses day-month-year text. It
        ' is aliased back to Nascimento so callers find the column under its usual name.
        Dim sqlText As String = DALIDENT.DB.Select(IdentAluno.Columns.Pk_IdentAluno, IdentAluno.Columns.Nome, IdentAluno.Columns.Id_TipoDocIdent, _
                                      IdentAluno.Columns.OutroDocIdent, IdentAluno.Columns.Data_Bi, _
                                      "CONVERT(DATETIME," + IdentAluno.Columns.Nascimento + ", 105) AS Nascimento", _
                                      IdentAluno.Columns.Sexo, _
                                      IdentAluno.Columns.SubsidioEntidade, IdentAluno.Columns.SubsidioNumero, IdentAluno.Columns.Id_NaturalidadePais, _
                                      IdentAluno.Columns.Id_Nacionalidade, IdentAluno.Columns.TELEFONE1, IdentAluno.Columns.Email, IdentAluno.Columns.Residencia, _
                                      IdentAluno.Columns.Id_Codigo_Postal, IdentAluno.Columns.Id_Freguesia_Residencia, _
                                      IdentAluno.Columns.Id_Naturalidade_Pai, IdentAluno.Columns.Id_Nacionalidade_Pai, IdentAluno.Columns.Codigo_Nivel_Pai, _
                                      IdentAluno.Columns.Codigo_Socio_Pai, IdentAluno.Columns.Id_SituacaoEmp_Pai, IdentAluno.Columns.Id_Naturalidade_Mae, _
                                      IdentAluno.Columns.Id_Nacionalidade_Mae, IdentAluno.Columns.Codigo_Nivel_Mae, IdentAluno.Columns.Codigo_Socio_Mae, _
                                      IdentAluno.Columns.Id_SituacaoEmp_Mae, IdentAluno.Columns.NumeroProcesso, IdentAluno.Columns.Falecido_Pai, IdentAluno.Columns.Falecido_Mae _
                                      ).From(IdentAluno.Schema).BuildSqlStatement()

        ' The id filter is appended as text after the generated statement, so anything else added
        ' to sqlText has to come after it.
        sqlText &= " Where " + IdentAluno.Columns.Pk_IdentAluno + " IN (" + lId.ToCsv() + ")"

        Dim dt As DataTable = SQL.Q(SQL.BD.InovarIdent, sqlText, SQL.EmptyParam)
        dt.UnNullify()
        Return dt
    End Function

    ''' <summary>
    ''' Reads type, nationality, birthplace, training, profession and employment-situation fields
    ''' for the given guardian ids from the InovarIdent database. The SQL is built the same way as
    ''' in GetIdentificacoes.
    ''' </summary>
    Private Function GetEEs(lIdEE As IEnumerable(Of Int32)) As DataTable
        Dim sqlText As String = DALIDENT.DB.Select(EncarregadoEducacao.Columns.Pk_EncarregadoEducacao, EncarregadoEducacao.Columns.Tipo, _
                                      EncarregadoEducacao.Columns.Fk_Nacionalidade, _
                                      EncarregadoEducacao.Columns.Fk_Naturalidade, _
                                      EncarregadoEducacao.Columns.Fk_FormacaoProfissional, _
                                      EncarregadoEducacao.Columns.Fk_Profissao, _
                                      EncarregadoEducacao.Columns.Fk_SituacaoEmprego _
                                      ).From(EncarregadoEducacao.Schema).BuildSqlStatement()

        sqlText &= " Where " + EncarregadoEducacao.Columns.Pk_EncarregadoEducacao + " IN (" + lIdEE.ToCsv() + ")"
        Dim dt As DataTable = SQL.Q(SQL.BD.InovarIdent, sqlText, SQL.EmptyParam)
        dt.UnNullify()
        Return dt
    End Function

    ''' <summary>
    ''' A letter A or B standing on its own, not inside a word, decides. A is checked before B, and
    ''' case is ignored. So "Escalao B" gives 1, and text with neither letter alone gives 0.
    ''' </summary>
    Private Function GetIDEscalao(escalao As String) As Int32
        Dim IdEscalao As Int32

        ' Only letters on either side block a match, while digits, spaces and punctuation don't.
        ' So "A1" and "(B)" both match, but "Cab" doesn't, and \p{L} also counts accented letters
        ' as letters.
        If Regex.IsMatch(escalao, "(?<!\p{L})A(?!\p{L})", RegexOptions.IgnoreCase) Then
            IdEscalao = 2
        ElseIf Regex.IsMatch(escalao, "(?<!\p{L})B(?!\p{L})", RegexOptions.IgnoreCase) Then
            IdEscalao = 1
        Else
            IdEscalao = 0
        End If
        Return IdEscalao
    End Function

    ''' <summary>
    ''' Maps a source situation id to an export code. Ids 1, 6 and 8 and any unlisted id all give 1.
    ''' For id 4 the result depends on age at dataSituacao, so a student who turns 18 the day after
    ''' that date is still under 18 and gets 11.
    ''' </summary>
    Private Function GetSituacaoAluno(idSit As Int32, nascimento As DateTime, dataSituacao As DateTime, cei As Boolean) As Int32
        Dim Situacao As Int32

        Select Case idSit
            Case 1, 6, 8
                Situacao = 1
            Case 2
                Situacao = 7
            Case 3
                Situacao = 8
            Case 4
                If CalculaIdade(nascimento, dataSituacao) < 18 Then
                    Situacao = 11
                Else
                    Situacao = 9
                End If
            Case 10
                Situacao = 6
            Case 11
                Situacao = 15
            Case Else
                Situacao = 1
        End Select
        Return Situacao
    End Function

    ''' <summary>
    ''' Ids 2, 3, 4, 10 and 11 map as in GetSituacaoAluno. Every other id, including 1, 6 and 8,
    ''' goes through the year, idAverb and transition-text rules below, so those ids are not all
    ''' given 1 as GetSituacaoAluno does.
    ''' </summary>
    Private Function GetSituacaoMomento4(idSit As Int32, transitaExtenso As String, idAverb As Int32, idAno As Int32, cei As Boolean, nascimento As DateTime, dataSituacao As DateTime) As Int32
        Dim situacao As Int32

        Select Case idSit
            Case 2
                situacao = 7
            Case 3
                situacao = 8
            Case 4
                If CalculaIdade(nascimento, dataSituacao) < 18 Then 'a data de observação pode não corresponder com a data da situação do aluno!!!!!
                    situacao = 11
                Else
                    situacao = 9
                End If
            Case 10
                situacao = 6
            Case 11
                situacao = 15
            Case Else     'case 1, 5, 7, 9

                ' Year ids are tested first, so years 1 to 4, 18, 21 and 42 get 10 whatever
                ' idAverb or transitaExtenso hold.
                If (idAno.IsIn(1, 2, 3, 4)) Then
                    situacao = 10 'caso do JI
                ElseIf idAno.IsIn(18, 21, 42) Then
                    situacao = 10 'caso de alunos de exames
                Else
                    ' When no explicit rule matches, anosFinais decides between 5 and 3, on both
                    ' the idAverb path and the text path.
                    Dim anosFinais() As Int32 = {8, 10, 13, 16, 19, 20, 22, 23, 43, 44, 45, 47, 48, 49, 51, 53, 56, 59, 62}
                    ' alunoAverbTmp flags year ids 48 to 62. Because idAverb is an Int32,
                    ' comparing it with Nothing tests for 0. Only a nonzero idAverb in years 14,
                    ' 15 or 16 uses idAverb, and otherwise, including idAverb 0 in those years,
                    ' transitaExtenso decides.
                    Dim alunoAverbTmp As Boolean = {48, 49, 50, 51, 52, 53, 54, 55, 56, 57, 58, 59, 60, 61, 62}.Contains(idAno)

                    'alunos Averb
                    If Not idAverb = Nothing AndAlso (idAno.IsIn(14, 15, 16)) Then

                        If cei Then
                            ' With cei set, idAverb 1 or 3 gives 13, and any other nonzero value
                            ' gives 14.
                            If idAverb.IsIn(1, 3) Then
                                situacao = 13
                            Else
                                situacao = 14
                            End If
                        Else
                            Select Case idAverb

                                Case 1 'TGI
                                    situacao = 2
                                Case 2 ' Apto
                                    situacao = 3
                                Case 3 'Concluiu
                                    situacao = 4
                                Case 4 'Não Concluiu
                                    situacao = 5
                                Case Else
                                    ' An idAverb outside 1 to 4 falls back on anosFinais.
                                    If anosFinais.Contains(idAno) Then
                                        situacao = 5 'Alunos fora do tempo normal
                                    Else
                                        situacao = 3 'Nao Apto
                                    End If

                            End Select
                        End If
                    Else
                        ' transitaExtenso must not be Nothing on this path, since ToUpper is
                        ' called on it. Both sides are upper-cased, so "transita" matches
                        ' "Transita".
                        If cei Then
                            If transitaExtenso.ToUpper.IsIn("Transita".ToUpper, "Aprovado".ToUpper) Then
                                situacao = 13
                            Else
                                situacao = 14
                            End If
                        Else

                            ' For year ids 48 to 62, only an explicit final-result text keeps its
                            ' normal mapping, and any other text gives 10. For example, year 50
                            ' with "Transita" gives 10, while year 14 with "Transita" and idAverb
                            ' 0 gives 2.
                            If alunoAverbTmp AndAlso Not transitaExtenso.ToUpper.IsIn("Aprovado".ToUpper, "Não Aprovado".ToUpper, "Concluiu".ToUpper, "Não Concluiu".ToUpper) Then
                                situacao = 10 ' Aluno em Avaliação
                            Else
                                ' The same upper-case conversion runs on the literals and on the
                                ' input, so accented text such as "Não" stays comparable.
                                Select Case transitaExtenso.ToUpper

                                    Case "Transita".ToUpper
                                        situacao = 2 'TGI
                                    Case "Não Transita".ToUpper
                                        situacao = 3 'Apto

                                    Case "Aprovado".ToUpper, "Concluiu".ToUpper
                                        situacao = 4 'Concluiu

                                    Case "Não Aprovado".ToUpper, "Não Concluiu".ToUpper
                                        situacao = 5 'Não Concluiu
                                    Case "CERTIFICADO ESCOLAR".ToUpper
                                        situacao = 12 'Certificado
                                    Case "EM PROC. AVALIAÇÃO".ToUpper
                                        situacao = 10 'Aluno em Avaliação
                                    Case Else
                                        ' Unrecognised text falls back on anosFinais. With empty
                                        ' text, year 8 gives 5 and year 9 gives 3.
                                        If anosFinais.Contains(idAno) Then
                                            situacao = 5 'Alunos fora do tempo normal
                                        Else
                                            situacao = 3 'Nao Apto
                                        End If

                                End Select
                            End If
                        End If
                    End If
                End If
        End Select

        Return situacao
    End Function

    ''' <summary>
    ''' Age in whole years is the year difference, less one if the birthday hasn't yet come in
    ''' outraData's year. For someone born on 15 March, 14 March eighteen years later gives 17, and
    ''' 15 March gives 18. A 29 February birth counts as reached only on 1 March in non-leap years.
    ''' </summary>
    Private Function CalculaIdade(dn As DateTime, outraData As DateTime) As Int32
        Dim idade As Int32 = outraData.Year - dn.Year

        If outraData.Month < dn.Month OrElse _
           (outraData.Month = dn.Month AndAlso outraData.Day < dn.Day) Then
            idade -= 1
        End If

        Return idade
    End Function

    ''' <summary>
    ''' Scans the list for the first entry with a matching id and returns its kinship code. When
    ''' there is no match, 99 is returned instead of failing.
    ''' </summary>
    Private Function GetParentesco(id As Int32, parentescos As List(Of Parentesco_Misi)) As Int32
        Dim parentesco As Parentesco_Misi = parentescos.Find(Function(P) P.IdNumPar.Equals(id))
        If IsNothing(parentesco) Then
            Return 99
        Else
            Return parentesco.CodPar
        End If
    End Function

    ''' <summary>
    ''' Same first-match lookup for employment situation, falling back to 8 when the id isn't in the
    ''' list.
    ''' </summary>
    Private Function GetSituacaoEmprego(id As Int32, sitEmprego As List(Of SituacaoEmprego_Misi)) As Int32
        Dim situacao As SituacaoEmprego_Misi = sitEmprego.Find(Function(S) S.IdNumSitEmp.Equals(id))
        If IsNothing(situacao) Then
            Return 8
        Else
            Return situacao.CodSitEmp
        End If
    End Function

    ''' <summary>
    ''' Same first-match lookup for profession, but the code is returned as a string, with "9998"
    ''' when nothing matches.
    ''' </summary>
    Private Function GetProfissao(id As Int32, profissoes As List(Of Profissao_Misi)) As String
        Dim profissao As Profissao_Misi = profissoes.Find(Function(P) P.IdNumProf.Equals(id))
        If IsNothing(profissao) Then
            Return "9998"
        Else
            Return profissao.CodProf
        End If
    End Function

End Class
