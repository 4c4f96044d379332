''' <summary>
''' Holds the data of one export as a tree of auto-implemented properties with no logic. The top
''' level carries header fields for the group, school year, moment and responsible person, plus a
''' list of students and a list of classes. Each student nests contact, father, mother and guardian
''' records and a list of class enrolments, and each enrolment holds three lists of evaluations.
''' Each class nests its subjects, and each subject nests its teachers. Nothing is validated or
''' computed here except software_versao, which mirrors versao.
''' </summary>
Public Class MomentoXInfo1920
    Public Property codAgrupamento As String
    Public Property anoLetivo As String
    Public Property momento As Integer = 0
    Public Property dataExportacao As DateTime
    Public Property responsavel As String
    Public Property responsavelEmail As String
    ''' <summary>
    ''' Held as Integer, so the value cannot exceed 2,147,483,647 and a leading zero or plus sign is
    ''' not kept; the fax field below behaves the same way.
    ''' </summary>
    Public Property responsavelTele As Integer
    Public Property responsavelFax As Integer
    Public Property versao As String
    ''' <summary>
    ''' Has no storage of its own: it returns whatever versao holds when read, so assigning versao
    ''' is the only way to change it, and it is Nothing while versao is unset.
    ''' </summary>
    Public ReadOnly Property software_versao As String
        Get
            Return versao
        End Get
    End Property
    ''' <summary>
    ''' Not initialised, so this list and turma stay Nothing until assigned, unlike the nested lists
    ''' in the student type, which start empty.
    ''' </summary>
    Public Property alunos As List(Of ExportacaoMISI.MomentoXInfo1920.AlunosExportacaoMomentoX)
    Public Property turma As List(Of ExportacaoMISI.MomentoXInfo1920.TurmasEscola)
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
        ''' <summary>
        ''' These four sub-records are created with each student, so they are never Nothing unless a
        ''' caller sets them to Nothing.
        ''' </summary>
        Public Property rContacto As New Contacto
        Public Property rPai As New Pai
        Public Property rMae As New Mae
        Public Property rEE As New EE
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
        'Informação da inscrição para truma
        Public Property rTurmas As New List(Of InscricaoTurma)
        Public Property pc As Boolean
        Public Property net As Boolean
        Public Property niss As String
        Public Property ncga As String
        Public Property escalao As Integer
        ''' <summary>
        ''' An Integer here but a String in the guardian record, so copying a value between the two
        ''' needs a conversion.
        ''' </summary>
        Public Property nif As Integer
        Public Class Contacto
            Public Property morada As String
            Public Property cp As String
            Public Property freguesia As String
            Public Property concelho As String
            Public Property distrito As String
            ''' <summary>
            ''' An Integer here while the guardian's telefone is a String, so leading zeros survive
            ''' only in the guardian record.
            ''' </summary>
            Public Property telefone As Integer
            Public Property email As String
        End Class
        Public Class Pai
            Public Property naturalidade As String
            Public Property nacionalidade As String
            Public Property formacaoAcademica As Integer
            Public Property profissao As String
            Public Property sitEmprego As Integer
            Public Property falecido As Boolean
        End Class
        Public Class Mae
            Public Property naturalidade As String
            Public Property nacionalidade As String
            Public Property formacaoAcademica As Integer
            Public Property profissao As String
            Public Property sitEmprego As Integer
            Public Property falecido As Boolean
        End Class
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
        ''' <summary>
        ''' One enrolment of the student in a class; its pkTurma has the same name as the key in
        ''' TurmasEscola, and principal is a flag kept per enrolment.
        ''' </summary>
        Public Class InscricaoTurma
            Public Property pkTurma As Integer
            Public Property principal As Boolean
            Public Property id As String
            Public Property tipoAval As String
            ''' <summary>
            ''' Starts as an empty list, as do the EX and FN lists below, so evaluations can be
            ''' appended without creating a list first.
            ''' </summary>
            Public Property avalicoes As New List(Of avaliacao)
            ''' <summary>
            ''' Default codes for the kinds held in avalicoesEx and avalicoesFn; a caller may
            ''' overwrite them on any enrolment.
            ''' </summary>
            Public Property tipoAvalEx As String = "EX"
            Public Property tipoAvalFn As String = "FN"
            Public Property avalicoesEx As New List(Of avaliacao)
            Public Property avalicoesFn As New List(Of avaliacao)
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
        End Class
    End Class
    Public Class TurmasEscola
        Public Property pkTurma As Integer
        Public Property escola As Integer
        Public Property id As String
        Public Property dt As Integer
        ''' <summary>
        ''' Not initialised, and neither is professores, so code that adds subjects or teachers must
        ''' create the list first.
        ''' </summary>
        Public Property disciplinas As List(Of TurmasEscola.Disciplina)
        Public Class Disciplina
            Public Property disciplina As Integer
            Public Property professores As List(Of Professor)
            Public Class Professor
                'Info do Professor na inscrição do evento de aval
                Public Property idProfessor As Integer
                Public Property nTempos As Integer
                Public Property duracaoTempo As Integer
                Public Property externo As Boolean
            End Class
        End Class
    End Class
End Class
