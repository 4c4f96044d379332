' Three attendance types, from 1 to 3, ranging from fully in-person to mixed.
Imports System.ComponentModel

Public Enum RegimeRecorrente As Integer
    <Description("Exclusivamente presencial")>
    tipo1 = 1
    <Description("Exclusivamente não presencial")>
    tipo2 = 2
    <Description("Misto")>
    tipo3 = 3
End Enum
