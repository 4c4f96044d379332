' Builds the per-student records for a MISI export from three enrolment sources: the professional
' and recurrent databases, queried through SubSonic with hand-built WHERE clauses, and the
' MatriculaDecLei357 table. Each enrolment row is joined to the student's IdentAluno record and
' turned into one DTODadosAlunoMISI. The export methods first fill the instance's reference lists
' through CarregaListasGenericas. They then read the enrolment rows and resolve nationality,
' training, profession, employment, parish and postal-code IDs into export codes with the lookup
' helpers near the end of the class. Class codes come from ConstroiCodigoTurmaParaMISI, which
' fills ID-to-code dictionaries held on UtilXml the first time each is needed.
' DaValoresSituacaoMatriculaTodosAlunos separately builds a '#'-separated situation string for
' each enrolment ID.
Imports System.Data.SqlClient
Imports InovarDal
Imports InovarDal.SubSonicHelper
Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Collections.Lists
Imports InovarMais.Core.Extensions.Data.DataRows
Imports InovarMais.Core.Extensions.Data.DataTables
Imports InovarMais.Core.Extensions.Dates
Imports InovarMais.Core.SQL
Imports InovarServices
Imports InovarServices.DALDTOs
Imports SubSonic
Imports Services = InovarServices
Imports DALProfissional = InovarProfissionalDAL.DAL
Imports DALRecorrente = InovarRecorrenteDAL.DAL

