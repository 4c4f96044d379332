' Builds one XML export of student and class data for a school year at a chosen moment, through
' MomentoZero for the initial moment and Momento for the later ones. Both entry points first set
' instance fields (year, moment, school id 1, period dates) and shared values. They then run the
' loaders for professional, recurrent and EFA courses as selected, plus the DecLei357 loader, and
' these fill the lists and dictionaries held in the fields. Service1920 supplies student records
' that become typed objects, OldExport1920 turns the loaded lists into XElement lists, and both
' are joined under an InformacaoAlunos root whose ToXML is returned. The loaders depend on the
' fields set before them, and each loader in turn appends to the postal code list.
Imports InovarDal
Imports InovarMais.Core.Shared
Imports InovarServices.DALDTOs
Imports InovarServices.GLOBAL_
Imports System.Xml.Linq

Public Class XMLBuilder1920
    Dim todasAsMatriculas As List(Of INivel)
    Dim IDEscola As Integer
    Dim AnoLectivo As Integer
    ''' <summary>
    ''' Set to 0 by MomentoZero and to nMomento by Momento; each loader maps 2, 3 and 4 to periods
    ''' 1, 2 and 3 and loads no grades or absences for any other value.
    ''' </summary>
    Dim MomentoExportacao As Integer
    Dim DataInicio As Date
    Dim DataFim As Date
    ''' <summary>
    ''' Held as text, yet both entry points assign a Date to it, so the date is converted to a
    ''' string using the current culture's format.
    ''' </summary>
    Dim DataMaxima As String
    Dim ListaAlunosEFA As New List(Of DTODadosAlunoMISI)
    Dim ListaAlunosProfissional As New List(Of DTODadosAlunoMISI)
    Dim ListaAlunosRecorrente As New List(Of DTODadosAlunoMISI)
    ''' <summary>
    ''' These grade dictionaries and the two absence dictionaries below keep the empty instances
    ''' created here unless the moment maps to a period above zero.
    ''' </summary>
    Dim ListaClassificacoesProfissional As New Dictionary(Of Integer, List(Of DTOClassificacoesMISI))
    Dim ListaClassificacoesRecorrente As New Dictionary(Of Integer, List(Of DTOClassificacoesMISI))
    ''' <summary>
    ''' Keyed by the PK_Matricula of each EFA student, with the discipline list of that student's
    ''' class as the value; only CarregaDadosEFA fills it.
    ''' </summary>
    Dim ListaDisciplinasAlunosEFA As New Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI))
    Dim ListaFaltasProfissional As New Dictionary(Of Integer, List(Of DTOFaltasMISI))
    Dim ListaFaltasRecorrente As New Dictionary(Of Integer, List(Of DTOFaltasMISI))
    Dim ListaTurmaAgrupadasMISI As New Dictionary(Of Integer, List(Of String))
    ''' <summary>
    ''' Filled by CarregaDadosProfissional with the grouped classes (flag True); the recurrent
    ''' counterpart further down is filled with flag False.
    ''' </summary>
    Dim ListaTurmaAgrupadasMISI_Prof As New Dictionary(Of Integer, List(Of String))
    Dim ListaAlunosDecLei357 As New List(Of DTODadosAlunoMISI)
    Dim ListaTurmaAgrupadasMISI_Rec As New Dictionary(Of Integer, List(Of String))
    Dim ListaTurmasProfissional As New List(Of DTOTurmaMISI)
    Dim ListaTurmasRecorrente As New List(Of DTOTurmaMISI)
    Dim ListaTurmasEFA As New List(Of DTOTurmaMISI)
    ''' <summary>
    ''' Loaded by year in each entry point before any loader runs, because CarregaDadosEFA reads its
    ''' period start dates.
    ''' </summary>
    Dim anoEscolar As DALIDENT.AnoLectivo
    Dim CodigoEscolaProfissional As String = ""
    Dim CodigoEscolaRecorrente As String = ""
    ''' <summary>
    ''' Only ever appended to, so a loader that runs later also passes on the codes added by the
    ''' loaders that ran before it.
    ''' </summary>
    Dim ListaCodigosPostais As New List(Of DALMISI.T_Codigos_Postai)
    Dim ServicoMISIExp As New ExportacaoMISIService()
    Dim ServicoMISI1920 As New Exp2122

    Private Sub CarregaDadosProfissional()

        ' A new MISIService is created for this single call; the result replaces whatever the
        ' field held before.
        ListaTurmaAgrupadasMISI_Prof = (New MISIService()).DaListaTurmasAgrupadasParaExportacaoMISI(IDEscola, AnoLectivo, True)
        'Escola profissional
        CodigoEscolaProfissional = ServicoMISIExp.DaCodigoEscolaProfissional()

        'Os alunos da escola profissional
        Dim listaIDsAlunosProfissional = (From x In alunosPorAplicacao Where x.Value = AppItem.EnsinoProfissional Select x.Key).ToList()
        ' Only students whose entry in alunosPorAplicacao is EnsinoProfissional are looked up, and
        ' their identifications drive both the postal codes and the student list.
        Dim listaIDentProf As DALIDENT.IdentAlunoCollection = ServicoMISIExp.DaListaIdentificacoesExportar_ProfissionalByIDAluno(listaIDsAlunosProfissional)
        ListaCodigosPostais.AddRange(ServicoMISIExp.DaListaCodigosPostaisExportarProfissional(listaIDentProf))

        ' Reads DataExportacao, so the calling entry point must set it before this loader runs.
        ListaAlunosProfissional = ServicoMISI1920.DaListaAlunosParaExportacaoMISI_Profissional(IDEscola, CodigoEscolaProfissional, AnoLectivo, DataExportacao, listaIDentProf.GetList(), ListaCodigosPostais)

        'Classificações das disciplinas, dos P1, P2 e P3
        Dim Periodo As Integer = 0
        ' Example: MomentoExportacao 3 gives Periodo 2; moments 0 and 1 leave Periodo at 0, and
        ' the grade and absence loads below are skipped.
        Select Case MomentoExportacao
            Case 2
                Periodo = 1
            Case 3
                Periodo = 2
            Case 4
                Periodo = 3
        End Select
        If (Periodo > 0) Then
            ' Replaces the dictionary as a whole rather than merging into it.
            ListaClassificacoesProfissional = ServicoMISIExp.ConstroiListaNotasProfissional(Periodo, AnoLectivo, DataExportacao)
        End If

        ' Turmas de ensino profissional
        ListaTurmasProfissional = ServicoMISIExp.DaListaTurmasExportarMISI_Profissional(CodigoEscolaProfissional, AnoLectivo)

        ' Absences are requested by school and year only, yet they are still loaded only when a
        ' period applies.
        If (Periodo > 0) Then
            'Faltas dos alunos da escola profissional
            ListaFaltasProfissional = ServicoMISIExp.ConstroiListaFaltasProfissional(IDEscola, AnoLectivo)
        End If
    End Sub
    Private Sub CarregaDadosRecorrente()

        ListaTurmaAgrupadasMISI_Rec = (New MISIService()).DaListaTurmasAgrupadasParaExportacaoMISI(IDEscola, AnoLectivo, False)

        'Escola recorrente
        CodigoEscolaRecorrente = ServicoMISIExp.DaCodigoEscolaRecorrente(CodigoEscolaRecorrente)

        'Os alunos recorrentes
        Dim listaIDsAlunosRecorrente = (From x In alunosPorAplicacao Where x.Value = AppItem.EnsinoRecorrente Select x.Key).ToList()
        Dim listaIDentRecorrente As DALIDENT.IdentAlunoCollection = ServicoMISIExp.DaListaIdentificacoesExportar_Recorrente(listaIDsAlunosRecorrente)
        ' When professional data was loaded first, the list passed on below also holds the
        ' professional students' postal codes.
        ListaCodigosPostais.AddRange(ServicoMISIExp.DaListaCodigosPostaisExportar(listaIDentRecorrente))
        ListaAlunosRecorrente = ServicoMISI1920.DaListaAlunosParaExportacaoMISI_Recorrente(IDEscola, CodigoEscolaRecorrente, AnoLectivo, DataExportacao, listaIDentRecorrente.GetList(), ListaCodigosPostais)

        'Classificações das disciplinas, dos P1, P2 e P3
        Dim Periodo As Integer = 0
        Select Case MomentoExportacao
            Case 2
                Periodo = 1
            Case 3
                Periodo = 2
            Case 4
                Periodo = 3
        End Select
        If (Periodo > 0) Then
            ListaClassificacoesRecorrente = ServicoMISIExp.ConstroiListaNotasRecorrente(Periodo, AnoLectivo, DataExportacao)
        End If

        ' Turmas de recorrente
        ListaTurmasRecorrente = ServicoMISIExp.DaListaTurmasExportarMISI_Recorrente(CodigoEscolaRecorrente, AnoLectivo)

        If (Periodo > 0) Then
            'Faltas dos alunos recorrentes
            ListaFaltasRecorrente = ServicoMISIExp.ConstroiListaFaltasRecorrente(IDEscola, AnoLectivo)
        End If
    End Sub
    Private Sub CarregaDadosEFA()
        Dim InicioMatricula As Date
        Dim FimMatricula As Date

        ' The dates are written as day-month-year strings and parsed by CDate with the current
        ' culture; this one, 1 August of AnoLectivo, is used only for years before 2019.
        Dim dataInicioAnoCivil As Date = CDate("01-08-" & AnoLectivo)
        Dim dataFimAnoCivil As Date = CDate("31-07-" & (AnoLectivo + 1))

        ' Chooses the enrolment window for the moment, from the summer window at moment 0 through
        ' each school period up to 31 July of the following year at moment 4.
        Select Case MomentoExportacao
            Case 0
                InicioMatricula = CDate("01-08-" & AnoLectivo)
                FimMatricula = CDate("31-08-" & AnoLectivo)
            Case 1
                ' From 2019 on, the window for moment 1 starts on 1 September instead of 1 August.
                If AnoLectivo >= 2019 Then
                    InicioMatricula = CDate("01-09-" & AnoLectivo)
                Else
                    InicioMatricula = CDate("01-08-" & AnoLectivo)
                End If
                FimMatricula = anoEscolar.P1DataInicio
            Case 2
                InicioMatricula = anoEscolar.P1DataInicio
                ' Ends the day before period 2 starts; for example, if P2DataInicio is 6 January,
                ' FimMatricula is 5 January.
                FimMatricula = DateAdd(DateInterval.Day, -1, anoEscolar.P2DataInicio)
            Case 3
                InicioMatricula = anoEscolar.P2DataInicio
                FimMatricula = DateAdd(DateInterval.Day, -1, anoEscolar.P3DataInicio)
            Case 4
                InicioMatricula = anoEscolar.P3DataInicio
                FimMatricula = CDate("31-07-" & (AnoLectivo + 1))
        End Select

        Dim servicoEFA As InovarServices.EducacaoFormacaoAdultos.EFAService = New InovarServices.EducacaoFormacaoAdultos.EFAService()


        ' Retorna Dictionary(Of TID_Turma, TPK_Modalidade)
        Dim turmasEFA As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)
        ' From 2019 on, only classes whose start falls inside the moment's window are taken;
        ' earlier years search from 1 August up to the window end, so classes from earlier moments
        ' are included as well.
        If AnoLectivo >= 2019 Then
            turmasEFA = servicoEFA.DaListaTurmasEntreDatasInicioTermo(InicioMatricula, FimMatricula)
        Else
            turmasEFA = servicoEFA.DaListaTurmasEntreDatasInicioTermo(dataInicioAnoCivil, FimMatricula)
        End If



        ListaTurmasEFA = ServicoMISIExp.DaListaTurmasExportarMISI_EFA(turmasEFA)


        'obtem a lista dos pk_Aluno 
        Dim listaIDsAlunosEFA = (From x In alunosPorAplicacao Where x.Value = AppItem.EnsinoEFA Select x.Key).ToList()
        ' Identifications are limited both by the EFA classes found and by the students marked
        ' EnsinoEFA.
        Dim listaIDentEFA As DALIDENT.IdentAlunoCollection = ServicoMISIExp.DaListaIdentificacoesExportar_EFA(turmasEFA, listaIDsAlunosEFA)
        ListaCodigosPostais.AddRange(ServicoMISIExp.DaListaCodigosPostaisExportar(listaIDentEFA).GetList())
        Dim listaEEAlunosEFA As DALIDENT.EncarregadoEducacaoCollection = ServicoMISIExp.GetListaEEExportacaoMISI_EFA(turmasEFA)
        ' New Date(AnoLectivo, 9, 1) is 1 September of the school year's first calendar year and
        ' is passed alongside the enrolment window.
        ListaAlunosEFA = ServicoMISI1920.DaListaAlunosParaExportacaoMISI_EFA(AnoLectivo, New Date(AnoLectivo, 9, 1), InicioMatricula, FimMatricula, turmasEFA, listaIDentEFA.GetList(), ListaCodigosPostais, listaEEAlunosEFA.GetList())

        'obtem a lista de disciplinas para os alunos EFA
        'Classificações das disciplinas, dos P1, P2 e P3
        Dim Periodo As Integer = 0
        Select Case MomentoExportacao
            Case 2
                Periodo = 1
            Case 3
                Periodo = 2
            Case 4
                Periodo = 3
        End Select
        If (Periodo > 0) Then
            ' obtem a lista de disciplinas por turma
            Dim diciplinaPorTurma As New Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI))
            ' When several classes share a PK_Turma, the first discipline list found is the one
            ' kept.
            For Each item In ListaTurmasEFA
                If diciplinaPorTurma.ContainsKey(item.PK_Turma) = False Then
                    diciplinaPorTurma.Add(item.PK_Turma, item.Lista_Disciplinas)
                End If
            Next


            ' associa aluno a disciplinas da turma
            For Each alunoEFA In ListaAlunosEFA
                ' Students whose class is missing from ListaTurmasEFA get no entry, and a
                ' matricula already present keeps its first list; students of the same class share
                ' one list instance.
                If ListaDisciplinasAlunosEFA.ContainsKey(alunoEFA.PK_Matricula) = False And diciplinaPorTurma.ContainsKey(alunoEFA.PK_Turma) Then
                    ListaDisciplinasAlunosEFA.Add(alunoEFA.PK_Matricula, diciplinaPorTurma.Item(alunoEFA.PK_Turma))
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Runs on every export, whatever the course flags say, and depends on DataExportacao already
    ''' being set.
    ''' </summary>
    Private Sub CarregaDadosDecLei357()
        ' Alunos declei 3/57
        ListaAlunosDecLei357 = ServicoMISI1920.DaListaAlunosParaExportacaoMISI_DecLei357(AnoLectivo, DataExportacao)

    End Sub

    ''' <summary>
    ''' Produces the moment-0 export, with 31 August of ano as both the export date and the period
    ''' end used by the loaders.
    ''' </summary>
    Function MomentoZero(ano As Integer, versao As String, expProfissional As Boolean, expEFA As Boolean, expRecorrente As Boolean, responsavel As String, email As String, telefone As String, fax As String) As XElement

        ' acerta a data de exportação do Momento zero
        DataExportacao = New Date(ano, 8, 31)
        ' The shared period end and the export date are both 31 August of the given year.
        SharedVars.dataFinalPeriodoParaMT = New Date(ano, 8, 31)
        DataMaxima = DataExportacao
        SharedVars.AnoExportar = ano
        SharedVars.ExportProfissional = expProfissional
        SharedVars.ExportEFA = expEFA
        SharedVars.ExportRecorrente = expRecorrente

        'cria a estrutura de exportação para a cross platform
        CrossPlatformValidator.BuildStucture()

        ' Must be loaded before DataInicio and DataFim are read and before CarregaDadosEFA uses
        ' the period dates.
        anoEscolar = New DALIDENT.AnoLectivo(DALIDENT.AnoLectivo.Columns.Ano, ano)
        MomentoExportacao = 0
        AnoLectivo = ano
        ' The school id is fixed at 1 for every export.
        IDEscola = 1


        DataInicio = anoEscolar.P1DataInicio
        DataFim = anoEscolar.P3DataFim

        ' obtém os dados da exportação
        If (expProfissional) Then CarregaDadosProfissional()
        ' The loaders run in the order professional, recurrent, EFA, and this order decides what
        ' ListaCodigosPostais holds as each one runs.
        If (expRecorrente) Then CarregaDadosRecorrente()
        If (expEFA) Then CarregaDadosEFA()
        CarregaDadosDecLei357()
        ' carrega os dados do momento zero
        Dim service As New Service1920
        ' Returns the header data and student list that are turned into typed objects below.
        Dim info As MomentoZeroInfo = service.LoadDataMomentoZero(ano, versao, responsavel, email, telefone, fax)

        ' obtem os alunos para exportação
        Dim alunos As New List(Of Aluno)
        ' Students without a teaching level are skipped here without an error, whereas Momento
        ' collects them and throws.
        For Each aX In info.alunos

            Dim nivel As INivel = aX.nivel
            If nivel IsNot Nothing Then
                Dim identAluno As New Identificacao(aX.nome, aX.tipoBi, aX.digitoControlo, aX.bi, aX.nascimento, aX.sexo)
                Dim outrInf As New OutraInformacoes(aX.niss, aX.ncga, aX.escalao, aX.nif)
                Dim ensMat As New EnsinoMatricula(nivel)

                Dim infEscl As New InformacaoEscolar(ensMat, 1, aX.dataSituacao)
                alunos.Add(New Aluno(aX.numMatriculaEletronica, identAluno, infEscl, outrInf))
            End If
        Next
        ' Cria cabeçalho da exportação
        Dim exportacao As New Extraccao(info.dataExportacao, info.responsavel, info.responsavelEmail, info.responsavelTele, info.responsavelFax, info.versao)

        ' constroi os dados dos alunos
        Dim listaXml As List(Of XElement) = New OldExport1920().DadosAlunos_0M(IDEscola, AnoLectivo,
                                                            DataInicio, DataFim,
                                                            DataMaxima, ListaAlunosProfissional, ListaAlunosRecorrente, ListaAlunosEFA,
                                                            ListaAlunosDecLei357)


        ' The root is built with moment 0 and combines the typed students with the XElement list
        ' built above.
        Dim Raiz As New InformacaoAlunos(info.codAgrupamento, info.anoLetivo, 0, exportacao, alunos, listaXml)

        Return Raiz.ToXML

    End Function
    ''' <summary>
    ''' Produces the export for moments after the initial one, adding classes, teachers, grades,
    ''' family and contact data.
    ''' </summary>
    Function Momento(ano As Integer, versao As String, nMomento As Integer,
                     expProfissional As Boolean, expEFA As Boolean, expRecorrente As Boolean,
                     responsavel As String, email As String, telefone As String, fax As String, nifEscola As String) As XElement

        ' Class disciplines for school 1 are checked before any data is loaded; the string names
        ' the caller of the check.
        Call (New MISIService()).VerificaDisciplinasTurmaMISI(1, ano, "ExportacaoMISI1920 - Momento", expProfissional)

        SharedVars.AnoExportar = ano
        SharedVars.ExportProfissional = expProfissional
        SharedVars.ExportEFA = expEFA
        SharedVars.ExportRecorrente = expRecorrente
        ' Each flag is the result of comparing nifEscola with a fixed value, so at most one of the
        ' two can be True.
        SharedVars.nifIxrenix = nifEscola = "600025438"
        SharedVars.nifBrirelin = nifEscola = "600020282"

        anoEscolar = New DALIDENT.AnoLectivo(DALIDENT.AnoLectivo.Columns.Ano, ano)
        MomentoExportacao = nMomento
        AnoLectivo = ano
        IDEscola = 1
        DataInicio = anoEscolar.P1DataInicio
        DataFim = anoEscolar.P3DataFim

        ' obtem a data de exportação
        Select Case (nMomento)
            ' For each moment, the shared period end, the export date and the export start date
            ' are set; for any value not listed here, none of them is assigned.
            Case MomentoExportExtra.Momento01
                SharedVars.dataFinalPeriodoParaMT = anoEscolar.P1DataInicio
                DataExportacao = anoEscolar.P1DataInicio
                DataInicioExportacao = New Date(ano, 8, 31)
            Case MomentoExportExtra.Momento02
                SharedVars.dataFinalPeriodoParaMT = anoEscolar.P1DataFim
                ' Example: the export date for moment 2 is the day before period 2 starts, while
                ' the shared period end is the end of period 1.
                DataExportacao = anoEscolar.P2DataInicio.AddDays(-1)
                DataInicioExportacao = anoEscolar.P1DataInicio
            Case MomentoExportExtra.Momento03
                SharedVars.dataFinalPeriodoParaMT = anoEscolar.P2DataFim
                DataExportacao = anoEscolar.P3DataInicio.AddDays(-1)
                DataInicioExportacao = anoEscolar.P2DataInicio
            Case MomentoExportExtra.Momento04
                SharedVars.dataFinalPeriodoParaMT = anoEscolar.P3DataFim
                DataExportacao = anoEscolar.P3DataFim
                DataInicioExportacao = anoEscolar.P3DataInicio
        End Select
        ' Set only after the Select, so it follows the export date chosen for the moment.
        DataMaxima = DataExportacao

        'cria a estrutura de exportação para a cross platform
        CrossPlatformValidator.BuildStucture()

        ' obtém os dados da exportação
        If (expProfissional) Then CarregaDadosProfissional()
        If (expRecorrente) Then CarregaDadosRecorrente()
        If (expEFA) Then CarregaDadosEFA()
        CarregaDadosDecLei357()

        ' carrega os dados do momento
        Dim service As New Service1920
        Dim info As MomentoXInfo1920 = service.LoadDataMomento(versao, nMomento, responsavel, email, telefone, fax)

        Dim listadeturmas As New List(Of Turma)
        ' For each class, builds a map from discipline to its teachers with their lesson counts
        ' and durations, then generates the class's teacher list from it.
        For Each turmaEscola In info.turma
            Dim shDic As New Dictionary(Of Integer, List(Of ItemProfessor))
            For Each disc In turmaEscola.disciplinas
                Dim itemprof As New List(Of ItemProfessor)
                For Each prof In disc.professores
                    itemprof.Add(New ItemProfessor(prof.idProfessor, prof.nTempos, prof.externo, prof.duracaoTempo))
                Next
                ' Assignment through the indexer means that, when a discipline appears twice in a
                ' class, the later teacher list replaces the earlier one.
                shDic(disc.disciplina) = itemprof
            Next
            Dim listaProfessores = Professor.GenerateProfessores(shDic)

            listadeturmas.Add(New Turma(turmaEscola.escola, turmaEscola.id, CType(turmaEscola.dt, String), listaProfessores, turmaEscola.pkTurma))
        Next
        ' Groups every class so that inscriptions can be mapped to export class ids and so that
        ' the grouped classes can be placed in the root.
        Dim turmasAgreg As New AgrupadorDeTurmas(listadeturmas)


        ' Obtem os alunos para exportação
        Dim alunos As New List(Of Aluno)
        Dim erros As New List(Of String)
        For Each aX In info.alunos

            ' Obtem a descrição da identificação do aluno 
            Dim identAluno As New Identificacao(aX.nome, aX.tipoBi, aX.digitoControlo, aX.bi, aX.nascimento, aX.sexo, aX.nacionalidade, aX.naturalidade)
            ' rPai, rMae and rEE are read directly for every student, so each record is expected
            ' to have them filled.
            Dim dadosPai As New Pai(aX.rPai.naturalidade, aX.rPai.nacionalidade, aX.rPai.formacaoAcademica,
                                aX.rPai.profissao, aX.rPai.sitEmprego, aX.rPai.falecido)
            Dim dadosMae As New Mae(aX.rMae.naturalidade, aX.rMae.nacionalidade, aX.rMae.formacaoAcademica,
                                aX.rMae.profissao, aX.rMae.sitEmprego, aX.rMae.falecido)
            Dim encEdu As New EncEducacao1920(aX.rEE.parentesco, aX.rEE.naturalidade, aX.rEE.nacionalidade,
                                aX.rEE.formacaoAcademica, aX.rEE.profissao, aX.rEE.sitEmprego, aX.rEE.nome,
                                aX.rEE.tipoBI, aX.rEE.digitoControloBI, aX.rEE.BI, aX.rEE.dataNascimento, aX.rEE.sexo, aX.rEE.nif, aX.rEE.morada,
                                aX.rEE.cpCompleto, aX.rEE.codFreguesia, aX.rEE.codConcelho, aX.rEE.codDistrito, aX.rEE.telefone, aX.rEE.email)
            ' O ensino profissional para o campo da Filiação-Encarregado de Educação é preenchido com os dados da MÃE
            If (aX.rEE.parentesco = 0) Then
                ' The replacement depends only on parentesco being 0, not on the course type:
                ' parentesco 2 is used with the mother's data, the identity and contact fields are
                ' empty and the birth date is Nothing.
                encEdu = New EncEducacao1920(2, aX.rMae.naturalidade, aX.rMae.nacionalidade, aX.rMae.formacaoAcademica, aX.rMae.profissao, aX.rMae.sitEmprego,
                                               "", "", "", "", Nothing, "", "", "", "", "", "", "", "", "")
            End If
            Dim dadosFiliacao As New Filiacao(dadosPai, dadosMae, encEdu)
            Dim dadosResidencia As New Residencia(aX.rContacto.morada, aX.rContacto.cp, aX.rContacto.freguesia, aX.rContacto.concelho, aX.rContacto.distrito)
            Dim dadosContacto As New Contacto(dadosResidencia, aX.rContacto.telefone, aX.rContacto.email)
            Dim engMus As New OutrasInfosEnsinoArtisticoMusica
            Dim outInfo As New OutraInformacoes(CType(aX.pc, String), CType(aX.net, String), aX.niss, aX.ncga, aX.escalao, engMus, aX.nif)

            ' A student without a level is recorded as an error and left out, and the loop goes on
            ' to report every such student.
            If aX.nivel Is Nothing Then
                erros.Add(aX.bi + " - " + aX.nome + " nivel de ensino não identificado")
            Else
                ' Obtem a lista das turmas onde cada aluno está inscrito
                Dim engMat As New EnsinoMatricula(aX.nivel)

                Dim turmasDoAluno As New List(Of TurmaAluno)
                ' A student with no inscriptions still gets school information, with an empty
                ' class list.
                If aX.rTurmas IsNot Nothing Then
                    For Each inscricao In aX.rTurmas
                        Dim lAval As New List(Of Classificacoes)
                        Dim lAvalEx As New List(Of Classificacoes)
                        Dim lAvalFn As New List(Of Classificacoes)
                        ' The regular, Ex and Fn evaluations are copied into separate lists and
                        ' each is wrapped with its own evaluation type and the moment number.
                        For Each avl In inscricao.avalicoes
                            lAval.Add(New Classificacoes(avl.disciplina, avl.parametro, avl.modulo, avl.classificacao, avl.averbamento, avl.grau, avl.fj, avl.fi))
                        Next
                        For Each avlEx In inscricao.avalicoesEx
                            lAvalEx.Add(New Classificacoes(avlEx.disciplina, avlEx.parametro, avlEx.modulo, avlEx.classificacao, avlEx.averbamento, avlEx.grau, avlEx.fj, avlEx.fi))
                        Next
                        For Each avlFn In inscricao.avalicoesFn
                            lAvalFn.Add(New Classificacoes(avlFn.disciplina, avlFn.parametro, avlFn.modulo, avlFn.classificacao, avlFn.averbamento, avlFn.grau, avlFn.fj, avlFn.fi))
                        Next

                        Dim AvalDesc As New AvaliacoesDesc(inscricao.tipoAval, lAval, nMomento)
                        Dim AvalDescEx As New AvaliacoesDesc(inscricao.tipoAvalEx, lAvalEx, nMomento)
                        Dim AvalDescFn As New AvaliacoesDesc(inscricao.tipoAvalFn, lAvalFn, nMomento)

                        ' The inscription's pkTurma and id are mapped through the grouping to the
                        ' class id used in the export.
                        turmasDoAluno.Add(New TurmaAluno(turmasAgreg.GetIDTurmaExportacao(inscricao.pkTurma, inscricao.id), inscricao.principal, AvalDesc, inscricao.pkTurma, AvalDescEx, AvalDescFn, nMomento))
                    Next
                End If

                ' cria informação escolar com as diferentes turmas
                Dim infEscl As New InformacaoEscolar(aX.codEscola, engMat, aX.numeroMatriculas, aX.dataSituacao, aX.situacaoAtual,
                                 aX.transferidoPara, aX.destino, aX.tabalhadorEstudante, aX.beneficiarioSASE, aX.ne,
                                 aX.reduzTurma, aX.ca, aX.aec, turmasDoAluno)
                ' => Cria aluno
                alunos.Add(New Aluno(aX.numMatriculaEletronica, identAluno, dadosContacto, dadosFiliacao, infEscl, outInfo))
            End If

        Next
        ' Any student without a level makes the whole export fail, with one exception whose
        ' message lists all of them, one per line.
        If (erros.Any()) Then
            Throw New Exception(String.Join(vbCrLf, erros))
        End If
        ' The header takes software_versao from the loaded data, whereas MomentoZero takes the
        ' versao field.
        Dim exportacao As New Extraccao(info.dataExportacao, info.responsavel,
                                        info.responsavelEmail, info.responsavelTele, info.responsavelFax, info.software_versao)
        ' constroi os dados dos alunos

        Dim listaXml As List(Of XElement) = New OldExport1920().DadosAlunos1920(IDEscola, AnoLectivo, MomentoExportacao,
                                                            DataInicio, DataFim, DataInicioExportacao, DataMaxima,
                                                            ListaAlunosEFA, ListaAlunosProfissional, ListaAlunosRecorrente,
                                                            ListaClassificacoesProfissional, ListaClassificacoesRecorrente,
                                                            ListaDisciplinasAlunosEFA, ListaFaltasProfissional,
                                                            ListaFaltasRecorrente, ListaTurmaAgrupadasMISI, ListaTurmaAgrupadasMISI_Prof,
                                                            ListaAlunosDecLei357, ListaTurmaAgrupadasMISI_Rec)


        ' Class XML is built from the three class lists and the grouped-class dictionaries filled
        ' by the loaders.
        Dim listaTurmasXml As List(Of XElement) = New OldExport1920().DadosTurmas(IDEscola, AnoLectivo, ListaTurmasProfissional, ListaTurmasRecorrente, ListaTurmasEFA, ListaTurmaAgrupadasMISI, ListaTurmaAgrupadasMISI_Prof, ListaTurmaAgrupadasMISI_Rec)

        ' The root joins the typed students, the grouped classes and both XElement lists for this
        ' moment.
        Dim Raiz As New InformacaoAlunos(info.codAgrupamento, info.anoLetivo, nMomento,
                                         exportacao, alunos, turmasAgreg.GetAgregadas, listaXml, listaTurmasXml)

        Return Raiz.ToXML
    End Function

End Class
