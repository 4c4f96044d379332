' Builds the student records for the MISI export from three enrolment sources: the professional
' database, the recurrent database and the DecLei357 enrolment table. Each list method queries one
' school year's enrolments and matches each student to an identity record. It then turns internal
' ids into export codes for guardians, parents, addresses, economic bands, contracts and classes,
' and emits at most one DTODadosAlunoMISI per student. The id-to-code mapping uses lookup lists
' cached on the instance by CarregaListasGenericas, which every list method calls first. Class
' codes come from dictionaries kept on UtilXml and built on first use. A separate method turns
' enrolment-line situations into "code#date#school#typology" strings keyed by enrolment id.
Imports System.Data.SqlClient
Imports InovarDal.DALIDENT
Imports InovarDal.DALMISI
Imports InovarMais.Core
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarServices
Imports InovarServices.EnsinoSecundario
Imports InovarServices.GLOBAL_
Imports InovarServices.DALDTOs
Imports BasicoDAL = InovarDal.DALENSINOBASICO
Imports ProfDAL = InovarProfissionalDAL.DAL
Imports RecDAL = InovarRecorrenteDAL.DAL

''' <summary>
''' Keeps no state beyond the cached lookup lists, so one instance can run several exports and share
''' the lists loaded by the first call.
''' </summary>
Public Class Exp2425

    ''' <summary>
    ''' Reference tables for the whole MISI mapping. They stay Nothing until CarregaListasGenericas
    ''' fills them all together, and the lookup helpers below only read them.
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

    ''' <summary>
    ''' Loads every reference table once per instance. The export methods call it before their row
    ''' loops, because DaAbreviaturaPaisNaturalidadeNacionalidade, DaCodigoProfissao and the other
    ''' list lookups receive these fields directly and would get Nothing otherwise.
    ''' </summary>
    Private Sub CarregaListasGenericas()
        ' Only _ListaSitEmprego is tested, but the block assigns all the lists together, so one
        ' non-Nothing field means the whole set is loaded and later calls return at once.
        If _ListaSitEmprego Is Nothing Then
            _ListaAgrupamentos = New EscolasAgrupamentoCollection().Load().GetList()
            _ListaNacionalidade = New Nacionalidade_MisiCollection().Load().GetList()
            _ListaFormacaoAcademica = New FormacaoAcademica_MisiCollection().Load().GetList()
            _ListaProfissao = New Profissao_MisiCollection().Load().GetList()
            _ListaSitEmprego = New SituacaoEmprego_MisiCollection().Load().GetList()
            _ListaFreguesias = New Freguesias_MisiCollection().Load().GetList()
            _ListaConcelhos = New Concelhos_MisiCollection().Load().GetList()
            _ListaDistritos = New Distritos_MisiCollection().Load().GetList()
            _ListaNomeAno = New NomeAnoEscolarCollection().Load().GetList()
            _ListaContratosME = New TipoContratoME_MisiCollection().Load().GetList()
            _ListaTipoParentescoME = New Parentesco_MisiCollection().Load().GetList()
        End If
    End Sub
