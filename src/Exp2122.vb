' Builds the per-student record lists (DTODadosAlunoMISI) for a MISI export from three enrolment
' sources: the Profissional database, the InovarRecorrenteDAL database and the MatriculaDecLei357
' table of the Basico database. It also builds enrolment-situation strings and MISI class codes.
' Each list method runs one SQL query over enrolments, walks its rows, finds the student's
' identification and turns stored ids into export codes through the Da... conversion helpers.
' Those helpers read reference lists that CarregaListasGenericas loads once per instance. Class
' codes come from ConstroiCodigoTurmaParaMISI, which fills dictionaries held in UtilXml on first
' use and afterwards only reads them. The EFA variant hands its whole job to
' ExportacaoMISIService.
Imports InovarDal.DALIDENT
Imports InovarDal.DALMISI
Imports InovarServices.DALDTOs
Imports InovarServices.GLOBAL_
Imports InovarMais.Core.SQL
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.Dates
Imports InovarMais.Core.Extensions.Collections
Imports InovarServices
Imports Profissional = InovarProfissionalDAL
Imports DAL = InovarDal.DALENSINOBASICO

''' <summary>
''' The only instance state is the reference lists below, so one instance can serve several export
''' calls in a row, and every call after the first reuses whatever the first call loaded.
''' </summary>
Public Class Exp2122

