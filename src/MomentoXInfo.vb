''' <summary>
''' Holds one export as plain auto-properties with no behaviour: a header with grouping, school
''' year, moment number, export date, contact of the person responsible and version, plus the lists
''' `alunos` and `turma`. Each student nests a contact, parent and guardian records, and class
''' enrolments that carry their own evaluation lists. The lists `alunos`, `turma` and `disciplinas`
''' start as Nothing, while every per-student sub-object and enrolment list is created with its
''' owner.
''' </summary>
Public Class MomentoXInfo
    Property codAgrupamento As String
    Property anoLetivo As String
    ''' <summary>
    ''' Defaults to 0, so an unset moment reads as 0, not as a missing value.
    ''' </summary>
    Property momento As Integer = 0
    Property dataExportacao As DateTime
    Property responsavel As String
    Property responsavelEmail As String
    Property responsavelTele As Integer
    Property responsavelFax As Integer
    Property versao As String

    ''' <summary>
    ''' Read-only view of `versao` with no backing field of its own; set `versao` to change it.
    ''' </summary>
    Public ReadOnly Property software_versao As String
        Get
            Return versao
        End Get
    End Property

    ''' <summary>
    ''' Describes one student and is nested inside `MomentoXInfo`, so outside code names it as
    ''' `MomentoXInfo.AlunosExportacaoMomentoX`.
    ''' </summary>
    Public Class AlunosExportacaoMomentoX

        Public Class Contacto
            Property morada As String
            Property cp As String
            Property freguesia As String
            Property concelho As String
            Property distrito As String
            Property telefone As Integer
            Property email As String
        End Class

        Public Class Pai
            Property naturalidade As String
            Property nacionalidade As String
            Property formacaoAcademica As Integer
            Property profissao As String
            Property sitEmprego As Integer
            Property falecido As Boolean

        End Class

        ''' <summary>
        ''' Has the same properties as `Pai` but is a separate type, so values move between the two
        ''' only by copying each property.
        ''' </summary>
        Public Class Mae
            Property naturalidade As String
            Property nacionalidade As String
            Property formacaoAcademica As Integer
            Property profissao As String
            Property sitEmprego As Integer
            Property falecido As Boolean
        End Class

        ''' <summary>
        ''' Differs from `Pai` and `Mae`: it adds `parentesco` and has no `falecido`.
        ''' </summary>
        Public Class EE
            Property parentesco As Integer
            Property naturalidade As String
            Property nacionalidade As String
            Property formacaoAcademica As Integer
            Property profissao As String
            Property sitEmprego As Integer

        End Class

        ''' <summary>
        ''' Keeps three evaluation lists side by side, each with its own type code.
        ''' </summary>
        Public Class InscricaoTurma

            Property pkTurma As Integer
            Property principal As Boolean
            Property id As String
            ''' <summary>
            ''' Unlike the Ex and Fn codes, this has no default and stays Nothing until set.
            ''' </summary>
            Property tipoAval As String
            Property avalicoes As New List(Of avaliacao)

            ''' <summary>
            ''' Preset to "EX" and "FN", so these codes are filled even if the caller never sets
            ''' them.
            ''' </summary>
            Property tipoAvalEx As String = "EX"
            Property tipoAvalFn As String = "FN"
            Property avalicoesEx As New List(Of avaliacao)
            Property avalicoesFn As New List(Of avaliacao)


            Public Class avaliacao
                Property disciplina As Integer
                Property parametro As String
                Property modulo As String
                Property classificacao As String
                Property averbamento As String
                Property grau As Integer
                Property fj As Integer
                Property fi As Integer
            End Class
        End Class

        Property numMatriculaEletronica As Integer
        Property nome As String
        Property bi As String
        Property tipoBi As TipoDocumento
        Property digitoControlo As String
        Property nascimento As Date
        Property sexo As String
        Property nacionalidade As String
        Property naturalidade As String
        ''' <summary>
        ''' These sub-records are created with the student, so their properties can be set at once
        ''' without a Nothing check.
        ''' </summary>
        Property rContacto As New Contacto
        Property rPai As New Pai
        Property rMae As New Mae
        Property rEE As New EE
        Property codEscola As String
        Property nivel As INivel
        Property numeroMatriculas As Integer
        Property situacaoAtual As Integer
        Property dataSituacao As Date
        Property transferidoPara As String
        Property destino As Integer
        Property tabalhadorEstudante As Boolean
        Property beneficiarioSASE As Integer
        Property ne As Boolean
        Property reduzTurma As Integer
        Property ca As Boolean
        Property cei As Boolean
        Property aec As Boolean
        ''' <summary>
        ''' Starts as an empty list, so enrolments can be added directly.
        ''' </summary>
        Property rTurmas As New List(Of InscricaoTurma)
        Property pc As Boolean
        Property net As Boolean
        Property niss As String
        Property ncga As String
        Property escalao As Integer

    End Class

    ''' <summary>
    ''' Has no initializer, so it is Nothing until a list is assigned; calling Add first throws.
    ''' </summary>
    Property alunos As List(Of AlunosExportacaoMomentoX)

    Public Class TurmasEscola


        Public Class Disciplina
            Public Class Professor
                Property idProfessor As Integer
                Property nTempos As Integer
                Property duracaoTempo As Integer
                Property externo As Boolean
            End Class
            Property disciplina As Integer
            ''' <summary>
            ''' Not initialized either; assign a list before adding teachers.
            ''' </summary>
            Property professores As List(Of Professor)

        End Class

        Property pkTurma As Integer
        Property escola As Integer
        Property id As String
        Property dt As Integer
        ''' <summary>
        ''' Nothing until assigned, as with `professores`.
        ''' </summary>
        Property disciplinas As List(Of Disciplina)


    End Class
    ''' <summary>
    ''' Nothing until assigned, as with `alunos`.
    ''' </summary>
    Property turma As List(Of TurmasEscola)
End Class
