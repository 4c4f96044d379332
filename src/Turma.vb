' Holds a school class and its per-discipline Professor objects, and rebuilds the Turma XML from
' the current properties on each ToXML call. The element lists Escola, ID_Turma and DT_ou_PT, then
' the Professor element of each discipline.
Namespace MISI
Public Class Turma
    Implements IExportXML

    Public Property idTurma As Integer
    Public Property escola As String
    Public Property turma As String
    Public Property dt As String
    Public Property Disciplinas As IEnumerable(Of Professor)


    Public Sub New(ByVal escola As String, ByVal turma As String, ByVal dt As String, ByVal professores As IEnumerable(Of Professor), ByVal idTurma As Integer)

        Me.idTurma = idTurma
        Me.escola = escola
        Me.turma = turma
        Me.dt = dt
        Me.Disciplinas = professores


    End Sub

    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return Generate()
    End Function

    Private Function Generate() As XElement
        ' Count enumerates Disciplinas; when it is a deferred query, the embedded query below
        ' enumerates it again and builds new Professor objects.
        If Disciplinas.Count > 0 Then

            Dim profxml As XElement
            ' ID_Turma is filled from the turma string; idTurma is not written.
            profxml = <Turma>
                          <Escola><%= escola %></Escola>
                          <ID_Turma><%= turma %></ID_Turma>
                          <DT_ou_PT><%= dt %></DT_ou_PT>
                          <%= From d In Disciplinas Select d.ToXML() %>
                      </Turma>

            Return profxml
        Else
            Dim profxml As XElement
            profxml = <Turma>
                          <Escola><%= escola %></Escola>
                          <ID_Turma><%= turma %></ID_Turma>
                          <DT_ou_PT><%= dt %></DT_ou_PT>
                      </Turma>

            Return profxml
        End If


    End Function

End Class
End Namespace