#Region "Da Lista Alunos para Exportacao"
    ''' <summary>
    ''' Produces one export record per student in the professional database for the given school and
    ''' year. Data flows from a grouped SQL query (plus a second pass for some excluded enrolments),
    ''' through ListaIdentificacoes for the student's own data, to the MISI code lookups. The caller
    ''' supplies the identities and the student postal codes. Guardian postal codes are loaded here.
    ''' </summary>
    Public Function DaListaAlunosParaExportacaoMISI_Profissional(ByVal IDEscola As Integer, ByVal CodigoEscolaPorDefeito As String, ByVal AnoLectivo As Integer, ByVal DataMaxima As String, ByVal ListaIdentificacoes As List(Of IdentAluno), ByVal ListaCP As List(Of T_Codigos_Postai)) As List(Of DTODadosAlunoMISI)

        Dim ListaFinal As New List(Of DTODadosAlunoMISI)
        Dim UtilSrv As New GLOBAL_.UtilService
        Dim _ListaAlunosIncluidos As New List(Of Integer)
        ' The contract table comes from the professional DAL on every call. It is separate from
        ' the _ListaContratosME cache, and the contract lookup in the loop matches against this
        ' list's Pk_TipoContratoME.
        Dim ListaContratos As List(Of ProfDAL.TipoContratoMEMISI) = New ProfDAL.TipoContratoMEMISICollection().Load().GetList()
        ' Loaded again on each call rather than taken from _ListaAgrupamentos. The loop uses it to
        ' swap the default school code for the class's own agrupamento code.
        Dim ListaEscolaAgrupamento As List(Of EscolasAgrupamento) = New EscolasAgrupamentoCollection().Load().GetList()

        ' Must run before the loop, which passes the instance lists to the lookup helpers.
        CarregaListasGenericas()

        ' Lower bound of the enrolment-date filter. For AnoLectivo 2024 it is 1 June 2024, and
        ' DataMaxima gives the upper bound.
        Dim DataInicioPeriodo As New Date(AnoLectivo, 6, 1)

        ' The aliases (IDTurma, IDAluno, TipoEE, EscalaoAse and the rest) are the names the loop
        ' reads with dr(...). Renaming an alias here means changing every matching read below. The
        ' left join keeps students with no guardian, whose guardian columns come back as DBNull.
        Dim SQLString As String = ProfDAL.DB.Select(ProfDAL.Turma.Columns.Pk_Turma & " AS IDTurma",
                            ProfDAL.Tables.Turma & "." & ProfDAL.Turma.Columns.Designacao & " AS NomeTurma",
                            ProfDAL.Matricula.Columns.Pk_Matricula & " AS IDMatricula",
                            ProfDAL.Matricula.Columns.Fk_Aluno & " AS IDAluno",
                            ProfDAL.EncarregadoEducacao.Columns.Tipo & " AS TipoEE",
                            ProfDAL.EncarregadoEducacao.Columns.Fk_Nacionalidade & " AS NacionalidadeEE",
                            ProfDAL.EncarregadoEducacao.Columns.Fk_Naturalidade & " AS NaturalidadeEE",
                            ProfDAL.EncarregadoEducacao.Columns.Fk_FormacaoProfissional & " AS FormacaoEE",
                            ProfDAL.EncarregadoEducacao.Columns.Fk_Profissao & " AS ProfissaoEE",
                            ProfDAL.EncarregadoEducacao.Columns.Fk_SituacaoEmprego & " AS SituacaoEE",
                            ProfDAL.EncarregadoEducacao.NomeColumn.QualifiedName,
                            ProfDAL.EncarregadoEducacao.Columns.TipoDocumentoIdentificacao,
                            ProfDAL.EncarregadoEducacao.Columns.DocIdent,
                            ProfDAL.EncarregadoEducacao.Columns.DataNascimento,
                            ProfDAL.EncarregadoEducacao.Columns.Sexo,
                            ProfDAL.EncarregadoEducacao.Columns.Nif,
                            ProfDAL.EncarregadoEducacao.Columns.Residencia,
                            ProfDAL.EncarregadoEducacao.Columns.Fk_CodigoPostal,
                            ProfDAL.EncarregadoEducacao.Columns.Fk_Freguesia,
                            ProfDAL.EncarregadoEducacao.Columns.Fk_Concelho,
                            ProfDAL.EncarregadoEducacao.Columns.Fk_Distrito,
                            ProfDAL.EncarregadoEducacao.Columns.Telefone,
                            ProfDAL.EncarregadoEducacao.Columns.Email,
                            ProfDAL.Matricula.Columns.EscalaoEIniciativas & " AS EscalaoEIniciativas",
                            ProfDAL.Matricula.Columns.EscalaoAbonoFamilia & " AS EscalaoAbonoFamilia",
                            ProfDAL.Matricula.Columns.TemComputador & " AS TemComputador",
                            ProfDAL.Matricula.Columns.TemInternet & " AS TemInternet",
                            ProfDAL.Matricula.Columns.TrabalhadorEstudante & " AS TrabEstudante",
                            ProfDAL.Matricula.Columns.EscalaoAse & " AS EscalaoAse",
                            ProfDAL.Matricula.Columns.Despacho50_2005 & " AS Despacho50",
                            ProfDAL.Matricula.Columns.AlunoComNEE & " AS NEE",
                            ProfDAL.Turma.Columns.Fk_Ano & " AS IDAno",
                            ProfDAL.Curso.Columns.Cod_Me & " AS CodCursoME",
                            ProfDAL.Matricula.Columns.Fk_ContratoME & " AS IDContratoME",
                            ProfDAL.Turma.Columns.Fk_EscolaAgrupamento & " AS IDEscolaAgrup",
                            ProfDAL.Matricula.Columns.CodigoMISI_Nee & " AS ReduzTurma",
                            ProfDAL.Matricula.Columns.AlunoCEI).From(ProfDAL.Turma.Schema) _
                            .InnerJoin(ProfDAL.OfertaCurricular.Fk_TurmaColumn, ProfDAL.Turma.Pk_TurmaColumn) _
                            .InnerJoin(ProfDAL.DistribuicaoCurricular.Pk_DistribuicaoCurricularColumn, ProfDAL.OfertaCurricular.Fk_DistribuicaoCurricularColumn) _
                            .InnerJoin(ProfDAL.MatrizCurricular.Pk_MatrizCurricularColumn, ProfDAL.DistribuicaoCurricular.Fk_MatrizCurricularColumn) _
                            .InnerJoin(ProfDAL.Curso.Pk_CursoColumn, ProfDAL.MatrizCurricular.Fk_CursoColumn) _
                            .InnerJoin(ProfDAL.OfertaTurno.Fk_OfertaCurricularColumn, ProfDAL.OfertaCurricular.Pk_OfertaCurricularColumn) _
                            .InnerJoin(ProfDAL.LinhaMatricula.Fk_OfertaTurnoColumn, ProfDAL.OfertaTurno.Pk_OfertaTurnoColumn) _
                            .InnerJoin(ProfDAL.Matricula.Pk_MatriculaColumn, ProfDAL.LinhaMatricula.Fk_MatriculaColumn) _
                            .LeftOuterJoin(ProfDAL.EncarregadoEducacao.Pk_EncarregadoEducacaoColumn, ProfDAL.Matricula.EncarregadoEducacaoColumn) _
                            .BuildSqlStatement()

        ' Restricts to the school's curricular offers in the given year. It also requires classes
        ' and enrolments flagged for export, an active enrolment, enrolment lines not in situation
        ' 6, and an enrolment date inside the period. The clause texts for situation 6 and
        ' MatriculaActiva are matched verbatim by the Replace calls further down, so they must
        ' keep their exact spelling and spacing.
        SQLString &= "WHERE (" & ProfDAL.Tables.OfertaCurricular & "." & ProfDAL.OfertaCurricular.Columns.Fk_Escola & " = @IDEscola) " &
                     "AND (" & ProfDAL.Turma.Columns.AnoLectivo & " = @AnoLectivo) " &
                     "AND (" & ProfDAL.Turma.Columns.ExportarTurmaParaMISI & " <> 0) " &
                     "AND (" & ProfDAL.LinhaMatricula.Columns.Fk_SituacaoMatricula & " <> 6) " &
                     "AND (" & ProfDAL.Matricula.Columns.MatriculaActiva & " <> 0) " &
                     "AND (" & UtilSrv.SQLIsBetweenParam(ProfDAL.Matricula.DataMatriculaColumn.QualifiedName, "dataInicioParaFiltro", "DataMaxima") & ") " &
                     "AND (" & ProfDAL.Matricula.Columns.ExportarMISI & " <> 0) "
        ' Appended apart from the first block, so the Replace calls that rewrite the situation-6
        ' and MatriculaActiva clauses leave this condition in the second query too.
        SQLString &= "AND (" & ProfDAL.LinhaMatricula.Columns.Fk_SituacaoMatricula & " <> 5)"
        ' Grouping by every selected column collapses the identical rows produced by joining
        ' through OfertaTurno and LinhaMatricula, one per enrolment line. A column added to the
        ' SELECT list must also be added here or the query fails.
        SQLString &= "GROUP BY " & ProfDAL.Turma.Columns.Pk_Turma & ", " & ProfDAL.Tables.Turma & "." & ProfDAL.Turma.Columns.Designacao & ", " &
            ProfDAL.Matricula.Columns.Pk_Matricula & ", " & ProfDAL.Matricula.Columns.Fk_Aluno & ", " & ProfDAL.EncarregadoEducacao.Columns.Tipo & ", " & ProfDAL.EncarregadoEducacao.Columns.Fk_Nacionalidade & ", " &
            ProfDAL.EncarregadoEducacao.Columns.Fk_Naturalidade & ", " & ProfDAL.EncarregadoEducacao.Columns.Fk_FormacaoProfissional & ", " & ProfDAL.EncarregadoEducacao.Columns.Fk_Profissao & ", " &
            ProfDAL.EncarregadoEducacao.Columns.Fk_SituacaoEmprego & ", " & ProfDAL.Matricula.Columns.EscalaoEIniciativas & ", " & ProfDAL.Matricula.Columns.TemComputador & ", " & ProfDAL.Matricula.Columns.TemInternet & ", " &
            ProfDAL.Matricula.Columns.EscalaoAbonoFamilia & ", " & ProfDAL.Matricula.Columns.TrabalhadorEstudante & ", " & ProfDAL.Matricula.Columns.EscalaoAse & ", " & ProfDAL.Matricula.Columns.Despacho50_2005 & ", " &
            ProfDAL.Matricula.Columns.AlunoComNEE & ", " & ProfDAL.Turma.Columns.Fk_Ano & ", " & ProfDAL.Curso.Columns.Cod_Me & ", " & ProfDAL.Matricula.Columns.Fk_ContratoME & ", " & ProfDAL.Turma.Columns.Fk_EscolaAgrupamento & ", " & ProfDAL.Matricula.Columns.CodigoMISI_Nee & ", " &
            ProfDAL.Matricula.Columns.AlunoCEI & ", " & ProfDAL.EncarregadoEducacao.NomeColumn.QualifiedName & ", " & ProfDAL.EncarregadoEducacao.Columns.TipoDocumentoIdentificacao _
            & ", " & ProfDAL.EncarregadoEducacao.Columns.DocIdent & ", " & ProfDAL.EncarregadoEducacao.Columns.DataNascimento & ", " &
                    ProfDAL.EncarregadoEducacao.Columns.Sexo & ", " & ProfDAL.EncarregadoEducacao.Columns.Nif & ", " &
                    ProfDAL.EncarregadoEducacao.Columns.Residencia & ", " & ProfDAL.EncarregadoEducacao.Columns.Fk_CodigoPostal & ", " &
                    ProfDAL.EncarregadoEducacao.Columns.Fk_Freguesia & ", " & ProfDAL.EncarregadoEducacao.Columns.Fk_Concelho & ", " &
                    ProfDAL.EncarregadoEducacao.Columns.Fk_Distrito & ", " & ProfDAL.EncarregadoEducacao.Columns.Telefone & ", " &
                    ProfDAL.EncarregadoEducacao.Columns.Email & " "

        ' Sorting by year of study descending puts each student's highest-year enrolment first.
        ' Because the loop keeps only the first row per student, that is the enrolment exported.
        SQLString &= "ORDER BY " & ProfDAL.Turma.Columns.Fk_Ano & " DESC "

        ' The date strings are converted with CDateMinha and cut to .Date, so the time part never
        ' narrows the range. The parameter names must match those inside the SQL text and the
        ' names passed to SQLIsBetweenParam.
        Dim dt As DataTable = SQL.Q(InovarDal.SubSonicHelper.ConnString.SubsonicProviderHelpers.Profissional, SQLString, SQL.Parameter("IDEscola", IDEscola), {SQL.Parameter("AnoLectivo", AnoLectivo), SQL.Parameter("dataInicioParaFiltro", DataInicioPeriodo.Date), SQL.Parameter("DataMaxima", UtilService.CDateMinha(DataMaxima).Date)})

        ' Ids of the students already found. The second query excludes them so that no student
        ' comes back from both passes.
        Dim _ListaAlunos As List(Of Integer) = DataTables.Distinct(dt, "IDAluno")

        ' Builds a second query from the first by text substitution. It adds a NOT IN list of the
        ' students already found, requires situation 6 instead of excluding it, and drops the
        ' active-enrolment condition. The result is enrolments in that situation for students who
        ' had no qualifying row in the first query.
        Dim SQLAlunosFechados2324 As String = SQLString.Replace("WHERE (", "WHERE (" & ProfDAL.Matricula.Columns.Fk_Aluno & " NOT IN " & UtilService.BuildIN(_ListaAlunos, "") & " AND ") _
            .Replace("AND (" & ProfDAL.LinhaMatricula.Columns.Fk_SituacaoMatricula & " <> 6) ", "AND (" & ProfDAL.LinhaMatricula.Columns.Fk_SituacaoMatricula & " = 6) ") _
            .Replace("AND (" & ProfDAL.Matricula.Columns.MatriculaActiva & " <> 0)", "")

        ' Runs with the same four parameters as the first query, since the substituted SQL still
        ' refers to all of them.
        Dim dtAlunosFechados2324 As DataTable = SQL.Q(InovarDal.SubSonicHelper.ConnString.SubsonicProviderHelpers.Profissional, SQLAlunosFechados2324, SQL.Parameter("IDEscola", IDEscola), {SQL.Parameter("AnoLectivo", AnoLectivo), SQL.Parameter("dataInicioParaFiltro", DataInicioPeriodo.Date), SQL.Parameter("DataMaxima", UtilService.CDateMinha(DataMaxima).Date)})
        ' The merged rows belong only to students missing from the first result, so the dedupe in
        ' the loop chooses between rows of the same student within each pass.
        dt.Merge(dtAlunosFechados2324)

        ' Service1920 supplies the identity-document check characters, the full postal-code text
        ' and the parish/municipality/district code tuple used for guardians.
        Dim Servico = New Service1920()

        ' Distinct guardian postal-code ids across all rows, so the next statement loads just
        ' those records in one query instead of one per row.
        Dim ListaCPd As List(Of Integer) = DataTables.Distinct(dt, ProfDAL.EncarregadoEducacao.Columns.Fk_CodigoPostal)

        Dim ListaCodPostais As List(Of T_Codigos_Postai) = New T_Codigos_PostaiCollection() _
                     .Where(T_Codigos_Postai.Columns.Id, SubSonic.Comparison.In, ListaCPd) _
                     .Load().GetList()

        ' Each row is one enrolment; students are emitted once, on their first qualifying row.
        For Each dr As DataRow In dt.Rows

            Dim AlunoIdent As IdentAluno = Nothing
            Dim IDAluno As Integer = CInt(dr("IDAluno"))

            ' A zero student id leaves AlunoIdent as Nothing, and the row is skipped. The same
            ' happens when the id has no match in ListaIdentificacoes.
            If IDAluno <> 0 Then
                AlunoIdent = ListaIdentificacoes.Find(Function(V) V.Pk_IdentAluno = IDAluno)
            End If

            ' Tipo EE
            Dim TipoEE As Integer = 0
            ' These defaults are what reaches the record when the guardian is absent or a parent
            ' block does not run, so an empty string or 0 here is the exported value.
            Dim NaturalidadeEE As String = ""
            Dim NacionalidadeEE As String = ""
            Dim IDFormacaoEE As Integer = 0
            Dim CodigoProfissaoEE As String = ""
            Dim SituacaoEmpEE As Integer = 0
            Dim NumDocIdent As String = ""
            Dim IDTipoDocIdent As Integer = 0
            Dim DataNasc As String = ""
            Dim NacionCD As String = ""
            Dim NaturalidadeCD As String = ""
            Dim ResidenciaCP As String = ""
            Dim Telefone As String = ""
            Dim FamParNEE As Boolean = False
            Dim FamParNENac As String = ""
            Dim FamParNENatural As String = ""
            Dim FamParNEETel As Integer = 0
            Dim FamParNEEProfissao As String = ""
            Dim FamParNEESitEmp As Integer = 0
            Dim HasFamParNEE As Boolean = False
            Dim FamParMaeNENac As String = ""
            Dim FamParMaNEENatural As String = ""
            Dim FamParMaNEEFormProf As Integer = 0
            Dim FamParMaNEEProf As String = ""
            Dim FamParMaNEESitEmp As Integer = 0
            ' Starts as the caller's default and is replaced only when the class's agrupamento
            ' supplies a usable code.
            Dim CodigoEscolaMISI As String = CodigoEscolaPorDefeito
            Dim EENome As String = ""
            Dim EETipoDocIdent As String = ""
            Dim EENumDoc As String = ""
            Dim EENumIdent As String = ""
            Dim EEDataNasc As Date = Nothing
            Dim EESexo As String = ""
            Dim EETelefone As String = ""
            Dim EEMail As String = ""
            Dim EENif As String = ""
            Dim EECP As String = ""
            Dim EECodFreguesia As String = ""
            Dim EECodConcelho As String = ""
            Dim EECodDistrito As String = ""
            Dim EEMorada As String = ""

            'Dados do EE
            If Not AlunoIdent Is Nothing Then

                ' A student already emitted by an earlier row is ignored. With the ORDER BY above,
                ' this keeps the highest year of study.
                If Not _ListaAlunosIncluidos.Contains(AlunoIdent.Pk_IdentAluno) Then

                    ' With no guardian type (no guardian, or a null type) every guardian field
                    ' keeps its empty default, including name, document and address. The whole
                    ' guardian block depends on this single column.
                    If dr("TipoEE") Is DBNull.Value Then
                        TipoEE = 0
                    Else
                        ' Loads the kinship record by its id and exports its CodPar rather than
                        ' the stored id.
                        TipoEE = New Parentesco_Misi(CInt(dr("TipoEE"))).CodPar
                        ' DataRows.Try gives 0 for a null id.
                        ' DaAbreviaturaPaisNaturalidadeNacionalidade returns "" for 0, so a
                        ' missing country becomes an empty abbreviation.
                        NaturalidadeEE = DaAbreviaturaPaisNaturalidadeNacionalidade(DataRows.Try(dr, "NaturalidadeEE", 0), _ListaNacionalidade)
                        NacionalidadeEE = DaAbreviaturaPaisNaturalidadeNacionalidade(DataRows.Try(dr, "NacionalidadeEE", 0), _ListaNacionalidade)

                        ' The list lookups fall back differently on a miss: formação gives 0,
                        ' profissão gives "9998" and situação de emprego gives 0.
                        IDFormacaoEE = DaCodigoFormacaoAcademica(DataRows.Try(dr, "FormacaoEE", 0), _ListaFormacaoAcademica)
                        CodigoProfissaoEE = DaCodigoProfissao(DataRows.Try(dr, "ProfissaoEE", 0), _ListaProfissao)
                        SituacaoEmpEE = DaCodigoSituacaoEmprego(DataRows.Try(dr, "SituacaoEE", 0), _ListaSitEmprego)

                        EENome = DataRows.Try(dr, ProfDAL.EncarregadoEducacao.Columns.Nome)
                        ' The document type chooses how the document text is split into number and
                        ' check value. Types other than 1 and 5 export the raw text with no check
                        ' value.
                        EETipoDocIdent = DataRows.Try(dr, ProfDAL.EncarregadoEducacao.Columns.TipoDocumentoIdentificacao, 0)
                        ' For type 1 the stored text is the number, and DaDigitoBI derives the
                        ' check value that goes into EENumIdent.
                        If EETipoDocIdent = 1 Then
                            EENumDoc = DataRows.Try(dr, ProfDAL.EncarregadoEducacao.Columns.DocIdent)
                            EENumIdent = Servico.DaDigitoBI(EENumDoc)
                        ElseIf EETipoDocIdent = 5 Then
                            ' For type 5 DaControloCC returns a list of strings. Its first element
                            ' becomes the identification value and its last element the document
                            ' number.
                            Dim ct As List(Of String) = Servico.DaControloCC(DataRows.Try(dr, ProfDAL.EncarregadoEducacao.Columns.DocIdent))
                            EENumIdent = ct.First
                            EENumDoc = ct.Last
                        Else
                            ' Any other type exports the stored document text unchanged, and
                            ' EENumIdent stays "".
                            EENumDoc = DataRows.Try(dr, ProfDAL.EncarregadoEducacao.Columns.DocIdent)
                        End If
                        ' A null birth date is replaced by 1 January 1900 before formatting, so
                        ' the guardian always has a birth date in the output.
                        EEDataNasc = Dates.To_ddmmyyyy_ZeroPadded(DataRows.Try(Of Date)(dr, ProfDAL.EncarregadoEducacao.Columns.DataNascimento, New Date(1900, 1, 1)))
                        EESexo = DataRows.Try(dr, ProfDAL.EncarregadoEducacao.Columns.Sexo)
                        EENif = DataRows.Try(dr, ProfDAL.EncarregadoEducacao.Columns.Nif)
                        EEMorada = DataRows.Try(dr, ProfDAL.EncarregadoEducacao.Columns.Residencia)
                        ' Uses the guardian postal codes preloaded above; 0 comes through when the
                        ' column is null.
                        Dim IDCP As Integer = DataRows.Try(dr, ProfDAL.EncarregadoEducacao.Columns.Fk_CodigoPostal, 0)
                        EECP = Servico.GetFullCP(IDCP, ListaCodPostais)
                        Dim FreguesiaResidencia As Integer = DataRows.Try(dr, ProfDAL.EncarregadoEducacao.Columns.Fk_Freguesia, 0)
                        ' The tuple holds the parish, municipality and district codes, in that
                        ' order, for the guardian's parish.
                        Dim tup = Servico.GetDistritoConcelhoFreguesia(FreguesiaResidencia, Me._ListaFreguesias)
                        EECodFreguesia = tup.Item1
                        EECodConcelho = tup.Item2
                        EECodDistrito = tup.Item3

                        ' When the parish tuple has no district or municipality, the guardian's
                        ' stored district and municipality ids are looked up directly. The parish
                        ' code itself has no such fallback.
                        If EECodDistrito = "" Then EECodDistrito = Servico.GetDistrito(DataRows.Try(dr, ProfDAL.EncarregadoEducacao.Columns.Fk_Distrito, 0), _ListaDistritos)
                        If EECodConcelho = "" Then EECodConcelho = Servico.GetConcelho(DataRows.Try(dr, ProfDAL.EncarregadoEducacao.Columns.Fk_Concelho, 0), _ListaConcelhos)

                        EETelefone = DataRows.Try(dr, EncarregadoEducacao.Columns.Telefone)
                        EEMail = DataRows.Try(dr, EncarregadoEducacao.Columns.Email)

                    End If

                    '--- ID
                    If AlunoIdent.Id_TipoDocIdentHasValue Then
                        ' The document type and number are exported only as a pair; without a type
                        ' both keep their empty/0 defaults.
                        IDTipoDocIdent = AlunoIdent.Id_TipoDocIdent
                        NumDocIdent = AlunoIdent.OutroDocIdent
                    End If

                    '-- Data
                    If AlunoIdent.NascimentoHasValue Then
                        ' The student's birth date is exported as zero-padded day/month/year text,
                        ' or "" when unknown.
                        DataNasc = Dates.To_ddmmyyyy_ZeroPadded(AlunoIdent.Nascimento)
                    End If

                    If AlunoIdent.Id_NacionalidadeHasValue Then
                        NacionCD = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade, _ListaNacionalidade)
                    End If

                    If AlunoIdent.Id_NaturalidadePaisHasValue Then
                        NaturalidadeCD = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_NaturalidadePais, _ListaNacionalidade)
                    End If

                    ' Student postal codes come from the caller's ListaCP, not from the guardian
                    ' list loaded here. The text is code, dash, CP3, space, locality, so Codigo
                    ' "1000", CP3 "001" and Localidade "Lisboa" give "1000-001 Lisboa". A zero id
                    ' or a missing record leaves "".
                    If AlunoIdent.Id_Codigo_PostalHasValue Then
                        If Not AlunoIdent.Id_Codigo_Postal = 0 Then
                            Dim cp = ListaCP.Find(Function(V) V.Id = AlunoIdent.Id_Codigo_Postal)
                            If Not cp Is Nothing Then
                                ResidenciaCP = cp.Codigo & "-" & cp.CP3 & " " & cp.Localidade
                            End If
                        End If
                    End If

                    ' The mobile number wins over TELEFONE1. Whitespace-only values count as
                    ' empty, so a blank mobile falls through to the landline.
                    If Not Trim(AlunoIdent.Telemovel) = "" Then
                        Telefone = AlunoIdent.Telemovel
                    ElseIf Not Trim(AlunoIdent.TELEFONE1) = "" Then
                        Telefone = AlunoIdent.TELEFONE1
                    End If

                    'Pai
                    If Not AlunoIdent.Falecido_PaiHasValue Then
                        ' A missing flag is written into the shared IdentAluno object from
                        ' ListaIdentificacoes, so the caller sees Falecido_Pai set to False after
                        ' this method. A missing flag is treated as alive.
                        AlunoIdent.Falecido_Pai = False
                    End If
                    ' The father block is filled only for a father not marked deceased. FamParNEE
                    ' starts True here and may be cleared below.
                    If Not AlunoIdent.Falecido_Pai Then
                        FamParNEE = True
                        If AlunoIdent.Id_Nacionalidade_PaiHasValue Then
                            FamParNENac = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade_Pai, _ListaNacionalidade)
                        End If
                        If AlunoIdent.Id_Naturalidade_PaiHasValue Then
                            FamParNENatural = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Naturalidade_Pai, _ListaNacionalidade)
                        End If
                        If AlunoIdent.Codigo_Nivel_PaiHasValue Then
                            ' FamParNEETel receives the father's academic-formation code, not a
                            ' telephone.
                            FamParNEETel = DaCodigoFormacaoAcademica(AlunoIdent.Codigo_Nivel_Pai, _ListaFormacaoAcademica)
                        End If
                        If AlunoIdent.Codigo_Socio_PaiHasValue Then
                            FamParNEEProfissao = DaCodigoProfissao(AlunoIdent.Codigo_Socio_Pai, _ListaProfissao)
                        End If
                        If AlunoIdent.Id_SituacaoEmp_PaiHasValue Then
                            FamParNEESitEmp = DaCodigoSituacaoEmprego(AlunoIdent.Id_SituacaoEmp_Pai, _ListaSitEmprego)
                        End If

                        ' The father counts only when both nationality and naturality resolve to
                        ' an abbreviation. A father with a nationality but no naturality gets
                        ' FamParNEE False, although his other fields keep their looked-up values.
                        If String.IsNullOrEmpty(FamParNENac) OrElse String.IsNullOrEmpty(FamParNENatural) Then
                            FamParNEE = False
                        End If
                    End If

                    'Mae
                    If Not AlunoIdent.Falecido_MaeHasValue Then
                        AlunoIdent.Falecido_Mae = False
                    End If
                    ' Same rule for the mother through HasFamParNEE: alive (or unrecorded) and
                    ' with both country abbreviations, or the flag ends False.
                    If Not AlunoIdent.Falecido_Mae Then
                        HasFamParNEE = True
                        If AlunoIdent.Id_Nacionalidade_MaeHasValue Then
                            FamParMaeNENac = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade_Mae, _ListaNacionalidade)
                        End If
                        If AlunoIdent.Id_Naturalidade_MaeHasValue Then
                            FamParMaNEENatural = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Naturalidade_Mae, _ListaNacionalidade)
                        End If
                        If AlunoIdent.Codigo_Nivel_MaeHasValue Then
                            FamParMaNEEFormProf = DaCodigoFormacaoAcademica(AlunoIdent.Codigo_Nivel_Mae, _ListaFormacaoAcademica)
                        End If
                        If AlunoIdent.Codigo_Socio_MaeHasValue Then
                            FamParMaNEEProf = DaCodigoProfissao(AlunoIdent.Codigo_Socio_Mae, _ListaProfissao)
                        End If
                        If AlunoIdent.Id_SituacaoEmp_MaeHasValue Then
                            FamParMaNEESitEmp = DaCodigoSituacaoEmprego(AlunoIdent.Id_SituacaoEmp_Mae, _ListaSitEmprego)
                        End If
                        If String.IsNullOrEmpty(FamParMaeNENac) OrElse String.IsNullOrEmpty(FamParMaNEENatural) Then
                            HasFamParNEE = False
                        End If
                    End If

                    ' "0" is exported for all three residence codes when the student has no
                    ' parish.
                    Dim AlunoFreguesia As String = "0"
                    Dim CodAlunoConcelho As String = "0"
                    Dim CodAlunoDistrito As String = "0"

                    If AlunoIdent.Id_Freguesia_ResidenciaHasValue Then
                        AlunoFreguesia = UtilSrv.DaCodFreguesia(AlunoIdent.Id_Freguesia_Residencia, _ListaFreguesias)
                        ' The municipality and district codes are taken as prefixes of the parish
                        ' code. A parish code "110601" gives municipality "1106" and district
                        ' "11"; a shorter code yields whatever characters exist.
                        CodAlunoConcelho = Mid(AlunoFreguesia, 1, 4)
                        CodAlunoDistrito = Mid(AlunoFreguesia, 1, 2)
                    End If

                    Dim IDEntidade As Integer = 0
                    Dim NumSegSoc As String = ""
                    Dim EscInicia As Integer = 0
                    Dim EscAbono As Integer = 0
                    Dim TemComputador As Boolean = False
                    Dim TemInternet As Boolean = False

                    If AlunoIdent.SubsidioEntidadeHasValue Then
                        IDEntidade = AlunoIdent.SubsidioEntidade
                    End If
                    ' Copied whether or not SubsidioEntidade has a value, so the number can be
                    ' exported with entity 0.
                    NumSegSoc = AlunoIdent.SubsidioNumero

                    ' Dados Economicos
                    If Not dr("EscalaoEIniciativas") Is DBNull.Value Then
                        ' Band letters are trimmed and mapped A to 2, B to 1 and C to 3. Any other
                        ' value, lowercase included, leaves 0.
                        Select Case Trim(dr("EscalaoEIniciativas"))
                            Case "A"
                                EscInicia = 2
                            Case "B"
                                EscInicia = 1
                            Case "C"
                                EscInicia = 3
                        End Select
                    End If

                    If Not dr("EscalaoAbonoFamilia") Is DBNull.Value Then
                        EscAbono = dr("EscalaoAbonoFamilia")
                    End If
                    ' Clamps the allowance band to 0–3, with values over 6 zeroed first. Band 5
                    ' gives 3, band 7 gives 0, and band 2 stays 2.
                    If EscAbono > 6 Then EscAbono = 0
                    If EscAbono > 3 Then EscAbono = 3

                    If Not dr("TemComputador") Is DBNull.Value Then
                        TemComputador = CBool(dr("TemComputador"))
                    End If
                    If Not dr("TemInternet") Is DBNull.Value Then
                        TemInternet = CBool(dr("TemInternet"))
                    End If

                    'Devem vir das informacoes "Fixas"
                    Dim HasTrabEstudante As Boolean = False
                    Dim HasNEE As Boolean = False
                    Dim IDEscalaoASE2 As Integer = 0
                    Dim IDDespacho50 As Integer = 0
                    Dim IDAnoFrequencia2 As Integer = 0
                    Dim IDCursoParaMisi As Integer = 0
                    Dim CodigoTurmaParaMISI As String = ""

                    If Not dr("TrabEstudante") Is DBNull.Value Then
                        HasTrabEstudante = CBool(dr("TrabEstudante"))
                    End If
                    If Not dr("NEE") Is DBNull.Value Then
                        HasNEE = CBool(dr("NEE"))
                    End If

                    Dim nomeEscalaoAse = ""

                    If Not dr("EscalaoAse") Is DBNull.Value Then
                        nomeEscalaoAse = dr("EscalaoAse")
                        ' The letter is read from the end of the upper-cased, trimmed name, so
                        ' "Escalão a" gives 2. A name ending in B gives 1, and only one of the
                        ' three checks can match a given string.
                        If Trim(UCase(nomeEscalaoAse)).EndsWith("A") Then
                            IDEscalaoASE2 = 2
                        End If

                        If Trim(UCase(nomeEscalaoAse)).EndsWith("B") Then
                            IDEscalaoASE2 = 1
                        End If

                        ' Band C gives 3 only after school year 2019; before that a C name leaves
                        ' 0.
                        If Trim(UCase(nomeEscalaoAse)).EndsWith("C") AndAlso AnoLectivo > 2019 Then
                            IDEscalaoASE2 = 3
                        End If
                    End If

                    If Not dr("Despacho50") Is DBNull.Value Then
                        IDDespacho50 = CInt(dr("Despacho50"))
                    End If

                    If Not dr("IDAno") Is DBNull.Value Then
                        IDAnoFrequencia2 = CInt(dr("IDAno"))
                    End If

                    If Not dr("CodCursoME") Is DBNull.Value Then
                        IDCursoParaMisi = CInt(dr("CodCursoME"))
                    End If

                    Dim IDEscolaAgrup As Integer = 0
                    If Not dr("IDEscolaAgrup") Is DBNull.Value Then
                        IDEscolaAgrup = dr("IDEscolaAgrup")
                    End If
                    ' A class with an agrupamento id whose record is found exports that
                    ' agrupamento's CodigoEscolaMISI.
                    If IDEscolaAgrup <> 0 Then
                        Dim Ea As EscolasAgrupamento = ListaEscolaAgrupamento.Find(Function(V) V.Pk_EscolaAgrupamento = IDEscolaAgrup)
                        If Not Ea Is Nothing Then
                            CodigoEscolaMISI = Ea.CodigoEscolaMISI
                        End If
                    End If

                    ' A blank or "0" agrupamento code goes back to the caller's default, so every
                    ' record carries a non-empty school code when the default is non-empty.
                    If Trim(CodigoEscolaMISI) = "" Or CodigoEscolaMISI = "0" Then CodigoEscolaMISI = CodigoEscolaPorDefeito

                    ' Passing only Profissional as True selects the professional branch, which
                    ' builds codes such as "PROF_2_<class name>" from the cached dictionary.
                    CodigoTurmaParaMISI = ConstroiCodigoTurmaParaMISI(AnoLectivo, CInt(dr("IDTurma")), True, False, False)

                    ' 6 is exported whenever the enrolment has no contract id or the id is not in
                    ' ListaContratos; otherwise the contract's CodME is used.
                    Dim TipoContratoME As Integer = 6
                    Dim IDContratoME As Integer = 0
                    If Not dr("IDContratoME") Is DBNull.Value Then
                        IDContratoME = dr("IDContratoME")
                    End If
                    If IDContratoME <> 0 Then
                        Dim C As ProfDAL.TipoContratoMEMISI = ListaContratos.Find(Function(V) V.Pk_TipoContratoME = IDContratoME)
                        If Not C Is Nothing Then
                            TipoContratoME = C.CodME
                        End If
                    End If

                    Dim NumBeneficiarioSS As String = "999999999"
                    ' The nine-nines default is replaced only when the social-service id is 1 to 5
                    ' and N_Benef is numeric with exactly nine characters. An eight-digit number,
                    ' or one with a letter, keeps the default. Left(…, 9) returns the whole
                    ' nine-character value.
                    If Lists.IsIn(AlunoIdent.Id_Servico_Social, {1, 2, 3, 4, 5}) AndAlso IsNumeric(AlunoIdent.N_Benef) AndAlso AlunoIdent.N_Benef.Length = 9 Then
                        NumBeneficiarioSS = Left(AlunoIdent.N_Benef, 9)
                    End If

                    ' The constructor is positional, so argument order must match
                    ' DTODadosAlunoMISI exactly. The year of study is passed twice, and the fixed
                    ' False, "" and False values fill slots this export does not use. ReduzTurma
                    ' defaults to 2 and AlunoCEI to False when the columns are missing.
                    ListaFinal.Add(New DTODadosAlunoMISI(CInt(dr("IDAluno")), CInt(dr("IDMatricula")), CInt(dr("IDTurma")), CodigoTurmaParaMISI, CodigoEscolaMISI,
                                           AlunoIdent.Nome, AlunoIdent.NumeroProcesso, NumDocIdent, IDTipoDocIdent, DataNasc, Trim(NacionCD), Trim(NaturalidadeCD), AlunoIdent.Sexo, Replace(AlunoIdent.Residencia, ControlChars.CrLf, " "), ResidenciaCP, Telefone, AlunoIdent.Email, FamParNEE, Trim(FamParNENatural), Trim(FamParNENac), FamParNEETel, FamParNEEProfissao,
                                           FamParNEESitEmp, HasFamParNEE, Trim(FamParMaNEENatural), Trim(FamParMaeNENac), FamParMaNEEFormProf, FamParMaNEEProf, FamParMaNEESitEmp, TipoEE, Trim(NaturalidadeEE), Trim(NacionalidadeEE), IDFormacaoEE,
                                           CodigoProfissaoEE, SituacaoEmpEE, CodAlunoDistrito, CodAlunoConcelho, AlunoFreguesia, IDEntidade, NumSegSoc, EscInicia, EscAbono, TemComputador,
                                           TemInternet, HasTrabEstudante, IDEscalaoASE2, HasNEE, IDDespacho50, False, IDAnoFrequencia2, IDAnoFrequencia2, IDCursoParaMisi, False, "", TipoContratoME, False, DataRows.Try(dr, "ReduzTurma", 2),
                                           DataRows.Try(Of Boolean)(dr, ProfDAL.Matricula.Columns.AlunoCEI, False),
                                           EENome, EETipoDocIdent, EENumIdent, EENumDoc,
                                           EEDataNasc, EESexo, EENif, EEMorada, EECP, EECodFreguesia,
                                           EECodConcelho, EECodDistrito, EETelefone, EEMail, AlunoIdent.NFiscal, NumBeneficiarioSS, AlunoIdent.NumUnicoMISI))

                    ' Recording the identity id here is what makes later rows of the same student
                    ' skip at the Contains check.
                    _ListaAlunosIncluidos.Add(AlunoIdent.Pk_IdentAluno)

                End If

            End If

        Next

        ' One entry per distinct student with an identity record; rows without a match in
        ' ListaIdentificacoes add nothing.
        Return ListaFinal
    End Function

    ''' <summary>
    ''' Recurrent-education counterpart of the professional export. The main differences are a
    ''' DISTINCT query with no GROUP BY, ORDER BY or second pass; the caller's CodigoEscola for
    ''' every row; a course-code default of 19; and no clamping of the allowance band.
    ''' </summary>
    Public Function DaListaAlunosParaExportacaoMISI_Recorrente(ByVal IDEscola As Integer, ByVal CodigoEscola As String, ByVal AnoLectivo As Integer, ByVal DataMaxima As String, ByVal ListaIdentificacoes As List(Of IdentAluno), ByVal ListaCP As List(Of T_Codigos_Postai)) As List(Of DTODadosAlunoMISI)

        Dim ListaFinal As New List(Of DTODadosAlunoMISI)
        Dim UtilSrv = New UtilService
        Dim _ListaAlunosIncluidos As New List(Of Integer)
        ' Contracts here come from the generic TipoContratoME_Misi table and are matched on its
        ' Pk_TipoContratoME.
        Dim ListaContratos As List(Of TipoContratoME_Misi) = New TipoContratoME_MisiCollection().Load().GetList()

        CarregaListasGenericas()

        Dim DataInicioPeriodo As New Date(AnoLectivo, 6, 1)

        ' DISTINCT on the first column collapses duplicate rows from the joins, doing here what
        ' GROUP BY does in the professional query.
        Dim SQLString As String = RecDAL.DB.Select("distinct " & RecDAL.Turma.Columns.Pk_Turma & " AS IDTurma",
                            RecDAL.Tables.Turma & "." & RecDAL.Turma.Columns.Designacao & " AS NomeTurma",
                            RecDAL.Matricula.Columns.Pk_Matricula & " AS IDMatricula",
                            RecDAL.Matricula.Columns.Fk_Aluno & " AS IDAluno",
                            RecDAL.EncarregadoEducacao.Columns.Tipo & " AS TipoEE",
                            RecDAL.EncarregadoEducacao.Columns.Fk_Nacionalidade & " AS NacionalidadeEE",
                            RecDAL.EncarregadoEducacao.Columns.Fk_Naturalidade & " AS NaturalidadeEE",
                            RecDAL.EncarregadoEducacao.Columns.Fk_FormacaoProfissional & " AS FormacaoEE",
                            RecDAL.EncarregadoEducacao.Columns.Fk_Profissao & " AS ProfissaoEE",
                            RecDAL.EncarregadoEducacao.Columns.Fk_SituacaoEmprego & " AS SituacaoEE",
                            RecDAL.EncarregadoEducacao.NomeColumn.QualifiedName,
                            RecDAL.EncarregadoEducacao.Columns.IdTipoDoc,
                            RecDAL.EncarregadoEducacao.Columns.DocIdent,
                            RecDAL.EncarregadoEducacao.Columns.DataNascimento,
                            RecDAL.EncarregadoEducacao.Columns.Sexo,
                            RecDAL.EncarregadoEducacao.Columns.Nif,
                            RecDAL.EncarregadoEducacao.Columns.Residencia,
                            RecDAL.EncarregadoEducacao.Columns.Fk_CodigoPostal,
                            RecDAL.EncarregadoEducacao.Columns.Fk_Freguesia,
                            RecDAL.EncarregadoEducacao.Columns.Fk_Concelho,
                            RecDAL.EncarregadoEducacao.Columns.Fk_Distrito,
                            RecDAL.EncarregadoEducacao.Columns.Telefone,
                            RecDAL.EncarregadoEducacao.Columns.Email,
                            RecDAL.Matricula.Columns.EscalaoEIniciativas & " AS EscalaoEIniciativas",
                            RecDAL.Matricula.Columns.EscalaoAbonoFamilia & " AS EscalaoAbonoFamilia",
                            RecDAL.Matricula.Columns.TemComputador & " AS TemComputador",
                            RecDAL.Matricula.Columns.TemInternet & " AS TemInternet",
                            RecDAL.Matricula.Columns.TrabalhadorEstudante & " AS TrabEstudante",
                            RecDAL.Matricula.Columns.EscalaoAse & " AS EscalaoAse",
                            RecDAL.Matricula.Columns.Despacho50_2005 & " AS Despacho50",
                            RecDAL.Matricula.Columns.AlunoComNEE & " AS NEE",
                            RecDAL.Turma.Columns.Fk_Ano & " AS IDAno",
                            RecDAL.Curso.Columns.Cod_Me & " AS CodCursoME",
                            RecDAL.Matricula.Columns.Fk_ContratoME & " AS IDContratoME",
                            RecDAL.Matricula.Columns.ReduzTurma & " AS ReduzTurma").From(RecDAL.Turma.Schema) _
                            .InnerJoin(RecDAL.OfertaCurricular.Fk_TurmaColumn, RecDAL.Turma.Pk_TurmaColumn) _
                            .InnerJoin(RecDAL.MatrizCurricular.Pk_MatrizCurricularColumn, RecDAL.OfertaCurricular.Fk_MatrizCurricularColumn) _
                            .InnerJoin(RecDAL.Curso.Pk_CursoColumn, RecDAL.MatrizCurricular.Fk_CursoColumn) _
                            .InnerJoin(RecDAL.OfertaTurno.Fk_OfertaCurricularColumn, RecDAL.OfertaCurricular.Pk_OfertaCurricularColumn) _
                            .InnerJoin(RecDAL.LinhaMatricula.Fk_OfertaTurnoColumn, RecDAL.OfertaTurno.Pk_OfertaTurnoColumn) _
                            .InnerJoin(RecDAL.Matricula.Pk_MatriculaColumn, RecDAL.LinhaMatricula.Fk_MatriculaColumn) _
                            .LeftOuterJoin(RecDAL.EncarregadoEducacao.Pk_EncarregadoEducacaoColumn, RecDAL.Matricula.EncarregadoEducacaoColumn) _
                            .BuildSqlStatement()

        ' Excludes enrolment lines in situation 10 and requires export flags on both the class and
        ' the enrolment. There is no active-enrolment condition.
        SQLString = SQLString & "WHERE (" & RecDAL.Tables.OfertaCurricular & "." & RecDAL.OfertaCurricular.Columns.Fk_Escola & " = @IDEscola) " &
                     "AND (" & RecDAL.Turma.Columns.AnoLectivo & " = @AnoLectivo) " &
                     "AND (" & UtilSrv.SQLIsBetweenParam(RecDAL.Matricula.DataMatriculaColumn.QualifiedName, "dataInicioParaFiltro", "DataMaxima") & ") " &
                     "AND (" & RecDAL.Tables.Turma & "." & RecDAL.Turma.Columns.ExportarMISI & " <> 0) " &
                     "AND (" & RecDAL.Tables.LinhaMatricula & "." & RecDAL.LinhaMatricula.Columns.Fk_SituacaoMatricula & " <> 10) " &
                     "AND (" & RecDAL.Tables.Matricula & "." & RecDAL.Matricula.Columns.ExportarAlunoMISI & " <> 0) "

        ' Runs against the connection of the SubSonic provider registered as
        ' "SubSonicProviderInovarRecorrente", with the same parameters as the professional query.
        Dim DT As DataTable = SQL.Q(SubSonic.DataService.GetInstance("SubSonicProviderInovarRecorrente").DefaultConnectionString, SQLString, SQL.Parameter("IDEscola", IDEscola), {SQL.Parameter("AnoLectivo", AnoLectivo), SQL.Parameter("dataInicioParaFiltro", DataInicioPeriodo.Date), SQL.Parameter("DataMaxima", UtilService.CDateMinha(DataMaxima).Date)})

        Dim Servico = New Service1920()

        Dim ListaCPd As List(Of Integer) = DataTables.Distinct(DT, RecDAL.EncarregadoEducacao.Columns.Fk_CodigoPostal)

        Dim ListaCodPostais As List(Of T_Codigos_Postai) = New T_Codigos_PostaiCollection() _
                     .Where(T_Codigos_Postai.Columns.Id, SubSonic.Comparison.In, ListaCPd) _
                     .Load().GetList()

        ' Rows come in database order, so a student with several qualifying enrolments is exported
        ' with whichever row arrives first.
        For Each dr As DataRow In DT.Rows

            Dim AlunoIdent As IdentAluno = Nothing
            Dim IDAluno As Integer = CInt(dr("IDAluno"))

            If IDAluno <> 0 Then
                AlunoIdent = ListaIdentificacoes.Find(Function(V) V.Pk_IdentAluno = IDAluno)
            End If

            ' Tipo EE
            Dim TipoEE = 0
            Dim NaturalidadeEE As String = ""
            Dim NacionalidadeEE As String = ""
            Dim IDFormacaoEE As Integer = 0
            Dim CodigoProfissaoEE As String = ""
            Dim SituacaoEmpEE As Integer = 0
            Dim NumDocIdent As String = ""
            Dim IDTipoDocIdent As Integer = 0
            Dim DataNasc As String = ""
            Dim NacionCD As String = ""
            Dim NaturalidadeCD As String = ""
            Dim ResidenciaCP As String = ""
            Dim Telefone As String = ""
            Dim FamParNEE As Boolean = False
            Dim FamParNENac As String = ""
            Dim FamParNENatural As String = ""
            Dim FamParNEETel As Integer = 0
            Dim FamParNEEProfissao As String = ""
            Dim FamParNEESitEmp As Integer = 0
            Dim HasFamParNEE As Boolean = False
            Dim FamParMaeNENac As String = ""
            Dim FamParMaNEENatural As String = ""
            Dim FamParMaNEEFormProf As Integer = 0
            Dim FamParMaNEEProf As String = ""
            Dim FamParMaNEESitEmp As Integer = 0

            Dim EENome As String = ""
            Dim EETipoDocIdent As String = ""
            Dim EENumDoc As String = ""
            Dim EENumIdent As String = ""
            Dim EEDataNasc As Date = Nothing
            Dim EESexo As String = ""
            Dim EETelefone As String = ""
            Dim EEMail As String = ""
            Dim EENif As String = ""
            Dim EECP As String = ""
            Dim EECodFreguesia As String = ""
            Dim EECodConcelho As String = ""
            Dim EECodDistrito As String = ""
            Dim EEMorada As String = ""

            'Dados do EE
            If Not AlunoIdent Is Nothing Then

                ' Same once-per-student rule as the professional export, using this method's own
                ' list.
                If Not _ListaAlunosIncluidos.Contains(AlunoIdent.Pk_IdentAluno) Then

                    ' The guardian block follows the same rules as the professional export,
                    ' reading the recurrent columns, including IdTipoDoc as the document type.
                    If dr("TipoEE") Is DBNull.Value Then
                        TipoEE = 0
                    Else
                        TipoEE = New Parentesco_Misi(CInt(dr("TipoEE"))).CodPar
                        NaturalidadeEE = DaAbreviaturaPaisNaturalidadeNacionalidade(DataRows.Try(dr, "NaturalidadeEE", 0), _ListaNacionalidade)
                        NacionalidadeEE = DaAbreviaturaPaisNaturalidadeNacionalidade(DataRows.Try(dr, "NacionalidadeEE", 0), _ListaNacionalidade)

                        IDFormacaoEE = DaCodigoFormacaoAcademica(DataRows.Try(dr, "FormacaoEE", 0), _ListaFormacaoAcademica)
                        CodigoProfissaoEE = DaCodigoProfissao(DataRows.Try(dr, "ProfissaoEE", 0), _ListaProfissao)
                        SituacaoEmpEE = DaCodigoSituacaoEmprego(DataRows.Try(dr, "SituacaoEE", 0), _ListaSitEmprego)

                        EENome = DataRows.Try(dr, RecDAL.EncarregadoEducacao.Columns.Nome)
                        EETipoDocIdent = DataRows.Try(dr, RecDAL.EncarregadoEducacao.Columns.IdTipoDoc, 0)
                        If EETipoDocIdent = 1 Then
                            EENumDoc = DataRows.Try(dr, RecDAL.EncarregadoEducacao.Columns.DocIdent)
                            EENumIdent = Servico.DaDigitoBI(EENumDoc)
                        ElseIf EETipoDocIdent = 5 Then
                            Dim ct As List(Of String) = Servico.DaControloCC(DataRows.Try(dr, RecDAL.EncarregadoEducacao.Columns.DocIdent))
                            EENumIdent = ct.First
                            EENumDoc = ct.Last
                        Else
                            EENumDoc = DataRows.Try(dr, RecDAL.EncarregadoEducacao.Columns.DocIdent)
                        End If
                        EEDataNasc = Dates.To_ddmmyyyy_ZeroPadded(DataRows.Try(Of Date)(dr, RecDAL.EncarregadoEducacao.Columns.DataNascimento, New Date(1900, 1, 1)))
                        EESexo = DataRows.Try(dr, RecDAL.EncarregadoEducacao.Columns.Sexo)
                        EENif = DataRows.Try(dr, RecDAL.EncarregadoEducacao.Columns.Nif)
                        EEMorada = DataRows.Try(dr, RecDAL.EncarregadoEducacao.Columns.Residencia)
                        Dim IDCP As Integer = DataRows.Try(dr, RecDAL.EncarregadoEducacao.Columns.Fk_CodigoPostal, 0)
                        EECP = Servico.GetFullCP(IDCP, ListaCodPostais)
                        Dim FreguesiaResidencia As Integer = DataRows.Try(dr, RecDAL.EncarregadoEducacao.Columns.Fk_Freguesia, 0)
                        Dim tup = Servico.GetDistritoConcelhoFreguesia(FreguesiaResidencia, Me._ListaFreguesias)
                        EECodFreguesia = tup.Item1
                        EECodConcelho = tup.Item2
                        EECodDistrito = tup.Item3

                        If EECodDistrito = "" Then EECodDistrito = Servico.GetDistrito(DataRows.Try(dr, RecDAL.EncarregadoEducacao.Columns.Fk_Distrito, 0), _ListaDistritos)
                        If EECodConcelho = "" Then EECodConcelho = Servico.GetConcelho(DataRows.Try(dr, RecDAL.EncarregadoEducacao.Columns.Fk_Concelho, 0), _ListaConcelhos)

                        EETelefone = DataRows.Try(dr, RecDAL.EncarregadoEducacao.Columns.Telefone)
                        EEMail = DataRows.Try(dr, RecDAL.EncarregadoEducacao.Columns.Email)

                    End If

                    '--- ID
                    If AlunoIdent.Id_TipoDocIdentHasValue Then
                        IDTipoDocIdent = AlunoIdent.Id_TipoDocIdent
                        NumDocIdent = AlunoIdent.OutroDocIdent
                    End If

                    '-- Data
                    If AlunoIdent.NascimentoHasValue Then
                        DataNasc = Dates.To_ddmmyyyy_ZeroPadded(AlunoIdent.Nascimento)
                    End If

                    If AlunoIdent.Id_NacionalidadeHasValue Then
                        NacionCD = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade, _ListaNacionalidade)
                    End If

                    If AlunoIdent.Id_NaturalidadePaisHasValue Then
                        NaturalidadeCD = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_NaturalidadePais, _ListaNacionalidade)
                    End If

                    If AlunoIdent.Id_Codigo_PostalHasValue Then
                        If Not AlunoIdent.Id_Codigo_Postal = 0 Then
                            Dim cp = ListaCP.Find(Function(V) V.Id = AlunoIdent.Id_Codigo_Postal)
                            If Not cp Is Nothing Then
                                ResidenciaCP = cp.Codigo & "-" & cp.CP3 & " " & cp.Localidade
                            End If
                        End If
                    End If

                    If Not Trim(AlunoIdent.Telemovel) = "" Then
                        Telefone = AlunoIdent.Telemovel
                    ElseIf Not Trim(AlunoIdent.TELEFONE1) = "" Then
                        Telefone = AlunoIdent.TELEFONE1
                    End If

                    'Pai
                    If Not AlunoIdent.Falecido_PaiHasValue Then
                        ' As in the professional export, a missing flag is written back into the
                        ' caller's IdentAluno as False.
                        AlunoIdent.Falecido_Pai = False
                    End If
                    If Not AlunoIdent.Falecido_Pai Then
                        FamParNEE = True
                        If AlunoIdent.Id_Nacionalidade_PaiHasValue Then
                            FamParNENac = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade_Pai, _ListaNacionalidade)
                        End If
                        If AlunoIdent.Id_Naturalidade_PaiHasValue Then
                            FamParNENatural = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Naturalidade_Pai, _ListaNacionalidade)
                        End If
                        If AlunoIdent.Codigo_Nivel_PaiHasValue Then
                            FamParNEETel = DaCodigoFormacaoAcademica(AlunoIdent.Codigo_Nivel_Pai, _ListaFormacaoAcademica)
                        End If
                        If AlunoIdent.Codigo_Socio_PaiHasValue Then
                            FamParNEEProfissao = DaCodigoProfissao(AlunoIdent.Codigo_Socio_Pai, _ListaProfissao)
                        End If
                        If AlunoIdent.Id_SituacaoEmp_PaiHasValue Then
                            FamParNEESitEmp = DaCodigoSituacaoEmprego(AlunoIdent.Id_SituacaoEmp_Pai, _ListaSitEmprego)
                        End If

                        If String.IsNullOrEmpty(FamParNENac) OrElse String.IsNullOrEmpty(FamParNENatural) Then
                            FamParNEE = False
                        End If
                    End If

                    'Mae
                    If Not AlunoIdent.Falecido_MaeHasValue Then
                        AlunoIdent.Falecido_Mae = False
                    End If
                    If Not AlunoIdent.Falecido_Mae Then
                        HasFamParNEE = True
                        If AlunoIdent.Id_Nacionalidade_MaeHasValue Then
                            FamParMaeNENac = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade_Mae, _ListaNacionalidade)
                        End If
                        If AlunoIdent.Id_Naturalidade_MaeHasValue Then
                            FamParMaNEENatural = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Naturalidade_Mae, _ListaNacionalidade)
                        End If
                        If AlunoIdent.Codigo_Nivel_MaeHasValue Then
                            FamParMaNEEFormProf = DaCodigoFormacaoAcademica(AlunoIdent.Codigo_Nivel_Mae, _ListaFormacaoAcademica)
                        End If
                        If AlunoIdent.Codigo_Socio_MaeHasValue Then
                            FamParMaNEEProf = DaCodigoProfissao(AlunoIdent.Codigo_Socio_Mae, _ListaProfissao)
                        End If
                        If AlunoIdent.Id_SituacaoEmp_MaeHasValue Then
                            FamParMaNEESitEmp = DaCodigoSituacaoEmprego(AlunoIdent.Id_SituacaoEmp_Mae, _ListaSitEmprego)
                        End If
                        If String.IsNullOrEmpty(FamParMaeNENac) OrElse String.IsNullOrEmpty(FamParMaNEENatural) Then
                            HasFamParNEE = False
                        End If
                    End If

                    Dim AlunoFreguesia As String = "0"
                    Dim CodAlunoConcelho As String = "0"
                    Dim CodAlunoDistrito As String = "0"

                    If AlunoIdent.Id_Freguesia_ResidenciaHasValue Then
                        AlunoFreguesia = UtilSrv.DaCodFreguesia(AlunoIdent.Id_Freguesia_Residencia, _ListaFreguesias)
                        CodAlunoConcelho = Mid(AlunoFreguesia, 1, 4)
                        CodAlunoDistrito = Mid(AlunoFreguesia, 1, 2)
                    End If

                    Dim IDEntidade As Integer = 0
                    Dim NumSegSoc As String = ""
                    Dim EscInicia As Integer = 0
                    Dim EscAbono As Integer = 0
                    Dim TemComputador As Boolean = False
                    Dim TemInternet As Boolean = False

                    If AlunoIdent.SubsidioEntidadeHasValue Then
                        IDEntidade = AlunoIdent.SubsidioEntidade
                    End If
                    NumSegSoc = AlunoIdent.SubsidioNumero

                    ' Dados Economicos
                    If Not dr("EscalaoEIniciativas") Is DBNull.Value Then
                        ' Unlike the professional export the value is not trimmed, so " A" or "A "
                        ' fails to match and leaves 0.
                        Select Case CStr(dr("EscalaoEIniciativas"))
                            Case "A"
                                EscInicia = 2
                            Case "B"
                                EscInicia = 1
                            Case "C"
                                EscInicia = 3
                        End Select
                    End If

                    If Not dr("EscalaoAbonoFamilia") Is DBNull.Value Then
                        ' Passed on as read, without the 0–3 limiting the professional export
                        ' applies.
                        EscAbono = dr("EscalaoAbonoFamilia")
                    End If
                    If Not dr("TemComputador") Is DBNull.Value Then
                        TemComputador = CBool(dr("TemComputador"))
                    End If
                    If Not dr("TemInternet") Is DBNull.Value Then
                        TemInternet = CBool(dr("TemInternet"))
                    End If

                    'Devem vir das informacoes "Fixas"
                    Dim HasTrabEstudante As Boolean = False
                    Dim HasNEE As Boolean = False
                    Dim IDEscalaoASE2 As Integer = 0
                    Dim IDDespacho50 As Integer = 0
                    Dim IDAnoFrequencia2 As Integer = 0
                    ' 19 is exported when CodCursoME is null; the reset below also covers a stored
                    ' 0.
                    Dim IDCursoParaMisi As Integer = 19
                    Dim CodigoTurmaParaMISI As String = ""

                    If Not dr("TrabEstudante") Is DBNull.Value Then
                        HasTrabEstudante = CBool(dr("TrabEstudante"))
                    End If
                    If Not dr("NEE") Is DBNull.Value Then
                        HasNEE = CBool(dr("NEE"))
                    End If

                    Dim nomeEscalaoAse = ""

                    If Not dr("EscalaoAse") Is DBNull.Value Then

                        nomeEscalaoAse = dr("EscalaoAse")

                        If Trim(UCase(nomeEscalaoAse)).EndsWith("A") Then
                            IDEscalaoASE2 = 2
                        End If

                        If Trim(UCase(nomeEscalaoAse)).EndsWith("B") Then
                            IDEscalaoASE2 = 1
                        End If

                        If Trim(UCase(nomeEscalaoAse)).EndsWith("C") AndAlso AnoLectivo > 2019 Then
                            IDEscalaoASE2 = 3
                        End If
                    End If

                    If Not dr("Despacho50") Is DBNull.Value Then
                        IDDespacho50 = CInt(dr("Despacho50"))
                    End If

                    If Not AlunoIdent.Codigo_DeficienciaHasValue = Nothing Then
                        ' A non-zero deficiency code sets HasNEE True even when the enrolment's
                        ' NEE column is false or null.
                        If Not AlunoIdent.Codigo_Deficiencia = 0 Then
                            HasNEE = True
                        End If
                    End If

                    If Not dr("IDAno") Is DBNull.Value Then
                        IDAnoFrequencia2 = CInt(dr("IDAno"))
                    End If

                    If Not dr("CodCursoME") Is DBNull.Value Then
                        IDCursoParaMisi = CInt(dr("CodCursoME"))
                    End If

                    ' Only Recorrente is True, so the code comes from the recurrent dictionary,
                    ' for example "RecSecTec_11_<class name>".
                    CodigoTurmaParaMISI = ConstroiCodigoTurmaParaMISI(AnoLectivo, CInt(dr("IDTurma")), False, False, True)

                    Dim TipoContratoME As Integer = 6
                    Dim IDContratoME As Integer = 0
                    If Not dr("IDContratoME") Is DBNull.Value Then
                        IDContratoME = dr("IDContratoME")
                    End If
                    If IDContratoME <> 0 Then
                        Dim C As TipoContratoME_Misi = ListaContratos.Find(Function(V) V.Pk_TipoContratoME = IDContratoME)
                        If Not C Is Nothing Then
                            TipoContratoME = C.CodME
                        End If
                    End If

                    ' A stored 0 becomes 19 as well: null gives 19, 0 gives 19, and 45 stays 45.
                    If IDCursoParaMisi = 0 Then IDCursoParaMisi = 19

                    Dim NumBeneficiarioSS As String = "999999999"
                    If Lists.IsIn(AlunoIdent.Id_Servico_Social, {1, 2, 3, 4, 5}) AndAlso IsNumeric(AlunoIdent.N_Benef) AndAlso AlunoIdent.N_Benef.Length = 9 Then
                        NumBeneficiarioSS = Left(AlunoIdent.N_Benef, 9)
                    End If

                    ' Every record carries the caller's CodigoEscola, and the CEI slot is always
                    ' False for this source.
                    ListaFinal.Add(New DTODadosAlunoMISI(CInt(dr("IDAluno")), CInt(dr("IDMatricula")), CInt(dr("IDTurma")), CodigoTurmaParaMISI, CodigoEscola,
                                   AlunoIdent.Nome, AlunoIdent.NumeroProcesso, NumDocIdent, IDTipoDocIdent, DataNasc, Trim(NacionCD), Trim(NaturalidadeCD), AlunoIdent.Sexo, Replace(AlunoIdent.Residencia, ControlChars.CrLf, " "), ResidenciaCP, Telefone, AlunoIdent.Email, FamParNEE, Trim(FamParNENatural), Trim(FamParNENac), FamParNEETel, FamParNEEProfissao,
                                   FamParNEESitEmp, HasFamParNEE, Trim(FamParMaNEENatural), Trim(FamParMaeNENac), FamParMaNEEFormProf, FamParMaNEEProf, FamParMaNEESitEmp, TipoEE, Trim(NaturalidadeEE), Trim(NacionalidadeEE), IDFormacaoEE,
                                   CodigoProfissaoEE, SituacaoEmpEE, CodAlunoDistrito, CodAlunoConcelho, AlunoFreguesia, IDEntidade, NumSegSoc, EscInicia, EscAbono, TemComputador,
                                   TemInternet, HasTrabEstudante, IDEscalaoASE2, HasNEE, IDDespacho50, False, IDAnoFrequencia2, IDAnoFrequencia2, IDCursoParaMisi, False, "", TipoContratoME, False, DataRows.Try(dr, "ReduzTurma", 2), False,
                                   EENome, EETipoDocIdent, EENumIdent, EENumDoc,
                                   EEDataNasc, EESexo, EENif, EEMorada, EECP, EECodFreguesia,
                                   EECodConcelho, EECodDistrito, EETelefone, EEMail, AlunoIdent.NFiscal, NumBeneficiarioSS, AlunoIdent.NumUnicoMISI))

                    _ListaAlunosIncluidos.Add(AlunoIdent.Pk_IdentAluno)

                End If

            End If

        Next


        Return ListaFinal
    End Function

    Public Function DaListaAlunosParaExportacaoMISI_EFA(ByVal anoLectivo As Integer, ByVal DataInicioAnoLectivo As Date, ByVal DataInicioPeriodo As Date, ByVal DataFimPeriodo As Date, ByVal ListaIDTurmas As Dictionary(Of Integer, Integer), ListaIdentificacoes As List(Of IdentAluno), ByVal ListaCP As List(Of T_Codigos_Postai), ByVal _ListaEE As List(Of EncarregadoEducacao)) As List(Of DTODadosAlunoMISI)

        Dim ListaFinal As New List(Of DTODadosAlunoMISI)

        Return ListaFinal

    End Function

    ''' <summary>
    ''' Exports DecLei357 enrolments from the basic-education database for a year, up to DataMaxima.
    ''' Each identity is loaded by id rather than taken from a caller list. There is no guardian
    ''' table: the guardian fields are copied from the student's own identity, and the guardian
    ''' kinship, formation, profession and employment codes are fixed.
    ''' </summary>
    Public Function DaListaAlunosParaExportacaoMISI_DecLei357(ByVal AnoLectivo As Integer, ByVal DataMaxima As String) As List(Of DTODadosAlunoMISI)
        Dim ListaFinal As New List(Of DTODadosAlunoMISI)
        Dim UtilSrv = New UtilService
        Dim ContainsProblema As New List(Of String)

        CarregaListasGenericas()

        Dim Servico = New Service1920()

        ' Selects every column of MatriculaDecLei357, so the loop can read FK_Aluno,
        ' Pk_MatriculaDecLei357, FK_Modalidade and CodigoEscola by their column names.
        Dim sqlString As String = BasicoDAL.DB.Select().From(BasicoDAL.MatriculaDecLei357.Schema).BuildSqlStatement()
        sqlString &= "WHERE (" & BasicoDAL.MatriculaDecLei357.Columns.AnoLectivo & " = @AnoLectivo) " &
                        "AND (" & BasicoDAL.MatriculaDecLei357.Columns.ExportarMISI & " <> 0 ) "
        ' Only an upper bound on the enrolment date is applied, with no 1 June start as in the
        ' other exports. Any earlier enrolment of the year therefore qualifies.
        sqlString &= "AND (" & UtilSrv.SQLDateLessOrEqual(BasicoDAL.MatriculaDecLei357.DataMatriculaColumn.QualifiedName, "@DataMaxima") & ") "
        Dim dtSQL As DataTable = SQL.Q(InovarDal.SubSonicHelper.ConnString.SubsonicProviderHelpers.Basico, sqlString, SQL.Parameter("AnoLectivo", AnoLectivo), {SQL.Parameter("DataMaxima", UtilService.CDateMinha(DataMaxima).Date)})

        For Each dr As DataRow In dtSQL.Rows
            ' No dedupe list is kept here, so a student with two qualifying rows yields two
            ' records.
            Dim IDAluno As Integer = dr("FK_Aluno")
            ' When no identity row exists the object stays new, and the check below skips the
            ' enrolment.
            Dim AlunoIdent As New IdentAluno(IDAluno)

            ' These four guardian codes are never reassigned, so every record carries 9, 7, "9998"
            ' and 8. "9998" is also what DaCodigoProfissao returns on a miss.
            Dim TipoEE As Integer = 9
            Dim NaturalidadeEE As String = ""
            Dim NacionalidadeEE As String = ""
            Dim IDFormacaoEE As Integer = 7
            Dim CodigoProfissaoEE As String = "9998"
            Dim SituacaoEmpEE As Integer = 8
            Dim NumDocIdent As String = ""
            Dim IDTipoDocIdent As Integer = 0
            Dim DataNasc As String = ""
            Dim NacionCD As String = ""
            Dim NaturalidadeCD As String = ""
            Dim ResidenciaCP As String = ""
            Dim Telefone As String = ""
            Dim FamParNEE As Boolean = False
            Dim FamParNENac As String = ""
            Dim FamParNENatural As String = ""
            Dim FamParNEETel As Integer = 0
            Dim FamParNEEProfissao As String = ""
            Dim FamParNEESitEmp As Integer = 0
            Dim HasFamParNEE As Boolean = False
            Dim FamParMaeNENac As String = ""
            Dim FamParMaNEENatural As String = ""
            Dim FamParMaNEEFormProf As Integer = 0
            Dim FamParMaNEEProf As String = ""
            Dim FamParMaNEESitEmp As Integer = 0
            Dim Morada As String = ""

            Dim EENome As String = ""
            Dim EETipoDocIdent As String = ""
            Dim EENumIdent As String = ""
            Dim EENumDoc As String = ""
            Dim EEDataNasc As Date
            Dim EESexo As String = ""
            Dim EENif As String = ""
            Dim EEMorada As String = ""
            Dim EECP As String = ""
            Dim EECodFreguesia As String = ""
            Dim EECodConcelho As String = ""
            Dim EECodDistrito As String = ""
            Dim EETelefone As String = ""
            Dim EEMail As String = ""

            ' The school code comes from each enrolment row, and the class code below is built
            ' from it.
            Dim CodigoEscolaMISI As String = DataRows.Try(dr, BasicoDAL.MatriculaDecLei357.Columns.CodigoEscola)

            If Not AlunoIdent Is Nothing AndAlso Not AlunoIdent.IsNew Then

                If AlunoIdent.Id_TipoDocIdentHasValue Then
                    IDTipoDocIdent = AlunoIdent.Id_TipoDocIdent
                    NumDocIdent = AlunoIdent.OutroDocIdent
                End If

                '-- Data
                If AlunoIdent.NascimentoHasValue Then
                    DataNasc = Dates.To_ddmmyyyy_ZeroPadded(AlunoIdent.Nascimento)
                End If

                If AlunoIdent.Id_NacionalidadeHasValue Then
                    NacionCD = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade, _ListaNacionalidade)
                End If

                If AlunoIdent.Id_NaturalidadePaisHasValue Then
                    NaturalidadeCD = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_NaturalidadePais, _ListaNacionalidade)
                End If

                If AlunoIdent.Id_Codigo_PostalHasValue Then
                    If Not AlunoIdent.Id_Codigo_Postal = 0 Then
                        ' Loads the postal-code record by id; IsNew means no row was found, and
                        ' then ResidenciaCP stays "".
                        Dim cp As New T_Codigos_Postai(AlunoIdent.Id_Codigo_Postal)
                        If Not cp.IsNew Then
                            ResidenciaCP = cp.Codigo & "-" & cp.CP3 & " " & cp.Localidade
                        End If
                    End If
                End If

                ' Guardian country codes mirror the student's own, since the student is exported
                ' as their own guardian.
                NacionalidadeEE = NacionCD
                NaturalidadeEE = NaturalidadeCD

                EENome = AlunoIdent.Nome
                ' The same document-type split as the guardian blocks elsewhere, applied to the
                ' student's OutroDocIdent.
                EETipoDocIdent = AlunoIdent.Id_TipoDocIdent
                If EETipoDocIdent = 1 Then
                    EENumDoc = AlunoIdent.OutroDocIdent
                    EENumIdent = Servico.DaDigitoBI(EENumDoc)
                ElseIf EETipoDocIdent = 5 Then
                    Dim ct As List(Of String) = Servico.DaControloCC(AlunoIdent.OutroDocIdent)
                    EENumIdent = ct.First
                    EENumDoc = ct.Last
                Else
                    EENumDoc = AlunoIdent.OutroDocIdent
                End If
                ' Formats Nascimento without checking NascimentoHasValue, unlike DataNasc above.
                EEDataNasc = Dates.To_ddmmyyyy_ZeroPadded(AlunoIdent.Nascimento)
                EESexo = AlunoIdent.Sexo
                EENif = AlunoIdent.NFiscal
                EEMorada = AlunoIdent.Residencia
                Dim cpaux As New T_Codigos_Postai(AlunoIdent.Id_Codigo_Postal)
                ' A one-element list holding the record loaded by id is enough for GetFullCP to
                ' find the code.
                EECP = Servico.GetFullCP(AlunoIdent.Id_Codigo_Postal, {cpaux}.ToList())
                Dim FreguesiaResidencia As Integer = AlunoIdent.Id_Freguesia_Residencia
                Dim tup = Servico.GetDistritoConcelhoFreguesia(FreguesiaResidencia, Me._ListaFreguesias)
                EECodFreguesia = tup.Item1
                EECodConcelho = tup.Item2
                EECodDistrito = tup.Item3

                ' The guardian phone is always TELEFONE1, while the student's Telefone below
                ' prefers Telemovel.
                EETelefone = AlunoIdent.TELEFONE1
                EEMail = AlunoIdent.Email

                If Not Trim(AlunoIdent.Telemovel) = "" Then
                    Telefone = AlunoIdent.Telemovel
                ElseIf Not Trim(AlunoIdent.TELEFONE1) = "" Then
                    Telefone = AlunoIdent.TELEFONE1
                End If

                'Pai
                If AlunoIdent.Falecido_PaiHasValue AndAlso Not AlunoIdent.Falecido_Pai Then
                    ' Reached only when the deceased flag is recorded and false. A missing flag
                    ' here leaves the father out, whereas the other exports treat a missing flag
                    ' as alive.
                    FamParNEE = True
                    If AlunoIdent.Id_Nacionalidade_PaiHasValue Then
                        FamParNENac = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade_Pai, _ListaNacionalidade)
                    End If
                    If AlunoIdent.Id_Naturalidade_PaiHasValue Then
                        FamParNENatural = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Naturalidade_Pai, _ListaNacionalidade)
                    End If
                    If AlunoIdent.Codigo_Nivel_PaiHasValue Then
                        FamParNEETel = DaCodigoFormacaoAcademica(AlunoIdent.Codigo_Nivel_Pai, _ListaFormacaoAcademica)
                    End If
                    If AlunoIdent.Codigo_Socio_PaiHasValue Then
                        FamParNEEProfissao = DaCodigoProfissao(AlunoIdent.Codigo_Socio_Pai, _ListaProfissao)
                    End If
                    If AlunoIdent.Id_SituacaoEmp_PaiHasValue Then
                        FamParNEESitEmp = DaCodigoSituacaoEmprego(AlunoIdent.Id_SituacaoEmp_Pai, _ListaSitEmprego)
                    End If
                    If String.IsNullOrEmpty(FamParNENac) OrElse String.IsNullOrEmpty(FamParNENatural) Then
                        FamParNEE = False
                    End If
                End If

                'Mae
                If AlunoIdent.Falecido_MaeHasValue AndAlso Not AlunoIdent.Falecido_Mae Then

                    ' Same as the father: the mother counts only with a recorded, false deceased
                    ' flag and both country abbreviations.
                    HasFamParNEE = True
                    If AlunoIdent.Id_Nacionalidade_MaeHasValue Then
                        FamParMaeNENac = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade_Mae, _ListaNacionalidade)
                    End If
                    If AlunoIdent.Id_Naturalidade_MaeHasValue Then
                        FamParMaNEENatural = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Naturalidade_Mae, _ListaNacionalidade)
                    End If
                    If AlunoIdent.Codigo_Nivel_MaeHasValue Then
                        FamParMaNEEFormProf = DaCodigoFormacaoAcademica(AlunoIdent.Codigo_Nivel_Mae, _ListaFormacaoAcademica)
                    End If
                    If AlunoIdent.Codigo_Socio_MaeHasValue Then
                        FamParMaNEEProf = DaCodigoProfissao(AlunoIdent.Codigo_Socio_Mae, _ListaProfissao)
                    End If
                    If AlunoIdent.Id_SituacaoEmp_MaeHasValue Then
                        FamParMaNEESitEmp = DaCodigoSituacaoEmprego(AlunoIdent.Id_SituacaoEmp_Mae, _ListaSitEmprego)
                    End If
                    If String.IsNullOrEmpty(FamParMaeNENac) OrElse String.IsNullOrEmpty(FamParMaNEENatural) Then
                        HasFamParNEE = False
                    End If
                End If

                Dim AlunoFreguesia As String = "0"
                Dim CodAlunoConcelho As String = "0"
                Dim CodAlunoDistrito As String = "0"

                If AlunoIdent.Id_Freguesia_ResidenciaHasValue Then
                    AlunoFreguesia = UtilSrv.DaCodFreguesia(AlunoIdent.Id_Freguesia_Residencia, _ListaFreguesias)
                    CodAlunoConcelho = Mid(AlunoFreguesia, 1, 4)
                    CodAlunoDistrito = Mid(AlunoFreguesia, 1, 2)
                End If

                Dim IDEntidade As Integer = 0
                Dim NumSegSoc As String = ""
                Dim EscInicia As Integer = 0
                Dim EscAbono As Integer = 0
                Dim TemComputador As Boolean = False
                Dim TemInternet As Boolean = False
                Dim HasEscalaoDespacho50 As Boolean = False

                If AlunoIdent.SubsidioEntidadeHasValue Then
                    IDEntidade = AlunoIdent.SubsidioEntidade
                End If
                NumSegSoc = AlunoIdent.SubsidioNumero

                Dim HasTrabEstudante As Boolean = False
                Dim NEE As Boolean = False
                Dim IDEscalaoASE As Integer = 0
                Dim IDDespacho50 As Integer = 0
                Dim IDAnoFreq As Integer = 0
                Dim IDAnoEquiv As Integer = 0
                Dim ContratoEMFB As Boolean = False
                ' One pseudo-class per school and year; AnoLectivo 2024 with school code "123456"
                ' gives "DL357_2024_123456".
                Dim CodigoTurmaDecLei357 As String = "DL357_" & AnoLectivo & "_" & CodigoEscolaMISI
                ' Same contract default as the other exports; here it is never replaced.
                Dim ContratoID As Integer = 6

                Dim NumBeneficiarioSS As String = "999999999"

                If Lists.IsIn(AlunoIdent.Id_Servico_Social, {1, 2, 3, 4, 5}) AndAlso IsNumeric(AlunoIdent.N_Benef) AndAlso AlunoIdent.N_Benef.Length = 9 Then
                    NumBeneficiarioSS = Left(AlunoIdent.N_Benef, 9)
                End If

                ' The identity id and Pk_MatriculaDecLei357 fill the student and enrolment slots.
                ' FK_Modalidade goes where the other exports pass IDTurma. The course is 0 and
                ' ReduzTurma is fixed at 2.
                ListaFinal.Add(New DTODadosAlunoMISI(AlunoIdent.Pk_IdentAluno, CInt(dr("Pk_MatriculaDecLei357")), CInt(dr("FK_Modalidade")), CodigoTurmaDecLei357, CodigoEscolaMISI, AlunoIdent.Nome, AlunoIdent.NumeroProcesso, NumDocIdent,
                                IDTipoDocIdent, DataNasc, Trim(NacionCD), Trim(NaturalidadeCD),
                                AlunoIdent.Sexo, Replace(AlunoIdent.Residencia, ControlChars.CrLf, " "), ResidenciaCP, Telefone, AlunoIdent.Email, FamParNEE,
                                Trim(FamParNENatural), Trim(FamParNENac), FamParNEETel, FamParNEEProfissao, FamParNEESitEmp, HasFamParNEE,
                                Trim(FamParMaNEENatural), Trim(FamParMaeNENac), FamParMaNEEFormProf, FamParMaNEEProf,
                                FamParMaNEESitEmp, TipoEE, Trim(NaturalidadeEE), Trim(NacionalidadeEE),
                                IDFormacaoEE, CodigoProfissaoEE, SituacaoEmpEE, CodAlunoDistrito, CodAlunoConcelho, AlunoFreguesia, IDEntidade,
                                NumSegSoc, EscInicia, EscAbono, TemComputador, TemInternet, HasTrabEstudante, IDEscalaoASE, NEE,
                                IDDespacho50, HasEscalaoDespacho50, IDAnoFreq, IDAnoEquiv, 0, ContratoEMFB, Morada, ContratoID, False, 2, False,
                                EENome, EETipoDocIdent, EENumIdent, EENumDoc,
                                EEDataNasc, EESexo, EENif, EEMorada, EECP, EECodFreguesia,
                                EECodConcelho, EECodDistrito, EETelefone, EEMail, AlunoIdent.NFiscal, NumBeneficiarioSS, AlunoIdent.NumUnicoMISI))

            End If

        Next

        Return ListaFinal
    End Function

#End Region

#Region "NacionaliadeMISI"

    ''' <summary>
    ''' Returns the Sigla of the nationality record whose MISI key equals ID. Both 0 and an unknown
    ''' id give "". The parent blocks rely on that empty result to clear their flags.
    ''' </summary>
    Public Function DaAbreviaturaPaisNaturalidadeNacionalidade(ByVal ID As Integer, ByVal ListaNacionalidade As List(Of Nacionalidade_Misi)) As String
        ' An Integer used as a condition is true for any non-zero value, so ID 0 skips the search.
        If ID Then
            Dim d As Nacionalidade_Misi = ListaNacionalidade.Find(Function(V) V.Pk_NacionalidadeMISI = ID)
            If Not d Is Nothing Then
                Return d.Sigla
            End If
        End If
        Return ""
    End Function


#End Region

#Region "Codigo Formacao Academica MISI"

    ''' <summary>
    ''' Loads a single record by id and returns its CodFormacao, without the instance lists.
    ''' </summary>
    Public Function DaCodigoFormacaoAcademica(ByVal IDFormacao As Integer) As Integer
        Dim Tabela As New FormacaoAcademica_Misi(IDFormacao)
        Return Tabela.CodFormacao
    End Function

    ''' <summary>
    ''' Searches the supplied list; a miss, including ID 0 when no record has that key, returns 0.
    ''' </summary>
    Public Function DaCodigoFormacaoAcademica(ByVal ID As Integer, ByVal ListaFormacaoAcademica As List(Of FormacaoAcademica_Misi)) As Integer
        Dim d1 As FormacaoAcademica_Misi
        d1 = ListaFormacaoAcademica.Find(Function(V) V.Pk_FormacaoAcademicaMISI = ID)
        If Not d1 Is Nothing Then
            Return d1.CodFormacao
        End If
        Return 0
    End Function

#End Region

#Region "Codigo Profissao MISI"

    ''' <summary>
    ''' Loads a single record by id and returns its CodProf.
    ''' </summary>
    Public Function DaCodigoProfissao(ByVal IDProfissao As Integer) As String
        Dim P As New Profissao_Misi(IDProfissao)
        Return P.CodProf
    End Function

    Public Function DaCodigoProfissao(ByVal ID As Integer, ByVal ListaProfissao As List(Of Profissao_Misi)) As String
        ' Zero skips the search and falls through to the default.
        If ID Then
            Dim D As Profissao_Misi = ListaProfissao.Find(Function(V) V.Pk_ProfissaoMISI = ID)
            If Not D Is Nothing Then
                Return D.CodProf
            End If
        End If
        ' Both a zero id and an unknown id give "9998". A parent with no matching profession is
        ' therefore exported with this code, not an empty string.
        Return "9998"
    End Function

