' Stand-in for the host's services of InovarServices.EnsinoBasico (basic education: levels, classes, exams, enrolments, vocational modules).
Imports System.Globalization
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports BAS = InovarDal.DALENSINOBASICO

Namespace InovarServices.EnsinoBasico

    ''' <summary>
    ''' Levels of education, the keys of the dictionaries TurmaServiceNovoLayout returns. Names that
    ''' stand for the same level share its value (so they are the same dictionary key):
    ''' PrimeiroCiclo = BasicoPrimeiroCiclo = BasicoPrimeiro = CicloEB (1st cycle),
    ''' SegundoCiclo = BasicoSegundoCiclo = BasicoSegundo = PreparatorioEB (2nd cycle),
    ''' TerceiroCiclo = BasicoTerceiroCiclo = BasicoTerceiro = PreparatorioYEB (3rd cycle),
    ''' Vocacional = ensinoVocacional = VocacionalCC = EBica (vocational courses).
    ''' CursoTec_1Ano to CursoTec_3Ano are not levels but the year ids (14, 15, 16) of the three
    ''' years of a secondary (technological/professional) course.
    ''' </summary>
    Public Enum NivelEnsino As Integer
        PreEscolar = 1
        PrimeiroCiclo = 2
        BasicoPrimeiroCiclo = PrimeiroCiclo
        BasicoPrimeiro = PrimeiroCiclo
        CicloEB = PrimeiroCiclo
        SegundoCiclo = 3
        BasicoSegundoCiclo = SegundoCiclo
        BasicoSegundo = SegundoCiclo
        PreparatorioEB = SegundoCiclo
        TerceiroCiclo = 4
        BasicoTerceiroCiclo = TerceiroCiclo
        BasicoTerceiro = TerceiroCiclo
        PreparatorioYEB = TerceiroCiclo
        Secundario = 5
        Vocacional = 6
        ensinoVocacional = Vocacional
        VocacionalCC = Vocacional
        EBica = Vocacional
        CEF = 7
        CursoTec_1Ano = 14
        CursoTec_2Ano = 15
        CursoTec_3Ano = 16
    End Enum

    ''' <summary>The levels of education of school years and classes.</summary>
    Public Class TurmaServiceNovoLayout

        Private Shared ReadOnly Niveis As NivelEnsino() = {NivelEnsino.PreEscolar, NivelEnsino.PrimeiroCiclo, NivelEnsino.SegundoCiclo,
                                                          NivelEnsino.TerceiroCiclo, NivelEnsino.Secundario, NivelEnsino.Vocacional, NivelEnsino.CEF}

        ''' <summary>
        ''' For the year idAno (a NomeAnoEscolar id, as Matricula.Fk_Nivel and Turma.Fk_Ano hold),
        ''' every level with True when the year belongs to it. Years: 1-4 pre-school; 5-8 1st
        ''' cycle; 9-10 2nd cycle; 11-13 3rd cycle; 14-16 secondary; 18-23 CEF of basic and 42-47
        ''' CEF of secondary education; 48-56 vocational courses of basic education (48, 50 and 51
        ''' 2nd cycle, the others 3rd cycle) and 57-62 of secondary education. Every level is a
        ''' key, so an unknown year gives all False.
        ''' </summary>
        Public Function VerificaNivelPeloAno(idAno As Integer) As Dictionary(Of NivelEnsino, Boolean)
            Dim resultado As New Dictionary(Of NivelEnsino, Boolean)
            For Each n In Niveis
                resultado(n) = False
            Next
            Select Case idAno
                Case 1 To 4
                    resultado(NivelEnsino.PreEscolar) = True
                Case 5 To 8
                    resultado(NivelEnsino.PrimeiroCiclo) = True
                Case 9, 10
                    resultado(NivelEnsino.SegundoCiclo) = True
                Case 11 To 13
                    resultado(NivelEnsino.TerceiroCiclo) = True
                Case 14 To 16
                    resultado(NivelEnsino.Secundario) = True
                Case 18 To 23
                    resultado(NivelEnsino.CEF) = True
                Case 42 To 47
                    resultado(NivelEnsino.CEF) = True
                    resultado(NivelEnsino.Secundario) = True
                Case 48, 50, 51
                    resultado(NivelEnsino.Vocacional) = True
                    resultado(NivelEnsino.SegundoCiclo) = True
                Case 49, 52 To 56
                    resultado(NivelEnsino.Vocacional) = True
                    resultado(NivelEnsino.TerceiroCiclo) = True
                Case 57 To 62
                    resultado(NivelEnsino.Vocacional) = True
                    resultado(NivelEnsino.Secundario) = True
            End Select
            Return resultado
        End Function

        ''' <summary>The levels (as VerificaNivelPeloAno) of the year of class idTurma.</summary>
        Public Function VerificaAnoTurmaPelaTurma(idTurma As Integer) As Dictionary(Of NivelEnsino, Boolean)
            Dim dt = SQL.Q(BdItem.EnsinoBasico, "SELECT " & BAS.Turma.Columns.Fk_Ano & " AS Ano FROM " & BAS.Turma.Schema.TableName &
                           " WHERE " & BAS.Turma.Columns.Pk_Turma & " = @turma", SQL.Parameter("turma", idTurma))
            Dim ano = If(dt.Rows.Count > 0, DadosDaConsulta.Inteiro(dt.Rows(0)("Ano")), 0)
            Return VerificaNivelPeloAno(ano)
        End Function

    End Class

    ''' <summary>
    ''' Final grades of subjects with a national exam. The internal grade is the one the enrolment
    ''' line has: in secondary education the internal final grade (NotaCF), else the 3rd term
    ''' grade (Nota3P). Secondary exams are marked 0-200 and weigh 25% (0.75 x internal + 0.25 x
    ''' exam / 10, on the 0-20 scale); basic-education exams are marked 0-100%, turned into a
    ''' level 1-5 and weigh 30% (0.7 x internal + 0.3 x level). An external student's final grade
    ''' is the exam's alone. With both phases the better result counts. The result is rounded to
    ''' a whole number; with no exam it is the internal grade (a mention such as MB as given); with
    ''' neither it is "".
    ''' </summary>
    Public Class ExamesService

        ''' <summary>Fk_NivelEnsino of secondary education (NomeAnoEscolar and Curso).</summary>
        Public Const NivelEnsinoSecundario As Integer = 2

        ''' <summary>The final grade of the subject idDisciplina of enrolment idMatricula with the
        ''' exam grades of phases 1 and 2 (text; "", "-1" or "-2" when there is none). nivelEnsino
        ''' is the year's Fk_NivelEnsino (2 = secondary). acores, anoLectivo and idGrupoOpcao do
        ''' not change the calculation (the same weights apply in the Azores; an option subject is
        ''' found by its own discipline id).</summary>
        Public Function GetFinalScoreByMatricula(notaExame As String, notaExameFaseDois As String, acores As Boolean, nivelEnsino As Integer, externo As Boolean,
                                                 anoLectivo As Integer, idMatricula As Integer, idDisciplina As Integer, idGrupoOpcao As Integer) As String
            Dim lm = BAS.LinhaMatricula.Schema.TableName
            Dim ot = BAS.OfertaTurno.Schema.TableName
            Dim oc = BAS.OfertaCurricular.Schema.TableName
            Dim mc = BAS.MatrizCurricular.Schema.TableName
            Dim dt = SQL.Q(BdItem.EnsinoBasico,
                "SELECT lm." & BAS.LinhaMatricula.Columns.Pk_LinhaMatricula & " AS Linha FROM " & lm & " lm" &
                " JOIN " & ot & " ot ON ot." & BAS.OfertaTurno.Columns.Pk_OfertaTurno & " = lm." & BAS.LinhaMatricula.Fk_OfertaTurnoColumn.ColumnName &
                " JOIN " & oc & " oc ON oc." & BAS.OfertaCurricular.Columns.Pk_OfertaCurricular & " = ot." & BAS.OfertaTurno.Fk_OfertaCurricularColumn.ColumnName &
                " JOIN " & mc & " mc ON mc." & BAS.MatrizCurricular.Columns.Pk_MatrizCurricular & " = oc." & BAS.OfertaCurricular.Columns.Fk_MatrizCurricular &
                " WHERE lm." & BAS.LinhaMatricula.Columns.Fk_Matricula & " = @matricula AND mc." & BAS.MatrizCurricular.Columns.Fk_Disciplina & " = @disciplina" &
                " ORDER BY lm." & BAS.LinhaMatricula.Columns.Pk_LinhaMatricula & " DESC",
                SQL.Parameter("matricula", idMatricula), SQL.Parameter("disciplina", idDisciplina))
            Dim interna As Double? = Nothing
            For Each r As DataRow In dt.Rows
                interna = NotaInterna(DadosDaConsulta.Inteiro(r("Linha")), nivelEnsino = NivelEnsinoSecundario)
                If interna.HasValue Then Exit For
            Next
            Return Calcula(interna, notaExame, notaExameFaseDois, nivelEnsino = NivelEnsinoSecundario, externo)
        End Function

        ''' <summary>As GetFinalScoreByMatricula for the enrolment line idLinhaMatricula; nivelEnsino
        ''' is the course's Fk_NivelEnsino (2 = secondary).</summary>
        Public Function GetFinalScoreByLinhaMatricula(notaExame As String, notaExameFaseDois As String, acores As Boolean, nivelEnsino As Integer, externo As Boolean,
                                                      idLinhaMatricula As Integer) As String
            Dim secundario = nivelEnsino = NivelEnsinoSecundario
            Dim final = Calcula(NotaInterna(idLinhaMatricula, secundario), notaExame, notaExameFaseDois, secundario, externo)
            ' A grade given as a mention (MB, B, S, I in the 1st cycle) is the final one as given.
            If final = "" Then final = DadosDaConsulta.Texto(SQL.Q(BdItem.EnsinoBasico, "SELECT " & BAS.LinhaMatriculaNota.Columns.Nota3P & " AS Nota3P FROM " & BAS.LinhaMatriculaNota.Schema.TableName &
                " WHERE " & BAS.LinhaMatriculaNota.Fk_LinhaMatriculaColumn.ColumnName & " = @linha", SQL.Parameter("linha", idLinhaMatricula)).AsEnumerable().Select(Function(r) r("Nota3P")).FirstOrDefault()).Trim()
            Return final
        End Function

        ''' <summary>The internal grade of an enrolment line: NotaCF of its secondary grades when
        ''' secondary and present, else its 3rd term grade; Nothing when it has neither.</summary>
        Private Function NotaInterna(idLinhaMatricula As Integer, secundario As Boolean) As Double?
            Dim lmn = BAS.LinhaMatriculaNota.Schema.TableName
            Dim dt = SQL.Q(BdItem.EnsinoBasico,
                "SELECT " & BAS.LinhaMatriculaNota.Pk_LinhaMatriculaNotaColumn.ColumnName & " AS Pk, " & BAS.LinhaMatriculaNota.Columns.Nota3P & " AS Nota3P FROM " & lmn &
                " WHERE " & BAS.LinhaMatriculaNota.Fk_LinhaMatriculaColumn.ColumnName & " = @linha", SQL.Parameter("linha", idLinhaMatricula))
            If dt.Rows.Count = 0 Then Return Nothing
            If secundario Then
                Dim sec = SQL.Q(BdItem.EnsinoBasico,
                    "SELECT " & BAS.LinhaMatriculaNotasSecundario.Columns.NotaCF & " AS CF FROM " & BAS.LinhaMatriculaNotasSecundario.Schema.TableName &
                    " WHERE " & BAS.LinhaMatriculaNotasSecundario.Fk_LinhaMatriculaNotasColumn.ColumnName & " = @nota",
                    SQL.Parameter("nota", DadosDaConsulta.Inteiro(dt.Rows(0)("Pk"))))
                If sec.Rows.Count > 0 Then
                    Dim cf = DadosDaConsulta.Nota(sec.Rows(0)("CF"))
                    If cf.HasValue AndAlso cf.Value > 0 Then Return cf
                End If
            End If
            Return DadosDaConsulta.Nota(dt.Rows(0)("Nota3P"))
        End Function

        Private Shared Function Calcula(interna As Double?, exame1 As String, exame2 As String, secundario As Boolean, externo As Boolean) As String
            Dim melhor As Double? = Nothing
            For Each exame In {exame1, exame2}
                Dim pontos = DadosDaConsulta.Nota(exame)
                If Not pontos.HasValue Then Continue For
                Dim notaExame = If(secundario, pontos.Value / 10, NivelDaProva(pontos.Value))
                Dim final As Double
                If externo Then
                    final = notaExame
                ElseIf interna.HasValue Then
                    final = If(secundario, 0.75 * interna.Value + 0.25 * notaExame, 0.7 * interna.Value + 0.3 * notaExame)
                Else
                    Continue For
                End If
                If Not melhor.HasValue OrElse final > melhor.Value Then melhor = final
            Next
            If Not melhor.HasValue Then melhor = interna
            If Not melhor.HasValue Then Return ""
            Return CInt(Math.Round(melhor.Value, MidpointRounding.AwayFromZero)).ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The level (1-5) of a basic-education exam marked in percent.</summary>
        Private Shared Function NivelDaProva(percentagem As Double) As Double
            If percentagem >= 90 Then Return 5
            If percentagem >= 70 Then Return 4
            If percentagem >= 50 Then Return 3
            If percentagem >= 20 Then Return 2
            Return 1
        End Function

    End Class

    ''' <summary>Enrolments of basic and secondary education.</summary>
    Public Class MatriculaService

        ''' <summary>The main class of enrolment idMatricula at date data (a Date or a day-first
        ''' text): the class the enrolment belongs to (Matricula.Fk_Turma), also for a student with
        ''' special needs who attends other classes too. 0 when the enrolment does not exist or
        ''' only starts after data.</summary>
        Public Function ListarPKTurmaPrincipalAlunoNEE(idMatricula As Integer, data As Object) As Integer
            Dim dt = SQL.Q(BdItem.EnsinoBasico, "SELECT " & BAS.Matricula.Columns.Fk_Turma & " AS Turma, " & BAS.Matricula.Columns.DataMatricula & " AS DataMatricula FROM " &
                           BAS.Matricula.Schema.TableName & " WHERE " & BAS.Matricula.Columns.Pk_Matricula & " = @matricula", SQL.Parameter("matricula", idMatricula))
            If dt.Rows.Count = 0 Then Return 0
            Dim limite = GLOBAL_.UtilService.CDateMinha(data)
            Dim inicio = DadosDaConsulta.Data(dt.Rows(0)("DataMatricula"))
            If limite <> Nothing AndAlso inicio.HasValue AndAlso inicio.Value.Date > limite.Date Then Return 0
            Return DadosDaConsulta.Inteiro(dt.Rows(0)("Turma"))
        End Function

    End Class

    ''' <summary>Enrolments in the layout of the special regime of Decree-Law 357/2007.</summary>
    Public Class MatriculasNovoLayoutService

        ''' <summary>The subjects and grades of the Decree-Law 357 enrolment idMatricula (table
        ''' M_MatriculaDecLei357Disciplina), in the order they were recorded.</summary>
        Public Function DaListaDisciplinasMatriculaDecLei357(idMatricula As Integer) As List(Of DALDTOs.DTOMatriculaDecLei357Disciplina)
            Dim dt = SQL.Q(BdItem.EnsinoBasico,
                "SELECT CodigoMISI, ParametroMISI, NotaAvaliacao FROM M_MatriculaDecLei357Disciplina WHERE Fk_MatriculaDecLei357 = @matricula ORDER BY Pk_MatriculaDecLei357Disciplina",
                SQL.Parameter("matricula", idMatricula))
            Dim resultado As New List(Of DALDTOs.DTOMatriculaDecLei357Disciplina)
            For Each r As DataRow In dt.Rows
                resultado.Add(New DALDTOs.DTOMatriculaDecLei357Disciplina With {
                    .Codigo_MISI = DadosDaConsulta.Texto(r("CodigoMISI")).Trim(),
                    .Parametro_MISI = DadosDaConsulta.Texto(r("ParametroMISI")).Trim(),
                    .Nota_Avaliacao = DadosDaConsulta.Texto(r("NotaAvaliacao")).Trim()})
            Next
            Return resultado
        End Function

    End Class

End Namespace

Namespace InovarServices.EnsinoBasico.Vocacional

    ''' <summary>The module assessments of the vocational courses.</summary>
    Public Class AvaliacaoService

        ''' <summary>One module assessment of one student (table M_AvaliacaoModuloVocacional).</summary>
        Public Class AvaliacaoAlunoModulo
            Public Property AvaliacaoId As Integer
            Public Property AlunoId As Integer
            Public Property MatriculaId As Integer
            ''' <summary>The class in which the module was assessed.</summary>
            Public Property TurmaId As Integer
            ''' <summary>The year (NomeAnoEscolar id) of that class.</summary>
            Public Property AnoId As Integer
            Public Property MatrizCurricularId As Integer
            Public Property MatrizModuloVocacionalId As Integer
            ''' <summary>The module's name or number.</summary>
            Public Property Modulo As String
            ''' <summary>The module's grade, as recorded.</summary>
            Public Property Nota As String
            Public Property DataAvaliacao As Date
        End Class

        ''' <summary>The module assessments dated from inicio to fim (whole days, both included).
        ''' Each student's assessments come in the class of the enrolment first, then the other
        ''' classes, each by date: so the first one of a student is in the student's main
        ''' class.</summary>
        Public Function ListarAvaliacoesEntre(inicio As Date, fim As Date) As List(Of AvaliacaoAlunoModulo)
            Dim m = BAS.Matricula.Schema.TableName
            Dim t = BAS.Turma.Schema.TableName
            Dim dt = SQL.Q(BdItem.EnsinoBasico,
                "SELECT a.Pk_AvaliacaoModuloVocacional AS Id, a.Fk_Matricula AS Matricula, a.Fk_Turma AS Turma, a.Fk_MatrizCurricular AS Matriz," &
                " a.Fk_MatrizModuloVocacional AS MatrizModulo, a.Modulo AS Modulo, a.Nota AS Nota, a.DataAvaliacao AS DataAvaliacao," &
                " m." & BAS.Matricula.Columns.Fk_Aluno & " AS Aluno, m." & BAS.Matricula.Columns.Fk_Turma & " AS TurmaMatricula, t." & BAS.Turma.Columns.Fk_Ano & " AS Ano" &
                " FROM M_AvaliacaoModuloVocacional a JOIN " & m & " m ON m." & BAS.Matricula.Columns.Pk_Matricula & " = a.Fk_Matricula" &
                " LEFT JOIN " & t & " t ON t." & BAS.Turma.Columns.Pk_Turma & " = a.Fk_Turma" &
                " WHERE a.DataAvaliacao >= @inicio AND a.DataAvaliacao < @fim" &
                " ORDER BY m." & BAS.Matricula.Columns.Fk_Aluno & ", CASE WHEN a.Fk_Turma = m." & BAS.Matricula.Columns.Fk_Turma & " THEN 0 ELSE 1 END, a.Fk_Turma, a.DataAvaliacao, a.Pk_AvaliacaoModuloVocacional",
                SQL.Parameter("inicio", inicio.Date), SQL.Parameter("fim", fim.Date.AddDays(1)))
            Dim resultado As New List(Of AvaliacaoAlunoModulo)
            For Each r As DataRow In dt.Rows
                resultado.Add(New AvaliacaoAlunoModulo With {
                    .AvaliacaoId = DadosDaConsulta.Inteiro(r("Id")),
                    .AlunoId = DadosDaConsulta.Inteiro(r("Aluno")),
                    .MatriculaId = DadosDaConsulta.Inteiro(r("Matricula")),
                    .TurmaId = DadosDaConsulta.Inteiro(r("Turma")),
                    .AnoId = DadosDaConsulta.Inteiro(r("Ano")),
                    .MatrizCurricularId = DadosDaConsulta.Inteiro(r("Matriz")),
                    .MatrizModuloVocacionalId = DadosDaConsulta.Inteiro(r("MatrizModulo")),
                    .Modulo = DadosDaConsulta.Texto(r("Modulo")),
                    .Nota = DadosDaConsulta.Texto(r("Nota")),
                    .DataAvaliacao = DadosDaConsulta.Data(r("DataAvaliacao")).GetValueOrDefault()})
            Next
            Return resultado
        End Function

    End Class

End Namespace