#Region "Listas Genericas"
    ''' <summary>
    ''' These lists are loaded together by CarregaListasGenericas and stay Nothing until then. The
    ''' export methods pass them to the conversion helpers, so per-row conversions are in-memory
    ''' list searches instead of one query per value.
    ''' </summary>
    Dim _ListaAgrupamentos As List(Of EscolasAgrupamento)
    Dim _ListaNacionalidade As List(Of Nacionalidade_Misi)
    Dim _ListaFormacaoAcademica As List(Of FormacaoAcademica_Misi)
    Dim _ListaProfissao As List(Of Profissao_Misi)
    Dim _ListaSitEmprego As List(Of SituacaoEmprego_Misi)
    Dim _ListaFreguesias As List(Of Freguesias_Misi)
    Dim _ListaConcelhos As List(Of Concelhos_Misi)
    Dim _ListaDistritos As List(Of Distritos_Misi)
    Dim _ListaNomeAno As List(Of NomeAnoEscolar)
    Dim _ListaContratosME As List(Of TipoContratoME_Misi)
    Dim _ListaTipoParentescoME As List(Of Parentesco_Misi)

#End Region

#Region "Metodos publicos"

#Region "Ensino Profissional"
    ''' <summary>
    ''' Returns one DTO per student enrolled in classes flagged for MISI export in the Profissional
    ''' database, for school IDEscola and year AnoLectivo, with an enrolment date between 1 June of
    ''' AnoLectivo and DataMaxima. ListaIdentificacoes supplies the students' personal data and
    ''' ListaCP their postal codes; a student missing from ListaIdentificacoes produces no DTO.
    ''' CodigoEscolaPorDefeito is the exported school code unless the class's school in the group
    ''' has its own nonblank, nonzero code.
    ''' </summary>
    Public Function DaListaAlunosParaExportacaoMISI_Profissional(IDEscola As Integer, CodigoEscolaPorDefeito As String, AnoLectivo As Integer, DataMaxima As String, ListaIdentificacoes As List(Of IdentAluno), ListaCP As List(Of T_Codigos_Postai)) As List(Of DTODadosAlunoMISI)
        Dim _Lista As New List(Of DTODadosAlunoMISI)

        Dim servUtil As New UtilService
        ' Ids of students already added to _Lista. A student reached again by a later row is
        ' skipped, so the first row per student decides which enrolment and class are exported.
        Dim _ListaAlunosComEE As New List(Of Integer)

        ' The contract and school-group tables are loaded once, before the loop, so the per-row
        ' lookups below only search these lists.
        Dim _ListaTipoContratos = (New Profissional.DAL.TipoContratoMEMISICollection).Load.GetList
        Dim listaEscolasAgrupamento = (New EscolasAgrupamentoCollection).Load.GetList

        ' Must run before the loop: the conversion helpers called per row receive the instance
        ' lists and search them with Find, which needs them to be loaded.
        CarregaListasGenericas()

        ' Lower bound of the enrolment-date filter, 1 June of AnoLectivo; for example, AnoLectivo
        ' 2021 gives 2021-06-01. The upper bound is DataMaxima, converted by CDateMinha and cut to
        ' its date part when the parameters are built.
        Dim dataInicioParaFiltro As Date = New Date(AnoLectivo, 6, 1)

        Dim sql As String
        ' The SELECT aliases (IDTurma, IDAluno, TipoEE, NEE, ReduzTurma and others) are the names
        ' the row loop reads. Turma is joined through OfertaCurricular, DistribuicaoCurricular and
        ' MatrizCurricular to Curso for the course code, and through OfertaTurno and
        ' LinhaMatricula to Matricula. EncarregadoEducacao is a LEFT OUTER join, so an enrolment
        ' without one still appears, with null EE columns that make TipoEE DBNull.
        sql = Profissional.DAL.DB.Select(
           Profissional.DAL.Turma.Columns.Pk_Turma & " AS IDTurma",
           Profissional.DAL.Tables.Turma & "." & Profissional.DAL.Turma.Columns.Designacao & " AS NomeTurma",
           Profissional.DAL.Matricula.Columns.Pk_Matricula & " AS IDMatricula",
           Profissional.DAL.Matricula.Columns.Fk_Aluno & " AS IDAluno",
           Profissional.DAL.EncarregadoEducacao.Columns.Tipo & " AS TipoEE",
           Profissional.DAL.EncarregadoEducacao.Columns.Fk_Nacionalidade & " AS NacionalidadeEE",
           Profissional.DAL.EncarregadoEducacao.Columns.Fk_Naturalidade & " AS NaturalidadeEE",
           Profissional.DAL.EncarregadoEducacao.Columns.Fk_FormacaoProfissional & " AS FormacaoEE",
           Profissional.DAL.EncarregadoEducacao.Columns.Fk_Profissao & " AS ProfissaoEE",
           Profissional.DAL.EncarregadoEducacao.Columns.Fk_SituacaoEmprego & " AS SituacaoEE",
           Profissional.DAL.EncarregadoEducacao.NomeColumn.QualifiedName,
           Profissional.DAL.EncarregadoEducacao.Columns.TipoDocumentoIdentificacao,
           Profissional.DAL.EncarregadoEducacao.Columns.DocIdent,
           Profissional.DAL.EncarregadoEducacao.Columns.DataNascimento,
           Profissional.DAL.EncarregadoEducacao.Columns.Sexo,
           Profissional.DAL.EncarregadoEducacao.Columns.Nif,
           Profissional.DAL.EncarregadoEducacao.Columns.Residencia,
           Profissional.DAL.EncarregadoEducacao.Columns.Fk_CodigoPostal,
           Profissional.DAL.EncarregadoEducacao.Columns.Fk_Freguesia,
           Profissional.DAL.EncarregadoEducacao.Columns.Fk_Concelho,
           Profissional.DAL.EncarregadoEducacao.Columns.Fk_Distrito,
           Profissional.DAL.EncarregadoEducacao.Columns.Telefone,
           Profissional.DAL.EncarregadoEducacao.Columns.Email,
           Profissional.DAL.Matricula.Columns.EscalaoEIniciativas & " AS EscalaoEIniciativas",
           Profissional.DAL.Matricula.Columns.EscalaoAbonoFamilia & " AS EscalaoAbonoFamilia",
           Profissional.DAL.Matricula.Columns.TemComputador & " AS TemComputador",
           Profissional.DAL.Matricula.Columns.TemInternet & " AS TemInternet",
           Profissional.DAL.Matricula.Columns.TrabalhadorEstudante & " AS TrabEstudante",
           Profissional.DAL.Matricula.Columns.EscalaoAse & " AS EscalaoAse",
           Profissional.DAL.Matricula.Columns.Despacho50_2005 & " AS Despacho50",
           Profissional.DAL.Matricula.Columns.AlunoComNEE & " AS NEE",
           Profissional.DAL.Turma.Columns.Fk_Ano & " AS IDAno",
           Profissional.DAL.Curso.Columns.Cod_Me & " AS CodCursoME",
           Profissional.DAL.Matricula.Columns.Fk_ContratoME & " AS IDContratoME",
           Profissional.DAL.Turma.Columns.Fk_EscolaAgrupamento & " AS IDEscolaAgrup",
           Profissional.DAL.Matricula.Columns.CodigoMISI_Nee & " AS ReduzTurma",
           Profissional.DAL.Matricula.Columns.AlunoCEI).
           From(Profissional.DAL.Turma.Schema).
           InnerJoin(Profissional.DAL.OfertaCurricular.Fk_TurmaColumn, Profissional.DAL.Turma.Pk_TurmaColumn).
           InnerJoin(Profissional.DAL.DistribuicaoCurricular.Pk_DistribuicaoCurricularColumn, Profissional.DAL.OfertaCurricular.Fk_DistribuicaoCurricularColumn).
           InnerJoin(Profissional.DAL.MatrizCurricular.Pk_MatrizCurricularColumn, Profissional.DAL.DistribuicaoCurricular.Fk_MatrizCurricularColumn).
           InnerJoin(Profissional.DAL.Curso.Pk_CursoColumn, Profissional.DAL.MatrizCurricular.Fk_CursoColumn).
           InnerJoin(Profissional.DAL.OfertaTurno.Fk_OfertaCurricularColumn, Profissional.DAL.OfertaCurricular.Pk_OfertaCurricularColumn).
           InnerJoin(Profissional.DAL.LinhaMatricula.Fk_OfertaTurnoColumn, Profissional.DAL.OfertaTurno.Pk_OfertaTurnoColumn).
           InnerJoin(Profissional.DAL.Matricula.Pk_MatriculaColumn, Profissional.DAL.LinhaMatricula.Fk_MatriculaColumn).
           LeftOuterJoin(Profissional.DAL.EncarregadoEducacao.Pk_EncarregadoEducacaoColumn, Profissional.DAL.Matricula.EncarregadoEducacaoColumn).BuildSqlStatement

        ' WHERE is appended as raw text after the builder output. The exact text of the opening
        ' 'WHERE (' and of the situation-6 and MatriculaActiva clauses matters, because the second
        ' query is made from this string by Replace on those fragments. Changing their spacing or
        ' wording here makes the Replace calls match nothing.
        sql = sql & "WHERE (" & Profissional.DAL.Tables.OfertaCurricular & "." & Profissional.DAL.OfertaCurricular.Columns.Fk_Escola & " = @IDEscola) "
        ' Keeps enrolments of year @AnoLectivo in classes with ExportarTurmaParaMISI set, whose
        ' line situation is neither 6 nor 5, whose enrolment is active and has its own
        ' ExportarMISI flag set, and whose enrolment date falls in the parameter range built by
        ' SQLIsBetweenParam.
        sql = sql & "AND (" & Profissional.DAL.Turma.Columns.AnoLectivo & " = @AnoLectivo) AND (" & Profissional.DAL.Turma.Columns.ExportarTurmaParaMISI & " <> 0) " _
        & "AND (" & Profissional.DAL.LinhaMatricula.Columns.Fk_SituacaoMatricula & " <> 6) AND (" & Profissional.DAL.Matricula.Columns.MatriculaActiva & " <> 0) " _
        & "AND (" & servUtil.SQLIsBetweenParam(Profissional.DAL.Matricula.DataMatriculaColumn.QualifiedName, "dataInicioParaFiltro", "DataMaxima") & ") " _
        & "AND (" & Profissional.DAL.Matricula.Columns.ExportarMISI & " <> 0) " _
        & "AND (" & Profissional.DAL.LinhaMatricula.Columns.Fk_SituacaoMatricula & " <> 5)"

        ' GROUP BY lists every selected column, so rows equal in all of them collapse into one.
        ' This happens, for example, when the same enrolment is reached through several
        ' OfertaTurno and LinhaMatricula paths. A column added to the SELECT list must also be
        ' added here, because SQL needs every non-aggregated column in the grouping.
        sql = sql & "GROUP BY " & Profissional.DAL.Turma.Columns.Pk_Turma & ", " & Profissional.DAL.Tables.Turma & "." & Profissional.DAL.Turma.Columns.Designacao & ", " & Profissional.DAL.Matricula.Columns.Pk_Matricula & ", " & Profissional.DAL.Matricula.Columns.Fk_Aluno & ", " _
        & Profissional.DAL.EncarregadoEducacao.Columns.Tipo & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.Fk_Nacionalidade & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.Fk_Naturalidade & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.Fk_FormacaoProfissional & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.Fk_Profissao & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.Fk_SituacaoEmprego & ", " _
            & Profissional.DAL.Matricula.Columns.EscalaoEIniciativas & ", " _
            & Profissional.DAL.Matricula.Columns.TemComputador & ", " _
            & Profissional.DAL.Matricula.Columns.TemInternet & ", " _
            & Profissional.DAL.Matricula.Columns.EscalaoAbonoFamilia & ", " _
            & Profissional.DAL.Matricula.Columns.TrabalhadorEstudante & ", " _
            & Profissional.DAL.Matricula.Columns.EscalaoAse & ", " _
            & Profissional.DAL.Matricula.Columns.Despacho50_2005 & ", " _
            & Profissional.DAL.Matricula.Columns.AlunoComNEE & ", " _
            & Profissional.DAL.Turma.Columns.Fk_Ano & ", " _
            & Profissional.DAL.Curso.Columns.Cod_Me & ", " _
            & Profissional.DAL.Matricula.Columns.Fk_ContratoME & ", " _
            & Profissional.DAL.Turma.Columns.Fk_EscolaAgrupamento & ", " _
            & Profissional.DAL.Matricula.Columns.CodigoMISI_Nee & ", " _
            & Profissional.DAL.Matricula.Columns.AlunoCEI & ", " _
            & Profissional.DAL.EncarregadoEducacao.NomeColumn.QualifiedName & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.TipoDocumentoIdentificacao & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.DocIdent & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.DataNascimento & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.Sexo & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.Nif & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.Residencia & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.Fk_CodigoPostal & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.Fk_Freguesia & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.Fk_Concelho & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.Fk_Distrito & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.Telefone & ", " _
            & Profissional.DAL.EncarregadoEducacao.Columns.Email & " "
        ' Highest Fk_Ano first. Together with the per-student skip in the loop, a student with
        ' rows in several year-of-study ids exports the row with the highest id.
        sql = sql & "ORDER BY " & Profissional.DAL.Turma.Columns.Fk_Ano & " DESC "

        ' First query: students with a qualifying active enrolment whose line situation is not 6.
        Dim todos As DataTable = Q(InovarDal.SubSonicHelper.ConnString.SubsonicProviderHelpers.Profissional,
                        sql,
                        Parameter(Of Integer)("IDEscola", IDEscola),
                        Parameter(Of Integer)("AnoLectivo", AnoLectivo),
                        Parameter(Of Date)("dataInicioParaFiltro", dataInicioParaFiltro),
                        Parameter(Of Date)("DataMaxima", UtilService.CDateMinha(DataMaxima).Date))

        ' Distinct student ids of the first result. They are written into the second query as an
        ' exclusion list, so no student comes back from both queries.
        Dim alunosMatriculas As List(Of Integer) = todos.Distinct("IDAluno")

        Dim sql_Sem As String
        ' The second query reuses the first text with three rewrites. It inserts 'Fk_Aluno NOT IN
        ' (ids found) AND' inside the first WHERE parenthesis, flips the situation-6 test to
        ' equality, and removes the MatriculaActiva condition. This picks up students whose
        ' qualifying lines are in situation 6, active or not, so they are still reported.
        sql_Sem = sql.Replace("WHERE (", "WHERE (" & Profissional.DAL.Matricula.Columns.Fk_Aluno & " NOT IN " & UtilService.BuildIN(alunosMatriculas, "") & " AND ")
        sql_Sem = sql_Sem.Replace("AND (" & Profissional.DAL.LinhaMatricula.Columns.Fk_SituacaoMatricula & " <> 6) ", "AND (" & Profissional.DAL.LinhaMatricula.Columns.Fk_SituacaoMatricula & " = 6) ")
        sql_Sem = sql_Sem.Replace("AND (" & Profissional.DAL.Matricula.Columns.MatriculaActiva & " <> 0)", "")

        ' Takes the same four parameters as the first query. The NOT IN list added above is
        ' literal text inside the SQL, not a parameter.
        Dim semMatriculas As DataTable = Q(InovarDal.SubSonicHelper.ConnString.SubsonicProviderHelpers.Profissional,
                        sql_Sem,
                        Parameter(Of Integer)("IDEscola", IDEscola),
                        Parameter(Of Integer)("AnoLectivo", AnoLectivo),
                        Parameter(Of Date)("dataInicioParaFiltro", dataInicioParaFiltro),
                        Parameter(Of Date)("DataMaxima", UtilService.CDateMinha(DataMaxima).Date))

        todos.Merge(semMatriculas)

        ' Service1920 supplies the check-digit, postal-code and parish/municipality/district
        ' helpers used for the EE fields.
        Dim servPaises As New Service1920

        ' Only the postal codes that the merged EE rows reference are fetched, with a single IN
        ' query. GetFullCP then searches this short list for each row.
        Dim listaIDsCP As List(Of Integer) = todos.Distinct(Profissional.DAL.EncarregadoEducacao.Columns.Fk_CodigoPostal)

        Dim listaCodigosPostais = (New T_Codigos_PostaiCollection).Where(T_Codigos_Postai.Columns.Id, SubSonic.Comparison.In, listaIDsCP).Load.GetList

        ' One pass per merged row. Rows that fail the identification or already-exported test
        ' below add nothing.
        For Each row As DataRow In todos.Rows

            ' Pairs the row's student id with its identification. Identificacao stays Nothing when
            ' the id is 0 (a nonzero Integer counts as True in the If) or when ListaIdentificacoes
            ' has no entry with that key.
            Dim aluno = New With {
                .Id = CType(row("IDAluno"), Integer),
                .Identificacao = CType(Nothing, IdentAluno)
                }

            If aluno.Id Then
                aluno.Identificacao = ListaIdentificacoes.Find(Function(V) V.Pk_IdentAluno = aluno.Id)
            End If

            ' Per-row defaults. Every EE, parent and student field starts empty or zero and keeps
            ' that value when its source is missing, so the DTO constructor always receives a
            ' value for each argument.
            Dim IDEE As Integer = 0

            Dim NaturalidadeEE As String = ""
            Dim NacionalidadeEE As String = ""
            Dim FormacaoEE As Integer = 0
            Dim ProfissaoEE As String = ""
            Dim SituacaoEE As Integer = 0

            Dim NomeEE As String = ""
            Dim TipoDocEE As String = ""
            Dim DigitoEE As String = ""
            Dim Documento As String = ""
            Dim NacimentoEE As Date
            Dim SexoEE As String = ""
            Dim NifEE As String = ""
            Dim ResidenciaEE As String = ""
            Dim CP4EE As String = ""
            Dim FreguesiaEE As String = ""
            Dim DistritoEE As String = ""
            Dim ConcelhoEE As String = ""
            Dim TelefoneEE As String = ""
            Dim EmailEE As String = ""

            Dim NacionalidadePai As String = ""
            Dim NaturalidadePai As String = ""
            Dim FormacaoPai As Integer = 0
            Dim ProfissaoPai As String = ""
            Dim SituacaoPai As Integer = 0
            Dim ExportarPai As Boolean = False

            Dim NacionalidadeMae As String = ""
            Dim NaturalidadeMae As String = ""
            Dim FormacaoMae As Integer = 0
            Dim ProfissaoMae As String = ""
            Dim SituacaoMae As Integer = 0
            Dim ExportarMae As Boolean = False

            ' Starts at the caller's default and may be replaced further down by the school code
            ' of the class's school in the group.
            Dim CodigoEscolaParaMISI As String = CodigoEscolaPorDefeito

            Dim ProcessoEE As String = ""
            Dim TipoDocIdent As Integer = 0
            Dim DocIdent As String = ""

            Dim Nacionalidade As String = ""
            Dim Naturalidade As String = ""


            ' The row is turned into a DTO only when the student was found and has not been
            ' exported yet in this call; later rows for the same Pk_IdentAluno fail the Contains
            ' test.
            If aluno.Identificacao IsNot Nothing AndAlso Not _ListaAlunosComEE.Contains(aluno.Identificacao.Pk_IdentAluno) Then

                'Encarregado de Educação
                If row("TipoEE") Is DBNull.Value Then
                    IDEE = 0
                Else
                    ' The stored relation id becomes its MISI code through Parentesco_Misi. The
                    ' other EE ids go through the list-based helpers, which return empty, 0 or
                    ' 9998 when the id is 0 or not in the list.
                    IDEE = New Parentesco_Misi(CInt(row("TipoEE"))).CodPar
                    NaturalidadeEE = DaAbreviaturaPaisNaturalidadeNacionalidade(row.Try("NaturalidadeEE", 0), _ListaNacionalidade)
                    NacionalidadeEE = DaAbreviaturaPaisNaturalidadeNacionalidade(row.Try("NacionalidadeEE", 0), _ListaNacionalidade)
                    FormacaoEE = DaCodigoFormacaoAcademica(row.Try("FormacaoEE", 0), _ListaFormacaoAcademica)
                    ProfissaoEE = DaCodigoProfissao(row.Try("ProfissaoEE", 0), _ListaProfissao)
                    SituacaoEE = DaCodigoSituacaoEmprego(row.Try("SituacaoEE", 0), _ListaSitEmprego)
                    NomeEE = row.Try(Profissional.DAL.EncarregadoEducacao.Columns.Nome)
                    ' TipoDocEE is declared as String, yet it is compared with the numbers 1 and 5
                    ' below; VB converts it to a number for those comparisons.
                    TipoDocEE = row.Try(Profissional.DAL.EncarregadoEducacao.Columns.TipoDocumentoIdentificacao, 0)

                    ' Type 1: the stored document is exported unchanged, and DaDigitoBI computes
                    ' its check digit. Type 5: DaControloCC returns a list whose first item
                    ' becomes the digit and whose last item becomes the document. Any other type:
                    ' the document is copied and DigitoEE stays empty.
                    If TipoDocEE = 1 Then
                        Documento = row.Try(Profissional.DAL.EncarregadoEducacao.Columns.DocIdent)
                        DigitoEE = servPaises.DaDigitoBI(Documento)
                    ElseIf TipoDocEE = 5 Then
                        Dim lista As List(Of String) = servPaises.DaControloCC(row.Try(Profissional.DAL.EncarregadoEducacao.Columns.DocIdent))
                        DigitoEE = lista.First()
                        Documento = lista.Last()
                    Else
                        Documento = row.Try(Profissional.DAL.EncarregadoEducacao.Columns.DocIdent)
                    End If

                    ' A null EE birth date falls back to 1 January 1900 before
                    ' To_ddmmyyyy_ZeroPadded formats it, so the field is never left unset when an
                    ' EE exists.
                    NacimentoEE = row.Try(Profissional.DAL.EncarregadoEducacao.Columns.DataNascimento, #1/1/1900#).To_ddmmyyyy_ZeroPadded
                    SexoEE = row.Try(Profissional.DAL.EncarregadoEducacao.Columns.Sexo)
                    NifEE = row.Try(Profissional.DAL.EncarregadoEducacao.Columns.Nif)
                    ResidenciaEE = row.Try(Profissional.DAL.EncarregadoEducacao.Columns.Residencia)
                    ' A missing postal-code id reads as 0; GetFullCP resolves the id against the
                    ' preloaded listaCodigosPostais, not against the caller's ListaCP.
                    Dim IDCodigoPostal As Integer = row.Try(Profissional.DAL.EncarregadoEducacao.Columns.Fk_CodigoPostal, 0)
                    CP4EE = servPaises.GetFullCP(IDCodigoPostal, listaCodigosPostais)

                    Dim IDFreguesia As Integer = row.Try(Profissional.DAL.EncarregadoEducacao.Columns.Fk_Freguesia, 0)
                    ' Resolves names from the EE's parish id using the instance list
                    ' _ListaFreguesias.
                    Dim DistritoConcelhoFreguesia = servPaises.GetDistritoConcelhoFreguesia(IDFreguesia, _ListaFreguesias)

                    ' Item1 is the parish, Item2 the municipality and Item3 the district. The next
                    ' two fallbacks run only when the parish lookup leaves a part empty.
                    FreguesiaEE = DistritoConcelhoFreguesia.Item1
                    ConcelhoEE = DistritoConcelhoFreguesia.Item2
                    DistritoEE = DistritoConcelhoFreguesia.Item3
                    If DistritoEE = "" Then
                        DistritoEE = servPaises.GetDistrito(row.Try(Profissional.DAL.EncarregadoEducacao.Columns.Fk_Distrito, 0), _ListaDistritos)
                    End If
                    If ConcelhoEE = "" Then
                        ConcelhoEE = servPaises.GetConcelho(row.Try(Profissional.DAL.EncarregadoEducacao.Columns.Fk_Concelho, 0), _ListaConcelhos)
                    End If
                    ' Phone and email are read by column-name strings taken from
                    ' InovarDal.DALIDENT's EncarregadoEducacao, so those names must match the
                    ' columns of the Profissional result for row.Try to find them.
                    TelefoneEE = row.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Telefone)
                    EmailEE = row.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Email)
                End If

                'Encarregado de Educação - FIM

                If aluno.Identificacao.Id_TipoDocIdentHasValue Then
                    ' The student's document type and the value in OutroDocIdent. ProcessoEE is
                    ' passed in the DTO slot right after NumeroProcesso.
                    TipoDocIdent = aluno.Identificacao.Id_TipoDocIdent
                    ProcessoEE = aluno.Identificacao.OutroDocIdent
                End If

                ' DocIdent ends up holding the student's birth date formatted by
                ' To_ddmmyyyy_ZeroPadded, not a document number; it stays empty when no birth date
                ' is stored.
                If aluno.Identificacao.NascimentoHasValue Then DocIdent = aluno.Identificacao.Nascimento.To_ddmmyyyy_ZeroPadded

                ' The same Sigla lookup serves both nationality and country of naturality, so an
                ' unknown or zero id gives an empty string in either field.
                If aluno.Identificacao.Id_NacionalidadeHasValue Then Nacionalidade = DaAbreviaturaPaisNaturalidadeNacionalidade(aluno.Identificacao.Id_Nacionalidade, _ListaNacionalidade)
                If aluno.Identificacao.Id_NaturalidadePaisHasValue Then Naturalidade = DaAbreviaturaPaisNaturalidadeNacionalidade(aluno.Identificacao.Id_NaturalidadePais, _ListaNacionalidade)

                ' Student postal text in the form 'Codigo-CP3 Localidade'. For example, Codigo
                ' 1000, CP3 001 and Localidade X give '1000-001 X'. It stays empty when the id is
                ' missing, 0 or not found in ListaCP.
                Dim cp7 As String = ""

                If aluno.Identificacao.Id_Codigo_PostalHasValue Then
                    If aluno.Identificacao.Id_Codigo_Postal <> 0 Then
                        Dim oCP As T_Codigos_Postai = Nothing
                        oCP = ListaCP.Find(Function(V) V.Id = aluno.Identificacao.Id_Codigo_Postal)
                        If oCP IsNot Nothing Then cp7 = oCP.Codigo & "-" & oCP.CP3 & " " & oCP.Localidade
                    End If
                End If

                'Telefone
                Dim Telefone As String = ""
                ' The mobile number is used first. TELEFONE1 is used only when the mobile number
                ' is blank after trimming; if both are blank, Telefone stays empty.
                If Trim(aluno.Identificacao.Telemovel) <> "" Then
                    Telefone = aluno.Identificacao.Telemovel
                ElseIf Trim(aluno.Identificacao.TELEFONE1) <> "" Then
                    Telefone = aluno.Identificacao.TELEFONE1
                End If

                ' A missing Falecido_Pai is written back as False on the IdentAluno object that
                ' came from ListaIdentificacoes, so the caller's list entry changes too and the
                ' father is treated as living.
                If Not aluno.Identificacao.Falecido_PaiHasValue Then
                    aluno.Identificacao.Falecido_Pai = False
                End If

                ' Father data is flagged for export only when he is not marked deceased and both
                ' nationality and naturality resolve to a nonempty abbreviation. The training,
                ' profession and employment codes are still computed when the flag ends up False.
                If Not aluno.Identificacao.Falecido_Pai Then
                    ExportarPai = True

                    'Pai
                    If aluno.Identificacao.Id_Nacionalidade_PaiHasValue Then NacionalidadePai = DaAbreviaturaPaisNaturalidadeNacionalidade(aluno.Identificacao.Id_Nacionalidade_Pai, _ListaNacionalidade)
                    If aluno.Identificacao.Id_Naturalidade_PaiHasValue Then NaturalidadePai = DaAbreviaturaPaisNaturalidadeNacionalidade(aluno.Identificacao.Id_Naturalidade_Pai, _ListaNacionalidade)
                    If aluno.Identificacao.Codigo_Nivel_PaiHasValue Then FormacaoPai = DaCodigoFormacaoAcademica(aluno.Identificacao.Codigo_Nivel_Pai, _ListaFormacaoAcademica)
                    '---------------------------------------------------------------------------------------------------------------------------
                    If aluno.Identificacao.Codigo_Socio_PaiHasValue Then ProfissaoPai = DaCodigoProfissao(aluno.Identificacao.Codigo_Socio_Pai, _ListaProfissao)
                    If aluno.Identificacao.Id_SituacaoEmp_PaiHasValue Then SituacaoPai = DaCodigoSituacaoEmprego(aluno.Identificacao.Id_SituacaoEmp_Pai, _ListaSitEmprego)
                    'Pai FIM

                    If String.IsNullOrEmpty(NacionalidadePai) OrElse String.IsNullOrEmpty(NaturalidadePai) Then
                        ExportarPai = False
                    End If

                End If

                ' The mother follows the father's rules: a null deceased flag becomes False on the
                ' shared object, and ExportarMae needs both country abbreviations.
                If Not aluno.Identificacao.Falecido_MaeHasValue Then
                    aluno.Identificacao.Falecido_Mae = False
                End If

                If Not aluno.Identificacao.Falecido_Mae Then
                    ExportarMae = True

                    'Mae
                    If aluno.Identificacao.Id_Nacionalidade_MaeHasValue Then NacionalidadeMae = DaAbreviaturaPaisNaturalidadeNacionalidade(aluno.Identificacao.Id_Nacionalidade_Mae, _ListaNacionalidade)
                    If aluno.Identificacao.Id_Naturalidade_MaeHasValue Then NaturalidadeMae = DaAbreviaturaPaisNaturalidadeNacionalidade(aluno.Identificacao.Id_Naturalidade_Mae, _ListaNacionalidade)
                    If aluno.Identificacao.Codigo_Nivel_MaeHasValue Then FormacaoMae = DaCodigoFormacaoAcademica(aluno.Identificacao.Codigo_Nivel_Mae, _ListaFormacaoAcademica)
                    '---------------------------------------------------------------------------------------------------------------------------
                    If aluno.Identificacao.Codigo_Socio_MaeHasValue Then ProfissaoMae = DaCodigoProfissao(aluno.Identificacao.Codigo_Socio_Mae, _ListaProfissao)
                    If aluno.Identificacao.Id_SituacaoEmp_MaeHasValue Then SituacaoMae = DaCodigoSituacaoEmprego(aluno.Identificacao.Id_SituacaoEmp_Mae, _ListaSitEmprego)
                    'Mae FIM


                    If String.IsNullOrEmpty(NacionalidadeMae) OrElse String.IsNullOrEmpty(NaturalidadeMae) Then
                        ExportarMae = False
                    End If

                End If

                'localidade de residencia
                Dim CodConcelhoResidenciaMisi As String = "0"
                Dim CodDistritoResidenciaMisi As String = "0"

                Dim CodFregResMisi As String = "0"
                If aluno.Identificacao.Id_Freguesia_ResidenciaHasValue Then CodFregResMisi = servUtil.DaCodFreguesia(aluno.Identificacao.Id_Freguesia_Residencia, _ListaFreguesias) : CodConcelhoResidenciaMisi = Mid(CodFregResMisi, 1, 4) : CodDistritoResidenciaMisi = Mid(CodFregResMisi, 1, 2)

                'Servio Social
                Dim IDServicoSocial As Integer = 0
                Dim Numero_SS As String = ""


                Dim IDEducacao As Integer = 0
                Dim EscalaoAbono As Integer = 0
                Dim TComp As Boolean = False
                Dim TIntern As Boolean = False

                Dim TrabEstudante As Boolean = False
                Dim AlunoComNee As Boolean = False
                Dim escA As Integer = 0
                Dim dispEsp As Integer = 0

                ' The social-support entity id and number come from the student's identification,
                ' not from the enrolment row.
                If aluno.Identificacao.SubsidioEntidadeHasValue Then IDServicoSocial = aluno.Identificacao.SubsidioEntidade

                Numero_SS = aluno.Identificacao.SubsidioNumero

                ' The trimmed letter becomes a numeric level: 'A' gives 2, 'B' gives 1 and 'C'
                ' gives 3. Any other text, or null, leaves 0. The match is case-sensitive, so 'a'
                ' gives 0.
                If row("EscalaoEIniciativas") IsNot DBNull.Value Then
                    Select Case Trim(row("EscalaoEIniciativas"))
                        Case "A" : IDEducacao = 2
                        Case "B" : IDEducacao = 1
                        Case "C" : IDEducacao = 3
                    End Select
                End If

                ' Clamps the stored allowance level: a value above 6 becomes 0, then 4 to 6 become
                ' 3. For example, 7 gives 0, 5 gives 3 and 2 stays 2. The order of the two tests
                ' matters: swapped, 7 would end up as 3.
                If row("EscalaoAbonoFamilia") IsNot DBNull.Value Then EscalaoAbono = row("EscalaoAbonoFamilia")
                If EscalaoAbono > 6 Then EscalaoAbono = 0
                If EscalaoAbono > 3 Then EscalaoAbono = 3

                ' Each flag is copied from the enrolment when not null; a null value leaves False.
                If row("TemComputador") IsNot DBNull.Value Then TComp = row("TemComputador")
                If row("TemInternet") IsNot DBNull.Value Then TIntern = row("TemInternet")
                If row("TrabEstudante") IsNot DBNull.Value Then TrabEstudante = row("TrabEstudante")
                If row("NEE") IsNot DBNull.Value Then AlunoComNee = row("NEE")

                ' Only the last character of the trimmed, uppercased value counts. '1A' gives 2
                ' and 'b' gives 1. A value ending in 'C' gives 3 only when AnoLectivo is after
                ' 2019, so for 2019 and earlier it stays 0. Any other ending leaves 0.
                If row("EscalaoAse") IsNot DBNull.Value Then
                    If Trim(UCase(CStr(row("EscalaoAse")))).EndsWith("A") Then escA = 2
                    If Trim(UCase(CStr(row("EscalaoAse")))).EndsWith("B") Then escA = 1
                    If Trim(UCase(CStr(row("EscalaoAse")))).EndsWith("C") AndAlso AnoLectivo > 2019 Then escA = 3
                End If

                ' Despacho50 is stored as an integer flag or code; a null value leaves 0.
                If row("Despacho50") IsNot DBNull.Value Then dispEsp = row("Despacho50")

                Dim IDano As Integer = 0
                ' The year-of-study id goes into two DTO slots and also selects the class-code
                ' prefix inside ConstroiCodigoTurmaParaMISI.
                If row("IDAno") IsNot DBNull.Value Then IDano = CInt(row("IDAno"))

                Dim CodCurso As Integer = 0
                If row("CodCursoME") IsNot DBNull.Value Then CodCurso = CInt(row("CodCursoME"))

                ' School-code override: the class's IDEscolaAgrup is looked up in
                ' listaEscolasAgrupamento, and its CodigoEscolaMISI replaces the default.
                Dim IDEscolaAgrup As Integer = 0

                If row("IDEscolaAgrup") IsNot DBNull.Value Then IDEscolaAgrup = CInt(row("IDEscolaAgrup"))
                If IDEscolaAgrup <> 0 Then
                    Dim oAgrup As EscolasAgrupamento = Nothing
                    oAgrup = listaEscolasAgrupamento.Find(Function(V) V.Pk_EscolaAgrupamento = IDEscolaAgrup)
                    If oAgrup IsNot Nothing Then CodigoEscolaParaMISI = oAgrup.CodigoEscolaMISI
                End If
                ' A blank or '0' code from the group restores the caller's default, as does no
                ' match at all, since the variable then was never changed.
                If Trim(CodigoEscolaParaMISI) = "" Or CodigoEscolaParaMISI = "0" Then CodigoEscolaParaMISI = CodigoEscolaPorDefeito

                ' MISI class code from the Profissional cache. For example, year-of-study id 15
                ' and class name 'A' give 'PROF_2_A'. The code is empty for other year ids or when
                ' the class is not in the cache.
                Dim CodigoTurmaMISI As String = ConstroiCodigoTurmaParaMISI(AnoLectivo, CInt(row("IDTurma")), True, False, False)

                ' The contract code defaults to 6 and is replaced by CodME when the enrolment's
                ' contract id is found in _ListaTipoContratos.
                Dim TipoContratoME As Integer = 6
                Dim IDContratoME As Integer = 0

                If row("IDContratoME") IsNot DBNull.Value Then IDContratoME = CInt(row("IDContratoME"))

                If IDContratoME <> 0 Then
                    Dim oContrato As Profissional.DAL.TipoContratoMEMISI = Nothing
                    oContrato = _ListaTipoContratos.Find(Function(V) V.Pk_TipoContratoME = IDContratoME)
                    If oContrato IsNot Nothing Then TipoContratoME = oContrato.CodME
                End If

                ' The beneficiary number defaults to nine 9s. The stored N_Benef replaces it only
                ' when the social-service id is 1 to 5, the value is numeric and it is exactly 9
                ' characters long; for example, '12345678' (8 characters) keeps the default.
                Dim n_Benef = "999999999"

                If IsIn(aluno.Identificacao.Id_Servico_Social, {1, 2, 3, 4, 5}) AndAlso IsNumeric(aluno.Identificacao.N_Benef) AndAlso aluno.Identificacao.N_Benef.Length = 9 Then n_Benef = Left(aluno.Identificacao.N_Benef, 9)

                ' Positional constructor, so the argument order must match DTODadosAlunoMISI
                ' exactly. The year id fills two slots, ReduzTurma defaults to 2 and AlunoCEI to
                ' False when null, and Email, NFiscal and NumUnicoMISI come straight from the
                ' identification.
                _Lista.Add(New DTODadosAlunoMISI(CInt(row("IDAluno")),
                                                           CInt(row("IDMatricula")),
                                                           CInt(row("IDTurma")),
                                                           CodigoTurmaMISI,
                                                           CodigoEscolaParaMISI,
                                                           aluno.Identificacao.Nome,
                                                           aluno.Identificacao.NumeroProcesso,
                                                           ProcessoEE,
                                                           TipoDocIdent,
                                                           DocIdent,
                                                           Trim(Nacionalidade),
                                                           Trim(Naturalidade),
                                                           aluno.Identificacao.Sexo,
                                                           Replace(aluno.Identificacao.Residencia, vbCrLf, " "),
                                                           cp7,
                                                           Telefone,
                                                           aluno.Identificacao.Email,
                                                           ExportarPai,
                                                           Trim(NaturalidadePai),
                                                           Trim(NacionalidadePai),
                                                           FormacaoPai,
                                                           ProfissaoPai,
                                                           SituacaoPai,
                                                           ExportarMae,
                                                           Trim(NaturalidadeMae),
                                                           Trim(NacionalidadeMae),
                                                           FormacaoMae,
                                                           ProfissaoMae,
                                                           SituacaoMae,
                                                           IDEE,
                                                           Trim(NaturalidadeEE),
                                                           Trim(NacionalidadeEE),
                                                           FormacaoEE,
                                                           ProfissaoEE,
                                                           SituacaoEE,
                                                           CodDistritoResidenciaMisi,
                                                           CodConcelhoResidenciaMisi,
                                                           CodFregResMisi,
                                                           IDServicoSocial,
                                                           Numero_SS,
                                                           IDEducacao,
                                                           EscalaoAbono,
                                                           TComp,
                                                           TIntern,
                                                           TrabEstudante,
                                                           escA,
                                                           AlunoComNee,
                                                           dispEsp,
                                                           False,
                                                           IDano, IDano, CodCurso, False, "",
                                                           TipoContratoME, False,
                                                           row.Try("ReduzTurma", 2),
                                                           row.Try(Profissional.DAL.Matricula.Columns.AlunoCEI, False),
                                                           NomeEE,
                                                           TipoDocEE,
                                                           DigitoEE,
                                                           Documento,
                                                           NacimentoEE,
                                                           SexoEE,
                                                           NifEE,
                                                           ResidenciaEE,
                                                           CP4EE,
                                                           FreguesiaEE,
                                                           ConcelhoEE,
                                                           DistritoEE,
                                                           TelefoneEE,
                                                           EmailEE,
                                                           aluno.Identificacao.NFiscal,
                                                           n_Benef, aluno.Identificacao.NumUnicoMISI))

                ' Marks the student as exported, so any later row for the same student is skipped.
                _ListaAlunosComEE.Add(aluno.Identificacao.Pk_IdentAluno)
            End If
        Next row

        ' One entry per exported student, in the order the rows were processed.
        Return _Lista

    End Function

#End Region

#Region "Ensino Recorrente"
    ''' <summary>
    ''' Gives the same output as the Profissional method, read from the InovarRecorrenteDAL
    ''' database. Differences: a single query that excludes line situation 10 and has no
    ''' active-enrolment test. The school code is always CodigoEscola. There is no ORDER BY, so the
    ''' first row the database returns per student decides. The course code defaults to 19,
    ''' EscalaoAbono is not clamped, and a nonzero Codigo_Deficiencia forces the NEE flag.
    ''' </summary>
    Public Function DaListaAlunosParaExportacaoMISI_Recorrente(IDEscola As Integer, CodigoEscola As String, AnoLectivo As Integer, DataMaxima As String, ListaIdentificacoes As List(Of IdentAluno), ListaCP As List(Of T_Codigos_Postai)) As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI)
        Dim _Lista As New List(Of InovarServices.DALDTOs.DTODadosAlunoMISI)

        Dim servUtil As New GLOBAL_.UtilService
        ' Ids of students already exported in this call; only the first row per student produces a
        ' DTO.
        Dim _ListaAlunosComEE As New List(Of Integer)

        ' Contract types come from TipoContratoME_MisiCollection here, not from the Profissional
        ' contract table.
        Dim _ListaTipoContratos = (New TipoContratoME_MisiCollection).Load.GetList

        CarregaListasGenericas()

        Dim dataInicioParaFiltro As Date = New Date(AnoLectivo, 6, 1)

        Dim sql As String
        ' The 'distinct' text before the first column makes the statement a SELECT DISTINCT. It
        ' removes duplicate rows produced by the joins, in place of the GROUP BY of the
        ' Profissional query.
        sql = InovarRecorrenteDAL.DAL.DB.Select(
           "distinct " & InovarRecorrenteDAL.DAL.Turma.Columns.Pk_Turma & " AS IDTurma",
           InovarRecorrenteDAL.DAL.Tables.Turma & "." & InovarRecorrenteDAL.DAL.Turma.Columns.Designacao & " AS NomeTurma",
           InovarRecorrenteDAL.DAL.Matricula.Columns.Pk_Matricula & " AS IDMatricula",
           InovarRecorrenteDAL.DAL.Matricula.Columns.Fk_Aluno & " AS IDAluno",
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Tipo & " AS TipoEE",
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Fk_Nacionalidade & " AS NacionalidadeEE",
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Fk_Naturalidade & " AS NaturalidadeEE",
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Fk_FormacaoProfissional & " AS FormacaoEE",
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Fk_Profissao & " AS ProfissaoEE",
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Fk_SituacaoEmprego & " AS SituacaoEE",
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.NomeColumn.QualifiedName,
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.IdTipoDoc,
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.DocIdent,
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.DataNascimento,
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Sexo,
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Nif,
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Residencia,
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Fk_CodigoPostal,
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Fk_Freguesia,
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Fk_Concelho,
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Fk_Distrito,
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Telefone,
           InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Email,
           InovarRecorrenteDAL.DAL.Matricula.Columns.EscalaoEIniciativas & " AS EscalaoEIniciativas",
           InovarRecorrenteDAL.DAL.Matricula.Columns.EscalaoAbonoFamilia & " AS EscalaoAbonoFamilia",
           InovarRecorrenteDAL.DAL.Matricula.Columns.TemComputador & " AS TemComputador",
           InovarRecorrenteDAL.DAL.Matricula.Columns.TemInternet & " AS TemInternet",
           InovarRecorrenteDAL.DAL.Matricula.Columns.TrabalhadorEstudante & " AS TrabEstudante",
           InovarRecorrenteDAL.DAL.Matricula.Columns.EscalaoAse & " AS EscalaoAse",
           InovarRecorrenteDAL.DAL.Matricula.Columns.Despacho50_2005 & " AS Despacho50",
           InovarRecorrenteDAL.DAL.Matricula.Columns.AlunoComNEE & " AS NEE",
           InovarRecorrenteDAL.DAL.Turma.Columns.Fk_Ano & " AS IDAno",
           InovarRecorrenteDAL.DAL.Curso.Columns.Cod_Me & " AS CodCursoME",
           InovarRecorrenteDAL.DAL.Matricula.Columns.Fk_ContratoME & " AS IDContratoME",
           InovarRecorrenteDAL.DAL.Matricula.Columns.ReduzTurma & " AS ReduzTurma").
           From(InovarRecorrenteDAL.DAL.Turma.Schema).
           InnerJoin(InovarRecorrenteDAL.DAL.OfertaCurricular.Fk_TurmaColumn, InovarRecorrenteDAL.DAL.Turma.Pk_TurmaColumn).
           InnerJoin(InovarRecorrenteDAL.DAL.MatrizCurricular.Pk_MatrizCurricularColumn, InovarRecorrenteDAL.DAL.OfertaCurricular.Fk_MatrizCurricularColumn).
           InnerJoin(InovarRecorrenteDAL.DAL.Curso.Pk_CursoColumn, InovarRecorrenteDAL.DAL.MatrizCurricular.Fk_CursoColumn).
           InnerJoin(InovarRecorrenteDAL.DAL.OfertaTurno.Fk_OfertaCurricularColumn, InovarRecorrenteDAL.DAL.OfertaCurricular.Pk_OfertaCurricularColumn).
           InnerJoin(InovarRecorrenteDAL.DAL.LinhaMatricula.Fk_OfertaTurnoColumn, InovarRecorrenteDAL.DAL.OfertaTurno.Pk_OfertaTurnoColumn).
           InnerJoin(InovarRecorrenteDAL.DAL.Matricula.Pk_MatriculaColumn, InovarRecorrenteDAL.DAL.LinhaMatricula.Fk_MatriculaColumn).
           LeftOuterJoin(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Pk_EncarregadoEducacaoColumn, InovarRecorrenteDAL.DAL.Matricula.EncarregadoEducacaoColumn).BuildSqlStatement
        ' Filters: school @IDEscola, year @AnoLectivo, enrolment date from 1 June of the year to
        ' DataMaxima, class ExportarMISI set, line situation not 10, and enrolment
        ' ExportarAlunoMISI set.
        sql = sql & "WHERE (" & InovarRecorrenteDAL.DAL.Tables.OfertaCurricular & "." & InovarRecorrenteDAL.DAL.OfertaCurricular.Columns.Fk_Escola & " = @IDEscola) AND (" & InovarRecorrenteDAL.DAL.Turma.Columns.AnoLectivo & " = @AnoLectivo) " _
        & "AND (" & servUtil.SQLIsBetweenParam(InovarRecorrenteDAL.DAL.Matricula.DataMatriculaColumn.QualifiedName, "dataInicioParaFiltro", "DataMaxima") & ") " _
        & "AND (" & InovarRecorrenteDAL.DAL.Tables.Turma & "." & InovarRecorrenteDAL.DAL.Turma.Columns.ExportarMISI & " <> 0) AND (" & InovarRecorrenteDAL.DAL.Tables.LinhaMatricula & "." & InovarRecorrenteDAL.DAL.LinhaMatricula.Columns.Fk_SituacaoMatricula & " <> 10)" _
        & " AND (" & InovarRecorrenteDAL.DAL.Tables.Matricula & "." & InovarRecorrenteDAL.DAL.Matricula.Columns.ExportarAlunoMISI & " <> 0) "

        ' The query runs on the default connection string of the SubSonicProviderInovarRecorrente
        ' provider.
        Dim TODOS = Q(SubSonic.DataService.GetInstance("SubSonicProviderInovarRecorrente").DefaultConnectionString,
                          sql,
                        Parameter(Of Integer)("IDEscola", IDEscola),
                        Parameter(Of Integer)("AnoLectivo", AnoLectivo),
                        Parameter(Of Date)("dataInicioParaFiltro", dataInicioParaFiltro),
                        Parameter(Of Date)("DataMaxima", UtilService.CDateMinha(DataMaxima).Date))

        Dim servPaises As New Service1920

        ' Postal codes referenced by the EE rows are fetched once with an IN query, as in the
        ' Profissional method.
        Dim listaIDsCP As List(Of Integer) = TODOS.Distinct(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Fk_CodigoPostal)

        Dim listaCodigosPostais = (New T_Codigos_PostaiCollection).Where(T_Codigos_Postai.Columns.Id, SubSonic.Comparison.In, listaIDsCP).Load.GetList

        For Each row As DataRow In TODOS.Rows

            Dim aluno = New With {
                .Id = CType(row("IDAluno"), Integer),
                .Identificacao = CType(Nothing, IdentAluno)
                }

            ' A zero student id leaves Identificacao as Nothing, and the row is then skipped.
            If aluno.Id Then
                aluno.Identificacao = ListaIdentificacoes.Find(Function(V) V.Pk_IdentAluno = aluno.Id)
            End If

            Dim IDEE As Integer = 0

            Dim NaturalidadeEE As String = ""
            Dim NacionalidadeEE As String = ""
            Dim FormacaoEE As Integer = 0
            Dim ProfissaoEE As String = ""
            Dim SituacaoEE As Integer = 0

            Dim NomeEE As String = ""
            Dim TipoDocEE As String = ""
            Dim DigitoEE As String = ""
            Dim Documento As String = ""
            Dim NacimentoEE As Date
            Dim SexoEE As String = ""
            Dim NifEE As String = ""
            Dim ResidenciaEE As String = ""
            Dim CP4EE As String = ""
            Dim FreguesiaEE As String = ""
            Dim DistritoEE As String = ""
            Dim ConcelhoEE As String = ""
            Dim TelefoneEE As String = ""
            Dim EmailEE As String = ""

            Dim NacionalidadePai As String = ""
            Dim NaturalidadePai As String = ""
            Dim FormacaoPai As Integer = 0
            Dim ProfissaoPai As String = ""
            Dim SituacaoPai As Integer = 0
            Dim ExportarPai As Boolean = False

            Dim NacionalidadeMae As String = ""
            Dim NaturalidadeMae As String = ""
            Dim FormacaoMae As Integer = 0
            Dim ProfissaoMae As String = ""
            Dim SituacaoMae As Integer = 0
            Dim ExportarMae As Boolean = False

            Dim ProcessoEE As String = ""
            Dim TipoDocIdent As Integer = 0
            Dim DocIdent As String = ""

            Dim Nacionalidade As String = ""
            Dim Naturalidade As String = ""


            ' The row is skipped when the student has no identification or was already exported in
            ' this call.
            If aluno.Identificacao IsNot Nothing AndAlso Not _ListaAlunosComEE.Contains(aluno.Identificacao.Pk_IdentAluno) Then

                'Encarregado de Educação
                If row("TipoEE") Is DBNull.Value Then
                    IDEE = 0
                Else
                    ' EE relation, country, training, profession and employment ids are converted
                    ' the same way as in the Profissional method.
                    IDEE = New Parentesco_Misi(CInt(row("TipoEE"))).CodPar
                    NaturalidadeEE = DaAbreviaturaPaisNaturalidadeNacionalidade(row.Try("NaturalidadeEE", 0), _ListaNacionalidade)
                    NacionalidadeEE = DaAbreviaturaPaisNaturalidadeNacionalidade(row.Try("NacionalidadeEE", 0), _ListaNacionalidade)
                    FormacaoEE = DaCodigoFormacaoAcademica(row.Try("FormacaoEE", 0), _ListaFormacaoAcademica)
                    ProfissaoEE = DaCodigoProfissao(row.Try("ProfissaoEE", 0), _ListaProfissao)
                    SituacaoEE = DaCodigoSituacaoEmprego(row.Try("SituacaoEE", 0), _ListaSitEmprego)
                    NomeEE = row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Nome)
                    TipoDocEE = row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.IdTipoDoc, 0)

                    ' Document type 1 gets a DaDigitoBI check digit, type 5 is split by
                    ' DaControloCC into digit (first item) and document (last item), and other
                    ' types are copied with no digit.
                    If TipoDocEE = 1 Then
                        Documento = row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.DocIdent)
                        DigitoEE = servPaises.DaDigitoBI(Documento)
                    ElseIf TipoDocEE = 5 Then
                        Dim lista As List(Of String) = servPaises.DaControloCC(row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.DocIdent))
                        DigitoEE = lista.First()
                        Documento = lista.Last()
                    Else
                        Documento = row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.DocIdent)
                    End If

                    ' A null EE birth date becomes 1 January 1900 before formatting.
                    NacimentoEE = row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.DataNascimento, #1/1/1900#).To_ddmmyyyy_ZeroPadded
                    SexoEE = row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Sexo)
                    NifEE = row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Nif)
                    ResidenciaEE = row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Residencia)
                    Dim IDCodigoPostal As Integer = row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Fk_CodigoPostal, 0)
                    CP4EE = servPaises.GetFullCP(IDCodigoPostal, listaCodigosPostais)

                    Dim IDFreguesia As Integer = row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Fk_Freguesia, 0)
                    ' Parish, municipality and district names come from the parish id; the two
                    ' fallbacks below use the stored district and municipality ids when a name is
                    ' empty.
                    Dim DistritoConcelhoFreguesia = servPaises.GetDistritoConcelhoFreguesia(IDFreguesia, _ListaFreguesias)

                    FreguesiaEE = DistritoConcelhoFreguesia.Item1
                    ConcelhoEE = DistritoConcelhoFreguesia.Item2
                    DistritoEE = DistritoConcelhoFreguesia.Item3
                    If DistritoEE = "" Then
                        DistritoEE = servPaises.GetDistrito(row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Fk_Distrito, 0), _ListaDistritos)
                    End If
                    If ConcelhoEE = "" Then
                        ConcelhoEE = servPaises.GetConcelho(row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Fk_Concelho, 0), _ListaConcelhos)
                    End If
                    TelefoneEE = row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Telefone)
                    EmailEE = row.Try(InovarRecorrenteDAL.DAL.EncarregadoEducacao.Columns.Email)
                End If
                'Encarregado de Educação - FIM

                If aluno.Identificacao.Id_TipoDocIdentHasValue Then
                    TipoDocIdent = aluno.Identificacao.Id_TipoDocIdent
                    ProcessoEE = aluno.Identificacao.OutroDocIdent
                End If

                If aluno.Identificacao.NascimentoHasValue Then DocIdent = aluno.Identificacao.Nascimento.To_ddmmyyyy_ZeroPadded

                If aluno.Identificacao.Id_NacionalidadeHasValue Then Nacionalidade = DaAbreviaturaPaisNaturalidadeNacionalidade(aluno.Identificacao.Id_Nacionalidade, _ListaNacionalidade)
                If aluno.Identificacao.Id_NaturalidadePaisHasValue Then Naturalidade = DaAbreviaturaPaisNaturalidadeNacionalidade(aluno.Identificacao.Id_NaturalidadePais, _ListaNacionalidade)

                Dim cp7 As String = ""

                If aluno.Identificacao.Id_Codigo_PostalHasValue Then
                    ' Student postal text in the form 'Codigo-CP3 Localidade' from ListaCP; it is
                    ' empty for a missing, zero or unknown id.
                    If aluno.Identificacao.Id_Codigo_Postal <> 0 Then
                        Dim oCP As T_Codigos_Postai = Nothing
                        oCP = ListaCP.Find(Function(V) V.Id = aluno.Identificacao.Id_Codigo_Postal)
                        If oCP IsNot Nothing Then cp7 = oCP.Codigo & "-" & oCP.CP3 & " " & oCP.Localidade
                    End If
                End If

                'Telefone
                Dim Telefone As String = ""
                ' The mobile number is used first, then TELEFONE1; otherwise the phone stays
                ' empty.
                If Trim(aluno.Identificacao.Telemovel) <> "" Then
                    Telefone = aluno.Identificacao.Telemovel
                ElseIf Trim(aluno.Identificacao.TELEFONE1) <> "" Then
                    Telefone = aluno.Identificacao.TELEFONE1
                End If

                ' A null deceased flag is written back as False on the shared identification
                ' object before it is tested.
                If Not aluno.Identificacao.Falecido_PaiHasValue Then
                    aluno.Identificacao.Falecido_Pai = False
                End If

                ' Father data is exported only when nationality and naturality both resolve.
                If Not aluno.Identificacao.Falecido_Pai Then
                    ExportarPai = True

                    'Pai
                    If aluno.Identificacao.Id_Nacionalidade_PaiHasValue Then NacionalidadePai = DaAbreviaturaPaisNaturalidadeNacionalidade(aluno.Identificacao.Id_Nacionalidade_Pai, _ListaNacionalidade)
                    If aluno.Identificacao.Id_Naturalidade_PaiHasValue Then NaturalidadePai = DaAbreviaturaPaisNaturalidadeNacionalidade(aluno.Identificacao.Id_Naturalidade_Pai, _ListaNacionalidade)
                    If aluno.Identificacao.Codigo_Nivel_PaiHasValue Then FormacaoPai = DaCodigoFormacaoAcademica(aluno.Identificacao.Codigo_Nivel_Pai, _ListaFormacaoAcademica)
                    '---------------------------------------------------------------------------------------------------------------------------
                    If aluno.Identificacao.Codigo_Socio_PaiHasValue Then ProfissaoPai = DaCodigoProfissao(aluno.Identificacao.Codigo_Socio_Pai, _ListaProfissao)
                    If aluno.Identificacao.Id_SituacaoEmp_PaiHasValue Then SituacaoPai = DaCodigoSituacaoEmprego(aluno.Identificacao.Id_SituacaoEmp_Pai, _ListaSitEmprego)
                    'Pai FIM

                    If String.IsNullOrEmpty(NacionalidadePai) OrElse String.IsNullOrEmpty(NaturalidadePai) Then
                        ExportarPai = False
                    End If

                End If

                If Not aluno.Identificacao.Falecido_MaeHasValue Then
                    aluno.Identificacao.Falecido_Mae = False
                End If

                ' The mother follows the same rule as the father.
                If Not aluno.Identificacao.Falecido_Mae Then
                    ExportarMae = True

                    'Mae
                    If aluno.Identificacao.Id_Nacionalidade_MaeHasValue Then NacionalidadeMae = DaAbreviaturaPaisNaturalidadeNacionalidade(aluno.Identificacao.Id_Nacionalidade_Mae, _ListaNacionalidade)
                    If aluno.Identificacao.Id_Naturalidade_MaeHasValue Then NaturalidadeMae = DaAbreviaturaPaisNaturalidadeNacionalidade(aluno.Identificacao.Id_Naturalidade_Mae, _ListaNacionalidade)
                    If aluno.Identificacao.Codigo_Nivel_MaeHasValue Then FormacaoMae = DaCodigoFormacaoAcademica(aluno.Identificacao.Codigo_Nivel_Mae, _ListaFormacaoAcademica)
                    '---------------------------------------------------------------------------------------------------------------------------
                    If aluno.Identificacao.Codigo_Socio_MaeHasValue Then ProfissaoMae = DaCodigoProfissao(aluno.Identificacao.Codigo_Socio_Mae, _ListaProfissao)
                    If aluno.Identificacao.Id_SituacaoEmp_MaeHasValue Then SituacaoMae = DaCodigoSituacaoEmprego(aluno.Identificacao.Id_SituacaoEmp_Mae, _ListaSitEmprego)
                    'Mae FIM


                    If String.IsNullOrEmpty(NacionalidadeMae) OrElse String.IsNullOrEmpty(NaturalidadeMae) Then
                        ExportarMae = False
                    End If

                End If

                'localidade de residencia
                Dim CodConcelhoResidenciaMisi As String = "0"
                Dim CodDistritoResidenciaMisi As String = "0"

                Dim CodFregResMisi As String = "0"
                ' District and municipality codes are the first 2 and 4 characters of the parish
                ' code.
                If aluno.Identificacao.Id_Freguesia_ResidenciaHasValue Then CodFregResMisi = servUtil.DaCodFreguesia(aluno.Identificacao.Id_Freguesia_Residencia, _ListaFreguesias) : CodConcelhoResidenciaMisi = Mid(CodFregResMisi, 1, 4) : CodDistritoResidenciaMisi = Mid(CodFregResMisi, 1, 2)

                'Servio Social
                Dim IDServicoSocial As Integer = 0
                Dim Numero_SS As String = ""


                Dim IDEducacao As Integer = 0
                Dim EscalaoAbono As Integer = 0
                Dim TComp As Boolean = False
                Dim TIntern As Boolean = False

                Dim TrabEstudante As Boolean = False
                Dim AlunoComNee As Boolean = False
                Dim escA As Integer = 0
                Dim dispEsp As Integer = 0

                If aluno.Identificacao.SubsidioEntidadeHasValue Then IDServicoSocial = aluno.Identificacao.SubsidioEntidade

                Numero_SS = aluno.Identificacao.SubsidioNumero

                If row("EscalaoEIniciativas") IsNot DBNull.Value Then
                    ' CStr without Trim, unlike the Profissional method, so a value with spaces
                    ' such as ' A' matches no case and leaves 0.
                    Select Case CStr(row("EscalaoEIniciativas"))
                        Case "A" : IDEducacao = 2
                        Case "B" : IDEducacao = 1
                        Case "C" : IDEducacao = 3
                    End Select
                End If

                ' Copied as stored, without the 0/3 clamp that the Profissional method applies.
                If row("EscalaoAbonoFamilia") IsNot DBNull.Value Then EscalaoAbono = row("EscalaoAbonoFamilia")

                If row("TemComputador") IsNot DBNull.Value Then TComp = row("TemComputador")
                If row("TemInternet") IsNot DBNull.Value Then TIntern = row("TemInternet")
                If row("TrabEstudante") IsNot DBNull.Value Then TrabEstudante = row("TrabEstudante")
                If row("NEE") IsNot DBNull.Value Then AlunoComNee = row("NEE")

                ' Only the last character of the value counts, and 'C' maps to 3 only after 2019.
                If row("EscalaoAse") IsNot DBNull.Value Then
                    If Trim(UCase(CStr(row("EscalaoAse")))).EndsWith("A") Then escA = 2
                    If Trim(UCase(CStr(row("EscalaoAse")))).EndsWith("B") Then escA = 1
                    If Trim(UCase(CStr(row("EscalaoAse")))).EndsWith("C") AndAlso AnoLectivo > 2019 Then escA = 3
                End If

                If row("Despacho50") IsNot DBNull.Value Then dispEsp = row("Despacho50")

                ' A nonzero Codigo_Deficiencia in the identification sets AlunoComNee even when
                ' the enrolment's NEE column is False or null.
                If aluno.Identificacao.Codigo_DeficienciaHasValue AndAlso aluno.Identificacao.Codigo_Deficiencia <> 0 Then
                    AlunoComNee = True 'Se o aluno tiver NEE no CFAE então forçar EspecialNee = 1
                End If
                'Servio Social - FIM

                Dim IDano As Integer = 0
                If row("IDAno") IsNot DBNull.Value Then IDano = CInt(row("IDAno"))

                ' The course code starts at 19 and is forced back to 19 below when the stored
                ' Cod_Me is 0, so the DTO never gets 0 here.
                Dim CodCurso As Integer = 19
                If row("CodCursoME") IsNot DBNull.Value Then CodCurso = CInt(row("CodCursoME"))

                ' From the Recorrente cache: year id 14, 15 or 16 maps to 10, 11 or 12, with a
                ' prefix chosen by course type. For example, id 16, type 'A' and class 'C' give
                ' 'RecSecArt_12_C'.
                Dim CodigoTurmaMISI As String = ConstroiCodigoTurmaParaMISI(AnoLectivo, CInt(row("IDTurma")), False, False, True)

                Dim TipoContratoME As Integer = 6
                Dim IDContratoME As Integer = 0

                ' The contract code defaults to 6 unless the enrolment's contract id is found in
                ' the list.
                If row("IDContratoME") IsNot DBNull.Value Then IDContratoME = CInt(row("IDContratoME"))

                If IDContratoME <> 0 Then
                    Dim oTipoContrato As TipoContratoME_Misi = _ListaTipoContratos.Find(Function(V) V.Pk_TipoContratoME = IDContratoME)
                    If oTipoContrato IsNot Nothing Then TipoContratoME = oTipoContrato.CodME
                End If

                If CodCurso = 0 Then CodCurso = 19 'Se no for definido nenhum curso mete-se o 19

                Dim n_Benef = "999999999"

                ' Same beneficiary rule as before: social service 1 to 5 and a numeric 9-character
                ' N_Benef; otherwise nine 9s.
                If IsIn(aluno.Identificacao.Id_Servico_Social, {1, 2, 3, 4, 5}) AndAlso IsNumeric(aluno.Identificacao.N_Benef) AndAlso aluno.Identificacao.N_Benef.Length = 9 Then n_Benef = Left(aluno.Identificacao.N_Benef, 9)

                ' Same positional layout as the Profissional DTO, except that CodigoEscola is
                ' passed unchanged and the CEI argument is always False.
                _Lista.Add(New InovarServices.DALDTOs.DTODadosAlunoMISI(CInt(row("IDAluno")),
                                                           CInt(row("IDMatricula")),
                                                           CInt(row("IDTurma")),
                                                           CodigoTurmaMISI,
                                                           CodigoEscola,
                                                           aluno.Identificacao.Nome,
                                                           aluno.Identificacao.NumeroProcesso,
                                                           ProcessoEE, TipoDocIdent,
                                                           DocIdent,
                                                           Trim(Nacionalidade),
                                                           Trim(Naturalidade),
                                                           aluno.Identificacao.Sexo,
                                                           Replace(aluno.Identificacao.Residencia, vbCrLf, " "),
                                                           cp7,
                                                           Telefone,
                                                           aluno.Identificacao.Email,
                                                           ExportarPai,
                                                           Trim(NaturalidadePai),
                                                           Trim(NacionalidadePai),
                                                           FormacaoPai,
                                                           ProfissaoPai,
                                                           SituacaoPai,
                                                           ExportarMae,
                                                           Trim(NaturalidadeMae),
                                                           Trim(NacionalidadeMae),
                                                           FormacaoMae,
                                                           ProfissaoMae,
                                                           SituacaoMae,
                                                           IDEE,
                                                           Trim(NaturalidadeEE),
                                                           Trim(NacionalidadeEE),
                                                           FormacaoEE,
                                                           ProfissaoEE,
                                                           SituacaoEE,
                                                           CodDistritoResidenciaMisi,
                                                           CodConcelhoResidenciaMisi,
                                                           CodFregResMisi,
                                                           IDServicoSocial,
                                                           Numero_SS,
                                                           IDEducacao,
                                                           EscalaoAbono,
                                                           TComp,
                                                           TIntern,
                                                           TrabEstudante,
                                                           escA,
                                                           AlunoComNee,
                                                           dispEsp,
                                                           False,
                                                           IDano,
                                                           IDano,
                                                           CodCurso,
                                                           False,
                                                           "",
                                                           TipoContratoME,
                                                           False,
                                                           row.Try("ReduzTurma", 2),
                                                           False,
                                                           NomeEE,
                                                           TipoDocEE,
                                                           DigitoEE,
                                                           Documento,
                                                           NacimentoEE,
                                                           SexoEE,
                                                           NifEE,
                                                           ResidenciaEE,
                                                           CP4EE,
                                                           FreguesiaEE,
                                                           ConcelhoEE,
                                                           DistritoEE,
                                                           TelefoneEE,
                                                           EmailEE,
                                                           aluno.Identificacao.NFiscal,
                                                           n_Benef,
                                                           aluno.Identificacao.NumUnicoMISI))

                ' Marks the student as exported for the rest of this call.
                _ListaAlunosComEE.Add(aluno.Identificacao.Pk_IdentAluno)
            End If
        Next row

        Return _Lista
    End Function

