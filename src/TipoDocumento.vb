' Identity document types. The values are not contiguous, 1 to 5, then 9 and 55, so code should
' list the members with Enum.GetValues instead of counting through a range.
Imports System.ComponentModel

Public Enum TipoDocumento As Integer

    <Description("Bilhete de Identidade")>
    bi = 1
    <Description("Cédula Pessoal")>
    cedula = 2
    <Description("Passaporte")>
    passaporte = 3
    <Description("Autorização de Residência")>
    autorizacaoResidencia = 4
    <Description("Cartão do Cidadão")>
    cc = 5
    <Description("Outro")>
    outro = 9
    <Description("Cartão de Cidadão Europeu")>
    CCE = 55

End Enum
