' Builds the XML for a school-year data export in three forms: the start-of-year moment, the
' numbered moments 1 to 4, and a per-student element list for the domestic case. MomentoZero and
' Momento follow one path. They write the export dates and flags into SharedVars, call the
' CarregaDados methods that fill this instance's Profissional, Recorrente and DecLei357 fields
' from services reading those SharedVars values, then map the service's raw student records into
' Aluno objects and hand both to InformacaoAlunos for ToXML. The fields act as per-call state, so
' an instance carries lists from one call into the next unless they are reassigned.
' GetXMLPrivado_Domestico reads and writes none of the fields.
Imports InovarServices.GLOBAL_
Imports System.Xml.Linq
Imports InovarServices
Imports InovarServices.DALDTOs
Imports InovarServices.DALMISI
Imports InovarRecorrenteDAL
Imports InovarDal.DALIDENT
Imports InovarDal.DALMISI
Imports InovarMais.Core.Shared
Imports InovarProfissionalDAL

Public Class XMLBuilder2425

    Private todasAsMatriculas As List(Of INivel)

    Dim IDEscola As Integer
    Dim AnoLectivo As Integer
    ''' <summary>
    ''' Set to 0 by MomentoZero and to nMomento by Momento; both load methods translate it into a
    ''' grading period.
    ''' </summary>
    Dim MomentoExportacao As Integer

    Dim DataInicio As Date
    Dim DataFim As Date
    ''' <summary>
    ''' Receives SharedVars.DataExportacao converted to text on assignment, and is passed on in that
    ''' form to the OldExport2425 builders.
    ''' </summary>
    Dim DataMaxima As String

    Dim ListaAlunosProfissional As New List(Of DTODadosAlunoMISI)
    Dim ListaAlunosRecorrente As New List(Of DTODadosAlunoMISI)
    ''' <summary>
    ''' These dictionaries are reassigned only when the moment maps to a period; otherwise they keep
    ''' their initial empty value, or whatever an earlier call on this instance loaded.
    ''' </summary>
    Dim ListaClassificacoesProfissional As New Dictionary(Of Integer, List(Of DTOClassificacoesMISI))
    Dim ListaClassificacoesRecorrente As New Dictionary(Of Integer, List(Of DTOClassificacoesMISI))
    Dim ListaDisciplinasAlunosEFA As New Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI))
    Dim ListaFaltasProfissional As New Dictionary(Of Integer, List(Of DTOFaltasMISI))
    Dim ListaFaltasRecorrente As New Dictionary(Of Integer, List(Of DTOFaltasMISI))
    Dim ListaTurmaAgrupadasMISI As New Dictionary(Of Integer, List(Of String))
    Dim ListaTurmaAgrupadasMISI_Prof As New Dictionary(Of Integer, List(Of String))

    Dim ListaAlunosDecLei357 As New List(Of DTODadosAlunoMISI)

    Dim ListaTurmaAgrupadasMISI_Rec As New Dictionary(Of Integer, List(Of String))

    Dim ListaTurmasProfissional As New List(Of DTOTurmaMISI)
    Dim ListaTurmasRecorrente As New List(Of DTOTurmaMISI)

    Dim anoEscolar As AnoLectivo

    Dim CodigoEscolaProfissional As String = ""
    Dim CodigoEscolaRecorrente As String = ""

    ''' <summary>
    ''' Both load methods append here with AddRange and nothing clears it, so when both exports run,
    ''' the Recorrente student query also receives the Profissional postal codes.
    ''' </summary>
    Dim ListaCodigosPostais As New List(Of T_Codigos_Postai)

    Dim ServicoMISIExp As New ExportacaoMISIService

    Private ServicoMISI2425 As New Exp2425


    Private Sub CarregaDadosProfissional()

        ' Passes the flag pair True, False, where CarregaDadosRecorrente passes False, True; the
        ' result reaches OldExport2425 as the Profissional grouping.
        ListaTurmaAgrupadasMISI_Prof = (New MISIService).DaListaTurmasAgrupadasParaExportacaoMISI(IDEscola, AnoLectivo, True, False)

        CodigoEscolaProfissional = ServicoMISIExp.DaCodigoEscolaProfissional()

        ' Keeps only the keys of SharedVars.alunosPorAplicacao whose value is
        ' AppItem.Profissional, so only students assigned to that application are exported here.
        Dim listaAlunosBi = SharedVars.alunosPorAplicacao.Where(Function(x) x.Value = AppItem.Profissional).Select(Function(f) f.Key).ToList()

        Dim ListaIdentificacoesExportar = ServicoMISIExp.DaListaIdentificacoesExportar_ProfissionalByIDAluno(listaAlunosBi)

        ListaCodigosPostais.AddRange(ServicoMISIExp.DaListaCodigosPostaisExportarProfissional(ListaIdentificacoesExportar).GetList())

        ' Reads SharedVars.DataExportacao, so the caller must set it before calling this method,
        ' as both MomentoZero and Momento do.
        ListaAlunosProfissional = ServicoMISI2425.DaListaAlunosParaExportacaoMISI_Profissional(IDEscola, CodigoEscolaProfissional, AnoLectivo, SharedVars.DataExportacao, ListaIdentificacoesExportar.GetList(), ListaCodigosPostais)

        ' Moments 2, 3 and 4 map to periods 1, 2 and 3; moments 0 and 1 leave it at 0. For
        ' example, moment 3 loads period-2 grades, while moment 1 loads no grades or absences at
        ' all.
        Dim perExportacao As Integer = 0
        Select Case MomentoExportacao
            Case 2
                perExportacao = 1
            Case 3
                perExportacao = 2
            Case 4
                perExportacao = 3
        End Select

        If perExportacao > 0 Then
            ListaClassificacoesProfissional = ServicoMISIExp.ConstroiListaNotasProfissional(perExportacao, AnoLectivo, SharedVars.DataExportacao)
        End If

        ListaTurmasProfissional = ServicoMISIExp.DaListaTurmasExportarMISI_Profissional(CodigoEscolaProfissional, AnoLectivo)

        If perExportacao > 0 Then
            ListaFaltasProfissional = ServicoMISIExp.ConstroiListaFaltasProfissional(IDEscola, AnoLectivo)
        End If

    End Sub

    Private Sub CarregaDadosRecorrente()

        ListaTurmaAgrupadasMISI_Rec = (New MISIService).DaListaTurmasAgrupadasParaExportacaoMISI(IDEscola, AnoLectivo, False, True)

        CodigoEscolaRecorrente = ServicoMISIExp.DaCodigoEscolaRecorrente(CodigoEscolaRecorrente)

        ' Same selection as the Profissional branch, filtered on AppItem.Recorrente instead.
        Dim listaAlunosBi = SharedVars.alunosPorAplicacao.Where(Function(x) x.Value = AppItem.Recorrente).Select(Function(f) f.Key).ToList()

        Dim ListaIdentificacoesExportar = ServicoMISIExp.DaListaIdentificacoesExportar_Recorrente(listaAlunosBi)

        ListaCodigosPostais.AddRange(ServicoMISIExp.DaListaCodigosPostaisExportar(ListaIdentificacoesExportar).GetList())

        ListaAlunosRecorrente = ServicoMISI2425.DaListaAlunosParaExportacaoMISI_Recorrente(IDEscola, CodigoEscolaRecorrente, AnoLectivo, SharedVars.DataExportacao, ListaIdentificacoesExportar.GetList(), ListaCodigosPostais)

        ' Same moment-to-period table as CarregaDadosProfissional: moment 4 gives period 3, and
        ' anything outside 2 to 4 skips grades and absences.
        Dim perExportacao As Integer = 0
        Select Case MomentoExportacao
            Case 2
                perExportacao = 1
            Case 3
                perExportacao = 2
            Case 4
                perExportacao = 3
        End Select

        If perExportacao > 0 Then
            ListaClassificacoesRecorrente = ServicoMISIExp.ConstroiListaNotasRecorrente(perExportacao, AnoLectivo, SharedVars.DataExportacao)
        End If


        ListaTurmasRecorrente = ServicoMISIExp.DaListaTurmasExportarMISI_Recorrente(CodigoEscolaRecorrente, AnoLectivo)


        If perExportacao > 0 Then
            ListaFaltasRecorrente = ServicoMISIExp.ConstroiListaFaltasRecorrente(IDEscola, AnoLectivo)
        End If

    End Sub

    Private Sub CarregaDadosDecLei357()
        ' Loaded on every export, whatever the Profissional and Recorrente flags say, and depends
        ' on SharedVars.DataExportacao being set first.
        ListaAlunosDecLei357 = ServicoMISI2425.DaListaAlunosParaExportacaoMISI_DecLei357(AnoLectivo, SharedVars.DataExportacao)
    End Sub

    ''' <summary>
    ''' Builds the start-of-year export. It uses a fixed export date, loads the side data, then
    ''' keeps only the base identification and enrolment fields for each student.
    ''' </summary>
    Public Function MomentoZero(ano As Integer, versao As String, expProfissional As Boolean, expRecorrente As Boolean, responsavel As String, email As String, telefone As String, fax As String) As XElement

        ' Moment zero always exports as of 31 August of the given year, and the loaders below read
        ' this value.
        SharedVars.DataExportacao = New DateTime(ano, 8, 31)
        SharedVars.DataFinalPeriodoParaMT = New DateTime(ano, 8, 31)

        DataMaxima = SharedVars.DataExportacao

        SharedVars.AnoExportar = ano

        SharedVars.ExportProfissional = expProfissional
        SharedVars.ExportRecorrente = expRecorrente

        CrossPlatformValidator.BuildStucture()

        ' Loads the school year whose Ano column equals ano; its P1 start and P3 end bound the
        ' whole year passed to OldExport2425.
        anoEscolar = New AnoLectivo(InovarDal.DALIDENT.AnoLectivo.Columns.Ano, ano)

        MomentoExportacao = 0
        AnoLectivo = ano
        ' The school id is fixed at 1 for every call.
        IDEscola = 1

        DataInicio = anoEscolar.P1DataInicio
        DataFim = anoEscolar.P3DataFim

        If expProfissional Then CarregaDadosProfissional()
        If expRecorrente Then CarregaDadosRecorrente()

        CarregaDadosDecLei357()

        Dim dadosZ = New Service1920().LoadDataMomentoZero(ano, versao, responsavel, email, telefone, fax)

        Dim listaAlunos As New List(Of Aluno)

        For Each t In dadosZ.alunos
            Dim nivel = t.nivel
            ' Students without a level are skipped silently here, whereas Momento collects them as
            ' errors and aborts.
            If nivel Is Nothing Then
                Continue For
            End If
            Dim i = New Identificacao(t.nome, t.tipoBi, t.digitoControlo, t.bi, t.nascimento, t.sexo)
            Dim y = New OutraInformacoes(t.niss, t.ncga, t.escalao, t.nif)
            Dim x = New EnsinoMatricula(nivel)
            Dim z = New InformacaoEscolar(x, 1, t.dataSituacao)
            listaAlunos.Add(New Aluno(t.numMatriculaEletronica, i, z, y))

        Next

        Dim extraccao = New Extraccao(dadosZ.dataExportacao, dadosZ.responsavel, dadosZ.responsavelEmail, dadosZ.responsavelTele, dadosZ.responsavelFax, dadosZ.versao)

        ' The Profissional and Recorrente lists stay empty when their flags are False, unless an
        ' earlier call on this instance filled them.
        Dim dadosAlunos = (New OldExport2425).DadosAlunos_0M(IDEscola, AnoLectivo, DataInicio, DataFim, DataMaxima, ListaAlunosProfissional, ListaAlunosRecorrente, ListaAlunosDecLei357)

        Dim dados = New InformacaoAlunos(dadosZ.codAgrupamento, dadosZ.anoLetivo, 0, extraccao, listaAlunos, dadosAlunos)


        Return dados.ToXML()

    End Function

    ''' <summary>
    ''' Builds the export for moments 1 to 4. It sets the dates for the chosen moment, loads the
    ''' side data, then builds classes, then students. Students reference class ids taken from the
    ''' class grouping, so that order is needed.
    ''' </summary>
    Public Function Momento(ano As Integer, versao As String, nMomento As Integer, expProfissional As Boolean, expRecorrente As Boolean, responsavel As String, email As String, telefone As String, fax As String, nifEscola As String) As XElement

        Dim SMISIService As New MISIService

        ' Runs before any SharedVars value is written, using school 1 and the given year and
        ' Profissional flag.
        SMISIService.VerificaDisciplinasTurmaMISI(1, ano, "ExportacaoMISI2425 - Momento", expProfissional)

        SharedVars.AnoExportar = ano
        SharedVars.ExportProfissional = expProfissional
        SharedVars.ExportRecorrente = expRecorrente

        ' Each flag is True only when nifEscola equals that exact string; any other value clears
        ' both flags.
        SharedVars.nifIxrenix = nifEscola = "600025438"
        SharedVars.nifBrirelin = nifEscola = "600020282"

        anoEscolar = New AnoLectivo(InovarDal.DALIDENT.AnoLectivo.Columns.Ano, ano)
        MomentoExportacao = nMomento
        AnoLectivo = ano
        IDEscola = 1

        DataInicio = anoEscolar.P1DataInicio
        DataFim = anoEscolar.P3DataFim

        ' Each moment ends the day before the next period starts. For moment 2: export date is
        ' P2DataInicio minus one day, the window starts at P1DataInicio, and the MT cut-off is
        ' P1DataFim. Any nMomento outside 1 to 4 leaves the three SharedVars dates as an earlier
        ' call set them.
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

        ' Taken after the Select so that it reflects the moment's export date.
        DataMaxima = SharedVars.DataExportacao

        ' Called only after the dates are set, the same order MomentoZero uses.
        CrossPlatformValidator.BuildStucture()

        If expProfissional Then CarregaDadosProfissional()
        If expRecorrente Then CarregaDadosRecorrente()

        CarregaDadosDecLei357()

        Dim dadosAno = New Service2425().LoadDataMomento(versao, nMomento, responsavel, email, telefone, fax)

        Dim listaTurmas = New List(Of Turma)

        For Each t In dadosAno.turma

            ' Professors are grouped by discipline id; a discipline that repeats within one class
            ' overwrites the earlier professor list, because the indexer assigns rather than adds.
            Dim y = New Dictionary(Of Integer, List(Of ItemProfessor))

            For Each z In t.disciplinas

                Dim x = New List(Of ItemProfessor)

                For Each p In z.professores
                    x.Add(New ItemProfessor(p.idProfessor, p.nTempos, p.externo, p.duracaoTempo))
                Next

                y(z.disciplina) = x

            Next

            Dim professores = MISI.Professor.GenerateProfessores(y)
            listaTurmas.Add(New Turma(t.escola, t.id, t.dt, professores, t.pkTurma))

        Next

        ' Built from every class before students are mapped, because each TurmaAluno takes its
        ' export id from this grouping.
        Dim agrupadorTurmas = New AgrupadorDeTurmas(listaTurmas)

        Dim listaAlunos As New List(Of Aluno)
        Dim erros As New List(Of String)

        For Each t In dadosAno.alunos

            Dim i = New Identificacao(t.nome, t.tipoBi, t.digitoControlo, t.bi, t.nascimento, t.sexo, t.nacionalidade, t.naturalidade)
            Dim y = New Pai(t.rPai.naturalidade, t.rPai.nacionalidade, t.rPai.formacaoAcademica, t.rPai.falecido)
            Dim x = New Mae(t.rMae.naturalidade, t.rMae.nacionalidade, t.rMae.formacaoAcademica, t.rMae.falecido)
            Dim z = New EncEducacao2122(t.rEE.parentesco, t.rEE.naturalidade, t.rEE.nacionalidade, t.rEE.formacaoAcademica, t.rEE.profissao, t.rEE.sitEmprego, t.rEE.nome, t.rEE.tipoBI, t.rEE.digitoControloBI, t.rEE.BI, t.rEE.dataNascimento, t.rEE.sexo, t.rEE.nif, t.rEE.morada, t.rEE.cpCompleto, t.rEE.codFreguesia, t.rEE.codConcelho, t.rEE.codDistrito, t.rEE.telefone, t.rEE.email)

            ' When the guardian's parentesco is 0, the guardian is rebuilt from the mother's data
            ' with parentesco 2 and blank personal and contact fields.
            If (t.rEE.parentesco = 0) Then z = New EncEducacao2122(2, t.rMae.naturalidade, t.rMae.nacionalidade, t.rMae.formacaoAcademica, t.rMae.profissao, t.rMae.sitEmprego, "", "", "", "", Nothing, "", "", "", "", "", "", "", "", "")

            Dim b = New Filiacao(y, x, z)
            Dim c = New Residencia2122(t.rContacto.morada, t.rContacto.cp, t.rContacto.freguesia, t.rContacto.concelho, t.rContacto.distrito)
            Dim e = New Contacto(c, t.rContacto.telefone, t.rContacto.email)
            Dim t_1 = New OutrasInfosEnsinoArtisticoMusica()
            Dim a = New OutraInformacoes(t.pc, t.net, t.niss, t.ncga, t.escalao, t_1, t.nif, t.sns, t.numUnicoAluno)

            ' A missing level does not stop the loop; the error is recorded so that one exception
            ' can list every such student.
            If t.nivel Is Nothing Then

                erros.Add($"{t.bi} - {t.nome} nivel de ensino não identificado")

            Else

                Dim bi = New EnsinoMatricula(t.nivel)

                Dim listTurmas = New List(Of TurmaAluno)

                ' A student with no rTurmas gets an empty class list rather than Nothing.
                If t.rTurmas IsNot Nothing Then

                    For Each q In t.rTurmas

                        Dim listaAva As New List(Of Classificacoes)
                        Dim listaAvaEx As New List(Of Classificacoes)
                        Dim listaAvaFn As New List(Of Classificacoes)


                        ' Three separate lists are kept, one for each evaluation kind, and each is
                        ' paired with its own type code (tipoAval, tipoAvalEx, tipoAvalFn).
                        For Each w In q.avalicoes
                            listaAva.Add(New Classificacoes(w.disciplina, w.parametro, w.modulo, w.classificacao, w.averbamento, w.grau, w.fj, w.fi))
                        Next
                        For Each w In q.avalicoesEx
                            listaAvaEx.Add(New Classificacoes(w.disciplina, w.parametro, w.modulo, w.classificacao, w.averbamento, w.grau, w.fj, w.fi))
                        Next
                        For Each w In q.avalicoesFn
                            listaAvaFn.Add(New Classificacoes(w.disciplina, w.parametro, w.modulo, w.classificacao, w.averbamento, w.grau, w.fj, w.fi))
                        Next

                        Dim ava = New AvaliacoesDesc(q.tipoAval, listaAva, nMomento)
                        Dim avaEx = New AvaliacoesDesc(q.tipoAvalEx, listaAvaEx, nMomento)
                        Dim avaFn = New AvaliacoesDesc(q.tipoAvalFn, listaAvaFn, nMomento)

                        ' Stores both the grouped export id from the agrupador and the raw
                        ' pkTurma.
                        listTurmas.Add(New TurmaAluno(agrupadorTurmas.GetIDTurmaExportacao(q.pkTurma, q.id), q.principal, ava, q.pkTurma, avaEx, avaFn, nMomento))

                    Next

                End If

                Dim k = New InformacaoEscolar(t.codEscola, bi, t.numeroMatriculas, t.dataSituacao, t.situacaoAtual, t.transferidoPara, t.destino, t.tabalhadorEstudante, t.beneficiarioSASE, t.ne, t.reduzTurma, t.ca, t.aec, listTurmas)

                listaAlunos.Add(New Aluno(t.numMatriculaEletronica, i, e, b, k, a))
            End If
        Next

        ' Raised only after all students are checked, with one line per student, so no XML is
        ' produced if any level is missing.
        If erros.Any() Then
            Throw New Exception(String.Join(vbCrLf, erros))
        End If

        Dim extraccao = New Extraccao(dadosAno.dataExportacao, dadosAno.responsavel, dadosAno.responsavelEmail, dadosAno.responsavelTele, dadosAno.responsavelFax, dadosAno.software_versao)

        ' Gets the moment number and the SharedVars window start, so grades and absences match the
        ' dates chosen above.
        Dim dadosAlunos = (New OldExport2425).DadosAlunos2021(IDEscola, AnoLectivo, MomentoExportacao, DataInicio, DataFim, SharedVars.DataInicioExportacao, DataMaxima, ListaAlunosProfissional, ListaAlunosRecorrente, ListaClassificacoesProfissional, ListaClassificacoesRecorrente, ListaDisciplinasAlunosEFA, ListaFaltasProfissional, ListaFaltasRecorrente, ListaTurmaAgrupadasMISI, ListaTurmaAgrupadasMISI_Prof, ListaAlunosDecLei357, ListaTurmaAgrupadasMISI_Rec)

        Dim dadosTurmas = (New OldExport2425).DadosTurmas(IDEscola, AnoLectivo, ListaTurmasProfissional, ListaTurmasRecorrente, ListaTurmaAgrupadasMISI, ListaTurmaAgrupadasMISI_Prof, ListaTurmaAgrupadasMISI_Rec)

        ' GetAgregadas supplies the grouped classes, from the same agrupador that assigned the
        ' students' class ids.
        Dim dados = New InformacaoAlunos(dadosAno.codAgrupamento, dadosAno.anoLetivo, nMomento, extraccao, listaAlunos, agrupadorTurmas.GetAgregadas(), dadosAlunos, dadosTurmas)

        Return dados.ToXML()
    End Function

    ''' <summary>
    ''' Builds one XML element per student for the domestic data of a moment, and returns those
    ''' elements together with the distinct bi values of the input.
    ''' </summary>
    Public Function GetXMLPrivado_Domestico(nMomento As Integer) As Tuple(Of List(Of XElement), List(Of String))
        Dim dadosAno = New Service2425().GenerateInfoDomestico(nMomento)

        ' Built over an empty class list, so class ids here come from an agrupador that has no
        ' registered classes.
        Dim agrupadorTurmas = New AgrupadorDeTurmas(New List(Of Turma))

        Dim listaAlunos As New List(Of Aluno)

        ' Each distinct bi of the input once.
        Dim bisDistintos = dadosAno.[Select](Function(x) x.bi).Distinct().ToList()

        For Each t In dadosAno

            Dim identificacaoAluno = New Identificacao(t.nome, t.tipoBi, t.digitoControlo, t.bi, t.nascimento, t.sexo, t.nacionalidade, t.naturalidade, True)
            Dim pai = New Pai(t.rPai.naturalidade, t.rPai.nacionalidade, t.rPai.formacaoAcademica, t.rPai.profissao, t.rPai.sitEmprego, t.rPai.falecido)
            Dim mae = New Mae(t.rMae.naturalidade, t.rMae.nacionalidade, t.rMae.formacaoAcademica, t.rMae.profissao, t.rMae.sitEmprego, t.rMae.falecido)

            Dim encEducacao = New EncEducacao2122(t.rEE.parentesco, t.rEE.naturalidade, t.rEE.nacionalidade, t.rEE.formacaoAcademica, t.rEE.profissao, t.rEE.sitEmprego, t.rEE.nome, t.rEE.tipoBI, t.rEE.digitoControloBI, t.rEE.BI,
                                               t.rEE.dataNascimento, t.rEE.sexo, t.rEE.nif, t.rEE.morada, t.rEE.cpCompleto, t.rEE.codConcelho)


            ' Same mother-based guardian substitution as in Momento, using the shorter
            ' constructor.
            If (t.rEE.parentesco = 0) Then encEducacao = New EncEducacao2122(2, t.rMae.naturalidade, t.rMae.nacionalidade, t.rMae.formacaoAcademica, t.rMae.profissao, t.rMae.sitEmprego, "", "", "", "", Nothing, "", "", "", "", "")


            Dim filiacaoAluno = New Filiacao(pai, mae, encEducacao)

            ' Only address, postal code and county go into the residence; the parish is passed to
            ' OutraInformacoes instead.
            Dim residenciaAluno = New Residencia2122(t.rContacto.morada, t.rContacto.cp, t.rContacto.concelho)
            Dim contactoAluno = New Contacto(residenciaAluno)
            Dim camposEsp = New OutrasInfosEnsinoArtisticoMusica()
            Dim outraInfo = New OutraInformacoes(t.pc, t.net, t.niss, t.rContacto.freguesia, True)

            Dim nivelEnsino = New EnsinoMatricula(t.nivel)
            Dim lTurmas = New List(Of TurmaAluno)

            If t.rTurmas IsNot Nothing Then

                For Each q In t.rTurmas

                    Dim listaAva As New List(Of Classificacoes)
                    Dim listaAvaEx As New List(Of Classificacoes)
                    Dim listaAvaFn As New List(Of Classificacoes)

                    For Each w In q.avalicoes
                        listaAva.Add(New Classificacoes(w.disciplina, w.parametro, w.modulo, w.classificacao, w.averbamento, w.grau, w.fj, w.fi))
                    Next
                    For Each w In q.avalicoesEx
                        listaAvaEx.Add(New Classificacoes(w.disciplina, w.parametro, w.modulo, w.classificacao, w.averbamento, w.grau, w.fj, w.fi))
                    Next
                    For Each w In q.avalicoesFn
                        listaAvaFn.Add(New Classificacoes(w.disciplina, w.parametro, w.modulo, w.classificacao, w.averbamento, w.grau, w.fj, w.fi))
                    Next

                    Dim ava = New AvaliacoesDesc(q.tipoAval, listaAva, nMomento)
                    Dim avaEx = New AvaliacoesDesc(q.tipoAvalEx, listaAvaEx, nMomento)
                    Dim avaFn = New AvaliacoesDesc(q.tipoAvalFn, listaAvaFn, nMomento)

                    lTurmas.Add(New TurmaAluno(agrupadorTurmas.GetIDTurmaExportacao(q.pkTurma, q.id), q.principal, ava, q.pkTurma, avaEx, avaFn, nMomento))

                Next

            End If

            Dim info = New InformacaoEscolar(nivelEnsino, t.numeroMatriculas, t.dataSituacao, t.situacaoAtual, t.transferidoPara, t.destino, t.tabalhadorEstudante, t.beneficiarioSASE, t.ne, lTurmas)
            Dim nmec = t.numMatriculaEletronica

            listaAlunos.Add(New Aluno(nmec, identificacaoAluno, contactoAluno, filiacaoAluno, info, outraInfo))

        Next


        ' Stays Nothing, not an empty list, when the input has no students, so callers must check
        ' Item1 for Nothing.
        Dim dadosAlunos As List(Of XElement) = Nothing

        If listaAlunos.Count > 0 Then
            dadosAlunos = listaAlunos.Select(Function(l) l.ToXML()).ToList()

        End If

        ' bisDistintos comes straight from the input, so it holds the same bi values even when the
        ' element list is Nothing.
        Return Tuple.Create(dadosAlunos, bisDistintos)

    End Function

End Class
