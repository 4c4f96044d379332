''' <summary>
''' Numbers a vocational course's duration as 1 or 2.
''' </summary>
Public Enum DuracaoCursoVoc As Integer
    Um = 1
    Dois = 2
End Enum