#End Region

#Region "Codigo Situacao Emprego MISI"

    ''' <summary>
    ''' Loads a single record by id and returns its CodSitEmp.
    ''' </summary>
    Public Function DaCodigoSituacaoEmprego(ByVal IDSituacao As Integer) As Integer
        Dim Tabela As New SituacaoEmprego_Misi(IDSituacao)
        Return Tabela.CodSitEmp
    End Function
    Public Function DaCodigoSituacaoEmprego(ByVal ID As Integer, ByVal ListaSitEmprego As List(Of SituacaoEmprego_Misi)) As Integer
        ' Zero or an unknown id gives 0, as in the formation lookup.
        If ID Then
            Dim SE As SituacaoEmprego_Misi = ListaSitEmprego.Find(Function(V) V.Pk_SituacaoEmpregoMISI = ID)
            If Not SE Is Nothing Then
                Return SE.CodSitEmp
            End If
        End If
        Return 0
    End Function


#End Region

    ''' <summary>
    ''' Maps each enrolment id of a year to a situation string "code#date#school#typology", with
    ''' "0###" when nothing applies. The professional branch wins when both program flags are set.
    ''' Only the first row of each enrolment (its lowest situation id) decides the string.
    ''' </summary>
    Public Function DaValoresSituacaoMatriculaTodosAlunos(ByVal AnoLectivo As Integer, ByVal DataMaxima As String, ByVal ProgramaProfissional As Boolean, ByVal ProgramaRecorrente As Boolean, ByVal Secundario As Boolean) As Dictionary(Of Integer, String)
        Dim ret As New Dictionary(Of Integer, String)

        'Primeiro: seleccionar todos os alunos em lista
        Dim dto As New DataSet

        If ProgramaProfissional Then
            ' Every column is a GroupBy aggregate, so the query returns one row per distinct
            ' combination of situation, situation date, enrolment date and enrolment id.
            Dim Query = ProfDAL.DB.Select(
                          New SubSonic.Aggregate(ProfDAL.LinhaMatricula.Fk_SituacaoMatriculaColumn, "IDSituacao", SubSonic.AggregateFunction.GroupBy),
                          New SubSonic.Aggregate(ProfDAL.LinhaMatricula.DataSituacaoColumn, "DataSituacao", SubSonic.AggregateFunction.GroupBy),
                          New SubSonic.Aggregate(ProfDAL.Matricula.DataMatriculaColumn, "DataCriacao", SubSonic.AggregateFunction.GroupBy),
                          New SubSonic.Aggregate(ProfDAL.Matricula.Pk_MatriculaColumn, "IDMatricula", SubSonic.AggregateFunction.GroupBy))
            Query.From(ProfDAL.LinhaMatricula.Schema) _
                                                        .InnerJoin(ProfDAL.Matricula.Pk_MatriculaColumn, ProfDAL.LinhaMatricula.Fk_MatriculaColumn) _
                                                        .InnerJoin(ProfDAL.OfertaTurno.Pk_OfertaTurnoColumn, ProfDAL.LinhaMatricula.Fk_OfertaTurnoColumn) _
                                                        .InnerJoin(ProfDAL.OfertaCurricular.Pk_OfertaCurricularColumn, ProfDAL.OfertaTurno.Fk_OfertaCurricularColumn) _
                                                        .InnerJoin(ProfDAL.Turma.Pk_TurmaColumn, ProfDAL.OfertaCurricular.Fk_TurmaColumn)

            Query.Where(ProfDAL.Turma.Columns.AnoLectivo).IsEqualTo(AnoLectivo)
            ' Ascending situation order makes each enrolment's lowest situation id come first, and
            ' the ContainsKey check below keeps only that row.
            Query.OrderAsc(ProfDAL.LinhaMatricula.Columns.Fk_SituacaoMatricula)
            dto = Query.ExecuteDataSet
        ElseIf ProgramaRecorrente Then
            Dim Query = RecDAL.DB.Select(
              New SubSonic.Aggregate(RecDAL.LinhaMatricula.Fk_SituacaoMatriculaColumn, "IDSituacao", SubSonic.AggregateFunction.GroupBy),
              New SubSonic.Aggregate(RecDAL.LinhaMatricula.DataSituacaoColumn, "DataSituacao", SubSonic.AggregateFunction.GroupBy),
              New SubSonic.Aggregate(RecDAL.Matricula.DataMatriculaColumn, "DataCriacao", SubSonic.AggregateFunction.GroupBy),
              New SubSonic.Aggregate(RecDAL.Matricula.Pk_MatriculaColumn, "IDMatricula", SubSonic.AggregateFunction.GroupBy))
            Query.From(RecDAL.LinhaMatricula.Schema) _
                                                        .InnerJoin(RecDAL.Matricula.Pk_MatriculaColumn, RecDAL.LinhaMatricula.Fk_MatriculaColumn) _
                                                        .InnerJoin(RecDAL.OfertaTurno.Pk_OfertaTurnoColumn, RecDAL.LinhaMatricula.Fk_OfertaTurnoColumn) _
                                                        .InnerJoin(RecDAL.OfertaCurricular.Pk_OfertaCurricularColumn, RecDAL.OfertaTurno.Fk_OfertaCurricularColumn) _
                                                        .InnerJoin(RecDAL.Turma.Pk_TurmaColumn, RecDAL.OfertaCurricular.Fk_TurmaColumn)

            Query.Where(RecDAL.Turma.Columns.AnoLectivo).IsEqualTo(AnoLectivo)
            Query.OrderAsc(RecDAL.LinhaMatricula.Columns.Fk_SituacaoMatricula)
            dto = Query.ExecuteDataSet
        End If
        Dim ValorRet As String
        For Each dr As DataRow In dto.Tables(0).Rows
            Dim DataSituacao As String = ""
            ' Later rows of an enrolment already in the dictionary are ignored.
            If Not ret.ContainsKey(dr("IDMatricula")) Then
                ' Kept when no Case matches, for example a situation 9, or a situation 8 in the
                ' recurrent program.
                ValorRet = "0###"

                ' Select Case True runs the first Case whose expression is true, so the order of
                ' the Cases decides overlapping conditions.
                Select Case True
                    Case DataRows.Try(dr, "IDSituacao", 0) = 2 ' Para Trancar
                        If Not dr("DataSituacao") Is DBNull.Value Then DataSituacao = dr("DataSituacao")
                        ' A row with situation 2 dated 3 March gives "7#<that date>##"; a null
                        ' date gives "7###".
                        ValorRet = "7" & "#" & DataSituacao & "##"
                    Case DataRows.Try(dr, "IDSituacao", 0) = 3 ' Transferido
                        If Not dr("DataSituacao") Is DBNull.Value Then DataSituacao = dr("DataSituacao")
                        ' Transfers use code 8 followed by the date, the destination school's name
                        ' and that school type's CodigoMISI, all read from the
                        ' MatriculaTransferida row of this enrolment.
                        Dim TipoEscola As Integer = 8
                        If ProgramaProfissional Then
                            Dim MT As New ProfDAL.MatriculaTransferida(ProfDAL.MatriculaTransferida.Columns.Fk_Matricula, CInt(dr("IDMatricula")))
                            Dim TipologiaEscola As New ProfDAL.TipologiaEscolaMISI(MT.Fk_TipologiaEscolaMISI)
                            ValorRet = TipoEscola & "#" & DataSituacao & "#" & MT.NomeEscola & "#" & TipologiaEscola.CodigoMISI
                        ElseIf ProgramaRecorrente Then
                            Dim MT As New RecDAL.MatriculaTransferida(RecDAL.MatriculaTransferida.Columns.Fk_Matricula, CInt(dr("IDMatricula")))
                            Dim TipologiaEscola As New RecDAL.TipologiaEscolaMISI(MT.Fk_TipologiaEscolaMISI)
                            ValorRet = TipoEscola & "#" & DataSituacao & "#" & MT.NomeEscola & "#" & TipologiaEscola.CodigoMISI
                        End If

                    ' Situations 1, 6 and 7 give code 1 with the enrolment's creation date rather
                    ' than the situation date.
                    Case {1, 6, 7}.Contains(DataRows.Try(dr, "IDSituacao", 0)) ' Novos ( reativado)
                        If Not dr("DataCriacao") Is DBNull.Value Then DataSituacao = dr("DataCriacao")
                        ValorRet = "1#" & DataSituacao & "##"
                    Case DataRows.Try(dr, "IDSituacao", 0) = 4 ' Integrado CEI
                        If Not dr("DataSituacao") Is DBNull.Value Then DataSituacao = dr("DataSituacao")
                        ValorRet = "11" & "#" & DataSituacao & "##"
                    Case DataRows.Try(dr, "IDSituacao", 0) = 5 AndAlso (ProgramaProfissional Or ProgramaRecorrente) ' reativado
                        ' Counts all rows of this enrolment in the result. "5###" is set only when
                        ' this is its only row; with more rows the default "0###" is stored.
                        Dim l = dto.Tables(0).Select("IDMatricula = " & CInt(dr("IDMatricula"))).Length
                        If l = 1 Then
                            ValorRet = "5###"
                        End If
                    Case DataRows.Try(dr, "IDSituacao", 0) = 10 ' mobilidade
                        If Not dr("DataSituacao") Is DBNull.Value Then DataSituacao = dr("DataSituacao")
                        ValorRet = "6" & "#" & DataSituacao & "##"
                    ' Situation 11 gives "15" with its date in either program, through this Case
                    ' or the general one below. Situation 8 gives "15" only in the professional
                    ' program.
                    Case DataRows.Try(dr, "IDSituacao", 0) = 11 And ProgramaRecorrente ' Integrado CNO
                        If Not dr("DataSituacao") Is DBNull.Value Then DataSituacao = dr("DataSituacao")
                        ValorRet = "15" & "#" & DataSituacao & "##"
                    Case DataRows.Try(dr, "IDSituacao", 0) = 8 And ProgramaProfissional ' Integrado CNO
                        If Not dr("DataSituacao") Is DBNull.Value Then DataSituacao = dr("DataSituacao")
                        ValorRet = "15" & "#" & DataSituacao & "##"
                    Case DataRows.Try(dr, "IDSituacao", 0) = 11 ' Integrado CNO
                        If Not dr("DataSituacao") Is DBNull.Value Then DataSituacao = dr("DataSituacao")
                        ValorRet = "15" & "#" & DataSituacao & "##"
                End Select
                ' DataRows.Try gives key 0 when the id is null.
                ret.Add(DataRows.Try(dr, "IDMatricula", 0), ValorRet)
            End If
        Next
        Return ret
    End Function

    Public Function DaValoresSituacaoMatriculaTodosAlunosEFA(ByVal DataMaxima As String, ByVal ListaAlunos As List(Of DTODadosAlunoMISI)) As Dictionary(Of Integer, String)
        Dim ret As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)

        Return ret

    End Function
