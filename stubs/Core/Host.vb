' Stand-in for host names that src/ reads outside the DAL table classes and the services: the
' enrolment situation enums and database names of InovarMais.Core.Shared, the InovarDal.BaseDados
' database names, and the InovarDal EFA data-access factory with its ORM model (EFAOrmModel), which
' here reads the stand-in EFA database.
Imports InovarMais.Core.Extensions.Data

Namespace InovarMais.Core.Shared

    ''' <summary>The situation of an enrolment (M_Matricula.Fk_SituacaoDaMatricula).</summary>
    Public Enum SituacaoMatricula As Integer
        Activa = 1
        Anulada = 7
    End Enum

    ''' <summary>The situation of an enrolment line (M_LinhaMatricula.Fk_SituacaoMatricula).</summary>
    Public Enum SituacaoLinhaMatricula As Integer
        Anulada = 5
        PreInscrição = 8
    End Enum

    ''' <summary>The host's default names of its databases.</summary>
    Public Class dbDEFAULT
        Public Const DALENSINOBASICO As BdItem = BdItem.EnsinoBasico
    End Class

End Namespace

Namespace InovarDal

    ''' <summary>The host's databases by role.</summary>
    Public Class BaseDados
        ''' <summary>The basic-education database the enrolments and grades are kept in.</summary>
        Public Const Tratado As InovarMais.Core.Shared.BdItem = InovarMais.Core.Shared.BdItem.EnsinoBasico
    End Class

End Namespace

Namespace InovarDal.EFAOrmModel

    ''' <summary>An EFA enrolment (M_Matricula of the EFA database).</summary>
    Public Class Matricula
        Public Property IdTurma As Integer
        ''' <summary>The date the course was completed; Nothing while it isn't.</summary>
        Public Property DataFinalizacaoCurso As Date?
    End Class

    ''' <summary>An EFA class (M_Turma of the EFA database).</summary>
    Public Class Turma
        ''' <summary>The class's end date; Nothing when none is set.</summary>
        Public Property Fim As Date?
        ''' <summary>True when the class was ended early.</summary>
        Public Property Termo As Boolean
    End Class

End Namespace

Namespace InovarDal.DataAcessFactorys

    ''' <summary>Reads EFA enrolments and classes from the EFA database by key.</summary>
    Public Class EFAFactory

        ''' <summary>The enrolment with that key, or Nothing when there is none.</summary>
        Public Shared Function GetMatriculaById(id As Integer) As EFAOrmModel.Matricula
            Dim r = Registo("SELECT Fk_Turma, DataFinalizacaoCurso FROM M_Matricula WHERE Pk_Matricula = @Id", id)
            If r Is Nothing Then Return Nothing
            Return New EFAOrmModel.Matricula With {.IdTurma = r.Try("Fk_Turma", 0), .DataFinalizacaoCurso = r.Try(Of Date?)("DataFinalizacaoCurso", Nothing)}
        End Function

        ''' <summary>The class with that key, or Nothing when there is none.</summary>
        Public Shared Function GetTurmaById(id As Integer) As EFAOrmModel.Turma
            Dim r = Registo("SELECT Fim, Termo FROM M_Turma WHERE Pk_Turma = @Id", id)
            If r Is Nothing Then Return Nothing
            Return New EFAOrmModel.Turma With {.Fim = r.Try(Of Date?)("Fim", Nothing), .Termo = r.Try("Termo", False)}
        End Function

        Private Shared Function Registo(sqlText As String, id As Integer) As DataRow
            Dim dt = InovarMais.Core.SQL.Q(InovarMais.Core.Shared.BdItem.EducacaoFormacaoAdultos, sqlText, {InovarMais.Core.SQL.Parameter("Id", id)})
            Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0))
        End Function

    End Class

End Namespace
