''' <summary>
''' Numbers a vocational course year as 1 or 2.
''' </summary>
Public Enum AnosCursoVoc As Integer
    Um = 1
    Dois = 2
End Enum
