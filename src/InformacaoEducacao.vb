''' <summary>
''' Education information of one student; XMLBuilder.Momento declares one per student and leaves it
''' unused.
''' </summary>
Public Class InformacaoEducacao
End Class
