' Builds the school-enrolment XML fragments for an export moment: InformacaoEscolar for EFA and
' DecLei357 enrolments, and EnsinoMatricula blocks for pre-school, basic, secondary, CEF and
' vocational enrolments. Matricula_EFA and Matricula_DecLei357 each work out a situation code and
' an annotation date. They collect the class inscriptions through InscricaoTurmaEFA or
' InscricaoTurmaDecLei357, take the teaching-level block from RegularEFA or RegularDecLei357, and
' wrap everything in one InformacaoEscolar element. The Regular functions turn year ids and course
' types read through the MISI service into EnsinoMatricula blocks. At moment 4 both matricula
' builders replace the caller's DataMaxima with a fixed end-of-year date before any comparison.
Imports InovarServices
Imports InovarServices.GLOBAL_
Imports InovarDal
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.Xml.Linq
Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Strings
Imports InovarMais.Core.Extensions.Dates
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Constants

Partial Public Class OldExport2425

    ''' <summary>
    ''' Returns one InformacaoEscolar element for an EFA enrolment, or Nothing when the enrolment's
    ''' class ended before DataMinimaMomentoExportacao, so callers must handle Nothing. Only moments
    ''' 2, 3 and 4 get a period label; any other moment passes an empty Momento to
    ''' InscricaoTurmaEFA.
    ''' </summary>
    Public Function Matricula_EFA(ByVal MomentoExportacao As Integer,
                                 ByVal AnoLectivo As Integer,
                                 ByVal IDMatricula As Integer,
                                 ByVal IDTurma As Integer,
                                 ByVal CodigoTurmaMisi As String,
                                 ByVal CodigoEscola As String,
                                 ByVal IDAluno As Integer,
                                 ByVal DataMaxima As String,
                                 ByVal DataLimiteMomentoZero As String,
                                 ByVal DataMinimaMomentoExportacao As DateTime,
                                 ByVal NEE As Boolean,
                                 ByVal ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTODisciplinaProfessorTurmaMISI)),
                                 ByVal ASE As Integer) As XElement
        ' ordem is never changed, so NumeroMatriculas is always written as 1.
        Dim ordem As Integer = 1
        Dim DadosMatricula() As String = Nothing
        Dim data As String = ""
        Dim Momento As String = ""
        Dim DisciplinasMatriculadas As List(Of InovarServices.DALDTOs.DTODisciplinaProfessorTurmaMISI)
        Dim SitActual As XElement
        Dim TranfParaEstab As XElement

        Select Case MomentoExportacao
            Case 2
                Momento = "P1"
            Case 3
                Momento = "P2"
            Case 4
                Momento = "P3"
                ' At P3 the cutoff becomes 31 August of the following year, whatever DataMaxima
                ' was passed in. For AnoLectivo 2024 the text "31-08-2025" is parsed by CDateMinha
                ' and the result is stored back in the String parameter, which later CDate and
                ' CDateMinha calls parse again.
                DataMaxima = UtilService.CDateMinha("31-08-" & AnoLectivo + 1)
        End Select
        'Vai buscar as disciplinas onde está inscrito para este momento PX
        DisciplinasMatriculadas = New List(Of InovarServices.DALDTOs.DTODisciplinaProfessorTurmaMISI)
        ' A missing key keeps the empty list created above, so InscricaoTurmaEFA always receives a
        ' non-null list.
        If ListaDisciplinasAlunosEFA.ContainsKey(IDMatricula) = True Then
            DisciplinasMatriculadas = ListaDisciplinasAlunosEFA(IDMatricula)
        End If

        ' The service result is a "#"-separated record. Field 0 is the situation code and field 1
        ' its date, which may be empty; for transfers, fields 2 and 3 fill TransferidoPara. Field
        ' 0 must parse as an integer, or CInt throws.
        DadosMatricula = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoEFA(IDMatricula, DataMaxima, DataLimiteMomentoZero), "#")

        SitActual = Nothing
        TranfParaEstab = Nothing
        ' Any code not listed below leaves SitActual as Nothing, and the SituacaoActual element is
        ' then absent from the output.
        Select Case CInt(DadosMatricula(0))
            Case 1 'matriculado
                Dim ExisteDataFinal As Integer = 0
                ' For an active enrolment the situation is worked out again from the EFA enrolment
                ' and class records.
                Dim Matric As EFAOrmModel.Matricula = DataAcessFactorys.EFAFactory.GetMatriculaById(IDMatricula)
                Dim Turma As EFAOrmModel.Turma = DataAcessFactorys.EFAFactory.GetTurmaById(Matric.IdTurma)
                Dim DataFinal As DateTime


                ' Classes that finished before this export moment starts are dropped entirely by
                ' returning Nothing.
                If Turma.Fim < DataMinimaMomentoExportacao Then
                    Matricula_EFA = Nothing
                    Exit Function
                ElseIf Matric.DataFinalizacaoCurso IsNot Nothing Then
                    ' A recorded completion date gives code 4 dated on that completion date. If
                    ' completion falls after the cutoff, the enrolment is reported as still
                    ' running instead: code 1 with the service date, or code 10 with DataMaxima at
                    ' moment 4. For example, completion 15-09-2025 with cutoff 31-08-2025 at
                    ' moment 4 gives code 10 dated 31-08-2025.
                    ExisteDataFinal = 4
                    DataFinal = CType(Matric.DataFinalizacaoCurso, DateTime)
                    If DataFinal > UtilService.CDateMinha(DataMaxima) Then
                        data = DadosMatricula(1)
                        If MomentoExportacao = 4 Then
                            ExisteDataFinal = 10 'no P3 coloca com data de desistencia

                            data = DataMaxima
                        Else
                            ExisteDataFinal = 1
                        End If

                        ' An empty service date falls back to DataLimiteMomentoZero, parsed with
                        ' CDate rather than CDateMinha.
                        If data = "" Then
                            DataFinal = CDate(DataLimiteMomentoZero)
                        Else
                            DataFinal = UtilService.CDateMinha(data)
                        End If
                    End If
                    SitActual = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(DataFinal) %>><%= ExisteDataFinal %></SituacaoActual>
                ElseIf Turma.Termo Then
                    ' A class flagged Termo gives code 5 dated on the class end date when the
                    ' class ended by the cutoff. A later end date is treated like an ongoing
                    ' enrolment, with code 1 or 10.
                    ExisteDataFinal = 5  'cancelamento da inscricao
                    If Turma.Fim > UtilService.CDateMinha(DataMaxima) Then
                        data = DadosMatricula(1)
                        If MomentoExportacao = 4 Then
                            ExisteDataFinal = 10 'no P3 coloca com data de desistencia
                            data = DataMaxima
                        Else
                            ExisteDataFinal = 1
                        End If

                    Else
                        ' The end date is kept as zero-padded day-month-year text and is parsed
                        ' back with CDate when the element is built.
                        data = Turma.Fim.To_ddmmyyyy_ZeroPadded
                    End If


                    If data = "" Then
                        data = DataLimiteMomentoZero
                    End If

                    SitActual = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(CDate(data)) %>><%= ExisteDataFinal %></SituacaoActual>
                Else
                    ' For a plain active enrolment, moment 4 always dates code 10 on DataMaxima.
                    ' Other moments use the service date for code 1, falling back to
                    ' DataLimiteMomentoZero when it is empty.
                    data = DadosMatricula(1)
                    If MomentoExportacao = 4 Then
                        ExisteDataFinal = 10 'no P3 coloca com data de desistencia
                        data = DataMaxima
                    Else
                        ExisteDataFinal = 1
                    End If
                    If data = "" Then
                        data = DataLimiteMomentoZero
                    End If
                    SitActual = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(CDate(data)) %>><%= ExisteDataFinal %></SituacaoActual>
                End If
            ' Withdrawal is written without a DataAnotacao attribute.
            Case 6 'desistencia
                SitActual = <SituacaoActual>6</SituacaoActual>
            Case 7 'Exclusao
                data = DadosMatricula(1)
                If data = "" Then
                    data = DataLimiteMomentoZero
                End If
                SitActual = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(CDate(data)) %>>7</SituacaoActual>
            ' Transfer: field 3 becomes the Destino attribute and field 2 the element text, so the
            ' split record must have at least four fields.
            Case 8 'Transferido
                data = DadosMatricula(1)
                If data = "" Then
                    data = DataLimiteMomentoZero
                End If
                SitActual = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(CDate(data)) %>>8</SituacaoActual>
                TranfParaEstab = <TransferidoPara Destino=<%= DadosMatricula(3) %>><%= DadosMatricula(2) %></TransferidoPara>
            ' Service code 10 is written as situation 12 without a date, so service codes and
            ' output codes do not always match.
            Case 10 'rejeição no momento 0
                SitActual = <SituacaoActual>12</SituacaoActual>
            ' Codes 9 and 11 are copied unchanged from field 0, with the usual
            ' DataLimiteMomentoZero date fallback.
            Case 9, 11
                data = DadosMatricula(1)
                If data = "" Then
                    data = DataLimiteMomentoZero
                End If
                SitActual = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(CDate(data)) %>><%= DadosMatricula(0) %></SituacaoActual>
            ' Unlike the other dated cases, an empty date for code 15 falls back to DataMaxima
            ' rather than DataLimiteMomentoZero.
            Case 15
                data = DadosMatricula(1)
                If data = "" Then
                    data = DataMaxima
                End If
                SitActual = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(CDate(data)) %>><%= DadosMatricula(0) %></SituacaoActual>
        End Select
        ' The cutoff passed here is the fixed 31 August value at moment 4 and the caller's
        ' DataMaxima otherwise.
        Dim ListaInscricoes As List(Of XElement) = InscricaoTurmaEFA(IDTurma, IDMatricula, CDate(DataMaxima), Momento, CodigoTurmaMisi, DisciplinasMatriculadas)
        Dim Regular As XElement = Nothing


        Regular = RegularEFA(IDTurma)
        ' SitActual and TranfParaEstab may be Nothing; LINQ to XML skips null content, so those
        ' elements are simply left out. TrabEstudante, CurriculoAlternativo and AEC are always
        ' false, and ReduzTurma is always "2".
        Return <InformacaoEscolar>
                   <Escola>
                       <%= CodigoEscola %>
                   </Escola>
                   <%= Regular %>
                   <NumeroMatriculas>
                       <%= ordem %>
                   </NumeroMatriculas>
                   <%= SitActual %>
                   <%= TranfParaEstab %>
                   <TrabEstudante><%= UtilXml.ConvertBooleanParaTexto(False) %></TrabEstudante>
                   <BeneficiarioSASE><%= ASE %></BeneficiarioSASE>
                   <NecessidadesEspeciais ReduzTurma=<%= "2" %>><%= UtilXml.ConvertBooleanParaTexto(NEE) %></NecessidadesEspeciais>
                   <CurriculoAlternativo><%= UtilXml.ConvertBooleanParaTexto(False) %></CurriculoAlternativo>
                   <AEC>false</AEC>
                   <InscricaoTurmas>
                       <%= ListaInscricoes %>
                   </InscricaoTurmas>
               </InformacaoEscolar>

    End Function


    ''' <summary>
    ''' Builds the InformacaoEscolar element for a DecLei357 enrolment. Unlike the EFA version, it
    ''' never returns Nothing and always writes a dated SituacaoActual.
    ''' </summary>
    Public Function Matricula_DecLei357(ByVal MomentoExportacao As Integer, ByVal CodigoEscola As String, ByVal AnoLectivo As Integer,
                                 ByVal IDMatricula As Integer,
                                 ByVal IDModalidade As Integer,
                                 ByVal CodigoTurmaMisi As String,
                                 ByVal DataMaxima As String,
                                 ByVal DataLimiteMomentoZero As String) As XElement
        Dim ordem As Integer = 1
        Dim data As String = ""
        Dim SitActual As XElement
        Dim TranfParaEstab As XElement

        Select Case MomentoExportacao
            Case 4
                ' At moment 4 the cutoff becomes 31 July of the next year (AnoLectivo 2024 gives
                ' 31-07-2025). Moments 2 and 3 keep the caller's DataMaxima.
                DataMaxima = UtilService.CDateMinha("31-07-" & AnoLectivo + 1)
            Case 2

            Case 3

        End Select

        SitActual = Nothing
        TranfParaEstab = Nothing
        ' Code 1 stays in place while no final course date is recorded.
        Dim ExisteDataFinal As Integer = 1

        Dim modelo As New InovarDal.DALENSINOBASICO.MatriculaDecLei357(IDMatricula)
        ' Date precedence: the enrolment date, then DataLimiteMomentoZero, and a final course date
        ' overrides both when present.
        If modelo.DataMatriculaHasValue Then : data = modelo.DataMatricula.To_ddmmyyyy_ZeroPadded() : End If
        If data = "" Then : data = DataLimiteMomentoZero : End If
        ' With a final course date, the code is 4 when Aprovado is true and 5 when it is false or
        ' has no value; the annotation date becomes the final course date.
        If modelo.DataFinalCursoHasValue Then
            data = modelo.DataFinalCurso.To_ddmmyyyy_ZeroPadded()
            If modelo.AprovadoHasValue Then
                ExisteDataFinal = IIf(modelo.Aprovado, 4, 5)
            Else
                ExisteDataFinal = 5
            End If

        End If
        SitActual = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(CDate(data)) %>><%= ExisteDataFinal %></SituacaoActual>


        ' At moments 2 to 4 the class is listed with the subjects and grades of period P1 to P3.
        Dim ListaInscricoes As List(Of XElement) = If(MomentoExportacao >= 2, InscricaoTurmaDecLei357(IDMatricula, CDate(DataMaxima), "P" & (MomentoExportacao - 1), CodigoTurmaMisi), Nothing)
        Dim Regular As XElement = Nothing


        ' The teaching-level block depends only on the modality id, not on the class.
        Regular = RegularDecLei357(IDModalidade)
        ' TranfParaEstab is never assigned here, so TransferidoPara never appears, and
        ' BeneficiarioSASE is fixed at 0. Below moment 2 ListaInscricoes is Nothing, which leaves
        ' InscricaoTurmas empty.
        Return <InformacaoEscolar>
                   <Escola>
                       <%= CodigoEscola %>
                   </Escola>
                   <%= Regular %>
                   <NumeroMatriculas>
                       <%= ordem %>
                   </NumeroMatriculas>
                   <%= SitActual %>
                   <%= TranfParaEstab %>
                   <TrabEstudante><%= UtilXml.ConvertBooleanParaTexto(False) %></TrabEstudante>
                   <BeneficiarioSASE>0</BeneficiarioSASE>
                   <NecessidadesEspeciais ReduzTurma=<%= "2" %>><%= UtilXml.ConvertBooleanParaTexto(False) %></NecessidadesEspeciais>
                   <CurriculoAlternativo><%= UtilXml.ConvertBooleanParaTexto(False) %></CurriculoAlternativo>
                   <AEC>false</AEC>
                   <InscricaoTurmas>
                       <%= ListaInscricoes %>
                   </InscricaoTurmas>
               </InformacaoEscolar>

    End Function



    ''' <summary>
    ''' The pre-school block carries only an empty PreEscolar element.
    ''' </summary>
    Public Function RegularPre() As XElement
        Return <EnsinoMatricula>
                   <PreEscolar></PreEscolar>
               </EnsinoMatricula>
    End Function

    ''' <summary>
    ''' Year ids 5 to 13 map to cycle and school year, with ano equal to IDAno minus 4; IDAno 10
    ''' gives ciclo 2, ano 6. Any other id falls through and writes 0 for both.
    ''' </summary>
    Public Function RegularEB(ByVal IDAno As Integer) As XElement
        Dim ciclo As Integer = 0
        Dim ano As Integer = 0
        Select Case IDAno
            Case 5 'ano 1
                ciclo = 1
                ano = 1
            Case 6 'ano 2
                ciclo = 1
                ano = 2
            Case 7 'ano 3
                ciclo = 1
                ano = 3
            Case 8 'ano 4
                ciclo = 1
                ano = 4

            Case 9 'ano 5
                ciclo = 2
                ano = 5
            Case 10 'ano 6
                ciclo = 2
                ano = 6

            Case 11 'ano 7
                ciclo = 3
                ano = 7
            Case 12 'ano 8
                ciclo = 3
                ano = 8
            Case 13 'ano 9
                ciclo = 3
                ano = 9
        End Select


        Return <EnsinoMatricula>
                   <Basico>
                       <RegularEB>
                           <CicloEB><%= ciclo %></CicloEB>
                           <AnoEB><%= ano %></AnoEB>
                       </RegularEB>
                   </Basico>
               </EnsinoMatricula>
    End Function

    ''' <summary>
    ''' Secondary year ids 14 to 16 map to years 10 to 12, and any other id writes 0. The course
    ''' type and MISI course code are read from the initial class, through a MISIService instance
    ''' created for this call.
    ''' </summary>
    Public Function RegularSecundario(ByVal IDAno As Integer, ByVal IDTurmaInicial As Integer, ByVal IDMatricula As Integer, DataMomento As DateTime) As XElement
        Dim ano As Integer = 0
        Dim Modalidade As XElement = Nothing
        Dim ServicoMISI As New InovarServices.EnsinoSecundario.MISIService
        Dim CodigoCurso As InovarServices.DALDTOs.DTOCursosMisi = Nothing

        Select Case IDAno
            Case 14 '10ano
                ano = 10

            Case 15 '11ano
                ano = 11

            Case 16 '12ano
                ano = 12

        End Select
        CodigoCurso = ServicoMISI.DaTipoDoCursoECodigoMisiPelaTurma(IDTurmaInicial)
        ' Type "CH" gives RegularCH, "T" gives RegularTecnologico, and "A" gives Artistico with
        ' Modalidade fixed at 1. Any other type leaves Modalidade Nothing and Secundario empty.
        ' The service result must not be Nothing, or reading TipoCurso throws.
        Select Case CodigoCurso.TipoCurso
            Case "CH"


                Modalidade = <RegularCH>
                                 <Ano><%= ano %></Ano>
                                 <Curso><%= CodigoCurso.codigoCursoMISI %></Curso>
                             </RegularCH>
            Case "T"
                Modalidade = <RegularTecnologico>
                                 <Ano><%= ano %></Ano>
                                 <Curso><%= CodigoCurso.codigoCursoMISI %></Curso>
                             </RegularTecnologico>
            Case "A"
                Modalidade = <Artistico>
                                 <Modalidade>1</Modalidade>
                                 <Ano><%= ano %></Ano>
                                 <Curso><%= CodigoCurso.codigoCursoMISI %></Curso>
                             </Artistico>
        End Select

        Return <EnsinoMatricula>
                   <Secundario>
                       <%= Modalidade %>
                   </Secundario>
               </EnsinoMatricula>
    End Function


    ''' <summary>
    ''' The service list holds the course type at index 0 and the course at index 1, so it needs at
    ''' least two items. Ids 42 to 45 produce a secondary CEF block; every other id produces a basic
    ''' CEFEB block.
    ''' </summary>
    Public Function RegularCEF(ByVal IDTurma As Integer, ByVal IDAno As Integer) As XElement
        Dim TipoCurso As Integer = 0
        Dim Curso As Integer = 0
        Dim CEF As XElement = Nothing

        Dim valores As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_CEF(IDTurma)
        TipoCurso = valores(0)
        Curso = valores(1)

        Select Case IDAno
            Case 42, 43, 44, 45 'ano 10 a 13
                CEF = <EnsinoMatricula>
                          <Secundario>
                              <CEF>
                                  <Tipo><%= TipoCurso %></Tipo>
                                  <Curso><%= Curso %></Curso>
                              </CEF>
                          </Secundario>
                      </EnsinoMatricula>
            Case Else
                CEF = <EnsinoMatricula>
                          <Basico>
                              <CEFEB>
                                  <Tipo><%= TipoCurso %></Tipo>
                                  <Curso><%= Curso %></Curso>
                              </CEFEB>
                          </Basico>
                      </EnsinoMatricula>
        End Select

        Return CEF
    End Function


    ''' <summary>
    ''' Always produces a secondary CEF block, filled with the vocational type and course values for
    ''' the class.
    ''' </summary>
    Public Function SecVocacional(ByVal IDTurma As Integer, ByVal IDAno As Integer) As XElement
        Dim TipoCurso As Integer = 0
        Dim Curso As Integer = 0
        Dim Vocacional As XElement = Nothing

        Dim valores As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_Vocacional(IDTurma)
        TipoCurso = valores(0)
        Curso = valores(1)

        Vocacional = <EnsinoMatricula>
                         <Secundario>
                             <CEF>
                                 <Tipo><%= TipoCurso %></Tipo>
                                 <Curso><%= Curso %></Curso>
                             </CEF>
                         </Secundario>
                     </EnsinoMatricula>
        Return Vocacional
    End Function

    ''' <summary>
    ''' Types 5, 6 and 8 are handed to SecVocacional, which queries the service again for the same
    ''' class. Other types write a basic CEFEB block, and only this branch reads the course value.
    ''' </summary>
    Public Function RegularVocacional(ByVal IDTurma As Integer, ByVal IDAno As Integer) As XElement
        Dim TipoCurso As Integer = 0
        Dim Curso As Integer = 0
        Dim Vocacional As XElement = Nothing

        Dim valores As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_Vocacional(IDTurma)
        TipoCurso = valores(0)

        If TipoCurso.IsIn(5, 6, 8) Then
            Vocacional = SecVocacional(IDTurma, IDAno)
        Else
            Curso = valores(1)
            Vocacional = <EnsinoMatricula>
                             <Basico>
                                 <CEFEB>
                                     <Tipo><%= TipoCurso %></Tipo>
                                     <Curso><%= Curso %></Curso>
                                 </CEFEB>
                             </Basico>
                         </EnsinoMatricula>
        End If


        Return Vocacional
    End Function


End Class
