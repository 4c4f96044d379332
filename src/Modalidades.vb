' Three secondary-level certification modalities numbered 1 to 3, each described by a Portuguese
' sentence in its Description attribute.
Imports System.ComponentModel

Public Enum Modalidades As Integer

    <Description("Conclusão e certificação de um curso prioritariamente orientado para o prosseguimento de estudos")>
    M1 = 1
    <Description("Conclusão e certificação de um curso profissionalmente qualificante")>
    M2 = 2
    <Description("Conclusão e certificação generalista do nível secundário de educação")>
    M3 = 3

End Enum
