' Stand-in for the host's generated table classes of InovarDal.DALEDUCACAOFORMACAOADULTOS (adult education and training (EFA) database).
Namespace InovarDal.DALEDUCACAOFORMACAOADULTOS

    Public Class DB
        Inherits SubSonic.DBQueries
    End Class

    ''' <summary>Physical table names.</summary>
    Public Class Tables
        Public Const Matricula As String = "M_Matricula"
        Public Const Turma As String = "M_Turma"
        Public Const Modalidade As String = "C_Modalidade"
        Public Const DisciplinaTurma As String = "M_DisciplinaTurma"
        Public Const Avaliacao As String = "M_Avaliacao"
    End Class

    ''' <summary>
    ''' The properties below are plain auto-properties, as in every class of this file. In the
    ''' generated SubSonic class, each property gets and sets its column through GetColumnValue and
    ''' SetColumnValue.
    ''' </summary>
    Public Class Matricula
        Inherits SubSonic.ActiveRecord(Of Matricula)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        ''' <summary>
        ''' This file gives no static TableColumn property for any column, unlike the generated
        ''' SubSonic class, which has one for each column.
        ''' </summary>
        Public Class Columns
            Public Const Pk_Matricula As String = "Pk_Matricula"
            Public Const Fk_Aluno As String = "Fk_Aluno"
            Public Const Fk_Turma As String = "Fk_Turma"
            Public Const Data As String = "Data"
            Public Const Fk_EncarregadoEducacao As String = "Fk_EncarregadoEducacao"
            Public Const Fk_SituacaoMatricula As String = "Fk_SituacaoMatricula"
            Public Const DataSituacao As String = "DataSituacao"
            Public Const DataFinalizacaoCurso As String = "DataFinalizacaoCurso"
        End Class

        Public Property Pk_Matricula As Integer
        Public Property Fk_Aluno As Integer
        Public Property Fk_Turma As Integer
        Public Property Data As Date?
        Public Property Fk_EncarregadoEducacao As Integer?
        Public Property Fk_SituacaoMatricula As Integer?
        Public Property DataSituacao As Date?
        Public Property DataFinalizacaoCurso As Date?
    End Class

    Public Class Turma
        Inherits SubSonic.ActiveRecord(Of Turma)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_Turma As String = "Pk_Turma"
            Public Const Designacao As String = "Designacao"
            Public Const Fk_Modalidade As String = "Fk_Modalidade"
            Public Const Inicio As String = "Inicio"
            Public Const Fim As String = "Fim"
            Public Const Fk_ProfessorDirectorTurma As String = "Fk_ProfessorDirectorTurma"
            Public Const Termo As String = "Termo"
        End Class

        Public Property Pk_Turma As Integer
        Public Property Designacao As String
        Public Property Fk_Modalidade As Integer?
        Public Property Inicio As Date?
        Public Property Fim As Date?
        Public Property Fk_ProfessorDirectorTurma As Integer?
        Public Property Termo As Boolean
    End Class

    Public Class Modalidade
        Inherits SubSonic.ActiveRecord(Of Modalidade)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_Modalidade As String = "Pk_Modalidade"
            Public Const TipoEFA As String = "TipoEFA"
            Public Const CodigoCursoMISI As String = "CodigoCursoMISI"
        End Class

        Public Property Pk_Modalidade As Integer
        Public Property TipoEFA As Integer
        Public Property CodigoCursoMISI As Integer
    End Class

    Public Class DisciplinaTurma
        Inherits SubSonic.ActiveRecord(Of DisciplinaTurma)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_DisciplinaTurma As String = "Pk_DisciplinaTurma"
            Public Const Fk_Turma As String = "Fk_Turma"
            Public Const CodigoMISI As String = "CodigoMISI"
            Public Const ParametroMISI As String = "ParametroMISI"
            Public Const Fk_Professor As String = "Fk_Professor"
            Public Const NumeroTempos As String = "NumeroTempos"
        End Class

        Public Property Pk_DisciplinaTurma As Integer
        Public Property Fk_Turma As Integer
        Public Property CodigoMISI As String
        Public Property ParametroMISI As String
        Public Property Fk_Professor As Integer?
        Public Property NumeroTempos As Double?
    End Class

    Public Class Avaliacao
        Inherits SubSonic.ActiveRecord(Of Avaliacao)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_Avaliacao As String = "Pk_Avaliacao"
            Public Const Fk_Matricula As String = "Fk_Matricula"
            Public Const Fk_Turma As String = "Fk_Turma"
            Public Const CodigoMISI As String = "CodigoMISI"
            Public Const Classificacao As String = "Classificacao"
            Public Const DataAvaliacao As String = "DataAvaliacao"
        End Class

        Public Property Pk_Avaliacao As Integer
        Public Property Fk_Matricula As Integer
        Public Property Fk_Turma As Integer
        Public Property CodigoMISI As String
        Public Property Classificacao As String
        Public Property DataAvaliacao As Date?
    End Class

End Namespace
