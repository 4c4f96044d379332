' Assembles the MISI export XML for one school year, either the initial momento zero or a numbered
' period momento. Each public entry point first stores the year, momento and course flags in
' SharedVars and in this instance's fields, then rebuilds the validator structure. It then runs
' the loaders for professional, recurrent and EFA courses and Decree-Law 357 students, which fill
' the list and dictionary fields. Next it maps the data returned by Service into the Aluno, Turma
' and related model objects. Finally it hands the collected fields to OldExport for the legacy
' sections and serialises everything through InformacaoAlunos.ToXML.
Imports System.Xml.Linq
Imports InovarDal
Imports InovarServices
Imports InovarServices.GLOBAL_
Imports InovarServices.DALDTOs
Imports InovarServices.DALDTOs.DTOClassificacoesMISI
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports SubSonic

Public Class XMLBuilder

    Dim todasAsMatriculas As List(Of INivel)
    Dim IDEscola, AnoLectivo, MomentoExportacao As Integer
    Dim DataInicio, DataFim As DateTime
    Dim DataMaxima As String

    ''' <summary>
    ''' The student, classification, absence, grouped-class and class collections below are filled
    ''' by the Carrega* loaders or injected by SetOldContent, and they are read only when OldExport
    ''' builds its sections.
    ''' </summary>
    Dim ListaAlunosEFA As New List(Of DTODadosAlunoMISI)
    Dim ListaAlunosProfissional As New List(Of DTODadosAlunoMISI)
    Dim ListaAlunosRecorrente As New List(Of DTODadosAlunoMISI)
    ''' <summary>
    ''' Classification and absence dictionaries stay empty unless the momento maps to a period 1 to
    ''' 3, because their loaders run only in that case.
    ''' </summary>
    Dim ListaClassificacoesProfissional As New Dictionary(Of Integer, List(Of DTOClassificacoesMISI))
    Dim ListaClassificacoesRecorrente As New Dictionary(Of Integer, List(Of DTOClassificacoesMISI))
    ''' <summary>
    ''' Keyed by enrolment PK (PK_Matricula); each value is the discipline list of that student's
    ''' class, filled by CarregaDadosEFA.
    ''' </summary>
    Dim ListaDisciplinasAlunosEFA As New Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI))
    Dim ListaFaltasProfissional As New Dictionary(Of Integer, List(Of DTOFaltasMISI))
    Dim ListaFaltasRecorrente As New Dictionary(Of Integer, List(Of DTOFaltasMISI))
    Dim ListaTurmaAgrupadasMISI As New Dictionary(Of Integer, List(Of String))
    Dim ListaTurmaAgrupadasMISI_Prof As New Dictionary(Of Integer, List(Of String))
    Dim ListaAlunosDecLei357 As New List(Of DTODadosAlunoMISI)
    Dim ListaTurmaAgrupadasMISI_Rec As New Dictionary(Of Integer, List(Of String))

    Dim ListaTurmasProfissional As New List(Of DTOTurmaMISI)
    Dim ListaTurmasRecorrente As New List(Of DTOTurmaMISI)
    Dim ListaTurmasEFA As New List(Of DTOTurmaMISI)

    ''' <summary>
    ''' Period start and end dates for the exported year. CarregaDadosEFA reads this object, so
    ''' MomentoZero and Momento set it before they call the loaders.
    ''' </summary>
    Dim anoEscolar As DALIDENT.AnoLectivo
    Dim CodigoEscolaProfissional As String = ""
    Dim CodigoEscolaRecorrente As String = ""
    ''' <summary>
    ''' Accumulates postal codes across the professional, recurrent and EFA loaders within one
    ''' instance. Each later student query therefore receives the codes gathered by the loaders that
    ''' ran before it.
    ''' </summary>
    Dim ListaCodigosPostais As New List(Of DALMISI.T_Codigos_Postai)


    ''' <summary>
    ''' A single export-service instance shared by every loader on this object.
    ''' </summary>
    Private ServicoMISIExp As New ExportacaoMISIService

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Replaces the date parameters and every student, class, classification and absence collection
    ''' with the caller's objects. List and dictionary arguments are reference types, so the
    ''' caller's collections are shared, not copied. anoEscolar and the school codes are not touched
    ''' here.
    ''' </summary>
    Public Sub SetOldContent(IDEscola As Integer, AnoLectivo As Integer, MomentoExportacao As Integer, DataInicio As DateTime, DataFim As DateTime, DataMaxima As String, _
                   ListaAlunosEFA As List(Of DTODadosAlunoMISI), _
                   ListaAlunosProfissional As List(Of DTODadosAlunoMISI), _
                   ListaAlunosRecorrente As List(Of DTODadosAlunoMISI), _
                   ListaClassificacoesProfissional As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), _
                   ListaClassificacoesRecorrente As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), _
                   ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI)), _
                   ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)), _
                   ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)), _
                   ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), _
                   ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)), _
                   ListaAlunosDecLei357 As List(Of DTODadosAlunoMISI), _
                   ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String)), _
                   ListaTurmasProfissional As List(Of DTOTurmaMISI), _
                   ListaTurmasRecorrente As List(Of DTOTurmaMISI), _
                   ListaTurmasEFA As List(Of DTOTurmaMISI))
        Me.IDEscola = IDEscola
        Me.AnoLectivo = AnoLectivo
        Me.MomentoExportacao = MomentoExportacao
        Me.DataInicio = DataInicio
        Me.DataFim = DataFim
        Me.DataMaxima = DataMaxima
        Me.ListaAlunosEFA = ListaAlunosEFA
        Me.ListaAlunosProfissional = ListaAlunosProfissional
        Me.ListaAlunosRecorrente = ListaAlunosRecorrente
        Me.ListaClassificacoesProfissional = ListaClassificacoesProfissional
        Me.ListaClassificacoesRecorrente = ListaClassificacoesRecorrente
        Me.ListaDisciplinasAlunosEFA = ListaDisciplinasAlunosEFA
        Me.ListaFaltasProfissional = ListaFaltasProfissional
        Me.ListaFaltasRecorrente = ListaFaltasRecorrente
        Me.ListaTurmaAgrupadasMISI = ListaTurmaAgrupadasMISI
        Me.ListaTurmaAgrupadasMISI_Prof = ListaTurmaAgrupadasMISI_Prof
        Me.ListaAlunosDecLei357 = ListaAlunosDecLei357
        Me.ListaTurmaAgrupadasMISI_Rec = ListaTurmaAgrupadasMISI_Rec
        Me.ListaTurmasProfissional = ListaTurmasProfissional
        Me.ListaTurmasRecorrente = ListaTurmasRecorrente
        Me.ListaTurmasEFA = ListaTurmasEFA
    End Sub

    ' Permite mudar connection strings sem ter de ir a VS
    Private Sub SetCnn()
        DataService.Providers("SubSonicProviderMISI").DefaultConnectionString = "Data Source=.\sqlexpress;Database=InovarMISI;Integrated Security=true;"

        DataService.Providers("SubSonicProviderImagens").DefaultConnectionString = "Data Source=.\sqlexpress;Database=InovarImagens;Integrated Security=true;"
        DataService.Providers("SubSonicProviderSase").DefaultConnectionString = "Data Source=.\sqlexpress;Database=InovarSASE;Integrated Security=true;"
        DataService.Providers("SubSonicProviderInovarPessoal").DefaultConnectionString = "Data Source=.\sqlexpress;Database=InovarPessoal;Integrated Security=true;"

        DataService.Providers("SubSonicProviderEnsinoBasico").DefaultConnectionString = "Data Source=.\sqlexpress;Database=InovarAlunos;Integrated Security=true;"
        DataService.Providers("SubSonicProviderIdentificacao").DefaultConnectionString = "Data Source=.\sqlexpress;Database=InovarIdent;Integrated Security=true;"
        DataService.Providers("SubSonicProviderEFA").DefaultConnectionString = "Data Source=.\sqlexpress;Database=InovarEducacaoFormacaoAdultos;Integrated Security=true;"
        DataService.Providers("SubSonicProviderProfissional").DefaultConnectionString = "Data Source=.\sqlexpress;Database=InovarProfissional;Integrated Security=true;"
        DataService.Providers("SubSonicProviderInovarRecorrente").DefaultConnectionString = "Data Source=.\sqlexpress;Database=InovarRecorrente;Integrated Security=true;"


        DataService.Providers("SubSonicProvider").DefaultConnectionString = "Data Source=.\sqlexpress;Database=InovarProfissional;Integrated Security=true;"

        SQL.SetConnectionString(BdItem.Identificacao, "Data Source=.\sqlexpress;Database=InovarIdent;Integrated Security=true;")
        SQL.SetConnectionString(BdItem.EnsinoBasico, "Data Source=.\sqlexpress;Database=InovarAlunos;Integrated Security=true;")
        SQL.SetConnectionString(BdItem.EnsinoProfissional, "Data Source=.\sqlexpress;Database=InovarProfissional;Integrated Security=true;")
        SQL.SetConnectionString(BdItem.InovarRecorrente, "Data Source=.\sqlexpress;Database=InovarRecorrente;Integrated Security=true;")
        SQL.SetConnectionString(BdItem.EducacaoFormacaoAdultos, "Data Source=.\sqlexpress;Database=InovarEducacaoFormacaoAdultos;Integrated Security=true;")
        SQL.SetConnectionString(BdItem.MISI, "Data Source=.\sqlexpress;Database=InovarMISI;Integrated Security=true;")
    End Sub


    ''' <summary>
    ''' Loads the professional-course data in a fixed order. The school code and identifications
    ''' come first because the student query needs both, and the postal codes are appended before
    ''' the student list is built from them.
    ''' </summary>
    Private Sub CarregaDadosProfissional()
        Dim servico As New MISIService
        ' The two flags select professional grouping (True, False); the recurrent loader passes
        ' them the other way round.
        ListaTurmaAgrupadasMISI_Prof = servico.DaListaTurmasAgrupadasParaExportacaoMISI(IDEscola, AnoLectivo, True, False)

        ' agora vamos buscar EE_E_Aluno para exportação 
        CodigoEscolaProfissional = ServicoMISIExp.DaCodigoEscolaProfissional()

        ' Student IDs are the keys of SharedVars.alunosPorAplicacao whose value marks the
        ' professional application.
        Dim aids = SharedVars.alunosPorAplicacao.Where(Function(x) x.Value = AppItem.App_Profissional).Select(Function(f) f.Key).ToList
        Dim Identificacoes As DALIDENT.IdentAlunoCollection = ServicoMISIExp.DaListaIdentificacoesExportar_ProfissionalByIDAluno(aids)

        ListaCodigosPostais.AddRange(ServicoMISIExp.DaListaCodigosPostaisExportarProfissional(Identificacoes).GetList)
        ' Receives the shared ListaCodigosPostais, which can already hold codes from other
        ' loaders, together with SharedVars.DataExportacao as the reference date.
        ListaAlunosProfissional = ServicoMISIExp.DaListaAlunosParaExportacaoMISI_Profissional(IDEscola, CodigoEscolaProfissional, AnoLectivo, SharedVars.DataExportacao, Identificacoes.GetList, ListaCodigosPostais)

        ' Maps the export momento to a period number: 2→1, 3→2, 4→3. Momentos 0 and 1 leave it at
        ' 0, so grades and absences are not loaded and their fields keep their previous contents.
        Dim nMomento As Integer = 0
        Select Case MomentoExportacao
            Case 2 : nMomento = 1
            Case 3 : nMomento = 2
            Case 4 : nMomento = 3
        End Select

        If nMomento > 0 Then ListaClassificacoesProfissional = ServicoMISIExp.ConstroiListaNotasProfissional(nMomento, AnoLectivo, SharedVars.DataExportacao)

        ListaTurmasProfissional = ServicoMISIExp.DaListaTurmasExportarMISI_Profissional(CodigoEscolaProfissional, AnoLectivo)

        If nMomento > 0 Then ListaFaltasProfissional = ServicoMISIExp.ConstroiListaFaltasProfissional(IDEscola, AnoLectivo)
    End Sub

    ''' <summary>
    ''' Follows the same sequence as the professional loader, but with recurrent-course services and
    ''' the application filter App_Recorrente.
    ''' </summary>
    Private Sub CarregaDadosRecorrente()
        Dim servico As New MISIService
        ListaTurmaAgrupadasMISI_Rec = servico.DaListaTurmasAgrupadasParaExportacaoMISI(IDEscola, AnoLectivo, False, True)

        ' The current CodigoEscolaRecorrente is passed in and the result is stored back. On a
        ' fresh instance the value passed in is the empty string set by the field initialiser.
        CodigoEscolaRecorrente = ServicoMISIExp.DaCodigoEscolaRecorrente(CodigoEscolaRecorrente)

        Dim aids = SharedVars.alunosPorAplicacao.Where(Function(x) x.Value = AppItem.App_Recorrente).Select(Function(f) f.Key).ToList
        Dim Identificacoes As DALIDENT.IdentAlunoCollection = ServicoMISIExp.DaListaIdentificacoesExportar_Recorrente(aids)
        ' Uses the generic postal-code query, the same one the EFA loader uses, not the
        ' professional-specific one.
        ListaCodigosPostais.AddRange(ServicoMISIExp.DaListaCodigosPostaisExportar(Identificacoes).GetList)
        ListaAlunosRecorrente = ServicoMISIExp.DaListaAlunosParaExportacaoMISI_Recorrente(IDEscola, CodigoEscolaRecorrente, AnoLectivo, SharedVars.DataExportacao, Identificacoes.GetList, ListaCodigosPostais)


        ' alunos com classificação final de disciplina (CFD) 
        ' momentos 1,2,3
        Dim nMomento As Integer = 0
        ' Uses the same momento-to-period mapping as the professional loader; only momentos 2 to 4
        ' load final discipline grades and absences.
        Select Case MomentoExportacao
            Case 2 : nMomento = 1
            Case 3 : nMomento = 2
            Case 4 : nMomento = 3
        End Select
        If nMomento > 0 Then ListaClassificacoesRecorrente = ServicoMISIExp.ConstroiListaNotasRecorrente(nMomento, AnoLectivo, SharedVars.DataExportacao)

        ListaTurmasRecorrente = ServicoMISIExp.DaListaTurmasExportarMISI_Recorrente(CodigoEscolaRecorrente, AnoLectivo)
        If nMomento > 0 Then ListaFaltasRecorrente = ServicoMISIExp.ConstroiListaFaltasRecorrente(IDEscola, AnoLectivo)
    End Sub

    ' Constroi a lista de alunos EFA + codigos postais tb EFA
    Private Sub CarregaDadosEFA()
        ' caso especial dados efa
        ' somente as turmas pertencentes a esta exportação, e cruzar com turmas efa a exportar
        ' inicio e fim de periodo de exportação

        Dim dataInicioAnoLectivo = CDate("01-08-" & CStr(AnoLectivo))
        Dim dataFimAnoLectivo = CDate("31-07-" & CStr(AnoLectivo + 1))

        Dim dret1, dret2 As DateTime
        ' dret1/dret2 bound the export window. For momento 2 the window is P1DataInicio up to the
        ' day before P2DataInicio; if P2 starts on day 7 of a month, dret2 is day 6. Any momento
        ' outside 0 to 4 leaves both at the default DateTime value.
        Select Case MomentoExportacao
            Case 0
                dret1 = CDate("01-08-" & CStr(AnoLectivo))
                dret2 = CDate("31-08-" & CStr(AnoLectivo))
            Case 1 ' se tempos de inicio sem aulas nao eleva na mesma turma (paginas_tabs)
                ' From 2019 on, the momento-1 window starts in September instead of August.
                If AnoLectivo >= 2019 Then
                    dret1 = CDate("01-09-" & CStr(AnoLectivo))
                Else
                    dret1 = CDate("01-08-" & CStr(AnoLectivo))
                End If

                dret2 = anoEscolar.P1DataInicio
            Case 2
                dret1 = anoEscolar.P1DataInicio
                dret2 = DateAdd(DateInterval.Day, -1, anoEscolar.P2DataInicio)
            Case 3
                dret1 = anoEscolar.P2DataInicio
                dret2 = DateAdd(DateInterval.Day, -1, anoEscolar.P3DataInicio)
            Case 4
                dret1 = anoEscolar.P3DataInicio
                dret2 = CDate("31-07-" & CStr(AnoLectivo + 1))
        End Select

        Dim BusinessEFA As New EducacaoFormacaoAdultos.EFAService

        ' lista de turmas com matriculas activas durante o periodo de exportação
        Dim dicTurmasEFA As New Dictionary(Of Integer, Integer)
        ' Years before 2019 query classes from the start of the school year up to dret2, ignoring
        ' dret1.
        If AnoLectivo >= 2019 Then
            dicTurmasEFA = BusinessEFA.DaListaTurmasEntreDatasInicioTermo(dret1, dret2)
        Else
            dicTurmasEFA = BusinessEFA.DaListaTurmasEntreDatasInicioTermo(dataInicioAnoLectivo, dret2)
        End If

        ' Constroi a lista de alunos EFA + codigos postais tb EFA
        ListaTurmasEFA = ServicoMISIExp.DaListaTurmasExportarMISI_EFA(dicTurmasEFA)

        Dim aids = SharedVars.alunosPorAplicacao.Where(Function(x) x.Value = AppItem.App_EFA).Select(Function(f) f.Key).ToList
        ' agora tenho de buscar 1 * identificacao por aluno no dicionario
        Dim Identificacoes As DALIDENT.IdentAlunoCollection = ServicoMISIExp.DaListaIdentificacoesExportar_EFA(dicTurmasEFA, aids)

        ListaCodigosPostais.AddRange(ServicoMISIExp.DaListaCodigosPostaisExportar(Identificacoes).GetList)

        ' Guardian records for the same set of EFA classes, passed as a list to the student query
        ' below.
        Dim ees = ServicoMISIExp.GetListaEEExportacaoMISI_EFA(dicTurmasEFA)

        ' The first argument is 1 September of the start year; dret1 and dret2 give the export
        ' window.
        ListaAlunosEFA = ServicoMISIExp.DaListaAlunosParaExportacaoMISI_EFA(New Date(AnoLectivo, 9, 1), dret1, dret2, _
                                                                                dicTurmasEFA, Identificacoes.GetList, ListaCodigosPostais, ees.GetList)


        ' constroi lista disciplinas por aluno caso seja a exportação de momentos 1,2,3
        ' alunos com classificação final de disciplina (CFD) 
        Dim nMomento As Integer = 0
        Select Case MomentoExportacao
            Case 2 : nMomento = 1
            Case 3 : nMomento = 2
            Case 4 : nMomento = 3
        End Select

        ' The discipline map is only needed when final discipline grades are exported, that is,
        ' for momentos 2 to 4.
        If nMomento > 0 Then
            ' apanha todas as disciplinas (no ano atual) de todas as turmas envolvidas em lista turmas EFA 
            Dim DicDisciplinasPorTurma As New Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI))
            ' If a class appears more than once, the first occurrence wins because of the
            ' ContainsKey guard.
            For Each dto In ListaTurmasEFA
                If Not DicDisciplinasPorTurma.ContainsKey(dto.PK_Turma) Then DicDisciplinasPorTurma.Add(dto.PK_Turma, dto.Lista_Disciplinas)
            Next
            ' constroi um dicionario onde a chave é o ID_Matricula e o valor uma lista de DTODisciplinaTurma relativas 
            ' a todas as disciplinas dessa turma em matriculas com CFD e activas (ativas é verificado no Service)
            For Each obj In ListaAlunosEFA
                ' A student is added only when their class is in the EFA class list and the
                ' enrolment has no entry yet. Entries left by an earlier call on the same instance
                ' are kept, not replaced.
                If Not ListaDisciplinasAlunosEFA.ContainsKey(obj.PK_Matricula) And DicDisciplinasPorTurma.ContainsKey(obj.PK_Turma) Then
                    ListaDisciplinasAlunosEFA.Add(obj.PK_Matricula, DicDisciplinasPorTurma(obj.PK_Turma))
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Decree-Law 357 students need only the year and the export date already held in SharedVars,
    ''' so this loader can run for any combination of course flags.
    ''' </summary>
    Private Sub CarregaDadosDecLei357()
        ListaAlunosDecLei357 = ServicoMISIExp.DaListaAlunosParaExportacaoMISI_DecLei357(AnoLectivo, SharedVars.DataExportacao)
    End Sub

    ''' <summary>
    ''' Builds the momento-zero XML with the export date fixed at 31 August of the given year.
    ''' SharedVars must be written before BuildStucture and before the loaders, since both read
    ''' those values. Students without a level are skipped silently, unlike in Momento.
    ''' </summary>
    Public Function MomentoZero(ano As Integer, versao As String, expProfissional As Boolean, expEFA As Boolean, expRecorrente As Boolean, responsavel As String, email As String, telefone As String, fax As String) As XElement
        SharedVars.DataExportacao = New DateTime(ano, 8, 31)
        SharedVars.DataFinalPeriodoParaMT = New DateTime(ano, 8, 31)
        ' DataMaxima is a String, so it holds the text form of the export date.
        DataMaxima = SharedVars.DataExportacao
        SharedVars.AnoExportar = ano
        SharedVars.ExportProfissional = expProfissional
        SharedVars.ExportEFA = expEFA
        SharedVars.ExportRecorrente = expRecorrente

        CrossPlatformValidator.BuildStucture()

        ' The school year row is looked up by its Ano column. Its P1 start and P3 end become
        ' DataInicio and DataFim.
        anoEscolar = New DALIDENT.AnoLectivo(DALIDENT.AnoLectivo.Columns.Ano, ano)
        MomentoExportacao = 0
        AnoLectivo = ano
        ' The school ID is fixed at 1 for every export.
        IDEscola = 1
        DataInicio = anoEscolar.P1DataInicio
        DataFim = anoEscolar.P3DataFim

        ' The loaders always run in this order: professional, recurrent, EFA, then Decree-Law 357.
        ' This order decides which postal codes each student query sees.
        If expProfissional Then CarregaDadosProfissional()
        If expRecorrente Then CarregaDadosRecorrente()
        If expEFA Then CarregaDadosEFA()
        CarregaDadosDecLei357()

        Dim dadosMomentoZero = (New Service).LoadDataMomentoZero(ano, versao, responsavel, email, telefone, fax)

        Dim alunosList As New List(Of Aluno)

        For Each item In dadosMomentoZero.alunos
            Dim nivel = item.nivel
            ' A student with no teaching level cannot produce an EnsinoMatricula, so that student
            ' is left out of the momento-zero list.
            If nivel Is Nothing Then Continue For

            Dim ident = New Identificacao(item.nome, item.tipoBi, item.digitoControlo, item.bi, item.nascimento, item.sexo)
            Dim outraInfo = New OutraInformacoes(item.niss, item.ncga, item.escalao)
            Dim EnsinoMatricula = New EnsinoMatricula(nivel)
            ' Momento zero always records 1 as the enrolment count.
            Dim iE = New InformacaoEscolar(EnsinoMatricula, 1, item.dataSituacao)

            alunosList.Add(New Aluno(item.numMatriculaEletronica, ident, iE, outraInfo))
        Next

        Dim dadosExtraccao = New Extraccao(dadosMomentoZero.dataExportacao, dadosMomentoZero.responsavel, dadosMomentoZero.responsavelEmail,
                                          dadosMomentoZero.responsavelTele, dadosMomentoZero.responsavelFax, dadosMomentoZero.versao)

        ' The legacy student section is built from the lists the loaders just filled. It is passed
        ' to InformacaoAlunos alongside the new-model student list.
        Dim DadosAlunos_0M = New OldExport().DadosAlunos_0M(IDEscola, AnoLectivo, DataInicio, DataFim, DataMaxima, ListaAlunosProfissional, ListaAlunosRecorrente, ListaAlunosEFA, ListaAlunosDecLei357)

        Return New InformacaoAlunos(dadosMomentoZero.codAgrupamento, dadosMomentoZero.anoLetivo, 0, dadosExtraccao, alunosList, DadosAlunos_0M).ToXML
    End Function

    ''' <summary>
    ''' Builds the XML for period momento 1 to 4. It first ensures the class disciplines exist, then
    ''' sets the period dates and loads the course data. It builds classes and teachers, then
    ''' students with contacts, family, school information and assessments. Any student without a
    ''' level aborts the whole export with one exception that lists them all.
    ''' </summary>
    Public Function Momento(ano As Integer, versao As String, nMomento As Integer, expProfissional As Boolean, expEFA As Boolean, expRecorrente As Boolean, responsavel As String, email As String, telefone As String, fax As String, nifEscola As String) As XElement
        Dim mService As New MISIService
        ' carregar inscricao_turma para disciplinas em falta (caso isto não tenha sido override)
        mService.VerificaDisciplinasTurmaMISI(1, ano, "ExportacaoMISI - Momento", expProfissional)

        SharedVars.AnoExportar = ano
        SharedVars.ExportProfissional = expProfissional
        SharedVars.ExportEFA = expEFA
        SharedVars.ExportRecorrente = expRecorrente

        ' This flag is True only when nifEscola equals this exact literal.
        SharedVars.nifIxrenix = (nifEscola = "600025438")

        anoEscolar = New DALIDENT.AnoLectivo(DALIDENT.AnoLectivo.Columns.Ano, ano)
        MomentoExportacao = nMomento
        AnoLectivo = ano
        IDEscola = 1
        DataInicio = anoEscolar.P1DataInicio
        DataFim = anoEscolar.P3DataFim

        ' Sets three SharedVars dates per momento. For example, momento 2 uses P1DataFim as the
        ' final date for MT, exports as of the day before P2 starts, and starts the window at
        ' P1DataInicio. Any other value leaves these SharedVars as they were from an earlier run.
        Select Case nMomento
            Case 1
                SharedVars.DataFinalPeriodoParaMT = anoEscolar.P1DataInicio
                SharedVars.DataExportacao = anoEscolar.P1DataInicio
                SharedVars.DataInicioExportacao = New DateTime(ano, 8, 31)
            Case 2
                SharedVars.DataFinalPeriodoParaMT = anoEscolar.P1DataFim
                SharedVars.DataExportacao = anoEscolar.P2DataInicio.AddDays(-1)
                SharedVars.DataInicioExportacao = anoEscolar.P1DataInicio
            Case 3
                SharedVars.DataFinalPeriodoParaMT = anoEscolar.P2DataFim
                SharedVars.DataExportacao = anoEscolar.P3DataInicio.AddDays(-1)
                SharedVars.DataInicioExportacao = anoEscolar.P2DataInicio
            Case 4
                SharedVars.DataFinalPeriodoParaMT = anoEscolar.P3DataFim
                SharedVars.DataExportacao = anoEscolar.P3DataFim
                SharedVars.DataInicioExportacao = anoEscolar.P3DataInicio
        End Select
        ' Copied only after the Select, so DataMaxima reflects the momento's export date.
        DataMaxima = SharedVars.DataExportacao

        CrossPlatformValidator.BuildStucture()

        If expProfissional Then CarregaDadosProfissional()
        If expRecorrente Then CarregaDadosRecorrente()
        If expEFA Then CarregaDadosEFA()
        CarregaDadosDecLei357()

        Dim dadosMomento = (New Service).LoadDataMomento(versao, nMomento, responsavel, email, telefone, fax)

        Dim aTurma As New List(Of Turma)
        For Each ti In dadosMomento.turma
            ' Groups each class's teachers by discipline key. If a discipline key repeats, the
            ' later assignment overwrites the earlier list.
            Dim tix = New Dictionary(Of Integer, List(Of ItemProfessor))        ' <disciplina, list of ItemProfessor>
            For Each disciplina In ti.disciplinas
                Dim itprof = New List(Of ItemProfessor)
                For Each prof In disciplina.professores
                    itprof.Add(New ItemProfessor(prof.idProfessor, prof.nTempos, prof.externo, prof.duracaoTempo))
                Next prof
                tix(disciplina.disciplina) = itprof
            Next disciplina
            Dim professores As IEnumerable(Of Professor) = Professor.GenerateProfessores(tix)

            aTurma.Add(New Turma(ti.escola, ti.id, ti.dt, professores, ti.pkTurma))
        Next ti
        ' The grouper maps each class's PK and ID to the exported class ID, and it also yields the
        ' aggregated classes added to the final XML.
        Dim atg As New AgrupadorDeTurmas(aTurma)
        Dim alunos As New List(Of Aluno)

        Dim lErr As New List(Of String)
        ' The Pai, Mae, EncEducacao, Filiacao, Contacto and OutraInformacoes objects are built
        ' before the level is checked, so every record dereferences rPai, rMae, rEE and rContacto,
        ' including records later reported as errors.
        For Each item In dadosMomento.alunos
            Dim bSkip As Boolean = False
            Dim ieduc As InformacaoEducacao = Nothing

            Dim id As New Identificacao(item.nome, item.tipoBi, item.digitoControlo, item.bi, item.nascimento, item.sexo, item.nacionalidade, item.naturalidade)

            Dim Pai As Pai = New Pai(item.rPai.naturalidade, item.rPai.nacionalidade, item.rPai.formacaoAcademica, item.rPai.profissao, item.rPai.sitEmprego, item.rPai.falecido)
            Dim Mae As Mae = New Mae(item.rMae.naturalidade, item.rMae.nacionalidade, item.rMae.formacaoAcademica, item.rMae.profissao, item.rMae.sitEmprego, item.rMae.falecido)
            Dim encEducacao As EncEducacao = New EncEducacao(item.rEE.parentesco, item.rEE.naturalidade, item.rEE.nacionalidade, item.rEE.formacaoAcademica, item.rEE.profissao, item.rEE.sitEmprego)
            ' When the guardian's relationship is unidentified, the guardian is rebuilt from the
            ' mother's data with the relationship set to mother.
            If item.rEE.parentesco = ParentescoEncarregadoEducacao.Não_identificado Then
                encEducacao = New EncEducacao(ParentescoEncarregadoEducacao.Mãe, item.rMae.naturalidade, item.rMae.nacionalidade, item.rMae.formacaoAcademica, item.rMae.profissao, item.rMae.sitEmprego)
            End If
            Dim filia As Filiacao = New Filiacao(Pai, Mae, encEducacao)
            Dim res As Residencia = New Residencia(item.rContacto.morada, item.rContacto.cp, item.rContacto.freguesia, item.rContacto.concelho, item.rContacto.distrito)
            Dim cont As Contacto = New Contacto(res, item.rContacto.telefone, item.rContacto.email)
            Dim eseA As OutrasInfosEnsinoArtisticoMusica = New OutrasInfosEnsinoArtisticoMusica()
            Dim inf As OutraInformacoes = New OutraInformacoes(item.pc, item.net, item.niss, item.ncga, item.escalao, eseA)

            ' A missing level is recorded as a message of ID number and name. The student is left
            ' out and the loop continues, so every such student is reported together.
            If item.nivel Is Nothing Then
                lErr.Add(item.bi & " - " & item.nome & " nivel de ensino não identificado")
            Else
                Dim EnsinoMatricula = New EnsinoMatricula(item.nivel)

                Dim TurmasFinal = New List(Of TurmaAluno)
                ' A null rTurmas gives an empty class list rather than an error.
                If item.rTurmas IsNot Nothing Then
                    For Each lTurma In item.rTurmas
                        Dim av1 As New List(Of Classificacoes)
                        Dim av1ex As New List(Of Classificacoes)
                        Dim av1fn As New List(Of Classificacoes)
                        ' Regular, extra (Ex) and final (Fn) assessments are converted the same
                        ' way. Each set is then wrapped with its own assessment type and the
                        ' momento.
                        For Each avaliacao In lTurma.avalicoes
                            av1.Add(New Classificacoes(avaliacao.disciplina, avaliacao.parametro, avaliacao.modulo, avaliacao.classificacao, avaliacao.averbamento, avaliacao.grau, avaliacao.fj, avaliacao.fi))
                        Next
                        For Each avaliacao In lTurma.avalicoesEx
                            av1ex.Add(New Classificacoes(avaliacao.disciplina, avaliacao.parametro, avaliacao.modulo, avaliacao.classificacao, avaliacao.averbamento, avaliacao.grau, avaliacao.fj, avaliacao.fi))
                        Next
                        For Each avaliacao In lTurma.avalicoesFn
                            av1fn.Add(New Classificacoes(avaliacao.disciplina, avaliacao.parametro, avaliacao.modulo, avaliacao.classificacao, avaliacao.averbamento, avaliacao.grau, avaliacao.fj, avaliacao.fi))
                        Next

                        Dim avDesc = New AvaliacoesDesc(lTurma.tipoAval, av1, nMomento)
                        Dim avDescEx = New AvaliacoesDesc(lTurma.tipoAvalEx, av1ex, nMomento)
                        Dim avDescFn = New AvaliacoesDesc(lTurma.tipoAvalFn, av1fn, nMomento)

                        ' The exported class ID comes from the grouper, not directly from
                        ' lTurma.id, so grouped classes share one identifier.
                        TurmasFinal.Add(New TurmaAluno(atg.GetIDTurmaExportacao(lTurma.pkTurma, lTurma.id), lTurma.principal, avDesc, lTurma.pkTurma, avDescEx, avDescFn, nMomento))
                    Next
                End If

                Dim iE As InformacaoEscolar = New InformacaoEscolar(item.codEscola, EnsinoMatricula, item.numeroMatriculas, item.dataSituacao, item.situacaoAtual, item.transferidoPara,
                                                                    item.destino, item.tabalhadorEstudante, item.beneficiarioSASE,
                                                                    item.ne, item.reduzTurma, item.ca, item.cei, item.aec, TurmasFinal)

                alunos.Add(New Aluno(item.numMatriculaEletronica, id, cont, filia, iE, inf))
            End If
        Next
        ' All collected messages are joined with newlines into one exception, and no XML is
        ' returned.
        If lErr.Any() Then Throw New Exception(String.Join(vbNewLine, lErr))

        Dim dadosExtraccao = New Extraccao(dadosMomento.dataExportacao, dadosMomento.responsavel, dadosMomento.responsavelEmail,
                                      dadosMomento.responsavelTele, dadosMomento.responsavelFax, dadosMomento.software_versao)

        ' The legacy student and class sections use the fields filled by the loaders, or injected
        ' through SetOldContent, together with SharedVars.DataInicioExportacao set above.
        Dim DadosAlunos = New OldExport().DadosAlunos(IDEscola, AnoLectivo, MomentoExportacao, DataInicio, DataFim, SharedVars.DataInicioExportacao, DataMaxima, ListaAlunosEFA, ListaAlunosProfissional, ListaAlunosRecorrente, ListaClassificacoesProfissional, ListaClassificacoesRecorrente, ListaDisciplinasAlunosEFA, ListaFaltasProfissional, ListaFaltasRecorrente, ListaTurmaAgrupadasMISI, ListaTurmaAgrupadasMISI_Prof, ListaAlunosDecLei357, ListaTurmaAgrupadasMISI_Rec)
        Dim DadosTurmas = New OldExport().DadosTurmas(IDEscola, AnoLectivo, ListaTurmasProfissional, ListaTurmasRecorrente, ListaTurmasEFA, ListaTurmaAgrupadasMISI, ListaTurmaAgrupadasMISI_Prof, ListaTurmaAgrupadasMISI_Rec)

        ' Combines the new-model students, the grouper's aggregated classes and both legacy
        ' sections into a single XElement.
        Return New InformacaoAlunos(dadosMomento.codAgrupamento, dadosMomento.anoLetivo, nMomento, dadosExtraccao, alunos, atg.GetAgregadas, DadosAlunos, DadosTurmas).ToXML
    End Function
End Class