''' <summary>
''' The only state kept on an instance is the reference lists below. Each export method builds a new
''' result list from scratch on every call, while the class-code dictionaries live on UtilXml rather
''' than on this instance, so they outlast it.
''' </summary>
Public Class Exp2324

#Region "Declaração de Listas genéricas"

    ''' <summary>
    ''' Reference lists cached per instance by CarregaListasGenericas. They stay Nothing until the
    ''' first export call on this instance. The list-based lookup helpers call List.Find on whatever
    ''' list they are given, so handing them one of these fields before the lists are loaded raises
    ''' a NullReferenceException.
    ''' </summary>
    Private _ListaAgrupamentos As List(Of DALIDENT.EscolasAgrupamento)
    ''' <summary>
    ''' Searched by Pk_NacionalidadeMISI for both nationality and birthplace-country IDs, so this
    ''' one list serves both kinds of lookup in DaAbreviaturaPaisNaturalidadeNacionalidade.
    ''' </summary>
    Private _ListaNacionalidade As List(Of DALMISI.Nacionalidade_Misi)
    Private _ListaFormacaoAcademica As List(Of DALMISI.FormacaoAcademica_Misi)
    Private _ListaProfissao As List(Of DALMISI.Profissao_Misi)
    Private _ListaSitEmprego As List(Of DALMISI.SituacaoEmprego_Misi)
    ''' <summary>
    ''' Passed to UtilService.DaCodFreguesia for the student's parish code and to
    ''' GetDistritoConcelhoFreguesia for the guardian's parish, county and district strings.
    ''' </summary>
    Private _ListaFreguesias As List(Of DALMISI.Freguesias_Misi)
    ''' <summary>
    ''' Consulted only through GetConcelho, when the guardian's parish lookup leaves the county
    ''' empty; _ListaDistritos plays the same fallback role for the district through GetDistrito.
    ''' </summary>
    Private _ListaConcelhos As List(Of DALMISI.Concelhos_Misi)
    Private _ListaDistritos As List(Of DALMISI.Distritos_Misi)
    Private _ListaNomeAno As List(Of DALIDENT.NomeAnoEscolar)
    Private _ListaContratosME As List(Of DALMISI.TipoContratoME_Misi)
    Private _ListaTipoParentescoME As List(Of DALMISI.Parentesco_Misi)


#End Region

    ''' <summary>
    ''' Loads every reference table in full into the instance fields, one query per table, so that
    ''' the per-row lookups in the export loops search memory instead of the database. A second
    ''' export call on the same instance reuses the lists, while a new Exp2324 instance loads them
    ''' again.
    ''' </summary>
    Private Sub CarregaListasGenericas()
        ' A single field acts as the "already loaded" flag for the whole block. Any new cached
        ' list must therefore be loaded inside this block, because calls after the first skip it
        ' entirely.
        If _ListaSitEmprego Is Nothing Then
            _ListaAgrupamentos = (New DALIDENT.EscolasAgrupamentoCollection).Load.GetList
            _ListaNacionalidade = (New DALMISI.Nacionalidade_MisiCollection).Load().GetList
            _ListaFormacaoAcademica = (New DALMISI.FormacaoAcademica_MisiCollection).Load().GetList
            _ListaProfissao = (New DALMISI.Profissao_MisiCollection).Load().GetList
            _ListaSitEmprego = (New DALMISI.SituacaoEmprego_MisiCollection).Load().GetList
            _ListaFreguesias = (New DALMISI.Freguesias_MisiCollection).Load().GetList
            _ListaConcelhos = (New DALMISI.Concelhos_MisiCollection).Load().GetList
            _ListaDistritos = (New DALMISI.Distritos_MisiCollection).Load().GetList
            _ListaNomeAno = (New DALIDENT.NomeAnoEscolarCollection).Load.GetList
            _ListaContratosME = (New DALMISI.TipoContratoME_MisiCollection).Load.GetList
            _ListaTipoParentescoME = (New DALMISI.Parentesco_MisiCollection).Load.GetList
        End If
    End Sub

    ''' <summary>
    ''' Returns one DTODadosAlunoMISI per distinct student enrolled in the school's professional
    ''' classes for AnoLectivo. Identity data is not queried here: it is found in
    ''' ListaIdentificacoes, and the student's postal code is found in ListaCP, so both must already
    ''' be loaded by the caller. A student with no entry in ListaIdentificacoes produces no record.
    ''' DataMaxima arrives as text and is converted with CDateMinha before it is used as the upper
    ''' bound of the enrolment-date filter.
    ''' </summary>
    Public Function DaListaAlunosParaExportacaoMISI_Profissional(IDEscola As Integer, CodigoEscolaPorDefeito As String, AnoLectivo As Integer, DataMaxima As String, ListaIdentificacoes As List(Of DALIDENT.IdentAluno), ListaCP As List(Of DALMISI.T_Codigos_Postai)) As List(Of DTODadosAlunoMISI)
        Dim Dados As New List(Of DTODadosAlunoMISI)
        Dim UtilService As New Services.GLOBAL_.UtilService
        Dim ListaAlunosImportados As New List(Of Integer)
        ' Contract-type rows from the professional database, searched by Pk_TipoContratoME further
        ' down to replace the default contract code with CodME.
        Dim ListaContratosME As List(Of DALProfissional.TipoContratoMEMISI) = (New DALProfissional.TipoContratoMEMISICollection).Load.GetList

        Dim ListaoAgrupamentos As List(Of DALIDENT.EscolasAgrupamento) = (New DALIDENT.EscolasAgrupamentoCollection).Load.GetList

        ' Must run before the row loop, because the lookups below pass the instance lists directly
        ' and would receive Nothing on a fresh instance otherwise.
        CarregaListasGenericas()

        ' Lower bound of the enrolment-date filter, fixed at 1 June of AnoLectivo. For example,
        ' AnoLectivo 2023 gives 2023-06-01, so only enrolments dated from that day up to
        ' DataMaxima pass.
        Dim DataInicioAnoLectivo = New Date(AnoLectivo, 6, 1)

        ' The aliases given here (IDAluno, TipoEE, EscalaoAse and the others) are the names the
        ' row loop reads, so renaming one breaks the matching dr(...) read. The guardian table is
        ' joined with a LEFT OUTER JOIN, so enrolments without a guardian still come back, with
        ' NULL guardian columns. Each selected column is repeated in the GROUP BY below. The
        ' grouping collapses the duplicate rows produced by the one-to-many joins through
        ' OfertaTurno and LinhaMatricula, so a column added here must be added there too.
        Dim Stm = DALProfissional.DB.Select(DALProfissional.Turma.Pk_TurmaColumn.QualifiedName & " AS IDTurma",
                        DALProfissional.Tables.Turma & "." & DALProfissional.Turma.DesignacaoColumn.ColumnName & " AS NomeTurma",
                        DALProfissional.Matricula.Pk_MatriculaColumn.QualifiedName & " AS IDMatricula",
                        DALProfissional.Matricula.Fk_AlunoColumn.QualifiedName & " AS IDAluno",
                        DALProfissional.EncarregadoEducacao.TipoColumn.QualifiedName & " AS TipoEE",
                        DALProfissional.EncarregadoEducacao.Fk_NacionalidadeColumn.QualifiedName & " AS NacionalidadeEE",
                        DALProfissional.EncarregadoEducacao.Fk_NaturalidadeColumn.QualifiedName & " AS NaturalidadeEE",
                        DALProfissional.EncarregadoEducacao.Fk_FormacaoProfissionalColumn.QualifiedName & " AS FormacaoEE",
                        DALProfissional.EncarregadoEducacao.Fk_ProfissaoColumn.QualifiedName & " AS ProfissaoEE",
                        DALProfissional.EncarregadoEducacao.Fk_SituacaoEmpregoColumn.QualifiedName & " AS SituacaoEE",
                        DALProfissional.EncarregadoEducacao.NomeColumn.QualifiedName,
                        DALProfissional.EncarregadoEducacao.TipoDocumentoIdentificacaoColumn.QualifiedName,
                        DALProfissional.EncarregadoEducacao.DocIdentColumn.QualifiedName,
                        DALProfissional.EncarregadoEducacao.DataNascimentoColumn.QualifiedName,
                        DALProfissional.EncarregadoEducacao.SexoColumn.QualifiedName,
                        DALProfissional.EncarregadoEducacao.NifColumn.QualifiedName,
                        DALProfissional.EncarregadoEducacao.ResidenciaColumn.QualifiedName,
                        DALProfissional.EncarregadoEducacao.Fk_CodigoPostalColumn.QualifiedName,
                        DALProfissional.EncarregadoEducacao.Fk_FreguesiaColumn.QualifiedName,
                        DALProfissional.EncarregadoEducacao.Fk_ConcelhoColumn.QualifiedName,
                        DALProfissional.EncarregadoEducacao.Fk_DistritoColumn.QualifiedName,
                        DALProfissional.EncarregadoEducacao.TelefoneColumn.QualifiedName,
                        DALProfissional.EncarregadoEducacao.EmailColumn.QualifiedName,
                        DALProfissional.Matricula.EscalaoEIniciativasColumn.QualifiedName & " AS EscalaoEIniciativas",
                        DALProfissional.Matricula.EscalaoAbonoFamiliaColumn.QualifiedName & " AS EscalaoAbonoFamilia",
                        DALProfissional.Matricula.TemComputadorColumn.QualifiedName & " AS TemComputador",
                        DALProfissional.Matricula.TemInternetColumn.QualifiedName & " AS TemInternet",
                        DALProfissional.Matricula.TrabalhadorEstudanteColumn.QualifiedName & " AS TrabEstudante",
                        DALProfissional.Matricula.EscalaoAseColumn.QualifiedName & " AS EscalaoAse",
                        DALProfissional.Matricula.Despacho50_2005Column.QualifiedName & " AS Despacho50",
                        DALProfissional.Matricula.AlunoComNEEColumn.QualifiedName & " AS NEE",
                        DALProfissional.Turma.Fk_AnoColumn.QualifiedName & " AS IDAno",
                        DALProfissional.Curso.Cod_MeColumn.QualifiedName & " AS CodCursoME",
                        DALProfissional.Matricula.Fk_ContratoMEColumn.QualifiedName & " AS IDContratoME",
                        DALProfissional.Turma.Fk_EscolaAgrupamentoColumn.QualifiedName & " AS IDEscolaAgrup",
                        DALProfissional.Matricula.CodigoMISI_NeeColumn.QualifiedName & " AS ReduzTurma",
                        DALProfissional.Matricula.AlunoCEIColumn.QualifiedName
                    ).From(DALProfissional.Turma.Schema) _
                        .InnerJoin(DALProfissional.OfertaCurricular.Fk_TurmaColumn, DALProfissional.Turma.Pk_TurmaColumn) _
                        .InnerJoin(DALProfissional.DistribuicaoCurricular.Pk_DistribuicaoCurricularColumn, DALProfissional.OfertaCurricular.Fk_DistribuicaoCurricularColumn) _
                        .InnerJoin(DALProfissional.MatrizCurricular.Pk_MatrizCurricularColumn, DALProfissional.DistribuicaoCurricular.Fk_MatrizCurricularColumn) _
                        .InnerJoin(DALProfissional.Curso.Pk_CursoColumn, DALProfissional.MatrizCurricular.Fk_CursoColumn) _
                        .InnerJoin(DALProfissional.OfertaTurno.Fk_OfertaCurricularColumn, DALProfissional.OfertaCurricular.Pk_OfertaCurricularColumn) _
                        .InnerJoin(DALProfissional.LinhaMatricula.Fk_OfertaTurnoColumn, DALProfissional.OfertaTurno.Pk_OfertaTurnoColumn) _
                        .InnerJoin(DALProfissional.Matricula.Pk_MatriculaColumn, DALProfissional.LinhaMatricula.Fk_MatriculaColumn) _
                        .LeftOuterJoin(DALProfissional.EncarregadoEducacao.Pk_EncarregadoEducacaoColumn, DALProfissional.Matricula.EncarregadoEducacaoColumn) _
                        .BuildSqlStatement()

        ' Filters to the school and year, exported classes, active enrolments marked for export,
        ' the date window, and situations other than 6 and 5. The exact texts "WHERE (", "AND
        ' (<situation column> <> 6) " with its trailing space, and "AND (<active column> <> 0)"
        ' are matched by the Replace calls that build the second query. Changing their spacing or
        ' wording would leave that query unchanged, without any error.
        Stm &= "WHERE (" & DALProfissional.Tables.OfertaCurricular & "." & DALProfissional.OfertaCurricular.Columns.Fk_Escola & " = @IDEscola) AND (" & DALProfissional.Turma.AnoLectivoColumn.QualifiedName & " = @AnoLectivo)" &
                    " AND (" & DALProfissional.Turma.ExportarTurmaParaMISIColumn.QualifiedName & " <> 0) AND (" & DALProfissional.LinhaMatricula.Fk_SituacaoMatriculaColumn.QualifiedName & " <> 6) AND (" & DALProfissional.Matricula.MatriculaActivaColumn.QualifiedName & " <> 0)" &
                        " AND (" & UtilService.SQLIsBetweenParam(DALProfissional.Matricula.DataMatriculaColumn.QualifiedName, "dataInicioParaFiltro", "DataMaxima") & ") AND (" & DALProfissional.Matricula.ExportarMISIColumn.QualifiedName & " <> 0) AND (" & DALProfissional.LinhaMatricula.Fk_SituacaoMatriculaColumn.QualifiedName & " <> 5)"

        ' Mirrors the SELECT list column for column, which makes the grouping act as a DISTINCT
        ' over the joined rows.
        Stm &= "GROUP BY " & DALProfissional.Turma.Pk_TurmaColumn.QualifiedName & ", " & DALProfissional.Tables.Turma & "." & DALProfissional.Turma.DesignacaoColumn.ColumnName & ", " & DALProfissional.Matricula.Pk_MatriculaColumn.QualifiedName & ", " & DALProfissional.Matricula.Fk_AlunoColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.TipoColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.Fk_NacionalidadeColumn.QualifiedName &
                ", " & DALProfissional.EncarregadoEducacao.Fk_NaturalidadeColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.Fk_FormacaoProfissionalColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.Fk_ProfissaoColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.Fk_SituacaoEmpregoColumn.QualifiedName & ", " & DALProfissional.Matricula.EscalaoEIniciativasColumn.QualifiedName & ", " & DALProfissional.Matricula.TemComputadorColumn.QualifiedName & ", " & DALProfissional.Matricula.TemInternetColumn.QualifiedName & ", " & DALProfissional.Matricula.EscalaoAbonoFamiliaColumn.QualifiedName & ", " & DALProfissional.Matricula.TrabalhadorEstudanteColumn.QualifiedName & ", " &
                 DALProfissional.Matricula.EscalaoAseColumn.QualifiedName & ", " & DALProfissional.Matricula.Despacho50_2005Column.QualifiedName & ", " & DALProfissional.Matricula.AlunoComNEEColumn.QualifiedName & ", " & DALProfissional.Turma.Fk_AnoColumn.QualifiedName & ", " & DALProfissional.Curso.Cod_MeColumn.QualifiedName & ", " & DALProfissional.Matricula.Fk_ContratoMEColumn.QualifiedName & ", " & DALProfissional.Turma.Fk_EscolaAgrupamentoColumn.QualifiedName & ", " & DALProfissional.Matricula.CodigoMISI_NeeColumn.QualifiedName & ", " & DALProfissional.Matricula.AlunoCEIColumn.QualifiedName & ", " &
                 DALProfissional.EncarregadoEducacao.NomeColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.TipoDocumentoIdentificacaoColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.DocIdentColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.DataNascimentoColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.SexoColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.NifColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.ResidenciaColumn.QualifiedName & ", " &
                 DALProfissional.EncarregadoEducacao.Fk_CodigoPostalColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.Fk_FreguesiaColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.Fk_ConcelhoColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.Fk_DistritoColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.TelefoneColumn.QualifiedName & ", " & DALProfissional.EncarregadoEducacao.EmailColumn.QualifiedName & " "

        ' With rows sorted by year ID descending, a student enrolled in several years has the
        ' highest-year row first. The loop keeps only the first row it sees for each student, so
        ' that row is the one exported.
        Stm &= "ORDER BY " & DALProfissional.Turma.Fk_AnoColumn.QualifiedName & " DESC "

        ' The same four named parameters are reused by the second query, because Stm2 is derived
        ' from this text and keeps the @IDEscola, @AnoLectivo, @dataInicioParaFiltro and
        ' @DataMaxima placeholders.
        Dim Dt As DataTable = SQL.Q(ConnString.SubsonicProviderHelpers.Profissional, Stm,
                                    Parameter("IDEscola", IDEscola), Parameter("AnoLectivo", AnoLectivo),
                                    Parameter("dataInicioParaFiltro", DataInicioAnoLectivo.Date),
                                    Parameter("DataMaxima", Services.GLOBAL_.UtilService.CDateMinha(DataMaxima).Date))

        ' Distinct student IDs found by the first query. They feed the NOT IN list of the second
        ' query, so that query returns only students not already present.
        Dim ListaAlunosAgrupados = Dt.Distinct("IDAluno")

        ' Derives a second query from Stm by three text substitutions. It excludes the students
        ' already found, turns "situation <> 6" into "situation = 6", and drops the
        ' active-enrolment condition. For example, if the first query found students 10 and 11,
        ' the second returns only enrolments of other students whose line has situation 6, whether
        ' or not the enrolment is still active.
        Dim Stm2 As String = Stm.Replace("WHERE (", "WHERE (" & DALProfissional.Matricula.Fk_AlunoColumn.QualifiedName &
                                                    " NOT IN " & Services.GLOBAL_.UtilService.BuildIN(ListaAlunosAgrupados, "") & " AND ").Replace("AND (" & DALProfissional.LinhaMatricula.Fk_SituacaoMatriculaColumn.QualifiedName & " <> 6) ", "AND (" & DALProfissional.LinhaMatricula.Fk_SituacaoMatriculaColumn.QualifiedName & " = 6) ").Replace("AND (" & DALProfissional.Matricula.MatriculaActivaColumn.QualifiedName & " <> 0)", "")
        Dim Dt2 As DataTable = SQL.Q(ConnString.SubsonicProviderHelpers.Profissional, Stm2,
                                     Parameter("IDEscola", IDEscola), Parameter("AnoLectivo", AnoLectivo),
                                     Parameter("dataInicioParaFiltro", DataInicioAnoLectivo.Date),
                                     Parameter("DataMaxima", Services.GLOBAL_.UtilService.CDateMinha(DataMaxima).Date))

        ' Dt has no primary key, so Merge appends the rows of Dt2 after the existing ones.
        ' First-query rows therefore stay ahead of second-query rows in the loop below.
        Dt.Merge(Dt2)

        ' Service1920 supplies the guardian helpers used in the loop: DaDigitoBI, DaControloCC,
        ' GetFullCP, GetDistritoConcelhoFreguesia, GetDistrito and GetConcelho.
        Dim bi As New Service1920

        ' Collects the distinct guardian postal-code IDs across both result sets. One IN query
        ' then loads just those postal-code rows, and GetFullCP searches that short list for each
        ' row instead of querying per guardian.
        Dim ListaCPAgrupada As List(Of Integer) = Dt.Distinct(DALProfissional.EncarregadoEducacao.Fk_CodigoPostalColumn.ColumnName)
        Dim ListaCPs As List(Of DALMISI.T_Codigos_Postai) = (New DALMISI.T_Codigos_PostaiCollection).Where(DALMISI.T_Codigos_Postai.Columns.Id, Comparison.In, ListaCPAgrupada).Load.GetList()

        ' Each row is one grouped enrolment. Rows whose student has no IdentAluno in
        ' ListaIdentificacoes, or whose student was already exported earlier in the loop, add
        ' nothing.
        For Each dr As DataRow In Dt.Rows

            Dim AlunoIdent As DALIDENT.IdentAluno = Nothing
            Dim ID = CInt(dr("IDAluno"))
            ' An IDAluno of 0 leaves AlunoIdent as Nothing, so the row is skipped without
            ' searching the list.
            If ID <> 0 Then AlunoIdent = ListaIdentificacoes.Find(Function(V) V.Pk_IdentAluno = ID)

            'Dados do Encarregado de Educação
            Dim TipoEE As Integer = 0
            Dim NaturalidadeEE As String = ""
            Dim NacionalidadeEE As String = ""
            Dim FormacaoEE As Integer = 0
            Dim ProfissaoEE As String = ""
            Dim SituacaoEE As Integer = 0

            'Dados do Aluno
            Dim NumDoc As String = ""
            Dim TipoDoc As Integer = 0
            Dim DataNasc As String = ""
            Dim Nacionalidade As String = ""
            Dim Naturalidade As String = ""
            Dim CPostal As String = ""
            Dim Telemovel As String = ""

            'Dados da Mãe e do Pai
            Dim AddressPai As Boolean = False
            Dim NacionalidadePai As String = ""
            Dim NaturalidadePai As String = ""
            Dim FormacaoPai As Integer = 0
            Dim ProfissaoPai As String = ""
            Dim SituacaoPai As Integer = 0
            Dim AddressMae As Boolean = False
            Dim NacionalidadeMae As String = ""
            Dim NaturalidadeMae As String = ""
            Dim FormacaoMae As Integer = 0
            Dim ProfissaoMae As String = ""
            Dim SituacaoMae As Integer = 0

            'Valor por defeito da Escola do Agrupamento que tem derimente para o ficheiro XML
            Dim CodigoEscola As String = CodigoEscolaPorDefeito

            Dim NomeEE As String = ""
            Dim TipoDocEE As String = ""
            Dim TipoDocNomeEE As String = ""
            Dim NumDocEE As String = ""
            Dim DataNascEE As Date = Nothing
            Dim SexoEE As String = ""
            Dim NIFEE As String = ""
            Dim MoradaEE As String = ""
            Dim CPostalEE As String = ""
            Dim FreguesiaEE As String = ""
            Dim ConcelhoEE As String = ""
            Dim DistritoEE As String = ""
            Dim TelefoneEE As String = ""
            Dim EmailEE As String = ""

            If AlunoIdent IsNot Nothing Then

                ' ListaAlunosImportados grows only after a DTO is added, so a student's later
                ' rows, such as lower-year rows or second-query rows, are ignored.
                If Not ListaAlunosImportados.Contains(AlunoIdent.Pk_IdentAluno) Then

                    Dim IDAgrupamento As Integer
                    Dim IDContratoME As Integer
                    Dim CodFreguesia As String
                    Dim CodConcelho As String
                    Dim CodDistrito As String
                    Dim TipoEntidadeSubsidio As Integer
                    Dim NumEntidadeSubsidio As String
                    Dim EscalaoSubsidio As Integer
                    Dim EscalaoAbono As Integer
                    Dim TemComputador As Boolean
                    Dim TemInternet As Boolean
                    Dim TrabEstudante As Boolean
                    Dim TemNee As Boolean
                    Dim EscalonamentoAse As Integer
                    Dim Despacho50 As Integer
                    Dim IDAnoCurricular As Integer
                    Dim CodigoCurso As Integer
                    Dim CodigoTurmaMISI As String
                    Dim IdTipoContrato As Integer
                    Dim NumeroBeneficiario As String

                    'Dados do Encarregado de Educação

                    If dr("TipoEE") Is DBNull.Value Then
                        TipoEE = 0
                    Else
                        ' Fiscalizar a validade do dado inserido na FK mas sem relação (ID_Tipo_Enc_Educacao => TipoEE)
                        Dim obj As New DALMISI.Parentesco_Misi(CInt(dr("TipoEE")))
                        ' The relationship entity is constructed from the raw key on every row
                        ' that has a guardian, and its CodPar becomes TipoEE. All guardian fields
                        ' below are filled only in this branch. A row whose TipoEE came back NULL,
                        ' including rows where the LEFT OUTER JOIN found no guardian, exports
                        ' TipoEE 0 with empty guardian data.
                        TipoEE = obj.CodPar
                        'Localidade e Pais da Naturalidade
                        NaturalidadeEE = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(dr.Try("NaturalidadeEE", 0), _ListaNacionalidade)
                        'Localidade e Pais da Nacionalidade
                        NacionalidadeEE = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(dr.Try("NacionalidadeEE", 0), _ListaNacionalidade)
                        'Formação Académica
                        FormacaoEE = Me.DaCodigoFormacaoAcademica(dr.Try("FormacaoEE", 0), _ListaFormacaoAcademica)
                        'Profissão
                        ProfissaoEE = Me.DaCodigoProfissao(dr.Try("ProfissaoEE", 0), _ListaProfissao)
                        'Situação Emprego
                        SituacaoEE = Me.DaCodigoSituacaoEmprego(dr.Try("SituacaoEE", 0), _ListaSitEmprego)
                        'Nome
                        NomeEE = dr.Try(DALProfissional.EncarregadoEducacao.Columns.Nome)
                        'Tipo Documento
                        TipoDocEE = CStr(dr.Try(DALProfissional.EncarregadoEducacao.Columns.TipoDocumentoIdentificacao, 0))
                        ' The type is read as text with 0 as the fallback, and CDbl compares it
                        ' numerically. A stored 55 is rewritten to 9 before the checks below, so
                        ' it then falls into the final Else branch and keeps the document number
                        ' as stored.
                        If CDbl(TipoDocEE) = 55 Then TipoDocEE = CStr(9)
                        'Tipo Documento
                        If CDbl(TipoDocEE) = 1 Then
                            NumDocEE = dr.Try(DALProfissional.EncarregadoEducacao.Columns.DocIdent)
                            ' For type 1, the digit computed by bi.DaDigitoBI from the document
                            ' number is stored as text in TipoDocNomeEE, and the number itself
                            ' goes to NumDocEE.
                            TipoDocNomeEE = CStr(bi.DaDigitoBI(NumDocEE))
                        ElseIf CDbl(TipoDocEE) = 5 Then
                            Dim li_CartaoCidadão = bi.DaControloCC(dr.Try(DALProfissional.EncarregadoEducacao.Columns.DocIdent))
                            ' For type 5, DaControloCC returns a sequence: its first element goes
                            ' to TipoDocNomeEE and its last to NumDocEE. A one-element result puts
                            ' the same value in both fields.
                            TipoDocNomeEE = li_CartaoCidadão.First()
                            NumDocEE = li_CartaoCidadão.Last
                        Else
                            NumDocEE = dr.Try(DALProfissional.EncarregadoEducacao.Columns.DocIdent)
                        End If
                        ' A missing birth date falls back to 1 January 1900. The value is
                        ' formatted with To_ddmmyyyy_ZeroPadded and parsed back with CDate, so
                        ' DataNascEE receives whatever CDate reads from that text.
                        DataNascEE = CDate(dr.Try(Of Date)(DALProfissional.EncarregadoEducacao.Columns.DataNascimento, New Date(1900, 1, 1)).To_ddmmyyyy_ZeroPadded)
                        SexoEE = dr.Try(DALProfissional.EncarregadoEducacao.Columns.Sexo)
                        NIFEE = dr.Try(DALProfissional.EncarregadoEducacao.Columns.Nif)
                        MoradaEE = dr.Try(DALProfissional.EncarregadoEducacao.Columns.Residencia)

                        Dim codigoPostal = dr.Try(DALProfissional.EncarregadoEducacao.Columns.Fk_CodigoPostal, 0)
                        ' Looks the guardian's postal-code ID up in ListaCPs, the list preloaded
                        ' above for all guardian codes of this export; the caller's ListaCP is not
                        ' used for the guardian.
                        CPostalEE = bi.GetFullCP(codigoPostal, ListaCPs)
                        Dim codigoFreguesia = dr.Try(DALProfissional.EncarregadoEducacao.Columns.Fk_Freguesia, 0)
                        ' The parish lookup returns three strings at once: parish in Item1, county
                        ' in Item2 and district in Item3. The two checks below fill county and
                        ' district from the guardian's own foreign keys only when the parish
                        ' lookup left them empty. The parish itself has no fallback.
                        Dim li_ = bi.GetDistritoConcelhoFreguesia(codigoFreguesia, _ListaFreguesias)
                        FreguesiaEE = li_.Item1
                        ConcelhoEE = li_.Item2
                        DistritoEE = li_.Item3

                        If DistritoEE = "" Then
                            DistritoEE = bi.GetDistrito(dr.Try(DALProfissional.EncarregadoEducacao.Columns.Fk_Distrito, 0), _ListaDistritos)
                        End If

                        If ConcelhoEE = "" Then
                            ConcelhoEE = bi.GetConcelho(dr.Try(DALProfissional.EncarregadoEducacao.Columns.Fk_Concelho, 0), _ListaConcelhos)
                        End If

                        ' Telefone and Email are read through the DALIDENT column names although
                        ' the row came from the DALProfissional query. The read therefore works
                        ' only while both schemas use the same column names.
                        TelefoneEE = dr.Try(DALIDENT.EncarregadoEducacao.Columns.Telefone)
                        EmailEE = dr.Try(DALIDENT.EncarregadoEducacao.Columns.Email)

                    End If


                    ' Para tratar os casos dos combos que possam estar preenchidos mas que não têm dados e portanto não têm relação
                    'Tipo Doc Identificação
                    If AlunoIdent.Id_TipoDocIdentHasValue Then
                        ' The student's document type and number are copied only when a type is
                        ' set; without one, both stay at 0 and "".
                        TipoDoc = AlunoIdent.Id_TipoDocIdent
                        NumDoc = AlunoIdent.OutroDocIdent
                    End If

                    'Data de Nascimento
                    If AlunoIdent.NascimentoHasValue Then
                        ' Kept as a zero-padded day-month-year string, unlike the guardian's birth
                        ' date, which is held as a Date.
                        DataNasc = AlunoIdent.Nascimento.To_ddmmyyyy_ZeroPadded
                    End If

                    'Localidade e Pais da Nacionalidade
                    If AlunoIdent.Id_NacionalidadeHasValue Then
                        Nacionalidade = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade, _ListaNacionalidade)
                    End If

                    'Localidade e Pais da Naturalidade
                    If AlunoIdent.Id_NaturalidadePaisHasValue Then
                        Naturalidade = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_NaturalidadePais, _ListaNacionalidade)
                    End If

                    ' Postal code zero counts as unset. The text is built as Codigo-CP3 followed
                    ' by Localidade, for example Codigo "1000", CP3 "001" and Localidade "X" give
                    ' "1000-001 X". An ID missing from the caller's ListaCP leaves CPostal empty.
                    If AlunoIdent.Id_Codigo_PostalHasValue AndAlso AlunoIdent.Id_Codigo_Postal <> 0 Then
                        Dim oCodPostal As DALMISI.T_Codigos_Postai = Nothing
                        oCodPostal = ListaCP.Find(Function(V) V.Id = AlunoIdent.Id_Codigo_Postal)
                        If oCodPostal IsNot Nothing Then
                            CPostal = oCodPostal.Codigo & "-" & oCodPostal.CP3 & " " & oCodPostal.Localidade
                        End If
                    End If

                    'Telemovel
                    If Trim(AlunoIdent.Telemovel) <> "" Then
                        ' The mobile number wins. The home phone TELEFONE1 is used only when the
                        ' mobile is blank or whitespace, and both blank leave Telemovel empty.
                        Telemovel = AlunoIdent.Telemovel
                    ElseIf Trim(AlunoIdent.TELEFONE1) <> "" Then
                        'Telefone Casa
                        Telemovel = AlunoIdent.TELEFONE1
                    End If

                    'Caso o Pai seja falecido os Dados da Mãe têm precedência

                    'Dados do Pai
                    If Not AlunoIdent.Falecido_PaiHasValue Then
                        ' An unset flag is treated as "not deceased". The assignment writes False
                        ' into the IdentAluno object taken from the caller's ListaIdentificacoes,
                        ' so the caller sees the property set after this call.
                        AlunoIdent.Falecido_Pai = False
                    End If
                    If Not AlunoIdent.Falecido_Pai Then
                        ' AddressPai starts True for a living father and falls back to False below
                        ' unless both the nationality and birthplace codes resolved to non-empty
                        ' strings. A father whose nationality ID is missing from
                        ' _ListaNacionalidade is therefore exported without address data, even
                        ' though his other codes are filled.
                        AddressPai = True
                        'Localidade e Pais da Nacionalidade
                        If AlunoIdent.Id_Nacionalidade_PaiHasValue Then
                            NacionalidadePai = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade_Pai, _ListaNacionalidade)
                        End If
                        'Localidade e Pais da Naturalidade
                        If AlunoIdent.Id_Naturalidade_PaiHasValue Then
                            NaturalidadePai = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Naturalidade_Pai, _ListaNacionalidade)
                        End If
                        'Formação Académica
                        If AlunoIdent.Codigo_Nivel_PaiHasValue Then
                            FormacaoPai = Me.DaCodigoFormacaoAcademica(AlunoIdent.Codigo_Nivel_Pai, _ListaFormacaoAcademica)
                        End If
                        'Profissão
                        If AlunoIdent.Codigo_Socio_PaiHasValue Then
                            ProfissaoPai = Me.DaCodigoProfissao(AlunoIdent.Codigo_Socio_Pai, _ListaProfissao)
                        End If
                        'Situação Emprego
                        If AlunoIdent.Id_SituacaoEmp_PaiHasValue Then
                            SituacaoPai = Me.DaCodigoSituacaoEmprego(AlunoIdent.Id_SituacaoEmp_Pai, _ListaSitEmprego)
                        End If
                        'Só fica válido o Pai se os dados mínimos - nacionalidade e naturalidade - estiverem preenchidos
                        If String.IsNullOrEmpty(NacionalidadePai) OrElse String.IsNullOrEmpty(NaturalidadePai) Then
                            ' Dados mínimos em falta
                            AddressPai = False
                        End If
                    End If
                    'Dados da Mãe
                    If Not AlunoIdent.Falecido_MaeHasValue Then
                        ' Same defaulting and minimum-data rule as for the father: a living mother
                        ' counts only when both her nationality and birthplace codes resolve.
                        AlunoIdent.Falecido_Mae = False
                    End If
                    If Not AlunoIdent.Falecido_Mae Then
                        AddressMae = True
                        'Localidade e Pais da Nacionalidade
                        If AlunoIdent.Id_Nacionalidade_MaeHasValue Then
                            NacionalidadeMae = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade_Mae, _ListaNacionalidade)
                        End If
                        'Localidade e Pais da Naturalidade
                        If AlunoIdent.Id_Naturalidade_MaeHasValue Then
                            NaturalidadeMae = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Naturalidade_Mae, _ListaNacionalidade)
                        End If
                        'Formação Académica
                        If AlunoIdent.Codigo_Nivel_MaeHasValue Then
                            FormacaoMae = Me.DaCodigoFormacaoAcademica(AlunoIdent.Codigo_Nivel_Mae, _ListaFormacaoAcademica)
                        End If

                        'Profissão
                        If AlunoIdent.Codigo_Socio_MaeHasValue Then
                            ProfissaoMae = Me.DaCodigoProfissao(AlunoIdent.Codigo_Socio_Mae, _ListaProfissao)
                        End If
                        'Situação Emprego
                        If AlunoIdent.Id_SituacaoEmp_MaeHasValue Then
                            SituacaoMae = Me.DaCodigoSituacaoEmprego(AlunoIdent.Id_SituacaoEmp_Mae, _ListaSitEmprego)
                        End If
                        'Só fica válido a Mãe se os dados mínimos - nacionalidade e naturalidade - estiverem preenchidos
                        If String.IsNullOrEmpty(NacionalidadeMae) OrElse String.IsNullOrEmpty(NaturalidadeMae) Then
                            'Dados mínmos em falta
                            AddressMae = False
                        End If
                    End If
                    'Dados da Freguesia da Residência do Aluno
                    CodFreguesia = "0"
                    CodConcelho = "0"
                    CodDistrito = "0"
                    If AlunoIdent.Id_Freguesia_ResidenciaHasValue Then
                        ' The parish code returned by DaCodFreguesia is cut into prefixes: its
                        ' first four characters become the county code and its first two the
                        ' district code. For example, "110601" gives county "1106" and district
                        ' "11". Without a residence parish, all three stay "0".
                        CodFreguesia = UtilService.DaCodFreguesia(AlunoIdent.Id_Freguesia_Residencia, _ListaFreguesias)
                        CodConcelho = Mid(CodFreguesia, 1, 4)
                        CodDistrito = Mid(CodFreguesia, 1, 2)
                    End If

                    'Dados do Subsídio
                    TipoEntidadeSubsidio = 0
                    NumEntidadeSubsidio = ""
                    EscalaoSubsidio = 0
                    EscalaoAbono = 0
                    TemComputador = False
                    TemInternet = False
                    If AlunoIdent.SubsidioEntidadeHasValue Then
                        ' The subsidy entity type is copied only when set, but SubsidioNumero on
                        ' the next line is copied whatever its value.
                        TipoEntidadeSubsidio = AlunoIdent.SubsidioEntidade
                    End If

                    NumEntidadeSubsidio = AlunoIdent.SubsidioNumero

                    If dr("EscalaoEIniciativas") IsNot DBNull.Value Then
                        ' The stored level is trimmed and mapped A→2, B→1, C→3. Any other text, or
                        ' NULL, leaves EscalaoSubsidio at 0.
                        Select Case Trim(CStr(dr("EscalaoEIniciativas")))
                            Case "A"
                                EscalaoSubsidio = 2
                            Case "B"
                                EscalaoSubsidio = 1
                            Case "C"
                                EscalaoSubsidio = 3
                        End Select
                    End If

                    If dr("EscalaoAbonoFamilia") IsNot DBNull.Value Then
                        EscalaoAbono = CInt(dr("EscalaoAbonoFamilia"))
                    End If
                    ' em Iniciativas este codigos são errados
                    If EscalaoAbono > 6 Then EscalaoAbono = 0
                    ' Runs after the reset of values above 6, so 7 becomes 0, 5 becomes 3 and 2
                    ' stays 2. Swapping the two lines would turn 7 into 3 instead of 0.
                    If EscalaoAbono > 3 Then EscalaoAbono = 3

                    If dr("TemComputador") IsNot DBNull.Value Then
                        ' CBool converts the stored value; NULL keeps the False set above.
                        TemComputador = CBool(dr("TemComputador"))
                    End If

                    If dr("TemInternet") IsNot DBNull.Value Then
                        TemInternet = CBool(dr("TemInternet"))
                    End If

                    'Dados da Turma
                    TrabEstudante = False
                    TemNee = False
                    EscalonamentoAse = 0
                    Despacho50 = 0
                    IDAnoCurricular = 0
                    CodigoCurso = 0
                    CodigoTurmaMISI = ""

                    If dr("TrabEstudante") IsNot DBNull.Value Then
                        TrabEstudante = CBool(dr("TrabEstudante"))
                    End If

                    If dr("NEE") IsNot DBNull.Value Then
                        TemNee = CBool(dr("NEE"))
                    End If

                    If dr("EscalaoAse") IsNot DBNull.Value Then
                        ' The three checks run in sequence on the trimmed upper-case text, so its
                        ' last letter decides: "...A" gives 2 and "...B" gives 1. "...C" gives 3
                        ' only when AnoLectivo is above 2019; for AnoLectivo 2019 it stays 0.
                        If Trim(UCase(CStr(dr("EscalaoAse")))).EndsWith("A") Then EscalonamentoAse = 2
                        If Trim(UCase(CStr(dr("EscalaoAse")))).EndsWith("B") Then EscalonamentoAse = 1
                        If Trim(UCase(CStr(dr("EscalaoAse")))).EndsWith("C") AndAlso AnoLectivo > 2019 Then EscalonamentoAse = 3
                    End If

                    If dr("Despacho50") IsNot DBNull.Value Then
                        Despacho50 = CInt(dr("Despacho50"))
                    End If

                    If dr("IDAno") IsNot DBNull.Value Then
                        ' The raw year ID from the class row. It is passed twice to the DTO and
                        ' also decides the PROF_ prefix through the class-code map.
                        IDAnoCurricular = CInt(dr("IDAno"))
                    End If

                    If dr("CodCursoME") IsNot DBNull.Value Then
                        CodigoCurso = CInt(dr("CodCursoME"))
                    End If

                    IDAgrupamento = 0
                    If dr("IDEscolaAgrup") IsNot DBNull.Value Then
                        IDAgrupamento = CInt(dr("IDEscolaAgrup"))
                    End If

                    If IDAgrupamento <> 0 Then
                        ' The school code starts each row as CodigoEscolaPorDefeito and is
                        ' replaced by the group school's CodigoEscolaMISI when the class has a
                        ' group school found in ListaoAgrupamentos. The following check restores
                        ' the default when that code is blank or "0". The class code is then
                        ' looked up by IDTurma through ConstroiCodigoTurmaParaMISI with the
                        ' Profissional flag.
                        Dim escolaAgrupamento = ListaoAgrupamentos.Find(Function(V) V.Pk_EscolaAgrupamento = IDAgrupamento)
                        ' substituir o código que vem por defeito por aquele que está definido no agrupamento
                        If escolaAgrupamento IsNot Nothing Then CodigoEscola = escolaAgrupamento.CodigoEscolaMISI
                    End If

                    ' Substituir os códigos nulos ou vazios pelo código de defeito
                    If Trim(CodigoEscola) = "" Or CodigoEscola = "0" Then CodigoEscola = CodigoEscolaPorDefeito
                    'Turma
                    CodigoTurmaMISI = Me.ConstroiCodigoTurmaParaMISI(AnoLectivo, CInt(dr("IDTurma")), True, False, False)

                    'NE
                    IdTipoContrato = 6
                    ' The contract code defaults to 6. When the enrolment names a contract ID, the
                    ' CodME of the matching ListaContratosME row replaces it; an ID with no
                    ' matching row keeps 6.
                    IDContratoME = 0

                    If dr("IDContratoME") IsNot DBNull.Value Then
                        IDContratoME = CInt(dr("IDContratoME"))
                    End If

                    If IDContratoME <> 0 Then
                        Dim t = ListaContratosME.Find(Function(V) V.Pk_TipoContratoME = IDContratoME)
                        If t IsNot Nothing Then IdTipoContrato = t.CodME
                    End If

                    ' Default beneficiary number, kept unless the condition below holds.
                    NumeroBeneficiario = "999999999"

                    ' N_Benef is used only when Id_Servico_Social is 1 to 5, the text is numeric
                    ' and it is exactly 9 characters long. For example, "123456789" with social
                    ' service 2 is kept, while "12345678" or social service 6 keeps the default.
                    ' Left(...,9) leaves such a value unchanged.
                    If AlunoIdent.Id_Servico_Social.IsIn({1, 2, 3, 4, 5}) AndAlso
                        IsNumeric(AlunoIdent.N_Benef) AndAlso AlunoIdent.N_Benef.Length = 9 Then
                        NumeroBeneficiario = Left(AlunoIdent.N_Benef, 9)
                    End If

                    ' Arguments are positional, so their order must match the DTODadosAlunoMISI
                    ' constructor exactly. Line breaks in Residencia are replaced by spaces.
                    ' IDAnoCurricular fills two slots. ReduzTurma falls back to 2 when NULL, and
                    ' AlunoCEI falls back to False.
                    Dim oE As New DTODadosAlunoMISI(CInt(dr("IDAluno")), CInt(dr("IDMatricula")), CInt(dr("IDTurma")),
                                                    CodigoTurmaMISI, CodigoEscola,
                                                    AlunoIdent.Nome,
                                                    AlunoIdent.NumeroProcesso,
                                                    NumDoc, TipoDoc, DataNasc, Trim(Nacionalidade), Trim(Naturalidade),
                                                    AlunoIdent.Sexo, Replace(AlunoIdent.Residencia, vbNewLine, " "), CPostal, Telemovel, AlunoIdent.Email,
                                                    AddressPai, Trim(NaturalidadePai), Trim(NacionalidadePai), FormacaoPai, ProfissaoPai, SituacaoPai,
                                                    AddressMae, Trim(NaturalidadeMae), Trim(NacionalidadeMae), FormacaoMae, ProfissaoMae, SituacaoMae,
                                                    TipoEE, Trim(NaturalidadeEE), Trim(NacionalidadeEE), FormacaoEE, ProfissaoEE, SituacaoEE,
                                                    CodDistrito, CodConcelho, CodFreguesia,
                                                    TipoEntidadeSubsidio, NumEntidadeSubsidio, EscalaoSubsidio, EscalaoAbono,
                                                    TemComputador, TemInternet, TrabEstudante, EscalonamentoAse, TemNee, Despacho50, False,
                                                    IDAnoCurricular, IDAnoCurricular, CodigoCurso, False, "", IdTipoContrato, False,
                                                    dr.Try("ReduzTurma", 2), dr.Try(Of Boolean)(DALProfissional.Matricula.Columns.AlunoCEI, False),
                                                    NomeEE, TipoDocEE, TipoDocNomeEE, NumDocEE, DataNascEE, SexoEE, NIFEE, MoradaEE, CPostalEE,
                                                    FreguesiaEE, ConcelhoEE, DistritoEE, TelefoneEE, EmailEE,
                                                    AlunoIdent.NFiscal, NumeroBeneficiario, AlunoIdent.NumUnicoMISI)
                    Dados.Add(oE)
                    ' Marking the student only after the DTO is added means a row that throws
                    ' while being built does not block the student's next row. In practice an
                    ' exception here ends the whole call anyway.
                    ListaAlunosImportados.Add(AlunoIdent.Pk_IdentAluno)
                End If
            End If
        Next

        Return Dados

    End Function

    ''' <summary>
    ''' Same output as the professional export, built from the recurrent database through a single
    ''' query. The differences are these: there is no second pass for situation-6 enrolments, there
    ''' is no school-group lookup (CodigoEscola is used as given), the family-allowance level is not
    ''' clamped, and missing course codes default to 19. A deficiency code also forces the
    ''' special-needs flag.
    ''' </summary>
    Public Function DaListaAlunosParaExportacaoMISI_Recorrente(IDEscola As Integer, CodigoEscola As String, AnoLectivo As Integer, DataMaxima As String, ListaIdentificacoes As List(Of DALIDENT.IdentAluno), ListaCP As List(Of DALMISI.T_Codigos_Postai)) As List(Of DTODadosAlunoMISI)
        Dim Dados As New List(Of DTODadosAlunoMISI)
        Dim UtilService As New Services.GLOBAL_.UtilService
        Dim ListaAlunosImportados As New List(Of Integer)
        ' Contract-type rows come from the MISI tables here, not from the recurrent database.
        ' Their Pk_TipoContratoME must therefore match the IDs stored in the recurrent enrolments.
        Dim ListaContratosME As List(Of DALMISI.TipoContratoME_Misi) = (New DALMISI.TipoContratoME_MisiCollection).Load.GetList

        CarregaListasGenericas()

        Dim DataInicioAnoLectivo = New Date(AnoLectivo, 6, 1)

        ' The "distinct " prefix on the first column turns the statement into SELECT DISTINCT.
        ' This collapses the duplicate rows from the OfertaTurno and LinhaMatricula joins without
        ' a GROUP BY. The aliases are the names read in the loop.
        Dim Stm = DALRecorrente.DB.Select("distinct " & DALRecorrente.Turma.Pk_TurmaColumn.QualifiedName & " AS IDTurma",
                                            DALRecorrente.Tables.Turma & "." & DALRecorrente.Turma.DesignacaoColumn.ColumnName & " AS NomeTurma",
                                            DALRecorrente.Matricula.Pk_MatriculaColumn.QualifiedName & " AS IDMatricula",
                                            DALRecorrente.Matricula.Fk_AlunoColumn.QualifiedName & " AS IDAluno",
                                            DALRecorrente.EncarregadoEducacao.TipoColumn.QualifiedName & " AS TipoEE",
                                            DALRecorrente.EncarregadoEducacao.Fk_NacionalidadeColumn.QualifiedName & " AS NacionalidadeEE",
                                            DALRecorrente.EncarregadoEducacao.Fk_NaturalidadeColumn.QualifiedName & " AS NaturalidadeEE",
                                            DALRecorrente.EncarregadoEducacao.Fk_FormacaoProfissionalColumn.QualifiedName & " AS FormacaoEE",
                                            DALRecorrente.EncarregadoEducacao.Fk_ProfissaoColumn.QualifiedName & " AS ProfissaoEE",
                                            DALRecorrente.EncarregadoEducacao.Fk_SituacaoEmpregoColumn.QualifiedName & " AS SituacaoEE",
                                            DALRecorrente.EncarregadoEducacao.NomeColumn.QualifiedName,
                                            DALRecorrente.EncarregadoEducacao.IdTipoDocColumn.QualifiedName,
                                            DALRecorrente.EncarregadoEducacao.DocIdentColumn.QualifiedName,
                                            DALRecorrente.EncarregadoEducacao.DataNascimentoColumn.QualifiedName,
                                            DALRecorrente.EncarregadoEducacao.SexoColumn.QualifiedName,
                                            DALRecorrente.EncarregadoEducacao.NifColumn.QualifiedName,
                                            DALRecorrente.EncarregadoEducacao.ResidenciaColumn.QualifiedName,
                                            DALRecorrente.EncarregadoEducacao.Fk_CodigoPostalColumn.QualifiedName,
                                            DALRecorrente.EncarregadoEducacao.Fk_FreguesiaColumn.QualifiedName,
                                            DALRecorrente.EncarregadoEducacao.Fk_ConcelhoColumn.QualifiedName,
                                            DALRecorrente.EncarregadoEducacao.Fk_DistritoColumn.QualifiedName,
                                            DALRecorrente.EncarregadoEducacao.TelefoneColumn.QualifiedName,
                                            DALRecorrente.EncarregadoEducacao.EmailColumn.QualifiedName,
                                            DALRecorrente.Matricula.EscalaoEIniciativasColumn.QualifiedName & " AS EscalaoEIniciativas",
                                            DALRecorrente.Matricula.EscalaoAbonoFamiliaColumn.QualifiedName & " AS EscalaoAbonoFamilia",
                                            DALRecorrente.Matricula.TemComputadorColumn.QualifiedName & " AS TemComputador",
                                            DALRecorrente.Matricula.TemInternetColumn.QualifiedName & " AS TemInternet",
                                            DALRecorrente.Matricula.TrabalhadorEstudanteColumn.QualifiedName & " AS TrabEstudante",
                                            DALRecorrente.Matricula.EscalaoAseColumn.QualifiedName & " AS EscalaoAse",
                                            DALRecorrente.Matricula.Despacho50_2005Column.QualifiedName & " AS Despacho50",
                                            DALRecorrente.Matricula.AlunoComNEEColumn.QualifiedName & " AS NEE",
                                            DALRecorrente.Turma.Fk_AnoColumn.QualifiedName & " AS IDAno",
                                            DALRecorrente.Curso.Cod_MeColumn.QualifiedName & " AS CodCursoME",
                                            DALRecorrente.Matricula.Fk_ContratoMEColumn.QualifiedName & " AS IDContratoME",
                                            DALRecorrente.Matricula.ReduzTurmaColumn.QualifiedName & " AS ReduzTurma"
                                        ).From(DALRecorrente.Turma.Schema) _
                        .InnerJoin(DALRecorrente.OfertaCurricular.Fk_TurmaColumn, DALRecorrente.Turma.Pk_TurmaColumn) _
                        .InnerJoin(DALRecorrente.MatrizCurricular.Pk_MatrizCurricularColumn, DALRecorrente.OfertaCurricular.Fk_MatrizCurricularColumn) _
                        .InnerJoin(DALRecorrente.Curso.Pk_CursoColumn, DALRecorrente.MatrizCurricular.Fk_CursoColumn) _
                        .InnerJoin(DALRecorrente.OfertaTurno.Fk_OfertaCurricularColumn, DALRecorrente.OfertaCurricular.Pk_OfertaCurricularColumn) _
                        .InnerJoin(DALRecorrente.LinhaMatricula.Fk_OfertaTurnoColumn, DALRecorrente.OfertaTurno.Pk_OfertaTurnoColumn) _
                        .InnerJoin(DALRecorrente.Matricula.Pk_MatriculaColumn, DALRecorrente.LinhaMatricula.Fk_MatriculaColumn) _
                        .LeftOuterJoin(DALRecorrente.EncarregadoEducacao.Pk_EncarregadoEducacaoColumn, DALRecorrente.Matricula.EncarregadoEducacaoColumn) _
                        .BuildSqlStatement()

        ' Unlike the professional filter, this one neither checks whether the enrolment is active
        ' nor excludes situations 5 and 6; it excludes situation 10. No ORDER BY is added, so
        ' which of a student's several rows gets exported depends on the order in which the
        ' database returns them.
        Stm &= "WHERE (" & DALRecorrente.Tables.OfertaCurricular & "." & DALRecorrente.OfertaCurricular.Columns.Fk_Escola & " = @IDEscola) AND (" & DALRecorrente.Turma.AnoLectivoColumn.QualifiedName & " = @AnoLectivo)" &
                        " AND (" & UtilService.SQLIsBetweenParam(DALRecorrente.Matricula.DataMatriculaColumn.QualifiedName, "dataInicioParaFiltro", "DataMaxima") & ") AND (" & DALRecorrente.Tables.Turma & "." & DALRecorrente.Turma.ExportarMISIColumn.ColumnName & " <> 0) AND (" & DALRecorrente.Tables.LinhaMatricula & "." & DALRecorrente.LinhaMatricula.Fk_SituacaoMatriculaColumn.ColumnName & " <> 10) AND (" & DALRecorrente.Tables.Matricula & "." & DALRecorrente.Matricula.ExportarAlunoMISIColumn.ColumnName & " <> 0) "
        ' The connection string comes from the "SubSonicProviderInovarRecorrente" provider,
        ' so that provider must be configured for this export to run.
        Dim Dt As DataTable = SQL.Q(DataService.GetInstance("SubSonicProviderInovarRecorrente").DefaultConnectionString, Stm,
                                    Parameter("IDEscola", IDEscola), Parameter("AnoLectivo", AnoLectivo),
                                    Parameter("dataInicioParaFiltro", DataInicioAnoLectivo.Date),
                                    Parameter("DataMaxima", Services.GLOBAL_.UtilService.CDateMinha(DataMaxima).Date))

        Dim bi As New Service1920
        Dim ListaCPAgrupada As List(Of Integer) = Dt.Distinct(DALRecorrente.EncarregadoEducacao.Fk_CodigoPostalColumn.ColumnName)
        ' As in the professional export, the guardian postal codes are loaded in one IN query over
        ' the distinct IDs found in the result.
        Dim ListaCPs As List(Of DALMISI.T_Codigos_Postai) = (New DALMISI.T_Codigos_PostaiCollection).Where(DALMISI.T_Codigos_Postai.Columns.Id, Comparison.In, ListaCPAgrupada).Load.GetList()

        For Each dr As DataRow In Dt.Rows

            Dim AlunoIdent As DALIDENT.IdentAluno = Nothing
            Dim ID = CInt(dr("IDAluno"))
            ' An ID of 0, or a student missing from ListaIdentificacoes, leaves AlunoIdent Nothing
            ' and the row is skipped.
            If ID <> 0 Then AlunoIdent = ListaIdentificacoes.Find(Function(V) V.Pk_IdentAluno = ID)

            'Dados do Encarregado de Educação
            Dim TipoEE As Integer = 0
            Dim NaturalidadeEE As String = ""
            Dim NacionalidadeEE As String = ""
            Dim FormacaoEE As Integer = 0
            Dim ProfissaoEE As String = ""
            Dim SituacaoEE As Integer = 0

            'Dados do Aluno
            Dim NumDoc As String = ""
            Dim TipoDoc As Integer = 0
            Dim DataNasc As String = ""
            Dim Nacionalidade As String = ""
            Dim Naturalidade As String = ""
            Dim CPostal As String = ""
            Dim Telemovel As String = ""

            'Dados da Mãe e do Pai
            Dim AddressPai As Boolean = False
            Dim NacionalidadePai As String = ""
            Dim NaturalidadePai As String = ""
            Dim FormacaoPai As Integer = 0
            Dim ProfissaoPai As String = ""
            Dim SituacaoPai As Integer = 0
            Dim AddressMae As Boolean = False
            Dim NacionalidadeMae As String = ""
            Dim NaturalidadeMae As String = ""
            Dim FormacaoMae As Integer = 0
            Dim ProfissaoMae As String = ""
            Dim SituacaoMae As Integer = 0

            Dim NomeEE As String = ""
            Dim TipoDocEE As String = ""
            Dim TipoDocNomeEE As String = ""
            Dim NumDocEE As String = ""
            Dim DataNascEE As Date = Nothing
            Dim SexoEE As String = ""
            Dim NIFEE As String = ""
            Dim MoradaEE As String = ""
            Dim CPostalEE As String = ""
            Dim FreguesiaEE As String = ""
            Dim ConcelhoEE As String = ""
            Dim DistritoEE As String = ""
            Dim TelefoneEE As String = ""
            Dim EmailEE As String = ""

            If AlunoIdent IsNot Nothing Then
                ' The first row seen for a student wins, and later rows for the same student are
                ' ignored.
                If Not ListaAlunosImportados.Contains(AlunoIdent.Pk_IdentAluno) Then

                    Dim IDContratoME As Integer
                    Dim CodFreguesia As String
                    Dim CodConcelho As String
                    Dim CodDistrito As String
                    Dim TipoEntidadeSubsidio As Integer
                    Dim NumEntidadeSubsidio As String
                    Dim EscalaoSubsidio As Integer
                    Dim EscalaoAbono As Integer
                    Dim TemComputador As Boolean
                    Dim TemInternet As Boolean
                    Dim TrabEstudante As Boolean
                    Dim TemNee As Boolean
                    Dim EscalonamentoAse As Integer
                    Dim Despacho50 As Integer
                    Dim IDAnoCurricular As Integer
                    Dim CodigoCurso As Integer
                    Dim CodigoTurmaMISI As String
                    Dim IdTipoContrato As Integer
                    Dim NumeroBeneficiario As String

                    'Dados do Encarregado de Educação

                    If dr("TipoEE") Is DBNull.Value Then
                        TipoEE = 0
                    Else
                        ' Fiscalizar a validade do dado inserido na FK mas sem relação (ID_Tipo_Enc_Educacao => TipoEE)
                        TipoEE = CType(New DALMISI.Parentesco_Misi(CInt(dr("TipoEE"))), DALMISI.Parentesco_Misi).CodPar

                        'Localidade e Pais da Naturalidade
                        NaturalidadeEE = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(dr.Try("NaturalidadeEE", 0), _ListaNacionalidade)

                        'Localidade e Pais da Nacionalidade
                        NacionalidadeEE = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(dr.Try("NacionalidadeEE", 0), _ListaNacionalidade)


                        'Formação Académica
                        FormacaoEE = Me.DaCodigoFormacaoAcademica(dr.Try("FormacaoEE", 0), _ListaFormacaoAcademica)

                        'Profissão
                        ProfissaoEE = Me.DaCodigoProfissao(dr.Try("ProfissaoEE", 0), _ListaProfissao)

                        'Situação Emprego
                        SituacaoEE = Me.DaCodigoSituacaoEmprego(dr.Try("SituacaoEE", 0), _ListaSitEmprego)

                        'Nome
                        NomeEE = dr.Try(DALRecorrente.EncarregadoEducacao.Columns.Nome)

                        'Tipo Documento
                        TipoDocEE = CStr(dr.Try(DALRecorrente.EncarregadoEducacao.Columns.IdTipoDoc, 0))
                        ' A stored 55 is rewritten to 9 and then handled by the final Else branch.
                        ' Type 1 and type 5 get the same DaDigitoBI and DaControloCC treatment as
                        ' in the professional export.
                        If CDbl(TipoDocEE) = 55 Then TipoDocEE = CStr(9)
                        'Tipo Documento
                        If CDbl(TipoDocEE) = 1 Then
                            NumDocEE = dr.Try(DALRecorrente.EncarregadoEducacao.Columns.DocIdent)
                            TipoDocNomeEE = CStr(bi.DaDigitoBI(NumDocEE))
                        ElseIf CDbl(TipoDocEE) = 5 Then
                            Dim li_CartaoCidadão = bi.DaControloCC(dr.Try(DALRecorrente.EncarregadoEducacao.Columns.DocIdent))
                            TipoDocNomeEE = li_CartaoCidadão.First()
                            NumDocEE = li_CartaoCidadão.Last
                        Else
                            NumDocEE = dr.Try(DALRecorrente.EncarregadoEducacao.Columns.DocIdent)
                        End If

                        ' A missing birth date falls back to 1 January 1900 before the round trip
                        ' through To_ddmmyyyy_ZeroPadded and CDate.
                        DataNascEE = CDate(dr.Try(Of Date)(DALRecorrente.EncarregadoEducacao.Columns.DataNascimento, New Date(1900, 1, 1)).To_ddmmyyyy_ZeroPadded)
                        SexoEE = dr.Try(DALRecorrente.EncarregadoEducacao.Columns.Sexo)
                        NIFEE = dr.Try(DALRecorrente.EncarregadoEducacao.Columns.Nif)
                        MoradaEE = dr.Try(DALRecorrente.EncarregadoEducacao.Columns.Residencia)

                        Dim codigoPostal = dr.Try(DALRecorrente.EncarregadoEducacao.Columns.Fk_CodigoPostal, 0)
                        CPostalEE = bi.GetFullCP(codigoPostal, ListaCPs)
                        Dim codigoFreguesia = dr.Try(DALRecorrente.EncarregadoEducacao.Columns.Fk_Freguesia, 0)
                        Dim li_ = bi.GetDistritoConcelhoFreguesia(codigoFreguesia, _ListaFreguesias)
                        FreguesiaEE = li_.Item1
                        ConcelhoEE = li_.Item2
                        DistritoEE = li_.Item3

                        If DistritoEE = "" Then
                            DistritoEE = bi.GetDistrito(dr.Try(DALRecorrente.EncarregadoEducacao.Columns.Fk_Distrito, 0), _ListaDistritos)
                        End If

                        If ConcelhoEE = "" Then
                            ConcelhoEE = bi.GetConcelho(dr.Try(DALRecorrente.EncarregadoEducacao.Columns.Fk_Concelho, 0), _ListaConcelhos)
                        End If

                        ' Read through the DALRecorrente column names, matching the query that
                        ' produced the row.
                        TelefoneEE = dr.Try(DALRecorrente.EncarregadoEducacao.Columns.Telefone)
                        EmailEE = dr.Try(DALRecorrente.EncarregadoEducacao.Columns.Email)

                    End If

                    ' Para tratar os casos dos combos que possam estar preenchidos mas que não têm dados e portanto não têm relação
                    'Tipo Doc Identificação
                    If AlunoIdent.Id_TipoDocIdentHasValue Then
                        TipoDoc = AlunoIdent.Id_TipoDocIdent
                        NumDoc = AlunoIdent.OutroDocIdent
                    End If

                    'Data de Nascimento
                    If AlunoIdent.NascimentoHasValue Then
                        DataNasc = AlunoIdent.Nascimento.To_ddmmyyyy_ZeroPadded
                    End If

                    'Localidade e Pais da Nacionalidade
                    If AlunoIdent.Id_NacionalidadeHasValue Then
                        Nacionalidade = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade, _ListaNacionalidade)
                    End If

                    'Localidade e Pais da Naturalidade
                    If AlunoIdent.Id_NaturalidadePaisHasValue Then
                        Naturalidade = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_NaturalidadePais, _ListaNacionalidade)
                    End If

                    If AlunoIdent.Id_Codigo_PostalHasValue AndAlso AlunoIdent.Id_Codigo_Postal <> 0 Then
                        Dim oCodPostal As DALMISI.T_Codigos_Postai = Nothing
                        oCodPostal = ListaCP.Find(Function(V) V.Id = AlunoIdent.Id_Codigo_Postal)
                        If oCodPostal IsNot Nothing Then
                            CPostal = oCodPostal.Codigo & "-" & oCodPostal.CP3 & " " & oCodPostal.Localidade
                        End If
                    End If

                    'Telemovel
                    If Trim(AlunoIdent.Telemovel) <> "" Then
                        Telemovel = AlunoIdent.Telemovel
                    ElseIf Trim(AlunoIdent.TELEFONE1) <> "" Then
                        'Telefone Casa
                        Telemovel = AlunoIdent.TELEFONE1
                    End If

                    'Caso o Pai seja falecido os Dados da Mãe têm precedência

                    'Dados do Pai
                    If Not AlunoIdent.Falecido_PaiHasValue Then
                        ' An unset flag is written back as False on the caller's IdentAluno
                        ' object, and the father then counts only if both his nationality and
                        ' birthplace codes resolve.
                        AlunoIdent.Falecido_Pai = False
                    End If
                    If Not AlunoIdent.Falecido_Pai Then
                        AddressPai = True
                        'Localidade e Pais da Nacionalidade
                        If AlunoIdent.Id_Nacionalidade_PaiHasValue Then
                            NacionalidadePai = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade_Pai, _ListaNacionalidade)
                        End If
                        'Localidade e Pais da Naturalidade
                        If AlunoIdent.Id_Naturalidade_PaiHasValue Then
                            NaturalidadePai = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Naturalidade_Pai, _ListaNacionalidade)
                        End If
                        'Formação Académica
                        If AlunoIdent.Codigo_Nivel_PaiHasValue Then
                            FormacaoPai = Me.DaCodigoFormacaoAcademica(AlunoIdent.Codigo_Nivel_Pai, _ListaFormacaoAcademica)
                        End If
                        'Profissão
                        If AlunoIdent.Codigo_Socio_PaiHasValue Then
                            ProfissaoPai = Me.DaCodigoProfissao(AlunoIdent.Codigo_Socio_Pai, _ListaProfissao)
                        End If
                        'Situação Emprego
                        If AlunoIdent.Id_SituacaoEmp_PaiHasValue Then
                            SituacaoPai = Me.DaCodigoSituacaoEmprego(AlunoIdent.Id_SituacaoEmp_Pai, _ListaSitEmprego)
                        End If
                        'Só fica válido o Pai se os dados mínimos - nacionalidade e naturalidade - estiverem preenchidos
                        If String.IsNullOrEmpty(NacionalidadePai) OrElse String.IsNullOrEmpty(NaturalidadePai) Then
                            ' Dados mínimos em falta
                            AddressPai = False
                        End If
                    End If

                    'Dados da Mãe
                    If Not AlunoIdent.Falecido_MaeHasValue Then
                        ' Same write-back and minimum-data rule for the mother.
                        AlunoIdent.Falecido_Mae = False
                    End If
                    If Not AlunoIdent.Falecido_Mae Then
                        AddressMae = True
                        'Localidade e Pais da Nacionalidade
                        If AlunoIdent.Id_Nacionalidade_MaeHasValue Then
                            NacionalidadeMae = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade_Mae, _ListaNacionalidade)
                        End If
                        'Localidade e Pais da Naturalidade
                        If AlunoIdent.Id_Naturalidade_MaeHasValue Then
                            NaturalidadeMae = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Naturalidade_Mae, _ListaNacionalidade)
                        End If
                        'Formação Académica
                        If AlunoIdent.Codigo_Nivel_MaeHasValue Then
                            FormacaoMae = Me.DaCodigoFormacaoAcademica(AlunoIdent.Codigo_Nivel_Mae, _ListaFormacaoAcademica)
                        End If
                        'Profissão
                        If AlunoIdent.Codigo_Socio_MaeHasValue Then
                            ProfissaoMae = Me.DaCodigoProfissao(AlunoIdent.Codigo_Socio_Mae, _ListaProfissao)
                        End If
                        'Situação Emprego
                        If AlunoIdent.Id_SituacaoEmp_MaeHasValue Then
                            SituacaoMae = Me.DaCodigoSituacaoEmprego(AlunoIdent.Id_SituacaoEmp_Mae, _ListaSitEmprego)
                        End If
                        'Só fica válido a Mãe se os dados mínimos - nacionalidade e naturalidade - estiverem preenchidos
                        If String.IsNullOrEmpty(NacionalidadeMae) OrElse String.IsNullOrEmpty(NaturalidadeMae) Then
                            'Dados mínmos em falta
                            AddressMae = False
                        End If
                    End If

                    'Dados da Freguesia da Residência do Aluno
                    CodFreguesia = "0"
                    CodConcelho = "0"
                    CodDistrito = "0"
                    If AlunoIdent.Id_Freguesia_ResidenciaHasValue Then
                        ' Same prefix split as in the professional export: four characters for the
                        ' county and two for the district, taken from the parish code.
                        CodFreguesia = UtilService.DaCodFreguesia(AlunoIdent.Id_Freguesia_Residencia, _ListaFreguesias)
                        CodConcelho = Mid(CodFreguesia, 1, 4)
                        CodDistrito = Mid(CodFreguesia, 1, 2)
                    End If

                    'Dados do Subsídio
                    TipoEntidadeSubsidio = 0
                    NumEntidadeSubsidio = ""
                    EscalaoSubsidio = 0
                    EscalaoAbono = 0
                    TemComputador = False
                    TemInternet = False
                    If AlunoIdent.SubsidioEntidadeHasValue Then
                        TipoEntidadeSubsidio = AlunoIdent.SubsidioEntidade
                    End If

                    NumEntidadeSubsidio = AlunoIdent.SubsidioNumero

                    If dr("EscalaoEIniciativas") IsNot DBNull.Value Then
                        ' This Select does not trim the stored text, so a value with surrounding
                        ' spaces matches no case and leaves EscalaoSubsidio at 0.
                        Select Case CStr(dr("EscalaoEIniciativas"))
                            Case "A"
                                EscalaoSubsidio = 2
                            Case "B"
                                EscalaoSubsidio = 1
                            Case "C"
                                EscalaoSubsidio = 3
                        End Select
                    End If

                    If dr("EscalaoAbonoFamilia") IsNot DBNull.Value Then
                        ' Copied as stored, with no clamping, so a stored 7 reaches the DTO as 7.
                        EscalaoAbono = CInt(dr("EscalaoAbonoFamilia"))
                    End If

                    If dr("TemComputador") IsNot DBNull.Value Then
                        TemComputador = CBool(dr("TemComputador"))
                    End If

                    If dr("TemInternet") IsNot DBNull.Value Then
                        TemInternet = CBool(dr("TemInternet"))
                    End If


                    'Dados da Turma
                    TrabEstudante = False
                    TemNee = False
                    EscalonamentoAse = 0
                    Despacho50 = 0
                    IDAnoCurricular = 0
                    ' Course code starts at 19. It stays 19 when CodCursoME is NULL, and the check
                    ' further down also turns a stored 0 into 19.
                    CodigoCurso = 19
                    CodigoTurmaMISI = ""
                    If dr("TrabEstudante") IsNot DBNull.Value Then
                        TrabEstudante = CBool(dr("TrabEstudante"))
                    End If

                    If dr("NEE") IsNot DBNull.Value Then
                        TemNee = CBool(dr("NEE"))
                    End If

                    If dr("EscalaoAse") IsNot DBNull.Value Then
                        If Trim(UCase(CStr(dr("EscalaoAse")))).EndsWith("A") Then EscalonamentoAse = 2
                        If Trim(UCase(CStr(dr("EscalaoAse")))).EndsWith("B") Then EscalonamentoAse = 1
                        If Trim(UCase(CStr(dr("EscalaoAse")))).EndsWith("C") AndAlso AnoLectivo > 2019 Then EscalonamentoAse = 3
                    End If

                    If dr("Despacho50") IsNot DBNull.Value Then
                        Despacho50 = CInt(dr("Despacho50"))
                    End If

                    If AlunoIdent.Codigo_DeficienciaHasValue AndAlso AlunoIdent.Codigo_Deficiencia <> 0 Then
                        ' Runs after the NEE column is read, so a non-zero deficiency code can
                        ' only turn TemNee on. It never clears a True read from the enrolment.
                        TemNee = True
                    End If

                    If dr("IDAno") IsNot DBNull.Value Then
                        IDAnoCurricular = CInt(dr("IDAno"))
                    End If

                    If dr("CodCursoME") IsNot DBNull.Value Then
                        CodigoCurso = CInt(dr("CodCursoME"))
                    End If

                    'Turma
                    CodigoTurmaMISI = Me.ConstroiCodigoTurmaParaMISI(AnoLectivo, CInt(dr("IDTurma")), False, False, True)

                    'NE
                    IdTipoContrato = 6

                    ' As in the professional export, the contract code defaults to 6 and is
                    ' replaced by CodME when the ID is found in ListaContratosME. The class code
                    ' above uses the Recorrente flag, so it comes from the RecSec… map.
                    IDContratoME = 0
                    If dr("IDContratoME") IsNot DBNull.Value Then
                        IDContratoME = CInt(dr("IDContratoME"))
                    End If

                    If IDContratoME <> 0 Then
                        Dim t = ListaContratosME.Find(Function(V) V.Pk_TipoContratoME = IDContratoME)
                        If t IsNot Nothing Then IdTipoContrato = t.CodME
                    End If

                    ' Catches a CodCursoME stored as 0, which the NULL check above lets through.
                    If CodigoCurso = 0 Then CodigoCurso = 19

                    NumeroBeneficiario = "999999999"

                    ' Same beneficiary rule as in the professional export: social service 1 to 5
                    ' and exactly nine numeric characters, or else "999999999".
                    If AlunoIdent.Id_Servico_Social.IsIn({1, 2, 3, 4, 5}) AndAlso
                        IsNumeric(AlunoIdent.N_Benef) AndAlso AlunoIdent.N_Benef.Length = 9 Then
                        NumeroBeneficiario = Left(AlunoIdent.N_Benef, 9)
                    End If

                    ' CodigoEscola is passed exactly as the caller supplied it. ReduzTurma falls
                    ' back to 2, and the AlunoCEI slot is always False in this export.
                    Dim oE As New DTODadosAlunoMISI(CInt(dr("IDAluno")), CInt(dr("IDMatricula")), CInt(dr("IDTurma")),
                                                    CodigoTurmaMISI, CodigoEscola,
                                                    AlunoIdent.Nome,
                                                    AlunoIdent.NumeroProcesso,
                                                    NumDoc, TipoDoc, DataNasc, Trim(Nacionalidade), Trim(Naturalidade),
                                                    AlunoIdent.Sexo, Replace(AlunoIdent.Residencia, vbNewLine, " "), CPostal, Telemovel, AlunoIdent.Email,
                                                    AddressPai, Trim(NaturalidadePai), Trim(NacionalidadePai), FormacaoPai, ProfissaoPai, SituacaoPai,
                                                    AddressMae, Trim(NaturalidadeMae), Trim(NacionalidadeMae), FormacaoMae, ProfissaoMae, SituacaoMae,
                                                    TipoEE, Trim(NaturalidadeEE), Trim(NacionalidadeEE), FormacaoEE, ProfissaoEE, SituacaoEE,
                                                    CodDistrito, CodConcelho, CodFreguesia,
                                                    TipoEntidadeSubsidio, NumEntidadeSubsidio, EscalaoSubsidio, EscalaoAbono,
                                                    TemComputador, TemInternet, TrabEstudante, EscalonamentoAse, TemNee,
                                                    Despacho50, False,
                                                    IDAnoCurricular, IDAnoCurricular, CodigoCurso, False, "", IdTipoContrato,
                                                    False, dr.Try("ReduzTurma", 2), False,
                                                    NomeEE, TipoDocEE, TipoDocNomeEE, NumDocEE, DataNascEE, SexoEE, NIFEE, MoradaEE, CPostalEE,
                                                    FreguesiaEE, ConcelhoEE, DistritoEE, TelefoneEE, EmailEE,
                                                    AlunoIdent.NFiscal, NumeroBeneficiario, AlunoIdent.NumUnicoMISI)
                    Dados.Add(oE)
                    ListaAlunosImportados.Add(AlunoIdent.Pk_IdentAluno)
                End If
            End If
        Next
        Return Dados
    End Function

    Public Function DaListaAlunosParaExportacaoMISI_EFA(anoLectivo As Integer, DataInicioAnoLectivo As Date, DataInicioPeriodo As Date, DataFimPeriodo As Date, ListaIDTurmas As Dictionary(Of Integer, Integer), ListaIdentificacoes As List(Of DALIDENT.IdentAluno), ListaCP As List(Of DALMISI.T_Codigos_Postai), _ListaEE As List(Of DALIDENT.EncarregadoEducacao)) As List(Of DTODadosAlunoMISI)

        Dim Dados As New List(Of DTODadosAlunoMISI)
        Dim UtilService As New Services.GLOBAL_.UtilService
        Dim ListaAlunosImportados As New List(Of String)


        Return Dados

    End Function

    ''' <summary>
    ''' Builds the export records for MatriculaDecLei357 enrolments of AnoLectivo that are flagged
    ''' for export and dated on or before DataMaxima. Each student is their own guardian. The class
    ''' code is synthesised from the year and school code, and family-member data comes only from
    ''' the student's IdentAluno. Identity and postal-code rows are loaded one by one per enrolment,
    ''' so no preloaded lists are taken as parameters.
    ''' </summary>
    Public Function DaListaAlunosParaExportacaoMISI_DecLei357(AnoLectivo As Integer, DataMaxima As String) As List(Of DTODadosAlunoMISI)

        Dim Dados As New List(Of DTODadosAlunoMISI)
        Dim UtilService As New Services.GLOBAL_.UtilService

        Dim ListaAlunosImportados As New List(Of String)
        CarregaListasGenericas()
        Dim bi As New Service1920

        ' Selects every column of MatriculaDecLei357. The loop reads FK_Aluno,
        ' Pk_MatriculaDecLei357, FK_Modalidade and CodigoEscola by name, so these must stay
        ' present in the table.
        Dim Stm As String = DALENSINOBASICO.DB.Select().From(DALENSINOBASICO.MatriculaDecLei357.Schema).BuildSqlStatement
        Stm += "WHERE (" & DALENSINOBASICO.MatriculaDecLei357.Columns.AnoLectivo & " = @AnoLectivo) AND (" & DALENSINOBASICO.MatriculaDecLei357.Columns.ExportarMISI & " <> 0 ) AND (" &
                        UtilService.SQLDateLessOrEqual(DALENSINOBASICO.MatriculaDecLei357.DataMatriculaColumn.QualifiedName, "@DataMaxima") & ") "

        ' Only two parameters are bound. There is no school filter here, so enrolments of every
        ' school in the year are returned, each carrying its own CodigoEscola.
        Dim Dt As DataTable = SQL.Q(ConnString.SubsonicProviderHelpers.Basico, Stm, Parameter("AnoLectivo", AnoLectivo), {Parameter("DataMaxima", Services.GLOBAL_.UtilService.CDateMinha(DataMaxima).Date)})


        For Each dr As DataRow In Dt.Rows

            ' CInt on FK_Aluno expects a value in every row, because NULL would fail the
            ' conversion here.
            Dim AlunoID As Integer = CInt(dr("FK_Aluno"))
            ' Constructing the entity makes one database read per row. When no identity row
            ' exists the object stays new, and the If below skips the enrolment.
            Dim AlunoIdent As New DALIDENT.IdentAluno(AlunoID)

            'Dados do Encarregado de Educação por defeito
            Dim TipoEE As Integer = 9
            ' Fixed guardian codes (TipoEE 9, FormacaoEE 7, ProfissaoEE "9998", SituacaoEE 8) are
            ' set once and not replaced anywhere in this method, unlike the other exports, which
            ' read them from a guardian row.
            Dim NaturalidadeEE As String = ""
            Dim NacionalidadeEE As String = ""
            Dim FormacaoEE As Integer = 7
            Dim ProfissaoEE As String = "9998"
            Dim SituacaoEE As Integer = 8

            'Dados do Aluno
            Dim NumDoc As String = ""
            Dim TipoDoc As Integer = 0
            Dim DataNasc As String = ""
            Dim Nacionalidade As String = ""
            Dim Naturalidade As String = ""
            Dim CPostal As String = ""
            Dim Telemovel As String = ""

            'Dados da Mãe e do Pai
            Dim AddressPai As Boolean = False
            Dim NacionalidadePai As String = ""
            Dim NaturalidadePai As String = ""
            Dim FormacaoPai As Integer = 0
            Dim ProfissaoPai As String = ""
            Dim SituacaoPai As Integer = 0
            Dim AddressMae As Boolean = False
            Dim NacionalidadeMae As String = ""
            Dim NaturalidadeMae As String = ""
            Dim FormacaoMae As Integer = 0
            Dim ProfissaoMae As String = ""
            Dim SituacaoMae As Integer = 0
            Dim Observacoes As String = ""

            Dim NomeEE As String = ""
            Dim TipoDocEE As String = ""
            Dim TipoDocNomeEE As String = ""
            Dim NumDocEE As String = ""
            Dim DataNascEE As Date
            Dim SexoEE As String = ""
            Dim NIFEE As String = ""
            Dim MoradaEE As String = ""
            Dim CPostalEE As String = ""
            Dim FreguesiaEE As String = ""
            Dim ConcelhoEE As String = ""
            Dim DistritoEE As String = ""
            Dim TelefoneEE As String = ""
            Dim EmailEE As String = ""
            ' Read per row with no fallback. The same value becomes the exported school code and
            ' the suffix of the synthesised class code.
            Dim CodigoEscola As String = dr.Try(DALENSINOBASICO.MatriculaDecLei357.Columns.CodigoEscola)
            ' Rows are not deduplicated by student in this method: a student with two qualifying
            ' enrolments produces two DTOs.
            If AlunoIdent IsNot Nothing AndAlso Not AlunoIdent.IsNew Then


                'Tipo Doc Identificação
                If AlunoIdent.Id_TipoDocIdentHasValue Then
                    TipoDoc = AlunoIdent.Id_TipoDocIdent
                    NumDoc = AlunoIdent.OutroDocIdent
                End If

                'Data de Nascimento
                If AlunoIdent.NascimentoHasValue Then
                    DataNasc = AlunoIdent.Nascimento.To_ddmmyyyy_ZeroPadded
                End If

                'Localidade e Pais da Nacionalidade
                If AlunoIdent.Id_NacionalidadeHasValue Then
                    Nacionalidade = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade, _ListaNacionalidade)
                End If
                'Localidade e Pais da Naturalidade
                If AlunoIdent.Id_NaturalidadePaisHasValue Then
                    Naturalidade = DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_NaturalidadePais, _ListaNacionalidade)
                End If

                If AlunoIdent.Id_Codigo_PostalHasValue AndAlso AlunoIdent.Id_Codigo_Postal <> 0 Then
                    ' The postal code is loaded by constructing the entity from its key, per row.
                    ' A key with no row leaves the entity new, and CPostal stays empty.
                    Dim oCodPostal As New DALMISI.T_Codigos_Postai(AlunoIdent.Id_Codigo_Postal)
                    If Not oCodPostal.IsNew Then
                        CPostal = oCodPostal.Codigo & "-" & oCodPostal.CP3 & " " & oCodPostal.Localidade
                    End If
                End If

                'O próprio aluno é o Encarregado de Educação
                NacionalidadeEE = Nacionalidade
                NaturalidadeEE = Naturalidade
                NomeEE = AlunoIdent.Nome
                ' The guardian document comes from the student's own document. There is no 55→9
                ' rewrite here, and type 1 and type 5 go through the same DaDigitoBI and
                ' DaControloCC helpers as in the other exports.
                TipoDocEE = CStr(AlunoIdent.Id_TipoDocIdent)
                If CDbl(TipoDocEE) = 1 Then
                    NumDocEE = AlunoIdent.OutroDocIdent
                    TipoDocNomeEE = CStr(bi.DaDigitoBI(NumDocEE))
                ElseIf CDbl(TipoDocEE) = 5 Then
                    Dim li_CartaoCidadão = bi.DaControloCC(AlunoIdent.OutroDocIdent)
                    TipoDocNomeEE = li_CartaoCidadão.First()
                    NumDocEE = li_CartaoCidadão.Last
                Else
                    NumDocEE = AlunoIdent.OutroDocIdent
                End If
                ' Unlike DataNasc above, this line does not check NascimentoHasValue before
                ' formatting and parsing the birth date back.
                DataNascEE = CDate(AlunoIdent.Nascimento.To_ddmmyyyy_ZeroPadded)
                SexoEE = AlunoIdent.Sexo
                NIFEE = CStr(AlunoIdent.NFiscal)
                MoradaEE = AlunoIdent.Residencia
                Dim oCodPostalEE As New DALMISI.T_Codigos_Postai(AlunoIdent.Id_Codigo_Postal)
                ' GetFullCP receives a one-element list holding the postal code constructed from
                ' the student's own key, so the lookup can only match that code.
                CPostalEE = bi.GetFullCP(AlunoIdent.Id_Codigo_Postal, {oCodPostalEE}.ToList())
                Dim IDFreguesiaResidencia As Integer = AlunoIdent.Id_Freguesia_Residencia
                ' The student's residence parish is resolved into parish, county and district
                ' strings for the guardian fields. There is no county or district fallback here,
                ' unlike the other exports.
                Dim Linfo = bi.GetDistritoConcelhoFreguesia(IDFreguesiaResidencia, _ListaFreguesias)
                FreguesiaEE = Linfo.Item1
                ConcelhoEE = Linfo.Item2
                DistritoEE = Linfo.Item3
                TelefoneEE = AlunoIdent.TELEFONE1
                EmailEE = AlunoIdent.Email

                If Trim(AlunoIdent.Telemovel) <> "" Then
                    Telemovel = AlunoIdent.Telemovel
                ElseIf Trim(AlunoIdent.TELEFONE1) <> "" Then
                    'Telefone Casa
                    Telemovel = AlunoIdent.TELEFONE1
                End If


                'Dados do Pai
                If AlunoIdent.Falecido_PaiHasValue AndAlso AlunoIdent.Falecido_Pai = False Then
                    ' Stricter than the other exports: the father counts only when Falecido_Pai is
                    ' explicitly False. An unset flag leaves AddressPai False and skips his codes,
                    ' and nothing is written back to AlunoIdent.
                    AddressPai = True
                    'Localidade e Pais da Nacionalidade
                    If AlunoIdent.Id_Nacionalidade_PaiHasValue Then
                        NacionalidadePai = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade_Pai, _ListaNacionalidade)
                    End If
                    'Localidade e Pais da Naturalidade
                    If AlunoIdent.Id_Naturalidade_PaiHasValue Then
                        NaturalidadePai = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Naturalidade_Pai, _ListaNacionalidade)
                    End If
                    'Formação Académica
                    If AlunoIdent.Codigo_Nivel_PaiHasValue Then
                        FormacaoPai = Me.DaCodigoFormacaoAcademica(AlunoIdent.Codigo_Nivel_Pai, _ListaFormacaoAcademica)
                    End If

                    'Profissão
                    If AlunoIdent.Codigo_Socio_PaiHasValue Then
                        ProfissaoPai = Me.DaCodigoProfissao(AlunoIdent.Codigo_Socio_Pai, _ListaProfissao)
                    End If
                    'Situação Emprego
                    If AlunoIdent.Id_SituacaoEmp_PaiHasValue Then
                        SituacaoPai = Me.DaCodigoSituacaoEmprego(AlunoIdent.Id_SituacaoEmp_Pai, _ListaSitEmprego)
                    End If

                    'Só fica válido o Pai se os dados mínimos - nacionalidade e naturalidade - estiverem preenchidos
                    If String.IsNullOrEmpty(NacionalidadePai) OrElse String.IsNullOrEmpty(NaturalidadePai) Then
                        ' Dados mínimos em falta
                        AddressPai = False
                    End If

                End If
                'Dados da Mãe
                If AlunoIdent.Falecido_MaeHasValue AndAlso AlunoIdent.Falecido_Mae = False Then
                    ' Same explicit-False rule for the mother.
                    AddressMae = True
                    'Localidade e Pais da Nacionalidade
                    If AlunoIdent.Id_Nacionalidade_MaeHasValue Then
                        NacionalidadeMae = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Nacionalidade_Mae, _ListaNacionalidade)
                    End If
                    'Localidade e Pais da Naturalidade
                    If AlunoIdent.Id_Naturalidade_MaeHasValue Then
                        NaturalidadeMae = Me.DaAbreviaturaPaisNaturalidadeNacionalidade(AlunoIdent.Id_Naturalidade_Mae, _ListaNacionalidade)
                    End If
                    'Formação Académica
                    If AlunoIdent.Codigo_Nivel_MaeHasValue Then
                        FormacaoMae = Me.DaCodigoFormacaoAcademica(AlunoIdent.Codigo_Nivel_Mae, _ListaFormacaoAcademica)
                    End If

                    'Profissão
                    If AlunoIdent.Codigo_Socio_MaeHasValue Then
                        ProfissaoMae = Me.DaCodigoProfissao(AlunoIdent.Codigo_Socio_Mae, _ListaProfissao)
                    End If
                    'Situação Emprego
                    If AlunoIdent.Id_SituacaoEmp_MaeHasValue Then
                        SituacaoMae = Me.DaCodigoSituacaoEmprego(AlunoIdent.Id_SituacaoEmp_Mae, _ListaSitEmprego)
                    End If

                    'Só fica válido a Mãe se os dados mínimos - nacionalidade e naturalidade - estiverem preenchidos
                    If String.IsNullOrEmpty(NacionalidadeMae) OrElse String.IsNullOrEmpty(NaturalidadeMae) Then
                        'Dados mínmos em falta
                        AddressMae = False
                    End If
                End If

                'Dados da Freguesia da Residência do Aluno
                Dim CodFreguesia As String = "0"
                Dim CodConcelho As String = "0"
                Dim CodDistrito As String = "0"
                If AlunoIdent.Id_Freguesia_ResidenciaHasValue Then
                    ' Parish code split into county and district prefixes, as in the other
                    ' exports; "0" for all three without a residence parish.
                    CodFreguesia = UtilService.DaCodFreguesia(AlunoIdent.Id_Freguesia_Residencia, _ListaFreguesias)
                    CodConcelho = Mid(CodFreguesia, 1, 4)
                    CodDistrito = Mid(CodFreguesia, 1, 2)
                End If


                'Dados do Subsídio
                Dim TipoEntidadeSubsidio As Integer = 0
                Dim NumEntidadeSubsidio As String = ""
                Dim EscalaoSubsidio As Integer = 0
                Dim EscalaoAbono As Integer = 0
                Dim TemComputador As Boolean = False
                Dim TemInternet As Boolean = False
                ' The allowance level, computer, internet, other-condition and class-related flags
                ' keep these defaults, because this method reads no enrolment columns for them.
                Dim OutraCondicao As Boolean = False
                If AlunoIdent.SubsidioEntidadeHasValue Then
                    TipoEntidadeSubsidio = AlunoIdent.SubsidioEntidade
                End If

                NumEntidadeSubsidio = AlunoIdent.SubsidioNumero

                'Dados da Turma
                Dim TrabEstudante As Boolean = False
                Dim TemNee As Boolean = False
                Dim EscalonamentoAse As Integer = 0
                Dim Despacho50 As Integer = 0
                Dim IDAnoCurricular As Integer = 0
                Dim IDAnoCurricularNumero As Integer = 0
                Dim TurmaOuParticular As Boolean = False
                ' Synthesised class code, e.g. AnoLectivo 2023 and CodigoEscola "123456" give
                ' "DL357_2023_123456". All enrolments of one school and year therefore share a
                ' class code.
                Dim CodigoTurmaDecLei357 As String = "DL357_" & AnoLectivo & "_" & CodigoEscola

                Dim IdTipoContrato As Integer = 6


                Dim NumeroBeneficiario As String = "999999999"

                If AlunoIdent.Id_Servico_Social.IsIn({1, 2, 3, 4, 5}) AndAlso IsNumeric(AlunoIdent.N_Benef) AndAlso AlunoIdent.N_Benef.Length = 9 Then
                    NumeroBeneficiario = Left(AlunoIdent.N_Benef, 9)
                End If

                ' The enrolment key Pk_MatriculaDecLei357 fills the enrolment slot and
                ' FK_Modalidade fills the class-ID slot. The course code is 0, ReduzTurma is the
                ' fixed 2, and the student's own NIF and beneficiary number close the list as in
                ' the other exports.
                Dim oE As New DTODadosAlunoMISI(AlunoIdent.Pk_IdentAluno,
                                                CInt(dr("Pk_MatriculaDecLei357")),
                                                CInt(dr("FK_Modalidade")),
                                                CodigoTurmaDecLei357, CodigoEscola,
                                                AlunoIdent.Nome,
                                                AlunoIdent.NumeroProcesso,
                                                NumDoc, TipoDoc, DataNasc, Trim(Nacionalidade), Trim(Naturalidade),
                                                AlunoIdent.Sexo, Replace(AlunoIdent.Residencia, vbNewLine, " "), CPostal,
                                                Telemovel, AlunoIdent.Email,
                                                AddressPai, Trim(NaturalidadePai), Trim(NacionalidadePai), FormacaoPai, ProfissaoPai, SituacaoPai,
                                                AddressMae, Trim(NaturalidadeMae), Trim(NacionalidadeMae), FormacaoMae, ProfissaoMae, SituacaoMae,
                                                TipoEE, Trim(NaturalidadeEE), Trim(NacionalidadeEE), FormacaoEE, ProfissaoEE, SituacaoEE,
                                                CodDistrito, CodConcelho, CodFreguesia,
                                                TipoEntidadeSubsidio, NumEntidadeSubsidio, EscalaoSubsidio, EscalaoAbono,
                                                TemComputador, TemInternet, TrabEstudante, EscalonamentoAse, TemNee, Despacho50, OutraCondicao,
                                                IDAnoCurricular, IDAnoCurricularNumero, 0, TurmaOuParticular, Observacoes,
                                                IdTipoContrato, False, 2, False,
                                                NomeEE, TipoDocEE, TipoDocNomeEE, NumDocEE, DataNascEE, SexoEE, NIFEE, MoradaEE, CPostalEE,
                                                FreguesiaEE, ConcelhoEE, DistritoEE, TelefoneEE, EmailEE,
                                                AlunoIdent.NFiscal, NumeroBeneficiario, AlunoIdent.NumUnicoMISI)
                Dados.Add(oE)

            End If
        Next

        Return Dados

    End Function

    ''' <summary>
    ''' Returns the Sigla of the nationality row whose key equals ID. Both ID 0 and an ID missing
    ''' from the list return "", which the callers treat as "no data" when deciding whether a parent
    ''' counts.
    ''' </summary>
    Public Function DaAbreviaturaPaisNaturalidadeNacionalidade(ID As Integer, ListaNacionalidade As List(Of DALMISI.Nacionalidade_Misi)) As String

        If ID <> 0 Then
            Dim obj As DALMISI.Nacionalidade_Misi

            obj = ListaNacionalidade.Find(Function(V) V.Pk_NacionalidadeMISI = ID)

            If obj IsNot Nothing Then Return obj.Sigla
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Constructs the entity from its key on each call, one database read per call. The list
    ''' overload below does the same lookup against memory.
    ''' </summary>
    Public Function DaCodigoFormacaoAcademica(IDFormacao As Integer) As Integer
        Dim obj As New DALMISI.FormacaoAcademica_Misi(IDFormacao)
        Return obj.CodFormacao
    End Function

    ''' <summary>
    ''' There is no guard for ID 0: it is searched like any other key. Any ID not in the list
    ''' returns 0.
    ''' </summary>
    Public Function DaCodigoFormacaoAcademica(ID As Integer, ListaFormacaoAcademica As List(Of DALMISI.FormacaoAcademica_Misi)) As Integer

        Dim obj As DALMISI.FormacaoAcademica_Misi
        obj = ListaFormacaoAcademica.Find(Function(V) V.Pk_FormacaoAcademicaMISI = ID)
        If obj IsNot Nothing Then Return obj.CodFormacao
        Return 0

    End Function

    ''' <summary>
    ''' Per-call entity lookup of the profession code by key, the database counterpart of the list
    ''' overload below.
    ''' </summary>
    Public Function DaCodigoProfissao(IDProfissao As Integer) As String
        Dim obj As New DALMISI.Profissao_Misi(IDProfissao)
        Return obj.CodProf
    End Function

    ''' <summary>
    ''' Both ID 0 and an ID missing from the list return "9998". For example, a parent with an unset
    ''' profession still exports "9998" rather than an empty string.
    ''' </summary>
    Public Function DaCodigoProfissao(ID As Integer, ListaProfissao As List(Of DALMISI.Profissao_Misi)) As String
        Dim obj As DALMISI.Profissao_Misi

        If ID <> 0 Then
            obj = ListaProfissao.Find(Function(V) V.Pk_ProfissaoMISI = ID)
            If obj IsNot Nothing Then
                Return obj.CodProf
            Else
                Return "9998"
            End If
        Else
            Return "9998"
        End If

    End Function

    ''' <summary>
    ''' Per-call entity lookup of the employment-situation code by key.
    ''' </summary>
    Public Function DaCodigoSituacaoEmprego(IDSituacao As Integer) As Integer
        Dim obj As New DALMISI.SituacaoEmprego_Misi(IDSituacao)
        Return obj.CodSitEmp

    End Function

    ''' <summary>
    ''' ID 0, or an ID missing from the list, returns 0.
    ''' </summary>
    Public Function DaCodigoSituacaoEmprego(ID As Integer, ListaSitEmprego As List(Of DALMISI.SituacaoEmprego_Misi)) As Integer

        Dim obj As DALMISI.SituacaoEmprego_Misi

        If ID <> 0 Then
            obj = ListaSitEmprego.Find(Function(V) V.Pk_SituacaoEmpregoMISI = ID)
            If obj IsNot Nothing Then Return obj.CodSitEmp
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Maps each enrolment ID of AnoLectivo to a '#'-separated string made of a result code, a
    ''' date, a school name and a school-type code. ProgramaProfissional is checked first, so it
    ''' wins when both flags are set. With both False, Ds stays an empty DataSet and Ds.Tables(0)
    ''' raises an exception, so callers must set one of the two.
    ''' </summary>
    Public Function DaValoresSituacaoMatriculaTodosAlunos(AnoLectivo As Integer, DataMaxima As String, ProgramaProfissional As Boolean, ProgramaRecorrente As Boolean, Secundario As Boolean) As Dictionary(Of Integer, String)

        Dim DictMatriculas As New Dictionary(Of Integer, String)

        Dim Ds As New DataSet
        If ProgramaProfissional Then
            ' Grouping by situation, situation date, enrolment date and enrolment ID gives one row
            ' per distinct combination of those four. An enrolment whose lines differ in situation
            ' or date gives several rows. The rows are ordered by ascending situation ID.
            Ds = DALProfissional.DB.Select(New SubSonic.Aggregate(DALProfissional.LinhaMatricula.Fk_SituacaoMatriculaColumn, "IDSituacao", AggregateFunction.GroupBy),
                    New SubSonic.Aggregate(DALProfissional.LinhaMatricula.DataSituacaoColumn, "DataSituacao", AggregateFunction.GroupBy),
                    New SubSonic.Aggregate(DALProfissional.Matricula.DataMatriculaColumn, "DataCriacao", AggregateFunction.GroupBy),
                    New SubSonic.Aggregate(DALProfissional.Matricula.Pk_MatriculaColumn, "IDMatricula", AggregateFunction.GroupBy)) _
                    .From(DALProfissional.LinhaMatricula.Schema) _
                    .InnerJoin(DALProfissional.Matricula.Pk_MatriculaColumn, DALProfissional.LinhaMatricula.Fk_MatriculaColumn) _
                    .InnerJoin(DALProfissional.OfertaTurno.Pk_OfertaTurnoColumn, DALProfissional.LinhaMatricula.Fk_OfertaTurnoColumn) _
                    .InnerJoin(DALProfissional.OfertaCurricular.Pk_OfertaCurricularColumn, DALProfissional.OfertaTurno.Fk_OfertaCurricularColumn) _
                    .InnerJoin(DALProfissional.Turma.Pk_TurmaColumn, DALProfissional.OfertaCurricular.Fk_TurmaColumn) _
                    .Where(DALProfissional.Turma.Columns.AnoLectivo).IsEqualTo(AnoLectivo) _
                    .OrderAsc(DALProfissional.LinhaMatricula.Columns.Fk_SituacaoMatricula) _
                    .ExecuteDataSet()
        ElseIf ProgramaRecorrente Then
            Ds = DALRecorrente.DB.Select(New SubSonic.Aggregate(DALRecorrente.LinhaMatricula.Fk_SituacaoMatriculaColumn, "IDSituacao", AggregateFunction.GroupBy),
                        New SubSonic.Aggregate(DALRecorrente.LinhaMatricula.DataSituacaoColumn, "DataSituacao", AggregateFunction.GroupBy),
                        New SubSonic.Aggregate(DALRecorrente.Matricula.DataMatriculaColumn, "DataCriacao", AggregateFunction.GroupBy),
                        New SubSonic.Aggregate(DALRecorrente.Matricula.Pk_MatriculaColumn, "IDMatricula", AggregateFunction.GroupBy)) _
                        .From(DALRecorrente.LinhaMatricula.Schema) _
                        .InnerJoin(DALRecorrente.Matricula.Pk_MatriculaColumn,
                                   DALRecorrente.LinhaMatricula.Fk_MatriculaColumn) _
                        .InnerJoin(DALRecorrente.OfertaTurno.Pk_OfertaTurnoColumn,
                                   DALRecorrente.LinhaMatricula.Fk_OfertaTurnoColumn) _
                        .InnerJoin(DALRecorrente.OfertaCurricular.Pk_OfertaCurricularColumn,
                                   DALRecorrente.OfertaTurno.Fk_OfertaCurricularColumn) _
                        .InnerJoin(DALRecorrente.Turma.Pk_TurmaColumn,
                                   DALRecorrente.OfertaCurricular.Fk_TurmaColumn) _
                       .Where(DALRecorrente.Turma.Columns.AnoLectivo).IsEqualTo(AnoLectivo) _
                       .OrderAsc(DALRecorrente.LinhaMatricula.Columns.Fk_SituacaoMatricula) _
                       .ExecuteDataSet()
        End If


        ' Only the first row of each enrolment is used, and thanks to the ascending order that is
        ' its lowest situation ID. For example, an enrolment with lines in situations 3 and 5
        ' yields the transfer string, and its situation-5 row is ignored.
        For Each dr As DataRow In Ds.Tables(0).Rows

            Dim DataSituacao As String = ""
            If Not DictMatriculas.ContainsKey(CInt(dr("IDMatricula"))) Then
                ' Default kept when no case below matches or when a matching case leaves the value
                ' unchanged.
                Dim ResultadoAno As String = "0###"
                Dim IDSituacao As Integer = dr.Try("IDSituacao", 0)
                '1 – Disciplinas com avaliação inferior a 10 e/ou desistência, sendo necessário voltar a inscrever-se no mesmo ano
                '2 – Reprovado por Faltas
                Select Case True
                    ' Cases are tested top to bottom, so order decides overlaps. Situation 11 with
                    ' the recurrent flag is caught before the general 11 case; both give the same
                    ' text. Situation 8 matches only with the professional flag; under the
                    ' recurrent flag it stays "0###".
                    Case IDSituacao = 2
                        ' a data de situação é a data da situação
                        If dr("DataSituacao") IsNot DBNull.Value Then DataSituacao = CStr(dr("DataSituacao"))
                        ' For example, a DataSituacao stored as a date becomes its CStr text,
                        ' giving "7#<that text>##", with empty school and type fields.
                        ResultadoAno = CStr(7) & "#" & DataSituacao & "##"
                    Case IDSituacao = 3
                        ' 3 Dados da transferência
                        If dr("DataSituacao") IsNot DBNull.Value Then DataSituacao = CStr(dr("DataSituacao"))
                        Dim Tipo As Integer = 8
                        If ProgramaProfissional Then
                            ' The transfer record is loaded by the enrolment's foreign key and its
                            ' school type by Fk_TipologiaEscolaMISI. The result fills all four
                            ' fields, e.g. "8#<date>#<NomeEscola>#<CodigoMISI>".
                            Dim ot As New DALProfissional.MatriculaTransferida(DALProfissional.MatriculaTransferida.Columns.Fk_Matricula, CInt(dr("IDMatricula")))
                            Dim IDEscolaTipoEstab = New DALProfissional.TipologiaEscolaMISI(ot.Fk_TipologiaEscolaMISI)
                            ResultadoAno = CStr(Tipo) & "#" & DataSituacao & "#" & ot.NomeEscola & "#" & CStr(IDEscolaTipoEstab.CodigoMISI)
                        ElseIf ProgramaRecorrente Then
                            Dim ot As New DALRecorrente.MatriculaTransferida(DALRecorrente.MatriculaTransferida.Columns.Fk_Matricula, CInt(dr("IDMatricula")))
                            Dim IDEscolaTipoEstab = New DALRecorrente.TipologiaEscolaMISI(ot.Fk_TipologiaEscolaMISI)
                            ResultadoAno = CStr(Tipo) & "#" & DataSituacao & "#" & ot.NomeEscola & "#" & CStr(IDEscolaTipoEstab.CodigoMISI)
                        End If
                    Case {1, 6, 7}.Contains(IDSituacao)
                        'Mat. Aguarda confirmação pela Escola de Origem  1
                        ' a data de situação é a data de criação da matrícula
                        If dr("DataCriacao") IsNot DBNull.Value Then DataSituacao = CStr(dr("DataCriacao"))
                        ' For situations 1, 6 and 7 the date comes from DataCriacao, the enrolment
                        ' date, not from the situation date.
                        ResultadoAno = "1#" & DataSituacao & "##"
                    Case IDSituacao = 4
                        '    4 – Matrícula recusada pela secretaria
                        If dr("DataSituacao") IsNot DBNull.Value Then DataSituacao = CStr(dr("DataSituacao"))
                        ResultadoAno = CStr(11) & "#" & DataSituacao & "##"
                    Case IDSituacao = 5 AndAlso (ProgramaProfissional Or ProgramaRecorrente)
                        ' Gives "5###" only when the dataset holds exactly one row for this
                        ' enrolment. An enrolment with two situation-5 lines on different dates
                        ' has two grouped rows and keeps "0###".
                        If Ds.Tables(0).Select("IDMatricula = " & CInt(dr("IDMatricula")) & "").Length = 1 Then
                            ResultadoAno = "5###"
                        End If
                    Case IDSituacao = 10
                        '10 – Anulada pelo aluno antes da confirmação da escola de origem
                        If dr("DataSituacao") IsNot DBNull.Value Then DataSituacao = CStr(dr("DataSituacao"))
                        ResultadoAno = CStr(6) & "#" & DataSituacao & "##"
                    Case IDSituacao = 11 And ProgramaRecorrente
                        If dr("DataSituacao") IsNot DBNull.Value Then DataSituacao = CStr(dr("DataSituacao"))
                        ResultadoAno = CStr(15) & "#" & DataSituacao & "##"
                    Case IDSituacao = 8 And ProgramaProfissional
                        If dr("DataSituacao") IsNot DBNull.Value Then DataSituacao = CStr(dr("DataSituacao"))
                        ResultadoAno = CStr(15) & "#" & DataSituacao & "##"
                    Case IDSituacao = 11
                        If dr("DataSituacao") IsNot DBNull.Value Then DataSituacao = CStr(dr("DataSituacao"))
                        ResultadoAno = CStr(15) & "#" & DataSituacao & "##"
                End Select

                ' Added under the same key that ContainsKey tested above, so a later row of the
                ' same enrolment is skipped rather than overwriting this value.
                DictMatriculas.Add(dr.Try("IDMatricula", 0), ResultadoAno)
            End If
        Next

        Return DictMatriculas

    End Function

    Public Function DaValoresSituacaoMatriculaTodosAlunosEFA(DataMaxima As String, ListaAlunos As List(Of DTODadosAlunoMISI)) As Dictionary(Of Integer, String)

        Dim DictMatriculas As New Dictionary(Of Integer, String)

        Dim ListaAlunosAgrupados As New List(Of Integer)
        For Each ale As DTODadosAlunoMISI In ListaAlunos
            If Not ListaAlunosAgrupados.Contains(ale.PK_Matricula) Then ListaAlunosAgrupados.Add(ale.PK_Matricula)
        Next

        Return DictMatriculas

    End Function

    ''' <summary>
    ''' Returns the MISI class code for IDTurma from the map of the programme chosen by the flags,
    ''' or "" when the class is not in that map. AnoLetivo matters only when the map is built for
    ''' the first time.
    ''' </summary>
    Public Function ConstroiCodigoTurmaParaMISI(AnoLetivo As Integer, IDTurma As Integer, Profissional As Boolean, EFA As Boolean, Recorrente As Boolean) As String

        Dim Res As String = ""

        ' The first True flag wins, in the order EFA, Profissional, Recorrente. With all three
        ' False, the result is "".
        Select Case True
            Case EFA
                ConstroiListaCodigosTurmasParaMISI_EFA(1)
                If UtilXml._ListaCodigosTurmaMisiEFA.ContainsKey(IDTurma) Then
                    Res = UtilXml._ListaCodigosTurmaMisiEFA.Item(IDTurma)
                End If

            Case Profissional
                ' The map is built for AnoLetivo on the first call. Later calls reuse it
                ' unchanged, even for another year, unless something sets
                ' UtilXml._ListaCodigosTurmaMisiProfissional back to Nothing.
                ConstroiListaCodigosTurmasParaMISI_Profissional(AnoLetivo, 1)
                If UtilXml._ListaCodigosTurmaMisiProfissional.ContainsKey(IDTurma) Then
                    Res = UtilXml._ListaCodigosTurmaMisiProfissional.Item(IDTurma)
                End If

            Case Recorrente
                ConstroiListaCodigosTurmasParaMISI_Recorrente(AnoLetivo, 1)
                If UtilXml._ListaCodigosTurmaMisiRecorrente.ContainsKey(IDTurma) Then
                    Res = UtilXml._ListaCodigosTurmaMisiRecorrente.Item(IDTurma)
                End If

        End Select

        Return Res
    End Function

    Public Sub ConstroiListaCodigosTurmasParaMISI_EFA(IDEscola As Integer)

    End Sub

    ''' <summary>
    ''' Fills UtilXml._ListaCodigosTurmaMisiProfissional with a code for every professional class of
    ''' AnoLectivo. Because the dictionary lives on UtilXml and is built only while that field is
    ''' Nothing, it outlasts this instance and is shared with every other caller.
    ''' </summary>
    Public Sub ConstroiListaCodigosTurmasParaMISI_Profissional(AnoLectivo As Integer, IDEscola As Integer)

        If UtilXml._ListaCodigosTurmaMisiProfissional Is Nothing Then

            ' The dictionary is assigned before the query runs. If the query throws, the field
            ' stays an empty dictionary and later calls skip the build, so every lookup then
            ' returns "".
            UtilXml._ListaCodigosTurmaMisiProfissional = New Dictionary(Of Integer, String)

            Dim UtilService As New Services.GLOBAL_.UtilService
            Dim Ano As Integer
            Dim TurmaNome As String
            Dim TurmaID As Integer
            Dim Res As String

            ' Only the class ID, name and year ID are needed; the selection is filtered by year
            ' alone.
            Dim Ds As DataSet = DALProfissional.DB.Select(DALProfissional.Turma.Columns.Pk_Turma & " AS IDTurma",
                                            DALProfissional.Turma.Columns.Designacao & " AS NomeTurma",
                                            DALProfissional.Turma.Columns.Fk_Ano & " AS IDAno").From(DALProfissional.Turma.Schema) _
                                                    .Where(DALProfissional.Turma.Columns.AnoLectivo).IsEqualTo(AnoLectivo) _
                                                    .ExecuteDataSet()

            For Each dr As DataRow In Ds.Tables(0).Rows
                Res = ""
                ' TryGetValue falls back to 0 for a NULL ID and to "" for a NULL name.
                TurmaID = UtilService.TryGetValue(Of Integer)(dr("IDTurma"), 0)
                TurmaNome = UtilService.TryGetValue(Of String)(dr("NomeTurma"), "")

                Ano = UtilService.TryGetValue(Of Integer)(dr("IDAno"), 0)
                ' Year IDs 14, 15 and 16 become PROF_1_, PROF_2_ and PROF_3_ plus the class name,
                ' e.g. 15 with name "B" gives "PROF_2_B". Any other year ID is still added to the
                ' map, with an empty code.
                Select Case Ano
                    Case 14 : Res = "PROF_1_" & TurmaNome
                    Case 15 : Res = "PROF_2_" & TurmaNome
                    Case 16 : Res = "PROF_3_" & TurmaNome
                End Select

                ' The first row wins for a repeated class ID, and later rows with the same ID are
                ' ignored.
                If Not UtilXml._ListaCodigosTurmaMisiProfissional.ContainsKey(TurmaID) Then
                    UtilXml._ListaCodigosTurmaMisiProfissional.Add(TurmaID, Res)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Fills UtilXml._ListaCodigosTurmaMisiRecorrente once, like the professional map, but the
    ''' prefix also depends on the course type of each class. That means one call to MISIService per
    ''' class in years 14 to 16.
    ''' </summary>
    Public Sub ConstroiListaCodigosTurmasParaMISI_Recorrente(AnoLectivo As Integer, IDEscola As Integer)

        If UtilXml._ListaCodigosTurmaMisiRecorrente Is Nothing Then

            UtilXml._ListaCodigosTurmaMisiRecorrente = New Dictionary(Of Integer, String)

            Dim UtilService As New Services.GLOBAL_.UtilService

            ' MISIService provides the course type of each recurrent class through
            ' DaTipoDoCursoPelaTurma_Recorrente.
            Dim MISI As New Services.EnsinoSecundario.MISIService

            Dim Ano As Integer
            Dim TurmaNome As String
            Dim TurmaID As Integer
            Dim Res As String
            Dim tip As String = ""
            Dim Ds As DataSet = DALRecorrente.DB.Select(DALRecorrente.Turma.Columns.Pk_Turma & " AS IDTurma",
                                                   DALRecorrente.Turma.Columns.Designacao & " AS NomeTurma",
                                                   DALRecorrente.Turma.Columns.Fk_Ano & " AS IDAno").From(DALRecorrente.Turma.Schema) _
                                           .Where(DALRecorrente.Turma.Columns.AnoLectivo).IsEqualTo(AnoLectivo) _
                                           .ExecuteDataSet()

            For Each dr As DataRow In Ds.Tables(0).Rows
                Res = ""
                TurmaID = UtilService.TryGetValue(Of Integer)(dr("IDTurma"), 0)
                TurmaNome = UtilService.TryGetValue(Of String)(dr("NomeTurma"), "")
                Ano = UtilService.TryGetValue(Of Integer)(dr("IDAno"), 0)
                Select Case Ano
                    Case 14   ' 10
                        ' tip is reassigned before every use, so a value left over from an earlier
                        ' class never leaks into this one.
                        tip = MISI.DaTipoDoCursoPelaTurma_Recorrente(TurmaID)

                        ' Course type "CH", "T" and "A" select RecSecCH_, RecSecTec_ and
                        ' RecSecArt_; anything else gives RecSec_. For example, year ID 15, type
                        ' "T" and class "B" give "RecSecTec_11_B".
                        Select Case tip
                            Case "CH" : Res = "RecSecCH_10_" & TurmaNome
                            Case "T" : Res = "RecSecTec_10_" & TurmaNome
                            Case "A" : Res = "RecSecArt_10_" & TurmaNome
                            Case Else : Res = "RecSec_10_" & TurmaNome
                        End Select

                    Case 15    ' 11
                        tip = MISI.DaTipoDoCursoPelaTurma_Recorrente(TurmaID)
                        Select Case tip
                            Case "CH" : Res = "RecSecCH_11_" & TurmaNome
                            Case "T" : Res = "RecSecTec_11_" & TurmaNome
                            Case "A" : Res = "RecSecArt_11_" & TurmaNome
                            Case Else : Res = "RecSec_11_" & TurmaNome
                        End Select

                    Case 16  ' 12
                        tip = MISI.DaTipoDoCursoPelaTurma_Recorrente(TurmaID)
                        Select Case tip
                            Case "CH" : Res = "RecSecCH_12_" & TurmaNome
                            Case "T" : Res = "RecSecTec_12_" & TurmaNome
                            Case "A" : Res = "RecSecArt_12_" & TurmaNome
                            Case Else : Res = "RecSec_12_" & TurmaNome
                        End Select
                End Select

                ' As in the professional map, other year IDs get an empty code and a repeated
                ' class ID keeps its first entry.
                If Not UtilXml._ListaCodigosTurmaMisiRecorrente.ContainsKey(TurmaID) Then
                    UtilXml._ListaCodigosTurmaMisiRecorrente.Add(TurmaID, Res)
                End If
            Next
        End If

    End Sub

    Public Function Da_Tipo_Curso_EFA(IDTurma As Integer) As List(Of Integer)
        Dim Res As New List(Of Integer)

        Res.Add(0)
        Res.Add(0)

        Return Res

    End Function


End Class
