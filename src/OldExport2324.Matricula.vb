' Builds the InformacaoEscolar XML element that describes one student's enrolment in an export.
' Matricula gets a '#'-separated situation string and an enrolment count from ServicoMISI,
' choosing the queries by programme flags. It turns the situation code into a SituacaoActual
' element, plus TransferidoPara for code 8. It then picks a level element through the class's
' Regular and Secundario helpers, adds the class inscriptions from InscricaoTurma and assembles
' everything in a fixed order. The Matricula_0M variants build a reduced element holding only the
' level element and a SituacaoActual fixed at code 1. They differ in where the level and the
' fallback date come from.
Imports InovarServices
Imports InovarDal
Imports InovarServices.EnsinoBasico
Imports InovarServices.EnsinoSecundario
Imports InovarServices.GLOBAL_
Imports InovarServices.GLOBAL_.UtilService
Imports InovarDal.TiposAuxiliares
Imports SubSonic
Imports SubSonic.Utilities
Imports InovarMais.Core.Extensions

Partial Public Class OldExport2324

    ''' <summary>
    ''' DataMaxima arrives as text. It is the fallback date for most situation codes, and it is
    ''' parsed with CDateMinha before being passed to InscricaoTurma and RegularSecundario. The
    ''' classification and absence dictionaries are only forwarded to InscricaoTurma. The programme
    ''' flags are tested in the order professional, recurrent, then secondary, so a true
    ''' ProgramaProfissional takes precedence over the others.
    ''' </summary>
    Public Function Matricula(ProgramaProfissional As Boolean, ProgramaRecorrente As Boolean, Secundario As Boolean, IDAno As Integer, idAnoNaTurmaMatricula As Integer, IDMatricula As Integer, IDTurma As Integer, CodigoTurmaMisi As String, CodigoEscola As String, IDAluno As Integer, AnoLectivo As Integer,
                              MomentoExportacao As Integer,
                              DataInicioAnoLectivo As DateTime, DataFimAnoLectivo As DateTime,
                              DataMaxima As String,
                              TrabEstudante As Boolean,
                              EscalaoAse As Integer,
                              NEE As Boolean,
                              Despacho_50 As Integer,
                              CodCursoProfissional_ME As Integer,
                              CurriculoAlterantivo As Boolean,
                              ListaClassificacoesBasico As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOClassificacoesMISI)),
                              ListaClassificacoesSecundario As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOClassificacoesMISI)),
                              ListaFaltasSecundario As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOFaltasMISI)),
                              ListaFaltasProfissional As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOFaltasMISI)),
                              ListaFaltasRecorrente As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOFaltasMISI)),
        alunoPIEF As Boolean, ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), acores As Boolean, reduzTurma As Integer, aec As Boolean) As System.Xml.Linq.XElement


        ' Starts at 1, but each of the three branches below overwrites it with a ServicoMISI
        ' count.
        Dim numeroVezesMatriculado As Integer = 1
        Dim ResultadoSituacao() As String = Nothing

        Dim AnotacaoEscolar As System.Xml.Linq.XElement
        Dim TransferidoPara As System.Xml.Linq.XElement

        Dim DataAnotacao As String = ""
        Dim tipoMomentoExportacao As String = ""

        ' Maps the export moment to the period code passed to InscricaoTurma: 2, 3 and 4 give P1,
        ' P2 and P3, and any other moment leaves the code empty.
        Select Case MomentoExportacao

            Case 2 'MTM2
                tipoMomentoExportacao = "P1"
            Case 3 'MTM3
                tipoMomentoExportacao = "P2"
            Case 4 'MTM4
                tipoMomentoExportacao = "P3"
            Case Else

        End Select


        If ProgramaProfissional = True Then

            ' Professional and recurrent counts are looked up by student, year and class, while
            ' the regular branch below passes the enrolment ID instead of the class.
            numeroVezesMatriculado = ServicoMISI.DaNumeroMatriculasAlunosProfissional(IDAluno, IDAno, IDTurma)

            ' The situation string is split on '#'. Part 0 is the numeric situation code and part
            ' 1 a date text that may be empty. Parts 2 and 3 are read only for code 8, as the
            ' transfer element's text and its Destino attribute.
            ResultadoSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoProfissional(IDMatricula, DataMaxima), "#")

        ElseIf ProgramaRecorrente = True Then

            numeroVezesMatriculado = ServicoMISI.DaNumeroMatriculasAlunosRecorrente(IDAluno, IDAno, IDTurma)

            ResultadoSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoRecorrente(IDMatricula, DataMaxima), "#")

        Else

            numeroVezesMatriculado = ServicoMISI.DaNumeroMatriculasAlunos(IDAluno, IDMatricula, IDAno)

            If (Secundario = True) Then

                ResultadoSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaSecundario(IDMatricula, DataMaxima), "#")

            Else

                ResultadoSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaAluno(IDMatricula, DataMaxima), "#")

            End If

        End If

        ' Caps the count at 5, so a student counted 7 times is exported with NumeroMatriculas 5;
        ' counts of 5 or less pass through unchanged.
        If numeroVezesMatriculado > 5 Then

            numeroVezesMatriculado = 5

        End If

        AnotacaoEscolar = Nothing
        TransferidoPara = Nothing

        ' CInt on part 0 selects the branch. Every branch sets AnotacaoEscolar; only code 8 also
        ' sets TransferidoPara, which otherwise stays Nothing and adds no element to the output.
        Select Case CInt(ResultadoSituacao(0))

            Case 1

                ' For code 1 at export moment 4, the situation is replaced by a final one whose
                ' code and date come from a programme-specific lookup.
                If MomentoExportacao = 4 Then

                    ' 3º Momento

                    Dim CodigoSituacaoMISI As Integer = 0
                    Dim DataSituacaoFinal As DateTime

                    If ProgramaProfissional = True Then
                        'ProgramaProfissional

                        CodigoSituacaoMISI = ServicoMISI.DaCodMISISituacaoMatriculaConcluiuCurso(IDMatricula, IDTurma)

                        ' The end of the school year is the default date. For code 4 it is
                        ' replaced by the course certificate date when this enrolment's
                        ' Habilitacao record has one.
                        DataSituacaoFinal = DataFimAnoLectivo

                        If CodigoSituacaoMISI = 4 Then

                            Dim habilitacao As New InovarProfissionalDAL.DAL.Habilitacao(InovarProfissionalDAL.DAL.Habilitacao.Columns.Fk_Matricula, IDMatricula)

                            If habilitacao.DataCartaCursoHasValue Then

                                DataSituacaoFinal = habilitacao.DataCartaCurso

                            End If

                        End If

                    ElseIf ProgramaRecorrente = True Then
                        'ProgramaRecorrente

                        CodigoSituacaoMISI = ServicoMISI.DaCodMISISituacaoMatriculaConcluiuCursoRecorrente(IDMatricula, IDTurma)

                        DataSituacaoFinal = DataFimAnoLectivo

                        If CodigoSituacaoMISI = 4 Then

                            ' Unlike the professional branch, the record is loaded by student
                            ' rather than by enrolment. The literal placeholder date in the test
                            ' is treated as absent, which keeps the year-end date.
                            Dim habilitacao As New InovarRecorrenteDAL.DAL.HabilitacoesRecorrente(InovarRecorrenteDAL.DAL.HabilitacoesRecorrente.Columns.Fk_Aluno, IDAluno)

                            If habilitacao.DataCartaCursoHasValue AndAlso habilitacao.DataCartaCurso <> #1900-01-01# Then

                                DataSituacaoFinal = habilitacao.DataCartaCurso

                            End If

                        End If

                    ElseIf Secundario = True Then

                        ' For secondary students one call returns both the code and the date, so
                        ' the year-end date is only an input here, not a default.
                        Dim situacaoAlunoDTO = New InovarServices.EnsinoSecundario.MISIService().VerificaSituacaoAluno(IDMatricula, DataFimAnoLectivo)
                        CodigoSituacaoMISI = situacaoAlunoDTO.CodigoSituacaoMISI
                        DataSituacaoFinal = situacaoAlunoDTO.DataSituacao

                    Else

                        ' Basic education takes the year-transition check as the code and always
                        ' dates it at the end of the school year.
                        CodigoSituacaoMISI = ServicoMISI.VerificaAlunoTransitaAno_Basico(IDMatricula)

                        DataSituacaoFinal = DataFimAnoLectivo

                    End If

                    Dim situacaoActual As XElement
                    situacaoActual = New XElement("SituacaoActual",
                                             New XAttribute("DataAnotacao", UtilXml.FormataData(DataSituacaoFinal)),
                                             CodigoSituacaoMISI)

                    AnotacaoEscolar = situacaoActual

                ElseIf alunoPIEF = True Then

                    ' <SituacaoActual DataAnotacao="xxxxxxxxx">digito</SituacaoActual>

                    Dim ResultadoPIEF As Tuple(Of Integer, String) = ServicoMISI.VerificaAlunoTransitaAno_PIEF(IDMatricula, If(AnoLectivo >= 2012, DataMaxima, ""))
                    ' The PIEF lookup receives DataMaxima only when AnoLectivo is at or above the
                    ' threshold in the call, otherwise an empty string. It returns the code and a
                    ' date text.
                    Dim CodigoSituacaoMISI As Integer = ResultadoPIEF.Item1
                    DataAnotacao = ResultadoPIEF.Item2

                    ' A code of 0 means no result, so the student is exported as code 1, dated
                    ' from part 1 of the situation string. If that is also empty, the check below
                    ' falls back to DataMaxima.
                    If CodigoSituacaoMISI = 0 Then
                        ' Sem Resultado - Aluno está no projeto todo o ano
                        CodigoSituacaoMISI = 1
                        DataAnotacao = ResultadoSituacao(1)
                    End If

                    If DataAnotacao = "" Then
                        ' A data é a data da exportação
                        DataAnotacao = DataMaxima
                    End If

                    AnotacaoEscolar = New XElement("SituacaoActual",
                                             New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(DataAnotacao))),
                                             CodigoSituacaoMISI)

                Else

                    ' Code 1 outside moment 4 and outside PIEF is exported as 1 with the situation
                    ' date. An empty date becomes today's date, stored as text by implicit
                    ' conversion and read back by CDate, so both conversions follow the current
                    ' culture.
                    DataAnotacao = ResultadoSituacao(1)

                    If DataAnotacao = "" Then

                        ' Sem resultado

                        DataAnotacao = Date.Now.Date

                    End If

                    AnotacaoEscolar = New XElement("SituacaoActual",
                                             New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(DataAnotacao))),
                                             1)

                End If

            ' Codes 6, 7, 8, 9, 11 and 15 all take the date from part 1, with DataMaxima as
            ' fallback. They differ only in the code written and, for 8, the extra TransferidoPara
            ' element.
            Case 6

                ' Vai transferido para destino

                DataAnotacao = ResultadoSituacao(1)

                If DataAnotacao = "" Then
                    DataAnotacao = DataMaxima
                End If

                AnotacaoEscolar = New XElement("SituacaoActual",
                                             New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(DataAnotacao))),
                                              6)


            Case 7

                ' Está em aberto

                DataAnotacao = ResultadoSituacao(1)

                If DataAnotacao = "" Then

                    DataAnotacao = DataMaxima

                End If

                AnotacaoEscolar = New XElement("SituacaoActual",
                                             New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(DataAnotacao))),
                                              7)

            Case 8


                DataAnotacao = ResultadoSituacao(1)

                If DataAnotacao = "" Then
                    DataAnotacao = DataMaxima
                End If

                AnotacaoEscolar = New XElement("SituacaoActual",
                                             New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(DataAnotacao))),
                                              8)

                ' This needs at least four parts in the situation string: part 2 becomes the
                ' element text and part 3 its Destino attribute.
                TransferidoPara = New XElement("TransferidoPara",
                                               New XAttribute("Destino", ResultadoSituacao(3)),
                                               ResultadoSituacao(2))

            ' Code 10 is written without a DataAnotacao attribute.
            Case 10


                AnotacaoEscolar = New XElement("SituacaoActual",
                                               10)

            ' The element text here is part 0 as received, not the parsed integer. A part 0 of
            ' "09" would select this branch through CInt and still be written as 09.
            Case 9, 11

                DataAnotacao = ResultadoSituacao(1)

                If DataAnotacao = "" Then
                    DataAnotacao = DataMaxima
                End If

                AnotacaoEscolar = New XElement("SituacaoActual",
                                             New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(DataAnotacao))),
                                              ResultadoSituacao(0))

            Case 15

                DataAnotacao = ResultadoSituacao(1)

                If DataAnotacao = "" Then
                    DataAnotacao = DataMaxima
                End If

                AnotacaoEscolar = New XElement("SituacaoActual",
                                             New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(DataAnotacao))),
                                              ResultadoSituacao(0))


            ' DataAnotacao has not been assigned on this path, so the date is always DataMaxima,
            ' and any code not listed above is exported as 1.
            Case Else
                If DataAnotacao = "" Then
                    DataAnotacao = DataMaxima
                End If

                AnotacaoEscolar = New XElement("SituacaoActual",
                                             New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(DataAnotacao))),
                                              1)

        End Select


        ' INSCRIÇAO TURMAS
        Dim InscricaoTurmas As List(Of XElement) = InscricaoTurma(tipoMomentoExportacao, IDTurma, IDMatricula, IDAluno, CodigoTurmaMisi, IDAno, CDateMinha(DataMaxima), ListaClassificacoesBasico, ListaClassificacoesSecundario,
                                                                  ProgramaProfissional,
                                                                  ProgramaRecorrente,
                                                                  ListaFaltasSecundario, ListaFaltasProfissional, ListaFaltasRecorrente,
                                                                  ListaTurmaAgrupadasMISI, acores)

        'INFORMAÇAO ESCOLAR DE CADA NIVEL

        Dim RegularOuSecundario As XElement = Nothing

        ' The level element is chosen in this order: professional, recurrent, then for everything
        ' else CEF year, vocational level, secondary, PIEF, integrated artistic enrolment and
        ' plain basic. The first match wins.
        If ProgramaProfissional = True Then

            RegularOuSecundario = SecundarioProfissional(IDAno, CodCursoProfissional_ME)

        ElseIf ProgramaRecorrente = True Then

            ' The recurrent regime is read from the enrolment and passed on with the course code.
            Dim RegimeAluno = DaRegimeAlunoRecorrente(IDMatricula)

            ' The recurrent level receives the year ID reduced by 4, so an IDAno of 14 is passed
            ' as 10.
            RegularOuSecundario = SecundarioRecorrente(CodCursoProfissional_ME, RegimeAluno, IDAno - 4)

        Else

            Dim Vocacional As Boolean = False

            ' VerificaNivelPeloAno returns a lookup indexed by NivelEnsino. The Vocacional entry
            ' is read here but consulted only after the CEF test fails.
            Vocacional = New TurmaServiceNovoLayout().VerificaNivelPeloAno(IDAno)(NivelEnsino.Vocacional)

            If VerificaSeAnoCEF(IDAno) Then

                RegularOuSecundario = RegularCEF(IDTurma, IDAno)

            ElseIf Vocacional = True Then

                RegularOuSecundario = RegularVocacional(IDTurma, IDAno)

            Else

                If Secundario = True Then

                    RegularOuSecundario = RegularSecundario(IDAno, IDTurma, IDMatricula, CDateMinha(DataMaxima))

                Else

                    If alunoPIEF = True Then

                        ' PIEF students use the year of the class enrolment,
                        ' idAnoNaTurmaMatricula, instead of IDAno.
                        RegularOuSecundario = RegularPIEFEB(IDTurma, idAnoNaTurmaMatricula)

                    Else

                        ' Loads the basic enrolment record only to read its integrated artistic
                        ' flag. That flag routes the student to a level element built from the
                        ' enrolment rather than from the year.
                        Dim mat = New InovarDal.DALENSINOBASICO.Matricula(IDMatricula)

                        If mat.EnsinoArtisticoIntegrado Then
                            RegularOuSecundario = RegularEBEnsinoArticuladoIntegrado(IDMatricula)

                        Else
                            RegularOuSecundario = RegularEB(IDAno)

                        End If


                    End If


                End If

            End If

        End If


        'RECONSTROIR A INFO COMPLETA
        ' As expressões embebidas retiram xmlns das filhas; por último o InscricaoTurmas

        Dim InformacaoEscolar As XElement = <InformacaoEscolar>
                                                <Escola><%= CodigoEscola %></Escola>
                                                <%= RegularOuSecundario %>
                                                <NumeroMatriculas><%= numeroVezesMatriculado %></NumeroMatriculas>
                                                <%= AnotacaoEscolar %>
                                                <%= TransferidoPara %>
                                                <TrabEstudante><%= UtilXml.ConvertBooleanParaTexto(TrabEstudante) %></TrabEstudante>
                                                <BeneficiarioSASE><%= EscalaoAse %></BeneficiarioSASE>
                                                <NecessidadesEspeciais ReduzTurma=<%= reduzTurma %>><%= UtilXml.ConvertBooleanParaTexto(NEE) %></NecessidadesEspeciais>
                                                <CurriculoAlternativo><%= UtilXml.ConvertBooleanParaTexto(CurriculoAlterantivo) %></CurriculoAlternativo>
                                                <AEC><%= UtilXml.ConvertBooleanParaTexto(aec) %></AEC>
                                                <InscricaoTurmas><%= InscricaoTurmas %></InscricaoTurmas>
                                            </InformacaoEscolar>

        ' The returned element holds, in order: Escola, the level element, NumeroMatriculas,
        ' SituacaoActual, TransferidoPara when present, the student flags, BeneficiarioSASE, and
        ' NecessidadesEspeciais with its ReduzTurma attribute. Boolean values go through
        ' UtilXml.ConvertBooleanParaTexto.
        Return InformacaoEscolar

    End Function

    ''' <summary>
    ''' Reduced variant for the moment-zero export. It uses the same programme flags and level
    ''' choice, but writes no enrolment count, inscriptions or student flags, and the situation is
    ''' always code 1.
    ''' </summary>
    Public Function Matricula_0M(ProgramaProfissional As Boolean, Secundario As Boolean, ProgramaRecorrente As Boolean,
                                 IDAno As Integer, idAnoNaTurmaMatricula As Integer,
                                 IDMatricula As Integer, IDTurma As Integer,
                                 IDAluno As Integer, AnoLectivo As Integer,
                                 DataMaxima As String,
                                 CodCursoProfissional_ME As Integer,
                                 alunoPIEF As Boolean) As XElement

        Dim ResultadoSituacao() As String = Nothing

        Dim DataAnotacao As String = ""

        ' The Secundario flag is not consulted here: students outside the professional and
        ' recurrent programmes all use the basic situation query. Only part 1 of the result, the
        ' date, is used, with DataMaxima as fallback.
        If ProgramaProfissional = True Then

            ResultadoSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoProfissional(IDMatricula, DataMaxima), "#")

        ElseIf ProgramaRecorrente = True Then

            ResultadoSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoRecorrente(IDMatricula, DataMaxima), "#")

        Else
            ResultadoSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaAluno(IDMatricula, DataMaxima), "#")
        End If

        Dim AnotacaoEscolar As System.Xml.Linq.XElement = Nothing

        DataAnotacao = ResultadoSituacao(1)

        If DataAnotacao = "" Then
            DataAnotacao = DataMaxima
        End If

        AnotacaoEscolar = New XElement("SituacaoActual",
                                        New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(DataAnotacao))),
                                        1)

        Dim RegularOuSecundario As XElement = Nothing

        If ProgramaProfissional = True Then

            RegularOuSecundario = SecundarioProfissional(IDAno, CodCursoProfissional_ME)

        ElseIf ProgramaRecorrente = True Then

            Dim RegimeAluno = DaRegimeAlunoRecorrente(IDMatricula)

            RegularOuSecundario = SecundarioRecorrente(CodCursoProfissional_ME, RegimeAluno, IDAno - 4)

        Else

            Dim Vocacional As Boolean = False

            Vocacional = New TurmaServiceNovoLayout().VerificaNivelPeloAno(IDAno)(NivelEnsino.Vocacional)

            ' Unlike Matricula, secondary is tested here before the CEF and vocational checks. A
            ' secondary year therefore gets RegularSecundario even when VerificaSeAnoCEF or the
            ' vocational level would also hold for it.
            If Secundario = True Then

                RegularOuSecundario = RegularSecundario(IDAno, IDTurma, IDMatricula, CDateMinha(DataMaxima))

            Else
                If VerificaSeAnoCEF(IDAno) Then

                    RegularOuSecundario = RegularCEF(IDTurma, IDAno)

                ElseIf Vocacional = True Then

                    RegularOuSecundario = RegularVocacional(IDTurma, IDAno)
                Else

                    If alunoPIEF = True Then

                        RegularOuSecundario = RegularPIEFEB(IDTurma, idAnoNaTurmaMatricula)

                    Else
                        Dim mat = New InovarDal.DALENSINOBASICO.Matricula(IDMatricula)

                        If mat.EnsinoArtisticoIntegrado Then
                            RegularOuSecundario = RegularEBEnsinoArticuladoIntegrado(IDMatricula)

                        Else
                            RegularOuSecundario = RegularEB(IDAno)

                        End If

                    End If

                End If
            End If

        End If

        ' Only the level element and SituacaoActual are emitted, in that order.
        Dim InformacaoEscolar As XElement = <InformacaoEscolar>
                                                <%= RegularOuSecundario %>
                                                <%= AnotacaoEscolar %>
                                            </InformacaoEscolar>

        Return InformacaoEscolar

    End Function

    ''' <summary>
    ''' Moment-zero variant for EFA enrolments. The situation query also receives
    ''' DataLimiteMomentoZero, the level element comes from RegularEFA for the class, and the code
    ''' is always 1.
    ''' </summary>
    Public Function Matricula_0M_EFA(IDMatricula As Integer, IDTurma As Integer, IDAluno As Integer,
                                    DataMaxima As String,
                                    DataLimiteMomentoZero As String,
                                    CodCursoMISI As Integer) As XElement


        Dim DataAnotacao As String = ""
        Dim ResultadoSituacao() As String

        ResultadoSituacao = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoEFA(IDMatricula, DataMaxima, DataLimiteMomentoZero), "#")

        Dim AnotacaoEscolar As XElement = Nothing


        DataAnotacao = ResultadoSituacao(1)

        ' The fallback date here is the moment-zero limit, not DataMaxima.
        If DataAnotacao = "" Then

            DataAnotacao = DataLimiteMomentoZero
        End If

        AnotacaoEscolar = New XElement("SituacaoActual",
                                        New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(DataAnotacao))),
                                        1)

        Dim RegularOuSecundario As XElement = Nothing

        RegularOuSecundario = RegularEFA(IDTurma)

        Dim InformacaoEscolar As XElement = <InformacaoEscolar>
                                                <%= RegularOuSecundario %>
                                                <%= AnotacaoEscolar %>
                                            </InformacaoEscolar>

        Return InformacaoEscolar

    End Function

    ''' <summary>
    ''' Moment-zero variant for DecLei357 enrolments. It takes its date from the enrolment record
    ''' instead of a ServicoMISI query, and its level element from the modality alone.
    ''' </summary>
    Public Function Matricula_0M_DecLei357(IDMatricula As Integer, Modalidade As Integer, DataLimiteMomentoZero As String) As XElement
        Dim DataAnotacao As String = ""
        Dim matriculaDecLei357 = New InovarDal.DALENSINOBASICO.MatriculaDecLei357(IDMatricula)

        If matriculaDecLei357.DataMatriculaHasValue Then
            ' The stored enrolment date is turned into zero-padded day/month/year text and later
            ' parsed again by CDate, which reads it with the current culture. When the record has
            ' no date, the moment-zero limit is used instead.
            DataAnotacao = matriculaDecLei357.DataMatricula.To_ddmmyyyy_ZeroPadded
        End If

        Dim AnotacaoEscolar As XElement = Nothing

        If DataAnotacao = "" Then
            DataAnotacao = DataLimiteMomentoZero
        End If

        AnotacaoEscolar = New XElement("SituacaoActual",
                                        New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(DataAnotacao))),
                                        1)

        Dim RegularOuSecundario As XElement = Nothing

        RegularOuSecundario = RegularDecLei357(Modalidade)

        Dim InformacaoEscolar As XElement = <InformacaoEscolar>
                                                <%= RegularOuSecundario %>
                                                <%= AnotacaoEscolar %>
                                            </InformacaoEscolar>
        Return InformacaoEscolar

    End Function

    Public Function Matricula_EFA(
        MomentoExportacao As Integer, AnoLectivo As Integer, IDMatricula As Integer, IDTurma As Integer,
        CodigoTurmaMisi As String,
        CodigoEscola As String,
        IDAluno As Integer,
        DataMaxima As String,
        DataLimiteMomentoZero As String,
        DataMinimaMomentoExportacao As Date,
        NEE As Boolean,
        ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of DALDTOs.DTODisciplinaProfessorTurmaMISI)),
        ASE As Integer) As XElement


    End Function

End Class
