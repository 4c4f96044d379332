''' <summary>
''' Builds a Turma XML element once, at construction, from the class identifier, the Principal flag
''' and the assessment descriptions, and returns that stored element from ToXML for export.
''' </summary>
Public Class TurmaAluno
    Implements IExportXML

    ''' <summary>
    ''' Set by the constructor; because it is publicly writable, any later assignment changes what
    ''' ToXML returns.
    ''' </summary>
    Public Property xml As XElement

    ''' <summary>
    ''' Kept beside the XML but not written into it; Turma_ID comes from the turma string.
    ''' </summary>
    Public Property idTurma As Integer

    Public Sub New(ByVal turma As String, ByVal principal As String, ByVal avaliacoes As AvaliacoesDesc, ByVal idTurma As Integer, ByVal avaliacoesEx As AvaliacoesDesc, ByVal avaliacoesFn As AvaliacoesDesc,
                   ByVal momento As Integer)
        Me.idTurma = idTurma

        ' Only moment 4 adds the extra and final assessments; otherwise avaliacoesEx and
        ' avaliacoesFn are never read.
        If momento = 4 Then
            ' principal must not be Nothing. Lower-casing turns "True" into "true".
            xml = <Turma Principal=<%= principal.ToLower() %>>
                      <Turma_ID><%= turma %></Turma_ID>
                      <Avaliacao>
                          <%= avaliacoes.ToXML() %>
                          <%= avaliacoesEx.ToXML() %>
                          <%= avaliacoesFn.ToXML() %>
                      </Avaliacao>
                  </Turma>
        Else
            ' For any other moment, e.g. 1, Avaliacao holds only the main assessments' output.
            xml = <Turma Principal=<%= principal.ToLower() %>>
                      <Turma_ID><%= turma %></Turma_ID>
                      <Avaliacao>
                          <%= avaliacoes.ToXML() %>
                      </Avaliacao>
                  </Turma>
        End If


    End Sub

    ''' <summary>
    ''' Returns the stored element without rebuilding it.
    ''' </summary>
    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
