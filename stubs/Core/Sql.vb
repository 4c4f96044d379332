' Stand-in for the host's InovarMais.Core data access (module SQL, the BdItem and AppItem enums).
' The host runs this against SQL Server; here each host database is a SQLite file (see
' stubs/Data/SqliteHost.vb), and the SQL text runs there as written.
Imports System.Data.SqlClient

Namespace InovarMais.Core.Shared

    ''' <summary>The host's databases. Several names stand for the same database; see SqliteHost.ProviderOf.</summary>
    Public Enum BdItem
        Identificacao = 1
        DB_IDENT_Normal = Identificacao
        DadosIdentificacao = Identificacao
        SGE_Ident = Identificacao
        EnsinoBasico = 2
        BDEnsinoBasico = EnsinoBasico
        DALENSINOBASICO = EnsinoBasico
        DB_ENSINO_Normal = EnsinoBasico
        DbIniciarMatriculas = EnsinoBasico
        InovarDalEnsinoBasico = EnsinoBasico
        SGE_EnsinoBasico = EnsinoBasico
        APP_ENSINO_BASICO = EnsinoBasico
        Acesso = EnsinoBasico
        InovarDb = EnsinoBasico
        Cnt_IDU = EnsinoBasico
        Direto = EnsinoBasico
        Outsourcing = EnsinoBasico
        EnsinoProfissional = 3
        Profissional = EnsinoProfissional
        InovarRecorrente = 4
        Recorrente = InovarRecorrente
        EducacaoFormacaoAdultos = 5
        EFA = EducacaoFormacaoAdultos
        MISI = 6
    End Enum

    ''' <summary>The host's applications; a student's enrolment belongs to one of them. The names
    ''' that stand for the same application have the same value.</summary>
    Public Enum AppItem
        Acesso = 1
        Basico = Acesso
        Basica = Acesso
        APP_ENSINO_BASICO = Acesso
        Acad = Acesso
        Académico = Acesso
        Profissional = 2
        App_Profissional = Profissional
        EnsinoProfissional = Profissional
        EFA = 3
        App_EFA = EFA
        EnsinoEFA = EFA
        Recorrente = 4
        App_Recorrente = Recorrente
        EnsinoRecorrente = Recorrente
        SEC_RECURRENTE = Recorrente
    End Enum

End Namespace

Namespace InovarMais.Core

    Public Module SQL

        ''' <summary>Older names of two databases.</summary>
        Public Class BD
            Public Const InovarData As [Shared].BdItem = [Shared].BdItem.EnsinoBasico
            Public Const InovarIdent As [Shared].BdItem = [Shared].BdItem.Identificacao
        End Class

        Public ReadOnly Property EmptyParam As SqlParameter()
            Get
                Return New SqlParameter() {}
            End Get
        End Property

        Public Sub SetConnectionString(bd As [Shared].BdItem, connectionString As String)
            SubSonic.DataService.Providers(HostStandIn.SqliteHost.ProviderOf(bd)).DefaultConnectionString = connectionString
        End Sub

        Public Function Parameter(name As String, value As Object) As SqlParameter
            Return New SqlParameter(name, If(value, DBNull.Value))
        End Function

        Public Function Parameter(Of T)(name As String, value As T) As SqlParameter
            Return Parameter(name, CObj(value))
        End Function

        Public Function Q(bd As [Shared].BdItem, sqlText As String, parameters As SqlParameter()) As DataTable
            Return Q(SubSonic.DataService.Providers(HostStandIn.SqliteHost.ProviderOf(bd)).DefaultConnectionString, sqlText, parameters)
        End Function

        Public Function Q(bd As [Shared].BdItem, sqlText As String, first As SqlParameter, ParamArray others As SqlParameter()) As DataTable
            Return Q(bd, sqlText, {first}.Concat(others).ToArray())
        End Function

        Public Function Q(connectionString As String, sqlText As String, first As SqlParameter, ParamArray others As SqlParameter()) As DataTable
            Return Q(connectionString, sqlText, {first}.Concat(others).ToArray())
        End Function

        Public Function Q(connectionString As String, sqlText As String, parameters As SqlParameter()) As DataTable
            Return HostStandIn.SqliteHost.Query(connectionString, sqlText, parameters.Select(Function(p) New KeyValuePair(Of String, Object)(p.ParameterName, p.Value)))
        End Function

    End Module

End Namespace
