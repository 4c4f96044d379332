' Builds export XML for a school year's student data. MomentoZero and Momento each produce the
' document for one moment, and GetXMLPrivado_Domestico returns a separate list of student
' elements. Both moment methods first write the year, the export flags and the cut-off dates into
' SharedVars and into the instance fields. They then load professional, recurrent and DecLei357
' data through the Carrega methods and map service records into Aluno and Turma objects. The
' object model and the preloaded lists both go to InformacaoAlunos.ToXML. The Carrega methods read
' MomentoExportacao and SharedVars.DataExportacao, so those must be assigned before the Carrega
' methods run.
Imports InovarDal.DALIDENT
Imports Inovar.MIS.Classes.V2021
Imports InovarDal
Imports InovarDal.DALMISI
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports InovarServices.DALDTOs
Imports InovarServices.GLOBAL_

''' <summary>
''' Holds the per-export state as instance fields, so one instance reused for a second export keeps
''' whatever the first call loaded unless a later call overwrites it.
''' </summary>
Public Class XMLBuilder2324
    Private todasAsMatriculas As List(Of INivel)
    Private IDEscola As Integer
    Private AnoLectivo As Integer
    ''' <summary>
    ''' The moment being exported: 0 for MomentoZero, or the nMomento passed to Momento. The Carrega
    ''' methods map it to a grading period number.
    ''' </summary>
    Private MomentoExportacao As Integer
    Private DataInicio As Date
    Private DataFim As Date
    ''' <summary>
    ''' String copy of SharedVars.DataExportacao, taken right after that date is set, and passed to
    ''' the OldExport2324 builders as the upper date limit.
    ''' </summary>
    Private DataMaxima As String

    ''' <summary>
    ''' The lists and dictionaries below start empty. They are replaced only when the matching
    ''' Carrega step runs, so a disabled export type reaches the builders as an empty collection
    ''' rather than Nothing.
    ''' </summary>
    Private ListaAlunosProfissional As List(Of DTODadosAlunoMISI) = New List(Of DTODadosAlunoMISI)
    Private ListaAlunosRecorrente As List(Of DTODadosAlunoMISI) = New List(Of DTODadosAlunoMISI)
    ''' <summary>
    ''' Keyed by an integer identifier chosen by the service; filled only when the moment maps to a
    ''' grading period above zero.
    ''' </summary>
    Private ListaClassificacoesProfissional As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)) = New Dictionary(Of Integer, List(Of DTOClassificacoesMISI))
    Private ListaClassificacoesRecorrente As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)) = New Dictionary(Of Integer, List(Of DTOClassificacoesMISI))
    Private ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI)) = New Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI))
    Private ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)) = New Dictionary(Of Integer, List(Of DTOFaltasMISI))
    Private ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)) = New Dictionary(Of Integer, List(Of DTOFaltasMISI))
    Private ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)) = New Dictionary(Of Integer, List(Of String))
    Private ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)) = New Dictionary(Of Integer, List(Of String))
    Private ListaAlunosDecLei357 As List(Of DTODadosAlunoMISI) = New List(Of DTODadosAlunoMISI)
    Private ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String)) = New Dictionary(Of Integer, List(Of String))
    Private ListaTurmasProfissional As List(Of DTOTurmaMISI) = New List(Of DTOTurmaMISI)
    Private ListaTurmasRecorrente As List(Of DTOTurmaMISI) = New List(Of DTOTurmaMISI)

    Dim anoEscolar As DALIDENT.AnoLectivo
    Dim CodigoEscolaProfissional As String = ""
    Dim CodigoEscolaRecorrente As String = ""
    ''' <summary>
    ''' Appended to, never cleared. Within one export the recurrent load therefore receives the
    ''' professional postal codes as well as its own, and repeated exports on one instance keep
    ''' accumulating entries.
    ''' </summary>
    Dim ListaCodigosPostais As List(Of T_Codigos_Postai) = New List(Of T_Codigos_Postai)
    Dim ServicoMISIExp As ExportacaoMISIService = New ExportacaoMISIService
    Dim ServicoMISI2324 As Exp2324 = New Exp2324

    ''' <summary>
    ''' Loads everything the professional export needs: grouped classes, the school code, the
    ''' students' identifications, postal codes, student DTOs, classes, and, for moments 2 to 4,
    ''' grades and absences. It expects AnoLectivo, IDEscola, MomentoExportacao and
    ''' SharedVars.DataExportacao to be set already.
    ''' </summary>
    Private Sub CarregaDadosProfissional()
        ListaTurmaAgrupadasMISI_Prof = (New MISIService()).DaListaTurmasAgrupadasParaExportacaoMISI(IDEscola, AnoLectivo, True, False)
        CodigoEscolaProfissional = ServicoMISIExp.DaCodigoEscolaProfissional()
        ' Selects the ids of students that SharedVars.alunosPorAplicacao assigns to the
        ' PROFISSIONAL application; the dictionary key is the student id.
        Dim ListaIDAlunosProfissional As List(Of Integer) = SharedVars.alunosPorAplicacao.Where(Function(x) x.Value = AppItem.PROFISSIONAL).Select(Function(f) f.Key).ToList
        Dim ListaIdentificacao As IdentAlunoCollection = ServicoMISIExp.DaListaIdentificacoesExportar_ProfissionalByIDAluno(ListaIDAlunosProfissional)

        ' The postal codes are added to the shared list before the student list is built, because
        ' DaListaAlunosParaExportacaoMISI_Profissional receives that list.
        ListaCodigosPostais.AddRange(ServicoMISIExp.DaListaCodigosPostaisExportarProfissional(ListaIdentificacao).GetList)
        ListaAlunosProfissional = ServicoMISI2324.DaListaAlunosParaExportacaoMISI_Profissional(IDEscola, CodigoEscolaProfissional, AnoLectivo, SharedVars.DataExportacao, ListaIdentificacao.GetList, ListaCodigosPostais)
        ' Maps the export moment to a grading period: moment 2 gives 1, 3 gives 2, 4 gives 3.
        ' Moments 0 and 1, or any other value, leave it at 0. For example, Momento called with
        ' nMomento 3 loads grades for period 2.
        Dim NumeroMomento As Integer = 0
        Select Case MomentoExportacao
            Case 2
                NumeroMomento = 1
            Case 3
                NumeroMomento = 2
            Case 4
                NumeroMomento = 3
        End Select
        ' With period 0 no grades are loaded, and ListaClassificacoesProfissional keeps its
        ' previous contents, which is an empty dictionary on a fresh instance.
        If NumeroMomento > 0 Then
            ListaClassificacoesProfissional = ServicoMISIExp.ConstroiListaNotasProfissional(NumeroMomento, AnoLectivo, SharedVars.DataExportacao)
        End If
        ' Classes are loaded for every moment, including 0 and 1, unlike grades and absences.
        ListaTurmasProfissional = ServicoMISIExp.DaListaTurmasExportarMISI_Profissional(CodigoEscolaProfissional, AnoLectivo)
        If NumeroMomento > 0 Then
            ListaFaltasProfissional = ServicoMISIExp.ConstroiListaFaltasProfissional(IDEscola, AnoLectivo)
        End If
    End Sub

    ''' <summary>
    ''' Recurrent counterpart of CarregaDadosProfissional, with the same order of steps and the same
    ''' moment-to-period mapping, but using the SEC_RECURRENTE student set and the recurrent service
    ''' calls.
    ''' </summary>
    Private Sub CarregaDadosRecorrente()
        ListaTurmaAgrupadasMISI_Rec = (New MISIService()).DaListaTurmasAgrupadasParaExportacaoMISI(IDEscola, AnoLectivo, False, True)
        ' The call receives the field's current value, which is an empty string on a fresh
        ' instance, and the field is replaced with the result.
        CodigoEscolaRecorrente = ServicoMISIExp.DaCodigoEscolaRecorrente(CodigoEscolaRecorrente)
        Dim ListaIDAlunosRecorrente As List(Of Integer) = SharedVars.alunosPorAplicacao.Where(Function(x) x.Value = AppItem.SEC_RECURRENTE).Select(Function(f) f.Key).ToList
        Dim ListaIdentificacao As IdentAlunoCollection = ServicoMISIExp.DaListaIdentificacoesExportar_Recorrente(ListaIDAlunosRecorrente)
        ' This appends to the same ListaCodigosPostais used by the professional load. When both
        ' exports are enabled, the recurrent student list is built with the codes of both groups.
        ListaCodigosPostais.AddRange(ServicoMISIExp.DaListaCodigosPostaisExportar(ListaIdentificacao).GetList)
        ListaAlunosRecorrente = ServicoMISI2324.DaListaAlunosParaExportacaoMISI_Recorrente(IDEscola, CodigoEscolaRecorrente, AnoLectivo, SharedVars.DataExportacao, ListaIdentificacao.GetList, ListaCodigosPostais)
        ' Same mapping as the professional load: moment 2 gives 1, 3 gives 2, 4 gives 3, and
        ' anything else gives 0, which skips grades and absences.
        Dim NumeroMomento As Integer = 0
        Select Case MomentoExportacao
            Case 2
                NumeroMomento = 1
            Case 3
                NumeroMomento = 2
            Case 4
                NumeroMomento = 3
        End Select
        If NumeroMomento > 0 Then
            ListaClassificacoesRecorrente = ServicoMISIExp.ConstroiListaNotasRecorrente(NumeroMomento, AnoLectivo, SharedVars.DataExportacao)
        End If
        ListaTurmasRecorrente = ServicoMISIExp.DaListaTurmasExportarMISI_Recorrente(CodigoEscolaRecorrente, AnoLectivo)
        If NumeroMomento > 0 Then
            ListaFaltasRecorrente = ServicoMISIExp.ConstroiListaFaltasRecorrente(IDEscola, AnoLectivo)
        End If
    End Sub
    ''' <summary>
    ''' Always called by both moment methods, whatever the export flags are, and filtered only by
    ''' year and SharedVars.DataExportacao.
    ''' </summary>
    Private Sub CarregaDadosDecLei357()
        ListaAlunosDecLei357 = ServicoMISI2324.DaListaAlunosParaExportacaoMISI_DecLei357(AnoLectivo, SharedVars.DataExportacao)
    End Sub
    ''' <summary>
    ''' Builds the zero-moment XML. All dates are pinned to month 8, day 31 of ano,
    ''' MomentoExportacao is 0 so no grades or absences load, and students are mapped with
    ''' identification, enrolment level and situation date only.
    ''' </summary>
    Public Function MomentoZero(ano As Integer, versao As String, expProfissional As Boolean, expRecorrente As Boolean,
                                responsavel As String, email As String, telefone As String, fax As String) As XElement
        ' DataExportacao must be assigned before any Carrega method runs, because those methods
        ' pass it to the services as the cut-off date.
        SharedVars.DataExportacao = New Date(ano, 8, 31)
        SharedVars.DataFinalPeriodoParaMT = New Date(ano, 8, 31)
        DataMaxima = SharedVars.DataExportacao
        SharedVars.AnoExportar = ano
        SharedVars.ExportProfissional = expProfissional
        SharedVars.ExportRecorrente = expRecorrente
        ' Runs after the year and the export flags are written into SharedVars.
        CrossPlatformValidator.BuildStucture()
        anoEscolar = New DALIDENT.AnoLectivo(DALIDENT.AnoLectivo.Columns.Ano, ano)
        MomentoExportacao = 0
        AnoLectivo = ano
        ' The school id is fixed at 1 for every export built here.
        IDEscola = 1
        ' The first period's start and the third period's end bound the school year in the
        ' OldExport2324 builders.
        DataInicio = anoEscolar.P1DataInicio
        DataFim = anoEscolar.P3DataFim

        If expProfissional Then
            CarregaDadosProfissional()
        End If
        If expRecorrente Then
            CarregaDadosRecorrente()
        End If
        ' DecLei357 students are loaded even when both export flags are False.
        CarregaDadosDecLei357()

        Dim dados As MomentoZeroInfo = (New Service1920).LoadDataMomentoZero(ano, versao, responsavel, email, telefone, fax)

        Dim alunos As New List(Of Aluno)

        ' Students whose nivel is Nothing are skipped silently here, whereas Momento collects them
        ' and throws.
        For Each item In dados.alunos
            Dim nivel As INivel = item.nivel
            If nivel IsNot Nothing Then
                Dim identificacao = New Identificacao(item.nome, item.tipoBi, item.digitoControlo, item.bi, item.nascimento, item.sexo)
                Dim outraInfo = New OutraInformacoes(item.niss, item.ncga, item.escalao, item.nif)
                Dim ensinoMatricula = New EnsinoMatricula(nivel)
                ' The second argument is fixed at 1 here, while Momento passes
                ' item.numeroMatriculas in the matching constructor.
                Dim infoEscolar = New InformacaoEscolar(ensinoMatricula, 1, item.dataSituacao)
                alunos.Add(New Aluno(item.numMatriculaEletronica, identificacao, infoEscolar, outraInfo))
            End If
        Next

        Dim extraccao As New Extraccao(dados.dataExportacao, dados.responsavel, dados.responsavelEmail, dados.responsavelTele, dados.responsavelFax, dados.versao)


        ' The extra student elements come from the lists loaded above. Lists for disabled export
        ' types are still empty, so those groups add nothing.
        Dim ListaDadosAlunos As List(Of XElement) = (New OldExport2324).DadosAlunos_0M(IDEscola, AnoLectivo, DataInicio, DataFim, DataMaxima, ListaAlunosProfissional, ListaAlunosRecorrente, ListaAlunosDecLei357)

        ' The moment number is passed as 0 so the document is marked as the zero moment.
        Return (New InformacaoAlunos(dados.codAgrupamento, dados.anoLetivo, 0, extraccao, alunos, ListaDadosAlunos)).ToXML()
    End Function
    ''' <summary>
    ''' Builds the XML for moment nMomento (1 to 4). It sets the period dates, loads the
    ''' professional, recurrent and DecLei357 data, and maps classes with their teachers, then
    ''' students with family, contact, class and grade data, into one InformacaoAlunos document.
    ''' </summary>
    Public Function Momento(ano As Integer, versao As String, nMomento As Integer,
                           expProfissional As Boolean, expRecorrente As Boolean,
                           responsavel As String, email As String, telefone As String, fax As String, nifEscola As String) As XElement

        Dim VerificaDisciplinasTurma As List(Of DTOTurmasExportarMISI) = (New MISIService).VerificaDisciplinasTurmaMISI(1, ano, "ExportacaoMISI2324 - Momento", expProfissional)
        SharedVars.AnoExportar = ano
        SharedVars.ExportProfissional = expProfissional
        SharedVars.ExportRecorrente = expRecorrente
        ' Each flag becomes True only when nifEscola equals its fixed value, so at most one of the
        ' three is True after these lines.
        SharedVars.nifIxrenix = nifEscola = "600025438"
        SharedVars.nifBrirelin = nifEscola = "600020282"
        SharedVars.nifJalteza = nifEscola = "600041247"

        anoEscolar = New DALIDENT.AnoLectivo(DALIDENT.AnoLectivo.Columns.Ano, ano)
        ' Must be assigned before the Carrega calls, which derive the grading period from it.
        MomentoExportacao = nMomento
        AnoLectivo = ano
        IDEscola = 1
        DataInicio = anoEscolar.P1DataInicio
        DataFim = anoEscolar.P3DataFim

        ' Picks the window for the moment. Moments 2 and 3 end the day before the next period
        ' starts, so the gap between periods belongs to the earlier moment. Moment 4 ends on the
        ' third period's last day. Moment 1 uses the first period's start as its cut-off. Any
        ' other nMomento leaves the SharedVars dates as they were.
        Select Case nMomento
            Case 1
                SharedVars.DataFinalPeriodoParaMT = anoEscolar.P1DataInicio
                SharedVars.DataExportacao = anoEscolar.P1DataInicio
                SharedVars.DataInicioExportacao = New Date(ano, 8, 31)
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
        ' Copied after the Select so that DataMaxima matches the chosen moment's cut-off date.
        DataMaxima = SharedVars.DataExportacao

        CrossPlatformValidator.BuildStucture()

        If expProfissional Then
            CarregaDadosProfissional()
        End If
        If expRecorrente Then
            CarregaDadosRecorrente()
        End If
        CarregaDadosDecLei357()

        Dim dados As MomentoXInfo2122 = (New Service2324).LoadDataMomento(versao, nMomento, responsavel, email, telefone, fax)

        Dim turmas As New List(Of Turma)
        ' For each class, builds a map from discipline id to its teachers with their time slots.
        ' Assigning through the indexer means a repeated discipline id keeps only the last entry.
        For Each item In dados.turma
            Dim itensParaTurma = New Dictionary(Of Integer, List(Of ItemProfessor))
            For Each disciplina In item.disciplinas
                Dim itemProfessor = New List(Of ItemProfessor)
                For Each professor In disciplina.professores
                    itemProfessor.Add(New ItemProfessor(professor.idProfessor, professor.nTempos, professor.externo, professor.duracaoTempo))
                Next
                itensParaTurma(disciplina.disciplina) = itemProfessor
            Next
            Dim ListaProfessores As IEnumerable(Of MISI.Professor) = MISI.Professor.GenerateProfessores(itensParaTurma)
            turmas.Add(New Turma(item.escola, item.id, item.dt, ListaProfessores, item.pkTurma))
        Next

        ' The aggregator is built from every class before any student is mapped, because
        ' GetIDTurmaExportacao below looks up each student's class in it.
        Dim agregador As New AgrupadorDeTurmas(turmas)


        Dim alunos As New List(Of Aluno)
        Dim ErrosAlunoSemNivel As New List(Of String)
        For Each item In dados.alunos
            ' Unlike MomentoZero, every student is mapped fully, including nationality, place of
            ' birth, parents, guardian and contacts.
            Dim identificacao = New Identificacao(item.nome, item.tipoBi, item.digitoControlo, item.bi, item.nascimento, item.sexo, item.nacionalidade, item.naturalidade)
            Dim pai = New Pai(item.rPai.naturalidade, item.rPai.nacionalidade, item.rPai.formacaoAcademica, item.rPai.falecido)
            Dim mae = New Mae(item.rMae.naturalidade, item.rMae.nacionalidade, item.rMae.formacaoAcademica, item.rMae.falecido)
            Dim EncEducacao = New EncEducacao2122(item.rEE.parentesco, item.rEE.naturalidade, item.rEE.nacionalidade, item.rEE.formacaoAcademica, item.rEE.profissao, item.rEE.sitEmprego, item.rEE.nome, item.rEE.tipoBI, item.rEE.digitoControloBI, item.rEE.BI, item.rEE.dataNascimento, item.rEE.sexo, item.rEE.nif, item.rEE.morada, item.rEE.cpCompleto, item.rEE.codFreguesia, item.rEE.codConcelho, item.rEE.codDistrito, item.rEE.telefone, item.rEE.email)
            ' A guardian kinship of 0 replaces the guardian with one built from the mother's data,
            ' with kinship 2 and the name, ID, birth date and address fields blanked.
            If item.rEE.parentesco = 0 Then
                EncEducacao = New EncEducacao2122(2, item.rMae.naturalidade, item.rMae.nacionalidade, item.rMae.formacaoAcademica, item.rMae.profissao, item.rMae.sitEmprego, "", "", "", "", Nothing, "", "", "", "", "", "", "", "", "")
            End If
            Dim filiacao = New Filiacao(pai, mae, EncEducacao)
            Dim residencia = New Residencia2122(item.rContacto.morada, item.rContacto.cp, item.rContacto.freguesia, item.rContacto.concelho, item.rContacto.distrito)
            Dim contacto = New Contacto(residencia, item.rContacto.telefone, item.rContacto.email)
            Dim tmp = New OutrasInfosEnsinoArtisticoMusica
            Dim outraInfo = New OutraInformacoes(item.pc, item.net, item.niss, item.ncga, item.escalao, tmp, item.nif, item.sns, item.numUnicoAluno)

            ' A student without a level is recorded rather than skipped, so that every such
            ' student can be reported together after the loop.
            If item.nivel Is Nothing Then
                ErrosAlunoSemNivel.Add(item.bi + " - " + item.nome + " nivel de ensino não identificado")
            Else
                Dim ensinoMatricula As New EnsinoMatricula(item.nivel)
                Dim turmasAluno As New List(Of TurmaAluno)

                ' rTurmas may be Nothing, and the student is then exported with an empty class
                ' list.
                If Not item.rTurmas Is Nothing Then
                    For Each turma In item.rTurmas
                        Dim avaliaoesNormais As New List(Of Classificacoes)
                        Dim avaliacoesE As New List(Of Classificacoes)
                        Dim avaliacoesF As New List(Of Classificacoes)
                        ' Each class carries three grade lists, which are regular, Ex and Fn. Each
                        ' list is wrapped with its own evaluation type and the current moment.
                        For Each av In turma.avalicoes
                            avaliaoesNormais.Add(New Classificacoes(av.disciplina, av.parametro, av.modulo, av.classificacao, av.averbamento, av.grau, av.fj, av.fi))
                        Next
                        For Each av In turma.avalicoesEx
                            avaliacoesE.Add(New Classificacoes(av.disciplina, av.parametro, av.modulo, av.classificacao, av.averbamento, av.grau, av.fj, av.fi))
                        Next
                        For Each av In turma.avalicoesFn
                            avaliacoesF.Add(New Classificacoes(av.disciplina, av.parametro, av.modulo, av.classificacao, av.averbamento, av.grau, av.fj, av.fi))
                        Next
                        Dim avs As New AvaliacoesDesc(turma.tipoAval, avaliaoesNormais, nMomento)
                        Dim avsEx As New AvaliacoesDesc(turma.tipoAvalEx, avaliacoesE, nMomento)
                        Dim avsFn As New AvaliacoesDesc(turma.tipoAvalFn, avaliacoesF, nMomento)

                        ' The exported class id comes from the aggregator, which is why all
                        ' classes were registered before this loop.
                        turmasAluno.Add(New TurmaAluno(agregador.GetIDTurmaExportacao(turma.pkTurma, turma.id), turma.principal, avs, turma.pkTurma, avsEx, avsFn, nMomento))
                    Next
                End If
                Dim infoEscolar = New InformacaoEscolar(item.codEscola, ensinoMatricula, item.numeroMatriculas,
                                                        item.dataSituacao, item.situacaoAtual, item.transferidoPara,
                                                        item.destino, item.tabalhadorEstudante, item.beneficiarioSASE, item.ne, item.reduzTurma, item.ca, item.aec,
                                                        turmasAluno)

                alunos.Add(New Aluno(item.numMatriculaEletronica, identificacao, contacto, filiacao, infoEscolar, outraInfo))
            End If
        Next

        ' A single exception lists one line per student with no level, in the form BI, dash, name,
        ' then the message. No XML is produced in that case.
        If ErrosAlunoSemNivel.Any Then
            Throw New Exception(String.Join(vbNewLine, ErrosAlunoSemNivel))
        End If


        Dim extraccao As New Extraccao(dados.dataExportacao, dados.responsavel, dados.responsavelEmail, dados.responsavelTele, dados.responsavelFax, dados.software_versao)


        ' Passes the data preloaded by the Carrega methods into the student builder. Any list
        ' whose load step did not run arrives empty.
        Dim listaDadosAlunos As List(Of XElement) = (New OldExport2324).DadosAlunos2021(IDEscola, AnoLectivo, MomentoExportacao, DataInicio, DataFim,
                                                                                         SharedVars.DataInicioExportacao, DataMaxima, ListaAlunosProfissional,
                                                                                         ListaAlunosRecorrente, ListaClassificacoesProfissional,
                                                                                         ListaClassificacoesRecorrente, ListaDisciplinasAlunosEFA,
                                                                                         ListaFaltasProfissional, ListaFaltasRecorrente, ListaTurmaAgrupadasMISI,
                                                                                         ListaTurmaAgrupadasMISI_Prof, ListaAlunosDecLei357, ListaTurmaAgrupadasMISI_Rec)

        Dim listaTurmas As List(Of XElement) = (New OldExport2324).DadosTurmas(IDEscola, AnoLectivo, ListaTurmasProfissional, ListaTurmasRecorrente, ListaTurmaAgrupadasMISI, ListaTurmaAgrupadasMISI_Prof, ListaTurmaAgrupadasMISI_Rec)

        ' Combines the mapped students, the aggregated classes from the aggregator, and the extra
        ' student and class elements into the final document.
        Return (New InformacaoAlunos(dados.codAgrupamento, dados.anoLetivo, nMomento, extraccao, alunos, agregador.GetAgregadas, listaDadosAlunos, listaTurmas)).ToXML()
    End Function

    ''' <summary>
    ''' Returns the student XML elements for the domestic/private data of moment nMomento, together
    ''' with the distinct BIs found in that data. It does not use the instance state or SharedVars
    ''' set by the other methods.
    ''' </summary>
    Public Function GetXMLPrivado_Domestico(nMomento As Integer) As Tuple(Of List(Of XElement), List(Of String))
        Dim dados = (New Service2324).GenerateInfoDomestico(nMomento)

        Dim turmas As New List(Of Turma)

        ' The aggregator holds no classes here, so every GetIDTurmaExportacao call below looks up
        ' a class in an empty set.
        Dim agregador As New AgrupadorDeTurmas(turmas)


        Dim alunos As New List(Of Aluno)
        ' The distinct BIs are collected from the raw data before mapping. A student listed twice
        ' contributes one BI but produces two XML elements.
        Dim ListaBI As List(Of String) = dados.Select(Function(x) x.bi).Distinct.ToList
        For Each item In dados
            Dim identificacao = New Identificacao(item.nome, item.tipoBi, item.digitoControlo, item.bi, item.nascimento, item.sexo, item.nacionalidade, item.naturalidade, True)
            Dim pai = New Pai(item.rPai.naturalidade, item.rPai.nacionalidade, item.rPai.formacaoAcademica, item.rPai.profissao, item.rPai.sitEmprego, item.rPai.falecido)
            Dim mae = New Mae(item.rMae.naturalidade, item.rMae.nacionalidade, item.rMae.formacaoAcademica, item.rMae.profissao, item.rMae.sitEmprego, item.rMae.falecido)
            Dim EncEducacao = New EncEducacao2122(item.rEE.parentesco, item.rEE.naturalidade, item.rEE.nacionalidade, item.rEE.formacaoAcademica, item.rEE.profissao, item.rEE.sitEmprego, item.rEE.nome, item.rEE.tipoBI, item.rEE.digitoControloBI, item.rEE.BI, item.rEE.dataNascimento, item.rEE.sexo, item.rEE.nif, item.rEE.morada, item.rEE.cpCompleto, item.rEE.codConcelho)
            ' Same guardian fallback as in Momento: kinship 0 becomes kinship 2 with the mother's
            ' data and blank identity fields, using the shorter constructor.
            If item.rEE.parentesco = 0 Then
                EncEducacao = New EncEducacao2122(2, item.rMae.naturalidade, item.rMae.nacionalidade, item.rMae.formacaoAcademica,
                                                  item.rMae.profissao, item.rMae.sitEmprego, "", "", "", "", Nothing, "", "", "", "", "")
            End If
            Dim filiacao = New Filiacao(pai, mae, EncEducacao)
            ' This residence and contact carry only address, postal code and municipality, while
            ' the parish goes into OutraInformacoes instead.
            Dim residencia = New Residencia2122(item.rContacto.morada, item.rContacto.cp, item.rContacto.concelho)
            Dim contacto = New Contacto(residencia)
            Dim tmp = New OutrasInfosEnsinoArtisticoMusica
            Dim outraInfo = New OutraInformacoes(item.pc, item.net, item.niss, item.rContacto.freguesia, True)

            ' Unlike Momento, no check on item.nivel is made here; the value is passed to
            ' EnsinoMatricula as it is.
            Dim ensinoMatricula As New EnsinoMatricula(item.nivel)
            Dim turmasAluno As New List(Of TurmaAluno)

            If Not item.rTurmas Is Nothing Then
                For Each turma In item.rTurmas
                    Dim avaliaoesNormais As New List(Of Classificacoes)
                    Dim avaliacoesE As New List(Of Classificacoes)
                    Dim avaliacoesF As New List(Of Classificacoes)
                    For Each av In turma.avalicoes
                        avaliaoesNormais.Add(New Classificacoes(av.disciplina, av.parametro, av.modulo, av.classificacao, av.averbamento, av.grau, av.fj, av.fi))
                    Next
                    For Each av In turma.avalicoesEx
                        avaliacoesE.Add(New Classificacoes(av.disciplina, av.parametro, av.modulo, av.classificacao, av.averbamento, av.grau, av.fj, av.fi))
                    Next
                    For Each av In turma.avalicoesFn
                        avaliacoesF.Add(New Classificacoes(av.disciplina, av.parametro, av.modulo, av.classificacao, av.averbamento, av.grau, av.fj, av.fi))
                    Next
                    Dim avs As New AvaliacoesDesc(turma.tipoAval, avaliaoesNormais, nMomento)
                    Dim avsEx As New AvaliacoesDesc(turma.tipoAvalEx, avaliacoesE, nMomento)
                    Dim avsFn As New AvaliacoesDesc(turma.tipoAvalFn, avaliacoesF, nMomento)

                    turmasAluno.Add(New TurmaAluno(agregador.GetIDTurmaExportacao(turma.pkTurma, turma.id), turma.principal, avs, turma.pkTurma, avsEx, avsFn, nMomento))
                Next
            End If
            Dim infoEscolar = New InformacaoEscolar(ensinoMatricula, item.numeroMatriculas,
                                                    item.dataSituacao, item.situacaoAtual, item.transferidoPara,
                                                    item.destino, item.tabalhadorEstudante, item.beneficiarioSASE, item.ne,
                                                    turmasAluno)

            ' The electronic enrolment number is used as the student's id, as in the moment
            ' methods.
            Dim id = item.numMatriculaEletronica
            alunos.Add(New Aluno(id, identificacao, contacto, filiacao, infoEscolar, outraInfo))
        Next

        ' With no students the first tuple item is Nothing rather than an empty list, so callers
        ' must check for Nothing before iterating.
        Dim ListaAlunosPrivados As List(Of XElement) = Nothing
        If alunos.Count > 0 Then
            ListaAlunosPrivados = alunos.Select(Function(l) l.ToXML).ToList
        End If

        Return Tuple.Create(ListaAlunosPrivados, ListaBI)

    End Function
End Class
