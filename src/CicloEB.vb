' Numbers the three cycles of basic education from 1 to 3, each with a display label.
Imports System.ComponentModel

Public Enum CicloEB As Integer

    <Description("1º ciclo")>
    ciclo1 = 1
    <Description("2º ciclo")>
    ciclo2 = 2
    <Description("3º ciclo")>
    ciclo3 = 3

End Enum
