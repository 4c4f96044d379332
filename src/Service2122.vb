' Builds one export record per matriculation row for a MISI export moment, grouping each student's
' identification, parents, guardian, enrolment situation, classes, grades and absences.
' GetMatriculas supplies the rows that drive everything; the distinct ids taken from them feed
' bulk loads of identifications, guardians, grades, absences, transfers and MISI reference tables.
' Each reference table is then queried once with an IN list rather than per student, so every id
' list must be complete before its query runs. The main loop only reads these in-memory tables and
' dictionaries, along with SharedVars for the export year, the export window dates and the
' nifBrirelin switch. Rows can be skipped for a missing identification, a missing grade line, or
' several situation and date rules, so the result may hold fewer records than there are
' matriculations.
Imports InovarDal
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data

Partial Public Class Service2122

    ''' <summary>
    ''' The momento value picks the grade column and assessment type: 2 gives Nota1P/"P1", 3 gives
    ''' Nota2P/"P2" and 4 gives Nota3P/"P3". Moment 4 also loads exam and final grades, fixes the
    ''' situation date and uses GetSituacaoMomento4. Any other value leaves tipoAval and the grade
    ''' unset. The result is a new list holding one record per matriculation row that passes every
    ''' skip rule.
    ''' </summary>
    Public Function GenerateInfoAlunos(momento As Int32) As List(Of MomentoXInfo2122.AlunosExportacaoMomentoX)

        ' This service is used only to build the MISI turma code from the export year and a turma
        ' id, in both the vocational and the normal class branches.
        Dim misiService As New InovarServices.GLOBAL_.ExportacaoMISIService

        'retorna uma lista de alunos com todos os dados que retornámos da BD associados
        Dim matriculas As DataTable = GetMatriculas()
        ' With no matriculations there are no ids for the IN queries below, so an empty list is
        ' returned before any other query runs.
        If matriculas.Rows.Count = 0 Then
            Return New List(Of MomentoXInfo2122.AlunosExportacaoMomentoX)
        End If

        ' Each list holds the distinct values of one column of the matriculation table. Turma's
        ' Fk_Escola is read from the same table, so each matriculation row also carries its
        ' turma's school.
        Dim alunos As List(Of Int32) = InovarMais.Core.Extensions.Data.DataTables.Distinct(matriculas, DALENSINOBASICO.Matricula.Columns.Fk_Aluno)
        Dim matriculaIDs As List(Of Int32) = InovarMais.Core.Extensions.Data.DataTables.Distinct(matriculas, DALENSINOBASICO.Matricula.Columns.Pk_Matricula)
        Dim encarregadosEducacao As List(Of Int32) = InovarMais.Core.Extensions.Data.DataTables.Distinct(matriculas, DALENSINOBASICO.Matricula.Columns.Fk_EncarregadoEducacao)
        Dim escolas As List(Of Int32) = InovarMais.Core.Extensions.Data.DataTables.Distinct(matriculas, DALENSINOBASICO.Turma.Columns.Fk_Escola)

        ' This is a second guard for the case where rows exist but yield no student or
        ' matriculation ids. The result is again an empty list rather than Nothing.
        If Not alunos.Any OrElse Not matriculaIDs.Any() Then
            Return New List(Of MomentoXInfo2122.AlunosExportacaoMomentoX)
        End If

        ' These rows are counted later, per student and nivel, to fill numeroMatriculas. Only the
        ' students in this export are loaded.
        Dim numeroMatriculas As DataTable = GetNumeroDeMatriculasAlunos(alunos)

        'BUSCAR TABELA IDENT ESCOLAS AGRUPAMENTO
        Dim agrupamentos As List(Of DALIDENT.EscolasAgrupamento) = (New DALIDENT.EscolasAgrupamentoCollection).Where(DALIDENT.EscolasAgrupamento.Columns.Pk_EscolaAgrupamento, SubSonic.Comparison.[In], escolas).Load().GetList()

        ' State Transfered
        Dim avaliacoesNota As List(Of InovarServices.EnsinoBasico.Vocacional.AvaliacaoService.AvaliacaoAlunoModulo) = (New InovarServices.EnsinoBasico.Vocacional.AvaliacaoService).ListarAvaliacoesEntre(SharedVars.DataInicioExportacao, SharedVars.DataExportacao)
        ' Each row here joins a matriculation to a turma and a discipline line, with grade
        ' columns, MISI discipline codes, parameters and a TurmaPrincipal column. The
        ' non-vocational class branch filters it by Pk_Matricula.
        Dim ultimasAvaliacoes As DataTable = GetAvaliacoes(matriculaIDs)

        ' All turmas of the export year are mapped from Pk_Turma to Fk_Ano. The map is used only
        ' to find the ano of a student's principal turma for the nifBrirelin merge.
        Dim query = DALENSINOBASICO.DB.Select(DALENSINOBASICO.Turma.Columns.Pk_Turma, DALENSINOBASICO.Turma.Columns.Fk_Ano).From(DALENSINOBASICO.Turma.Schema).Where(DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar).ExecuteDataSet.Tables(0)
        Dim anoTurma = InovarMais.Core.Extensions.Data.DataTables.ToDictionary(Of Int32, Int32)(query, DALENSINOBASICO.Turma.Columns.Pk_Turma, DALENSINOBASICO.Turma.Columns.Fk_Ano)

        '-----------------------------
        'CLASSIFICACOES
        '-----------------------------
        Dim notasExame As New Dictionary(Of Int32, ClassificacaoExameEFinal)
        ' Exam and final grades are needed only at moment 4. Every other moment keeps the empty
        ' dictionary, which is never read outside the moment 4 block.
        If momento = 4 Then
            notasExame = GetNotasExame(matriculaIDs)
        End If

        ' These four dictionaries are keyed by linha de matricula id. The first two hold per-line
        ' absences for the moment grade, and the "T" pair holds the totals placed on the final
        ' grade record.
        Dim faltasInjustificadas As Dictionary(Of Int32, Int32) = GetFaltasInjustificadas(matriculaIDs)
        Dim faltasJustificadas As Dictionary(Of Int32, Int32) = GetFaltasJustificadas(matriculaIDs)
        Dim faltasInjustificadasT As Dictionary(Of Int32, Int32) = GetFaltasInjustificadasTotais(matriculaIDs)
        Dim faltasJustificadasT As Dictionary(Of Int32, Int32) = GetFaltasJustificadasTotais(matriculaIDs)

        ' These dictionaries use a string key of the form "AlunoId#MatrizModuloVocacionalId", for
        ' example "1523#88". The key built in the vocational loop must match this format exactly,
        ' or every lookup falls back to 0.
        Dim faltasInjustificadasModulos As Dictionary(Of String, Int32) = GetFaltasInjustificadasModulos(matriculaIDs)
        Dim faltasJustificadasModulos As Dictionary(Of String, Int32) = GetFaltasJustificadasModulos(matriculaIDs)
        ' A vocational turma is exported only if it appears in this table. Its rows also supply,
        ' per turma and curricular matrix, the MISI discipline code and parameter.
        Dim equivalenciasTurmas As DataTable = GetEquivalenciasMISIVocacional()

        ' The ids of matriculations whose situation is 3, the value the loop treats as
        ' transferred, are taken from the in-memory table. This limits the transfer query to
        ' matriculations that can need a destination.
        Dim idMatriculasComTransferencia = (
            From x In matriculas.Select($"{DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula} = 3")
            Select x.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)
        ).Distinct

        ' The transfers are loaded once and then found per row by Fk_Matricula. A transferred row
        ' with no entry here is still exported, but with no destination or school name.
        Dim matriculasTransferencias As List(Of DALENSINOBASICO.MatriculaTransferida) = (New DALENSINOBASICO.MatriculaTransferidaCollection).Where(DALENSINOBASICO.MatriculaTransferida.Columns.Fk_Matricula, SubSonic.Comparison.[In], idMatriculasComTransferencia).Load().GetList()

        '-----------------------------
        'Niveis List
        '-----------------------------
        Dim niveis As List(Of INivel) = (New Niveis.Loader).GetAllNivelData2122(SharedVars.AnoExportar)

        '-----------------------------
        'IDENT
        '-----------------------------
        'Get Ident ASAP and prepare information
        'This is needed before the main loop so we can query the limited codigo posals EnsinoBasico
        Dim identificacoes As DataTable = GetIdentificacoes(alunos)

        ' These id lists are built from the student identifications and then extended with
        ' guardian ids further down. Each reference table below is then loaded once with a single
        ' IN query.
        Dim idsCodigosPostais As List(Of Int32) = InovarMais.Core.Extensions.Data.DataTables.Distinct(identificacoes, DALIDENT.IdentAluno.Columns.Id_Codigo_Postal)
        Dim idsFreguesias As List(Of Int32) = InovarMais.Core.Extensions.Data.DataTables.Distinct(identificacoes, DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia)

        ' Six student columns are pooled into one nationality list: the student's own country and
        ' nationality plus the father's and mother's. Guardian nationality ids are appended later,
        ' and the plain concatenation can repeat values, which an IN filter tolerates.
        Dim idsNacionalidades As List(Of Int32) = InovarMais.Core.Extensions.Data.DataTables.Distinct(identificacoes, DALIDENT.IdentAluno.Columns.Id_NaturalidadePais).ToList
        idsNacionalidades.AddRange(InovarMais.Core.Extensions.Data.DataTables.Distinct(identificacoes, DALIDENT.IdentAluno.Columns.Id_Nacionalidade).ToList)
        idsNacionalidades.AddRange(InovarMais.Core.Extensions.Data.DataTables.Distinct(identificacoes, DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai).ToList)
        idsNacionalidades.AddRange(InovarMais.Core.Extensions.Data.DataTables.Distinct(identificacoes, DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai).ToList)
        idsNacionalidades.AddRange(InovarMais.Core.Extensions.Data.DataTables.Distinct(identificacoes, DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae).ToList)
        idsNacionalidades.AddRange(InovarMais.Core.Extensions.Data.DataTables.Distinct(identificacoes, DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae).ToList)

        ' Father and mother education levels share one list, so one academic formation query
        ' serves both parents and the guardian.
        Dim idsNiveis As List(Of Int32) = InovarMais.Core.Extensions.Data.DataTables.Distinct(identificacoes, DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai).ToList
        idsNiveis.AddRange(InovarMais.Core.Extensions.Data.DataTables.Distinct(identificacoes, DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae).ToList)

        ' The father's and mother's profession and employment situation codes are merged the same
        ' way. The guardian's codes are added after the guardian rows load.
        Dim idsProfissao As List(Of Int32) = InovarMais.Core.Extensions.Data.DataTables.Distinct(identificacoes, DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai).ToList
        idsProfissao.AddRange(InovarMais.Core.Extensions.Data.DataTables.Distinct(identificacoes, DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae).ToList)
        Dim idsSituacaoEmp As List(Of Int32) = InovarMais.Core.Extensions.Data.DataTables.Distinct(identificacoes, DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai).ToList
        idsSituacaoEmp.AddRange(InovarMais.Core.Extensions.Data.DataTables.Distinct(identificacoes, DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae).ToList)

        '-----------------------------
        'ENCARREGADO DE EDUCAÇÃO
        '-----------------------------
        'Coisas q influenciam a info_ processa * todas as entradas de q * matriculas frequenta 
        'cada matricula frequenta pode ter EE diferente - não devia haver mas existe. Então buscamos todas as matriculas associadas
        Dim encarregados As DataTable = GetEEs(encarregadosEducacao)

        'Cache more ids to pass down to the database I 
        'Naturalidades/Nacionalidades
        idsNacionalidades.AddRange(InovarMais.Core.Extensions.Data.DataTables.Distinct(encarregados, DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade).ToList)
        ' These appends must happen before the reference queries below. A guardian id missing from
        ' a list makes its later lookup find nothing in the loaded collection.
        idsNacionalidades.AddRange(InovarMais.Core.Extensions.Data.DataTables.Distinct(encarregados, DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade).ToList)

        'Niveis Academicos
        idsNiveis.AddRange(InovarMais.Core.Extensions.Data.DataTables.Distinct(encarregados, DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional).ToList)
        'Profissao Socio
        idsProfissao.AddRange(InovarMais.Core.Extensions.Data.DataTables.Distinct(encarregados, DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao).ToList)
        'Situacao Emprego
        idsSituacaoEmp.AddRange(InovarMais.Core.Extensions.Data.DataTables.Distinct(encarregados, DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego).ToList)
        ' Guardian postal codes join the student ones, so a single postal code query covers both.
        idsCodigosPostais.AddRange(InovarMais.Core.Extensions.Data.DataTables.Distinct(encarregados, DALIDENT.EncarregadoEducacao.Columns.Fk_CodigoPostal).ToList)


        'Only get infomration of the ones we need
        'Small optimization...
        '-------------------------------------
        'CACHEAR candidatos a retrieve
        '-------------------------------------
        Dim codigosPostais As List(Of DALMISI.T_Codigos_Postai) = (New DALMISI.T_Codigos_PostaiCollection).Where(DALMISI.T_Codigos_Postai.Columns.Id, SubSonic.Comparison.[In], idsCodigosPostais).Load().GetList()

        ' The parish rows are loaded only for idsFreguesias. GetDistritoConcelhoFreguesia later
        ' turns a parish id into a parish, municipality and district triple from this list.
        Dim freguesias As List(Of DALMISI.Freguesias_Misi) = (New DALMISI.Freguesias_MisiCollection).Where(DALMISI.Freguesias_Misi.Columns.Pk_FreguesiasMISI, SubSonic.Comparison.[In], idsFreguesias).Load().GetList()

        ' One nationality collection serves naturality and nationality for the student, both
        ' parents and the guardian.
        Dim nacionalidades As List(Of DALMISI.Nacionalidade_Misi) = (New DALMISI.Nacionalidade_MisiCollection).Where(DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.[In], idsNacionalidades).Load().GetList()

        ' The formation, profession and employment lists are loaded here from the pooled id lists,
        ' and each is searched in memory inside the loop.
        Dim formaçõesAcademicas As List(Of DALMISI.FormacaoAcademica_Misi) = (New DALMISI.FormacaoAcademica_MisiCollection).Where(DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.[In], idsNiveis).Load().GetList()

        ' Professions for the father, mother and guardian all come from this one load, matched by
        ' Pk_ProfissaoMISI.
        Dim profissoes As List(Of DALMISI.Profissao_Misi) = (New DALMISI.Profissao_MisiCollection).Where(DALMISI.Profissao_Misi.Columns.Pk_ProfissaoMISI, SubSonic.Comparison.[In], idsProfissao).Load().GetList()

        ' Employment situations are matched by Pk_SituacaoEmpregoMISI in the same way.
        Dim situacoesEmprego As List(Of DALMISI.SituacaoEmprego_Misi) = (New DALMISI.SituacaoEmprego_MisiCollection).Where(DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.[In], idsSituacaoEmp).Load().GetList()

        ' Kinship types are loaded without any filter, because the guardian Tipo ids are never
        ' collected.
        Dim parentescos As List(Of DALMISI.Parentesco_Misi) = (New DALMISI.Parentesco_MisiCollection).Load().GetList()

        'Get the groups the student might be in
        Dim dicionarioDeAgrupadores As Dictionary(Of Int32, Int32) =
            AgrupadorDeTurmas.GetDicionarioDeAgrupacoes2

        'Init object
        Dim listaAlunosExport As New List(Of MomentoXInfo2122.AlunosExportacaoMomentoX)

        '---------------------------------------
        ' Iterate
        '---------------------------------------
        For Each linhaMatricula As DataRow In matriculas.Rows

            ' Each matriculation row yields at most one record. A missing column value falls back
            ' to 0, and an id of 0 simply matches nothing in the lookups below.
            Dim idMatricula As Int32 = linhaMatricula.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)

            ' The student id links the row to the identification row, the enrolment counts and the
            ' other matriculations of the same student in the transfer check.
            Dim aluno As Int32 = linhaMatricula.Try(DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
            ' This guardian id is taken per matriculation, so two matriculations of the same
            ' student can export different guardians.
            Dim EE As Int32 = linhaMatricula.Try(DALENSINOBASICO.Matricula.Columns.Fk_EncarregadoEducacao, 0)
            ' The school id is read from the joined turma columns of this same row.
            Dim escola As Int32 = linhaMatricula.Try(DALENSINOBASICO.Turma.Columns.Fk_Escola, 0)

            ' The school is matched against the agrupamento rows by their primary key. Its
            ' CodigoEscolaMISI becomes the exported school code further down.
            Dim agrupamentoEscola As DALIDENT.EscolasAgrupamento = agrupamentos.Find(Function(x) x.Pk_EscolaAgrupamento = escola)

            Dim rowsIdents = identificacoes.Select($"{DALIDENT.IdentAluno.Columns.Pk_IdentAluno} = {aluno}")
            ' A student with no identification row is skipped entirely, with no partial record
            ' added.
            If rowsIdents.Count = 0 Then
                Continue For
            End If

            ' The first matching identification row is used if several match.
            Dim identificacao As DataRow = rowsIdents.FirstOrDefault

            '--------------------------------------
            ' Create Record Aluno
            '--------------------------------------
            Dim AlunoAtual As New MomentoXInfo2122.AlunosExportacaoMomentoX

            'Retrieve only once
            AlunoAtual.nome = identificacao.Try(DALIDENT.IdentAluno.Columns.Nome)

            'Tipo Documento:
            'Nota: Acertar o numero de BI/CC/Passaporte
            AlunoAtual.tipoBi = CType(identificacao.Try(DALIDENT.IdentAluno.Columns.Id_TipoDocIdent, 0), TipoDocumento)
            ' There are three paths for the document. A bi keeps the raw number and computes its
            ' digit with DaDigitoBI. A cc sends the number through DaControloCC, whose first
            ' element is stored as the control digit and whose last as the number. Any other type
            ' keeps the raw number with no control digit.
            If AlunoAtual.tipoBi = TipoDocumento.bi Then
                AlunoAtual.bi = identificacao.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent)
                AlunoAtual.digitoControlo = DaDigitoBI(AlunoAtual.bi)
            ElseIf AlunoAtual.tipoBi = TipoDocumento.cc Then
                ' BI tem de ter 8 caracteres 'ex: "5535464"
                Dim digControl = DaControloCC(identificacao.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent))
                ' For the cc path, digitoControlo and bi come from the same DaControloCC result,
                ' so the stored number may differ from the raw database value.
                AlunoAtual.digitoControlo = digControl.First
                AlunoAtual.bi = digControl.Last
            Else
                AlunoAtual.bi = identificacao.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent)
            End If

            'id matricula
            AlunoAtual.numMatriculaEletronica = Service.DaIdMatriculaMISIStringToInteger(linhaMatricula.Try(Of String)(DALENSINOBASICO.Matricula.Columns.IDMatriculaMISI, "0"), "-")

            'Retrieve only once
            AlunoAtual.nascimento = identificacao.Try(Of Date)(DALIDENT.IdentAluno.Columns.Nascimento, New Date(1900, 1, 1)).To_ddmmyyyy_ZeroPadded

            'Retrieve only once
            AlunoAtual.sexo = identificacao.Try(DALIDENT.IdentAluno.Columns.Sexo)

            'Retrieve only once
            AlunoAtual.nivel = niveis.Find(Function(x) x.pkMatricula = idMatricula)

            '------------------------
            'Dados de Contacto
            '------------------------
            AlunoAtual.rContacto.morada = identificacao.Try(DALIDENT.IdentAluno.Columns.Residencia)

            ' The postal code id defaults to 0 when absent, and GetFullCP then searches the
            ' preloaded postal codes for it.
            Dim idCodigoPostal As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.Id_Codigo_Postal, 0)
            AlunoAtual.rContacto.cp = GetFullCP(idCodigoPostal, codigosPostais)

            Dim idFreguesia As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia, 0)
            ' The tuple order is fixed: Item1 is the parish, Item2 the municipality and Item3 the
            ' district, and the guardian block relies on the same order.
            Dim dcf As Tuple(Of String, String, String) = GetDistritoConcelhoFreguesia(idFreguesia, freguesias)
            AlunoAtual.rContacto.freguesia = dcf.Item1
            AlunoAtual.rContacto.concelho = dcf.Item2
            AlunoAtual.rContacto.distrito = dcf.Item3

            ' The exported naturality comes from Id_NaturalidadePais, one of the six columns
            ' pooled into idsNacionalidades.
            Dim idNacionalidadeAluno As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.Id_NaturalidadePais, 0)
            AlunoAtual.naturalidade = GetNacionalidade(idNacionalidadeAluno, nacionalidades)

            Dim idNacionalidade As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade, 0)
            AlunoAtual.nacionalidade = GetNacionalidade(idNacionalidade, nacionalidades)

            'standardize telephone numbers
            Dim telefoneAluno As String = identificacao.Try(Of String)(DALIDENT.IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim()
            ' IsNumeric accepts a leading plus sign, as in "+351912345678", so the StartsWith
            ' checks are what keep international forms out.
            If IsNumeric(telefoneAluno) AndAlso Not telefoneAluno.StartsWith("+") AndAlso Not telefoneAluno.StartsWith("00") Then
                ' Spaces are removed and the first 9 characters kept, so "912 345 678" becomes
                ' "912345678". A non-numeric value, or one starting with + or 00, leaves the phone
                ' unset.
                AlunoAtual.rContacto.telefone = Left(telefoneAluno, 9)
            End If

            ' The email is copied as stored, with no normalisation.
            AlunoAtual.rContacto.email = identificacao.Try(DALIDENT.IdentAluno.Columns.Email)

            '------------------------
            'PAI
            '------------------------
            Dim idNaturalidadePai As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai, 0)
            ' Father data comes from columns of the student identification row, not from a
            ' separate person table. Each id defaults to 0 when missing.
            AlunoAtual.rPai.naturalidade = GetNacionalidade(idNaturalidadePai, nacionalidades)

            Dim idNacionalidadePai As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai, 0)
            AlunoAtual.rPai.nacionalidade = GetNacionalidade(idNacionalidadePai, nacionalidades)

            Dim idFormacaoPai As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai, 0)
            ' Formation, profession and employment are resolved against lists that already contain
            ' these ids, because they were pooled before the queries ran.
            AlunoAtual.rPai.formacaoAcademica = GetFormacaoAcademica(idFormacaoPai, formaçõesAcademicas)

            Dim idProfissaoPai As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai, 0)
            AlunoAtual.rPai.profissao = GetProfissao(idProfissaoPai, profissoes)

            Dim idSitEmpPai As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai, 0)
            AlunoAtual.rPai.sitEmprego = GetSituacaoEmprego(idSitEmpPai, situacoesEmprego)

            ' A missing deceased flag is exported as False.
            AlunoAtual.rPai.falecido = identificacao.Try(Of Boolean)(DALIDENT.IdentAluno.Columns.Falecido_Pai, False)

            '----------------------
            'MAE
            '----------------------
            Dim idNaturalidadeMae As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae, 0)
            ' The mother block mirrors the father block column for column, using the _Mae fields.
            AlunoAtual.rMae.naturalidade = GetNacionalidade(idNaturalidadeMae, nacionalidades)

            Dim idNacionalidadeMae As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae, 0)
            AlunoAtual.rMae.nacionalidade = GetNacionalidade(idNacionalidadeMae, nacionalidades)

            Dim idFormacaoMae As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae, 0)
            ' The mother's formation uses Codigo_Nivel_Mae, pooled into idsNiveis with the
            ' father's code.
            AlunoAtual.rMae.formacaoAcademica = GetFormacaoAcademica(idFormacaoMae, formaçõesAcademicas)

            Dim idProfissaoMae As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae, 0)
            AlunoAtual.rMae.profissao = GetProfissao(idProfissaoMae, profissoes)

            Dim idSitEmpMae As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae, 0)
            AlunoAtual.rMae.sitEmprego = GetSituacaoEmprego(idSitEmpMae, situacoesEmprego)

            ' A missing deceased flag is exported as False, as for the father.
            AlunoAtual.rMae.falecido = identificacao.Try(Of Boolean)(DALIDENT.IdentAluno.Columns.Falecido_Mae, False)

            '------------------
            'EE
            '------------------
            Dim rEncarregado As DataRow = encarregados.Select($"{DALIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao} = {EE}").FirstOrDefault

            ' The guardian is found by the id on this matriculation row. When no row matches,
            ' including an id of 0, every rEE field keeps its default.
            If Not rEncarregado Is Nothing Then
                'parentescos
                Dim idParentesco As Int32 = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.Tipo, 0)
                ' The kinship type comes from the guardian's Tipo column and is matched against
                ' the unfiltered kinship list.
                AlunoAtual.rEE.parentesco = GetParentesco(idParentesco, parentescos)

                'naturalidade do encarregado
                Dim idNaturalidadeEE As Int32 = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade, 0)
                ' The guardian's naturality and nationality ids were appended to
                ' idsNacionalidades, so they resolve from the shared list.
                AlunoAtual.rEE.naturalidade = GetNacionalidade(idNaturalidadeEE, nacionalidades)

                Dim idNacionalidadeEE As Int32 = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade, 0)
                AlunoAtual.rEE.nacionalidade = GetNacionalidade(idNacionalidadeEE, nacionalidades)

                Dim idFormacaoEE As Int32 = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional, 0)
                ' Fk_FormacaoProfissional was pooled into idsNiveis, which is why it resolves
                ' against academic formations.
                AlunoAtual.rEE.formacaoAcademica = GetFormacaoAcademica(idFormacaoEE, formaçõesAcademicas)

                Dim idProfissaoEE As Int32 = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao, 0)
                AlunoAtual.rEE.profissao = GetProfissao(idProfissaoEE, profissoes)

                Dim idSitEmpEE As Int32 = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego, 0)
                AlunoAtual.rEE.sitEmprego = GetSituacaoEmprego(idSitEmpEE, situacoesEmprego)

                AlunoAtual.rEE.nome = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.Nome)

                AlunoAtual.rEE.tipoBI = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.IdTipoDoc, 0)
                ' The guardian document follows the student's three-way pattern but compares raw
                ' codes. Code 1 gets DaDigitoBI, code 5 goes through DaControloCC, and any other
                ' code keeps the raw number.
                If AlunoAtual.rEE.tipoBI = 1 Then
                    AlunoAtual.rEE.BI = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.DocIdent)
                    AlunoAtual.rEE.digitoControloBI = DaDigitoBI(AlunoAtual.rEE.BI)
                ElseIf AlunoAtual.rEE.tipoBI = 5 Then
                    ' BI tem de ter 8 caracteres 'ex: "5535464"
                    Dim digControl = DaControloCC(rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.DocIdent))
                    ' As for the student, the first DaControloCC element is the digit and the last
                    ' is the exported number.
                    AlunoAtual.rEE.digitoControloBI = digControl.First
                    AlunoAtual.rEE.BI = digControl.Last
                Else
                    AlunoAtual.rEE.BI = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.DocIdent)
                End If

                ' A missing birth date becomes 1900-01-01 before it is formatted as a zero-padded
                ' dd/mm/yyyy string.
                AlunoAtual.rEE.dataNascimento = rEncarregado.Try(Of Date)(DALIDENT.EncarregadoEducacao.Columns.DataNascimento, New Date(1900, 1, 1)).To_ddmmyyyy_ZeroPadded
                AlunoAtual.rEE.sexo = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.Sexo)
                AlunoAtual.rEE.nif = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.Nif)
                AlunoAtual.rEE.morada = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.Residencia)

                ' The guardian's postal code id was added to idsCodigosPostais, so it resolves
                ' from the same preloaded list.
                Dim idCodigoPostalEE As Int32 = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_CodigoPostal, 0)
                AlunoAtual.rEE.cpCompleto = GetFullCP(idCodigoPostalEE, codigosPostais)

                ' The guardian's parish is resolved with the same tuple order as the student's:
                ' parish, municipality, district.
                Dim idFreguesiaEE As Int32 = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Freguesia, 0)
                Dim dcf1 As Tuple(Of String, String, String) = GetDistritoConcelhoFreguesia(idFreguesiaEE, freguesias)
                AlunoAtual.rEE.codFreguesia = dcf1.Item1
                AlunoAtual.rEE.codConcelho = dcf1.Item2
                AlunoAtual.rEE.codDistrito = dcf1.Item3
                ' The guardian's phone is exported as stored, without the numeric and prefix
                ' checks applied to the student phone.
                AlunoAtual.rEE.telefone = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.Telefone)
                AlunoAtual.rEE.email = rEncarregado.Try(DALIDENT.EncarregadoEducacao.Columns.Email)

            End If

            'Retrieve only once
            Dim idNivel As Int32 = linhaMatricula.Try(DALENSINOBASICO.Matricula.Columns.Fk_Nivel, 0)
            ' This counts the enrolments of this student at this row's nivel. For example, two
            ' rows for student 50 with Fk_Nivel 7 give numeroMatriculas = 2.
            AlunoAtual.numeroMatriculas = numeroMatriculas.Select($"{DALENSINOBASICO.Matricula.Columns.Fk_Aluno} = {aluno} AND {DALENSINOBASICO.Matricula.Columns.Fk_Nivel} = {idNivel}").Count

            '------------------------
            ' DADOS DA MATRICULA
            '------------------------
            Dim situacaoDaMatriculaI As Int32 = linhaMatricula.Try(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula, 0)
            ' This raw situation date drives the rules below. The exported dataSituacao starts
            ' from DataMatricula, and 1900-01-01 stands in for a missing value.
            Dim dataSituacao As Date = linhaMatricula.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataSituacaoDaMatricula, New Date(1900, 1, 1))
            AlunoAtual.dataSituacao = linhaMatricula.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataMatricula, New Date(1900, 1, 1))

            If momento = 4 Then
                ' At moment 4 the exported date becomes 30 July of the following year. For
                ' example, AnoExportar 2021 gives 30/07/2022.
                AlunoAtual.dataSituacao = New Date(SharedVars.AnoExportar + 1, 7, 30) ' DAMOS sempre a mesma data
            End If

            ' Completar correctamente as situações dos alunos exportados
            ' Desde que começámos a fazer várias exportações durante o ano lectivo, pedimos na interface da aplicação o status e data do aluno
            ' para ser igual à data da exportação. Posteriormente esta interface foi alterada para pedir especificamente para se colocar
            ' o status do aluno DATA SITUAÇÃO
            ' Lnehas atuais são status e data situlação iguais, pois as exportaçãos foram feitas com data sistema.
            ' Esta nova data não pode ser maior que a data da exportação e não deve ser menor que a data da última exportação.
            ' A data da última exportação é especificada no menu de entrada da execução da exportação. Melhor *situação de REtenção*
            If dataSituacao > SharedVars.DataExportacao Then
                ' A situation dated after the export date is exported as situation 1. Since the
                ' date is only overwritten when the situation is not 1, such a row keeps
                ' DataMatricula, or 30 July at moment 4.
                situacaoDaMatriculaI = 1
            End If

            ' CEI is read before the situation is derived, because both situation helpers take it
            ' as input.
            AlunoAtual.cei = linhaMatricula.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.Cei, False)
            If momento = 4 Then
                Dim TransitaExtenso As String = linhaMatricula.Try(DALENSINOBASICO.Matricula.Columns.TransitaExtenso)
                Dim fkAvaliacaoMatricula As Int32 = linhaMatricula.Try(DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula, 0)
                ' At moment 4 the situation also depends on the TransitaExtenso text and the
                ' joined Fk_AvaliacaoMatricula of this row.
                AlunoAtual.situacaoAtual = GetSituacaoMomento4(situacaoDaMatriculaI, TransitaExtenso, fkAvaliacaoMatricula, idNivel, AlunoAtual.cei, AlunoAtual.nascimento, dataSituacao)
            Else
                'para os outros momentos o cei não é exportado como estado
                AlunoAtual.situacaoAtual = GetSituacaoAluno(situacaoDaMatriculaI, AlunoAtual.nascimento, dataSituacao, AlunoAtual.cei)
            End If

            ' For any situation other than 1, the exported date becomes the raw situation date,
            ' replacing DataMatricula and the moment 4 date.
            If situacaoDaMatriculaI <> 1 Then AlunoAtual.dataSituacao = dataSituacao

            ' A row with situation 11 is dropped when its date falls before the start of the
            ' export window. At this point the date is the raw situation date set on the line
            ' above.
            If situacaoDaMatriculaI = 11 And AlunoAtual.dataSituacao < SharedVars.DataInicioExportacao Then
                Continue For
            End If

            ' Only situation 3 rows go through the repeat-enrolment check and receive destination
            ' data.
            If situacaoDaMatriculaI = 3 Then ' transferida

                ' The transfer data comes from the preloaded list, and the result is Nothing when
                ' no transfer row exists.
                Dim matriculaTransferencia As DALENSINOBASICO.MatriculaTransferida = matriculasTransferencias.Find(Function(x) x.Fk_Matricula = idMatricula)

                'Não exportar alunos que foram Transferidos durante o período em causa e que depois voltaram a estar matriculados.
                'Caso contrário vamos ter duas matriculas para o mesmo aluno ao longo do ano lectivo.
                'Esta verificação só pode ser feita com dados da SQL, não podemos validar com os dados da lista carregada do SICO.
                Dim atualMatriculado As Boolean = matriculas.Select($"{DALENSINOBASICO.Matricula.Columns.Pk_Matricula} <> {idMatricula} AND {DALENSINOBASICO.Matricula.Columns.Fk_Aluno} = {aluno}").Where(Function(x) x.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataMatricula, New Date(1900, 1, 1)).IsBetween(SharedVars.DataInicioExportacao, SharedVars.DataExportacao)).Any
                ' The row is skipped only when both conditions hold: the transfer date lies
                ' outside the window and another matriculation of the same student starts inside
                ' it. For example, a transfer before the window plus a new enrolment dated inside
                ' it drops this row.
                If Not AlunoAtual.dataSituacao.IsBetween(SharedVars.DataInicioExportacao, SharedVars.DataExportacao) And atualMatriculado Then
                    Continue For
                End If

                ' Without a transfer row, a transferred student is still exported with an empty
                ' destination.
                If Not matriculaTransferencia Is Nothing Then
                    AlunoAtual.destino = matriculaTransferencia.Fk_TipologiaEscolaMISI
                    AlunoAtual.transferidoPara = matriculaTransferencia.NomeEscola
                End If

            End If

            'PIEF reterition not a lot to check here...
            If TypeOf AlunoAtual.nivel Is Niveis.PIEFEB Then
                ' 1900-01-01 is the sentinel for no PIEF conclusion date, and the rule below
                ' applies only to a real date.
                Dim DataConclusaoPIEF As Date = linhaMatricula.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataConclusaoPIEF, New Date(1900, 1, 1))
                If DataConclusaoPIEF <> New Date(1900, 1, 1) Then

                    ' A PIEF concluded before the export window drops the whole student record.
                    If DataConclusaoPIEF < SharedVars.DataInicioExportacao Then Continue For 'If finished in the past do not bother

                    ' A PIEF concluded inside the window is exported with situation 4 on that
                    ' date. A date after the export date leaves the situation worked out above
                    ' unchanged.
                    If DataConclusaoPIEF <= SharedVars.DataExportacao Then
                        AlunoAtual.dataSituacao = DataConclusaoPIEF
                        AlunoAtual.situacaoAtual = 4
                    End If

                End If

            End If

            'Código MISI da escola 
            AlunoAtual.codEscola = agrupamentoEscola.CodigoEscolaMISI


            '--------------------------------
            'Trabalhador Estudante
            '-------------------------------
            AlunoAtual.tabalhadorEstudante = linhaMatricula.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.TrabalhadorEstudante, False)


            '--------------------------------
            '      *** NE ***
            '-------------------------------
            AlunoAtual.ne = linhaMatricula.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.AlunoComNEE, False)


            '--------------------------------
            '   *** ReduzTurma ***
            '-------------------------------
            AlunoAtual.reduzTurma = linhaMatricula.Try(DALENSINOBASICO.Matricula.Columns.ReduzTurma, 0)

            '--------------------------------
            '      *** CA ***
            '-------------------------------
            AlunoAtual.ca = linhaMatricula.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.CurriculoAlternativo, False)

            '----------------------------------------------
            ' Beneficiário
            '----------------------------------------------
            AlunoAtual.beneficiarioSASE = GetIDEscalao(SharedVars.AnoExportar, linhaMatricula.Try(Of String)(DALENSINOBASICO.Matricula.Columns.EscalaoAse, ""))



            '----------------------------------------------
            ' AEC
            '----------------------------------------------
            AlunoAtual.aec = linhaMatricula.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.Aec, False)

            '----------------------------------------------
            ' TURMAS
            '----------------------------------------------

            Dim turmasDoAluno As New List(Of MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma)

            'need to add all of the avaliações related to the student
            'This is a list of all of the ones he gets
            'No need to have matriculas and all the passes as we will have avaliacoeas for that
            'needs the last prevailing transfer
            Dim turmaMatricula As Int32 = linhaMatricula.Try(DALENSINOBASICO.Matricula.Columns.Fk_Turma, 0)

            'Vocacional
            'get avaliacoes filter only disciplinas vocacionais
            'Check if student has evocacional
            Dim avaliacoesU As List(Of InovarServices.EnsinoBasico.Vocacional.AvaliacaoService.AvaliacaoAlunoModulo) = avaliacoesNota.FindAll(Function(x) x.MatriculaId = idMatricula)
            'Enter a turma for each one he has to keep the system running
            If avaliacoesU.Count > 0 Then
                'Needs to be before any values are alterada
                Dim turmaPrincipal As Int32 = avaliacoesU.First.TurmaId
                'List
                Dim turmasQueFrequenta As IEnumerable(Of Int32) = (From m In avaliacoesU Select m.TurmaId).Distinct
                ' Vocational branch: the principal turma is the turma of the first module
                ' assessment. One class record is built per distinct turma among the student's
                ' assessments, but only for turmas that appear in equivalenciasTurmas.
                For Each turmaId In turmasQueFrequenta
                    'New Entries
                    ' Incload data of the subjects
                    Dim avaliacoesDoAluno As IEnumerable(Of InovarServices.EnsinoBasico.Vocacional.AvaliacaoService.AvaliacaoAlunoModulo) = (From m In avaliacoesU Where m.TurmaId = turmaId)

                    ' A turma absent from the equivalences table produces no class record at all,
                    ' even though the student has assessments in it.
                    If equivalenciasTurmas.Select($"{DALENSINOBASICO.Turma.Columns.Pk_Turma} = {turmaId}").Any Then

                        'Needs Another Query
                        ' Subject Description
                        Dim designacaoTurma As String = equivalenciasTurmas.Select($"{DALENSINOBASICO.Turma.Columns.Pk_Turma} = {turmaId}").First.Try(Of String)(DALENSINOBASICO.Turma.Columns.Designacao, "")
                        Dim idAno As Int32 = avaliacoesDoAluno.First.AnoId

                        'Make a new Turma for this aluno
                        Dim inscricaoTurmaAluno As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma

                        ' The MISI turma code is built from the export year and the raw turma id,
                        ' with the three option flags off.
                        inscricaoTurmaAluno.id = misiService.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, turmaId, False, False, False)


                        inscricaoTurmaAluno.pkTurma = turmaId


                        ' Assessment type of the moment
                        Select Case momento
                            ' Only moments 2, 3 and 4 set an assessment type, and any other moment
                            ' leaves tipoAval at its default.
                            Case 2
                                inscricaoTurmaAluno.tipoAval = "P1"
                            Case 3
                                inscricaoTurmaAluno.tipoAval = "P2"
                            Case 4
                                inscricaoTurmaAluno.tipoAval = "P3"
                        End Select

                        ' Principal class of the student
                        inscricaoTurmaAluno.principal = (turmaId = turmaPrincipal)

                        For Each avaliacao In avaliacoesDoAluno
                            ' This key must match the format of the module absence dictionaries
                            ' exactly.
                            Dim k = $"{avaliacao.AlunoId}#{avaliacao.MatrizModuloVocacionalId}"

                            ' This matches the turma and the assessment's curricular matrix. An
                            ' assessment with no matching row is dropped while the rest of the
                            ' turma is kept.
                            Dim ad = equivalenciasTurmas.Select($"{DALENSINOBASICO.Turma.Columns.Pk_Turma} = {turmaId} AND {DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular} = {avaliacao.MatrizCurricularId}")

                            If ad.Count = 0 Then
                                Continue For
                            End If

                            Dim AddStudentInfoVocacionalInfo As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                            AddStudentInfoVocacionalInfo.disciplina = ad.First.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI, "")
                            ' The module name is cut to 16 characters. For example, a 20-character
                            ' name keeps its first 16.
                            AddStudentInfoVocacionalInfo.modulo = Left(avaliacao.Modulo, 16)
                            AddStudentInfoVocacionalInfo.classificacao = avaliacao.Nota
                            ' Module absences default to 0 when the student#module key is absent.
                            AddStudentInfoVocacionalInfo.fi = faltasInjustificadasModulos.Try(k, 0)
                            AddStudentInfoVocacionalInfo.fj = faltasJustificadasModulos.Try(k, 0)
                            AddStudentInfoVocacionalInfo.parametro = ad.First.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                            inscricaoTurmaAluno.avalicoes.Add(AddStudentInfoVocacionalInfo)
                        Next

                        ' Each vocational turma is added exactly once, because turmasQueFrequenta
                        ' is already distinct.
                        turmasDoAluno.Add(inscricaoTurmaAluno)

                    End If

                Next
            Else
                'Normal Version

                'Ir buscar todas as turmas q estao na linha de matricula
                Dim linhasturmas As DataRow() = ultimasAvaliacoes.Select($"{DALENSINOBASICO.Matricula.Columns.Pk_Matricula} = {idMatricula}")
                'Iterate around them

                If linhasturmas.Length <= 0 Then
                    ' This Continue For is outside the inner turma loop, so a student with no
                    ' grade lines gets no record at all.
                    Continue For
                End If

                ' Turma Principal
                Dim turmaPrincipal As Int32 = linhasturmas(0).Try("TurmaPrincipal", 0)
                ' The ano of the principal turma comes from the year's turma map and is 0 when the
                ' turma is not there. With 0 it matches no real ano, so the nifBrirelin merge
                ' never fires.
                Dim anoTurmaPrincipal As Integer = anoTurma.Try(turmaPrincipal, 0)

                ' The distinct turmas across all of this matriculation's grade lines each become,
                ' or join, one class record.
                Dim turmas As List(Of Int32) = InovarMais.Core.Extensions.Data.DataTables.Distinct(linhasturmas, DALENSINOBASICO.Turma.Columns.Pk_Turma)
                For Each idTurma As Int32 In turmas

                    ' These are every grade line of the current turma, one per discipline line.
                    Dim linhaTurma As IEnumerable(Of DataRow) = linhasturmas.Where(Function(x) x.Try(Of Int32)(DALENSINOBASICO.Turma.Columns.Pk_Turma, 0) = idTurma)

                    'Assuming can only be 1 row when dealing with turmas
                    Dim pkTurma As Int32 = linhaTurma.First.Try(Of Int32)(DALENSINOBASICO.Turma.Columns.Pk_Turma, 0)
                    ' The designation and ano are read from the first line only. The ano drives
                    ' the filters and merge below.
                    Dim designacao As String = linhaTurma.First.Try(DALENSINOBASICO.Turma.Columns.Designacao, "")
                    Dim fkAno As Int32 = linhaTurma.First.Try(DALENSINOBASICO.Turma.Columns.Fk_Ano, 0)

                    'Make a new Turma for this aluno
                    Dim inscricaoTurmaAluno As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma
                    ' alterada marks a record that is already in turmasDoAluno, so that it is not
                    ' added a second time at the end.
                    Dim alterada As Boolean = False

                    ' The turma is replaced by its grouping turma. The dictionary indexer throws
                    ' KeyNotFoundException when pkTurma is not a key, so every exported turma must
                    ' appear there.
                    Dim pkTurmaAgrupador As Int32 = dicionarioDeAgrupadores(pkTurma)

                    ' Turmas that share a grouping turma are merged into one record. Their
                    ' disciplines are appended to the record already in the list.
                    Dim existing = turmasDoAluno.Find(Function(x) x.pkTurma = pkTurmaAgrupador)
                    If Not existing Is Nothing Then
                        inscricaoTurmaAluno = existing
                        alterada = True
                    End If

                    ' With nifBrirelin on, a turma whose ano equals the principal turma's ano
                    ' (anoTurmaPrincipal, from anoTurma) is exported under the principal turma's code.
                    ' If the principal record already exists, the disciplines are appended to it.
                    If SharedVars.nifBrirelin AndAlso pkTurmaAgrupador <> turmaPrincipal AndAlso fkAno = anoTurmaPrincipal Then
                        ' For example, take principal turma 100 with ano 3 and turma 200 with the
                        ' same ano. Turma 200's disciplines are then exported under turma 100's
                        ' code.
                        pkTurmaAgrupador = turmaPrincipal
                        Dim turmaPrincipalAluno = turmasDoAluno.Find(Function(x) x.pkTurma = pkTurmaAgrupador)

                        If Not turmaPrincipalAluno Is Nothing Then
                            inscricaoTurmaAluno = turmaPrincipalAluno
                        Else
                            inscricaoTurmaAluno = New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma
                        End If
                        ' ignorar turma secundária (já está adicionada à turma principal)
                        alterada = Not turmaPrincipalAluno Is Nothing
                    End If

                    ' The id and pkTurma are set even on reused records, and they always match the
                    ' grouping or principal turma they were found by.
                    inscricaoTurmaAluno.id = misiService.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, pkTurmaAgrupador, False, False, False)
                    inscricaoTurmaAluno.pkTurma = pkTurmaAgrupador

                    ' Assessment type of the moment
                    Select Case momento
                        Case 2
                            inscricaoTurmaAluno.tipoAval = "P1"
                        Case 3
                            inscricaoTurmaAluno.tipoAval = "P2"
                        Case 4
                            inscricaoTurmaAluno.tipoAval = "P3"
                    End Select

                    ' Principal class of the student
                    inscricaoTurmaAluno.principal = pkTurma = turmaPrincipal

                    ' Each grade line of this turma becomes up to three assessments on the record:
                    ' the moment grade, an exam grade and a final grade.
                    For Each linha In linhaTurma

                        Dim idLinhaMatricula As Int32 = linha.Try(DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                        Dim disciplina As Int32 = linha.Try(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI, 0)

                        'filtar o que esta na disciplina
                        ' como não colocámos as turmas para estes cursos apenas as disciplinas recebemos mais informação e 
                        ' escrevemos muito mais informação do que a que precisamos
                        If fkAno.IsIn(5, 6, 7) Then
                            ' When the ano is 5, 6 or 7, no assessment line is added and tipoAval
                            ' is cleared. The class record is still added without grades.
                            inscricaoTurmaAluno.tipoAval = ""
                            Continue For
                        End If
                        ' For ano 8, only discipline codes 22306 and 46104 are kept, and every
                        ' other line of that turma is dropped.
                        If fkAno = 8 And Not disciplina.IsIn(22306, 46104) Then
                            Continue For
                        End If

                        Dim avaliacaoInfo As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                        avaliacaoInfo.disciplina = disciplina

                        'Classificacao de acordo com o momento
                        '-------------------------------------
                        ' TEM DE SE ALTERAR POR TURMA
                        '-------------------------------------
                        'Se Erro cai aqui temos uma linha sem nota :(
                        'Switching turmas

                        Dim AvaliacaoExame As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                        ' AvaliacaoExame and Nota are filled alongside avaliacaoInfo, but they are
                        ' stored only at moment 4, in avalicoesEx and avalicoesFn.
                        Dim Nota As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                        AvaliacaoExame.disciplina = disciplina
                        Nota.disciplina = disciplina
                        Select Case momento
                            Case 2
                                ' The grade column follows the moment, and a missing grade becomes
                                ' an empty string.
                                avaliacaoInfo.classificacao = linha.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota1P, "")
                            Case 3
                                avaliacaoInfo.classificacao = linha.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota2P, "")
                            Case 4
                                avaliacaoInfo.classificacao = linha.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota3P, "")
                        End Select

                        'Faltas
                        '--------------------------------------------------------------------------------
                        ' Faltas a todas da mesma linha de matricula e da mesma turmaAb
                        '--------------------------------------------------------------------------------
                        avaliacaoInfo.fi = faltasInjustificadas.Try(idLinhaMatricula, 0)
                        ' The moment grade carries the absences of this single discipline line,
                        ' defaulting to 0 when the line id is absent.
                        avaliacaoInfo.fj = faltasJustificadas.Try(idLinhaMatricula, 0)
                        '--------------------------------------------------------------------------------
                        ' Faltas a todas do mesmo aluno 
                        '--------------------------------------------------------------------------------
                        Nota.fi = faltasInjustificadasT.Try(idLinhaMatricula, 0)
                        ' The final-grade record carries the total absences, looked up by the same
                        ' line id.
                        Nota.fj = faltasJustificadasT.Try(idLinhaMatricula, 0)

                        'exportar o parameto da disciplina turma
                        avaliacaoInfo.parametro = linha.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                        ' The turma-level discipline parameter is the default for all three
                        ' records.
                        AvaliacaoExame.parametro = linha.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                        Nota.parametro = linha.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                        ' A non-empty student-level parameter overrides the turma-level one on all
                        ' three records.
                        If linha.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "") <> "" Then
                            avaliacaoInfo.parametro = linha.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                            AvaliacaoExame.parametro = linha.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                            Nota.parametro = linha.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                        End If


                        ' The moment grade is always stored for every line that passes the ano
                        ' filters.
                        inscricaoTurmaAluno.avalicoes.Add(avaliacaoInfo)

                        If momento = 4 Then
                            'Ano Letivo 2018/2019	
                            'Classificação Final Pras disciplinas dos 2 momentos anteriores

                            ' Exames de frequencia e classificação final
                            Dim exameFreq As ClassificacaoExameEFinal = notasExame.Try(idLinhaMatricula, Nothing)
                            ' Without exam data, the exam record keeps its defaults and the final
                            ' record keeps its totals, with no grade in either.
                            If Not exameFreq Is Nothing Then
                                AvaliacaoExame.fi = 0
                                AvaliacaoExame.fj = 0
                                AvaliacaoExame.classificacao = exameFreq.NotaExame
                                ' Only for ano 8 are the final record's absences zeroed. Other
                                ' anos keep the totals set above.
                                If fkAno = 8 Then ' Turmas de sétimo
                                    Nota.fi = 0
                                    Nota.fj = 0
                                End If
                                Nota.classificacao = exameFreq.NotaFinal
                            End If

                            ' Both lists grow in step with avalicoes, with one entry per
                            ' discipline line at moment 4.
                            inscricaoTurmaAluno.avalicoesEx.Add(AvaliacaoExame)
                            inscricaoTurmaAluno.avalicoesFn.Add(Nota)
                        End If

                    Next

                    ' A reused record is already in turmasDoAluno, so only records that are new at
                    ' this point are added.
                    If Not alterada Then turmasDoAluno.Add(inscricaoTurmaAluno)
                Next

            End If

            ' Finalmente acrescentamos a lista de turmas lida e tratada à listagem de alunos
            AlunoAtual.rTurmas = turmasDoAluno

            '----------------------------------------------
            ' Meios Informáticos
            '----------------------------------------------
            AlunoAtual.pc = linhaMatricula.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.TemComputador, False)
            ' A missing computer or internet flag is exported as False.
            AlunoAtual.net = linhaMatricula.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.TemInternet, False)


            '----------------------------------------------
            'NISS (últimos 11 números do número NIS ou SS)
            '------------------------------------------------
            'passa niss quando se trata da Segurança Social
            Dim fkEntidadeSubsidioAluno As Int32 = identificacao.Try(DALIDENT.IdentAluno.Columns.SubsidioEntidade, 0)
            ' The subsidy number is routed by entity code: 2 fills niss, 3 fills ncga, and any
            ' other code fills neither.
            If fkEntidadeSubsidioAluno = 2 Then
                'Noramalmente assim
                AlunoAtual.niss = identificacao.Try(DALIDENT.IdentAluno.Columns.SubsidioNumero)
            ElseIf fkEntidadeSubsidioAluno = 3 Then
                ' ou assim? pk se for para a Agência Financeira, parece-me que deve ser "ncga"? 
                AlunoAtual.ncga = identificacao.Try(DALIDENT.IdentAluno.Columns.SubsidioNumero)
            End If

            '-----------------------------------------------
            ' Escalão do Abono de Família do 2º escalão
            '-----------------------------------------------
            AlunoAtual.escalao = linhaMatricula.Try(DALENSINOBASICO.Matricula.Columns.EscalaoAbonoFamilia, 0)


            '----------------------------------------------
            ' Número Identificação Fiscal 
            '----------------------------------------------
            AlunoAtual.nif = identificacao.Try(DALIDENT.IdentAluno.Columns.NFiscal, 0)


            '------------------------------------------------
            'SNS (Número Utente de Saúde) menos cartão flexivell 
            '------------------------------------------------
            Dim NBenef As String = identificacao.Try(DALIDENT.IdentAluno.Columns.N_Benef)

            'Preservado o mesmo codigo evita bug de o valor ir vazio
            If identificacao.Try(DALIDENT.IdentAluno.Columns.Id_Servico_Social, 0).IsIn(1, 2, 3, 4, 5) AndAlso IsNumeric(NBenef) AndAlso NBenef.Length = 9 Then
                ' The SNS number is exported only when the social service code is between 1 and 5
                ' and the number is exactly nine numeric characters, so Left keeps it unchanged.
                ' Any other case exports "999999999".
                AlunoAtual.sns = Left(NBenef, 9)
            Else
                AlunoAtual.sns = "999999999"
            End If

            ' The unique student number is copied as stored. Every row that reached this point has
            ' passed every skip rule and is added to the list.
            AlunoAtual.numUnicoAluno = identificacao.Try(DALIDENT.IdentAluno.Columns.NumUnicoMISI)

            'Add
            listaAlunosExport.Add(AlunoAtual)
        Next

        'Return statement
        Return listaAlunosExport
    End Function

End Class
