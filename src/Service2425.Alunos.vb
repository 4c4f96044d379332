' Builds the student records for one export moment, one per enrolment row that survives the
' filters, and combines enrolment, identity, parent and guardian data, school situation, and class
' registrations with grades and absences. Every table the loop needs is first collected from the
' enrolment and identity rows as sets of distinct keys, and each lookup is then loaded once with
' an IN filter, so the per-row loop only searches memory. Grades take one of two paths: vocational
' assessments from AvaliacaoService when the student has any, otherwise per-line grades from
' GetAvaliacoes merged through the class-grouping dictionary. Moment 4 also loads exam and final
' grades and fixes the situation date. Rows are dropped with Continue For when they have no
' identity row, no grades in the fallback path, or fall outside the export window.
Imports InovarDal
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarRecorrenteDAL.Idents
Imports SubSonic
Imports InovarServices
Imports InovarServices.Semestres
Imports ExportacaoMISI.MomentoXInfo2122
Imports ExportacaoMISI.Niveis
Imports InovarServices.EnsinoBasico.Vocacional
Imports InovarServices.EnsinoBasico.Vocacional.AvaliacaoService

Partial Public Class Service2425

    ''' <summary>
    ''' Returns an empty list rather than Nothing when there is nothing to export. The momento
    ''' argument selects the grade column and evaluation type: the branches below handle 2, 3 and 4,
    ''' and only 4 adds exam and final grades and uses GetSituacaoMomento4.
    ''' </summary>
    Public Function GenerateInfoAlunos(momento As Integer) As List(Of AlunosExportacaoMomentoX)

        Dim exportacaoService As New InovarServices.GLOBAL_.ExportacaoMISIService

        'Obter informação das matńculas
        Dim dtMatriculas As DataTable = GetMatriculas()

        ' An empty enrolment table stops here, before any of the IN-filtered loads below run with
        ' empty key lists.
        If dtMatriculas.Rows.Count = 0 Then Return New List(Of AlunosExportacaoMomentoX)

        ' The distinct student, enrolment, guardian and school keys drive every batch load below.
        ' Fk_Escola is read through a Turma column name from the same table, so the rows from
        ' GetMatriculas must carry the class's school.
        Dim aAlunos = dtMatriculas.Distinct(InovarDal.DALENSINOBASICO.Matricula.Columns.Fk_Aluno)
        Dim aMatriculas = dtMatriculas.Distinct(InovarDal.DALENSINOBASICO.Matricula.Columns.Pk_Matricula)
        Dim aEEs = dtMatriculas.Distinct(InovarDal.DALENSINOBASICO.Matricula.Columns.Fk_EncarregadoEducacao)
        Dim aEscolas = dtMatriculas.Distinct(InovarDal.DALENSINOBASICO.Turma.Columns.Fk_Escola)

        ' Second guard: rows may exist while the key columns hold no values, in which case nothing
        ' can be matched later.
        If Not aAlunos.Any() OrElse Not aMatriculas.Any() Then Return New List(Of AlunosExportacaoMomentoX)

        ' Holds every enrolment of these students. It is used to count, per student and level, how
        ' many enrolments exist when numeroMatriculas is filled inside the loop.
        Dim dtNumMatriculas As DataTable = GetNumeroDeMatriculasAlunos(aAlunos)

        Dim lEscolas = New InovarDal.DALIDENT.EscolasAgrupamentoCollection().Where(InovarDal.DALIDENT.EscolasAgrupamento.Columns.Pk_EscolaAgrupamento, Comparison.In, aEscolas).Load().GetList()

        ' Vocational assessments are loaded once for the whole export window, for all students.
        ' They are filtered per student by AlunoID inside the loop, and a student with any entry
        ' takes the vocational path.
        Dim lAvaliacoes = (New AvaliacaoService).ListarAvaliacoesEntre(SharedVars.DataInicioExportacao, SharedVars.DataExportacao)

        ' Per-line grade rows for the enrolments, used only by the fallback path. The loop selects
        ' them by Pk_Matricula and reads the extra column TurmaPrincipal from them.
        Dim dtAvaliacoesPrincipais = GetAvaliacoes(aMatriculas)

        ' Maps each class of the exported school year to its year id. The fallback path uses it to
        ' find the year of the enrolment's main class, and Try yields 0 for a class that is not in
        ' the map.
        Dim dicTurmasAno = InovarDal.DALENSINOBASICO.DB.Select(InovarDal.DALENSINOBASICO.Turma.Columns.Pk_Turma, InovarDal.DALENSINOBASICO.Turma.Columns.Fk_Ano).From(InovarDal.DALENSINOBASICO.Turma.Schema).Where(InovarDal.DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar).ExecuteDataSet().Tables(0).ToDictionary(Of Integer, Integer)(InovarDal.DALENSINOBASICO.Turma.Columns.Pk_Turma, InovarDal.DALENSINOBASICO.Turma.Columns.Fk_Ano)

        Dim dicClassificacoesExames As New Dictionary(Of Integer, ClassificacaoExameEFinal)

        ' Exam and final grades are loaded only for moment 4. For other moments the dictionary
        ' stays empty, and it is only read inside a momento = 4 check.
        If momento = 4 Then
            dicClassificacoesExames = GetNotasExame(aMatriculas)
        End If

        ' Three pairs of absence dictionaries are loaded. The per-line and total pairs are keyed
        ' by the line id read from Pk_LinhaMatricula. The module pair is keyed by the string
        ' "student#module" built in the vocational path. A missing key reads as 0 absences
        ' everywhere.
        Dim dicFaltasInjustificadas = GetFaltasInjustificadas(aMatriculas)

        Dim dicFaltasJustificadas = GetFaltasJustificadas(aMatriculas)

        Dim dicFaltasInjustificadasTotais = GetFaltasInjustificadasTotais(aMatriculas)

        Dim dicFaltasJustificadasTotais = GetFaltasJustificadasTotais(aMatriculas)

        Dim dicFaltasInjustificadasModulos = GetFaltasInjustificadasModulos(aMatriculas)

        Dim dicFaltasJustificadasModulos = GetFaltasJustificadasModulos(aMatriculas)

        ' Rows that pair a class with curriculum matrices and their MISI discipline codes and
        ' parameters. The vocational path looks classes up by Pk_Turma, and disciplines by
        ' Pk_Turma together with Pk_MatrizCurricular.
        Dim dtEquivalencias = GetEquivalenciasMISIVocacional()

        ' Enrolment ids whose situation is 3. They only narrow the MatriculaTransferida load,
        ' which the situation-3 branch in the loop searches by Fk_Matricula.
        Dim alunosComTransferencia = dtMatriculas.Select(InovarDal.DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " = 3").
            Select(Function(x) x.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)).
            Distinct()

        'Carrega lista de matriculas transferidas
        Dim lMatriculasTransferidas = New InovarDal.DALENSINOBASICO.MatriculaTransferidaCollection().
            Where(InovarDal.DALENSINOBASICO.MatriculaTransferida.Columns.Fk_Matricula, Comparison.In, alunosComTransferencia).
            Load().GetList()

        ' One level object per enrolment for the exported year. The loop matches it by
        ' pkMatricula, and List.Find leaves o.nivel as Nothing when no entry matches.
        Dim lNiveis = (New ExportacaoMISI.Niveis.Loader).GetAllNivelData2425(SharedVars.AnoExportar)

        'Obter informação de identificaçăo dos alunos
        Dim dtIdents As DataTable = GetIdentificacoes(aAlunos)

        ' Postal-code and parish ids found on the students, used to narrow the postal-code and
        ' parish mapping loads.
        Dim aCPs = dtIdents.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_Codigo_Postal)
        Dim aFreguesias = dtIdents.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia)
        ' Nationality ids from six student columns (the student's, father's and mother's
        ' birthplace and nationality) go into one list, and the guardian's two columns are added
        ' further down. Duplicates across columns stay in the list, which does not change the
        ' result of an IN filter.
        Dim aNacionalidades As List(Of Integer) = dtIdents.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_NaturalidadePais).ToList()
        aNacionalidades.AddRange(dtIdents.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_Nacionalidade).ToList())
        aNacionalidades.AddRange(dtIdents.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai).ToList())
        aNacionalidades.AddRange(dtIdents.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai).ToList())
        aNacionalidades.AddRange(dtIdents.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae).ToList())
        aNacionalidades.AddRange(dtIdents.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae).ToList())

        ' Education levels, professions and employment situations are each gathered from the
        ' father's and mother's columns into one list per mapping, and the guardian's codes are
        ' appended later.
        Dim aNiveis As List(Of Integer) = dtIdents.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai).ToList()
        aNiveis.AddRange(dtIdents.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae).ToList())
        Dim aProfissoes As List(Of Integer) = dtIdents.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai).ToList()
        aProfissoes.AddRange(dtIdents.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae).ToList())
        Dim aSituacoes As List(Of Integer) = dtIdents.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai).ToList()
        aSituacoes.AddRange(dtIdents.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae).ToList())

        ' Guardian rows must be loaded before the mapping collections. The guardian's codes have
        ' to be added to the key lists first, or the mapping loads below would leave them out and
        ' the guardian lookups would find nothing.
        Dim dtEEs = GetEEs(aEEs)

        'Tambem ha relacoes de parentesco para os EE
        aNacionalidades.AddRange(dtEEs.Distinct(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade).ToList())
        aNacionalidades.AddRange(dtEEs.Distinct(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade).ToList())
        aNiveis.AddRange(dtEEs.Distinct(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional).ToList())
        aProfissoes.AddRange(dtEEs.Distinct(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao).ToList())
        aSituacoes.AddRange(dtEEs.Distinct(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego).ToList())

        'Carregar mapeamentos

        Dim lProfissoes = New InovarDal.DALMISI.Profissao_MisiCollection().
            Where(InovarDal.DALMISI.Profissao_Misi.Columns.Pk_ProfissaoMISI, Comparison.In, aProfissoes).
            Load().GetList()

        ' Each MISI mapping is loaded once with an IN filter on the collected ids. The Get*
        ' helpers then resolve codes against these in-memory lists inside the loop. Kinship,
        ' below, is the only mapping loaded without a filter.
        Dim lNacionalidadesMISI = New InovarDal.DALMISI.Nacionalidade_MisiCollection().
            Where(InovarDal.DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, Comparison.In, aNacionalidades).
            Load().GetList()

        Dim lSituacoesEmprego = New InovarDal.DALMISI.SituacaoEmprego_MisiCollection().
            Where(InovarDal.DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, Comparison.In, aSituacoes).
            Load().GetList()

        Dim lFormacoes = New InovarDal.DALMISI.FormacaoAcademica_MisiCollection().
            Where(InovarDal.DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, Comparison.In, aNiveis).
            Load().GetList()

        Dim lCPs = New InovarDal.DALMISI.T_Codigos_PostaiCollection().
            Where(InovarDal.DALMISI.T_Codigos_Postai.Columns.Id, Comparison.In, aCPs).
            Load().GetList()

        Dim lFreguesias = New InovarDal.DALMISI.Freguesias_MisiCollection().
            Where(InovarDal.DALMISI.Freguesias_Misi.Columns.Pk_FreguesiasMISI, Comparison.In, aFreguesias).
            Load().GetList()

        ' Carrega lista de Parentescos
        Dim lParentesco = New InovarDal.DALMISI.Parentesco_MisiCollection().Load().GetList()

        ' Maps a source class id to the class id under which its registration is reported. The
        ' fallback path reads it with Item, so every class found in the grade rows must be a key,
        ' or KeyNotFoundException is thrown.
        Dim dicAgrupamentoTurmas As Dictionary(Of Integer, Integer) = AgrupadorDeTurmas.GetDicionarioDeAgrupacoes2()

        Dim lRetorno As New List(Of AlunosExportacaoMomentoX)

        ' Iterates enrolment rows, not students. A student with several enrolment rows can
        ' therefore produce several records, and each Continue For below drops only the current
        ' row.
        For Each drMatricula As DataRow In dtMatriculas.Rows

            Dim pkMatricula As Integer = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)
            Dim pkAluno As Integer = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
            Dim fkEE As Integer = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.Fk_EncarregadoEducacao, 0)
            Dim escolaMatricula As Integer = drMatricula.Try(InovarDal.DALENSINOBASICO.Turma.Columns.Fk_Escola, 0)

            ' Matches on Pk_EscolaAgrupamento; the school code read from it further down has no
            ' Nothing check.
            Dim escolaAgrup As InovarDal.DALIDENT.EscolasAgrupamento = lEscolas.Find(Function(x) x.Pk_EscolaAgrupamento = escolaMatricula)

            ' The identity row is found by filtering dtIdents with a string expression on the
            ' student key. An enrolment whose student has no identity row is skipped entirely.
            Dim drAluno As DataRow() = dtIdents.Select(InovarDal.DALIDENT.IdentAluno.Columns.Pk_IdentAluno & " = " & pkAluno)

            If drAluno.Count = 0 Then Continue For

            Dim drIdent As DataRow = drAluno.FirstOrDefault()

            Dim o As New AlunosExportacaoMomentoX

            o.nome = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Nome)
            o.tipoBi = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_TipoDocIdent, 0)

            'Verifica BI
            If o.tipoBi = TipoDocumento.bi Then
                o.bi = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.OutroDocIdent)
                o.digitoControlo = DaDigitoBI(o.bi)
            ElseIf o.tipoBi = TipoDocumento.cc Then
                ' For a citizen-card type, DaControloCC splits the stored document value into a
                ' sequence: its first element becomes the control digit and its last the document
                ' number. For the BI type the digit is computed from the whole number, and any
                ' other type stores the value unchanged.
                Dim dgCont = DaControloCC(drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.OutroDocIdent))
                o.digitoControlo = dgCont.First()
                o.bi = dgCont.Last()
            Else
                o.bi = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.OutroDocIdent)
            End If

            ' The stored MISI enrolment id is a string, and "-" is passed as separator for the
            ' conversion to an integer. A missing value defaults to "0" before conversion.
            o.numMatriculaEletronica = Service.DaIdMatriculaMISIStringToInteger(drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.IDMatriculaMISI, "0"), "-")
            ' A missing birth date falls back to 1 January 1900 before formatting. The formatted
            ' string is later passed to the situation helpers.
            o.nascimento = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Nascimento, New DateTime(1900, 1, 1)).To_ddmmyyyy_ZeroPadded
            o.sexo = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Sexo)

            ' Nivel deve ser obtido na informacao de matricula n carregada na tabela da matricula
            o.nivel = lNiveis.Find(Function(x) x.pkMatricula = pkMatricula)

            'Morada comeca aqui
            o.rContacto.morada = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Residencia)
            ' A missing postal-code id becomes 0, and GetFullCP resolves it against the postal
            ' codes loaded above.
            Dim cp As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Codigo_Postal, 0)
            o.rContacto.cp = GetFullCP(cp, lCPs)
            Dim freg As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia, 0)
            ' The helper returns a tuple read as Item1 parish, Item2 municipality and Item3
            ' district. The guardian block uses the same order.
            Dim result = GetDistritoConcelhoFreguesia(freg, lFreguesias)
            o.rContacto.freguesia = result.Item1
            o.rContacto.concelho = result.Item2
            o.rContacto.distrito = result.Item3
            'Morada termina aqui

            Dim fkNaturalidade As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_NaturalidadePais, 0)
            o.naturalidade = GetNacionalidade(fkNaturalidade, lNacionalidadesMISI)

            Dim fkNacionalidade As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Nacionalidade, 0)
            o.nacionalidade = GetNacionalidade(fkNacionalidade, lNacionalidadesMISI)
            ' Spaces are removed and the value trimmed before the numeric test. For example "912
            ' 345 678" becomes "912345678" and is stored cut to 9 characters, while a value such
            ' as "91-234" fails IsNumeric and leaves the phone unset.
            If (IsNumeric(drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim)) Then
                o.rContacto.telefone = Left(drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim, 9)
            End If

            o.rContacto.email = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Email)

            'Parte do pai
            Dim fkNaturalidadePai As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai, 0)
            o.rPai.naturalidade = GetNacionalidade(fkNaturalidadePai, lNacionalidadesMISI)

            Dim fkNacionalidadePai As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai, 0)
            o.rPai.nacionalidade = GetNacionalidade(fkNacionalidadePai, lNacionalidadesMISI)

            Dim fkNivelPai As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai, 0)
            o.rPai.formacaoAcademica = GetFormacaoAcademica(fkNivelPai, lFormacoes)

            Dim fkSocioPai As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai, 0)
            o.rPai.profissao = GetProfissao(fkSocioPai, lProfissoes)

            Dim fkSisEmpPai As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai, 0)
            o.rPai.sitEmprego = GetSituacaoEmprego(fkSisEmpPai, lSituacoesEmprego)

            ' The deceased flags default to False when the column is empty. The mother's block
            ' below repeats the father's steps against her own columns.
            o.rPai.falecido = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Falecido_Pai, False)

            'Parte da mae
            Dim fkNaturalidadeMae As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae, 0)
            o.rMae.naturalidade = GetNacionalidade(fkNaturalidadeMae, lNacionalidadesMISI)

            Dim fkNacionalidadeMae As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae, 0)
            o.rMae.nacionalidade = GetNacionalidade(fkNacionalidadeMae, lNacionalidadesMISI)

            Dim fkNivelMae As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae, 0)
            o.rMae.formacaoAcademica = GetFormacaoAcademica(fkNivelMae, lFormacoes)

            Dim fkSocioMae As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae, 0)
            o.rMae.profissao = GetProfissao(fkSocioMae, lProfissoes)

            Dim fkSisEmpMae As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae, 0)
            o.rMae.sitEmprego = GetSituacaoEmprego(fkSisEmpMae, lSituacoesEmprego)

            o.rMae.falecido = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Falecido_Mae, False)

            ' The guardian comes from the enrolment's guardian key, not from the student. When no
            ' guardian row matches, every rEE field keeps its default.
            Dim drEE As DataRow = dtEEs.Select(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao & " = " & fkEE).FirstOrDefault()

            If (drEE IsNot Nothing) Then
                Dim fkParentescoEE As Integer = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Tipo, 0)
                o.rEE.parentesco = GetParentesco(fkParentescoEE, lParentesco)

                Dim fkNaturalidadeEE As Integer = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade, 0)
                o.rEE.naturalidade = GetNacionalidade(fkNaturalidadeEE, lNacionalidadesMISI)

                Dim fkNacionalidadeEE As Integer = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade, 0)
                o.rEE.nacionalidade = GetNacionalidade(fkNacionalidadeEE, lNacionalidadesMISI)

                Dim fkNivelEE As Integer = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional, 0)
                o.rEE.formacaoAcademica = GetFormacaoAcademica(fkNivelEE, lFormacoes)

                Dim fkSocioEE As Integer = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao, 0)
                o.rEE.profissao = GetProfissao(fkSocioEE, lProfissoes)

                Dim fkSisEmpEE As Integer = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego, 0)
                o.rEE.sitEmprego = GetSituacaoEmprego(fkSisEmpEE, lSituacoesEmprego)

                o.rEE.nome = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Nome)
                o.rEE.tipoBI = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.IdTipoDoc, 0)

                'Verifica BI
                If (o.rEE.tipoBI = 1) Then
                    ' Same three-way document handling as for the student, but tested against the
                    ' literal type codes 1 and 5 and reading DocIdent.
                    o.rEE.BI = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.DocIdent)
                    o.rEE.digitoControloBI = DaDigitoBI(o.rEE.BI)
                ElseIf (o.rEE.tipoBI = 5) Then
                    Dim dgCont = DaControloCC(drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.DocIdent))
                    o.rEE.digitoControloBI = dgCont.First()
                    o.rEE.BI = dgCont.Last()
                Else
                    o.rEE.BI = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.DocIdent)
                End If

                'Fim Verifica BI

                o.rEE.dataNascimento = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.DataNascimento, New DateTime(1900, 1, 1)).To_ddmmyyyy_ZeroPadded
                o.rEE.sexo = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Sexo)
                o.rEE.nif = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Nif)
                o.rEE.morada = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Residencia)
                Dim cpEE As Integer = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_CodigoPostal, 0)
                o.rEE.cpCompleto = GetFullCP(cpEE, lCPs)

                Dim freguesiaEE As Integer = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_Freguesia, 0)
                Dim freguesiaResultEE = GetDistritoConcelhoFreguesia(freguesiaEE, lFreguesias)
                o.rEE.codFreguesia = freguesiaResultEE.Item1
                o.rEE.codConcelho = freguesiaResultEE.Item2
                o.rEE.codDistrito = freguesiaResultEE.Item3
                o.rEE.telefone = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Telefone)
                o.rEE.email = drEE.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Email)
            End If

            'Parte da matricula
            Dim fkNivel = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.Fk_Nivel, 0)

            'Adicionei esta informacao para obviar o facto de o avlmatricula estar a devolver duas matriculas no caso de alunos com uma matricula em 29 de agosto
            o.numeroMatriculas = dtNumMatriculas.Select(InovarDal.DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " = " & pkAluno & " AND " & InovarDal.DALENSINOBASICO.Matricula.Columns.Fk_Nivel & " = " & fkNivel).Count()


            'Situacao do aluno
            Dim situacaoMatricula = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula, 0)
            ' The situation date defaults to 1 January 1900. It is compared below with the export
            ' date, used for the transfer-window test, and can replace o.dataSituacao. Just above,
            ' numeroMatriculas counts this student's enrolments at this row's level in
            ' dtNumMatriculas.
            Dim dataSituacao = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.DataSituacaoDaMatricula, New DateTime(1900, 1, 1))

            'Parte da turma
            'Carregar informações sobre inscriçőes no momento de 2023 (podem existir mais do que uma ou zero)
            o.dataSituacao = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.DataMatricula, New DateTime(1900, 1, 1))

            'Se for o Momento 4 pôe-se a data a 30 de julho do ano que estamos a avaliar
            If (momento = 4) Then
                ' Moment 4 fixes the reported date to 30 July of the following year. For example,
                ' AnoExportar 2024 gives 30 July 2025. The date set just above from DataMatricula
                ' is discarded here, and the date can still be replaced when the situation is not
                ' 1 or when a PIEF conclusion date applies.
                o.dataSituacao = New DateTime(SharedVars.AnoExportar + 1, 7, 30)
            End If

            'Esta exportaçăo foi criada para responder a pedidos de informaçăo a clientes e, porque năo precisávamos da informaçăo das matrículas que surgem com movimento posterior ŕ data do pedido de informaçăo
            'não exportávamos a transferência para a matricula de destino se esta estivesse fora do período da avaliação, no entanto, como a situação do aluno dependia apenas da situação da matrícula năo podiăo ignorar 
            'estas situaçőes (quando o dia da matricula de destino estava para além do último dia da avaliaçăo) e por isso as respetivas matrículas eram marcadas como transferidas. Esta alteraçăo vai forçar a transferência
            'para a matrícula de destino e indicar o destino do aluno sempre que a matrícula de origem tem uma matricula posterior independentemente da data dessa matrícula.

            If (dataSituacao > SharedVars.DataExportacao) Then
                ' A situation dated after the export date is reported as situation 1. For example,
                ' with DataExportacao on 31 January and a situation dated 1 March,
                ' situacaoMatricula becomes 1, so the step below keeps the enrolment or moment-4
                ' date instead of the later situation date.
                situacaoMatricula = 1
            End If

            ' cei is read before the situation is computed because both situation helpers take it
            ' as an argument.
            o.cei = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.Cei, False)

            If momento = 4 Then
                Dim transExtenso As String = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.TransitaExtenso)
                Dim fkAvaliacaoMatricula As Integer = drMatricula.Try(InovarDal.DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula, 0)

                ' The last argument is True only for levels below 5. Moment 4 also passes the
                ' "transita" text and the assessment key taken from the enrolment row.
                o.situacaoAtual = GetSituacaoMomento4(situacaoMatricula, transExtenso, fkAvaliacaoMatricula, fkNivel, o.cei, o.nascimento, dataSituacao, fkNivel < 5)
            Else
                o.situacaoAtual = GetSituacaoAluno(situacaoMatricula, o.nascimento, dataSituacao, o.cei, fkNivel < 5)
            End If


            ' For any situation other than 1, the reported date becomes the situation date itself.
            ' The situation-11 skip just below compares this updated date with the start of the
            ' export window.
            If situacaoMatricula <> 1 Then
                o.dataSituacao = dataSituacao
            End If

            'SE NA ALTURA DA EXPORTACAO A SITUACAO RECUADA PASSA A NADA MATRICULADO O ALUNO NAO DEVE SER EXPORTADO
            If situacaoMatricula = 11 And o.dataSituacao < SharedVars.DataInicioExportacao Then Continue For
            'FIM 

            If situacaoMatricula = 3 Then
                ' For situation 3, the transfer record is looked up by enrolment. If the situation
                ' date falls outside the export window while another enrolment of the same student
                ' starts inside it, this row is skipped, and the student is reported only through
                ' that other enrolment.
                Dim mTransf As InovarDal.DALENSINOBASICO.MatriculaTransferida = lMatriculasTransferidas.Find(Function(x) x.Fk_Matricula = pkMatricula)

                Dim vecAlunosComTransferencia = dtMatriculas.Select(InovarDal.DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " <> " & pkMatricula & " AND " & InovarDal.DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " = " & pkAluno)

                Dim temOutra = vecAlunosComTransferencia.Where(Function(x) x.Try(Of DateTime)(InovarDal.DALENSINOBASICO.Matricula.Columns.DataMatricula, New DateTime(1900, 1, 1)).IsBetween(SharedVars.DataInicioExportacao, SharedVars.DataExportacao)).Any()

                If Not dataSituacao.IsBetween(SharedVars.DataInicioExportacao, SharedVars.DataExportacao) And temOutra Then Continue For

                ' Destination type and school name are filled only when a transfer record exists.
                ' Otherwise a situation-3 record carries no destination.
                If mTransf IsNot Nothing Then
                    o.destino = mTransf.Fk_TipologiaEscolaMISI
                    o.transferidoPara = mTransf.NomeEscola
                End If
            End If

            ' Only for PIEF levels. The 1900-01-01 sentinel means there is no conclusion date. A
            ' conclusion before the window drops the row. A conclusion inside the window up to the
            ' export date sets situation 4 with that date. A later conclusion leaves the record
            ' unchanged.
            If TypeOf o.nivel Is ExportacaoMISI.Niveis.PIEFEB Then
                Dim dataPIEF As DateTime = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.DataConclusaoPIEF, New DateTime(1900, 1, 1))
                If dataPIEF <> New DateTime(1900, 1, 1) Then
                    If dataPIEF < SharedVars.DataInicioExportacao Then Continue For
                    If dataPIEF <= SharedVars.DataExportacao Then
                        o.dataSituacao = dataPIEF
                        o.situacaoAtual = 4
                    End If
                End If
            End If

            o.codEscola = escolaAgrup.CodigoEscolaMISI
            o.tabalhadorEstudante = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.TrabalhadorEstudante, False)
            o.ne = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.AlunoComNEE, False)
            o.reduzTurma = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.ReduzTurma, 0)
            o.ca = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.CurriculoAlternativo, False)
            ' The benefit level is derived from the exported year and the enrolment's scale text,
            ' with an empty string when the column is missing.
            o.beneficiarioSASE = GetIDEscalao(SharedVars.AnoExportar, drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.EscalaoAse, ""))
            o.aec = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.Aec, False)

            ' Filled by exactly one of the two grade paths below and assigned to o.rTurmas after
            ' the branch.
            Dim lInscricoesTurma As New List(Of AlunosExportacaoMomentoX.InscricaoTurma)

            Dim linhaMatriculaTurmaPrincipal As Integer = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.Fk_Turma, 0)

            Dim alunoMatricula As Integer = pkAluno

            ' Assessments are matched by student, not by enrolment. Two enrolment rows of the same
            ' student therefore receive the same vocational registrations.
            Dim lAvaliacoesPrincipaisMatricula = lAvaliacoes.FindAll(Function(x) x.AlunoID = alunoMatricula)

            If lAvaliacoesPrincipaisMatricula.Count > 0 Then

                ' The class of the first assessment in list order is marked as the principal
                ' registration, so the order returned by ListarAvaliacoesEntre decides which class
                ' is principal.
                Dim ultimoAnoMatricula As Integer = lAvaliacoesPrincipaisMatricula.First().TurmaId

                ' avaliacoes da turma
                Dim turmaIDs = lAvaliacoesPrincipaisMatricula.Select(Function(x) x.TurmaId).Distinct()

                For Each turmaId In turmaIDs

                    ' todas avalicoes desta turma
                    Dim avaliacoesDaTurma = lAvaliacoesPrincipaisMatricula.Where(Function(x) x.TurmaId = turmaId)

                    Dim codigoTurma As Integer = turmaId

                    'Encontrar a informacao relativa ao codigo desta turma

                    Dim drTurma = dtEquivalencias.Select(InovarDal.DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & codigoTurma)
                    ' A class with no equivalence row produces no registration at all, even when
                    ' the student has assessments in it.
                    If drTurma.Any() Then

                        ' Já temos a turma, já temos todas as avaliaçőes para tratar
                        Dim designacao As String = drTurma.First().Try(Of String)(InovarDal.DALENSINOBASICO.Turma.Columns.Designacao, "")
                        Dim ano As Integer = avaliacoesDaTurma.First.AnoId

                        Dim i As New AlunosExportacaoMomentoX.InscricaoTurma
                        ' The MISI class code is built from the exported year and the class id
                        ' with all three flags False, and pkTurma keeps the raw id.
                        i.id = exportacaoService.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, codigoTurma, False, False, False)
                        i.pkTurma = codigoTurma

                        ' With semesters, moment 3 gives S1 and moment 4 gives S2, and moment 2
                        ' leaves tipoAval unset. With periods, moments 2, 3 and 4 give P1, P2 and
                        ' P3. The fallback path applies the same mapping.
                        If (MomentosAvaliacaoHelper.VerificaConfiguracaoUsaSemestresByTurmaId(codigoTurma)) Then
                            Select Case momento
                                Case 3
                                    i.tipoAval = "S1"
                                Case 4
                                    i.tipoAval = "S2"
                            End Select
                        Else
                            Select Case momento
                                Case 2
                                    i.tipoAval = "P1"
                                Case 3
                                    i.tipoAval = "P2"
                                Case 4
                                    i.tipoAval = "P3"
                            End Select
                        End If

                        i.principal = (turmaId = ultimoAnoMatricula)

                        ' Nesta turma, para cada avaliacao, verificar em que modulo está esta avaliacao
                        ' Se ja existir conta no mesmo modulo é do mesmo
                        ' Se já existir 2 (modulo e disciplina) então é conta para a media disciplina, nao conta para a media modulo
                        ' Senao está no modulo e é uma nova disciplina

                        'Para cada avaliacao do aluno nesta turma
                        For Each avaliacao In avaliacoesDaTurma

                            ' Key into the module absence dictionaries. For example, student 1234
                            ' and module matrix 56 give "1234#56".
                            Dim chaveFaltas = avaliacao.AlunoId & "#" & avaliacao.MatrizModuloVocacionalId

                            ' The discipline row must match both the class and the assessment's
                            ' curriculum matrix. The first match supplies the MISI code and the
                            ' parameter.
                            Dim drDisciplina = dtEquivalencias.Select(InovarDal.DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & codigoTurma & " AND " & InovarDal.DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & " = " & avaliacao.MatrizCurricularId)
                            If drDisciplina.Count = 0 Then
                                'Nao exporta disciplinas que nao tenham codigo de exportacao. Não mandar aviso porque existem disciplinas sem codigo para MISI.
                            Else

                                ' Agora 'apenas' se calcula o tipo de avaliacao. Os calculos acontecem todos no averang
                                Dim a As New AlunosExportacaoMomentoX.InscricaoTurma.avaliacao

                                a.disciplina = drDisciplina.First().Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI, "")

                                ' The module text is cut to at most 16 characters, and the grade
                                ' is copied as given by the assessment.
                                a.modulo = Left(avaliacao.Modulo, 16)
                                a.classificacao = avaliacao.Nota
                                a.fi = dicFaltasInjustificadasModulos.Try(chaveFaltas, 0)
                                a.fj = dicFaltasJustificadasModulos.Try(chaveFaltas, 0)
                                a.parametro = drDisciplina.First().Try(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                                i.avalicoes.Add(a)
                            End If
                        Next

                        lInscricoesTurma.Add(i)
                    End If
                Next

            Else

                'nao ha avaliacoes, verifica se o registo foi avaliado
                Dim rowsAvaliacao As DataRow() = dtAvaliacoesPrincipais.Select(InovarDal.DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " = " & pkMatricula)
                ' Fallback path: an enrolment with no grade rows is not exported at all, not even
                ' with identity data only.
                If rowsAvaliacao.Length = 0 Then Continue For

                ' The main class comes from the first grade row. Its year, from dicTurmasAno, is
                ' compared below with each grouped class's year.
                Dim turmaOriginalMatricula As Integer = rowsAvaliacao(0).Try(Of Integer)("TurmaPrincipal", 0)
                Dim anoTurmaOriginal As Integer = dicTurmasAno.Try(turmaOriginalMatricula, 0)

                ' One registration is built or extended per distinct source class in the grade
                ' rows.
                Dim distTurmas = rowsAvaliacao.Distinct(InovarDal.DALENSINOBASICO.Turma.Columns.Pk_Turma)

                For Each turmaId In distTurmas

                    Dim rowsAno = rowsAvaliacao.Where(Function(x) x.Try(Of Integer)(InovarDal.DALENSINOBASICO.Turma.Columns.Pk_Turma, 0) = turmaId)

                    Dim codigoTurma As Integer = rowsAno.First().Try(Of Integer)(InovarDal.DALENSINOBASICO.Turma.Columns.Pk_Turma, 0)

                    Dim designacaoTurma As String = rowsAno.First().Try(Of String)(InovarDal.DALENSINOBASICO.Turma.Columns.Designacao, "")

                    Dim anoId As Integer = rowsAno.First.Try(Of Integer)(InovarDal.DALENSINOBASICO.Turma.Columns.Fk_Ano, 0)

                    Dim i As New AlunosExportacaoMomentoX.InscricaoTurma

                    Dim exists As Boolean = False
                    ' The grade rows' class is replaced by its grouped class. All later lookups,
                    ' the MISI id and pkTurma use the grouped id.
                    Dim codigoTurmaMisi As Integer = dicAgrupamentoTurmas.Item(codigoTurma)

                    ' Several source classes can map to the same grouped class. Reusing the
                    ' existing registration makes their grades accumulate in one entry, and exists
                    ' keeps it from being added a second time at the end of the iteration.
                    Dim existingInscricaoTurma = lInscricoesTurma.Find(Function(x) x.pkTurma = codigoTurmaMisi)

                    If existingInscricaoTurma IsNot Nothing Then
                        i = existingInscricaoTurma
                        exists = True
                    End If


                    'CHAMADA Á FEIÇÃO PARA ENVIAR COMO PRINCIPAL A TURMA DE UM CLIENTE PELO FACTO DE TEREM HÁ 4 ANOS UMA TURMA DE FINAL DE 1º ANO QUE NAO PASSA PARA 2º
                    'E NAO PORQUE ACHAMOS QUE SEJA CORRETO


                    If SharedVars.nifBrirelin AndAlso codigoTurmaMisi <> turmaOriginalMatricula AndAlso anoId = anoTurmaOriginal Then
                        ' Only applies when SharedVars.nifBrirelin is set and the grouped class
                        ' differs from the enrolment's main class while both have the same year.
                        ' The registration is then sent under the main class instead.
                        codigoTurmaMisi = turmaOriginalMatricula

                        ' After the redirect to the main class, the lookup is repeated for that
                        ' id, and exists is recomputed so the add at the end stays correct.
                        existingInscricaoTurma = lInscricoesTurma.Find(Function(x) x.pkTurma = codigoTurmaMisi)

                        If existingInscricaoTurma IsNot Nothing Then
                            i = existingInscricaoTurma
                        Else
                            i = New AlunosExportacaoMomentoX.InscricaoTurma
                        End If
                        exists = existingInscricaoTurma IsNot Nothing
                    End If

                    ' These are set even on a reused registration, which rewrites the same values.
                    i.id = exportacaoService.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, codigoTurmaMisi, False, False, False)
                    i.pkTurma = codigoTurmaMisi

                    ' The semester test uses the source class, not the grouped or redirected one,
                    ' so tipoAval follows the class the grades came from.
                    Dim usaSemestres As Boolean = MomentosAvaliacaoHelper.VerificaConfiguracaoUsaSemestresByTurmaId(codigoTurma)

                    If usaSemestres Then
                        Select Case momento
                            Case 3
                                i.tipoAval = "S1"
                            Case 4
                                i.tipoAval = "S2"
                        End Select
                    Else
                        Select Case momento
                            Case 2
                                i.tipoAval = "P1"
                            Case 3
                                i.tipoAval = "P2"
                            Case 4
                                i.tipoAval = "P3"
                        End Select
                    End If

                    ' principal compares the source class with the main class. When several source
                    ' classes feed one registration, the last one processed decides the flag.
                    i.principal = (codigoTurma = turmaOriginalMatricula)

                    For Each avalicao In rowsAno

                        'Ver o id da matricula
                        'Se ja existir linha com o modulio de parametro e nao existir para a disciplina, grava no modulo
                        'Se existir duas linha gravar como disciplina e contabilizar na media? Como?

                        Dim modulo As String = "Ano Letivo"
                        ' disciplina holds the per-line key Pk_LinhaMatricula. It indexes the
                        ' absence dictionaries and the exam dictionary, while mdInterna holds the
                        ' MISI discipline code.
                        Dim disciplina As Integer = avalicao.Try(Of Integer)(InovarDal.DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                        Dim mdInterna As Integer = avalicao.Try(Of Integer)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI, 0)

                        'SE FOR 2021/2022 O 6ºANO TEM APENAS PARAMETRO GLOBAL SEM DISCIPLINAS
                        If (IsIn(anoId, 5, 6, 7)) Then
                            ' For year ids 5, 6 and 7 the evaluation type is cleared and no
                            ' discipline grade is added. For year id 8 only the codes 22306 and
                            ' 46104 are kept, and every other line is skipped.
                            i.tipoAval = ""
                        ElseIf anoId = 8 And Not IsIn(mdInterna, 22306, 46104) Then
                            Continue For
                        Else
                            ' av carries the moment's grade. avExames and avFinal are filled the
                            ' same way but only added to the registration in moment 4.
                            Dim av As New AlunosExportacaoMomentoX.InscricaoTurma.avaliacao

                            av.disciplina = mdInterna

                            Dim avExames As New AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                            Dim avFinal As New AlunosExportacaoMomentoX.InscricaoTurma.avaliacao

                            avExames.disciplina = mdInterna
                            avFinal.disciplina = mdInterna

                            If usaSemestres Then
                                Select Case momento
                                    Case 3
                                        ' The grade column follows the moment. With semesters, 3
                                        ' reads Nota1P and 4 reads Nota3P. With periods, 2, 3 and
                                        ' 4 read Nota1P, Nota2P and Nota3P. Any other combination
                                        ' leaves the classification unset.
                                        av.classificacao = avalicao.Try(Of String)(InovarDal.DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota1P, "")
                                    Case 4
                                        av.classificacao = avalicao.Try(Of String)(InovarDal.DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota3P, "")
                                End Select
                            Else
                                Select Case momento
                                    Case 2
                                        av.classificacao = avalicao.Try(Of String)(InovarDal.DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota1P, "")
                                    Case 3
                                        av.classificacao = avalicao.Try(Of String)(InovarDal.DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota2P, "")
                                    Case 4
                                        av.classificacao = avalicao.Try(Of String)(InovarDal.DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota3P, "")
                                End Select
                            End If

                            ' Period absences come from the per-line dictionaries and final
                            ' absences from the totals, each 0 when the line has no entry.
                            av.fi = dicFaltasInjustificadas.Try(disciplina, 0)
                            av.fj = dicFaltasJustificadas.Try(disciplina, 0)

                            avFinal.fi = dicFaltasInjustificadasTotais.Try(disciplina, 0)
                            avFinal.fj = dicFaltasJustificadasTotais.Try(disciplina, 0)

                            ' The class-level MISI parameter is the default. A non-empty
                            ' student-level parameter overrides it on all three entries.
                            av.parametro = avalicao.Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                            avExames.parametro = avalicao.Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                            avFinal.parametro = avalicao.Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")

                            If avalicao.Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "") <> "" Then
                                av.parametro = avalicao.Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                avExames.parametro = avalicao.Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                avFinal.parametro = avalicao.Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                            End If

                            i.avalicoes.Add(av)
                            ' In moment 4 the exam and final entries are added even without an
                            ' exam record, keeping their defaults and the total absences. With a
                            ' record, exam absences are set to 0, year id 8 also zeroes final
                            ' absences, and the exam and final grades are copied.
                            If (momento = 4) Then
                                Dim valorDic As ClassificacaoExameEFinal = dicClassificacoesExames.Try(disciplina, Nothing)
                                If (valorDic IsNot Nothing) Then
                                    avExames.fi = 0
                                    avExames.fj = 0
                                    avExames.classificacao = valorDic.NotaExame

                                    'Caso do ano 8, remover faltas do parâmetro final
                                    If anoId = 8 Then
                                        avFinal.fi = 0
                                        avFinal.fj = 0
                                    End If

                                    avFinal.classificacao = valorDic.NotaFinal
                                End If
                                i.avalicoesEx.Add(avExames)
                                i.avalicoesFn.Add(avFinal)
                            End If

                        End If
                    Next

                    ' Only a registration created in this iteration is added, since a reused one
                    ' is already in the list.
                    If Not exists Then
                        lInscricoesTurma.Add(i)
                    End If
                Next
            End If

            ' A vocational student whose classes all lack equivalence rows still gets a record,
            ' with an empty registration list.
            o.rTurmas = lInscricoesTurma

            o.pc = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.TemComputador, False)
            o.net = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.TemInternet, False)

            'Parte da identificacao
            Dim subsidioEntidade As Integer = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.SubsidioEntidade, 0)

            ' The subsidy number goes to niss for entity 2 and to ncga for entity 3. Any other
            ' entity leaves both unset.
            If subsidioEntidade = 2 Then
                o.niss = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.SubsidioNumero)
            ElseIf subsidioEntidade = 3 Then
                o.ncga = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.SubsidioNumero)
            End If

            o.escalao = drMatricula.Try(InovarDal.DALENSINOBASICO.Matricula.Columns.EscalaoAbonoFamilia, 0)

            o.nif = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.NFiscal, 0)

            'Verifica SNS
            Dim nSNS As String = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.N_Benef)

            ' The health number is kept only when the service code is 1 to 5 and the value is
            ' numeric with exactly 9 characters. For example, "123456789" with service 3 is kept,
            ' while "12345678", or any value with service 0, becomes "999999999".
            If IsIn(drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Servico_Social, 0), 1, 2, 3, 4, 5) AndAlso IsNumeric(nSNS) AndAlso nSNS.Length = 9 Then
                o.sns = Left(nSNS, 9)
            Else
                o.sns = "999999999"
            End If


            'FIM Verifica SNS

            o.numUnicoAluno = drIdent.Try(InovarDal.DALIDENT.IdentAluno.Columns.NumUnicoMISI)

            ' Records are appended in the order of the enrolment rows, so the returned list
            ' follows dtMatriculas order minus the skipped rows.
            lRetorno.Add(o)
        Next

        ' Holds one entry per exported enrolment row, so a student can appear more than once.
        Return lRetorno
    End Function
End Class
