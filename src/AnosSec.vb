' Numbers the secondary years 10 to 12, with each value equal to its year.
Imports System.ComponentModel

Public Enum AnosSec As Integer

    <Description("10º ano")>
    ano10 = 10
    <Description("11º ano")>
    ano11 = 11
    <Description("12º ano")>
    ano12 = 12

End Enum