#Region "Constroi Codigo Turma MISI"

    ''' <summary>
    ''' Returns the cached MISI class code for a class id, or "" when the chosen dictionary has no
    ''' entry. The flag checked first decides the branch (EFA, then Profissional, then Recorrente),
    ''' and with all three False the result is "".
    ''' </summary>
    Public Function ConstroiCodigoTurmaParaMISI(ByVal AnoLetivo As Integer, ByVal IDTurma As Integer, ByVal Profissional As Boolean, ByVal EFA As Boolean, ByVal Recorrente As Boolean) As String
        Dim Ret As String = ""
        Select Case True
            Case EFA
                ConstroiListaCodigosTurmasParaMISI_EFA()
                If UtilXml._ListaCodigosTurmaMisiEFA.ContainsKey(IDTurma) Then
                    Ret = UtilXml._ListaCodigosTurmaMisiEFA.Item(IDTurma)
                End If

            Case Profissional
                ' The year is used only when the dictionary is first built; later calls with
                ' another year get the codes built for the first year.
                ConstroiListaCodigosTurmasParaMISI_Profissional(AnoLetivo)
                If UtilXml._ListaCodigosTurmaMisiProfissional.ContainsKey(IDTurma) Then
                    Ret = UtilXml._ListaCodigosTurmaMisiProfissional.Item(IDTurma)
                End If
            Case Recorrente
                ConstroiListaCodigosTurmasParaMISI_Recorrente(AnoLetivo)
                If UtilXml._ListaCodigosTurmaMisiRecorrente.ContainsKey(IDTurma) Then
                    Ret = UtilXml._ListaCodigosTurmaMisiRecorrente.Item(IDTurma)
                End If
        End Select

        Return Ret
    End Function

    Public Sub ConstroiListaCodigosTurmasParaMISI_EFA(Optional ByVal IDEscola As Integer = 1)

    End Sub

    ''' <summary>
    ''' Fills the shared professional dictionary once, mapping each class of the year to
    ''' "PROF_n_&lt;name&gt;" by year of study. Every later call returns at once while the
    ''' dictionary exists.
    ''' </summary>
    Public Sub ConstroiListaCodigosTurmasParaMISI_Profissional(ByVal AnoLectivo As Integer, Optional ByVal IDEscola As Integer = 1)
        ' The guard tests the dictionary on UtilXml, so it lives outside this instance and
        ' survives across exports.
        If UtilXml._ListaCodigosTurmaMisiProfissional Is Nothing Then
            UtilXml._ListaCodigosTurmaMisiProfissional = New Dictionary(Of Integer, String)
            Dim UtilSrv As New UtilService

            Dim ds As DataSet = ProfDAL.DB.Select(ProfDAL.Turma.Columns.Pk_Turma & " AS IDTurma",
                                             ProfDAL.Turma.Columns.Designacao & " AS NomeTurma",
                                            ProfDAL.Turma.Columns.Fk_Ano & " AS IDAno").From(ProfDAL.Turma.Schema).Where(ProfDAL.Turma.Columns.AnoLectivo).IsEqualTo(AnoLectivo).ExecuteDataSet()
            For Each dr As DataRow In ds.Tables(0).Rows
                Dim CodigoturmaMISI As String = ""
                ' Null columns become 0 or "", so a class with a null year gets an empty code.
                Dim IDTurma As Integer = UtilSrv.TryGetValue(dr("IDTurma"), 0)
                Dim NomeTurma As String = UtilSrv.TryGetValue(dr("NomeTurma"), "")
                Dim IDano As Integer = UtilSrv.TryGetValue(dr("IDAno"), 0)

                ' Year 14 maps to 1, 15 to 2 and 16 to 3; year 15 with class "B" gives "PROF_2_B".
                ' Any other year stores "".
                Select Case IDano
                    Case 14
                        CodigoturmaMISI = "PROF_1_" & NomeTurma
                    Case 15
                        CodigoturmaMISI = "PROF_2_" & NomeTurma
                    Case 16
                        CodigoturmaMISI = "PROF_3_" & NomeTurma
                End Select

                ' For a duplicate class id the first code is kept.
                If Not UtilXml._ListaCodigosTurmaMisiProfissional.ContainsKey(IDTurma) Then
                    UtilXml._ListaCodigosTurmaMisiProfissional.Add(IDTurma, CodigoturmaMISI)
                End If

            Next

        End If


    End Sub

    ''' <summary>
    ''' Fills the shared recurrent dictionary once. For years 14, 15 and 16 the code uses grades 10,
    ''' 11 and 12 and a prefix set by the class's course type.
    ''' </summary>
    Public Sub ConstroiListaCodigosTurmasParaMISI_Recorrente(ByVal AnoLectivo As Integer, Optional ByVal IDEscola As Integer = 1)
        If UtilXml._ListaCodigosTurmaMisiRecorrente Is Nothing Then
            UtilXml._ListaCodigosTurmaMisiRecorrente = New Dictionary(Of Integer, String)
            Dim UtilSrv As New UtilService
            Dim MISIService As New MISIService
            Dim TipoCurso As String = ""

            Dim ds As DataSet = RecDAL.DB.Select(RecDAL.Turma.Columns.Pk_Turma & " AS IDTurma",
                                             RecDAL.Turma.Columns.Designacao & " AS NomeTurma",
                                            RecDAL.Turma.Columns.Fk_Ano & " AS IDAno").From(RecDAL.Turma.Schema).Where(RecDAL.Turma.Columns.AnoLectivo).IsEqualTo(AnoLectivo).ExecuteDataSet()
            For Each dr As DataRow In ds.Tables(0).Rows
                Dim CodigoturmaMISI As String = ""
                Dim IDTurma As Integer = UtilSrv.TryGetValue(dr("IDTurma"), 0)
                Dim NomeTurma As String = UtilSrv.TryGetValue(dr("NomeTurma"), "")
                Dim IDano As Integer = UtilSrv.TryGetValue(dr("IDAno"), 0)

                Select Case IDano
                    Case 14
                        ' Course type "CH", "T" or "A" picks RecSecCH, RecSecTec or RecSecArt.
                        ' Anything else gives plain RecSec, so year 14 type "T" class "C" gives
                        ' "RecSecTec_10_C".
                        TipoCurso = MISIService.DaTipoDoCursoPelaTurma_Recorrente(IDTurma)
                        Select Case TipoCurso
                            Case "CH"
                                CodigoturmaMISI = "RecSecCH_10_" & NomeTurma
                            Case "T"
                                CodigoturmaMISI = "RecSecTec_10_" & NomeTurma
                            Case "A"
                                CodigoturmaMISI = "RecSecArt_10_" & NomeTurma
                            Case Else
                                CodigoturmaMISI = "RecSec_10_" & NomeTurma
                        End Select

                    Case 15
                        TipoCurso = MISIService.DaTipoDoCursoPelaTurma_Recorrente(IDTurma)
                        Select Case TipoCurso
                            Case "CH"
                                CodigoturmaMISI = "RecSecCH_11_" & NomeTurma
                            Case "T"
                                CodigoturmaMISI = "RecSecTec_11_" & NomeTurma
                            Case "A"
                                CodigoturmaMISI = "RecSecArt_11_" & NomeTurma
                            Case Else
                                CodigoturmaMISI = "RecSec_11_" & NomeTurma
                        End Select

                    Case 16
                        TipoCurso = MISIService.DaTipoDoCursoPelaTurma_Recorrente(IDTurma)
                        Select Case TipoCurso
                            Case "CH"
                                CodigoturmaMISI = "RecSecCH_12_" & NomeTurma
                            Case "T"
                                CodigoturmaMISI = "RecSecTec_12_" & NomeTurma
                            Case "A"
                                CodigoturmaMISI = "RecSecArt_12_" & NomeTurma
                            Case Else
                                CodigoturmaMISI = "RecSec_12_" & NomeTurma
                        End Select

                End Select

                ' Classes with other years are stored with "", so the lookup in
                ' ConstroiCodigoTurmaParaMISI finds them and returns "".
                If Not UtilXml._ListaCodigosTurmaMisiRecorrente.ContainsKey(IDTurma) Then
                    UtilXml._ListaCodigosTurmaMisiRecorrente.Add(IDTurma, CodigoturmaMISI)
                End If

            Next

        End If


    End Sub

#End Region

    ''' <summary>
    ''' Returns a new two-element list holding 0 and 0 for any IDTurma.
    ''' </summary>
    Public Function Da_Tipo_Curso_EFA(ByVal IDTurma As Integer) As List(Of Integer)
        Dim aux As New List(Of Integer)

        aux.Add(0)
        aux.Add(0)
        Return aux
    End Function


End Class
