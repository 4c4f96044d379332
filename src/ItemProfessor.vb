''' <summary>
''' Holds one teacher's entry: the teacher ID, a number of periods, whether the teacher is external,
''' and a duration.
''' </summary>
Public Class ItemProfessor

    Property IDProf As Integer

    Property NumTempos As Integer

    Property Externo As Boolean

    Property Duracao As Integer

    Sub New(IDProf As Integer, NumTempos As Integer, Externo As Boolean, duracao As Integer)
        Me.IDProf = IDProf
        Me.NumTempos = NumTempos
        Me.Externo = Externo
        Me.Duracao = duracao
    End Sub
End Class