#End Region

#Region "EFA"
    ''' <summary>
    ''' Passes the dates, class map, identifications, postal codes and EE list straight to
    ''' ExportacaoMISIService and returns its list; anoLectivo is not passed on.
    ''' </summary>
    Public Function DaListaAlunosParaExportacaoMISI_EFA(anoLectivo As Integer, DataInicioAnoLectivo As DateTime, DataInicioPeriodo As Date, DataFimPeriodo As Date, ListaIDTurmas As Dictionary(Of Integer, Integer), ListaIdentificacoes As List(Of IdentAluno), ListaCP As List(Of T_Codigos_Postai), _ListaEE As List(Of EncarregadoEducacao)) As List(Of DTODadosAlunoMISI)
        Dim _Lista As New List(Of DTODadosAlunoMISI)
        Dim servUtil As New UtilService
        Dim listaAlunosComEE As New List(Of String)

        Return New ExportacaoMISIService().DaListaAlunosParaExportacaoMISI_EFA(DataInicioAnoLectivo, DataInicioPeriodo, DataFimPeriodo, ListaIDTurmas, ListaIdentificacoes, ListaCP, _ListaEE)
    End Function

#End Region

#Region "Ensino Basico 3ciclo Dec Lei 357"
    ''' <summary>
    ''' Builds DTOs for MatriculaDecLei357 rows of AnoLectivo with ExportarMISI set and an enrolment
    ''' date on or before DataMaxima, with no lower date bound and no school filter. Each row loads
    ''' its student's identification by FK_Aluno, and the student's own data also fills the EE
    ''' fields. No per-student filter is applied, so every qualifying row with a found student
    ''' produces a DTO.
    ''' </summary>
    Public Function DaListaAlunosParaExportacaoMISI_DecLei357(ByVal AnoLectivo As Integer, ByVal DataMaxima As String) As List(Of DTODadosAlunoMISI)
        Dim _Lista As New List(Of DTODadosAlunoMISI)
        Dim servUtil As New UtilService
        Dim _ListaAlunosComEE As New List(Of String)

        CarregaListasGenericas()
        Dim servPaises As New Service1920
        Dim sql As String
        ' Selects every column of MatriculaDecLei357; the loop reads FK_Aluno,
        ' Pk_MatriculaDecLei357, FK_Modalidade and CodigoEscola from the result by name.
        sql = DAL.DB.Select().From(DAL.MatriculaDecLei357.Schema).BuildSqlStatement
        sql = sql & "WHERE (" & DAL.MatriculaDecLei357.Columns.AnoLectivo & " = @AnoLectivo) AND (" & DAL.MatriculaDecLei357.Columns.ExportarMISI & " <> 0 ) AND (" & servUtil.SQLDateLessOrEqual(DAL.MatriculaDecLei357.DataMatriculaColumn.QualifiedName, "@DataMaxima") & ") "
        ' The query runs on the Basico provider connection.
        Dim MatriculasDecLei = Q(InovarDal.SubSonicHelper.ConnString.SubsonicProviderHelpers.Basico,
                        sql,
                        Parameter(Of Integer)("AnoLectivo", AnoLectivo),
                        Parameter(Of Date)("DataMaxima", UtilService.CDateMinha(DataMaxima).Date))

        For Each MatDecLei As DataRow In MatriculasDecLei.Rows

            Dim FK_Aluno As Integer = MatDecLei("FK_Aluno")
            ' Loads the identification record of this row's student, one load per enrolment; IsNew
            ' below tells whether a record was found.
            Dim ID As IdentAluno = New IdentAluno(CInt(FK_Aluno))
            ' The fixed values curso 9, CodigoCursoMISI 7, CodigoCursoCientificoHum '9998' and
            ' CodigoDeficienciaMISI 8 go into the DTO slots that the other methods fill with the
            ' EE relation, training, profession and employment codes.
            Dim curso As Integer = 9

            Dim NaturPais As String = ""
            Dim NacPais As String = ""

            Dim CodigoCursoMISI As Integer = 7
            Dim CodigoCursoCientificoHum As String = "9998"

            Dim CodigoDeficienciaMISI As Integer = 8

            Dim OutroDocIdent As String = ""
            Dim TipoDocIdent As Integer = 0
            Dim DocIdent As String = ""
            Dim Nacionalidade As String = ""
            Dim Naturalidade As String = ""
            Dim CodigoPostalAluno As String = ""
            Dim Telefone As String = ""

            Dim ExportarPai As Boolean = False
            Dim NacionalidadePai As String = ""
            Dim NaturalidadePai As String = ""
            Dim FormacaoPai As Integer = 0
            Dim ProfissaoPai As String = ""
            Dim SituacaoPai As Integer = 0

            Dim ExportarMae As Boolean = False
            Dim NacionalidadeMae As String = ""
            Dim NaturalidadeMae As String = ""
            Dim FormacaoMae As Integer = 0
            Dim ProfissaoMae As String = ""
            Dim SituacaoMae As Integer = 0

            Dim sClubeAberto As String = ""

            Dim TrabEstudante As Boolean = False
            Dim AlunoComNee As Boolean = False
            Dim escA As Integer = 0
            Dim dispEsp As Integer = 0

            ' The school code comes from the enrolment row itself and is also built into the class
            ' reference below.
            Dim CodigoEscola As String = MatDecLei.Try(DAL.MatriculaDecLei357.Columns.CodigoEscola)

            ' A row whose student id has no identification record (IsNew) produces no DTO.
            If ID IsNot Nothing AndAlso Not ID.IsNew Then

                If ID.Id_TipoDocIdentHasValue Then
                    TipoDocIdent = ID.Id_TipoDocIdent
                    OutroDocIdent = ID.OutroDocIdent
                End If

                ' As in the other methods, DocIdent receives the formatted birth date.
                If ID.NascimentoHasValue Then DocIdent = ID.Nascimento.To_ddmmyyyy_ZeroPadded

                If ID.Id_NacionalidadeHasValue Then Nacionalidade = DaAbreviaturaPaisNaturalidadeNacionalidade(ID.Id_Nacionalidade, _ListaNacionalidade)
                If ID.Id_NaturalidadePaisHasValue Then Naturalidade = DaAbreviaturaPaisNaturalidadeNacionalidade(ID.Id_NaturalidadePais, _ListaNacionalidade)

                ' The postal code is loaded directly by id instead of from a preloaded list; it
                ' stays empty when the id is 0, missing or not found.
                If ID.Id_Codigo_PostalHasValue AndAlso ID.Id_Codigo_Postal <> 0 Then
                    Dim CP As New T_Codigos_Postai(ID.Id_Codigo_Postal)
                    If Not CP.IsNew Then CodigoPostalAluno = CP.Codigo & "-" & CP.CP3 & " " & CP.Localidade
                End If

                ' The student's own nationality and naturality fill the slots that the other
                ' methods use for the EE's countries.
                NacPais = Nacionalidade
                NaturPais = Naturalidade

                Dim NomeEE As String = ""
                Dim TipoDocCodEE As String = ""
                Dim DigitoEE As String = ""
                Dim DocumentoEE As String = ""
                Dim NacimentoEE As Date
                Dim SexoEE As String = ""
                Dim NifEE As String = ""
                Dim ResidenciaEE As String = ""
                Dim CP4EE As String = ""

                Dim ConcelhoEE As String = ""
                Dim DistritoEE As String = ""
                Dim FreguesiaEE As String = ""

                Dim TelefoneEE As String = ""
                Dim EmailEE As String = ""

                ' EE name, document, birth date, sex, tax number, residence, postal code, parish
                ' names, phone and email are all taken from the student's identification.
                NomeEE = ID.Nome

                ' The document type becomes text and is compared with 1 and 5, as in the other
                ' methods; the document value is always OutroDocIdent.
                TipoDocCodEE = CStr(ID.Id_TipoDocIdent)
                If TipoDocCodEE = 1 Then
                    DocumentoEE = ID.OutroDocIdent
                    DigitoEE = servPaises.DaDigitoBI(DocumentoEE)
                ElseIf TipoDocCodEE = 5 Then
                    Dim lista As List(Of String) = servPaises.DaControloCC(ID.OutroDocIdent)
                    DigitoEE = lista.First()
                    DocumentoEE = lista.Last()
                Else
                    DocumentoEE = ID.OutroDocIdent
                End If

                NacimentoEE = ID.Nascimento.To_ddmmyyyy_ZeroPadded
                SexoEE = ID.Sexo
                ' NifEE is the student's tax number as text; the same NFiscal is passed again,
                ' unconverted, near the end of the DTO.
                NifEE = CStr(ID.NFiscal)
                ResidenciaEE = ID.Residencia

                Dim oCP = New T_Codigos_Postai(ID.Id_Codigo_Postal)

                ' GetFullCP is given a one-item list holding the postal-code record just loaded.
                CP4EE = servPaises.GetFullCP(ID.Id_Codigo_Postal, {oCP}.ToList)
                ' The parish, municipality and district names have no fallback here, unlike the
                ' other methods; an empty name stays empty.
                Dim DistritoConcelhoFreguesia = servPaises.GetDistritoConcelhoFreguesia(ID.Id_Freguesia_Residencia, _ListaFreguesias)

                FreguesiaEE = DistritoConcelhoFreguesia.Item1
                ConcelhoEE = DistritoConcelhoFreguesia.Item2
                DistritoEE = DistritoConcelhoFreguesia.Item3
                ' TelefoneEE is always TELEFONE1, while the student's Telefone below prefers the
                ' mobile number.
                TelefoneEE = ID.TELEFONE1
                EmailEE = ID.Email

                If Trim(ID.Telemovel) <> "" Then
                    Telefone = ID.Telemovel
                ElseIf Trim(ID.TELEFONE1) <> "" Then
                    Telefone = ID.TELEFONE1
                End If

                ' Unlike the other two methods, a missing Falecido_Pai leaves ExportarPai False.
                ' Father data is exported only when the flag is stored, is False, and both country
                ' abbreviations resolve.
                If ID.Falecido_PaiHasValue Then
                    If Not ID.Falecido_Pai Then
                        ExportarPai = True
                        'Pai

                        If ID.Id_Nacionalidade_PaiHasValue Then NacionalidadePai = DaAbreviaturaPaisNaturalidadeNacionalidade(ID.Id_Nacionalidade_Pai, _ListaNacionalidade)
                        If ID.Id_Naturalidade_PaiHasValue Then NaturalidadePai = DaAbreviaturaPaisNaturalidadeNacionalidade(ID.Id_Naturalidade_Pai, _ListaNacionalidade)
                        If ID.Codigo_Nivel_PaiHasValue Then FormacaoPai = DaCodigoFormacaoAcademica(ID.Codigo_Nivel_Pai, _ListaFormacaoAcademica)

                        If ID.Codigo_Socio_PaiHasValue Then ProfissaoPai = DaCodigoProfissao(ID.Codigo_Socio_Pai, _ListaProfissao)
                        If ID.Id_SituacaoEmp_PaiHasValue Then SituacaoPai = DaCodigoSituacaoEmprego(ID.Id_SituacaoEmp_Pai, _ListaSitEmprego)

                        If String.IsNullOrEmpty(NacionalidadePai) OrElse String.IsNullOrEmpty(NaturalidadePai) Then
                            ExportarPai = False
                        End If

                    End If
                End If

                ' The mother is handled the same way: a null Falecido_Mae means no mother data is
                ' flagged.
                If ID.Falecido_MaeHasValue Then
                    If Not ID.Falecido_Mae Then
                        ExportarMae = True
                        'Mae

                        If ID.Id_Nacionalidade_MaeHasValue Then NacionalidadeMae = DaAbreviaturaPaisNaturalidadeNacionalidade(ID.Id_Nacionalidade_Mae, _ListaNacionalidade)
                        If ID.Id_Naturalidade_MaeHasValue Then NaturalidadeMae = DaAbreviaturaPaisNaturalidadeNacionalidade(ID.Id_Naturalidade_Mae, _ListaNacionalidade)
                        If ID.Codigo_Nivel_MaeHasValue Then FormacaoMae = DaCodigoFormacaoAcademica(ID.Codigo_Nivel_Mae, _ListaFormacaoAcademica)

                        If ID.Codigo_Socio_MaeHasValue Then ProfissaoMae = DaCodigoProfissao(ID.Codigo_Socio_Mae, _ListaProfissao)
                        If ID.Id_SituacaoEmp_MaeHasValue Then SituacaoMae = DaCodigoSituacaoEmprego(ID.Id_SituacaoEmp_Mae, _ListaSitEmprego)

                        If String.IsNullOrEmpty(NacionalidadeMae) OrElse String.IsNullOrEmpty(NaturalidadeMae) Then
                            ExportarMae = False
                        End If

                    End If
                End If

                'localidade de residencia do aluno
                Dim CodConcelhoResidenciaMisi As String = "0"
                Dim CodDistritoResidenciaMisi As String = "0"
                Dim CodFregResMisi As String = "0"
                ' Same residence-code slicing as the other methods, with '0' for all three when no
                ' parish is stored.
                If ID.Id_Freguesia_ResidenciaHasValue Then CodFregResMisi = servUtil.DaCodFreguesia(ID.Id_Freguesia_Residencia, _ListaFreguesias) : CodConcelhoResidenciaMisi = Mid(CodFregResMisi, 1, 4) : CodDistritoResidenciaMisi = Mid(CodFregResMisi, 1, 2)

                'Servio Social
                Dim IDServicoSocial As Integer = 0
                Dim NumeroServicoSocial As String = ""

                ' The enrolment-derived fields (education level, allowance, computer, internet,
                ' CEI, year ids) have no source in this modality and keep their defaults.
                Dim IDEducacao As Integer = 0
                Dim EscalaoAbono As Integer = 0
                Dim TComp As Boolean = False
                Dim TIntern As Boolean = False
                Dim AlunoTemplano As Boolean = False

                If ID.SubsidioEntidadeHasValue Then IDServicoSocial = CInt(ID.SubsidioEntidade)

                NumeroServicoSocial = ID.SubsidioNumero

                Dim AlunoEscalaoCEI As Boolean = False

                Dim IDAnoCurricularDoAluno As Integer = 0
                Dim IDAnoReferencia As Integer = 0

                ' Class reference for this modality, built as 'DL357_' + year + '_' + school code;
                ' for example, 2021 and '123456' give 'DL357_2021_123456'. It is passed in the DTO
                ' slot used for the MISI class code.
                Dim CodEscolaReferenciaMISI As String = "DL357_" & AnoLectivo & "_" & CodigoEscola

                ' The contract code is always 6 here.
                Dim TipoContrato As Integer = 6
                Dim Nbenef = "999999999"

                ' Same beneficiary-number rule as the other methods.
                If IsIn(ID.Id_Servico_Social, {1, 2, 3, 4, 5}) AndAlso IsNumeric(ID.N_Benef) AndAlso ID.N_Benef.Length = 9 Then Nbenef = Left(ID.N_Benef, 9)

                ' The second and third arguments are the DecLei357 enrolment id and FK_Modalidade,
                ' in the slots the other methods use for the enrolment and class ids. The course
                ' code and both year ids are 0, ReduzTurma is fixed at 2 and CEI at False.
                _Lista.Add(New DTODadosAlunoMISI(ID.Pk_IdentAluno, CInt(MatDecLei("Pk_MatriculaDecLei357")), CInt(MatDecLei("FK_Modalidade")), CodEscolaReferenciaMISI, CodigoEscola,
                                                ID.Nome, ID.NumeroProcesso, OutroDocIdent, TipoDocIdent, DocIdent, Trim(Nacionalidade), Trim(Naturalidade),
                                                ID.Sexo, Replace(ID.Residencia, vbCrLf, " "), CodigoPostalAluno,
                                                Telefone, ID.Email, ExportarPai, Trim(NaturalidadePai), Trim(NacionalidadePai), FormacaoPai, ProfissaoPai, SituacaoPai,
                                                ExportarMae, Trim(NaturalidadeMae), Trim(NacionalidadeMae), FormacaoMae, ProfissaoMae, SituacaoMae,
                                                curso, Trim(NaturPais), Trim(NacPais), CodigoCursoMISI, CodigoCursoCientificoHum, CodigoDeficienciaMISI,
                                                CodDistritoResidenciaMisi, CodConcelhoResidenciaMisi, CodFregResMisi, IDServicoSocial, NumeroServicoSocial,
                                                IDEducacao, EscalaoAbono, TComp, TIntern, TrabEstudante, escA, AlunoComNee, dispEsp, AlunoTemplano, IDAnoCurricularDoAluno, IDAnoReferencia, 0, AlunoEscalaoCEI, sClubeAberto, TipoContrato, False, 2, False,
                                                NomeEE, TipoDocCodEE, DigitoEE, DocumentoEE, NacimentoEE,
                                                SexoEE, NifEE, ResidenciaEE, CP4EE, FreguesiaEE, ConcelhoEE, DistritoEE, TelefoneEE, EmailEE,
                                               ID.NFiscal, Nbenef, ID.NumUnicoMISI))
            End If

        Next MatDecLei

        Return _Lista

    End Function

#End Region

#Region "Auxiliares"

    ''' <summary>
    ''' Loads every reference table on the first call only. _ListaSitEmprego alone serves as the
    ''' loaded marker, since all lists are filled together. Later calls on the same instance reuse
    ''' these lists, so changes to the tables after the first load are not seen.
    ''' </summary>
    Private Sub CarregaListasGenericas()
        If _ListaSitEmprego Is Nothing Then
            _ListaAgrupamentos = (New EscolasAgrupamentoCollection).Load.GetList
            _ListaNacionalidade = (New Nacionalidade_MisiCollection).Load.GetList
            _ListaFormacaoAcademica = (New FormacaoAcademica_MisiCollection).Load.GetList
            _ListaProfissao = (New Profissao_MisiCollection).Load.GetList
            _ListaSitEmprego = (New SituacaoEmprego_MisiCollection).Load.GetList
            _ListaFreguesias = (New Freguesias_MisiCollection).Load.GetList
            _ListaConcelhos = (New Concelhos_MisiCollection).Load.GetList
            _ListaDistritos = (New Distritos_MisiCollection).Load.GetList
            _ListaNomeAno = (New NomeAnoEscolarCollection).Load.GetList
            _ListaContratosME = (New TipoContratoME_MisiCollection).Load.GetList
            _ListaTipoParentescoME = (New Parentesco_MisiCollection).Load.GetList
        End If
    End Sub

