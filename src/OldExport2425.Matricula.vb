' Builds the InformacaoEscolar XML element that describes one student's enrolment for a MISI
' export, in a full per-moment form and in reduced 0M, EFA and DecLei357 forms. Most variants ask
' ServicoMISI for the latest situation as a '#'-separated string and split it, so that index 0
' holds the situation code and index 1 holds the annotation date. A SituacaoActual element is then
' built from these values, with a fallback date when the stored one is empty. The schooling block
' is chosen by programme type, and the parts are embedded into one XML literal.
Imports InovarDal.DALENSINOSECUNDARIO
Imports InovarDal.DALENSINOBASICO
Imports InovarDal.DALGERAL
Imports InovarDal.Ensino
Imports InovarServices.DALDTOs
Imports InovarServices.EnsinoSecundario
Imports InovarMais.Core.Extensions

Partial Public Class OldExport2425

#Region "Matricula"
    ''' <summary>
    ''' Full export for one enrolment. The result combines the capped enrolment count, the current
    ''' situation (possibly with a transfer destination), the schooling block, several boolean and
    ''' numeric flags, and the class inscriptions built by InscricaoTurma.
    ''' </summary>
    Public Function Matricula(
            ProgramaProfissional As Boolean, ProgramaRecorrente As Boolean, Secundario As Boolean,
            IDAno As Integer, idAnoNaTurmaMatricula As Integer, IDMatricula As Integer,
            IDTurma As Integer, CodigoTurmaMisi As String, CodigoEscola As String, IDAluno As Integer,
            AnoLectivo As Integer, MomentoExportacao As Integer, DataInicioAnoLectivo As DateTime,
            DataFimAnoLectivo As DateTime, DataMaxima As String, TrabEstudante As Boolean,
            EscalaoAse As Integer, NEE As Boolean, Despacho_50 As Integer, CodCursoProfissional_ME As Integer,
            CurriculoAlterantivo As Boolean,
            ListaClassificacoesBasico As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)),
            ListaClassificacoesSecundario As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)),
            ListaFaltasSecundario As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
            ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
            ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
            alunoPIEF As Boolean,
            ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)),
            acores As Boolean, reduzTurma As Integer, aec As Boolean) As XElement

        Dim numMatr = 1
        Dim ValoresSituacao() As String = Nothing
        Dim dataAnotacao = ""
        Dim InscM = ""

        ' Export moments 2, 3 and 4 map to the inscription labels P1, P2 and P3. Any other moment
        ' leaves InscM empty, and that empty value is still passed to InscricaoTurma.
        Select Case MomentoExportacao
            Case 2
                InscM = "P1"
            Case 3
                InscM = "P2"
            Case 4
                InscM = "P3"
        End Select

        ' Professional is tested before recurrent, so if both flags are true the professional
        ' queries are used. The professional and recurrent counts look up by student, year and
        ' class, while the regular count looks up by student, enrolment and year.
        If ProgramaProfissional Then
            numMatr = ServicoMISI.DaNumeroMatriculasAlunosProfissional(IDAluno, IDAno, IDTurma)
            ValoresSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoProfissional(IDMatricula, DataMaxima), "#")

        ElseIf ProgramaRecorrente Then
            numMatr = ServicoMISI.DaNumeroMatriculasAlunosRecorrente(IDAluno, IDAno, IDTurma)
            ValoresSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoRecorrente(IDMatricula, DataMaxima), "#")
        Else
            'número de matrículas até ao ano letivo
            numMatr = ServicoMISI.DaNumeroMatriculasAlunos(IDAluno, IDMatricula, IDAno)
            'ultimos valores de situação
            If Secundario Then
                ValoresSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaSecundario(IDMatricula, DataMaxima), "#")
            Else
                ValoresSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaAluno(IDMatricula, DataMaxima), "#")
            End If
        End If

        ' The exported count is capped, so a student with 7 enrolments is reported as 5.
        If numMatr > 5 Then numMatr = 5

        Dim SituacaoActual As XElement = Nothing
        Dim TransferidoPara As XElement = Nothing

        ' Index 0 must hold an integer code, because CInt raises an exception on an empty or
        ' non-numeric value. Codes 8, 9, 11 and 15 also read later indexes, so for code 8 the
        ' split array needs at least four fields.
        Select Case CInt(ValoresSituacao(0))
            Case 1
                ' Only the final moment (4) replaces the stored code 1 with a computed outcome and
                ' date. Earlier moments keep code 1.
                If MomentoExportacao = 4 Then
                    Dim CodigoInformacao As Integer = 0
                    Dim DataInformacao As Date
                    If ProgramaProfissional Then
                        CodigoInformacao = ServicoMISI.DaCodMISISituacaoMatriculaConcluiuCurso(IDMatricula, IDTurma)
                        DataInformacao = DataFimAnoLectivo
                        ' When the professional outcome is 4, the date becomes the Habilitacao
                        ' record's DataCartaCurso if it is set; otherwise it stays at the end of
                        ' the school year.
                        If CodigoInformacao = 4 Then
                            Dim daldad As New InovarProfissionalDAL.DAL.Habilitacao(InovarProfissionalDAL.DAL.Habilitacao.Columns.Fk_Matricula, IDMatricula)
                            If daldad.DataCartaCursoHasValue Then DataInformacao = daldad.DataCartaCurso
                        End If
                    ElseIf ProgramaRecorrente Then
                        CodigoInformacao = ServicoMISI.DaCodMISISituacaoMatriculaConcluiuCursoRecorrente(IDMatricula, IDTurma)
                        DataInformacao = DataFimAnoLectivo
                        'pode concluir o curso ao longo do ano letivo
                        If CodigoInformacao = 4 Then
                            Dim daldad As New InovarRecorrenteDAL.DAL.HabilitacoesRecorrente(InovarRecorrenteDAL.DAL.HabilitacoesRecorrente.Columns.Fk_Aluno, IDAluno)
                            ' The recurrent record is looked up by student rather than by
                            ' enrolment. A DataCartaCurso equal to 01/01/1900 is treated like an
                            ' absent date, so the end of the school year is kept.
                            If daldad.DataCartaCursoHasValue AndAlso daldad.DataCartaCurso <> #01/01/1900# Then DataInformacao = daldad.DataCartaCurso
                        End If
                    Else
                        If Secundario Then

                            ' Secondary students take both the code and the date from MISIService,
                            ' evaluated at the end of the school year.
                            Dim situacaoMISI = New MISIService().VerificaSituacaoAluno(IDMatricula, DataFimAnoLectivo)
                            CodigoInformacao = situacaoMISI.CodigoSituacaoMISI
                            DataInformacao = situacaoMISI.DataSituacao
                        Else
                            CodigoInformacao = ServicoMISI.VerificaAlunoTransitaAno_Basico(IDMatricula)
                            DataInformacao = DataFimAnoLectivo
                        End If
                    End If
                    SituacaoActual = <SituacaoActual DataAnotacao=<%= InovarServices.UtilXml.FormataData(DataInformacao) %>><%= CodigoInformacao %></SituacaoActual>
                ElseIf alunoPIEF Then
                    ' From school year 2012 on, DataMaxima is passed as the limit; for earlier
                    ' years an empty string is passed. The call returns a pair holding the code
                    ' and the annotation date.
                    Dim codInfo_dataAnotacao = ServicoMISI.VerificaAlunoTransitaAno_PIEF(IDMatricula, If(AnoLectivo >= 2012, DataMaxima, ""))
                    Dim CodigoInformacao As Integer = codInfo_dataAnotacao.Item1
                    dataAnotacao = codInfo_dataAnotacao.Item2

                    ' A PIEF result of 0 falls back to situation 1 with the stored annotation
                    ' date. If that date is empty too, DataMaxima is used.
                    If CodigoInformacao = 0 Then
                        CodigoInformacao = 1
                        dataAnotacao = ValoresSituacao(1)
                    End If
                    If dataAnotacao = "" Then dataAnotacao = DataMaxima
                    SituacaoActual = <SituacaoActual DataAnotacao=<%= InovarServices.UtilXml.FormataData(dataAnotacao) %>><%= CodigoInformacao %></SituacaoActual>
                Else
                    ' Outside the final moment and PIEF, an empty stored date falls back to
                    ' today's date, not to DataMaxima.
                    dataAnotacao = ValoresSituacao(1)
                    If dataAnotacao = "" Then dataAnotacao = Date.Now.Date
                    SituacaoActual = <SituacaoActual DataAnotacao=<%= InovarServices.UtilXml.FormataData(dataAnotacao) %>>1</SituacaoActual>
                End If

            ' Codes 6, 7 and 8 all use the stored date, falling back to DataMaxima, and output
            ' their own fixed code.
            Case 6
                dataAnotacao = ValoresSituacao(1)
                If dataAnotacao = "" Then dataAnotacao = DataMaxima
                SituacaoActual = <SituacaoActual DataAnotacao=<%= InovarServices.UtilXml.FormataData(dataAnotacao) %>>6</SituacaoActual>

            Case 7
                dataAnotacao = ValoresSituacao(1)
                If dataAnotacao = "" Then dataAnotacao = DataMaxima

                SituacaoActual = <SituacaoActual DataAnotacao=<%= InovarServices.UtilXml.FormataData(dataAnotacao) %>>7</SituacaoActual>

            Case 8
                dataAnotacao = ValoresSituacao(1)
                If dataAnotacao = "" Then dataAnotacao = DataMaxima

                SituacaoActual = <SituacaoActual DataAnotacao=<%= InovarServices.UtilXml.FormataData(dataAnotacao) %>>8</SituacaoActual>

                ' The transfer uses index 3 as the Destino attribute and index 2 as the element
                ' text.
                TransferidoPara = <TransferidoPara Destino=<%= ValoresSituacao(3) %>><%= ValoresSituacao(2) %></TransferidoPara>

            Case 10
                'transitado sem nova matrícula
                SituacaoActual = <SituacaoActual>10</SituacaoActual>
            Case 9, 11
                'anulada ou Excluída (não matriculado?)
                dataAnotacao = ValoresSituacao(1)
                If dataAnotacao = "" Then dataAnotacao = DataMaxima
                ' The code text is copied from the split string as it stands, so 9 and 11 each
                ' keep their own value.
                SituacaoActual = <SituacaoActual DataAnotacao=<%= InovarServices.UtilXml.FormataData(dataAnotacao) %>><%= ValoresSituacao(0) %></SituacaoActual>

            Case 15
                'Transferências Fora do Território Nacional
                dataAnotacao = ValoresSituacao(1)
                If dataAnotacao = "" Then dataAnotacao = DataMaxima
                ' Code 15 follows the same pattern as 9 and 11, echoing the stored code with a
                ' date that falls back to DataMaxima.
                SituacaoActual = <SituacaoActual DataAnotacao=<%= InovarServices.UtilXml.FormataData(dataAnotacao) %>><%= ValoresSituacao(0) %></SituacaoActual>
            Case Else
                ' No other branch has set dataAnotacao by this point, so it is still empty and
                ' always becomes DataMaxima. Any unlisted code, for example 3, is exported as
                ' situation 1.
                If dataAnotacao = "" Then dataAnotacao = DataMaxima
                SituacaoActual = <SituacaoActual DataAnotacao=<%= InovarServices.UtilXml.FormataData(dataAnotacao) %>>1</SituacaoActual>
        End Select

        ' DataMaxima is converted to a date for this call only; the situation branches above keep
        ' it as a string.
        Dim InscricoesTurma = InscricaoTurma(InscM, IDTurma, IDMatricula, IDAluno, CodigoTurmaMisi, IDAno, InovarServices.GLOBAL_.UtilService.CDateMinha(DataMaxima), ListaClassificacoesBasico, ListaClassificacoesSecundario, ProgramaProfissional, ProgramaRecorrente, ListaFaltasSecundario, ListaFaltasProfissional, ListaFaltasRecorrente, ListaTurmaAgrupadasMISI, acores)

        Dim InformacaoEscolaridade As XElement = Nothing
        ' The selection order matters: professional, then recurrent, then CEF years, then
        ' vocational, secondary, PIEF, integrated artistic teaching, and finally regular basic. A
        ' CEF year wins even when Secundario is true.
        If ProgramaProfissional Then
            InformacaoEscolaridade = SecundarioProfissional(IDAno, CodCursoProfissional_ME)
        ElseIf ProgramaRecorrente Then
            'Obtém o regime do aluno 
            Dim regimeMISI = DaRegimeAlunoRecorrente(IDMatricula)
            InformacaoEscolaridade = SecundarioRecorrente(CodCursoProfissional_ME, regimeMISI, IDAno - 4)
        Else
            ' VerificaNivelPeloAno returns a lookup keyed by NivelEnsino, and only its
            ' VocacionalCC entry is read. It is evaluated even when the CEF branch is taken.
            Dim vocacional = New InovarServices.EnsinoBasico.TurmaServiceNovoLayout().VerificaNivelPeloAno(IDAno)(InovarServices.EnsinoBasico.NivelEnsino.VocacionalCC)

            If InovarServices.GLOBAL_.UtilService.VerificaSeAnoCEF(IDAno) Then
                InformacaoEscolaridade = RegularCEF(IDTurma, IDAno)
            Else

                If vocacional Then
                    InformacaoEscolaridade = RegularVocacional(IDTurma, IDAno)
                ElseIf Secundario Then
                    InformacaoEscolaridade = RegularSecundario(IDAno, IDTurma, IDMatricula, InovarServices.GLOBAL_.UtilService.CDateMinha(DataMaxima))
                ElseIf alunoPIEF Then
                    ' PIEF uses the year taken from the class enrolment, not IDAno.
                    InformacaoEscolaridade = RegularPIEFEB(IDTurma, idAnoNaTurmaMatricula)
                Else
                    Dim matriculaEB As New InovarDal.DALENSINOBASICO.Matricula(IDMatricula)
                    If matriculaEB.EnsinoArtisticoIntegrado Then
                        InformacaoEscolaridade = RegularEBEnsinoArticuladoIntegrado(IDMatricula)
                    Else
                        InformacaoEscolaridade = RegularEB(IDAno)
                    End If
                End If
            End If

        End If

        ' LINQ to XML ignores Nothing content, so TransferidoPara only appears for code 8.
        ' InformacaoEscolaridade or SituacaoActual would simply be omitted if either were Nothing.
        Return <InformacaoEscolar>
                       <Escola><%= CodigoEscola %></Escola>
                       <%= InformacaoEscolaridade %>
                       <NumeroMatriculas><%= numMatr %></NumeroMatriculas>
                       <%= SituacaoActual %>
                       <%= TransferidoPara %>
                       <TrabEstudante><%= InovarServices.UtilXml.ConvertBooleanParaTexto(TrabEstudante) %></TrabEstudante>
                       <BeneficiarioSASE><%= EscalaoAse %></BeneficiarioSASE>
                       <NecessidadesEspeciais ReduzTurma=<%= reduzTurma %>><%= InovarServices.UtilXml.ConvertBooleanParaTexto(NEE) %></NecessidadesEspeciais>
                       <CurriculoAlternativo><%= InovarServices.UtilXml.ConvertBooleanParaTexto(CurriculoAlterantivo) %></CurriculoAlternativo>
                       <AEC><%= InovarServices.UtilXml.ConvertBooleanParaTexto(aec) %></AEC>
                       <InscricaoTurmas><%= InscricoesTurma %></InscricaoTurmas>
                   </InformacaoEscolar>
    End Function

    ''' <summary>
    ''' Reduced form that always reports situation 1 and returns only the schooling block and the
    ''' situation. Note that Secundario comes before ProgramaRecorrente here, which is the reverse
    ''' of the order in Matricula.
    ''' </summary>
    Public Function Matricula_0M(ProgramaProfissional As Boolean, Secundario As Boolean, ProgramaRecorrente As Boolean,
        IDAno As Integer, idAnoNaTurmaMatricula As Integer, IDMatricula As Integer,
        IDTurma As Integer, IDAluno As Integer, AnoLectivo As Integer, DataMaxima As String, CodCursoProfissional_ME As Integer, alunoPIEF As Boolean) As XElement

        Dim ValoresSituacao() As String = Nothing
        Dim dataAnotacao = ""

        ' The regular branch uses the general situation query for both basic and secondary
        ' students.
        If ProgramaProfissional Then
            'ultimos valores de situação
            ValoresSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoProfissional(IDMatricula, DataMaxima), "#")
        ElseIf ProgramaRecorrente Then
            'ultimos valores de situação
            ValoresSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoRecorrente(IDMatricula, DataMaxima), "#")
        Else
            'ultimos valores de situação
            ValoresSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaAluno(IDMatricula, DataMaxima), "#")
        End If

        Dim SituacaoActual As XElement = Nothing

        ' Only the date from index 1 is used; the stored code is ignored. An empty date falls back
        ' to DataMaxima.
        dataAnotacao = ValoresSituacao(1)
        If dataAnotacao = "" Then dataAnotacao = DataMaxima

        SituacaoActual = <SituacaoActual DataAnotacao=<%= InovarServices.UtilXml.FormataData(dataAnotacao) %>>1</SituacaoActual>

        Dim InformacaoEscolaridade As XElement = Nothing
        If ProgramaProfissional Then
            InformacaoEscolaridade = SecundarioProfissional(IDAno, CodCursoProfissional_ME)
        ElseIf ProgramaRecorrente Then
            'Obtém o regime do aluno 
            Dim regimeMISI = DaRegimeAlunoRecorrente(IDMatricula)
            InformacaoEscolaridade = SecundarioRecorrente(CodCursoProfissional_ME, regimeMISI, IDAno - 4)
        Else
            Dim vocacional = New InovarServices.EnsinoBasico.TurmaServiceNovoLayout().VerificaNivelPeloAno(IDAno)(InovarServices.EnsinoBasico.NivelEnsino.VocacionalCC)
            ' Unlike Matricula, Secundario is checked before the CEF year test, so a secondary
            ' enrolment never reaches RegularCEF here.
            If Secundario Then
                InformacaoEscolaridade = RegularSecundario(IDAno, IDTurma, IDMatricula, InovarServices.GLOBAL_.UtilService.CDateMinha(DataMaxima))
            Else
                If InovarServices.GLOBAL_.UtilService.VerificaSeAnoCEF(IDAno) Then
                    InformacaoEscolaridade = RegularCEF(IDTurma, IDAno)
                Else

                    If vocacional Then
                        InformacaoEscolaridade = RegularVocacional(IDTurma, IDAno)
                    ElseIf alunoPIEF Then
                        InformacaoEscolaridade = RegularPIEFEB(IDTurma, idAnoNaTurmaMatricula)
                    Else
                        Dim matriculaEB As New InovarDal.DALENSINOBASICO.Matricula(IDMatricula)
                        If matriculaEB.EnsinoArtisticoIntegrado Then
                            InformacaoEscolaridade = RegularEBEnsinoArticuladoIntegrado(IDMatricula)
                        Else
                            InformacaoEscolaridade = RegularEB(IDAno)
                        End If
                    End If
                End If
            End If

        End If

        Return <InformacaoEscolar>
                       <%= InformacaoEscolaridade %>
                       <%= SituacaoActual %>
                   </InformacaoEscolar>
    End Function

    ''' <summary>
    ''' EFA form: the situation query receives both DataMaxima and DataLimiteMomentoZero. The
    ''' situation is always 1, and the schooling block depends only on the class.
    ''' </summary>
    Public Function Matricula_0M_EFA(IDMatricula As Integer, IDTurma As Integer, IDAluno As Integer,
        DataMaxima As String, ByVal DataLimiteMomentoZero As String, CodCursoMISI As Integer) As XElement

        Dim dataAnotacao = ""

        'ultimos valores de situação
        Dim ValoresSituacao() As String = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoEFA(IDMatricula, DataMaxima, DataLimiteMomentoZero), "#")

        Dim SituacaoActual As XElement = Nothing

        dataAnotacao = ValoresSituacao(1)
        ' The fallback here is the momento-zero limit, not DataMaxima.
        If dataAnotacao = "" Then dataAnotacao = DataLimiteMomentoZero

        SituacaoActual = <SituacaoActual DataAnotacao=<%= InovarServices.UtilXml.FormataData(dataAnotacao) %>>1</SituacaoActual>

        Dim InformacaoEscolaridade As XElement = Nothing

        InformacaoEscolaridade = RegularEFA(IDTurma)

        Return <InformacaoEscolar>
                       <%= InformacaoEscolaridade %>
                       <%= SituacaoActual %>
                   </InformacaoEscolar>
    End Function

    ''' <summary>
    ''' Reads the enrolment date straight from the MatriculaDecLei357 record instead of calling
    ''' ServicoMISI, and always reports situation 1.
    ''' </summary>
    Public Function Matricula_0M_DecLei357(IDMatricula As Integer, Modalidade As Integer, ByVal DataLimiteMomentoZero As String) As XElement
        Dim dataAnotacao = ""
        Dim dalMat = New InovarDal.DALENSINOBASICO.MatriculaDecLei357(IDMatricula)

        If dalMat.DataMatriculaHasValue Then
            ' The date is turned into a day-month-year string so it passes through the same
            ' FormataData path as the other string dates.
            dataAnotacao = dalMat.DataMatricula.To_ddmmyyyy_ZeroPadded()
        End If

        Dim SituacaoActual As XElement = Nothing

        ' Enrolments with no stored DataMatricula fall back to the momento-zero limit date.
        If dataAnotacao = "" Then dataAnotacao = DataLimiteMomentoZero

        SituacaoActual = <SituacaoActual DataAnotacao=<%= InovarServices.UtilXml.FormataData(dataAnotacao) %>>1</SituacaoActual>

        Dim InformacaoEscolaridade As XElement = Nothing

        ' The schooling block depends only on Modalidade, not on the enrolment, class or year.
        InformacaoEscolaridade = RegularDecLei357(Modalidade)

        Return <InformacaoEscolar>
                       <%= InformacaoEscolaridade %>
                       <%= SituacaoActual %>
                   </InformacaoEscolar>

    End Function
#End Region

End Class
