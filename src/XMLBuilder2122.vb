' Builds the MISI 2021/22 export XML from two sources. The first is a Service1920/Service2122 data
' model, turned into Aluno, Turma and InformacaoAlunos objects. The second is a set of
' per-application lists held in this class's fields and rendered by OldExport2122. MomentoZero and
' Momento first set the year, moment and date fields. They then run CarregaDadosProfissional and
' CarregaDadosRecorrente, each only when its flag is set, and always CarregaDadosDecLei357. The
' loaders read DataExportacao and MomentoExportacao, so the date setup must come first.
' GetXMLPrivado_Domestico is separate: it reads no fields and returns per-student XML plus bi
' values.
Imports InovarDal
Imports InovarDal.ExtensionsENT
Imports InovarDal.SharedDAL

Imports InovarServices.DALDTOs
Imports InovarServices.GLOBAL_

Public Class XMLBuilder2122
    Private todasAsMatriculas As List(Of INivel)
    Private IDEscola As Integer
    Private AnoLectivo As Integer
    ''' <summary>
    ''' Holds 0 when set by MomentoZero and nMomento when set by Momento; both loaders turn it into
    ''' a grading moment.
    ''' </summary>
    Private MomentoExportacao As Integer
    Private DataInicio As DateTime
    Private DataFim As DateTime
    ''' <summary>
    ''' Text form of the export date, assigned after DataExportacao is fixed and passed to
    ''' OldExport2122.
    ''' </summary>
    Private DataMaxima As String
    Private ListaAlunosProfissional As New List(Of DTODadosAlunoMISI)
    Private ListaAlunosRecorrente As New List(Of DTODadosAlunoMISI)
    ''' <summary>
    ''' Filled only when the mapped grading moment is above zero; otherwise it keeps its earlier
    ''' content, which starts as an empty dictionary.
    ''' </summary>
    Private ListaClassificacoesProfissional As New Dictionary(Of Integer, List(Of DTOClassificacoesMISI))
    Private ListaClassificacoesRecorrente As New Dictionary(Of Integer, List(Of DTOClassificacoesMISI))
    Private ListaDisciplinasAlunosEFA As New Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI))
    Private ListaFaltasProfissional As New Dictionary(Of Integer, List(Of DTOFaltasMISI))
    Private ListaFaltasRecorrente As New Dictionary(Of Integer, List(Of DTOFaltasMISI))
    ''' <summary>
    ''' Passed to both OldExport2122 calls together with the _Prof and _Rec grouped-class
    ''' dictionaries.
    ''' </summary>
    Private ListaTurmaAgrupadasMISI As New Dictionary(Of Integer, List(Of String))
    Private ListaTurmaAgrupadasMISI_Prof As New Dictionary(Of Integer, List(Of String))
    Private ListaAlunosDecLei357 As New List(Of InovarServices.DALDTOs.DTODadosAlunoMISI)
    Private ListaTurmaAgrupadasMISI_Rec As New Dictionary(Of Integer, List(Of String))
    Private ListaTurmasProfissional As New List(Of DTOTurmaMISI)
    Private ListaTurmasRecorrente As New List(Of DTOTurmaMISI)
    Private anoEscolar As DALIDENT.AnoLectivo
    Private CodigoEscolaProfissional As String = ""
    Private CodigoEscolaRecorrente As String = ""
    ''' <summary>
    ''' Shared by both loaders and appended to, not replaced, so when both run the recurrent student
    ''' load also receives the postal codes added for vocational students.
    ''' </summary>
    Private ListaCodigosPostais As New List(Of DALMISI.T_Codigos_Postai)

    ''' <summary>
    ''' Created once per builder and reused by every load method of the instance.
    ''' </summary>
    Private ServicoMISIExp As New ExportacaoMISIService
    Private ServicoMISI2122 As New Exp2122

    ''' <summary>
    ''' Loads vocational students, grades, classes and absences into fields for the current moment.
    ''' Students are chosen by their Profissional application entry in alunosPorAplicacao.
    ''' </summary>
    Private Sub CarregaDadosProfissional()
        ' The two Boolean arguments are True, False here and False, True in the recurrent loader,
        ' which selects the vocational or the recurrent grouped classes.
        ListaTurmaAgrupadasMISI_Prof = (New MISIService()).DaListaTurmasAgrupadasParaExportacaoMISI(IDEscola, AnoLectivo, True, False)
        CodigoEscolaProfissional = ServicoMISIExp.DaCodigoEscolaProfissional
        ' Keeps only the keys of alunosPorAplicacao whose value is the Profissional application
        ' item; only their identifications are exported.
        Dim ListaIDsAlunos = (From d In alunosPorAplicacao Where d.Value = InovarMais.Core.Shared.AppItem.Profissional Select d.Key).ToList()
        Dim ListaIdentificacoesExportar As DALIDENT.IdentAlunoCollection = ServicoMISIExp.DaListaIdentificacoesExportar_ProfissionalByIDAluno(ListaIDsAlunos)

        ListaCodigosPostais.AddRange(ServicoMISIExp.DaListaCodigosPostaisExportarProfissional(ListaIdentificacoesExportar).GetList())

        ' Depends on DataExportacao having been set by the calling entry point, and receives the
        ' postal code list gathered so far.
        ListaAlunosProfissional = ServicoMISI2122.DaListaAlunosParaExportacaoMISI_Profissional(IDEscola, CodigoEscolaProfissional, AnoLectivo, DataExportacao, ListaIdentificacoesExportar.GetList(), ListaCodigosPostais)
        Dim momentoX = 0
        ' Maps export moment to grading moment: 2 gives 1, 3 gives 2 and 4 gives 3, while 0, 1 and
        ' any other value leave 0. For example, Momento with nMomento 3 loads grades for moment 2.
        Select Case MomentoExportacao
            Case 2
                momentoX = 1
            Case 3
                momentoX = 2
            Case 4
                momentoX = 3
        End Select
        If momentoX > 0 Then
            ListaClassificacoesProfissional = ServicoMISIExp.ConstroiListaNotasProfissional(momentoX, AnoLectivo, DataExportacao)
        End If

        ' Classes load for every moment, including moment zero and moment 1, unlike grades and
        ' absences.
        ListaTurmasProfissional = ServicoMISIExp.DaListaTurmasExportarMISI_Profissional(CodigoEscolaProfissional, AnoLectivo)
        If momentoX > 0 Then
            ListaFaltasProfissional = ServicoMISIExp.ConstroiListaFaltasProfissional(IDEscola, AnoLectivo)
        End If
    End Sub
    Private Sub CarregaDadosRecorrente()
        ListaTurmaAgrupadasMISI_Rec = (New MISIService()).DaListaTurmasAgrupadasParaExportacaoMISI(IDEscola, AnoLectivo, False, True)
        CodigoEscolaRecorrente = ServicoMISIExp.DaCodigoEscolaRecorrente(CodigoEscolaRecorrente)
        ' Filters alunosPorAplicacao on the plain value 14, where the vocational loader compares
        ' against AppItem.Profissional.
        Dim ListaIDsAlunos = (From d In alunosPorAplicacao Where d.Value = 14 Select d.Key).ToList()
        Dim ListaIdentificacoesExportar As DALIDENT.IdentAlunoCollection = ServicoMISIExp.DaListaIdentificacoesExportar_Recorrente(ListaIDsAlunos)

        ' Uses the general postal code query rather than the Profissional variant used by the
        ' vocational loader.
        ListaCodigosPostais.AddRange(ServicoMISIExp.DaListaCodigosPostaisExportar(ListaIdentificacoesExportar).GetList())

        ListaAlunosRecorrente = ServicoMISI2122.DaListaAlunosParaExportacaoMISI_Recorrente(IDEscola, CodigoEscolaRecorrente, AnoLectivo, DataExportacao, ListaIdentificacoesExportar.GetList(), ListaCodigosPostais)
        ' Same moment mapping as the vocational loader: for example, 4 gives 3, and 0 or 1 skip
        ' grades and absences.
        Dim momentoX = 0
        Select Case MomentoExportacao
            Case 2
                momentoX = 1
            Case 3
                momentoX = 2
            Case 4
                momentoX = 3
        End Select
        If momentoX > 0 Then
            ListaClassificacoesRecorrente = ServicoMISIExp.ConstroiListaNotasRecorrente(momentoX, AnoLectivo, DataExportacao)
        End If

        ListaTurmasRecorrente = ServicoMISIExp.DaListaTurmasExportarMISI_Recorrente(CodigoEscolaRecorrente, AnoLectivo)
        If momentoX > 0 Then
            ListaFaltasRecorrente = ServicoMISIExp.ConstroiListaFaltasRecorrente(IDEscola, AnoLectivo)
        End If
    End Sub
    Private Sub CarregaDadosDecLei357()
        ' Runs on every export, whatever the vocational and recurrent flags say.
        ListaAlunosDecLei357 = ServicoMISI2122.DaListaAlunosParaExportacaoMISI_DecLei357(AnoLectivo, DataExportacao)
    End Sub

    ''' <summary>
    ''' Produces the moment-zero XML. It loads the per-application lists for the selected
    ''' applications, builds an Aluno for each Service1920 student with a level, and hands both to
    ''' InformacaoAlunos with moment 0.
    ''' </summary>
    Public Function MomentoZero(ano As Integer, versao As String, expProfissional As Boolean, expRecorrente As Boolean, responsavel As String, email As String, telefone As String, fax As String) As XElement
        ' Moment zero uses a fixed calendar day of ano for both the export date and the period end
        ' date, not dates taken from the school year.
        DataExportacao = New DateTime(ano, 8, 31)
        DataFinalPeriodoParaMT = New DateTime(ano, 8, 31)
        ' DataMaxima is a String, so the date is stored as text here.
        DataMaxima = DataExportacao

        AnoExportar = ano
        ExportProfissional = expProfissional
        ExportRecorrente = expRecorrente

        ' Called in both entry points before any data is loaded or any export object is built.
        CrossPlatformValidator.BuildStucture()

        ' Loads the school-year record by its Ano column; only its period start and end dates are
        ' read afterwards.
        anoEscolar = New DALIDENT.AnoLectivo(DALIDENT.AnoLectivo.Columns.Ano, ano)

        MomentoExportacao = 0
        AnoLectivo = ano
        ' The school id is fixed at 1 and used by every loader and OldExport2122 call.
        IDEscola = 1
        DataInicio = anoEscolar.P1DataInicio
        DataFim = anoEscolar.P3DataFim

        ' MomentoExportacao is 0 at this point, so both loaders skip grades and absences and fill
        ' only students, postal codes, grouped classes and classes.
        If expProfissional Then
            CarregaDadosProfissional()
        End If
        If expRecorrente Then
            CarregaDadosRecorrente()
        End If
        CarregaDadosDecLei357()
        Dim s As New Service1920

        Dim data = s.LoadDataMomentoZero(ano, versao, responsavel, email, telefone, fax)

        Dim lstAlunos As New List(Of Aluno)
        For Each aluno In data.alunos
            Dim nivel = aluno.nivel
            ' Students without a level are skipped silently here, whereas Momento collects them
            ' and fails.
            If nivel Is Nothing Then Continue For

            Dim Ident As New Identificacao(aluno.nome, aluno.tipoBi, aluno.digitoControlo,
                            aluno.bi, aluno.nascimento, aluno.sexo)

            Dim outInfo As New OutraInformacoes(aluno.niss, aluno.ncga, aluno.escalao, aluno.nif)
            Dim ensMatricula As New EnsinoMatricula(nivel)

            ' Every included student gets the Tranferencia situation code, dated by its
            ' dataSituacao.
            Dim infoEscolar As New InformacaoEscolar(ensMatricula, InformacaoEscolar.Codigo_situacao_aluno.Tranferencia, aluno.dataSituacao)

            lstAlunos.Add(New Aluno(aluno.numMatriculaEletronica, Ident, infoEscolar, outInfo))
        Next

        Dim ext As New Extraccao(data.dataExportacao, data.responsavel, data.responsavelEmail, data.responsavelTele, data.responsavelFax, data.versao)

        Dim s2122 = New OldExport2122()
        ' Passes the field lists filled above; grades and absences are not passed for moment zero.
        Dim AlunosXML_Rec = s2122.DadosAlunos_0M(IDEscola, AnoLectivo, DataInicio, DataFim, DataMaxima, ListaAlunosProfissional, ListaAlunosRecorrente, ListaAlunosDecLei357)

        ' Moment 0 is passed explicitly, and no class aggregation is supplied.
        Dim InfoAlunos = New InformacaoAlunos(data.codAgrupamento, data.anoLetivo, 0, ext, lstAlunos, AlunosXML_Rec)

        Dim x = InfoAlunos.ToXML
        Return x
    End Function

    ''' <summary>
    ''' Produces the XML for moments 1 to 4. It derives the export window from the school-year
    ''' periods and loads the per-application lists. Service2122 classes are grouped through
    ''' AgrupadorDeTurmas, and each student is turned into an Aluno. It throws if any student lacks
    ''' a level.
    ''' </summary>
    Public Function Momento(ano As Integer, versao As String, nMomento As Integer, expProfissional As Boolean, expRecorrente As Boolean, _
                    responsavel As String, email As String, telefone As String, fax As String, nifEscola As String) As XElement

        Dim tt As New InovarServices.GLOBAL_.MISIService()
        ' Runs the class-subject check for school 1 before any field is changed; the flag says
        ' whether vocational data is included.
        tt.VerificaDisciplinasTurmaMISI(1, ano, "ExportacaoMISI2122 - Momento", expProfissional)

        AnoExportar = ano
        ExportProfissional = expProfissional
        ExportRecorrente = expRecorrente
        ' In Visual Basic the second = is a comparison, so each field gets a Boolean telling
        ' whether nifEscola equals that fixed string.
        nifIxrenix = nifEscola = "600025438"
        nifBrirelin = nifEscola = "600020282"

        anoEscolar = New DALIDENT.AnoLectivo(DALIDENT.AnoLectivo.Columns.Ano, ano)

        MomentoExportacao = nMomento
        AnoLectivo = ano
        IDEscola = 1
        DataInicio = anoEscolar.P1DataInicio
        DataFim = anoEscolar.P3DataFim

        ' Each moment ends at the day before the next period starts, or at the period 3 end for
        ' moment 4. For example, moment 2 gets DataExportacao one day before P2DataInicio and
        ' DataInicioExportacao at P1DataInicio. Any other nMomento leaves these date fields as
        ' they were.
        Select Case nMomento
            Case 1
                DataFinalPeriodoParaMT = anoEscolar.P1DataInicio
                DataExportacao = anoEscolar.P1DataInicio
                DataInicioExportacao = New DateTime(ano, 8, 31)

            Case 2
                DataFinalPeriodoParaMT = anoEscolar.P1DataFim
                DataExportacao = anoEscolar.P2DataInicio.AddDays(-1)
                DataInicioExportacao = anoEscolar.P1DataInicio

            Case 3
                DataFinalPeriodoParaMT = anoEscolar.P2DataFim
                DataExportacao = anoEscolar.P3DataInicio.AddDays(-1)
                DataInicioExportacao = anoEscolar.P2DataInicio

            Case 4
                DataFinalPeriodoParaMT = anoEscolar.P3DataFim
                DataExportacao = anoEscolar.P3DataFim
                DataInicioExportacao = anoEscolar.P3DataInicio
        End Select
        ' Must follow the Select so that the text date matches the moment just chosen.
        DataMaxima = DataExportacao

        CrossPlatformValidator.BuildStucture()
        If expProfissional Then
            CarregaDadosProfissional()
        End If
        If expRecorrente Then
            CarregaDadosRecorrente()
        End If
        CarregaDadosDecLei357()
        Dim s As New Service2122

        Dim data = s.LoadDataMomento(versao, nMomento, responsavel, email, telefone, fax)

        ''''Agrupadas
        Dim todasTurmas = New List(Of Turma)()
        ' Builds one Turma per Service2122 class with a professor map keyed by subject.
        ' AgrupadorDeTurmas then groups these and supplies export class ids.
        For Each turma In data.turma
            Dim dicProfessores = New Dictionary(Of Integer, List(Of ItemProfessor))
            For Each disciplinas In turma.disciplinas
                Dim lst = New List(Of ItemProfessor)
                For Each professores In disciplinas.professores
                    lst.Add(New ItemProfessor(professores.idProfessor, professores.nTempos, professores.externo, professores.duracaoTempo))
                Next
                ' Assigning through the indexer replaces any earlier entry, so if a subject
                ' repeats within a class only its last professor list survives.
                dicProfessores(disciplinas.disciplina) = lst
            Next

            Dim prof = Professor.GenerateProfessores(dicProfessores)
            todasTurmas.Add(New Turma(turma.escola, turma.id, turma.dt, prof, turma.pkTurma))
        Next

        Dim AgrTurmas As New AgrupadorDeTurmas(todasTurmas)
        ''''Agrupadas



        Dim lstAlunos As New List(Of Aluno)
        Dim lstLogAlunosOmission As New List(Of String)
        For Each aluno In data.alunos
            Dim Ident As New Identificacao(aluno.nome, aluno.tipoBi, aluno.digitoControlo, aluno.bi, aluno.nascimento,
                                                        aluno.sexo, aluno.nacionalidade, aluno.naturalidade)
            Dim encP As New Pai(aluno.rPai.naturalidade, aluno.rPai.nacionalidade, aluno.rPai.formacaoAcademica, aluno.rPai.profissao, aluno.rPai.sitEmprego, aluno.rPai.falecido)
            Dim encM As New Mae(aluno.rMae.naturalidade, aluno.rMae.nacionalidade, aluno.rMae.formacaoAcademica, aluno.rMae.profissao, aluno.rMae.sitEmprego, aluno.rMae.falecido)
            Dim encEE As New EncEducacao2122(aluno.rEE.parentesco, aluno.rEE.naturalidade, aluno.rEE.nacionalidade, aluno.rEE.formacaoAcademica, aluno.rEE.profissao, aluno.rEE.sitEmprego, aluno.rEE.nome, aluno.rEE.tipoBI, aluno.rEE.digitoControloBI, aluno.rEE.BI, _
                                aluno.rEE.dataNascimento, aluno.rEE.sexo, aluno.rEE.nif, aluno.rEE.morada, aluno.rEE.cpCompleto, aluno.rEE.codFreguesia, aluno.rEE.codConcelho, aluno.rEE.codDistrito, aluno.rEE.telefone, aluno.rEE.email)

            ' Parentesco 0 means no guardian data, so the mother becomes the guardian. Her
            ' personal fields are left blank and her birth date is the default DateTime.
            If aluno.rEE.parentesco = 0 Then
                encEE = New EncEducacao2122(EncEducacao.ParentescoEE.Mae, aluno.rMae.naturalidade, aluno.rMae.nacionalidade, aluno.rMae.formacaoAcademica, aluno.rMae.profissao, aluno.rMae.sitEmprego, "", "", "", "", _
                                New DateTime(), "", "", "", "", "", "", "", "", "")
            End If

            Dim Filiacao As New Filiacao(encP, encM, encEE)

            Dim resid As New Contacto(New Residencia2122(aluno.rContacto.morada, aluno.rContacto.cp, aluno.rContacto.freguesia, aluno.rContacto.concelho, aluno.rContacto.distrito), aluno.rContacto.telefone, aluno.rContacto.email)

            Dim outInfo As New OutrasInfosEnsinoArtisticoMusica
            Dim outInfoP As New OutraInformacoes(aluno.pc, aluno.net, aluno.niss, aluno.ncga, aluno.escalao, outInfo, aluno.nif, aluno.sns, aluno.numUnicoAluno)
            ' Checked after the identity and contact objects are built. The student's bi and name
            ' are logged and the student is skipped, and the whole export fails after the loop.
            If aluno.nivel Is Nothing Then
                lstLogAlunosOmission.Add(aluno.bi & " - " & aluno.nome + " nivel de ensino não identificado")
                Continue For
            End If

            Dim ensMatricula As New EnsinoMatricula(aluno.nivel)

            Dim turmasA As New List(Of TurmaAluno)
            If aluno.rTurmas IsNot Nothing Then
                For Each tturma In aluno.rTurmas
                    Dim avals As New List(Of Classificacoes)
                    Dim avalsEx As New List(Of Classificacoes)
                    Dim avalsFn As New List(Of Classificacoes)
                    ' The regular, Ex and Fn assessment lists are converted the same way, field by
                    ' field.
                    For Each aval In tturma.avalicoes
                        avals.Add(New Classificacoes(aval.disciplina, aval.parametro, aval.modulo, aval.classificacao, aval.averbamento, aval.grau, aval.fj, aval.fi))
                    Next
                    For Each avalEx In tturma.avalicoesEx
                        avalsEx.Add(New Classificacoes(avalEx.disciplina, avalEx.parametro, avalEx.modulo, avalEx.classificacao, avalEx.averbamento, avalEx.grau, avalEx.fj, avalEx.fi))
                    Next
                    For Each avalFn In tturma.avalicoesFn
                        avalsFn.Add(New Classificacoes(avalFn.disciplina, avalFn.parametro, avalFn.modulo, avalFn.classificacao, avalFn.averbamento, avalFn.grau, avalFn.fj, avalFn.fi))
                    Next
                    Dim avalDesc = New AvaliacoesDesc(tturma.tipoAval, avals, nMomento)
                    Dim avalExDesc = New AvaliacoesDesc(tturma.tipoAvalEx, avalsEx, nMomento)
                    Dim avalFnDesc = New AvaliacoesDesc(tturma.tipoAvalFn, avalsFn, nMomento)
                    ' The exported class id comes from the grouper, so grouped classes share the
                    ' id chosen by AgrupadorDeTurmas, while pkTurma keeps the source key.
                    turmasA.Add(New TurmaAluno(AgrTurmas.GetIDTurmaExportacao(tturma.pkTurma, tturma.id), tturma.principal, avalDesc, tturma.pkTurma, avalExDesc, avalFnDesc, nMomento))
                Next
            End If

            Dim infoEscolar As New InformacaoEscolar(aluno.codEscola, ensMatricula, aluno.numeroMatriculas, aluno.dataSituacao, aluno.situacaoAtual, aluno.transferidoPara,
                                                     aluno.destino, aluno.tabalhadorEstudante, aluno.beneficiarioSASE, aluno.ne, aluno.reduzTurma, aluno.ca, aluno.aec, turmasA)

            lstAlunos.Add(New Aluno(aluno.numMatriculaEletronica, Ident, resid, Filiacao, infoEscolar, outInfoP))
        Next
        ' One exception carries every omission, one per line; for example, two students without a
        ' level give a two-line message and no XML.
        If lstLogAlunosOmission.Any() Then
            Throw New Exception(String.Join(vbNewLine, lstLogAlunosOmission))
        End If

        Dim ext As New Extraccao(data.dataExportacao, data.responsavel, data.responsavelEmail, data.responsavelTele, data.responsavelFax, data.software_versao)

        Dim s2122 = New OldExport2122()
        ' Reads every field list filled by the loaders, so it must run after them. Grades and
        ' absences are empty dictionaries for moment 1.
        Dim AlunosXML_Rec = s2122.DadosAlunos2021(IDEscola, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataInicioExportacao, DataMaxima, ListaAlunosProfissional, ListaAlunosRecorrente, ListaClassificacoesProfissional, ListaClassificacoesRecorrente, ListaDisciplinasAlunosEFA, _
                                         ListaFaltasProfissional, ListaFaltasRecorrente, ListaTurmaAgrupadasMISI, ListaTurmaAgrupadasMISI_Prof, ListaAlunosDecLei357, ListaTurmaAgrupadasMISI_Rec)
        Dim TurmasXML_Rec = (New OldExport2122()).DadosTurmas(IDEscola, AnoLectivo, ListaTurmasProfissional, ListaTurmasRecorrente, ListaTurmaAgrupadasMISI, ListaTurmaAgrupadasMISI_Prof, ListaTurmaAgrupadasMISI_Rec)

        ' Combines the new-model students, the grouped classes and both OldExport2122 results into
        ' one document for moment nMomento.
        Dim InfoAlunos = New InformacaoAlunos(data.codAgrupamento, data.anoLetivo, nMomento, ext, lstAlunos, AgrTurmas.GetAgregadas(), AlunosXML_Rec, TurmasXML_Rec)

        Dim x = InfoAlunos.ToXML

        Return x
    End Function

    ''' <summary>
    ''' Builds one XML element per domestic or private student from
    ''' Service2122.GenerateInfoDomestico, using none of the class fields. It returns the elements
    ''' together with the distinct bi values of the source records.
    ''' </summary>
    Public Function GetXMLPrivado_Domestico(nMomento As Integer) As Tuple(Of List(Of XElement), List(Of String))
        Dim s As New Service2122
        Dim data = s.GenerateInfoDomestico(nMomento)
        ' The grouper starts with no classes, so every export class id comes from a grouper that
        ' holds nothing.
        Dim AgrTurmas As New AgrupadorDeTurmas(New List(Of Turma)())

        Dim lstAlunos As New List(Of Aluno)
        ' Collected from all returned records before conversion, so it lists every distinct bi,
        ' not only those of students that convert.
        Dim lstErrBIs = data.Select(Function(x) x.bi).Distinct().ToList()

        For Each aluno In data
            Dim Ident As New Identificacao(aluno.nome, aluno.tipoBi, aluno.digitoControlo, aluno.bi, aluno.nascimento,
                                                        aluno.sexo, aluno.nacionalidade, aluno.naturalidade, True)
            Dim encP As New Pai(aluno.rPai.naturalidade, aluno.rPai.nacionalidade, aluno.rPai.formacaoAcademica, aluno.rPai.profissao, aluno.rPai.sitEmprego, aluno.rPai.falecido)
            Dim encM As New Mae(aluno.rMae.naturalidade, aluno.rMae.nacionalidade, aluno.rMae.formacaoAcademica, aluno.rMae.profissao, aluno.rMae.sitEmprego, aluno.rMae.falecido)
            Dim encEE As New EncEducacao2122(aluno.rEE.parentesco, aluno.rEE.naturalidade, aluno.rEE.nacionalidade, aluno.rEE.formacaoAcademica, aluno.rEE.profissao, aluno.rEE.sitEmprego, aluno.rEE.nome, aluno.rEE.tipoBI, aluno.rEE.digitoControloBI, aluno.rEE.BI,
                                                 aluno.rEE.dataNascimento, aluno.rEE.sexo, aluno.rEE.nif, aluno.rEE.morada, aluno.rEE.cpCompleto, aluno.rEE.codConcelho)
            ' Same fallback as in Momento: with parentesco 0 the mother's data becomes the
            ' guardian, with blank personal fields.
            If aluno.rEE.parentesco = 0 Then
                encEE = New EncEducacao2122(EncEducacao.ParentescoEE.Mae, aluno.rMae.naturalidade, aluno.rMae.nacionalidade, aluno.rMae.formacaoAcademica, aluno.rMae.profissao, aluno.rMae.sitEmprego, "", "", "", "",
                                                 New DateTime(), "", "", "", "", "")
            End If

            Dim Filiacao As New Filiacao(encP, encM, encEE)

            ' Residence carries only address, postal code and municipality; the parish is passed
            ' to OutraInformacoes instead.
            Dim resid As New Contacto(New Residencia2122(aluno.rContacto.morada, aluno.rContacto.cp, aluno.rContacto.concelho))


            Dim outInfo As New OutrasInfosEnsinoArtisticoMusica
            Dim outInfoP As New OutraInformacoes(aluno.pc, aluno.net, aluno.niss, aluno.rContacto.freguesia, True)

            ' No level check here, unlike Momento, so a record without a level is passed straight
            ' to EnsinoMatricula.
            Dim ensMatricula As New EnsinoMatricula(aluno.nivel)

            Dim turmasA As New List(Of TurmaAluno)
            If aluno.rTurmas IsNot Nothing Then
                For Each tturma In aluno.rTurmas
                    Dim avals As New List(Of Classificacoes)
                    Dim avalsEx As New List(Of Classificacoes)
                    Dim avalsFn As New List(Of Classificacoes)
                    For Each aval In tturma.avalicoes
                        avals.Add(New Classificacoes(aval.disciplina, aval.parametro, aval.modulo, aval.classificacao, aval.averbamento, aval.grau, aval.fj, aval.fi))
                    Next
                    For Each avalEx In tturma.avalicoesEx
                        avalsEx.Add(New Classificacoes(avalEx.disciplina, avalEx.parametro, avalEx.modulo, avalEx.classificacao, avalEx.averbamento, avalEx.grau, avalEx.fj, avalEx.fi))
                    Next
                    For Each avalFn In tturma.avalicoesFn
                        avalsFn.Add(New Classificacoes(avalFn.disciplina, avalFn.parametro, avalFn.modulo, avalFn.classificacao, avalFn.averbamento, avalFn.grau, avalFn.fj, avalFn.fi))
                    Next
                    Dim avalDesc = New AvaliacoesDesc(tturma.tipoAval, avals, nMomento)
                    Dim avalExDesc = New AvaliacoesDesc(tturma.tipoAvalEx, avalsEx, nMomento)
                    Dim avalFnDesc = New AvaliacoesDesc(tturma.tipoAvalFn, avalsFn, nMomento)
                    turmasA.Add(New TurmaAluno(AgrTurmas.GetIDTurmaExportacao(tturma.pkTurma, tturma.id), tturma.principal, avalDesc, tturma.pkTurma, avalExDesc, avalFnDesc, nMomento))
                Next
            End If

            Dim infoEscolar As New InformacaoEscolar(ensMatricula, aluno.numeroMatriculas, aluno.dataSituacao, aluno.situacaoAtual, aluno.transferidoPara,
                                                     aluno.destino, aluno.tabalhadorEstudante, aluno.beneficiarioSASE, aluno.ne, turmasA)

            lstAlunos.Add(New Aluno(aluno.numMatriculaEletronica, Ident, resid, Filiacao, infoEscolar, outInfoP))
        Next

        ' Stays Nothing, not an empty list, when no students were built, so callers must test for
        ' Nothing.
        Dim xmlAlunos As List(Of XElement) = Nothing
        If lstAlunos.Count > 0 Then
            xmlAlunos = lstAlunos.Select(Function(l) l.ToXML()).ToList()
        End If

        Return Tuple.Create(xmlAlunos, lstErrBIs)
    End Function

End Class
