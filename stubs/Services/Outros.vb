' Stand-in for the host's services of InovarServices itself and its smaller namespaces (extra class data, courses, home schooling, Macau, semesters).
Imports System.Text.Json
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports BAS = InovarDal.DALENSINOBASICO

Namespace InovarServices

    ''' <summary>Extra settings kept per class (table T_DadosExtraTurma: one JSON value per class
    ''' and key).</summary>
    Public Interface IDadosExtraTurmaService

        ''' <summary>The kinds of extra class data. Names that stand for the same setting share a
        ''' value: the summary settings of the class (ConfigTurmaSumario, with the length of a
        ''' lesson period) are key 9 under all four names.</summary>
        Enum Key As Integer
            ConfigTurmaSumario = 9
            MinutosTempoLectivo = ConfigTurmaSumario
            SumarioLinha = ConfigTurmaSumario
            ConfigTurmas = ConfigTurmaSumario
            ''' <summary>Whether the class is assessed by semesters instead of terms.</summary>
            UsaSemestres = 10
        End Enum

        Function Exists(idTurma As Integer, chave As Key) As Boolean
        Function [Get](Of T)(idTurma As Integer) As T

    End Interface

    ''' <summary>Reads the extra settings of classes.</summary>
    Public Class DadosExtraTurmaService
        Implements IDadosExtraTurmaService

        ''' <summary>True when class idTurma has a value for the key.</summary>
        Public Function Exists(idTurma As Integer, chave As IDadosExtraTurmaService.Key) As Boolean Implements IDadosExtraTurmaService.Exists
            Return Valor(idTurma, chave) IsNot Nothing
        End Function

        ''' <summary>The value of class idTurma for the key named like T (ConfigTurmaSumario for
        ''' InovarDal.DataStructRegular.ConfigTurmaSumario), read from its JSON; a new T when the
        ''' class has none.</summary>
        Public Function [Get](Of T)(idTurma As Integer) As T Implements IDadosExtraTurmaService.Get
            Dim chave As IDadosExtraTurmaService.Key
            If Not [Enum].TryParse(GetType(T).Name, True, chave) Then Throw New ArgumentException("No extra class data is kept as " & GetType(T).Name & ".")
            Dim json = Valor(idTurma, chave)
            If json Is Nothing Then Return Activator.CreateInstance(Of T)()
            Return JsonSerializer.Deserialize(Of T)(json, New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True, .IncludeFields = True})
        End Function

        ''' <summary>The stored text of class idTurma for the key, Nothing when there is none.</summary>
        Friend Shared Function Valor(idTurma As Integer, chave As IDadosExtraTurmaService.Key) As String
            Dim dt = SQL.Q(BdItem.EnsinoBasico, "SELECT Valor FROM T_DadosExtraTurma WHERE Fk_Turma = @turma AND Chave = @chave ORDER BY Pk_DadosExtraTurma DESC",
                           SQL.Parameter("turma", idTurma), SQL.Parameter("chave", CInt(chave)))
            If dt.Rows.Count = 0 OrElse TypeOf dt.Rows(0)("Valor") Is DBNull Then Return Nothing
            Return DadosDaConsulta.Texto(dt.Rows(0)("Valor"))
        End Function

    End Class

    ''' <summary>Home schooling and individual schooling records.</summary>
    Public Class EnsinoDomesticoService

        ''' <summary>The kind of a record (RegistoDeEnsinoDomestico.Tipo holds the name).</summary>
        Public Enum TipoRegistoDomestico As Integer
            EnsinoDomestico = 1
            EnsinoIndividual = 2
        End Enum

    End Class

    ''' <summary>Settings of the schools of Macau (Portuguese School of Macau), where some courses
    ''' are assessed qualitatively.</summary>
    Public Class MacauService

        ''' <summary>True when the installation's school is in Macau (a school record flagged
        ''' Macau).</summary>
        Public Shared ReadOnly Property IsMacau As Boolean
            Get
                Dim dt = SQL.Q(BdItem.Identificacao, "SELECT COUNT(*) AS N FROM " & InovarDal.DALIDENT.Escola.Schema.TableName & " WHERE ISNULL(Macau, 0) <> 0", SQL.EmptyParam)
                Return dt.Rows.Count > 0 AndAlso DadosDaConsulta.Inteiro(dt.Rows(0)("N")) > 0
            End Get
        End Property

        ''' <summary>The internal codes (Codigo_Interno) of the courses assessed qualitatively
        ''' (C_Curso.AvaliacaoQualitativa).</summary>
        Public Shared Function GetCodigosInternosAvaliacaoQualitativa() As List(Of Integer)
            Dim dt = SQL.Q(BdItem.EnsinoBasico, "SELECT DISTINCT " & BAS.Curso.Columns.Codigo_Interno & " AS Codigo FROM " & BAS.Curso.Schema.TableName &
                           " WHERE ISNULL(AvaliacaoQualitativa, 0) <> 0 ORDER BY " & BAS.Curso.Columns.Codigo_Interno, SQL.EmptyParam)
            Return dt.Rows.Cast(Of DataRow)().Select(Function(r) DadosDaConsulta.Inteiro(r("Codigo"))).ToList()
        End Function

    End Class

