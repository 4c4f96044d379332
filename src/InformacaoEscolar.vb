' Builds an InformacaoEscolar XML element once, in a constructor, and ToXML hands back that stored
' element with no further work. The shortest constructor only nests the enrolment element and the
' current situation. The three longer overloads add child elements to a list in a fixed order, add
' a transfer element only for a non-zero destination, and end with an InscricaoTurmas element
' filled from each TurmaAluno's own ToXML. Callers pick the overload that matches the fields they
' have.
Imports System.Xml.Linq

Public Class InformacaoEscolar
    Implements IExportXML

    ''' <summary>Situation codes of a student at moment zero.</summary>
    Public Enum Codigo_situacao_aluno
        ''' <summary>
        ''' Only one code is defined here, and the constructors take the situation as a plain
        ''' Integer or String rather than this enum.
        ''' </summary>
        Tranferencia = 1
    End Enum

    ''' <summary>
    ''' Set by every constructor and returned by ToXML; since it is writable, assigning it later
    ''' changes what ToXML returns.
    ''' </summary>
    Property xml As XElement

    ''' <summary>
    ''' The date becomes the DataAnotacao attribute in yyyy-MM-dd form, for example 5 March 2021
    ''' gives "2021-03-05", and situacaoAtual becomes the element text.
    ''' </summary>
    Sub New(ensinoMatricula As EnsinoMatricula, situacaoAtual As Integer, dataSituacaoAtual As Date)
        Me.xml = <InformacaoEscolar>
                     <%= ensinoMatricula.ToXML() %>
                     <SituacaoActual DataAnotacao=<%= dataSituacaoAtual.ToString("yyyy-MM-dd") %>><%= situacaoAtual %></SituacaoActual>
                 </InformacaoEscolar>
    End Sub

    ''' <summary>
    ''' The fullest overload, and the only one that writes both Escola and
    ''' CurriculoEspecificoIndividual.
    ''' </summary>
    Sub New(escola As String, ensinoMatricula As EnsinoMatricula, numeroMatriculas As String, dataSituacao As DateTime, situacaoActual As String, transferidoPara As String, destino As Integer,
            trabEstudante As String, beneficiariosSASE As String, nee As String, reduzTurma As String, curriculoAlternativo As String, currEspecificoIndividual As String, aec As String,
            lTurmas As List(Of TurmaAluno))

        Dim lElements As New List(Of XElement)

        lElements.Add(<Escola><%= escola %></Escola>)
        lElements.Add(ensinoMatricula.ToXML())

        ' The string is compared with 5 as a number, so any count above 5 is written as 5: "7"
        ' gives 5, while "3" keeps the value passed.
        lElements.Add(<NumeroMatriculas><%= If(numeroMatriculas > 5, 5, numeroMatriculas) %></NumeroMatriculas>)
        lElements.Add(<SituacaoActual DataAnotacao=<%= dataSituacao.ToString("yyyy-MM-dd") %>><%= situacaoActual %></SituacaoActual>)
        ' A destino of 0 means no transfer, and the TransferidoPara element is left out entirely.
        If destino <> 0 Then
            lElements.Add(<TransferidoPara Destino=<%= destino %>><%= transferidoPara %></TransferidoPara>)
        End If
        ' Flag-like texts are lower-cased, so "True" is written as "true"; a Nothing argument here
        ' throws NullReferenceException.
        lElements.Add(<TrabEstudante><%= trabEstudante.ToLower() %></TrabEstudante>)
        lElements.Add(<BeneficiarioSASE><%= beneficiariosSASE.ToLower() %></BeneficiarioSASE>)
        ' reduzTurma is written unchanged as an attribute, unlike nee, which is lower-cased.
        lElements.Add(<NecessidadesEspeciais ReduzTurma=<%= reduzTurma %>><%= nee.ToLower() %></NecessidadesEspeciais>)
        lElements.Add(<CurriculoAlternativo><%= curriculoAlternativo.ToLower() %></CurriculoAlternativo>)
        lElements.Add(<CurriculoEspecificoIndividual><%= currEspecificoIndividual.ToLower() %></CurriculoEspecificoIndividual>)
        lElements.Add(<AEC><%= aec.ToLower() %></AEC>)

        ' An empty list still yields an empty InscricaoTurmas element, so that element is always
        ' present; a Nothing list throws here.
        If lTurmas.Count <> 0 Then
            lElements.Add(<InscricaoTurmas>
                              <%= From l In lTurmas
                                  Select l.ToXML() %>
                          </InscricaoTurmas>)
        Else
            lElements.Add(<InscricaoTurmas/>)
        End If

        ' Embedding the list adds its elements as children in the order they were added, so the
        ' order of the Add calls is the output order.
        Me.xml = <InformacaoEscolar>
                     <%= lElements %>
                 </InformacaoEscolar>
    End Sub

    ''' <summary>
    ''' Same steps as the overload above, but without the CurriculoEspecificoIndividual element.
    ''' </summary>
    Sub New(escola As String, ensinoMatricula As EnsinoMatricula, numeroMatriculas As String, dataSituacao As DateTime, situacaoActual As String, transferidoPara As String, destino As Integer,
            trabEstudante As String, beneficiariosSASE As String, nee As String, reduzTurma As String, curriculoAlternativo As String, aec As String,
            lTurmas As List(Of TurmaAluno))

        Dim lElements As New List(Of XElement)

        lElements.Add(<Escola><%= escola %></Escola>)
        lElements.Add(ensinoMatricula.ToXML())

        lElements.Add(<NumeroMatriculas><%= If(numeroMatriculas > 5, 5, numeroMatriculas) %></NumeroMatriculas>)
        lElements.Add(<SituacaoActual DataAnotacao=<%= dataSituacao.ToString("yyyy-MM-dd") %>><%= situacaoActual %></SituacaoActual>)
        If destino <> 0 Then
            lElements.Add(<TransferidoPara Destino=<%= destino %>><%= transferidoPara %></TransferidoPara>)
        End If
        lElements.Add(<TrabEstudante><%= trabEstudante.ToLower() %></TrabEstudante>)
        lElements.Add(<BeneficiarioSASE><%= beneficiariosSASE.ToLower() %></BeneficiarioSASE>)
        lElements.Add(<NecessidadesEspeciais ReduzTurma=<%= reduzTurma %>><%= nee.ToLower() %></NecessidadesEspeciais>)
        lElements.Add(<CurriculoAlternativo><%= curriculoAlternativo.ToLower() %></CurriculoAlternativo>)
        lElements.Add(<AEC><%= aec.ToLower() %></AEC>)

        If lTurmas.Count <> 0 Then
            lElements.Add(<InscricaoTurmas>
                              <%= From l In lTurmas
                              Select l.ToXML() %>
                          </InscricaoTurmas>)
        Else
            lElements.Add(<InscricaoTurmas/>)
        End If

        Me.xml = <InformacaoEscolar>
                     <%= lElements %>
                 </InformacaoEscolar>
    End Sub

    ''' <summary>
    ''' Leaves out Escola, CurriculoAlternativo and AEC, and writes NecessidadesEspeciais without
    ''' the ReduzTurma attribute.
    ''' </summary>
    Sub New(ensinoMatricula As EnsinoMatricula, numeroMatriculas As String, dataSituacao As DateTime, situacaoActual As String, transferidoPara As String, destino As Integer, _
            trabEstudante As String, beneficiariosSASE As String, nee As String,
            lTurmas As List(Of TurmaAluno))

        Dim lElements As New List(Of XElement)

        lElements.Add(ensinoMatricula.ToXML())

        lElements.Add(<NumeroMatriculas><%= If(numeroMatriculas > 5, 5, numeroMatriculas) %></NumeroMatriculas>)
        lElements.Add(<SituacaoActual DataAnotacao=<%= dataSituacao.ToString("yyyy-MM-dd") %>><%= situacaoActual %></SituacaoActual>)
        If destino <> 0 Then
            lElements.Add(<TransferidoPara Destino=<%= destino %>><%= transferidoPara %></TransferidoPara>)
        End If
        lElements.Add(<TrabEstudante><%= trabEstudante.ToLower() %></TrabEstudante>)
        lElements.Add(<BeneficiarioSASE><%= beneficiariosSASE.ToLower() %></BeneficiarioSASE>)
        lElements.Add(<NecessidadesEspeciais><%= nee.ToLower() %></NecessidadesEspeciais>)

        If lTurmas.Count <> 0 Then
            lElements.Add(<InscricaoTurmas>
                              <%= From l In lTurmas
                                  Select l.ToXML() %>
                          </InscricaoTurmas>)
        Else
            lElements.Add(<InscricaoTurmas/>)
        End If

        Me.xml = <InformacaoEscolar>
                     <%= lElements %>
                 </InformacaoEscolar>
    End Sub

    ''' <summary>
    ''' Returns the stored element itself, not a copy, so a caller's edits show up in later calls.
    ''' </summary>
    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
