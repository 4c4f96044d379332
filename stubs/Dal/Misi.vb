' Stand-in for the host's generated table classes of InovarDal.DALMISI (the ministry's (MISI) lookup
' tables: the MISI code of each of the host's nationalities, parishes, professions, ..., postal codes,
' and the MISI course codes of classes).
' The callers of different years look a lookup row up by the host's id under different names (its
' Pk_...MISI, CodInt, Id, IdNum..., ...) after loading the list by Pk_...MISI; those names are
' read-only properties returning the key, not columns.
Namespace InovarDal.DALMISI

    ''' <summary>Physical table names.</summary>
    Public Class Tables
        Public Const Concelhos_Misi As String = "Concelhos_Misi"
        Public Const CursosArtisticos_CodigoMISI As String = "CursosArtisticos_CodigoMISI"
        Public Const CursosCEF_CodigoMISI As String = "CursosCEF_CodigoMISI"
        Public Const CursosVoc_CodigoMISI As String = "CursosVoc_CodigoMISI"
        Public Const Distritos_Misi As String = "Distritos_Misi"
        Public Const FormacaoAcademica_Misi As String = "FormacaoAcademica_Misi"
        Public Const Freguesias_Misi As String = "Freguesias_Misi"
        Public Const Nacionalidade_Misi As String = "Nacionalidade_Misi"
        Public Const Parentesco_Misi As String = "Parentesco_Misi"
        Public Const Profissao_Misi As String = "Profissao_Misi"
        Public Const SituacaoEmprego_Misi As String = "SituacaoEmprego_Misi"
        Public Const T_Codigos_Postai As String = "T_Codigos_Postais"
        Public Const TipoContratoME_Misi As String = "TipoContratoME_Misi"
    End Class

    ''' <summary>A postal code: "Codigo-CP3 Localidade" (e.g. "1000-001 Lisboa"); Id is the
    ''' Id_Codigo_Postal of the students.</summary>
    Public Class T_Codigos_Postai
        Inherits SubSonic.ActiveRecord(Of T_Codigos_Postai)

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
            Public Const Id As String = "Id"
        End Class

        ''' <summary>
        ''' Each property here is a plain auto-property that keeps its own value apart from the base
        ''' record, unlike a SubSonic-generated property, which reads and writes the record's column
        ''' values through the base class; a value the base record loads does not show here.
        ''' </summary>
        Public Property Id As Integer
        ''' <summary>The 4 digits.</summary>
        Public Property Codigo As String
        ''' <summary>The 3 digits after the dash (Nothing when unknown).</summary>
        Public Property CP3 As String
        Public Property Localidade As String

        ''' <summary>The key under the name the 2024/25 callers match Id_Codigo_Postal with.</summary>
        Public ReadOnly Property Pk_CodigosPostais As Integer
            Get
                Return Id
            End Get
        End Property
    End Class

    Public Class T_Codigos_PostaiCollection
        Inherits SubSonic.ActiveList(Of T_Codigos_Postai, T_Codigos_PostaiCollection)
    End Class

    ''' <summary>A country: its MISI abbreviation (Sigla, e.g. "PT") for nationality and birthplace.</summary>
    Public Class Nacionalidade_Misi
        Inherits SubSonic.ActiveRecord(Of Nacionalidade_Misi)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_NacionalidadeMISI As String = "Pk_NacionalidadeMISI"
        End Class

        Public Property Pk_NacionalidadeMISI As Integer
        Public Property Sigla As String

        Public ReadOnly Property CodInt As Integer
            Get
                Return Pk_NacionalidadeMISI
            End Get
        End Property
        Public ReadOnly Property Id As Integer
            Get
                Return Pk_NacionalidadeMISI
            End Get
        End Property
    End Class

    Public Class Nacionalidade_MisiCollection
        Inherits SubSonic.ActiveList(Of Nacionalidade_Misi, Nacionalidade_MisiCollection)
    End Class

    ''' <summary>A parish: its 6-digit MISI code (district 2 + municipality 2 + parish 2).</summary>
    Public Class Freguesias_Misi
        Inherits SubSonic.ActiveRecord(Of Freguesias_Misi)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_FreguesiasMISI As String = "Pk_FreguesiasMISI"
        End Class

        Public Property Pk_FreguesiasMISI As Integer
        Public Property CodFreg As String

        Public ReadOnly Property CodInt As Integer
            Get
                Return Pk_FreguesiasMISI
            End Get
        End Property
        Public ReadOnly Property Id_Freguesia As Integer
            Get
                Return Pk_FreguesiasMISI
            End Get
        End Property
    End Class

    Public Class Freguesias_MisiCollection
        Inherits SubSonic.ActiveList(Of Freguesias_Misi, Freguesias_MisiCollection)
    End Class

    ''' <summary>A municipality: its 4-digit MISI code.</summary>
    Public Class Concelhos_Misi
        Inherits SubSonic.ActiveRecord(Of Concelhos_Misi)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Property Pk_ConcelhosMISI As Integer
        Public Property CodConcelho As String
    End Class

    Public Class Concelhos_MisiCollection
        Inherits SubSonic.ActiveList(Of Concelhos_Misi, Concelhos_MisiCollection)
    End Class

    ''' <summary>A district: its 2-digit MISI code.</summary>
    Public Class Distritos_Misi
        Inherits SubSonic.ActiveRecord(Of Distritos_Misi)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Property Pk_DistritosMISI As Integer
        Public Property CodDistrito As String
    End Class

    Public Class Distritos_MisiCollection
        Inherits SubSonic.ActiveList(Of Distritos_Misi, Distritos_MisiCollection)
    End Class

    ''' <summary>An academic qualification of a parent or guardian: its MISI code.</summary>
    Public Class FormacaoAcademica_Misi
        Inherits SubSonic.ActiveRecord(Of FormacaoAcademica_Misi)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_FormacaoAcademicaMISI As String = "Pk_FormacaoAcademicaMISI"
        End Class

        Public Property Pk_FormacaoAcademicaMISI As Integer
        Public Property CodFormacao As Integer

        Public ReadOnly Property CodInt As Integer
            Get
                Return Pk_FormacaoAcademicaMISI
            End Get
        End Property
        Public ReadOnly Property Id_Codigo As Integer
            Get
                Return Pk_FormacaoAcademicaMISI
            End Get
        End Property
    End Class

    Public Class FormacaoAcademica_MisiCollection
        Inherits SubSonic.ActiveList(Of FormacaoAcademica_Misi, FormacaoAcademica_MisiCollection)
    End Class

    ''' <summary>A profession: its MISI code (text, e.g. "9998" for unknown).</summary>
    Public Class Profissao_Misi
        Inherits SubSonic.ActiveRecord(Of Profissao_Misi)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_ProfissaoMISI As String = "Pk_ProfissaoMISI"
        End Class

        Public Property Pk_ProfissaoMISI As Integer
        Public Property CodProf As String

        Public ReadOnly Property CodInt As Integer
            Get
                Return Pk_ProfissaoMISI
            End Get
        End Property
        Public ReadOnly Property Id As Integer
            Get
                Return Pk_ProfissaoMISI
            End Get
        End Property
        Public ReadOnly Property IdNumProf As Integer
            Get
                Return Pk_ProfissaoMISI
            End Get
        End Property
    End Class

    Public Class Profissao_MisiCollection
        Inherits SubSonic.ActiveList(Of Profissao_Misi, Profissao_MisiCollection)
    End Class

    ''' <summary>An employment situation: its MISI code.</summary>
    Public Class SituacaoEmprego_Misi
        Inherits SubSonic.ActiveRecord(Of SituacaoEmprego_Misi)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_SituacaoEmpregoMISI As String = "Pk_SituacaoEmpregoMISI"
        End Class

        Public Property Pk_SituacaoEmpregoMISI As Integer
        Public Property CodSitEmp As Integer

        Public ReadOnly Property CodInt As Integer
            Get
                Return Pk_SituacaoEmpregoMISI
            End Get
        End Property
        Public ReadOnly Property Id As Integer
            Get
                Return Pk_SituacaoEmpregoMISI
            End Get
        End Property
        Public ReadOnly Property IdNumSitEmp As Integer
            Get
                Return Pk_SituacaoEmpregoMISI
            End Get
        End Property
    End Class

    Public Class SituacaoEmprego_MisiCollection
        Inherits SubSonic.ActiveList(Of SituacaoEmprego_Misi, SituacaoEmprego_MisiCollection)
    End Class

    ''' <summary>A guardian's kinship to the student (the EncarregadoEducacao Tipo): its MISI code.</summary>
    Public Class Parentesco_Misi
        Inherits SubSonic.ActiveRecord(Of Parentesco_Misi)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Property Pk_ParentescoMISI As Integer
        Public Property CodPar As Integer

        Public ReadOnly Property CodInt As Integer
            Get
                Return Pk_ParentescoMISI
            End Get
        End Property
        Public ReadOnly Property Id As Integer
            Get
                Return Pk_ParentescoMISI
            End Get
        End Property
        Public ReadOnly Property IdNumPar As Integer
            Get
                Return Pk_ParentescoMISI
            End Get
        End Property
    End Class

    Public Class Parentesco_MisiCollection
        Inherits SubSonic.ActiveList(Of Parentesco_Misi, Parentesco_MisiCollection)
    End Class

    ''' <summary>A kind of contract of a professional-course student: its code for the ministry.</summary>
    Public Class TipoContratoME_Misi
        Inherits SubSonic.ActiveRecord(Of TipoContratoME_Misi)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Property Pk_TipoContratoME As Integer
        Public Property CodME As Integer
    End Class

    Public Class TipoContratoME_MisiCollection
        Inherits SubSonic.ActiveList(Of TipoContratoME_Misi, TipoContratoME_MisiCollection)
    End Class

    ''' <summary>The MISI artistic course of a (basic education) class.</summary>
    Public Class CursosArtisticos_CodigoMISI
        Inherits SubSonic.ActiveRecord(Of CursosArtisticos_CodigoMISI)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_CursosArtisticos_CodigoMISI As String = "Pk_CursosArtisticos_CodigoMISI"
            Public Const Fk_Turma As String = "Fk_Turma"
        End Class

        Public Property Pk_CursosArtisticos_CodigoMISI As Integer
        Public Property Fk_Turma As Integer
        Public Property CodCurso As Integer
    End Class

    ''' <summary>The MISI code of a CEF course (by the course's Pk_Curso).</summary>
    Public Class CursosCEF_CodigoMISI
        Inherits SubSonic.ActiveRecord(Of CursosCEF_CodigoMISI)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_CursosCEF_CodigoMISI As String = "Pk_CursosCEF_CodigoMISI"
            Public Const Fk_Curso As String = "Fk_Curso"
        End Class

        Public Property Pk_CursosCEF_CodigoMISI As Integer
        Public Property Fk_Curso As Integer
        Public Property CodigoCursoMISI As Integer
    End Class

    Public Class CursosCEF_CodigoMISICollection
        Inherits SubSonic.ActiveList(Of CursosCEF_CodigoMISI, CursosCEF_CodigoMISICollection)
    End Class

    ''' <summary>The MISI training area of a vocational class.</summary>
    Public Class CursosVoc_CodigoMISI
        Inherits SubSonic.ActiveRecord(Of CursosVoc_CodigoMISI)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_CursosVoc_CodigoMISI As String = "Pk_CursosVoc_CodigoMISI"
            Public Const Fk_Turma As String = "Fk_Turma"
        End Class

        Public Property Pk_CursosVoc_CodigoMISI As Integer
        Public Property Fk_Turma As Integer
        ''' <summary>The training area code (a value of AreaDeFormacaoVocSecundario).</summary>
        Public Property AreaFormacao As Integer
    End Class

    Public Class CursosVoc_CodigoMISICollection
        Inherits SubSonic.ActiveList(Of CursosVoc_CodigoMISI, CursosVoc_CodigoMISICollection)
    End Class

End Namespace
