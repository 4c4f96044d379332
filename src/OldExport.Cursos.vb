Imports InovarDal
Imports InovarServices
Imports InovarServices.GLOBAL_
Imports InovarServices.DALDTOs
Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Dates

Partial Public Class OldExport

    ' The course blocks and the moment-zero and Dec Lei 357 enrolment blocks are written the same
    ' way in the 2019/20 format, so they are taken from OldExport1920, which keeps no state of
    ' its own besides the same ExportacaoMISIService.
    Private Formato1920 As New OldExport1920

    Public Function RegularEB(ByVal IDAno As Integer) As XElement
        Return Formato1920.RegularEB(IDAno)
    End Function

    Public Function RegularSecundario(ByVal IDAno As Integer, ByVal IDTurmaInicial As Integer, ByVal IDMatricula As Integer, ByVal DataMomento As Date) As XElement
        Return Formato1920.RegularSecundario(IDAno, IDTurmaInicial, IDMatricula, DataMomento)
    End Function

    Public Function RegularCEF(ByVal IDTurma As Integer, ByVal IDAno As Integer) As XElement
        Return Formato1920.RegularCEF(IDTurma, IDAno)
    End Function

    Public Function RegularVocacional(ByVal IDTurma As Integer, ByVal IDAno As Integer) As XElement
        Return Formato1920.RegularVocacional(IDTurma, IDAno)
    End Function

    Public Function RegularPIEFEB(ByVal IDTurma As Integer, ByVal idAnoNaTurmaMatricula As Integer) As XElement
        Return Formato1920.RegularPIEFEB(IDTurma, idAnoNaTurmaMatricula)
    End Function

    Public Function RegularEBEnsinoArticuladoIntegrado(ByVal pkMatricula As Integer) As XElement
        Return Formato1920.RegularEBEnsinoArticuladoIntegrado(pkMatricula)
    End Function

    Public Function SecundarioProfissional(ByVal IDAno As Integer, ByVal CodCurso As Integer) As XElement
        Return Formato1920.SecundarioProfissional(IDAno, CodCurso)
    End Function

    Public Function SecundarioRecorrente(ByVal CodCurso As Integer, ByVal regime As Integer, ByVal ano As Integer) As XElement
        Return Formato1920.SecundarioRecorrente(CodCurso, regime, ano)
    End Function

    Public Function Matricula_0M_EFA(ByVal IDMatricula As Integer, ByVal IDTurma As Integer, ByVal IDAluno As Integer, ByVal DataMaxima As String, ByVal DataLimiteMomentoZero As String, ByVal CodCursoMISI As Integer) As XElement
        Return Formato1920.Matricula_0M_EFA(IDMatricula, IDTurma, IDAluno, DataMaxima, DataLimiteMomentoZero, CodCursoMISI)
    End Function

    ''' <summary>
    ''' The callers pass the class key as the modality, as in every later format.
    ''' </summary>
    Public Function Matricula_0M_DecLei357(ByVal IDMatricula As Integer, ByVal Modalidade As Integer, ByVal DataLimiteMomentoZero As String) As XElement
        Return Formato1920.Matricula_0M_DecLei357(IDMatricula, Modalidade, DataLimiteMomentoZero)
    End Function

    ''' <summary>
    ''' Status from the enrolment record (1, or 4/5 once the course ended) and DL357 block as in the
    ''' 2019/20 format; at moments 2 to 4 the class enrolments are this format's own
    ''' InscricaoTurmaDecLei357 for period P1 to P3. The callers pass the class key as IDModalidade,
    ''' as in every later format.
    ''' </summary>
    Public Function Matricula_DecLei357(ByVal MomentoExportacao As Integer, ByVal CodigoEscola As String, ByVal AnoLectivo As Integer, ByVal IDMatricula As Integer,
                                        ByVal IDModalidade As Integer, ByVal CodigoTurmaMisi As String, ByVal DataMaxima As String, ByVal DataLimiteMomentoZero As String) As XElement
        Dim informacao = Formato1920.Matricula_DecLei357(MomentoExportacao, CodigoEscola, AnoLectivo, IDMatricula, IDModalidade, CodigoTurmaMisi, DataMaxima, DataLimiteMomentoZero)
        If MomentoExportacao = 4 Then DataMaxima = CStr(UtilService.CDateMinha("31-07-" & AnoLectivo + 1))
        If MomentoExportacao >= 2 Then informacao.Element("InscricaoTurmas").ReplaceNodes(InscricaoTurmaDecLei357(IDMatricula, CDate(DataMaxima), "P" & (MomentoExportacao - 1), CodigoTurmaMisi))
        Return informacao
    End Function

    ''' <summary>
    ''' Builds InformacaoEscolar for an EFA enrolment. The status comes from the "#" string of
    ''' DaValoresSituacaoMatriculaAlunoEFA, the course block from the class, and the class
    ''' enrolment from InscricaoTurmaEFA with the student's subjects. Returns Nothing when an
    ''' enrolled student's class ended before the export moment began, so the caller leaves the
    ''' student out. This format passes no ASE bracket for EFA, so BeneficiarioSASE is 0.
    ''' </summary>
    Public Function Matricula_EFA(ByVal MomentoExportacao As Integer, ByVal AnoLectivo As Integer, ByVal IDMatricula As Integer,
                                  ByVal IDTurma As Integer, ByVal CodigoTurmaMisi As String, ByVal CodigoEscola As String, ByVal IDAluno As Integer,
                                  ByVal DataMaxima As String, ByVal DataLimiteMomentoZero As String, ByVal DataMinimaMomentoExportacao As Date,
                                  ByVal NEE As Boolean, ByVal ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI))) As XElement

        Dim TipoAval As String = ""
        Select Case MomentoExportacao
            Case 2
                TipoAval = "P1"
            Case 3
                TipoAval = "P2"
            Case 4
                TipoAval = "P3"
                ' Moment 4 runs to 31 July of the next year, as the EFA class window of this
                ' format does. "+" binds before "&", so AnoLectivo 2017 gives "31-07-2018".
                DataMaxima = CStr(UtilService.CDateMinha("31-07-" & AnoLectivo + 1))
        End Select

        ' An enrolment without subjects still gets its Turma, with an empty Avaliacao.
        Dim Disciplinas As New List(Of DTODisciplinaProfessorTurmaMISI)
        If ListaDisciplinasAlunosEFA.ContainsKey(IDMatricula) Then Disciplinas = ListaDisciplinasAlunosEFA(IDMatricula)

        ' Part 0 is the status code, part 1 its date (may be empty); for code 8, part 2 is the
        ' destination and part 3 the Destino attribute.
        Dim Valores() As String = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoEFA(IDMatricula, DataMaxima, DataLimiteMomentoZero), "#")
        Dim Data As String = Valores(1)
        Dim Situacao As XElement = Nothing
        Dim TransferidoPara As XElement = Nothing

        ' Codes not listed write no SituacaoActual.
        Select Case CInt(Valores(0))
            Case 1
                Dim Matric As EFAOrmModel.Matricula = DataAcessFactorys.EFAFactory.GetMatriculaById(IDMatricula)
                Dim Turma As EFAOrmModel.Turma = DataAcessFactorys.EFAFactory.GetTurmaById(Matric.IdTurma)
                Dim Limite As Date = UtilService.CDateMinha(DataMaxima)
                If Turma.Fim < DataMinimaMomentoExportacao Then Return Nothing

                ' Still enrolled: 1, or 10 dated DataMaxima at P3. A course completed by DataMaxima
                ' gives 4 at its completion date; otherwise a class ended early (Termo) by
                ' DataMaxima gives 5 at its end date. A later end is not reported yet.
                Dim Codigo As Integer = 1
                If MomentoExportacao = 4 Then Codigo = 10 : Data = DataMaxima
                If Matric.DataFinalizacaoCurso IsNot Nothing Then
                    If CType(Matric.DataFinalizacaoCurso, DateTime) <= Limite Then
                        Codigo = 4
                        Data = CType(Matric.DataFinalizacaoCurso, DateTime).To_ddmmyyyy_ZeroPadded
                    End If
                ElseIf Turma.Termo AndAlso Turma.Fim <= Limite Then
                    Codigo = 5
                    Data = Turma.Fim.To_ddmmyyyy_ZeroPadded
                End If
                If Data = "" Then Data = DataLimiteMomentoZero
                Situacao = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(CDate(Data)) %>><%= Codigo %></SituacaoActual>
            Case 6
                ' A withdrawal is written without a date.
                Situacao = <SituacaoActual>6</SituacaoActual>
            Case 10
                ' Rejected at moment 0 is exported as 12.
                Situacao = <SituacaoActual>12</SituacaoActual>
            Case 7, 8, 9, 11, 15
                ' Only code 15 falls back to DataMaxima; the others to the moment-zero limit.
                If Data = "" Then Data = If(CInt(Valores(0)) = 15, DataMaxima, DataLimiteMomentoZero)
                Situacao = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(CDate(Data)) %>><%= Valores(0) %></SituacaoActual>
                If CInt(Valores(0)) = 8 Then TransferidoPara = <TransferidoPara Destino=<%= Valores(3) %>><%= Valores(2) %></TransferidoPara>
        End Select

        Return <InformacaoEscolar>
                   <Escola><%= CodigoEscola %></Escola>
                   <%= Formato1920.RegularEFA(IDTurma) %>
                   <NumeroMatriculas>1</NumeroMatriculas>
                   <%= Situacao %>
                   <%= TransferidoPara %>
                   <TrabEstudante><%= UtilXml.ConvertBooleanParaTexto(False) %></TrabEstudante>
                   <BeneficiarioSASE>0</BeneficiarioSASE>
                   <NecessidadesEspeciais ReduzTurma="2"><%= UtilXml.ConvertBooleanParaTexto(NEE) %></NecessidadesEspeciais>
                   <CurriculoAlternativo><%= UtilXml.ConvertBooleanParaTexto(False) %></CurriculoAlternativo>
                   <AEC>false</AEC>
                   <InscricaoTurmas><%= InscricaoTurmaEFA(IDTurma, IDMatricula, UtilService.CDateMinha(DataMaxima), TipoAval, CodigoTurmaMisi, Disciplinas) %></InscricaoTurmas>
               </InformacaoEscolar>

    End Function

End Class