End Namespace

Namespace InovarServices.Semestres

    ''' <summary>How classes divide the school year for assessment.</summary>
    Public Class MomentosAvaliacaoHelper

        ''' <summary>True when class idTurma is assessed by semesters (extra class data
        ''' UsaSemestres set to true or 1); False for the usual three terms.</summary>
        Public Shared Function VerificaConfiguracaoUsaSemestresByTurmaId(idTurma As Integer) As Boolean
            Dim valor = DadosExtraTurmaService.Valor(idTurma, IDadosExtraTurmaService.Key.UsaSemestres)
            If valor Is Nothing Then Return False
            Return DadosDaConsulta.Booleano(valor.Trim().Trim(""""c))
        End Function

    End Class

End Namespace

Namespace InovarServices.Cursos

    ''' <summary>Courses of the basic-education database.</summary>
    Public Class Curso

        ''' <summary>One course: ID is its internal code (C_Curso.Codigo_Interno).</summary>
        Public Class CursoResumo
            Public Property ID As Integer
            Public Property PkCurso As Integer
        End Class

        ''' <summary>The artistic courses of basic education: the courses taught in classes that
        ''' have a MISI artistic course (DALMISI.CursosArtisticos_CodigoMISI), by internal
        ''' code.</summary>
        Public Function ListaCursosArtisticos() As List(Of CursoResumo)
            Dim turmas As New HashSet(Of Integer)
            For Each r As DataRow In SQL.Q(BdItem.MISI, "SELECT " & InovarDal.DALMISI.CursosArtisticos_CodigoMISI.Columns.Fk_Turma & " AS Turma FROM " &
                                           InovarDal.DALMISI.CursosArtisticos_CodigoMISI.Schema.TableName, SQL.EmptyParam).Rows
                turmas.Add(DadosDaConsulta.Inteiro(r("Turma")))
            Next
            Return CursosDasTurmas(turmas)
        End Function

        ''' <summary>The artistic courses of secondary education in articulated or supplementary
        ''' regime: the courses taught in secondary classes (years 14 to 16) that have students
        ''' enrolled in either regime, by internal code.</summary>
        Public Function ListaCursosArtisticosArticuladosSupletivos() As List(Of CursoResumo)
            Dim turmas As New HashSet(Of Integer)
            Dim dt = SQL.Q(BdItem.EnsinoBasico,
                "SELECT DISTINCT t." & BAS.Turma.Columns.Pk_Turma & " AS Turma FROM " & BAS.Turma.Schema.TableName & " t JOIN " & BAS.Matricula.Schema.TableName & " m ON m." &
                BAS.Matricula.Columns.Fk_Turma & " = t." & BAS.Turma.Columns.Pk_Turma &
                " WHERE t." & BAS.Turma.Columns.Fk_Ano & " IN (14, 15, 16) AND (ISNULL(m." & BAS.Matricula.Columns.AlunoComEnsinoArticulado & ", 0) <> 0 OR ISNULL(m." &
                BAS.Matricula.Columns.EnsinoArtisticoSupletivo & ", 0) <> 0)", SQL.EmptyParam)
            For Each r As DataRow In dt.Rows
                turmas.Add(DadosDaConsulta.Inteiro(r("Turma")))
            Next
            Return CursosDasTurmas(turmas)
        End Function

        Private Shared Function CursosDasTurmas(turmas As HashSet(Of Integer)) As List(Of CursoResumo)
            Dim resultado As New List(Of CursoResumo)
            If turmas.Count = 0 Then Return resultado
            Dim dt = SQL.Q(BdItem.EnsinoBasico,
                "SELECT DISTINCT oc." & BAS.OfertaCurricular.Columns.Fk_Turma & " AS Turma, c." & BAS.Curso.Columns.Pk_Curso & " AS Pk, c." & BAS.Curso.Columns.Codigo_Interno & " AS Codigo FROM " &
                BAS.OfertaCurricular.Schema.TableName & " oc JOIN " & BAS.MatrizCurricular.Schema.TableName & " mc ON mc." & BAS.MatrizCurricular.Columns.Pk_MatrizCurricular &
                " = oc." & BAS.OfertaCurricular.Columns.Fk_MatrizCurricular & " JOIN " & BAS.Curso.Schema.TableName & " c ON c." & BAS.Curso.Columns.Pk_Curso & " = mc." &
                BAS.MatrizCurricular.Fk_CursoColumn.ColumnName & " ORDER BY c." & BAS.Curso.Columns.Codigo_Interno, SQL.EmptyParam)
            Dim vistos As New HashSet(Of Integer)
            For Each r As DataRow In dt.Rows
                If Not turmas.Contains(DadosDaConsulta.Inteiro(r("Turma"))) Then Continue For
                Dim codigo = DadosDaConsulta.Inteiro(r("Codigo"))
                If vistos.Add(codigo) Then resultado.Add(New CursoResumo With {.ID = codigo, .PkCurso = DadosDaConsulta.Inteiro(r("Pk"))})
            Next
            Return resultado
        End Function

    End Class

End Namespace
