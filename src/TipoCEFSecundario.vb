' Secondary CEF course types numbered from 4 to 8, so they do not overlap the 1 to 3 of
' TipoCursoCEFEB.
Imports System.ComponentModel

Public Enum TipoCEFSecundario As Integer
    <Description("Tipo 4")>
    tipo4 = 4
    <Description("Tipo 5")>
    tipo5 = 5
    <Description("Tipo 6")>
    tipo6 = 6
    <Description("Tipo 7")>
    tipo7 = 7
    <Description("Curso de Formação Complementar")>
    formComplementar = 8
End Enum
