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
    ''' that stand for the same application have the same value. Basic education is 2: that is the
    ''' value the class listing of Service2324 filters M_DisciplinaTurmaMISI.AppItem by, where the
    ''' same file's grade query filters by AppItem.Basica. Recorrente is 14: XMLBuilder2122 picks
    ''' the recurrent students by that literal value.</summary>
    Public Enum AppItem
        Acesso = 2
        Basico = Acesso
        Basica = Acesso
        APP_ENSINO_BASICO = Acesso
        Acad = Acesso
        Académico = Acesso
        Profissional = 1
        App_Profissional = Profissional
        EnsinoProfissional = Profissional
        EFA = 3
        App_EFA = EFA
        EnsinoEFA = EFA
        Recorrente = 14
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

        ''' <summary>Runs the SQL text on a database (the basic-education one when omitted) with the
        ''' given parameters: each argument a parameter or an array of them.</summary>
        Public Function Q(Optional bd As [Shared].BdItem = [Shared].BdItem.EnsinoBasico, Optional sqlText As String = Nothing,
                          Optional p1 As Object = Nothing, Optional p2 As Object = Nothing, Optional p3 As Object = Nothing,
                          Optional p4 As Object = Nothing, Optional p5 As Object = Nothing, Optional p6 As Object = Nothing,
                          Optional p7 As Object = Nothing, Optional p8 As Object = Nothing) As DataTable
            Return Q(SubSonic.DataService.Providers(HostStandIn.SqliteHost.ProviderOf(bd)).DefaultConnectionString, sqlText, p1, p2, p3, p4, p5, p6, p7, p8)
        End Function

        Public Function Q(connectionString As String, sqlText As String,
                          Optional p1 As Object = Nothing, Optional p2 As Object = Nothing, Optional p3 As Object = Nothing,
                          Optional p4 As Object = Nothing, Optional p5 As Object = Nothing, Optional p6 As Object = Nothing,
                          Optional p7 As Object = Nothing, Optional p8 As Object = Nothing) As DataTable
            Dim parameters As New List(Of SqlParameter)
            For Each p In {p1, p2, p3, p4, p5, p6, p7, p8}
                If TypeOf p Is SqlParameter Then
                    parameters.Add(CType(p, SqlParameter))
                ElseIf TypeOf p Is IEnumerable(Of SqlParameter) Then
                    parameters.AddRange(CType(p, IEnumerable(Of SqlParameter)))
                End If
            Next
            Return HostStandIn.SqliteHost.Query(connectionString, sqlText, parameters.Select(Function(p) New KeyValuePair(Of String, Object)(p.ParameterName, p.Value)))
        End Function

    End Module

End Namespace
