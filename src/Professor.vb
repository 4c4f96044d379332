' Turns one discipline and its teacher entries into a Professor XML element, built once in the
' constructor and returned unchanged by ToXML. The element holds a Disciplina child and then one
' ID_Professor per entry, in input order. GenerateProfessores maps each dictionary entry, keyed by
' discipline number, to one such object.
Namespace MISI
Public Class Professor
    Implements IExportXML

    Public Property xml As XElement
    'Classe individual
    Public Property disciplina As Integer
    Public Property professores As IEnumerable(Of ItemProfessor)

    Sub New(ByVal d As Integer, ByVal professores As IEnumerable(Of ItemProfessor))
        Me.disciplina = d
        Me.professores = professores

        Dim prof = New List(Of XElement) From {
            <Disciplina><%= d %></Disciplina>
        }


        For Each item In professores
            ' Caps the count at 500: 999 is written as 500, while 40 stays 40.
            If item.NumTempos > 500 Then item.NumTempos = 500 'erradamente é posto 999 se não vir o número de tempos
            ' External teachers get FormadorExterno="true"; for the rest the attribute is left
            ' out, not set to false.
            If item.Externo = True Then
                prof.Add(
                    <ID_Professor NrTempos=<%= item.NumTempos %> FormadorExterno="true" DuracaoTempos=<%= item.Duracao %>><%= item.IDProf %></ID_Professor>
                )
            Else
                prof.Add(
                    <ID_Professor NrTempos=<%= item.NumTempos %> DuracaoTempos=<%= item.Duracao %>><%= item.IDProf %></ID_Professor>
                )

            End If

        Next


        xml = <Professor>
                  <%= prof %>
              </Professor>
    End Sub

    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function

    Public Shared Function GenerateProfessores(ByVal d As Dictionary(Of Integer, List(Of ItemProfessor))) As IEnumerable(Of Professor)

        ' Deferred query: every enumeration of the result builds fresh Professor objects.
        Dim ds = From disciplina In d
                 Select New Professor(disciplina.Key, disciplina.Value)

        Return ds

    End Function

End Class
End Namespace
