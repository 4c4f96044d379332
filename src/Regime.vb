' Four regimes numbered 1 to 4, where value 4 marks the case in which no regime applies.
Imports System.ComponentModel

Public Enum Regime As Integer
    <Description("Regime Integrado")>
    RegimeIntegrado = 1
    <Description("Regime Articulado")>
    RegimeArticulado = 2
    <Description("Regime Supletivo")>
    RegimeSupletivo = 3
    <Description("Não aplicável")>
    NaoAplicável = 4
End Enum
