' Stand-in for the host's generated table classes of InovarDal.DALIDENT (identification database:
' students, guardians, schools, school years, teachers).
' A nullable column has, as in the host's classes, a read-only companion XHasValue that callers test
' before reading X.
Namespace InovarDal.DALIDENT

    Public Class DB
        Inherits SubSonic.DBQueries
    End Class

    ''' <summary>Physical table names.</summary>
    Public Class Tables
        Public Const AnoLectivo As String = "AnoLectivo"
        Public Const EncarregadoEducacao As String = "EncarregadoEducacao"
        Public Const Escola As String = "Escola"
        Public Const EscolasAgrupamento As String = "EscolasAgrupamento"
        Public Const Habilitacao1CicloSecundario As String = "Habilitacao1CicloSecundario"
        Public Const HabilitacoesSecundario As String = "HabilitacoesSecundario"
        Public Const IdentAluno As String = "IdentAluno"
        Public Const NomeAnoEscolar As String = "NomeAnoEscolar"
        Public Const Professor As String = "Professor"
    End Class

    ''' <summary>The identification of a student (one row per student; its key is the Fk_Aluno of
    ''' the enrolments).</summary>
    Public Class IdentAluno
        Inherits SubSonic.ActiveRecord(Of IdentAluno)

        ''' <summary>
        ''' The empty body applies no column defaults and does not mark the record as new, unlike a
        ''' SubSonic-generated parameterless constructor, which does both.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_IdentAluno As String = "Pk_IdentAluno"
            Public Const NumeroProcesso As String = "NumeroProcesso"
            Public Const Nome As String = "Nome"
            Public Const Sexo As String = "Sexo"
            Public Const Nascimento As String = "Nascimento"
            Public Const Id_TipoDocIdent As String = "Id_TipoDocIdent"
            Public Const OutroDocIdent As String = "OutroDocIdent"
            Public Const Data_Bi As String = "Data_Bi"
            Public Const Id_Nacionalidade As String = "Id_Nacionalidade"
            Public Const Id_NaturalidadePais As String = "Id_NaturalidadePais"
            Public Const Residencia As String = "Residencia"
            Public Const Id_Codigo_Postal As String = "Id_Codigo_Postal"
            Public Const Id_Freguesia_Residencia As String = "Id_Freguesia_Residencia"
            Public Const TELEFONE1 As String = "TELEFONE1"
            Public Const Email As String = "Email"
            Public Const NFiscal As String = "NFiscal"
            Public Const N_Benef As String = "N_Benef"
            Public Const Id_Servico_Social As String = "Id_Servico_Social"
            Public Const NumUnicoMISI As String = "NumUnicoMISI"
            Public Const SubsidioEntidade As String = "SubsidioEntidade"
            Public Const SubsidioNumero As String = "SubsidioNumero"
            Public Const Falecido_Pai As String = "Falecido_Pai"
            Public Const Id_Nacionalidade_Pai As String = "Id_Nacionalidade_Pai"
            Public Const Id_Naturalidade_Pai As String = "Id_Naturalidade_Pai"
            Public Const Codigo_Nivel_Pai As String = "Codigo_Nivel_Pai"
            Public Const Codigo_Socio_Pai As String = "Codigo_Socio_Pai"
            Public Const Id_SituacaoEmp_Pai As String = "Id_SituacaoEmp_Pai"
            Public Const Falecido_Mae As String = "Falecido_Mae"
            Public Const Id_Nacionalidade_Mae As String = "Id_Nacionalidade_Mae"
            Public Const Id_Naturalidade_Mae As String = "Id_Naturalidade_Mae"
            Public Const Codigo_Nivel_Mae As String = "Codigo_Nivel_Mae"
            Public Const Codigo_Socio_Mae As String = "Codigo_Socio_Mae"
            Public Const Id_SituacaoEmp_Mae As String = "Id_SituacaoEmp_Mae"
        End Class

        ''' <summary>
        ''' Each property here is a plain auto-property that keeps its own value apart from the base
        ''' record, unlike a SubSonic-generated property, which reads and writes the record's column
        ''' values through the base class; a value set here is not seen by the base record, and a
        ''' value the base record loads does not show here.
        ''' </summary>
        Public Property Pk_IdentAluno As Integer
        ''' <summary>The student's process number (numeric: the callers filter DataTables with
        ''' "NumeroProcesso = " &amp; number).</summary>
        Public Property NumeroProcesso As Integer
        Public Property Nome As String
        Public Property Sexo As String
        Public Property Nascimento As Date?
        ''' <summary>Kind of identity document: 1 BI, 5 citizen card, ...; 0 or none when unset.</summary>
        Public Property Id_TipoDocIdent As Integer?
        ''' <summary>The identity document's number.</summary>
        Public Property OutroDocIdent As String
        Public Property Data_Bi As Date?
        Public Property Id_Nacionalidade As Integer?
        Public Property Id_NaturalidadePais As Integer?
        Public Property Residencia As String
        Public Property Id_Codigo_Postal As Integer?
        Public Property Id_Freguesia_Residencia As Integer?
        Public Property TELEFONE1 As String
        Public Property Telemovel As String
        Public Property Email As String
        ''' <summary>Tax number (9 digits).</summary>
        Public Property NFiscal As Integer
        ''' <summary>Health-service beneficiary number.</summary>
        Public Property N_Benef As String
        Public Property Id_Servico_Social As Integer
        Public Property NumUnicoMISI As String
        Public Property SubsidioEntidade As Integer?
        Public Property SubsidioNumero As String
        Public Property Codigo_Deficiencia As Integer?
        Public Property Falecido_Pai As Boolean?
        Public Property Id_Nacionalidade_Pai As Integer?
        Public Property Id_Naturalidade_Pai As Integer?
        Public Property Codigo_Nivel_Pai As Integer?
        Public Property Codigo_Socio_Pai As Integer?
        Public Property Codigo_Prof_Pai As Integer
        Public Property Id_SituacaoEmp_Pai As Integer?
        Public Property Falecido_Mae As Boolean?
        Public Property Id_Nacionalidade_Mae As Integer?
        Public Property Id_Naturalidade_Mae As Integer?
        Public Property Codigo_Nivel_Mae As Integer?
        Public Property Codigo_Socio_Mae As Integer?
        Public Property Codigo_Prof_Mae As Integer
        Public Property Id_SituacaoEmp_Mae As Integer?

        Public ReadOnly Property NascimentoHasValue As Boolean
            Get
                Return Nascimento.HasValue
            End Get
        End Property
        Public ReadOnly Property Id_TipoDocIdentHasValue As Boolean
            Get
                Return Id_TipoDocIdent.HasValue
            End Get
        End Property
        Public ReadOnly Property Id_NacionalidadeHasValue As Boolean
            Get
                Return Id_Nacionalidade.HasValue
            End Get
        End Property
        Public ReadOnly Property Id_NaturalidadePaisHasValue As Boolean
            Get
                Return Id_NaturalidadePais.HasValue
            End Get
        End Property
        Public ReadOnly Property Id_Codigo_PostalHasValue As Boolean
            Get
                Return Id_Codigo_Postal.HasValue
            End Get
        End Property
        Public ReadOnly Property Id_Freguesia_ResidenciaHasValue As Boolean
            Get
                Return Id_Freguesia_Residencia.HasValue
            End Get
        End Property
        Public ReadOnly Property SubsidioEntidadeHasValue As Boolean
            Get
                Return SubsidioEntidade.HasValue
            End Get
        End Property
        Public ReadOnly Property Codigo_DeficienciaHasValue As Boolean
            Get
                Return Codigo_Deficiencia.HasValue
            End Get
        End Property
        Public ReadOnly Property Falecido_PaiHasValue As Boolean
            Get
                Return Falecido_Pai.HasValue
            End Get
        End Property
        Public ReadOnly Property Id_Nacionalidade_PaiHasValue As Boolean
            Get
                Return Id_Nacionalidade_Pai.HasValue
            End Get
        End Property
        Public ReadOnly Property Id_Naturalidade_PaiHasValue As Boolean
            Get
                Return Id_Naturalidade_Pai.HasValue
            End Get
        End Property
        Public ReadOnly Property Codigo_Nivel_PaiHasValue As Boolean
            Get
                Return Codigo_Nivel_Pai.HasValue
            End Get
        End Property
        Public ReadOnly Property Codigo_Socio_PaiHasValue As Boolean
            Get
                Return Codigo_Socio_Pai.HasValue
            End Get
        End Property
        Public ReadOnly Property Id_SituacaoEmp_PaiHasValue As Boolean
            Get
                Return Id_SituacaoEmp_Pai.HasValue
            End Get
        End Property
        Public ReadOnly Property Falecido_MaeHasValue As Boolean
            Get
                Return Falecido_Mae.HasValue
            End Get
        End Property
        Public ReadOnly Property Id_Nacionalidade_MaeHasValue As Boolean
            Get
                Return Id_Nacionalidade_Mae.HasValue
            End Get
        End Property
        Public ReadOnly Property Id_Naturalidade_MaeHasValue As Boolean
            Get
                Return Id_Naturalidade_Mae.HasValue
            End Get
        End Property
        Public ReadOnly Property Codigo_Nivel_MaeHasValue As Boolean
            Get
                Return Codigo_Nivel_Mae.HasValue
            End Get
        End Property
        Public ReadOnly Property Codigo_Socio_MaeHasValue As Boolean
            Get
                Return Codigo_Socio_Mae.HasValue
            End Get
        End Property
        Public ReadOnly Property Id_SituacaoEmp_MaeHasValue As Boolean
            Get
                Return Id_SituacaoEmp_Mae.HasValue
            End Get
        End Property
    End Class

    Public Class IdentAlunoCollection
        Inherits SubSonic.ActiveList(Of IdentAluno, IdentAlunoCollection)
    End Class

    ''' <summary>A guardian (encarregado de educação) of the identification database.</summary>
    Public Class EncarregadoEducacao
        Inherits SubSonic.ActiveRecord(Of EncarregadoEducacao)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_EncarregadoEducacao As String = "Pk_EncarregadoEducacao"
            ''' <summary>Kinship to the student (the internal id that Parentesco_Misi maps).</summary>
            Public Const Tipo As String = "Tipo"
            Public Const Nome As String = "Nome"
            Public Const IdTipoDoc As String = "IdTipoDoc"
            Public Const DocIdent As String = "DocIdent"
            Public Const DataNascimento As String = "DataNascimento"
            Public Const Sexo As String = "Sexo"
            Public Const Nif As String = "Nif"
            Public Const Residencia As String = "Residencia"
            Public Const Fk_CodigoPostal As String = "Fk_CodigoPostal"
            Public Const Fk_Freguesia As String = "Fk_Freguesia"
            Public Const Fk_Concelho As String = "Fk_Concelho"
            Public Const Fk_Distrito As String = "Fk_Distrito"
            Public Const Telefone As String = "Telefone"
            Public Const Email As String = "Email"
            Public Const Fk_Nacionalidade As String = "Fk_Nacionalidade"
            Public Const Fk_Naturalidade As String = "Fk_Naturalidade"
            Public Const Fk_FormacaoProfissional As String = "Fk_FormacaoProfissional"
            Public Const Fk_Profissao As String = "Fk_Profissao"
            Public Const Fk_SituacaoEmprego As String = "Fk_SituacaoEmprego"
        End Class

        Public Property Pk_EncarregadoEducacao As Integer
        Public Property Tipo As Integer
        Public Property Nome As String
        Public Property IdTipoDoc As Integer
        Public Property DocIdent As String
        Public Property DataNascimento As Date?
        Public Property Sexo As String
        Public Property Nif As String
        Public Property Residencia As String
        Public Property Fk_CodigoPostal As Integer?
        Public Property Fk_Freguesia As Integer?
        Public Property Fk_Concelho As Integer?
        Public Property Fk_Distrito As Integer?
        Public Property Telefone As String
        Public Property Email As String
        Public Property Fk_Nacionalidade As Integer?
        Public Property Fk_Naturalidade As Integer?
        Public Property Fk_FormacaoProfissional As Integer?
        Public Property Fk_Profissao As Integer?
        Public Property Fk_SituacaoEmprego As Integer?
    End Class

    Public Class EncarregadoEducacaoCollection
        Inherits SubSonic.ActiveList(Of EncarregadoEducacao, EncarregadoEducacaoCollection)
    End Class

    ''' <summary>A school of the installation (the callers load the school record with key 1, or
    ''' the school of a class).</summary>
    Public Class Escola
        Inherits SubSonic.ActiveRecord(Of Escola)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Property Pk_Escola As Integer
        ''' <summary>The school's code (its MISI code).</summary>
        Public Property CodigoEscola As String
        ''' <summary>The regional education authority (6 flags the callers' special region).</summary>
        Public Property Fk_Dre As Integer
        ''' <summary>The code of the grouping the school belongs to (read by the stand-in services).</summary>
        Public Property CodigoAgrupamento As String
        ''' <summary>True for a school of Macau (read by the stand-in services).</summary>
        Public Property Macau As Boolean
    End Class

    ''' <summary>A school of the grouping, with its MISI code; keyed by the Fk_Escola of the classes.</summary>
    Public Class EscolasAgrupamento
        Inherits SubSonic.ActiveRecord(Of EscolasAgrupamento)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_EscolaAgrupamento As String = "Pk_EscolaAgrupamento"
        End Class

        Public Property Pk_EscolaAgrupamento As Integer
        Public Property CodigoEscolaMISI As String

        ''' <summary>The record's key (callers match the classes' Fk_Escola with it).</summary>
        Public ReadOnly Property Pk As Integer
            Get
                Return Pk_EscolaAgrupamento
            End Get
        End Property
    End Class

    Public Class EscolasAgrupamentoCollection
        Inherits SubSonic.ActiveList(Of EscolasAgrupamento, EscolasAgrupamentoCollection)
    End Class

    ''' <summary>A school year with the dates of its three terms.</summary>
    Public Class AnoLectivo
        Inherits SubSonic.ActiveRecord(Of AnoLectivo)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            ''' <summary>The year the school year starts in (2023 for 2023/24).</summary>
            Public Const Ano As String = "Ano"
        End Class

        Public Property Pk_AnoLectivo As Integer
        Public Property Ano As Integer
        Public Property P1DataInicio As Date
        Public Property P1DataFim As Date
        Public Property P2DataInicio As Date
        Public Property P2DataFim As Date
        Public Property P3DataInicio As Date
        Public Property P3DataFim As Date
    End Class

    ''' <summary>A school year level (1.º ano, ...): its education level and short name.</summary>
    Public Class NomeAnoEscolar
        Inherits SubSonic.ActiveRecord(Of NomeAnoEscolar)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Property Pk_NomeAnoEscolar As Integer
        Public Property Fk_NivelEnsino As Integer
        ''' <summary>The short name put before a class's designation ("5.º", ...).</summary>
        Public Property NomeAbreviadoParaTurma As String
    End Class

    Public Class NomeAnoEscolarCollection
        Inherits SubSonic.ActiveList(Of NomeAnoEscolar, NomeAnoEscolarCollection)
    End Class

    ''' <summary>A teacher; the MISI identifies teachers by their tax number.</summary>
    Public Class Professor
        Inherits SubSonic.ActiveRecord(Of Professor)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_Professor As String = "Pk_Professor"
            Public Const Nome As String = "Nome"
            Public Const NumeroContribuinte As String = "NumeroContribuinte"
        End Class

        Public Property Pk_Professor As Integer
        Public Property Nome As String
        ''' <summary>Tax number, as text (callers test it with IsNumeric before CInt).</summary>
        Public Property NumeroContribuinte As String
        ''' <summary>True for a trainer from outside the school.</summary>
        Public Property ProfessorExternoEscola As Boolean

        ''' <summary>The record's key (callers match the offers' Fk_Professor with it).</summary>
        Public ReadOnly Property Pk As Integer
            Get
                Return Pk_Professor
            End Get
        End Property

        ''' <summary>The teacher's key under the name the 2019/20 callers match the offers'
        ''' Fk_Professor with, after loading the list by Pk_Professor: the same value.</summary>
        Public ReadOnly Property IdProfessor As Integer
            Get
                Return Pk_Professor
            End Get
        End Property
    End Class

    Public Class ProfessorCollection
        Inherits SubSonic.ActiveList(Of Professor, ProfessorCollection)
    End Class

    ''' <summary>A secondary-school qualification (course) of a student.</summary>
    Public Class HabilitacoesSecundario
        Inherits SubSonic.ActiveRecord(Of HabilitacoesSecundario)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_HabilitacoesSecundario As String = "Pk_HabilitacoesSecundario"
            Public Const Fk_Aluno As String = "Fk_Aluno"
            ''' <summary>The course's internal code (C_Curso.Codigo_Interno).</summary>
            Public Const CodigoInternoCurso As String = "CodigoInternoCurso"
            Public Const Activo As String = "Activo"
            Public Const ModifiedOn As String = "ModifiedOn"
        End Class

        Public Property Pk_HabilitacoesSecundario As Integer
        Public Property Fk_Aluno As Integer
        Public Property CodigoInternoCurso As Integer
        Public Property Activo As Boolean
        Public Property Variante As Integer
        Public Property ModifiedOn As Date?
    End Class

    Public Class HabilitacoesSecundarioCollection
        Inherits SubSonic.ActiveList(Of HabilitacoesSecundario, HabilitacoesSecundarioCollection)
    End Class

    ''' <summary>A student's qualification of the 1st cycle of secondary school; callers use only
    ''' its ModifiedOn column name (the same name as HabilitacoesSecundario's).</summary>
    Public Class Habilitacao1CicloSecundario
        Inherits SubSonic.ActiveRecord(Of Habilitacao1CicloSecundario)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_Habilitacao1CicloSecundario As String = "Pk_Habilitacao1CicloSecundario"
            Public Const ModifiedOn As String = "ModifiedOn"
        End Class

        Public Property Pk_Habilitacao1CicloSecundario As Integer
        Public Property ModifiedOn As Date?
    End Class

    ''' <summary>Imported (Imports InovarDal.DALIDENT.AlunoBE) by OldExport2122.Classificacoes.vb, which uses none
    ''' of its members; not a table.</summary>
    Public Class AlunoBE
    End Class

End Namespace
