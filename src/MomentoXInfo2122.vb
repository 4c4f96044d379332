' Holds one export as plain mutable properties, with only one read-only alias as behaviour. The
' outer object carries header fields (codes, a moment number, an export date and a responsible
' person's contact details), a list of student records and a list of class records. Each student
' nests contact, parent and guardian records, plus class enrolments that hold avaliacao entries.
' Some nested members are created along with their parent object and others start as Nothing, so
' code that fills an instance must assign those lists before adding to them.
Imports System.Security.Cryptography
Imports System.Xml.Serialization

Public Class MomentoXInfo2122

    Public Property codAgrupamento As String

    Public Property anoLetivo As String

    ''' <summary>
    ''' momento is set to 0 explicitly, which is also the Integer default, so an instance with no
    ''' moment assigned reads as 0.
    ''' </summary>
    Public Property momento As Integer = 0

    Public Property dataExportacao As Date

    Public Property responsavel As String

    Public Property responsavelEmail As String

    Public Property responsavelTele As Integer

    Public Property responsavelFax As Integer

    Public Property versao As String

    ''' <summary>
    ''' Exposes versao under a second name. It has no setter or storage of its own, so it always
    ''' equals versao, and any change has to go through versao.
    ''' </summary>
    Public ReadOnly Property software_versao As String
        Get
            Return versao
        End Get
    End Property

    ''' <summary>
    ''' alunos and turma are not initialised here, so both are Nothing on a new instance until a
    ''' caller assigns a list.
    ''' </summary>
    Public Property alunos As List(Of AlunosExportacaoMomentoX)

    Public Property turma As List(Of TurmasEscola)

    ''' <summary>
    ''' One student's record. The nested contact, parent and guardian objects are created with each
    ''' student, so their properties can be set without a null check.
    ''' </summary>
    Public Class AlunosExportacaoMomentoX
        Public Property idAluno As Integer

        Public Property nProcesso As Integer

        Public Property numMatriculaEletronica As Integer

        Public Property nome As String

        Public Property bi As String

        Public Property tipoBi As TipoDocumento

        Public Property digitoControlo As String

        Public Property nascimento As Date

        Public Property sexo As String

        Public Property nacionalidade As String

        Public Property naturalidade As String

        Public Property rContacto As New Contacto()
        Public Class Contacto
            Public Property morada As String
            Public Property cp As String
            Public Property freguesia As String
            Public Property concelho As String
            Public Property distrito As String
            Public Property telefone As Integer
            Public Property email As String
        End Class

        ''' <summary>
        ''' Pai and Mae have identical members but are separate types, so a value of one cannot be
        ''' assigned to the other.
        ''' </summary>
        Public Property rPai As New Pai
        Public Class Pai
            Public Property naturalidade As String
            Public Property nacionalidade As String
            Public Property formacaoAcademica As Integer
            Public Property profissao As String
            Public Property sitEmprego As Integer
            Public Property falecido As Boolean
        End Class

        Public Property rMae As New Mae
        Public Class Mae
            Public Property naturalidade As String
            Public Property nacionalidade As String
            Public Property formacaoAcademica As Integer
            Public Property profissao As String
            Public Property sitEmprego As Integer
            Public Property falecido As Boolean
        End Class

        Public Property rEE As New EE
        ''' <summary>
        ''' The guardian record keeps its own identity, address and contact fields, and stores place
        ''' codes and telefone as strings, while Contacto holds telefone as an Integer.
        ''' </summary>
        Public Class EE
            Public Property parentesco As Integer
            Public Property naturalidade As String
            Public Property nacionalidade As String
            Public Property formacaoAcademica As Integer
            Public Property profissao As String
            Public Property sitEmprego As Integer
            Public Property nome As String
            Public Property tipoBI As String
            Public Property digitoControloBI As String
            Public Property BI As String
            Public Property dataNascimento As Date
            Public Property sexo As String
            Public Property nif As String
            Public Property morada As String
            Public Property cpCompleto As String
            Public Property codFreguesia As String
            Public Property codConcelho As String
            Public Property codDistrito As String
            Public Property telefone As String
            Public Property email As String
        End Class
        Public Property codEscola As String

        Public Property nivel As INivel

        Public Property numeroMatriculas As Integer

        Public Property situacaoAtual As Integer

        Public Property dataSituacao As Date

        Public Property transferidoPara As String

        Public Property destino As Integer

        Public Property tabalhadorEstudante As Boolean

        Public Property beneficiarioSASE As Integer

        Public Property ne As Boolean

        Public Property reduzTurma As Integer

        Public Property ca As Boolean

        Public Property cei As Boolean

        Public Property aec As Boolean

        ''' <summary>
        ''' Unlike the outer alunos and turma lists, this list starts empty rather than Nothing, so
        ''' enrolments can be added to it directly.
        ''' </summary>
        Public Property rTurmas As New List(Of InscricaoTurma)

        ''' <summary>
        ''' One enrolment of the student in a class, with its avaliacao entries. pkTurma shares its
        ''' name with TurmasEscola.pkTurma, but nothing in these classes checks that the two values
        ''' match.
        ''' </summary>
        Public Class InscricaoTurma
            Public Property pkTurma As Integer
            Public Property principal As Boolean
            Public Property id As String
            Public Property tipoAval As String
            Public Property avalicoes As New List(Of avaliacao)

            Public Class avaliacao
                Public Property disciplina As Integer
                Public Property parametro As String
                Public Property modulo As String
                Public Property classificacao As String
                Public Property averbamento As String
                Public Property grau As Integer
                Public Property fj As Integer
                Public Property fi As Integer
            End Class

            ''' <summary>
            ''' Each new enrolment gets "EX" and "FN" here unless they are reassigned, while
            ''' tipoAval has no default and starts as Nothing.
            ''' </summary>
            Public Property tipoAvalEx As String = "EX"
            Public Property tipoAvalFn As String = "FN"

            ''' <summary>
            ''' All three lists use the same avaliacao type and start empty, so within these classes
            ''' the list an entry is placed in is the only thing that tells its kind.
            ''' </summary>
            Public Property avalicoesEx As New List(Of avaliacao)
            Public Property avalicoesFn As New List(Of avaliacao)

        End Class

        Public Property pc As Boolean
        Public Property net As Boolean

        Public Property niss As String

        Public Property ncga As String
        Public Property escalao As Integer

        Public Property nif As Integer

        Public Property sns As String

        Public Property numUnicoAluno As String
    End Class


    ''' <summary>
    ''' One class record, listing its Disciplina entries and, for each one, its Professor entries.
    ''' </summary>
    Public Class TurmasEscola
        Public Property pkTurma As Integer

        Public Property escola As Integer

        Public Property id As String

        Public Property dt As Integer

        Public Class Disciplina
            Public Property disciplina As Integer

            Public Class Professor
                Public Property idProfessor As Integer
                Public Property nTempos As Integer
                Public Property duracaoTempo As Integer
                Public Property externo As Boolean
            End Class

            ''' <summary>
            ''' professores here and disciplinas below are not initialised, so both are Nothing
            ''' until assigned, unlike the lists on the student side.
            ''' </summary>
            Public Property professores As List(Of Professor)
        End Class

        Public Property disciplinas As List(Of Disciplina)


    End Class

End Class