#Region "Conversoes para Misi"

    ''' <summary>
    ''' Returns the Sigla of the MISI nationality whose key is ID. Both ID 0 (a nonzero Integer
    ''' counts as True in the If) and an id not in the list give an empty string. It serves both
    ''' nationality and naturality fields.
    ''' </summary>
    Public Function DaAbreviaturaPaisNaturalidadeNacionalidade(ByVal ID As Integer, ByVal ListaNacionalidade As List(Of Nacionalidade_Misi)) As String
        If ID Then
            Dim RegistoEncontrado = ListaNacionalidade.Find(Function(V) V.Pk_NacionalidadeMISI = ID)
            If RegistoEncontrado IsNot Nothing Then
                Return RegistoEncontrado.Sigla
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Overload without a list: builds a FormacaoAcademica_Misi from the id and returns its
    ''' CodFormacao, without using the preloaded list.
    ''' </summary>
    Public Function DaCodigoFormacaoAcademica(ByVal IDFormacao As Integer) As Integer
        Return New FormacaoAcademica_Misi(IDFormacao).CodFormacao
    End Function

    ''' <summary>
    ''' List overload with no zero test: an id not in the list returns 0, and so does 0 itself
    ''' unless some record has key 0.
    ''' </summary>
    Public Function DaCodigoFormacaoAcademica(ByVal ID As Integer, ByVal ListaFormacaoAcademica As List(Of FormacaoAcademica_Misi)) As Integer
        Dim RegistoEncontrado = ListaFormacaoAcademica.Find(Function(V) V.Pk_FormacaoAcademicaMISI = ID)
        If RegistoEncontrado IsNot Nothing Then
            Return RegistoEncontrado.CodFormacao
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Overload without a list: reads CodProf from a Profissao_Misi built from the id.
    ''' </summary>
    Public Function DaCodigoProfissao(ByVal IDProfissao As Integer) As String
        Return New Profissao_Misi(IDProfissao).CodProf
    End Function

    ''' <summary>
    ''' Returns the CodProf of the matching record. Both 0 and an unknown id give '9998', so the
    ''' profession field is never empty through this path.
    ''' </summary>
    Public Function DaCodigoProfissao(ByVal ID As Integer, ByVal ListaProfissao As List(Of Profissao_Misi)) As String
        If ID Then
            Dim RegistoEncontrado = ListaProfissao.Find(Function(V) V.Pk_ProfissaoMISI = ID)
            If RegistoEncontrado IsNot Nothing Then
                Return RegistoEncontrado.CodProf
            Else
                Return "9998"
            End If
        Else : Return "9998"
        End If
    End Function

    ''' <summary>
    ''' Overload without a list: reads CodSitEmp from a SituacaoEmprego_Misi built from the id.
    ''' </summary>
    Public Function DaCodigoSituacaoEmprego(ByVal IDSituacao As Integer) As Integer
        Return New SituacaoEmprego_Misi(IDSituacao).CodSitEmp
    End Function

    ''' <summary>
    ''' Returns the CodSitEmp of the matching record; both 0 and an unknown id give 0.
    ''' </summary>
    Public Function DaCodigoSituacaoEmprego(ByVal ID As Integer, ByVal ListaSitEmprego As List(Of SituacaoEmprego_Misi)) As Integer
        If ID Then
            Dim RegistoEncontrado = ListaSitEmprego.Find(Function(V) V.Pk_SituacaoEmpregoMISI = ID)
            If RegistoEncontrado IsNot Nothing Then
                Return RegistoEncontrado.CodSitEmp
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Maps each enrolment id of AnoLectivo to a four-field string 'code#date#school#type' (empty
    ''' fields keep their separators), read from the Profissional database or, when that flag is
    ''' off, from the Recorrente one. Grouping on situation, situation date, enrolment date and
    ''' enrolment id gives one row per distinct combination, sorted by situation id ascending.
    ''' </summary>
    Public Function DaValoresSituacaoMatriculaTodosAlunos(AnoLectivo As Integer, DataMaxima As String, ProgramaProfissional As Boolean, ProgramaRecorrente As Boolean, Secundario As Boolean) As Dictionary(Of Integer, String)
        Dim retorno As New Dictionary(Of Integer, String)

        Dim todos As New DataSet

        ' ProgramaProfissional is checked first, so when both flags are set only the Profissional
        ' database is read.
        If ProgramaProfissional Then
            todos = Profissional.DAL.DB.Select(
                        New SubSonic.Aggregate(Profissional.DAL.LinhaMatricula.Fk_SituacaoMatriculaColumn, "IDSituacao", SubSonic.AggregateFunction.GroupBy),
                        New SubSonic.Aggregate(Profissional.DAL.LinhaMatricula.DataSituacaoColumn, "DataSituacao", SubSonic.AggregateFunction.GroupBy),
                        New SubSonic.Aggregate(Profissional.DAL.Matricula.DataMatriculaColumn, "DataCriacao", SubSonic.AggregateFunction.GroupBy),
                        New SubSonic.Aggregate(Profissional.DAL.Matricula.Pk_MatriculaColumn, "IDMatricula", SubSonic.AggregateFunction.GroupBy)).From(Profissional.DAL.LinhaMatricula.Schema).
                        InnerJoin(Profissional.DAL.Matricula.Pk_MatriculaColumn, Profissional.DAL.LinhaMatricula.Fk_MatriculaColumn).
                        InnerJoin(Profissional.DAL.OfertaTurno.Pk_OfertaTurnoColumn, Profissional.DAL.LinhaMatricula.Fk_OfertaTurnoColumn).
                        InnerJoin(Profissional.DAL.OfertaCurricular.Pk_OfertaCurricularColumn, Profissional.DAL.OfertaTurno.Fk_OfertaCurricularColumn).
                        InnerJoin(Profissional.DAL.Turma.Pk_TurmaColumn, Profissional.DAL.OfertaCurricular.Fk_TurmaColumn).
                        Where(Profissional.DAL.Turma.Columns.AnoLectivo).IsEqualTo(AnoLectivo).
                        OrderAsc(Profissional.DAL.LinhaMatricula.Columns.Fk_SituacaoMatricula).ExecuteDataSet

        ElseIf ProgramaRecorrente Then
            todos = InovarRecorrenteDAL.DAL.DB.Select(
                        New SubSonic.Aggregate(InovarRecorrenteDAL.DAL.LinhaMatricula.Fk_SituacaoMatriculaColumn, "IDSituacao", SubSonic.AggregateFunction.GroupBy),
                        New SubSonic.Aggregate(InovarRecorrenteDAL.DAL.LinhaMatricula.DataSituacaoColumn, "DataSituacao", SubSonic.AggregateFunction.GroupBy),
                        New SubSonic.Aggregate(InovarRecorrenteDAL.DAL.Matricula.DataMatriculaColumn, "DataCriacao", SubSonic.AggregateFunction.GroupBy),
                        New SubSonic.Aggregate(InovarRecorrenteDAL.DAL.Matricula.Pk_MatriculaColumn, "IDMatricula", SubSonic.AggregateFunction.GroupBy)).From(InovarRecorrenteDAL.DAL.LinhaMatricula.Schema).
                        InnerJoin(InovarRecorrenteDAL.DAL.Matricula.Pk_MatriculaColumn, InovarRecorrenteDAL.DAL.LinhaMatricula.Fk_MatriculaColumn).
                        InnerJoin(InovarRecorrenteDAL.DAL.OfertaTurno.Pk_OfertaTurnoColumn, InovarRecorrenteDAL.DAL.LinhaMatricula.Fk_OfertaTurnoColumn).
                        InnerJoin(InovarRecorrenteDAL.DAL.OfertaCurricular.Pk_OfertaCurricularColumn, InovarRecorrenteDAL.DAL.OfertaTurno.Fk_OfertaCurricularColumn).
                        InnerJoin(InovarRecorrenteDAL.DAL.Turma.Pk_TurmaColumn, InovarRecorrenteDAL.DAL.OfertaCurricular.Fk_TurmaColumn).
                        Where(InovarRecorrenteDAL.DAL.Turma.Columns.AnoLectivo).IsEqualTo(AnoLectivo).
                        OrderAsc(InovarRecorrenteDAL.DAL.LinhaMatricula.Columns.Fk_SituacaoMatricula).ExecuteDataSet

        End If

        ' Rows arrive sorted by situation id, and ContainsKey keeps the first row per enrolment,
        ' so the smallest situation id decides. For example, situations 1 and 4 on one enrolment
        ' give '1#<enrolment date>##'.
        For Each row As DataRow In todos.Tables(0).Rows

            Dim Data As String = ""
            If Not retorno.ContainsKey(CInt(row("IDMatricula"))) Then
                ' Fallback for situations no case handles, and for situation 5 when the enrolment
                ' has other rows.
                Dim value As String = "0###"
                Dim IDSituacao As Integer = row.Try("IDSituacao", 0)
                Select Case True
                    ' Situation 2 exports code 7 with the situation date. CStr turns dates into
                    ' text, so their format follows the current culture; a null date leaves the
                    ' field empty.
                    Case IDSituacao = 2
                        If row("DataSituacao") IsNot DBNull.Value Then Data = CStr(row("DataSituacao"))
                        value = CStr(7) & "#" & Data & "##"

                    ' Situation 3 exports code 8 with the date, the receiving school's name and
                    ' its MISI typology code, both read from this enrolment's MatriculaTransferida
                    ' record in the database that matches the flag.
                    Case IDSituacao = 3
                        If row("DataSituacao") IsNot DBNull.Value Then Data = CStr(row("DataSituacao"))
                        Dim TipoSituacao As Integer = 8

                        If ProgramaProfissional Then
                            Dim oTransf As New Profissional.DAL.MatriculaTransferida(Profissional.DAL.MatriculaTransferida.Columns.Fk_Matricula, CType(row("IDMatricula"), Integer))
                            Dim oTipologia As New Profissional.DAL.TipologiaEscolaMISI(oTransf.Fk_TipologiaEscolaMISI)
                            value = CStr(TipoSituacao) & "#" & Data & "#" & oTransf.NomeEscola & "#" & CStr(oTipologia.CodigoMISI)
                        ElseIf ProgramaRecorrente Then
                            Dim oTransf As New InovarRecorrenteDAL.DAL.MatriculaTransferida(InovarRecorrenteDAL.DAL.MatriculaTransferida.Columns.Fk_Matricula, CType(row("IDMatricula"), Integer))
                            Dim oTipologia As New InovarRecorrenteDAL.DAL.TipologiaEscolaMISI(oTransf.Fk_TipologiaEscolaMISI)
                            value = CStr(TipoSituacao) & "#" & Data & "#" & oTransf.NomeEscola & "#" & CStr(oTipologia.CodigoMISI)
                        End If

                    ' Situations 1, 6 and 7 export code 1 with the enrolment creation date instead
                    ' of the situation date.
                    Case {1, 6, 7}.Contains(IDSituacao)
                        If row("DataCriacao") IsNot DBNull.Value Then Data = CStr(row("DataCriacao"))
                        value = "1#" & Data & "##"

                    ' Situation 4 exports code 11 with the situation date.
                    Case IDSituacao = 4
                        If row("DataSituacao") IsNot DBNull.Value Then Data = CStr(row("DataSituacao"))
                        value = CStr(11) & "#" & Data & "##"

                    ' Situation 5 becomes '5###' only when it is the enrolment's only row. When 5
                    ' is the lowest of several situations, the value stays '0###'; for example,
                    ' situations 5 and 10 on one enrolment give '0###'.
                    Case IDSituacao = 5 AndAlso (ProgramaProfissional Or ProgramaRecorrente)
                        If todos.Tables(0).Select("IDMatricula = " & CInt(row("IDMatricula"))).Length = 1 Then value = "5###"

                    ' Situation 10 exports code 6 with the situation date.
                    Case IDSituacao = 10
                        If row("DataSituacao") IsNot DBNull.Value Then Data = CStr(row("DataSituacao"))
                        value = CStr(6) & "#" & Data & "##"

                    ' Situation 11 (Recorrente) and 8 (Profissional) both export code 15. The
                    ' plain 11 case below also gives 15, so 11 maps to 15 in either database.
                    ' Situation 8 in the Recorrente database matches no case and stays '0###'.
                    Case IDSituacao = 11 And ProgramaRecorrente
                        If row("DataSituacao") IsNot DBNull.Value Then Data = CStr(row("DataSituacao"))
                        value = CStr(15) & "#" & Data & "##"

                    Case IDSituacao = 8 And ProgramaProfissional
                        If row("DataSituacao") IsNot DBNull.Value Then Data = CStr(row("DataSituacao"))
                        value = CStr(15) & "#" & Data & "##"

                    Case IDSituacao = 11
                        If row("DataSituacao") IsNot DBNull.Value Then Data = CStr(row("DataSituacao"))
                        value = CStr(15) & "#" & Data & "##"

                End Select

                ' The key is IDMatricula, read again through row.Try with a default of 0.
                retorno.Add(row.Try("IDMatricula", 0), value)
            End If

        Next row

        Return retorno
    End Function

    ''' <summary>
    ''' Collects each distinct PK_Matricula of ListaAlunos once, in list order, into idMatriculas.
    ''' </summary>
    Public Function DaValoresSituacaoMatriculaTodosAlunosEFA(DataMaxima As String, ListaAlunos As List(Of DTODadosAlunoMISI)) As Dictionary(Of Integer, String)
        Dim retorno As New Dictionary(Of Integer, String)
        Dim idMatriculas As New List(Of Integer)

        For Each DTO In ListaAlunos
            If Not idMatriculas.Contains(DTO.PK_Matricula) Then
                idMatriculas.Add(DTO.PK_Matricula)
            End If
        Next

        Return retorno
    End Function

    ''' <summary>
    ''' Returns the cached MISI class code of IDTurma for the chosen modality, filling the UtilXml
    ''' cache first when needed. Select Case True takes the first true flag, checking EFA, then
    ''' Profissional, then Recorrente. The result is empty when no flag is set or the class is not
    ''' in the cache.
    ''' </summary>
    Public Function ConstroiCodigoTurmaParaMISI(ByVal AnoLetivo As Integer, ByVal IDTurma As Integer, ByVal Profissional As Boolean, ByVal EFA As Boolean, ByVal Recorrente As Boolean) _
    As String
        Dim retorno As String = ""
        Select Case True
            Case EFA
                ConstroiListaCodigosTurmasParaMISI_EFA(1)
                If UtilXml._ListaCodigosTurmaMisiEFA.ContainsKey(IDTurma) Then retorno = UtilXml._ListaCodigosTurmaMisiEFA(IDTurma)
            Case Profissional
                ConstroiListaCodigosTurmasParaMISI_Profissional(AnoLetivo, 1)
                ' ContainsKey guards the read, so a class id absent from the cache gives an empty
                ' string instead of an exception.
                If UtilXml._ListaCodigosTurmaMisiProfissional.ContainsKey(IDTurma) Then retorno = UtilXml._ListaCodigosTurmaMisiProfissional(IDTurma)
            Case Recorrente
                ConstroiListaCodigosTurmasParaMISI_Recorrente(AnoLetivo, 1)
                If UtilXml._ListaCodigosTurmaMisiRecorrente.ContainsKey(IDTurma) Then retorno = UtilXml._ListaCodigosTurmaMisiRecorrente(IDTurma)
        End Select

        Return retorno
    End Function

    Public Sub ConstroiListaCodigosTurmasParaMISI_EFA(ByVal IDEscola As Integer)

    End Sub

    ''' <summary>
    ''' Fills UtilXml._ListaCodigosTurmaMisiProfissional with all Profissional classes of
    ''' AnoLectivo, but only while it is Nothing. Because the dictionary lives in UtilXml, the year
    ''' of the first call fixes its contents for every later call whatever year they pass, and a
    ''' class of another year then gets an empty code.
    ''' </summary>
    Public Sub ConstroiListaCodigosTurmasParaMISI_Profissional(ByVal AnoLectivo As Integer, ByVal IDEscola As Integer)
        If UtilXml._ListaCodigosTurmaMisiProfissional Is Nothing Then

            ' Once assigned, every later call sees a non-Nothing dictionary and skips the query.
            UtilXml._ListaCodigosTurmaMisiProfissional = New Dictionary(Of Integer, String)
            Dim servGlobal As New UtilService

            Dim Tabela As DataSet = Profissional.DAL.DB.Select(
                Profissional.DAL.Turma.Columns.Pk_Turma & " AS IDTurma",
                Profissional.DAL.Turma.Columns.Designacao & " AS NomeTurma",
                Profissional.DAL.Turma.Columns.Fk_Ano & " AS IDAno").
                From(Profissional.DAL.Turma.Schema).
                Where(Profissional.DAL.Turma.Columns.AnoLectivo).IsEqualTo(AnoLectivo).ExecuteDataSet

            For Each row As DataRow In Tabela.Tables(0).Rows

                Dim CodigoTurma As String = ""
                ' TryGetValue substitutes defaults for null columns: id 0, empty name and year id
                ' 0.
                Dim IDTurma As Integer = servGlobal.TryGetValue(row("IDTurma"), 0)
                Dim NomeTurma As String = servGlobal.TryGetValue(row("NomeTurma"), "")
                Dim IDano As Integer = servGlobal.TryGetValue(row("IDAno"), 0)

                ' Year-of-study ids 14, 15 and 16 give the prefixes PROF_1_, PROF_2_ and PROF_3_;
                ' for example, class 'T1' with id 14 becomes 'PROF_1_T1'. Any other id stores an
                ' empty code for the class.
                Select Case IDano
                    Case 14
                        CodigoTurma = "PROF_1_" & NomeTurma

                    Case 15
                        CodigoTurma = "PROF_2_" & NomeTurma

                    Case 16
                        CodigoTurma = "PROF_3_" & NomeTurma

                End Select

                ' The first entry per class id is kept; a repeated id does not overwrite it.
                If Not UtilXml._ListaCodigosTurmaMisiProfissional.ContainsKey(IDTurma) Then UtilXml._ListaCodigosTurmaMisiProfissional.Add(IDTurma, CodigoTurma)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Recorrente counterpart with the same once-only fill through
    ''' UtilXml._ListaCodigosTurmaMisiRecorrente. Each class with year id 14, 15 or 16 also costs
    ''' one DaTipoDoCursoPelaTurma_Recorrente call to pick its prefix.
    ''' </summary>
    Public Sub ConstroiListaCodigosTurmasParaMISI_Recorrente(ByVal AnoLectivo As Integer, ByVal IDEscola As Integer)
        If UtilXml._ListaCodigosTurmaMisiRecorrente Is Nothing Then
            UtilXml._ListaCodigosTurmaMisiRecorrente = New Dictionary(Of Integer, String)
            Dim servGlobal As New UtilService
            Dim servMISI As New EnsinoSecundario.MISIService

            Dim bTipoCurso As String = ""

            Dim Tabela As DataSet = InovarRecorrenteDAL.DAL.DB.Select(
                InovarRecorrenteDAL.DAL.Turma.Columns.Pk_Turma & " AS IDTurma",
                InovarRecorrenteDAL.DAL.Turma.Columns.Designacao & " AS NomeTurma",
                InovarRecorrenteDAL.DAL.Turma.Columns.Fk_Ano & " AS IDAno").
                From(InovarRecorrenteDAL.DAL.Turma.Schema).
                Where(InovarRecorrenteDAL.DAL.Turma.Columns.AnoLectivo).IsEqualTo(AnoLectivo).ExecuteDataSet

            For Each row As DataRow In Tabela.Tables(0).Rows

                Dim CodigoTurma As String = ""
                Dim IDTurma As Integer = servGlobal.TryGetValue(row("IDTurma"), 0)
                Dim NomeTurma As String = servGlobal.TryGetValue(row("NomeTurma"), "")
                Dim IDano As Integer = servGlobal.TryGetValue(row("IDAno"), 0)

                ' Year ids 14, 15 and 16 map to grades 10, 11 and 12. Course type 'CH', 'T' or 'A'
                ' selects RecSecCH, RecSecTec or RecSecArt, and anything else gives plain RecSec.
                ' For example, id 14, type 'T' and class 'B' give 'RecSecTec_10_B'; other year ids
                ' store an empty code.
                Select Case IDano
                    Case 14
                        bTipoCurso = servMISI.DaTipoDoCursoPelaTurma_Recorrente(IDTurma)
                        Select Case bTipoCurso
                            Case "CH"
                                CodigoTurma = "RecSecCH_10_" & NomeTurma
                            Case "T"
                                CodigoTurma = "RecSecTec_10_" & NomeTurma
                            Case "A"
                                CodigoTurma = "RecSecArt_10_" & NomeTurma
                            Case Else
                                CodigoTurma = "RecSec_10_" & NomeTurma
                        End Select

                    Case 15
                        bTipoCurso = servMISI.DaTipoDoCursoPelaTurma_Recorrente(IDTurma)
                        Select Case bTipoCurso
                            Case "CH"
                                CodigoTurma = "RecSecCH_11_" & NomeTurma
                            Case "T"
                                CodigoTurma = "RecSecTec_11_" & NomeTurma
                            Case "A"
                                CodigoTurma = "RecSecArt_11_" & NomeTurma
                            Case Else
                                CodigoTurma = "RecSec_11_" & NomeTurma
                        End Select

                    Case 16
                        bTipoCurso = servMISI.DaTipoDoCursoPelaTurma_Recorrente(IDTurma)
                        Select Case bTipoCurso
                            Case "CH"
                                CodigoTurma = "RecSecCH_12_" & NomeTurma
                            Case "T"
                                CodigoTurma = "RecSecTec_12_" & NomeTurma
                            Case "A"
                                CodigoTurma = "RecSecArt_12_" & NomeTurma
                            Case Else
                                CodigoTurma = "RecSec_12_" & NomeTurma
                        End Select

                End Select

                ' The first entry per class id is kept.
                If Not UtilXml._ListaCodigosTurmaMisiRecorrente.ContainsKey(IDTurma) Then UtilXml._ListaCodigosTurmaMisiRecorrente.Add(IDTurma, CodigoTurma)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns a new two-item list, both items 0, for any IDTurma.
    ''' </summary>
    Public Function Da_Tipo_Curso_EFA(ByVal IDTurma As Integer) As List(Of Integer)
        Dim Retorno As New List(Of Integer)
        Retorno.Add(0)
        Retorno.Add(0)

        Return Retorno

    End Function


#End Region

#End Region

#End Region

End Class
