''' <summary>
''' Plain data holder for a moment-zero export: agrupamento and school-year identification, sender
''' contact details, a version string, and a list of students in the nested AlunosExportacao type.
''' It has no behaviour. momento is fixed at 0 and each student's situacaoAtual at 1; as Const
''' members they are shared by the type and are not per instance.
''' </summary>
Public Class MomentoZeroInfo

    ' Dados Agrupamento
    Public Property codAgrupamento As String
    Public Property anoLetivo As String

    ' Dados Envio
    Public Const momento As Integer = 0
    Public Property dataExportacao As Date
    Public Property responsavel As String
    Public Property responsavelEmail As String
    Public Property responsavelTele As Integer
    Public Property responsavelFax As Integer

    'Dados Processamento
    Public Property versao As String

    Public Property alunos As List(Of AlunosExportacao)


    Public Class AlunosExportacao
        Public Property numMatriculaEletronica As Integer
        Public Property nome As String
        Public Property bi As String
        Public Property tipoBi As TipoDocumento
        Public Property digitoControlo As String
        Public Property nascimento As Date
        Public Property sexo As String
        Public Const situacaoAtual As Integer = 1
        Public Property dataSituacao As DateTime
        Public Property nivel As INivel
        Public Property niss As String
        Public Property ncga As String
        Public Property escalao As Integer
        Public Property nif As Integer
    End Class


End Class
