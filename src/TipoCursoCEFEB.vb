' Basic-level CEF course types numbered 1 to 3, each with a label.
Imports System.ComponentModel

Public Enum TipoCursoCEFEB As Integer
    <Description("Tipo 1")>
    tipo1 = 1
    <Description("Tipo 2")>
    tipo2 = 2
    <Description("Tipo 3")>
    tipo3 = 3
End Enum
