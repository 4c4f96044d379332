' Stand-in for the host's InovarServices.GLOBAL_.ExportacaoMISIService: the professional, recurrent, EFA and Decree-Law 357 parts of the ministry export, read from the stand-in databases.
Imports System.Data.SqlClient
Imports System.Globalization
Imports InovarMais.Core.Shared
Imports InovarServices.DALDTOs
Imports DIDENT = InovarDal.DALIDENT
Imports DMISI = InovarDal.DALMISI
Imports BAS = InovarDal.DALENSINOBASICO
Imports PROF = InovarProfissionalDAL.DAL
Imports REC = InovarRecorrenteDAL.DAL

Namespace InovarServices.GLOBAL_

    ''' <summary>
    ''' The export's professional (InovarProfissional database), recurrent (InovarRecorrente), EFA
    ''' (InovarEducacaoFormacaoAdultos) and Decree-Law 357 parts: students, classes, grades,
    ''' absences, enrolment situations and class codes, plus the class codes and situations of the
    ''' basic-education enrolments that the writers ask for.
    ''' </summary>
    Partial Public Class ExportacaoMISIService

#Region "Escolas"

        ''' <summary>The grouping code of a school: the Escola record with that code names its grouping, else the code is its own.</summary>
        Public Function VerificaCodigoEscolaCodigoAgrupamento(CodigoEscola As String) As String
            Dim codigo = If(CodigoEscola, "").Trim()
            If codigo = "" Then Return codigo
            Dim dt = Q(BdItem.Identificacao, "SELECT * FROM [" & DIDENT.Tables.Escola & "] WHERE CodigoEscola = @CodigoEscola", P("CodigoEscola", codigo))
            For Each r As DataRow In dt.Rows
                Dim agrupamento = Texto(r, "CodigoAgrupamento")
                If agrupamento <> "" AndAlso agrupamento <> "0" Then Return agrupamento
            Next
            Return codigo
        End Function

        ''' <summary>The MISI code of the school that holds the professional courses (the school of most professional offers).</summary>
        Public Function DaCodigoEscolaProfissional() As String
            Dim id = EscolaMaisUsada(BdItem.EnsinoProfissional)
            Dim codigo = CodigoDaEscola(If(id = 0, 1, id))
            Return codigo
        End Function

        ''' <summary>The MISI code of the school that holds the recurrent courses; the code passed in when none is found.</summary>
        Public Function DaCodigoEscolaRecorrente(CodigoEscolaRecorrente As String) As String
            Dim id = EscolaMaisUsada(BdItem.InovarRecorrente)
            Dim codigo = If(id = 0, "", CodigoDaEscola(id))
            If codigo = "" Then Return CodigoEscolaRecorrente
            Return codigo
        End Function

        Private Function EscolaMaisUsada(bd As BdItem) As Integer
            Dim dt = Q(bd, "SELECT Fk_Escola, COUNT(*) AS Ofertas FROM M_OfertaCurricular WHERE Fk_Escola IS NOT NULL GROUP BY Fk_Escola ORDER BY COUNT(*) DESC, Fk_Escola")
            If dt.Rows.Count = 0 Then Return 0
            Return Inteiro(dt.Rows(0), "Fk_Escola")
        End Function

        Private Function CodigoDaEscola(idEscola As Integer) As String
            Dim dt = Q(BdItem.Identificacao, "SELECT * FROM [" & DIDENT.Tables.Escola & "] WHERE " & ChaveDe(DIDENT.Escola.Schema) & " = @IDEscola", P("IDEscola", idEscola))
            If dt.Rows.Count = 0 Then Return ""
            Return Texto(dt.Rows(0), "CodigoEscola")
        End Function

        ''' <summary>The MISI code of a school of the grouping (EscolasAgrupamento), "" when unknown.</summary>
        Private Function CodigoEscolaAgrupamento(idEscolaAgrupamento As Integer) As String
            If idEscolaAgrupamento = 0 Then Return ""
            Dim ea As New DIDENT.EscolasAgrupamento(idEscolaAgrupamento)
            If Not ea.IsLoaded Then Return ""
            Return Trim(Cadeia(ea.CodigoEscolaMISI))
        End Function

#End Region

