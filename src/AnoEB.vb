' Numbers the nine years of basic education, where each member's value equals its year, so ano7
' converts to 7, and its Description attribute holds the Portuguese label.
Imports System.ComponentModel

Public Enum AnoEB As Integer

    <Description("1º ano")>
    ano1 = 1
    <Description("2º ano")>
    ano2 = 2
    <Description("3º ano")>
    ano3 = 3
    <Description("4º ano")>
    ano4 = 4
    <Description("5º ano")>
    ano5 = 5
    <Description("6º ano")>
    ano6 = 6
    <Description("7º ano")>
    ano7 = 7
    <Description("8º ano")>
    ano8 = 8
    <Description("9º ano")>
    ano9 = 9

End Enum
