' Basic EFA course levels. Combined levels get their own codes rather than summed flags, since 1 +
' 2 = 3 would clash with basico3.
Imports System.ComponentModel

Public Enum TipoCursoEFA

    <Description("Básico 1")>
    basico1 = 1
    <Description("Básico 2")>
    basico2 = 2
    <Description("Básico 3")>
    basico3 = 3
    <Description("Básico 1+2")>
    basico1e2 = 4
    <Description("Básico 2+3")>
    basico2e3 = 5

End Enum