#Region "Codigos de turma"

        ''' <summary>
        ''' The MISI id of a class: the first flag set chooses the database (EFA, then professional,
        ''' then recurrent); with no flag the class is a basic/secondary one. Professional and
        ''' recurrent classes of another school year, or of a year outside 10.º-12.º, give "".
        ''' </summary>
        Public Function ConstroiCodigoTurmaParaMISI(AnoLetivo As Integer, IDTurma As Integer, Optional Profissional As Boolean = False, Optional EFA As Boolean = False, Optional Recorrente As Boolean = False) As String
            Select Case True
                Case EFA
                    Dim dt = Q(BdItem.EducacaoFormacaoAdultos, "SELECT Designacao FROM M_Turma WHERE Pk_Turma = @IDTurma", P("IDTurma", IDTurma))
                    If dt.Rows.Count = 0 Then Return ""
                    Return "EFA_" & Texto(dt.Rows(0), "Designacao")

                Case Profissional
                    Dim dt = Q(BdItem.EnsinoProfissional, "SELECT Designacao, Fk_Ano FROM M_Turma WHERE Pk_Turma = @IDTurma AND AnoLectivo = @AnoLectivo", P("IDTurma", IDTurma), P("AnoLectivo", AnoLetivo))
                    If dt.Rows.Count = 0 Then Return ""
                    Dim nome = Texto(dt.Rows(0), "Designacao")
                    Select Case Inteiro(dt.Rows(0), "Fk_Ano")
                        Case 14 : Return "PROF_1_" & nome
                        Case 15 : Return "PROF_2_" & nome
                        Case 16 : Return "PROF_3_" & nome
                    End Select
                    Return ""

                Case Recorrente
                    Dim dt = Q(BdItem.InovarRecorrente, "SELECT Designacao, Fk_Ano FROM M_Turma WHERE Pk_Turma = @IDTurma AND AnoLectivo = @AnoLectivo", P("IDTurma", IDTurma), P("AnoLectivo", AnoLetivo))
                    If dt.Rows.Count = 0 Then Return ""
                    Dim nome = Texto(dt.Rows(0), "Designacao")
                    Dim ano = Inteiro(dt.Rows(0), "Fk_Ano")
                    If ano < 14 OrElse ano > 16 Then Return ""
                    Dim prefixo As String
                    Select Case TipoCursoRecorrente(IDTurma)
                        Case "CH" : prefixo = "RecSecCH_"
                        Case "T" : prefixo = "RecSecTec_"
                        Case "A" : prefixo = "RecSecArt_"
                        Case Else : prefixo = "RecSec_"
                    End Select
                    Return prefixo & (ano - 4) & "_" & nome

                Case Else
                    Dim dt = Q(BdItem.EnsinoBasico, "SELECT Designacao, Fk_Ano FROM M_Turma WHERE Pk_Turma = @IDTurma", P("IDTurma", IDTurma))
                    If dt.Rows.Count = 0 Then Return ""
                    Return Inteiro(dt.Rows(0), "Fk_Ano") & "_" & Texto(dt.Rows(0), "Designacao")
            End Select
        End Function

        ''' <summary>The course type of a recurrent class ("CH", "T", "A" or ""), as the secondary MISI service gives it.</summary>
        Private Shared Function TipoCursoRecorrente(IDTurma As Integer) As String
            Return New Global.InovarServices.EnsinoSecundario.MISIService().DaTipoDoCursoPelaTurma_Recorrente(IDTurma)
        End Function

#End Region

#Region "Identificacoes e codigos postais"

        ''' <summary>The identification records of the given professional students.</summary>
        Public Function DaListaIdentificacoesExportar_ProfissionalByIDAluno(ListaIDsAlunos As List(Of Integer)) As DIDENT.IdentAlunoCollection
            Return Identificacoes(ListaIDsAlunos)
        End Function

        ''' <summary>The identification records of the given recurrent students.</summary>
        Public Function DaListaIdentificacoesExportar_Recorrente(ListaIDsAlunos As List(Of Integer)) As DIDENT.IdentAlunoCollection
            Return Identificacoes(ListaIDsAlunos)
        End Function

        ''' <summary>The identification records of the given EFA students who are enrolled in one of the classes (keys of ListaTurmas).</summary>
        Public Function DaListaIdentificacoesExportar_EFA(ListaTurmas As Dictionary(Of Integer, Integer), ListaIDsAlunos As List(Of Integer)) As DIDENT.IdentAlunoCollection
            Dim ps As New List(Of SqlParameter)
            Dim dt = Q(BdItem.EducacaoFormacaoAdultos, "SELECT DISTINCT Fk_Aluno FROM M_Matricula WHERE Fk_Turma IN (" & InList("t", ListaTurmas.Keys, ps) & ")", ps.ToArray())
            Dim pedidos As New HashSet(Of Integer)(If(ListaIDsAlunos, New List(Of Integer)))
            Dim alunos = dt.Rows.Cast(Of DataRow)().Select(Function(r) Inteiro(r, "Fk_Aluno")).Where(Function(id) pedidos.Contains(id)).ToList()
            Return Identificacoes(alunos)
        End Function

        Private Function Identificacoes(ids As List(Of Integer)) As DIDENT.IdentAlunoCollection
            Return New DIDENT.IdentAlunoCollection().Where(DIDENT.IdentAluno.Columns.Pk_IdentAluno, SubSonic.Comparison.In, If(ids, New List(Of Integer)).Distinct().ToList()).Load()
        End Function

        ''' <summary>The postal codes of the students' addresses.</summary>
        Public Function DaListaCodigosPostaisExportar(Identificacoes As DIDENT.IdentAlunoCollection) As DMISI.T_Codigos_PostaiCollection
            Return CodigosPostais(CodigosPostaisDosAlunos(Identificacoes))
        End Function

        ''' <summary>The postal codes of the professional students' addresses and of their professional guardians' addresses.</summary>
        Public Function DaListaCodigosPostaisExportarProfissional(Identificacoes As DIDENT.IdentAlunoCollection) As DMISI.T_Codigos_PostaiCollection
            Dim ids = CodigosPostaisDosAlunos(Identificacoes)
            Dim alunos = Identificacoes.Select(Function(a) CInt(a.Pk_IdentAluno)).Distinct().ToList()
            If alunos.Count > 0 Then
                Dim ps As New List(Of SqlParameter)
                Dim dt = Q(BdItem.EnsinoProfissional,
                           "SELECT DISTINCT e.Fk_CodigoPostal FROM M_Matricula m " &
                           "JOIN M_EncarregadoEducacao e ON e.Pk_EncarregadoEducacao = m.EncarregadoEducacao " &
                           "WHERE m.Fk_Aluno IN (" & InList("a", alunos, ps) & ") AND e.Fk_CodigoPostal IS NOT NULL", ps.ToArray())
                ids.AddRange(dt.Rows.Cast(Of DataRow)().Select(Function(r) Inteiro(r, "Fk_CodigoPostal")))
            End If
            Return CodigosPostais(ids)
        End Function

        Private Function CodigosPostaisDosAlunos(Identificacoes As DIDENT.IdentAlunoCollection) As List(Of Integer)
            Dim ids As New List(Of Integer)
            For Each a In Identificacoes
                If a.Id_Codigo_PostalHasValue Then ids.Add(CInt(a.Id_Codigo_Postal))
            Next
            Return ids
        End Function

        Private Function CodigosPostais(ids As List(Of Integer)) As DMISI.T_Codigos_PostaiCollection
            Return New DMISI.T_Codigos_PostaiCollection().Where(DMISI.T_Codigos_Postai.Columns.Id, SubSonic.Comparison.In, ids.Where(Function(i) i <> 0).Distinct().ToList()).Load()
        End Function

#End Region

#Region "Turmas"

        ''' <summary>The professional classes of the school year flagged for export, with their director and their subjects' teachers.</summary>
        Public Function DaListaTurmasExportarMISI_Profissional(CodigoEscola As String, AnoLectivo As Integer) As List(Of DTOTurmaMISI)
            Dim dt = Q(BdItem.EnsinoProfissional,
                       "SELECT t.Pk_Turma, t.Fk_EscolaAgrupamento, t.Fk_ProfessorDirectorTurma, " &
                       "mc.Pk_MatrizCurricular, mc.Fk_Disciplina, mc.CodigoMISI, mc.ParametroMISI, op.Fk_Professor, op.CargaHoraria " &
                       "FROM M_Turma t " &
                       "LEFT JOIN M_OfertaCurricular oc ON oc.Fk_Turma = t.Pk_Turma " &
                       "LEFT JOIN C_DistribuicaoCurricular dc ON dc.Pk_DistribuicaoCurricular = oc.Fk_DistribuicaoCurricular " &
                       "LEFT JOIN C_MatrizCurricular mc ON mc.Pk_MatrizCurricular = dc.Fk_MatrizCurricular " &
                       "LEFT JOIN M_OfertaTurno ot ON ot.Fk_OfertaCurricular = oc.Pk_OfertaCurricular " &
                       "LEFT JOIN M_OfertaProfessor op ON op.Fk_OfertaTurno = ot.Pk_OfertaTurno " &
                       "WHERE t.AnoLectivo = @AnoLectivo AND t.ExportarTurmaParaMISI <> 0 " &
                       "ORDER BY t.Pk_Turma, mc.Pk_MatrizCurricular", P("AnoLectivo", AnoLectivo))
            Return Turmas(dt, CodigoEscola, Function(id) ConstroiCodigoTurmaParaMISI(AnoLectivo, id, True, False, False))
        End Function

        ''' <summary>The recurrent classes of the school year flagged for export, with their director and their subjects' teachers.</summary>
        Public Function DaListaTurmasExportarMISI_Recorrente(CodigoEscola As String, AnoLectivo As Integer) As List(Of DTOTurmaMISI)
            Dim dt = Q(BdItem.InovarRecorrente,
                       "SELECT t.Pk_Turma, t.Fk_ProfessorDirectorTurma, " &
                       "mc.Pk_MatrizCurricular, mc.Fk_Disciplina, mc.CodigoMISI, mc.ParametroMISI, op.Fk_Professor, op.CargaHoraria " &
                       "FROM M_Turma t " &
                       "LEFT JOIN M_OfertaCurricular oc ON oc.Fk_Turma = t.Pk_Turma " &
                       "LEFT JOIN C_MatrizCurricular mc ON mc.Pk_MatrizCurricular = oc.Fk_MatrizCurricular " &
                       "LEFT JOIN M_OfertaTurno ot ON ot.Fk_OfertaCurricular = oc.Pk_OfertaCurricular " &
                       "LEFT JOIN M_OfertaProfessor op ON op.Fk_OfertaTurno = ot.Pk_OfertaTurno " &
                       "WHERE t.AnoLectivo = @AnoLectivo AND t.ExportarMISI <> 0 " &
                       "ORDER BY t.Pk_Turma, mc.Pk_MatrizCurricular", P("AnoLectivo", AnoLectivo))
            Return Turmas(dt, CodigoEscola, Function(id) ConstroiCodigoTurmaParaMISI(AnoLectivo, id, False, False, True))
        End Function

        ''' <summary>The EFA classes given (keys of ListaTurmas), with their director and their subjects' teachers.</summary>
        Public Function DaListaTurmasExportarMISI_EFA(ListaTurmas As Dictionary(Of Integer, Integer)) As List(Of DTOTurmaMISI)
            Dim ps As New List(Of SqlParameter)
            Dim dt = Q(BdItem.EducacaoFormacaoAdultos,
                       "SELECT t.Pk_Turma, t.Fk_ProfessorDirectorTurma, " &
                       "d.Pk_DisciplinaTurma AS Pk_MatrizCurricular, d.Pk_DisciplinaTurma AS Fk_Disciplina, d.CodigoMISI, d.ParametroMISI, d.Fk_Professor, d.NumeroTempos AS CargaHoraria " &
                       "FROM M_Turma t LEFT JOIN M_DisciplinaTurma d ON d.Fk_Turma = t.Pk_Turma " &
                       "WHERE t.Pk_Turma IN (" & InList("t", ListaTurmas.Keys, ps) & ") " &
                       "ORDER BY t.Pk_Turma, d.Pk_DisciplinaTurma", ps.ToArray())
            Dim codigoEscola = CodigoDaEscola(1)
            Return Turmas(dt, codigoEscola, Function(id) ConstroiCodigoTurmaParaMISI(0, id, False, True, False))
        End Function

        ''' <summary>
        ''' One DTOTurmaMISI per class of the rows (Pk_Turma, Fk_EscolaAgrupamento?, Fk_ProfessorDirectorTurma,
        ''' Pk_MatrizCurricular, Fk_Disciplina, CodigoMISI, ParametroMISI, Fk_Professor, CargaHoraria), with
        ''' one subject entry per subject and teacher (the teacher's periods summed).
        ''' </summary>
        Private Function Turmas(dt As DataTable, codigoEscola As String, codigoTurma As Func(Of Integer, String)) As List(Of DTOTurmaMISI)
            Dim lista As New List(Of DTOTurmaMISI)
            Dim professores As New Dictionary(Of Integer, DIDENT.Professor)
            For Each grupo In dt.Rows.Cast(Of DataRow)().GroupBy(Function(r) Inteiro(r, "Pk_Turma"))
                Dim primeira = grupo.First()
                Dim escola = CodigoEscolaAgrupamento(Inteiro(primeira, "Fk_EscolaAgrupamento"))
                Dim turma As New DTOTurmaMISI With {
                    .PK_Turma = grupo.Key,
                    .Codigo_Turma = codigoTurma(grupo.Key),
                    .CodigoEscola_MISI = If(escola = "", codigoEscola, escola),
                    .NIF_DT = CInt(Val(NifProfessor(Professor(Inteiro(primeira, "Fk_ProfessorDirectorTurma"), professores))))}
                For Each r In grupo
                    Dim prof = Professor(Inteiro(r, "Fk_Professor"), professores)
                    If prof Is Nothing Then Continue For
                    Dim nif = NifProfessor(prof)
                    Dim matriz = Inteiro(r, "Pk_MatrizCurricular")
                    Dim tempos = Real(r, "CargaHoraria")
                    Dim existente = turma.Lista_Disciplinas.Find(Function(d) d.PK_Disciplina = Disciplina(r) AndAlso d.NIF_Professor = nif AndAlso d.CodigoDisciplina_MISI = CInt(Val(Texto(r, "CodigoMISI"))))
                    If existente IsNot Nothing Then
                        existente.Numero_Tempos += tempos
                        Continue For
                    End If
                    turma.Lista_Disciplinas.Add(New DTODisciplinaProfessorTurmaMISI With {
                        .PK_Disciplina = Disciplina(r),
                        .CodigoDisciplina_MISI = CInt(Val(Texto(r, "CodigoMISI"))),
                        .Parametro_Disciplina = Texto(r, "ParametroMISI"),
                        .NIF_Professor = nif,
                        .Numero_Tempos = tempos,
                        .Professor_Externo = Logico(prof.ProfessorExternoEscola),
                        .duracaoTempo = MinutosTempoLectivo})
                Next
                lista.Add(turma)
            Next
            Return lista
        End Function

        ''' <summary>The length of a lesson period, in minutes, of these courses.</summary>
        Private Const MinutosTempoLectivo As Integer = 45

        Private Shared Function Disciplina(r As DataRow) As Integer
            Dim id = Inteiro(r, "Fk_Disciplina")
            Return If(id = 0, Inteiro(r, "Pk_MatrizCurricular"), id)
        End Function

        Private Shared Function Professor(id As Integer, cache As Dictionary(Of Integer, DIDENT.Professor)) As DIDENT.Professor
            If id = 0 Then Return Nothing
            Dim p As DIDENT.Professor = Nothing
            If Not cache.TryGetValue(id, p) Then
                p = New DIDENT.Professor(id)
                If Not p.IsLoaded Then p = Nothing
                cache(id) = p
            End If
            Return p
        End Function

        Private Shared Function NifProfessor(p As DIDENT.Professor) As String
            If p Is Nothing Then Return "0"
            Return Trim(Cadeia(p.NumeroContribuinte))
        End Function

#End Region

#Region "Classificacoes e faltas"

        ''' <summary>The professional subject grades of one term (1 to 3) of the school year, given up to DataExportacao, per enrolment.</summary>
        Public Function ConstroiListaNotasProfissional(Periodo As Integer, AnoLectivo As Integer, DataExportacao As Date) As Dictionary(Of Integer, List(Of DTOClassificacoesMISI))
            Dim dt = Q(BdItem.EnsinoProfissional,
                       "SELECT c.Fk_Matricula, c.Nota, c.NotaFinal, c.NotaExame, c.DataAvaliacao, mc.Pk_MatrizCurricular, mc.Fk_Disciplina, mc.CodigoMISI, mc.ParametroMISI " &
                       "FROM M_Classificacao c " &
                       "JOIN M_Matricula m ON m.Pk_Matricula = c.Fk_Matricula " &
                       "JOIN M_OfertaCurricular oc ON oc.Pk_OfertaCurricular = c.Fk_OfertaCurricular " &
                       "JOIN M_Turma t ON t.Pk_Turma = oc.Fk_Turma " &
                       "JOIN C_DistribuicaoCurricular dc ON dc.Pk_DistribuicaoCurricular = oc.Fk_DistribuicaoCurricular " &
                       "JOIN C_MatrizCurricular mc ON mc.Pk_MatrizCurricular = dc.Fk_MatrizCurricular " &
                       "WHERE t.AnoLectivo = @AnoLectivo AND c.Periodo = @Periodo AND m.ExportarMISI <> 0 " &
                       "AND (c.DataAvaliacao IS NULL OR c.DataAvaliacao < @DataLimite) " &
                       "ORDER BY c.Fk_Matricula, mc.Pk_MatrizCurricular, c.DataAvaliacao",
                       P("AnoLectivo", AnoLectivo), P("Periodo", Periodo), P("DataLimite", DataExportacao.Date.AddDays(1)))
            Return Notas(dt)
        End Function

        ''' <summary>The recurrent subject grades of one term (1 to 3) of the school year, given up to DataExportacao, per enrolment.</summary>
        Public Function ConstroiListaNotasRecorrente(Periodo As Integer, AnoLectivo As Integer, DataExportacao As Date) As Dictionary(Of Integer, List(Of DTOClassificacoesMISI))
            Dim dt = Q(BdItem.InovarRecorrente,
                       "SELECT c.Fk_Matricula, c.Nota, c.NotaFinal, c.NotaExame, c.DataAvaliacao, mc.Pk_MatrizCurricular, mc.Fk_Disciplina, mc.CodigoMISI, mc.ParametroMISI " &
                       "FROM M_Classificacao c " &
                       "JOIN M_Matricula m ON m.Pk_Matricula = c.Fk_Matricula " &
                       "JOIN M_OfertaCurricular oc ON oc.Pk_OfertaCurricular = c.Fk_OfertaCurricular " &
                       "JOIN M_Turma t ON t.Pk_Turma = oc.Fk_Turma " &
                       "JOIN C_MatrizCurricular mc ON mc.Pk_MatrizCurricular = oc.Fk_MatrizCurricular " &
                       "WHERE t.AnoLectivo = @AnoLectivo AND c.Periodo = @Periodo AND m.ExportarAlunoMISI <> 0 " &
                       "AND (c.DataAvaliacao IS NULL OR c.DataAvaliacao < @DataLimite) " &
                       "ORDER BY c.Fk_Matricula, mc.Pk_MatrizCurricular, c.DataAvaliacao",
                       P("AnoLectivo", AnoLectivo), P("Periodo", Periodo), P("DataLimite", DataExportacao.Date.AddDays(1)))
            Return Notas(dt)
        End Function

        ''' <summary>One grade per enrolment and subject: the latest one given.</summary>
        Private Shared Function Notas(dt As DataTable) As Dictionary(Of Integer, List(Of DTOClassificacoesMISI))
            Dim resultado As New Dictionary(Of Integer, List(Of DTOClassificacoesMISI))
            For Each r As DataRow In dt.Rows
                Dim idMatricula = Inteiro(r, "Fk_Matricula")
                Dim lista As List(Of DTOClassificacoesMISI) = Nothing
                If Not resultado.TryGetValue(idMatricula, lista) Then
                    lista = New List(Of DTOClassificacoesMISI)
                    resultado.Add(idMatricula, lista)
                End If
                Dim matriz = Inteiro(r, "Pk_MatrizCurricular")
                lista.RemoveAll(Function(c) c.FK_MatrizCurricular = matriz)
                Dim exame = Texto(r, "NotaExame")
                lista.Add(New DTOClassificacoesMISI With {
                    .FK_Disciplina = Disciplina(r),
                    .FK_MatrizCurricular = matriz,
                    .CodMISI_Disc = Texto(r, "CodigoMISI"),
                    .Parametro_Disciplina = Texto(r, "ParametroMISI"),
                    .Mostra_Disciplina = True,
                    .Nota_Disciplina = Texto(r, "Nota"),
                    .NotaFinal_Disciplina = Texto(r, "NotaFinal"),
                    .Nota_Exame = If(exame = "", "-1", exame),
                    .NotaExameFaseDois = "-1",
                    .Alinea_Disciplina = ""})
            Next
            Return resultado
        End Function

        ''' <summary>The professional absences of the school year, per enrolment, class, subject and term.</summary>
        Public Function ConstroiListaFaltasProfissional(IDEscola As Integer, AnoLectivo As Integer) As Dictionary(Of Integer, List(Of DTOFaltasMISI))
            Dim dt = Q(BdItem.EnsinoProfissional,
                       "SELECT f.Fk_Matricula, oc.Fk_Turma, dc.Fk_MatrizCurricular, f.Data, f.Justificada " &
                       "FROM M_Falta f " &
                       "JOIN M_OfertaCurricular oc ON oc.Pk_OfertaCurricular = f.Fk_OfertaCurricular " &
                       "JOIN M_Turma t ON t.Pk_Turma = oc.Fk_Turma " &
                       "JOIN C_DistribuicaoCurricular dc ON dc.Pk_DistribuicaoCurricular = oc.Fk_DistribuicaoCurricular " &
                       "WHERE t.AnoLectivo = @AnoLectivo AND oc.Fk_Escola = @IDEscola",
                       P("AnoLectivo", AnoLectivo), P("IDEscola", IDEscola))
            Return Faltas(dt, AnoLectivo)
        End Function

        ''' <summary>The recurrent absences of the school year, per enrolment, class, subject and term.</summary>
        Public Function ConstroiListaFaltasRecorrente(IDEscola As Integer, AnoLectivo As Integer) As Dictionary(Of Integer, List(Of DTOFaltasMISI))
            Dim dt = Q(BdItem.InovarRecorrente,
                       "SELECT f.Fk_Matricula, oc.Fk_Turma, oc.Fk_MatrizCurricular, f.Data, f.Justificada " &
                       "FROM M_Falta f " &
                       "JOIN M_OfertaCurricular oc ON oc.Pk_OfertaCurricular = f.Fk_OfertaCurricular " &
                       "JOIN M_Turma t ON t.Pk_Turma = oc.Fk_Turma " &
                       "WHERE t.AnoLectivo = @AnoLectivo AND oc.Fk_Escola = @IDEscola",
                       P("AnoLectivo", AnoLectivo), P("IDEscola", IDEscola))
            Return Faltas(dt, AnoLectivo)
        End Function

        ''' <summary>Counts the absence rows per enrolment, class, subject and term; the term comes from the school year's term dates.</summary>
        Private Shared Function Faltas(dt As DataTable, AnoLectivo As Integer) As Dictionary(Of Integer, List(Of DTOFaltasMISI))
            Dim ano As New DIDENT.AnoLectivo(DIDENT.AnoLectivo.Columns.Ano, AnoLectivo)
            Dim resultado As New Dictionary(Of Integer, List(Of DTOFaltasMISI))
            For Each r As DataRow In dt.Rows
                Dim idMatricula = Inteiro(r, "Fk_Matricula")
                Dim turma = Inteiro(r, "Fk_Turma")
                Dim matriz = Inteiro(r, "Fk_MatrizCurricular")
                Dim periodo = PeriodoDaData(ano, DataCol(r, "Data"))
                Dim lista As List(Of DTOFaltasMISI) = Nothing
                If Not resultado.TryGetValue(idMatricula, lista) Then
                    lista = New List(Of DTOFaltasMISI)
                    resultado.Add(idMatricula, lista)
                End If
                Dim falta = lista.Find(Function(f) f.FK_Turma = turma AndAlso f.FK_MatrizCurricular = matriz AndAlso f.Periodo_Lectivo = periodo)
                If falta Is Nothing Then
                    falta = New DTOFaltasMISI With {.FK_Turma = turma, .FK_MatrizCurricular = matriz, .Periodo_Lectivo = periodo}
                    lista.Add(falta)
                End If
                If Booleano(r, "Justificada") Then
                    falta.Faltas_Justificadas += 1
                Else
                    falta.Faltas_Injustificadas += 1
                End If
            Next
            Return resultado
        End Function

        ''' <summary>The term (1 to 3) of a date: the last term that starts on or before it; 1 before the second term or without dates.</summary>
        Private Shared Function PeriodoDaData(ano As DIDENT.AnoLectivo, d As Date?) As Integer
            If Not d.HasValue OrElse Not ano.IsLoaded Then Return 1
            Dim p3 As Date? = DataDe(ano.P3DataInicio)
            Dim p2 As Date? = DataDe(ano.P2DataInicio)
            If p3.HasValue AndAlso p3.Value > Date.MinValue AndAlso d.Value >= p3.Value Then Return 3
            If p2.HasValue AndAlso p2.Value > Date.MinValue AndAlso d.Value >= p2.Value Then Return 2
            Return 1
        End Function

#End Region

#Region "Situacao e numero de matriculas"

        ''' <summary>How many times the student enrolled in this professional school year (IDAno) up to the class's school year; at least 1.</summary>
        Public Function DaNumeroMatriculasAlunosProfissional(IDAluno As Integer, IDAno As Integer, IDTurma As Integer) As Integer
            Return NumeroMatriculasProgramas(BdItem.EnsinoProfissional, IDAluno, IDAno, IDTurma)
        End Function

        ''' <summary>How many times the student enrolled in this recurrent school year (IDAno) up to the class's school year; at least 1.</summary>
        Public Function DaNumeroMatriculasAlunosRecorrente(IDAluno As Integer, IDAno As Integer, IDTurma As Integer) As Integer
            Return NumeroMatriculasProgramas(BdItem.InovarRecorrente, IDAluno, IDAno, IDTurma)
        End Function

        Private Function NumeroMatriculasProgramas(bd As BdItem, IDAluno As Integer, IDAno As Integer, IDTurma As Integer) As Integer
            Dim dt = Q(bd,
                       "SELECT COUNT(DISTINCT m.Pk_Matricula) AS Numero FROM M_Matricula m " &
                       "JOIN M_LinhaMatricula l ON l.Fk_Matricula = m.Pk_Matricula " &
                       "JOIN M_OfertaTurno ot ON ot.Pk_OfertaTurno = l.Fk_OfertaTurno " &
                       "JOIN M_OfertaCurricular oc ON oc.Pk_OfertaCurricular = ot.Fk_OfertaCurricular " &
                       "JOIN M_Turma t ON t.Pk_Turma = oc.Fk_Turma " &
                       "WHERE m.Fk_Aluno = @IDAluno AND t.Fk_Ano = @IDAno " &
                       "AND t.AnoLectivo <= IFNULL((SELECT AnoLectivo FROM M_Turma WHERE Pk_Turma = @IDTurma), t.AnoLectivo)",
                       P("IDAluno", IDAluno), P("IDAno", IDAno), P("IDTurma", IDTurma))
            Dim n = If(dt.Rows.Count = 0, 0, Inteiro(dt.Rows(0), "Numero"))
            Return Math.Max(1, n)
        End Function

        ''' <summary>How many basic/secondary enrolments the student has in this school year (IDAno) up to this enrolment; at least 1.</summary>
        Public Function DaNumeroMatriculasAlunos(IDAluno As Integer, IDMatricula As Integer, IDAno As Integer) As Integer
            Dim dt = Q(BdItem.EnsinoBasico,
                       "SELECT COUNT(*) AS Numero FROM M_Matricula m " &
                       "WHERE m.Fk_Aluno = @IDAluno AND m.Fk_Nivel = @IDAno " &
                       "AND (m.Pk_Matricula = @IDMatricula OR IFNULL(m.DataMatricula, '') <= IFNULL((SELECT DataMatricula FROM M_Matricula WHERE Pk_Matricula = @IDMatricula), IFNULL(m.DataMatricula, '')))",
                       P("IDAluno", IDAluno), P("IDAno", IDAno), P("IDMatricula", IDMatricula))
            Dim n = If(dt.Rows.Count = 0, 0, Inteiro(dt.Rows(0), "Numero"))
            Return Math.Max(1, n)
        End Function

        ''' <summary>
        ''' The situation of a professional enrolment as "code#date#destination#destination type"
        ''' (ministry codes: 1 enrolled, 5 reactivated, 6 mobility, 7 locked, 8 transferred, 11
        ''' integrated CEI, 15 integrated CNO; "0###" when none applies). A situation dated after
        ''' DataMaxima does not count yet.
        ''' </summary>
        Public Function DaValoresSituacaoMatriculaAlunoProfissional(IDMatricula As Integer, DataMaxima As String) As String
            Return SituacaoProgramas(BdItem.EnsinoProfissional, IDMatricula, DataMaxima, True)
        End Function

        ''' <summary>The situation of a recurrent enrolment, as DaValoresSituacaoMatriculaAlunoProfissional gives it.</summary>
        Public Function DaValoresSituacaoMatriculaAlunoRecorrente(IDMatricula As Integer, DataMaxima As String) As String
            Return SituacaoProgramas(BdItem.InovarRecorrente, IDMatricula, DataMaxima, False)
        End Function

        Private Function SituacaoProgramas(bd As BdItem, IDMatricula As Integer, DataMaxima As String, profissional As Boolean) As String
            Dim dt = Q(bd,
                       "SELECT l.Fk_SituacaoMatricula, l.DataSituacao, m.DataMatricula FROM M_LinhaMatricula l " &
                       "JOIN M_Matricula m ON m.Pk_Matricula = l.Fk_Matricula " &
                       "WHERE l.Fk_Matricula = @IDMatricula " &
                       "GROUP BY l.Fk_SituacaoMatricula, l.DataSituacao, m.DataMatricula " &
                       "ORDER BY l.Fk_SituacaoMatricula", P("IDMatricula", IDMatricula))
            If dt.Rows.Count = 0 Then Return "0###"
            Dim limite = ParaData(DataMaxima)
            Dim r = dt.Rows(0)
            Dim situacao = Inteiro(r, "Fk_SituacaoMatricula")
            Dim dataSituacao = DataCol(r, "DataSituacao")
            If dataSituacao.HasValue AndAlso limite.HasValue AndAlso dataSituacao.Value.Date > limite.Value.Date Then situacao = 1
            Dim ds = TextoData(dataSituacao)
            Select Case situacao
                Case 1, 6, 7
                    Return "1#" & TextoData(DataCol(r, "DataMatricula")) & "##"
                Case 2
                    Return "7#" & ds & "##"
                Case 3
                    Dim destino = Q(bd, "SELECT mt.NomeEscola, te.CodigoMISI FROM M_MatriculaTransferida mt " &
                                        "LEFT JOIN T_TipologiaEscolaMISI te ON te.Pk_TipologiaEscolaMISI = mt.Fk_TipologiaEscolaMISI " &
                                        "WHERE mt.Fk_Matricula = @IDMatricula", P("IDMatricula", IDMatricula))
                    If destino.Rows.Count = 0 Then Return "8#" & ds & "##"
                    Return "8#" & ds & "#" & Texto(destino.Rows(0), "NomeEscola") & "#" & Texto(destino.Rows(0), "CodigoMISI")
                Case 4
                    Return "11#" & ds & "##"
                Case 5
                    Return If(dt.Rows.Count = 1, "5###", "0###")
                Case 10
                    Return "6#" & ds & "##"
                Case 8
                    Return If(profissional, "15#" & ds & "##", "0###")
                Case 11
                    Return "15#" & ds & "##"
            End Select
            Return "0###"
        End Function

        ''' <summary>The situation of a basic-education enrolment, as "code#date#destination#destination type".</summary>
        Public Function DaValoresSituacaoMatriculaAluno(IDMatricula As Integer, DataMaxima As String) As String
            Return SituacaoRegular(IDMatricula, DataMaxima)
        End Function

        ''' <summary>The situation of a secondary enrolment (same database and codes as the basic one).</summary>
        Public Function DaValoresSituacaoMatriculaSecundario(IDMatricula As Integer, DataMaxima As String) As String
            Return SituacaoRegular(IDMatricula, DataMaxima)
        End Function

        Private Function SituacaoRegular(IDMatricula As Integer, DataMaxima As String) As String
            Dim dt = Q(BdItem.EnsinoBasico, "SELECT Fk_SituacaoDaMatricula, DataSituacaoDaMatricula, DataMatricula FROM M_Matricula WHERE Pk_Matricula = @IDMatricula", P("IDMatricula", IDMatricula))
            If dt.Rows.Count = 0 Then Return "0###"
            Dim r = dt.Rows(0)
            Dim limite = ParaData(DataMaxima)
            Dim situacao = Inteiro(r, "Fk_SituacaoDaMatricula")
            Dim dataSituacao = DataCol(r, "DataSituacaoDaMatricula")
            If dataSituacao.HasValue AndAlso limite.HasValue AndAlso dataSituacao.Value.Date > limite.Value.Date Then situacao = 1
            Dim ds = TextoData(dataSituacao)
            Select Case situacao
                Case 2
                    Return "7#" & ds & "##"
                Case 3
                    Dim destino = Q(BdItem.EnsinoBasico, "SELECT NomeEscola, Fk_TipologiaEscolaMISI FROM [" & BAS.Tables.MatriculaTransferida & "] WHERE Fk_Matricula = @IDMatricula", P("IDMatricula", IDMatricula))
                    If destino.Rows.Count = 0 Then Return "8#" & ds & "##"
                    Return "8#" & ds & "#" & Texto(destino.Rows(0), "NomeEscola") & "#" & Texto(destino.Rows(0), "Fk_TipologiaEscolaMISI")
                Case 4
                    Return "11#" & ds & "##"
                Case 10
                    Return "6#" & ds & "##"
                Case 11
                    Return "15#" & ds & "##"
            End Select
            Return "1#" & TextoData(DataCol(r, "DataMatricula")) & "##"
        End Function

        ''' <summary>
        ''' The situation of an EFA enrolment, as "code#date#destination#destination type": its own
        ''' situation once dated up to DataMaxima, else enrolled (1) since its enrolment date, or
        ''' since the moment-zero reference date when it has none.
        ''' </summary>
        Public Function DaValoresSituacaoMatriculaAlunoEFA(IDMatricula As Integer, DataMaxima As String, DataLimiteMomentoZero As String) As String
            Dim dt = Q(BdItem.EducacaoFormacaoAdultos, "SELECT Data, Fk_SituacaoMatricula, DataSituacao FROM M_Matricula WHERE Pk_Matricula = @IDMatricula", P("IDMatricula", IDMatricula))
            If dt.Rows.Count = 0 Then Return "0###"
            Dim r = dt.Rows(0)
            Dim limite = ParaData(DataMaxima)
            Dim situacao = Inteiro(r, "Fk_SituacaoMatricula")
            Dim dataSituacao = DataCol(r, "DataSituacao")
            If dataSituacao.HasValue AndAlso limite.HasValue AndAlso dataSituacao.Value.Date > limite.Value.Date Then situacao = 1
            Dim ds = TextoData(dataSituacao)
            Select Case situacao
                Case 2 : Return "7#" & ds & "##"
                Case 3 : Return "8#" & ds & "##"
                Case 4 : Return "11#" & ds & "##"
                Case 10 : Return "6#" & ds & "##"
                Case 11 : Return "15#" & ds & "##"
            End Select
            Dim dataMatricula = DataCol(r, "Data")
            Return "1#" & If(dataMatricula.HasValue, TextoData(dataMatricula), If(DataLimiteMomentoZero, "")) & "##"
        End Function

        ''' <summary>The final code of an active professional enrolment: 4 course completed (certificate), 5 last year not completed, 2 passes the year.</summary>
        Public Function DaCodMISISituacaoMatriculaConcluiuCurso(IDMatricula As Integer, IDTurma As Integer) As Integer
            Dim habilitacao As New PROF.Habilitacao(PROF.Habilitacao.Columns.Fk_Matricula, IDMatricula)
            If habilitacao.IsLoaded AndAlso habilitacao.DataCartaCursoHasValue Then Return 4
            Dim turma As New PROF.Turma(IDTurma)
            Return If(turma.IsLoaded AndAlso turma.Fk_Ano = 16, 5, 2)
        End Function

        ''' <summary>The final code of an active recurrent enrolment: 4 course completed (certificate of the student), 5 last year not completed, 2 passes the year.</summary>
        Public Function DaCodMISISituacaoMatriculaConcluiuCursoRecorrente(IDMatricula As Integer, IDTurma As Integer) As Integer
            Dim matricula As New REC.Matricula(IDMatricula)
            If matricula.IsLoaded Then
                Dim habilitacao As New REC.HabilitacoesRecorrente(REC.HabilitacoesRecorrente.Columns.Fk_Aluno, matricula.Fk_Aluno)
                If habilitacao.IsLoaded AndAlso habilitacao.DataCartaCursoHasValue AndAlso habilitacao.DataCartaCurso <> New Date(1900, 1, 1) Then Return 4
            End If
            Dim turma As New REC.Turma(IDTurma)
            Return If(turma.IsLoaded AndAlso turma.Fk_Ano = 16, 5, 2)
        End Function

        ''' <summary>
        ''' The year-end code of a basic enrolment from its outcome text: 2 passes, 3 does not pass,
        ''' 4 approved/completed, 5 not approved/not completed, 12 school certificate, 10 still
        ''' being assessed (also pre-school and exam-only years).
        ''' </summary>
        Public Function VerificaAlunoTransitaAno_Basico(IDMatricula As Integer) As Integer
            Dim dt = Q(BdItem.EnsinoBasico, "SELECT TransitaExtenso, Fk_Nivel FROM M_Matricula WHERE Pk_Matricula = @IDMatricula", P("IDMatricula", IDMatricula))
            If dt.Rows.Count = 0 Then Return 10
            Dim nivel = Inteiro(dt.Rows(0), "Fk_Nivel")
            If {1, 2, 3, 4, 18, 21, 42}.Contains(nivel) Then Return 10
            Dim codigo = CodigoTransita(Texto(dt.Rows(0), "TransitaExtenso"))
            Return If(codigo = 0, 3, codigo)
        End Function

        ''' <summary>
        ''' The outcome of a PIEF enrolment: (4, conclusion date) when it concluded up to DataMaxima
        ''' (any date when DataMaxima is ""), else the code of its outcome text dated at its
        ''' situation date; (0, "") when there is none.
        ''' </summary>
        Public Function VerificaAlunoTransitaAno_PIEF(IDMatricula As Integer, DataMaxima As String) As Tuple(Of Integer, String)
            Dim dt = Q(BdItem.EnsinoBasico, "SELECT DataConclusaoPIEF, TransitaExtenso, DataSituacaoDaMatricula FROM M_Matricula WHERE Pk_Matricula = @IDMatricula", P("IDMatricula", IDMatricula))
            If dt.Rows.Count = 0 Then Return Tuple.Create(0, "")
            Dim r = dt.Rows(0)
            Dim limite = ParaData(DataMaxima)
            Dim conclusao = DataCol(r, "DataConclusaoPIEF")
            If conclusao.HasValue AndAlso conclusao.Value.Year > 1900 AndAlso (Not limite.HasValue OrElse conclusao.Value.Date <= limite.Value.Date) Then
                Return Tuple.Create(4, TextoData(conclusao))
            End If
            Dim codigo = CodigoTransita(Texto(r, "TransitaExtenso"))
            If codigo = 0 Then Return Tuple.Create(0, "")
            Return Tuple.Create(codigo, TextoData(DataCol(r, "DataSituacaoDaMatricula")))
        End Function

        Private Shared Function CodigoTransita(texto As String) As Integer
            Select Case Trim(texto).ToUpperInvariant()
                Case "TRANSITA" : Return 2
                Case "NÃO TRANSITA", "NAO TRANSITA" : Return 3
                Case "APROVADO", "CONCLUIU" : Return 4
                Case "NÃO APROVADO", "NAO APROVADO", "NÃO CONCLUIU", "NAO CONCLUIU" : Return 5
                Case "CERTIFICADO ESCOLAR" : Return 12
                Case "EM PROC. AVALIAÇÃO", "EM PROC. AVALIACAO" : Return 10
            End Select
            Return 0
        End Function

#End Region

#Region "Tipo de curso"

        ''' <summary>{CEF type, MISI course code} of a basic/secondary CEF class: the type from its school year (1-3 basic, 4-7 secondary), the code from its course.</summary>
        Public Function Da_Tipo_Curso_CEF(IDTurma As Integer) As List(Of Integer)
            Dim ano As Integer
            Dim curso = CursoDaTurmaBasico(IDTurma, ano)
            Dim tipo As Integer
            Select Case ano
                Case 18, 19, 20 : tipo = 1
                Case 21, 22 : tipo = 2
                Case 23 : tipo = 3
                Case 42 : tipo = 4
                Case 43 : tipo = 5
                Case 44 : tipo = 6
                Case 45 : tipo = 7
            End Select
            Dim codigo = 0
            If curso <> 0 Then
                Dim mapa = New DMISI.CursosCEF_CodigoMISICollection().Where(DMISI.CursosCEF_CodigoMISI.Columns.Fk_Curso, curso).Load()
                If mapa.Count > 0 Then codigo = Numero(mapa(0).CodigoCursoMISI)
            End If
            Return New List(Of Integer) From {tipo, codigo}
        End Function

        ''' <summary>{type, MISI code} of a vocational class: type 1 (2nd cycle), 2 (3rd cycle) or 5 (secondary), from its school year; the code is the class's vocational training area.</summary>
        Public Function Da_Tipo_Curso_Vocacional(IDTurma As Integer) As List(Of Integer)
            Dim ano As Integer
            CursoDaTurmaBasico(IDTurma, ano)
            Dim tipo As Integer
            Select Case ano
                Case 48, 50, 51 : tipo = 1
                Case 49, 52, 53, 54, 55, 56 : tipo = 2
                Case 57, 58, 59, 60, 61, 62 : tipo = 5
            End Select
            Dim codigo = 0
            Dim mapa = New DMISI.CursosVoc_CodigoMISICollection().Where(DMISI.CursosVoc_CodigoMISI.Columns.Fk_Turma, IDTurma).Load()
            If mapa.Count > 0 Then codigo = Numero(mapa(0).AreaFormacao)
            Return New List(Of Integer) From {tipo, codigo}
        End Function

        ''' <summary>{EFA type (1-5 basic, 99 secondary), MISI course code} of an EFA class, from its modality.</summary>
        Public Function Da_Tipo_Curso_EFA(IDTurma As Integer) As List(Of Integer)
            Dim dt = Q(BdItem.EducacaoFormacaoAdultos,
                       "SELECT md.TipoEFA, md.CodigoCursoMISI FROM M_Turma t JOIN C_Modalidade md ON md.Pk_Modalidade = t.Fk_Modalidade WHERE t.Pk_Turma = @IDTurma",
                       P("IDTurma", IDTurma))
            If dt.Rows.Count = 0 Then Return New List(Of Integer) From {0, 0}
            Return New List(Of Integer) From {Inteiro(dt.Rows(0), "TipoEFA"), Inteiro(dt.Rows(0), "CodigoCursoMISI")}
        End Function

        ''' <summary>The course of a basic-education class (0 when none) and its school year.</summary>
        Private Function CursoDaTurmaBasico(IDTurma As Integer, ByRef ano As Integer) As Integer
            Dim dt = Q(BdItem.EnsinoBasico,
                       "SELECT t.Fk_Ano, mc.Fk_Curso FROM M_Turma t " &
                       "LEFT JOIN M_OfertaCurricular oc ON oc.Fk_Turma = t.Pk_Turma " &
                       "LEFT JOIN C_MatrizCurricular mc ON mc.Pk_MatrizCurricular = oc.Fk_MatrizCurricular " &
                       "WHERE t.Pk_Turma = @IDTurma ORDER BY mc.Fk_Curso DESC", P("IDTurma", IDTurma))
            If dt.Rows.Count = 0 Then Return 0
            ano = Inteiro(dt.Rows(0), "Fk_Ano")
            Return Inteiro(dt.Rows(0), "Fk_Curso")
        End Function

#End Region

#Region "Alunos"

        ''' <summary>
        ''' The professional students of the school year: one record per student, from the first of
        ''' its enrolments (highest school year first) that is in a class of the school flagged for
        ''' export, flagged for export itself, made between 1 June of the year and DataMaxima, and
        ''' either active or closed (situation 6); situation 5 never counts.
        ''' </summary>
        Public Function DaListaAlunosParaExportacaoMISI_Profissional(IDEscola As Integer, CodigoEscolaPorDefeito As String, AnoLectivo As Integer, DataMaxima As String, ListaIdentificacoes As List(Of DIDENT.IdentAluno), ListaCP As List(Of DMISI.T_Codigos_Postai)) As List(Of DTODadosAlunoMISI)
            Dim limite = If(ParaData(DataMaxima), Date.Today)
            Dim dt = Q(BdItem.EnsinoProfissional,
                       "SELECT t.Pk_Turma AS IDTurma, m.Pk_Matricula AS IDMatricula, m.Fk_Aluno AS IDAluno, t.Fk_Ano AS IDAno, t.Fk_EscolaAgrupamento AS IDEscolaAgrup, " &
                       "c.Cod_Me AS CodCursoME, m.EncarregadoEducacao AS IDEE, m.EscalaoEIniciativas, m.EscalaoAbonoFamilia, m.TemComputador, m.TemInternet, " &
                       "m.TrabalhadorEstudante, m.EscalaoAse, m.Despacho50_2005, m.AlunoComNEE, m.CodigoMISI_Nee AS ReduzTurma, m.AlunoCEI, " &
                       "MIN(CASE WHEN l.Fk_SituacaoMatricula = 6 THEN 1 ELSE 0 END) AS Fechada " &
                       "FROM M_Turma t " &
                       "JOIN M_OfertaCurricular oc ON oc.Fk_Turma = t.Pk_Turma " &
                       "JOIN C_DistribuicaoCurricular dc ON dc.Pk_DistribuicaoCurricular = oc.Fk_DistribuicaoCurricular " &
                       "JOIN C_MatrizCurricular mc ON mc.Pk_MatrizCurricular = dc.Fk_MatrizCurricular " &
                       "JOIN C_Curso c ON c.Pk_Curso = mc.Fk_Curso " &
                       "JOIN M_OfertaTurno ot ON ot.Fk_OfertaCurricular = oc.Pk_OfertaCurricular " &
                       "JOIN M_LinhaMatricula l ON l.Fk_OfertaTurno = ot.Pk_OfertaTurno " &
                       "JOIN M_Matricula m ON m.Pk_Matricula = l.Fk_Matricula " &
                       "WHERE oc.Fk_Escola = @IDEscola AND t.AnoLectivo = @AnoLectivo AND t.ExportarTurmaParaMISI <> 0 " &
                       "AND m.ExportarMISI <> 0 AND l.Fk_SituacaoMatricula <> 5 " &
                       "AND ((l.Fk_SituacaoMatricula <> 6 AND m.MatriculaActiva <> 0) OR l.Fk_SituacaoMatricula = 6) " &
                       "AND m.DataMatricula >= @Inicio AND m.DataMatricula < @Limite " &
                       "GROUP BY t.Pk_Turma, m.Pk_Matricula, m.Fk_Aluno, t.Fk_Ano, t.Fk_EscolaAgrupamento, c.Cod_Me, m.EncarregadoEducacao, m.EscalaoEIniciativas, " &
                       "m.EscalaoAbonoFamilia, m.TemComputador, m.TemInternet, m.TrabalhadorEstudante, m.EscalaoAse, m.Despacho50_2005, m.AlunoComNEE, m.CodigoMISI_Nee, m.AlunoCEI " &
                       "ORDER BY Fechada, t.Fk_Ano DESC",
                       P("IDEscola", IDEscola), P("AnoLectivo", AnoLectivo), P("Inicio", New Date(AnoLectivo, 6, 1)), P("Limite", limite.Date.AddDays(1)))
            Return AlunosProgramas(dt, BdItem.EnsinoProfissional, AnoLectivo, CodigoEscolaPorDefeito, ListaIdentificacoes, ListaCP, True)
        End Function

        ''' <summary>
        ''' The recurrent students of the school year: one record per student, from the first of its
        ''' enrolments in a class flagged for export, flagged for export itself, made between 1 June
        ''' of the year and DataMaxima, and not in situation 10; every record gets CodigoEscola.
        ''' </summary>
        Public Function DaListaAlunosParaExportacaoMISI_Recorrente(IDEscola As Integer, CodigoEscola As String, AnoLectivo As Integer, DataMaxima As String, ListaIdentificacoes As List(Of DIDENT.IdentAluno), ListaCP As List(Of DMISI.T_Codigos_Postai)) As List(Of DTODadosAlunoMISI)
            Dim limite = If(ParaData(DataMaxima), Date.Today)
            Dim dt = Q(BdItem.InovarRecorrente,
                       "SELECT DISTINCT t.Pk_Turma AS IDTurma, m.Pk_Matricula AS IDMatricula, m.Fk_Aluno AS IDAluno, t.Fk_Ano AS IDAno, " &
                       "c.Cod_Me AS CodCursoME, m.EncarregadoEducacao AS IDEE, m.EscalaoEIniciativas, m.EscalaoAbonoFamilia, m.TemComputador, m.TemInternet, " &
                       "m.TrabalhadorEstudante, m.EscalaoAse, m.Despacho50_2005, m.AlunoComNEE, m.ReduzTurma " &
                       "FROM M_Turma t " &
                       "JOIN M_OfertaCurricular oc ON oc.Fk_Turma = t.Pk_Turma " &
                       "JOIN C_MatrizCurricular mc ON mc.Pk_MatrizCurricular = oc.Fk_MatrizCurricular " &
                       "JOIN C_Curso c ON c.Pk_Curso = mc.Fk_Curso " &
                       "JOIN M_OfertaTurno ot ON ot.Fk_OfertaCurricular = oc.Pk_OfertaCurricular " &
                       "JOIN M_LinhaMatricula l ON l.Fk_OfertaTurno = ot.Pk_OfertaTurno " &
                       "JOIN M_Matricula m ON m.Pk_Matricula = l.Fk_Matricula " &
                       "WHERE oc.Fk_Escola = @IDEscola AND t.AnoLectivo = @AnoLectivo AND t.ExportarMISI <> 0 " &
                       "AND m.ExportarAlunoMISI <> 0 AND l.Fk_SituacaoMatricula <> 10 " &
                       "AND m.DataMatricula >= @Inicio AND m.DataMatricula < @Limite " &
                       "ORDER BY m.Pk_Matricula",
                       P("IDEscola", IDEscola), P("AnoLectivo", AnoLectivo), P("Inicio", New Date(AnoLectivo, 6, 1)), P("Limite", limite.Date.AddDays(1)))
            Return AlunosProgramas(dt, BdItem.InovarRecorrente, AnoLectivo, CodigoEscola, ListaIdentificacoes, ListaCP, False)
        End Function

        Private Function AlunosProgramas(dt As DataTable, bd As BdItem, AnoLectivo As Integer, codigoEscola As String, ListaIdentificacoes As List(Of DIDENT.IdentAluno), ListaCP As List(Of DMISI.T_Codigos_Postai), profissional As Boolean) As List(Of DTODadosAlunoMISI)
            Dim lista As New List(Of DTODadosAlunoMISI)
            Dim incluidos As New HashSet(Of Integer)
            For Each r As DataRow In dt.Rows
                Dim idAluno = Inteiro(r, "IDAluno")
                If idAluno = 0 OrElse incluidos.Contains(idAluno) Then Continue For
                Dim ident = If(ListaIdentificacoes, New List(Of DIDENT.IdentAluno)).Find(Function(x) x.Pk_IdentAluno = idAluno)
                If ident Is Nothing Then Continue For

                Dim a = DadosDoAluno(ident, ListaCP, True)
                a.PK_Matricula = Inteiro(r, "IDMatricula")
                a.PK_Turma = Inteiro(r, "IDTurma")
                a.CodigoTurma_Misi = ConstroiCodigoTurmaParaMISI(AnoLectivo, a.PK_Turma, profissional, False, Not profissional)

                Dim escola = If(profissional, CodigoEscolaAgrupamento(Inteiro(r, "IDEscolaAgrup")), "")
                a.Codigo_Escola = If(Trim(escola) = "" OrElse escola = "0", codigoEscola, escola)

                PreencheEncarregado(a, EncarregadoDoPrograma(bd, Inteiro(r, "IDEE")))

                Select Case Trim(Texto(r, "EscalaoEIniciativas")).ToUpperInvariant()
                    Case "A" : a.Escalao_EIniciativas = 2
                    Case "B" : a.Escalao_EIniciativas = 1
                    Case "C" : a.Escalao_EIniciativas = 3
                End Select
                Dim abono = Inteiro(r, "EscalaoAbonoFamilia")
                If abono > 6 Then abono = 0
                If abono > 3 Then abono = 3
                a.Escalao_AbonoFamilia = abono
                a.Tem_Computador = Booleano(r, "TemComputador")
                a.Tem_Internet = Booleano(r, "TemInternet")
                a.Trabalhador_Estudante = Booleano(r, "TrabalhadorEstudante")
                a.Escalao_ASE = EscalaoASE(Texto(r, "EscalaoAse"), AnoLectivo)
                a.Aluno_Deficiente = Booleano(r, "AlunoComNEE")
                If Not profissional AndAlso ident.Codigo_DeficienciaHasValue AndAlso CInt(ident.Codigo_Deficiencia) <> 0 Then a.Aluno_Deficiente = True
                a.Despacho_502005 = Inteiro(r, "Despacho50_2005")
                a.FK_AnoTurma = Inteiro(r, "IDAno")
                a.Cod_CursoME = Inteiro(r, "CodCursoME")
                If Not profissional AndAlso a.Cod_CursoME = 0 Then a.Cod_CursoME = 19
                a.reduzTurma = If(Vazio(r, "ReduzTurma"), 2, Inteiro(r, "ReduzTurma"))
                a.cei = profissional AndAlso Booleano(r, "AlunoCEI")

                lista.Add(a)
                incluidos.Add(idAluno)
            Next
            Return lista
        End Function

        ''' <summary>
        ''' The EFA students: one record per student, from its first enrolment in one of the classes
        ''' (keys of ListaIDTurmas) made up to the end of the period, whose class has not ended before
        ''' the period starts; the guardian is the one of the enrolment (from ListaEE), else the
        ''' student.
        ''' </summary>
        Public Function DaListaAlunosParaExportacaoMISI_EFA(DataInicioAnoLectivo As Date, DataInicioPeriodo As Date, DataFimPeriodo As Date, ListaIDTurmas As Dictionary(Of Integer, Integer), ListaIdentificacoes As List(Of DIDENT.IdentAluno), ListaCP As List(Of DMISI.T_Codigos_Postai), ListaEE As List(Of DIDENT.EncarregadoEducacao)) As List(Of DTODadosAlunoMISI)
            Dim ps As New List(Of SqlParameter)
            Dim turmas = InList("t", ListaIDTurmas.Keys, ps)
            ps.Add(P("FimPeriodo", DataFimPeriodo.Date.AddDays(1)))
            ps.Add(P("InicioPeriodo", DataInicioPeriodo.Date))
            Dim dt = Q(BdItem.EducacaoFormacaoAdultos,
                       "SELECT m.Pk_Matricula, m.Fk_Aluno, m.Fk_Turma, m.Fk_EncarregadoEducacao, md.CodigoCursoMISI " &
                       "FROM M_Matricula m JOIN M_Turma t ON t.Pk_Turma = m.Fk_Turma " &
                       "LEFT JOIN C_Modalidade md ON md.Pk_Modalidade = t.Fk_Modalidade " &
                       "WHERE m.Fk_Turma IN (" & turmas & ") AND (m.Data IS NULL OR m.Data < @FimPeriodo) " &
                       "AND (t.Fim IS NULL OR t.Fim >= @InicioPeriodo) " &
                       "ORDER BY m.Data, m.Pk_Matricula", ps.ToArray())
            Dim lista As New List(Of DTODadosAlunoMISI)
            Dim incluidos As New HashSet(Of Integer)
            Dim ees = If(ListaEE, New List(Of DIDENT.EncarregadoEducacao))
            For Each r As DataRow In dt.Rows
                Dim idAluno = Inteiro(r, "Fk_Aluno")
                If idAluno = 0 OrElse incluidos.Contains(idAluno) Then Continue For
                Dim ident = If(ListaIdentificacoes, New List(Of DIDENT.IdentAluno)).Find(Function(x) x.Pk_IdentAluno = idAluno)
                If ident Is Nothing Then Continue For

                Dim a = DadosDoAluno(ident, ListaCP, True)
                a.PK_Matricula = Inteiro(r, "Pk_Matricula")
                a.PK_Turma = Inteiro(r, "Fk_Turma")
                a.CodigoTurma_Misi = ConstroiCodigoTurmaParaMISI(DataInicioAnoLectivo.Year, a.PK_Turma, False, True, False)
                a.Codigo_Escola = CodigoDaEscola(1)
                a.Cod_CursoME = Inteiro(r, "CodigoCursoMISI")
                a.reduzTurma = 2

                Dim idEE = Inteiro(r, "Fk_EncarregadoEducacao")
                Dim ee = If(idEE = 0, Nothing, ees.Find(Function(e) CInt(e.GetColumnValue(DIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao)) = idEE))
                If ee IsNot Nothing Then
                    PreencheEncarregado(a, EncarregadoDeRegisto(ee))
                Else
                    PreencheEncarregadoProprio(a, ident, ListaCP)
                End If

                lista.Add(a)
                incluidos.Add(idAluno)
            Next
            Return lista
        End Function

        ''' <summary>The guardians (identification database) of the enrolments in the EFA classes given (keys of ListaTurmas).</summary>
        Public Function GetListaEEExportacaoMISI_EFA(ListaTurmas As Dictionary(Of Integer, Integer)) As DIDENT.EncarregadoEducacaoCollection
            Dim ps As New List(Of SqlParameter)
            Dim dt = Q(BdItem.EducacaoFormacaoAdultos,
                       "SELECT DISTINCT Fk_EncarregadoEducacao FROM M_Matricula WHERE Fk_Turma IN (" & InList("t", ListaTurmas.Keys, ps) & ") AND Fk_EncarregadoEducacao IS NOT NULL",
                       ps.ToArray())
            Dim ids = dt.Rows.Cast(Of DataRow)().Select(Function(r) Inteiro(r, "Fk_EncarregadoEducacao")).Where(Function(i) i <> 0).ToList()
            Return New DIDENT.EncarregadoEducacaoCollection().Where(DIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao, SubSonic.Comparison.In, ids).Load()
        End Function

        ''' <summary>
        ''' The Decree-Law 357 students of the school year: one record per enrolment flagged for
        ''' export and made up to DataMaxima; the student is its own guardian, and the class is
        ''' "DL357_year_school".
        ''' </summary>
        Public Function DaListaAlunosParaExportacaoMISI_DecLei357(AnoLectivo As Integer, DataMaxima As String) As List(Of DTODadosAlunoMISI)
            Dim limite = If(ParaData(DataMaxima), Date.Today)
            Dim dt = Q(BdItem.EnsinoBasico,
                       "SELECT * FROM [" & BAS.Tables.MatriculaDecLei357 & "] WHERE AnoLectivo = @AnoLectivo AND ExportarMISI <> 0 AND DataMatricula < @Limite",
                       P("AnoLectivo", AnoLectivo), P("Limite", limite.Date.AddDays(1)))
            Dim lista As New List(Of DTODadosAlunoMISI)
            For Each r As DataRow In dt.Rows
                Dim ident As New DIDENT.IdentAluno(Inteiro(r, "Fk_Aluno"))
                If Not ident.IsLoaded Then Continue For
                Dim cp As New List(Of DMISI.T_Codigos_Postai)
                If ident.Id_Codigo_PostalHasValue Then cp.Add(New DMISI.T_Codigos_Postai(CInt(ident.Id_Codigo_Postal)))
                Dim a = DadosDoAluno(ident, cp, False)
                Dim escola = Texto(r, "CodigoEscola")
                a.PK_Matricula = Inteiro(r, "Pk_MatriculaDecLei357")
                a.PK_Turma = Inteiro(r, "Fk_Modalidade")
                a.CodigoTurma_Misi = "DL357_" & AnoLectivo & "_" & escola
                a.Codigo_Escola = escola
                a.reduzTurma = 2
                PreencheEncarregadoProprio(a, ident, cp)
                lista.Add(a)
            Next
            Return lista
        End Function

        ''' <summary>
        ''' A student record filled from the identification: document, birth, nationality, address,
        ''' phone, parents (paisVivosPorOmissao: a parent not marked deceased counts as alive),
        ''' parish codes, subsidy and numbers. The enrolment and guardian parts are left to the caller.
        ''' </summary>
        Private Function DadosDoAluno(ident As DIDENT.IdentAluno, ListaCP As List(Of DMISI.T_Codigos_Postai), paisVivosPorOmissao As Boolean) As DTODadosAlunoMISI
            Dim a As New DTODadosAlunoMISI With {
                .PK_Aluno = ident.Pk_IdentAluno,
                .Nome_Aluno = ident.Nome,
                .ID_MatriculaMISI = Cadeia(ident.NumeroProcesso),
                .Numero_Identificacao = "",
                .Data_Nascimento = "",
                .Sexo_Aluno = ident.Sexo,
                .Morada_Aluno = Replace(Cadeia(ident.Residencia), ControlChars.CrLf, " "),
                .Codigo_Postal = "",
                .Telefone_Aluno = "",
                .Email_Aluno = ident.Email,
                .Naturalidade_Pai = "", .Nacionalidade_Pai = "", .Profissao_Pai = "",
                .Naturalidade_Mae = "", .Nacionalidade_Mae = "", .Profissao_Mae = "",
                .Naturalidade_EE = "", .Nacionalidade_EE = "", .Profissao_EE = "",
                .Cod_DistritoResidencia = "0", .Cod_ConcelhoResidencia = "0", .Cod_FreguesiaResidencia = "0",
                .Numero_SSCGA = Cadeia(ident.SubsidioNumero),
                .nomeEE = "", .tipoBIEE = "", .digitoControloBIEE = "", .BIEE = "", .sexoEE = "", .nifEE = "",
                .moradaEE = "", .cpCompletoEE = "", .codFreguesiaEE = "", .codConcelhoEE = "", .codDistritoEE = "",
                .telefoneEE = "", .emailEE = "",
                .NIF_Aluno = CInt(Val(Cadeia(ident.NFiscal))),
                .SNS_Aluno = "999999999",
                .NumUnicoAluno = Cadeia(ident.NumUnicoMISI)}

            If ident.Id_TipoDocIdentHasValue Then
                a.Tipo_Identificacao = CInt(ident.Id_TipoDocIdent)
                a.Numero_Identificacao = Cadeia(ident.OutroDocIdent)
            End If
            If ident.NascimentoHasValue Then a.Data_Nascimento = DataZeros(CDate(ident.Nascimento))
            If ident.Id_NacionalidadeHasValue Then a.Nacionalidade_Aluno = Sigla(ident.Id_Nacionalidade)
            If ident.Id_NaturalidadePaisHasValue Then a.Naturalidade_Aluno = Sigla(ident.Id_NaturalidadePais)
            If ident.Id_Codigo_PostalHasValue Then a.Codigo_Postal = CodigoPostalCompleto(CInt(ident.Id_Codigo_Postal), ListaCP)

            If Trim(Cadeia(ident.Telemovel)) <> "" Then
                a.Telefone_Aluno = ident.Telemovel
            ElseIf Trim(CStr(If(ident.TELEFONE1, ""))) <> "" Then
                a.Telefone_Aluno = ident.TELEFONE1
            End If

            Dim paiVivo = If(ident.Falecido_PaiHasValue, Not CBool(ident.Falecido_Pai), paisVivosPorOmissao)
            If paiVivo Then
                If ident.Id_Nacionalidade_PaiHasValue Then a.Nacionalidade_Pai = Sigla(ident.Id_Nacionalidade_Pai)
                If ident.Id_Naturalidade_PaiHasValue Then a.Naturalidade_Pai = Sigla(ident.Id_Naturalidade_Pai)
                If ident.Codigo_Nivel_PaiHasValue Then a.Formacao_Pai = CodigoFormacao(ident.Codigo_Nivel_Pai)
                If ident.Codigo_Socio_PaiHasValue Then a.Profissao_Pai = CodigoProfissao(ident.Codigo_Socio_Pai)
                If ident.Id_SituacaoEmp_PaiHasValue Then a.Emprego_Pai = CodigoSituacaoEmprego(ident.Id_SituacaoEmp_Pai)
                a.Tem_Pai = a.Nacionalidade_Pai <> "" AndAlso a.Naturalidade_Pai <> ""
            End If
            Dim maeViva = If(ident.Falecido_MaeHasValue, Not CBool(ident.Falecido_Mae), paisVivosPorOmissao)
            If maeViva Then
                If ident.Id_Nacionalidade_MaeHasValue Then a.Nacionalidade_Mae = Sigla(ident.Id_Nacionalidade_Mae)
                If ident.Id_Naturalidade_MaeHasValue Then a.Naturalidade_Mae = Sigla(ident.Id_Naturalidade_Mae)
                If ident.Codigo_Nivel_MaeHasValue Then a.Formacao_Mae = CodigoFormacao(ident.Codigo_Nivel_Mae)
                If ident.Codigo_Socio_MaeHasValue Then a.Profissao_Mae = CodigoProfissao(ident.Codigo_Socio_Mae)
                If ident.Id_SituacaoEmp_MaeHasValue Then a.Emprego_Mae = CodigoSituacaoEmprego(ident.Id_SituacaoEmp_Mae)
                a.Tem_Mae = a.Nacionalidade_Mae <> "" AndAlso a.Naturalidade_Mae <> ""
            End If

            If ident.Id_Freguesia_ResidenciaHasValue Then
                Dim freguesia = CodigoFreguesia(ident.Id_Freguesia_Residencia)
                If freguesia <> "" Then
                    a.Cod_FreguesiaResidencia = freguesia
                    a.Cod_ConcelhoResidencia = Left(freguesia, 4)
                    a.Cod_DistritoResidencia = Left(freguesia, 2)
                End If
            End If

            If ident.SubsidioEntidadeHasValue Then a.Subsidio_SSCGA = CInt(ident.SubsidioEntidade)
            Dim beneficiario = Cadeia(ident.N_Benef)
            If {1, 2, 3, 4, 5}.Contains(Numero(ident.Id_Servico_Social)) AndAlso IsNumeric(beneficiario) AndAlso beneficiario.Length = 9 Then
                a.SNS_Aluno = beneficiario
            End If
            Return a
        End Function

        ''' <summary>A guardian as the export needs it, whatever database it comes from.</summary>
        Private Class Encarregado
            Public Tipo As Integer
            Public Nome As String = ""
            Public TipoDocumento As Integer
            Public Documento As String = ""
            Public DataNascimento As Date?
            Public Sexo As String = ""
            Public Nif As String = ""
            Public Morada As String = ""
            Public CodigoPostal As Integer
            Public Freguesia As Integer
            Public Telefone As String = ""
            Public Email As String = ""
            Public Nacionalidade As Integer
            Public Naturalidade As Integer
            Public Formacao As Integer
            Public Profissao As Integer
            Public SituacaoEmprego As Integer
        End Class

        ''' <summary>The guardian of a professional or recurrent enrolment (its own database's table), Nothing when none.</summary>
        Private Function EncarregadoDoPrograma(bd As BdItem, id As Integer) As Encarregado
            If id = 0 Then Return Nothing
            Dim dt = Q(bd, "SELECT * FROM M_EncarregadoEducacao WHERE Pk_EncarregadoEducacao = @ID", P("ID", id))
            If dt.Rows.Count = 0 Then Return Nothing
            Dim r = dt.Rows(0)
            Return New Encarregado With {
                .Tipo = Inteiro(r, "Tipo"), .Nome = Texto(r, "Nome"),
                .TipoDocumento = If(r.Table.Columns.Contains("TipoDocumentoIdentificacao"), Inteiro(r, "TipoDocumentoIdentificacao"), Inteiro(r, "IdTipoDoc")),
                .Documento = Texto(r, "DocIdent"), .DataNascimento = DataCol(r, "DataNascimento"), .Sexo = Texto(r, "Sexo"),
                .Nif = Texto(r, "Nif"), .Morada = Texto(r, "Residencia"), .CodigoPostal = Inteiro(r, "Fk_CodigoPostal"),
                .Freguesia = Inteiro(r, "Fk_Freguesia"),
                .Telefone = Texto(r, "Telefone"), .Email = Texto(r, "Email"),
                .Nacionalidade = Inteiro(r, "Fk_Nacionalidade"), .Naturalidade = Inteiro(r, "Fk_Naturalidade"),
                .Formacao = Inteiro(r, "Fk_FormacaoProfissional"), .Profissao = Inteiro(r, "Fk_Profissao"), .SituacaoEmprego = Inteiro(r, "Fk_SituacaoEmprego")}
        End Function

        ''' <summary>A guardian of the identification database.</summary>
        Private Shared Function EncarregadoDeRegisto(ee As DIDENT.EncarregadoEducacao) As Encarregado
            Dim v = Function(coluna As String) ee.GetColumnValue(coluna)
            Dim tipoDoc = Numero(v("TipoDocumentoIdentificacao"))
            If tipoDoc = 0 Then tipoDoc = Numero(v("IdTipoDoc"))
            Dim nascimento = v("DataNascimento")
            Return New Encarregado With {
                .Tipo = Numero(v("Tipo")), .Nome = Cadeia(v("Nome")), .TipoDocumento = tipoDoc,
                .Documento = Cadeia(v("DocIdent")),
                .DataNascimento = If(TypeOf nascimento Is Date, CType(CDate(nascimento), Date?), Nothing),
                .Sexo = Cadeia(v("Sexo")), .Nif = Cadeia(v("Nif")), .Morada = Cadeia(v("Residencia")),
                .CodigoPostal = Numero(v("Fk_CodigoPostal")), .Freguesia = Numero(v("Fk_Freguesia")),
                .Telefone = Cadeia(v("Telefone")), .Email = Cadeia(v("Email")),
                .Nacionalidade = Numero(v("Fk_Nacionalidade")), .Naturalidade = Numero(v("Fk_Naturalidade")),
                .Formacao = Numero(v("Fk_FormacaoProfissional")), .Profissao = Numero(v("Fk_Profissao")),
                .SituacaoEmprego = Numero(v("Fk_SituacaoEmprego"))}
        End Function

        ''' <summary>Fills the guardian part of a record; with no guardian, the guardian codes stay 0/"".</summary>
        Private Sub PreencheEncarregado(a As DTODadosAlunoMISI, ee As Encarregado)
            If ee Is Nothing OrElse ee.Tipo = 0 Then Return
            Dim parentesco As New DMISI.Parentesco_Misi(ee.Tipo)
            a.Codigo_EE = If(parentesco.IsLoaded, Numero(parentesco.CodPar), 0)
            a.Naturalidade_EE = Sigla(ee.Naturalidade)
            a.Nacionalidade_EE = Sigla(ee.Nacionalidade)
            a.Formacao_EE = CodigoFormacao(ee.Formacao)
            a.Profissao_EE = CodigoProfissao(ee.Profissao)
            a.Emprego_EE = CodigoSituacaoEmprego(ee.SituacaoEmprego)
            a.nomeEE = ee.Nome
            a.tipoBIEE = CStr(ee.TipoDocumento)
            Documento(ee.TipoDocumento, ee.Documento, a)
            a.dataNascimentoEE = If(ee.DataNascimento, New Date(1900, 1, 1))
            a.sexoEE = ee.Sexo
            a.nifEE = ee.Nif
            a.moradaEE = ee.Morada
            a.cpCompletoEE = CodigoPostalCompleto(ee.CodigoPostal, Nothing)
            Dim freguesia = CodigoFreguesia(ee.Freguesia)
            a.codFreguesiaEE = freguesia
            a.codConcelhoEE = If(freguesia <> "", Left(freguesia, 4), "")
            a.codDistritoEE = If(freguesia <> "", Left(freguesia, 2), "")
            a.telefoneEE = ee.Telefone
            a.emailEE = ee.Email
        End Sub

        ''' <summary>The student as its own guardian (adult students): kinship 9, education 7, profession 9998, employment 8.</summary>
        Private Sub PreencheEncarregadoProprio(a As DTODadosAlunoMISI, ident As DIDENT.IdentAluno, ListaCP As List(Of DMISI.T_Codigos_Postai))
            a.Codigo_EE = 9
            a.Formacao_EE = 7
            a.Profissao_EE = "9998"
            a.Emprego_EE = 8
            a.Nacionalidade_EE = a.Nacionalidade_Aluno
            a.Naturalidade_EE = a.Naturalidade_Aluno
            a.nomeEE = ident.Nome
            Dim tipo = If(ident.Id_TipoDocIdentHasValue, CInt(ident.Id_TipoDocIdent), 0)
            a.tipoBIEE = CStr(tipo)
            Documento(tipo, Cadeia(ident.OutroDocIdent), a)
            a.dataNascimentoEE = If(ident.NascimentoHasValue, CDate(ident.Nascimento), New Date(1900, 1, 1))
            a.sexoEE = ident.Sexo
            a.nifEE = Cadeia(ident.NFiscal)
            a.moradaEE = Cadeia(ident.Residencia)
            a.cpCompletoEE = If(ident.Id_Codigo_PostalHasValue, CodigoPostalCompleto(CInt(ident.Id_Codigo_Postal), ListaCP), "")
            a.codFreguesiaEE = If(a.Cod_FreguesiaResidencia = "0", "", a.Cod_FreguesiaResidencia)
            a.codConcelhoEE = If(a.Cod_ConcelhoResidencia = "0", "", a.Cod_ConcelhoResidencia)
            a.codDistritoEE = If(a.Cod_DistritoResidencia = "0", "", a.Cod_DistritoResidencia)
            a.telefoneEE = CStr(If(ident.TELEFONE1, ""))
            a.emailEE = Cadeia(ident.Email)
        End Sub

        ''' <summary>Document number and check part: BI (type 1) gets its check digit, CC (type 5) is split into number and check part.</summary>
        Private Shared Sub Documento(tipo As Integer, numero As String, a As DTODadosAlunoMISI)
            numero = If(numero, "")
            a.BIEE = numero
            a.digitoControloBIEE = ""
            If tipo = 1 Then
                a.digitoControloBIEE = CStr(DigitoBI(numero))
            ElseIf tipo = 5 Then
                Dim cc = numero.Trim()
                If cc.Length >= 12 Then
                    cc = cc.Replace(" ", "")
                    Dim controlo = Right(cc, 4)
                    a.digitoControloBIEE = controlo
                    a.BIEE = Left(cc, cc.Length - 4)
                End If
            End If
        End Sub

        ''' <summary>The check digit of a BI number (8 or 9 digits), -1 when it is not one.</summary>
        Private Shared Function DigitoBI(bi As String) As Integer
            Dim n = Trim(bi)
            If n.Length < 8 OrElse n.Length > 9 OrElse Not n.All(AddressOf Char.IsDigit) Then Return -1
            Dim soma = 0
            For i = 0 To n.Length - 1
                soma += CInt(CStr(n(n.Length - 1 - i))) * (i + 2)
            Next
            Dim digito = 11 - (soma Mod 11)
            Return If(digito > 9, 0, digito)
        End Function

        ''' <summary>The ASE level from the letter its name ends with: A 2, B 1, C 3 (from 2020 on).</summary>
        Private Shared Function EscalaoASE(nome As String, AnoLectivo As Integer) As Integer
            Dim n = Trim(UCase(If(nome, "")))
            If n.EndsWith("A") Then Return 2
            If n.EndsWith("B") Then Return 1
            If n.EndsWith("C") AndAlso AnoLectivo > 2019 Then Return 3
            Return 0
        End Function

#End Region

#Region "Codigos MISI"

        Private Shared Function Sigla(id As Object) As String
            Dim n = Numero(id)
            If n = 0 Then Return ""
            Dim r As New DMISI.Nacionalidade_Misi(n)
            Return If(r.IsLoaded, Trim(Cadeia(r.Sigla)), "")
        End Function

        Private Shared Function CodigoFormacao(id As Object) As Integer
            Dim n = Numero(id)
            If n = 0 Then Return 0
            Dim r As New DMISI.FormacaoAcademica_Misi(n)
            Return If(r.IsLoaded, Numero(r.CodFormacao), 0)
        End Function

        Private Shared Function CodigoProfissao(id As Object) As String
            Dim n = Numero(id)
            If n = 0 Then Return "9998"
            Dim r As New DMISI.Profissao_Misi(n)
            Return If(r.IsLoaded AndAlso Cadeia(r.CodProf) <> "", Cadeia(r.CodProf), "9998")
        End Function

        Private Shared Function CodigoSituacaoEmprego(id As Object) As Integer
            Dim n = Numero(id)
            If n = 0 Then Return 0
            Dim r As New DMISI.SituacaoEmprego_Misi(n)
            Return If(r.IsLoaded, Numero(r.CodSitEmp), 0)
        End Function

        Private Shared Function CodigoFreguesia(id As Object) As String
            Dim n = Numero(id)
            If n = 0 Then Return ""
            Dim r As New DMISI.Freguesias_Misi(n)
            Return If(r.IsLoaded, Trim(Cadeia(r.CodFreg)), "")
        End Function

        ''' <summary>"Codigo-CP3 Localidade" of a postal code, from the list given or else from the database.</summary>
        Private Shared Function CodigoPostalCompleto(id As Integer, lista As List(Of DMISI.T_Codigos_Postai)) As String
            If id = 0 Then Return ""
            Dim cp = If(lista, New List(Of DMISI.T_Codigos_Postai)).Find(Function(x) x IsNot Nothing AndAlso CInt(x.Id) = id)
            If cp Is Nothing Then
                cp = New DMISI.T_Codigos_Postai(id)
                If Not cp.IsLoaded Then Return ""
            End If
            Dim texto = Cadeia(cp.Codigo)
            If cp.CP3 IsNot Nothing AndAlso CStr(cp.CP3) <> "" Then texto &= "-" & CStr(cp.CP3)
            Return texto & " " & Cadeia(cp.Localidade)
        End Function

#End Region

#Region "Apoio"

        Private Shared Function Q(bd As BdItem, sqlText As String, ParamArray parametros As SqlParameter()) As DataTable
            Return Global.InovarMais.Core.SQL.Q(bd, sqlText, parametros)
        End Function

        Private Shared Function P(nome As String, valor As Object) As SqlParameter
            Return Global.InovarMais.Core.SQL.Parameter(nome, valor)
        End Function

        ''' <summary>"@prefix0, @prefix1, ..." for the values, each added as a parameter; "NULL" for none.</summary>
        Private Shared Function InList(prefixo As String, valores As IEnumerable(Of Integer), parametros As List(Of SqlParameter)) As String
            Dim nomes As New List(Of String)
            For Each v In If(valores, Enumerable.Empty(Of Integer)()).Distinct()
                Dim nome = "@" & prefixo & nomes.Count
                nomes.Add(nome)
                parametros.Add(P(nome, v))
            Next
            Return If(nomes.Count = 0, "NULL", String.Join(", ", nomes))
        End Function

        ''' <summary>The key column of a table class.</summary>
        Private Shared Function ChaveDe(schema As SubSonic.TableSchema.Table) As String
            Return "[" & schema.PrimaryKey.ColumnName & "]"
        End Function

        Private Shared Function Vazio(r As DataRow, coluna As String) As Boolean
            Return Not r.Table.Columns.Contains(coluna) OrElse r.IsNull(coluna)
        End Function

        Private Shared Function Inteiro(r As DataRow, coluna As String) As Integer
            If Vazio(r, coluna) Then Return 0
            Return Numero(r(coluna))
        End Function

        Private Shared Function Real(r As DataRow, coluna As String) As Double
            If Vazio(r, coluna) Then Return 0
            Return Convert.ToDouble(r(coluna), CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Texto(r As DataRow, coluna As String) As String
            If Vazio(r, coluna) Then Return ""
            Return Convert.ToString(r(coluna), CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Booleano(r As DataRow, coluna As String) As Boolean
            If Vazio(r, coluna) Then Return False
            Dim v = r(coluna)
            If TypeOf v Is Boolean Then Return CBool(v)
            If TypeOf v Is String Then Return CStr(v) = "1" OrElse String.Equals(CStr(v), "true", StringComparison.OrdinalIgnoreCase)
            Return Convert.ToDouble(v, CultureInfo.InvariantCulture) <> 0
        End Function

        Private Shared Function Logico(v As Object) As Boolean
            If v Is Nothing OrElse v Is DBNull.Value Then Return False
            If TypeOf v Is Boolean Then Return CBool(v)
            If TypeOf v Is String Then Return CStr(v) = "1" OrElse String.Equals(CStr(v), "true", StringComparison.OrdinalIgnoreCase)
            Return Convert.ToDouble(v, CultureInfo.InvariantCulture) <> 0
        End Function

        Private Shared Function DataCol(r As DataRow, coluna As String) As Date?
            If Vazio(r, coluna) Then Return Nothing
            Return DataDe(r(coluna))
        End Function

        Private Shared Function DataDe(v As Object) As Date?
            If v Is Nothing OrElse v Is DBNull.Value Then Return Nothing
            If TypeOf v Is Date Then Return CDate(v)
            Dim d As Date
            If Date.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return Nothing
        End Function

        Private Shared Function Numero(v As Object) As Integer
            If v Is Nothing OrElse v Is DBNull.Value Then Return 0
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            If TypeOf v Is String Then Return CInt(Val(CStr(v)))
            Return Convert.ToInt32(v, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Cadeia(v As Object) As String
            If v Is Nothing OrElse v Is DBNull.Value Then Return ""
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A date the callers pass as text (the current culture's, or dd-MM-yyyy); Nothing when it is none.</summary>
        Private Shared Function ParaData(texto As String) As Date?
            If String.IsNullOrWhiteSpace(texto) Then Return Nothing
            Dim d As Date
            If Date.TryParseExact(texto.Trim(), {"dd-MM-yyyy", "d-M-yyyy", "dd/MM/yyyy", "d/M/yyyy", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "dd-MM-yyyy HH:mm:ss", "dd/MM/yyyy HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            If Date.TryParse(texto, d) Then Return d
            Return Nothing
        End Function

        ''' <summary>A date as the situation strings carry it (the current culture's text, as CDate reads it back); "" for none.</summary>
        Private Shared Function TextoData(d As Date?) As String
            If Not d.HasValue Then Return ""
            Return CStr(d.Value.Date)
        End Function

        Private Shared Function DataZeros(d As Date) As String
            Return d.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture)
        End Function

#End Region

    End Class

End Namespace
