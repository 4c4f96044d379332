' Builds, for one export moment, the list of per-enrolment student records: identity, residence,
' parents, guardian, enrolment situation, and classes with grades and absences. GenerateInfoAlunos
' first loads the enrolment table and takes distinct key lists from it. It then loads each lookup
' table in bulk with one IN query, so the per-enrolment loop only filters in-memory tables and
' lists. Each enrolment row passes several checks that may drop it. Rows that remain get their
' classes from vocational module evaluations or, when the student has none, from the regular grade
' table. The momento argument selects the period grade column, the evaluation label and whether
' exam and final grades are added.
Imports ExportacaoMISI.Niveis
Imports InovarDal
Imports InovarMais.Core
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarServices
Imports InovarServices.EnsinoBasico.Vocacional
Imports InovarServices.EnsinoBasico.Vocacional.AvaliacaoService

Partial Public Class Service

    ''' <summary>
    ''' Returns one record per enrolment row that survives the filters below, in the order of
    ''' dtMatriculas. A row is dropped when the student has no identity row, when status 11 predates
    ''' the window, when a status-3 row falls outside the window while another enrolment lies inside
    ''' it, when a PIEF conclusion predates the window, or when the regular branch finds no
    ''' evaluation rows. momento is compared against 2, 3 and 4.
    ''' </summary>
    Private Function GenerateInfoAlunos(momento As Integer) As List(Of MomentoXInfo.AlunosExportacaoMomentoX)
        ' Used only to build the class code written into each class entry, for both the vocational
        ' and the regular branch.
        Dim d As New InovarServices.GLOBAL_.ExportacaoMISIService

        ' Every later key list is derived from this table, so it drives which students, guardians,
        ' schools and enrolments are loaded at all.
        Dim dtMatriculas As DataTable = GetMatriculas()
        Dim pkAlunos As List(Of Integer)
        Dim pkMatriculas As List(Of Integer)
        Dim pkEncarregados As List(Of Integer)
        Dim pkEscola As List(Of Integer)
        Dim dtAlunosNumMatriculas As DataTable
        Dim lstEscolaAgrupamento As List(Of DALIDENT.EscolasAgrupamento)

        ' These distinct key lists feed bulk IN queries, so each related table is read once for
        ' the whole export rather than once per row.
        pkAlunos = dtMatriculas.Distinct(DALENSINOBASICO.Matricula.Columns.Fk_Aluno)
        pkMatriculas = dtMatriculas.Distinct(DALENSINOBASICO.Matricula.Columns.Pk_Matricula)
        pkEncarregados = dtMatriculas.Distinct(DALENSINOBASICO.Matricula.Columns.Fk_EncarregadoEducacao)
        ' The school key is read through a Turma column name, so the enrolment table is expected
        ' to carry the class's school alongside the enrolment fields.
        pkEscola = dtMatriculas.Distinct(DALENSINOBASICO.Turma.Columns.Fk_Escola)
        ' Used later to count how many enrolments a student has at the same level (Fk_Nivel).
        dtAlunosNumMatriculas = GetNumeroDeMatriculasAlunos(pkAlunos)
        ' School rows for every school in the export, looked up per enrolment to get the school
        ' code written to the record.
        lstEscolaAgrupamento = (New DALIDENT.EscolasAgrupamentoCollection).Where(DALIDENT.EscolasAgrupamento.Columns.Pk_EscolaAgrupamento, SubSonic.Comparison.In, pkEscola).Load().GetList()

        'Ciclos de avaliações intercalares
        Dim avs As New EnsinoBasico.Vocacional.AvaliacaoService
        Dim listaAvaliacoeAlunoModulo As List(Of AvaliacaoAlunoModulo)
        ' Module evaluations dated inside the export window, from DataInicioExportacao to
        ' DataExportacao. They are filtered by student id in the loop and take precedence over the
        ' regular grades in dtAvals.
        listaAvaliacoeAlunoModulo = avs.ListarAvaliacoesEntre(SharedVars.DataInicioExportacao, SharedVars.DataExportacao)
        ' Regular grade rows per enrolment, used only for students without module evaluations in
        ' the window.
        Dim dtAvals As DataTable = GetAvaliacoes(pkMatriculas)
        ' Left empty unless momento is 4, so the exam and final grade lookup further down finds
        ' nothing for other moments.
        Dim notasExame = New Dictionary(Of Integer, ClassificacaoExameEFinal)
        If momento = 4 Then
            notasExame = GetNotasExame(pkMatriculas)
        End If
        ' Period absence counts keyed by enrolment line, written with the period grade.
        Dim numFI = GetFaltasInjustificadas(pkMatriculas)
        Dim numFJ = GetFaltasJustificadas(pkMatriculas)
        ' Total absence counts keyed by enrolment line, written only with the final grade at
        ' momento 4.
        Dim numFIt = GetFaltasInjustificadasTotais(pkMatriculas)
        Dim numFJt = GetFaltasJustificadasTotais(pkMatriculas)
        ' Absence counts for module evaluations, keyed by the string "studentId#moduleMatrixId"
        ' built in the vocational branch.
        Dim numFIm = GetFaltasInjustificadasModulos(pkMatriculas)
        Dim numFJm = GetFaltasJustificadasModulos(pkMatriculas)
        ' Class-to-discipline mapping rows; a vocational class with no row here is left out of the
        ' record entirely.
        Dim dtEquiMISITurmas As DataTable = GetEquivalenciasMISIVocacional()
        'Antes usávamos as transferencias dado no ano actual
        'Para o ano a exportar, usamos a tabela
        Dim dr As DataRow() = dtMatriculas.Select(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " = 3")
        Dim pkMatriculasTransferidas As IEnumerable(Of Integer)
        ' Keys of every enrolment row with status 3, using 0 when the key cannot be read. Distinct
        ' keeps the IN list free of repeats.
        pkMatriculasTransferidas = dr.Select(Function(x) x.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)).Distinct()
        Dim listaMatriculasTransferidasParaCalculo As List(Of DALENSINOBASICO.MatriculaTransferida)
        ' Transfer records for those enrolments, searched by Fk_Matricula when a status-3 row is
        ' emitted.
        listaMatriculasTransferidasParaCalculo = (New DALENSINOBASICO.MatriculaTransferidaCollection).Where(DALENSINOBASICO.MatriculaTransferida.Columns.Fk_Matricula, SubSonic.Comparison.In, pkMatriculasTransferidas).Load().GetList()

        'Níveis
        Dim lstN As List(Of INivel)
        Dim lsInovarNiveisBLL As New Niveis.Loader
        ' Level objects for the export year, matched to each record by enrolment key. A missing
        ' match leaves nivel as Nothing.
        lstN = lsInovarNiveisBLL.GetAllNivelData(SharedVars.AnoExportar)
        ' Identity rows for all students; every personal field below is read from here, and keys
        ' for the lookup tables are collected from it next.
        Dim dt As DataTable = GetIdentificacoes(pkAlunos)
        ' Postal code and parish keys limit the address lookup tables to values that students
        ' actually use.
        Dim pkCodigoPostal = dt.Distinct(DALIDENT.IdentAluno.Columns.Id_Codigo_Postal)
        Dim pkFreguesiaResidencia = dt.Distinct(DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia)

        ' Country keys from the student, father and mother fields are merged into one list because
        ' all of them resolve against the same nationality table. The guardian's keys are appended
        ' after dtEE is loaded.
        Dim pkPais As List(Of Integer) = dt.Distinct(DALIDENT.IdentAluno.Columns.Id_NaturalidadePais).ToList
        pkPais.AddRange(dt.Distinct(DALIDENT.IdentAluno.Columns.Id_Nacionalidade))
        pkPais.AddRange(dt.Distinct(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai))
        pkPais.AddRange(dt.Distinct(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai))
        pkPais.AddRange(dt.Distinct(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae))
        pkPais.AddRange(dt.Distinct(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae))

        ' Education level, profession and employment keys are also merged across father, mother
        ' and guardian, one list per lookup table.
        Dim pkFormacao As List(Of Integer) = dt.Distinct(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai).ToList
        pkFormacao.AddRange(dt.Distinct(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae))

        Dim pkProfisao As List(Of Integer) = dt.Distinct(DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai).ToList
        pkProfisao.AddRange(dt.Distinct(DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae))

        Dim pkSituacaoEmprego As List(Of Integer) = dt.Distinct(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai).ToList
        pkSituacaoEmprego.AddRange(dt.Distinct(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae))

        ' Guardian rows for all enrolments. Their country, education, profession and employment
        ' keys are appended to the same lists before those tables are loaded.
        Dim dtEE As DataTable = GetEEs(pkEncarregados)

        pkPais.AddRange(dtEE.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade))
        pkPais.AddRange(dtEE.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade))

        pkFormacao.AddRange(dtEE.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional))

        pkProfisao.AddRange(dtEE.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao))

        pkSituacaoEmprego.AddRange(dtEE.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego))

        ' Each lookup table is loaded once with the merged key list. Repeats in a list only repeat
        ' values inside the IN clause.
        Dim lstProfissao = New DALMISI.Profissao_MisiCollection().Where(DALMISI.Profissao_Misi.Columns.Pk_ProfissaoMISI, SubSonic.Comparison.In, pkProfisao).Load().GetList()
        Dim lstNacionalidade = New DALMISI.Nacionalidade_MisiCollection().Where(DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, pkPais).Load().GetList()
        Dim lstSituacaoEmprego = New DALMISI.SituacaoEmprego_MisiCollection().Where(DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In, pkSituacaoEmprego).Load().GetList()

        Dim lstFormacao = New DALMISI.FormacaoAcademica_MisiCollection().Where(DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.In, pkFormacao).Load().GetList()
        Dim listaCodigosPostais = New DALMISI.T_Codigos_PostaiCollection().Where(DALMISI.T_Codigos_Postai.Columns.Id, SubSonic.Comparison.In, pkCodigoPostal).Load().GetList()
        Dim lstFreguesias = New DALMISI.Freguesias_MisiCollection().Where(DALMISI.Freguesias_Misi.Columns.Pk_FreguesiasMISI, SubSonic.Comparison.In, pkFreguesiaResidencia).Load().GetList()

        ' The kinship table is loaded whole rather than filtered by key.
        Dim lstParentesco = New DALMISI.Parentesco_MisiCollection().Load().GetList()

        ' Maps each class key to a group code. The regular branch uses it so that classes sharing
        ' a group code end up in one class entry.
        Dim dicionarioDeAgrupacoes = AgrupadorDeTurmas.GetDicionarioDeAgrupacoes2()
        Dim result = New List(Of MomentoXInfo.AlunosExportacaoMomentoX)

        ' One pass per enrolment row. A student with several enrolments yields several records
        ' unless filters drop some of them.
        For Each drMatricula As DataRow In dtMatriculas.Rows
            Dim pkMatricula = drMatricula.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)
            Dim pkAluno = drMatricula.Try(DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
            Dim pkEE = drMatricula.Try(DALENSINOBASICO.Matricula.Columns.Fk_EncarregadoEducacao, 0)
            Dim pkEscolaAux = drMatricula.Try(DALENSINOBASICO.Turma.Columns.Fk_Escola, 0)
            ' The school row for this enrolment's school, whose code is copied into codEscola
            ' further down.
            Dim plkEscolaAgrupamento = lstEscolaAgrupamento.Find(Function(x) x.Pk_EscolaAgrupamento = pkEscolaAux)

            ' Identity rows are matched by student key. An enrolment whose student has no identity
            ' row produces no record.
            Dim aux = dt.Select(DALIDENT.IdentAluno.Columns.Pk_IdentAluno & " = " & pkAluno)
            If aux.Count = 0 Then
                Continue For
            End If
            Dim drAlunos As DataRow = aux.FirstOrDefault()

            Dim alunoNovo = New MomentoXInfo.AlunosExportacaoMomentoX()

            alunoNovo.nome = drAlunos.Try(DALIDENT.IdentAluno.Columns.Nome)
            alunoNovo.tipoBi = drAlunos.Try(DALIDENT.IdentAluno.Columns.Id_TipoDocIdent, 0)
            ' A bi document keeps the stored number and derives its control digit with DaDigitoBI.
            ' A cc document is split by DaControloCC, whose first element becomes the control
            ' digit and last element the number. Any other type stores the raw document number
            ' with no control digit.
            If (alunoNovo.tipoBi = TipoDocumento.bi) Then
                alunoNovo.bi = drAlunos.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent)
                alunoNovo.digitoControlo = DaDigitoBI(alunoNovo.bi)
            Else
                If (alunoNovo.tipoBi = TipoDocumento.cc) Then
                    Dim cc = DaControloCC(drAlunos.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent))
                    alunoNovo.digitoControlo = cc.First()
                    alunoNovo.bi = cc.Last()
                Else
                    alunoNovo.bi = drAlunos.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent)
                End If
            End If
            ' The birth date, or 1 January 1900 when absent, goes through a zero-padded
            ' day/month/year string and back through CDate.
            alunoNovo.nascimento = CDate(drAlunos.Try(Of Date)(DALIDENT.IdentAluno.Columns.Nascimento, New Date(1900, 1, 1)).To_ddmmyyyy_ZeroPadded)
            alunoNovo.sexo = drAlunos.Try(DALIDENT.IdentAluno.Columns.Sexo)
            ' Matched by enrolment key, not student key, so each enrolment gets its own level. The
            ' PIEFEB type check further down depends on this value.
            alunoNovo.nivel = lstN.Find(Function(x) x.pkMatricula = pkMatricula)
            'RESIDENCIA
            alunoNovo.rContacto.morada = drAlunos.Try(DALIDENT.IdentAluno.Columns.Residencia)

            Dim pkCp As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.Id_Codigo_Postal, 0)
            ' GetFullCP turns the stored postal-code key into the full code using the preloaded
            ' list.
            alunoNovo.rContacto.cp = GetFullCP(pkCp, listaCodigosPostais)

            Dim pkFreguesia As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia, 0)
            ' The tuple comes back as parish, municipality, district, in that order, and is
            ' unpacked in that order.
            Dim dcf As Tuple(Of String, String, String) = GetDistritoConcelhoFreguesia(pkFreguesia, lstFreguesias)
            alunoNovo.rContacto.freguesia = dcf.Item1
            alunoNovo.rContacto.concelho = dcf.Item2
            alunoNovo.rContacto.distrito = dcf.Item3
            'FIM RESIDENCIA
            'NATURALIDADE/NACIONALIDADE DO ALUNO
            Dim pkNaturalidade As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.Id_NaturalidadePais, 0)
            alunoNovo.naturalidade = GetNacionalidade(pkNaturalidade, lstNacionalidade)

            Dim pkNacionalidade As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade, 0)
            alunoNovo.nacionalidade = GetNacionalidade(pkNacionalidade, lstNacionalidade)
            'FIM NATURALIDADE/NACIONALIDADE DO ALUNO
            'CONTACTOS
            If IsNumeric(drAlunos.Try(Of String)(DALIDENT.IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim()) Then
                alunoNovo.rContacto.telefone = CInt(Left(drAlunos.Try(Of String)(DALIDENT.IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim(), 9))
            End If

            alunoNovo.rContacto.email = drAlunos.Try(DALIDENT.IdentAluno.Columns.Email)
            'FIM CONTACTOS
            'DADOS PAI
            Dim pkNaturalidadePai As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai, 0)
            alunoNovo.rPai.naturalidade = GetNacionalidade(pkNaturalidadePai, lstNacionalidade)

            Dim pkNacionalidadePai As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai, 0)
            alunoNovo.rPai.nacionalidade = GetNacionalidade(pkNacionalidadePai, lstNacionalidade)

            Dim pkFormacaoPai As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai, 0)
            alunoNovo.rPai.formacaoAcademica = GetFormacaoAcademica(pkFormacaoPai, lstFormacao)

            Dim pkProfissaoPai As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai, 0)
            alunoNovo.rPai.profissao = GetProfissao(pkProfissaoPai, lstProfissao)

            Dim pkSituacaoEmpregoPai As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai, 0)
            alunoNovo.rPai.sitEmprego = GetSituacaoEmprego(pkSituacaoEmpregoPai, lstSituacaoEmprego)

            alunoNovo.rPai.falecido = drAlunos.Try(Of Boolean)(DALIDENT.IdentAluno.Columns.Falecido_Pai, False)
            'FIM DADOS PAI
            'DADOS MAE
            Dim pkNaturalidadeMae As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae, 0)
            alunoNovo.rMae.naturalidade = GetNacionalidade(pkNaturalidadeMae, lstNacionalidade)

            Dim pkNacionalidadeMae As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae, 0)
            alunoNovo.rMae.nacionalidade = GetNacionalidade(pkNacionalidadeMae, lstNacionalidade)

            Dim pkFormacaoMae As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae, 0)
            alunoNovo.rMae.formacaoAcademica = GetFormacaoAcademica(pkFormacaoMae, lstFormacao)

            Dim pkProfissaoMae As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae, 0)
            alunoNovo.rMae.profissao = GetProfissao(pkProfissaoMae, lstProfissao)

            Dim pkSituacaoEmpregoMae As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae, 0)
            alunoNovo.rMae.sitEmprego = GetSituacaoEmprego(pkSituacaoEmpregoMae, lstSituacaoEmprego)
            alunoNovo.rMae.falecido = drAlunos.Try(Of Boolean)(DALIDENT.IdentAluno.Columns.Falecido_Mae, False)
            'FIM DADOS MAE
            'EE
            Dim drEE As DataRow = dtEE.Select(DALIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao & " = " & pkEE).FirstOrDefault
            If drEE IsNot Nothing Then
                ' The guardian's Tipo column is resolved to kinship through the whole-table
                ' kinship list.
                Dim tipoEE = drEE.Try(DALIDENT.EncarregadoEducacao.Columns.Tipo, 0)
                alunoNovo.rEE.parentesco = GetParentesco(tipoEE, lstParentesco)

                Dim pkNaturalidadeEE As Integer = drEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade, 0)
                alunoNovo.rEE.naturalidade = GetNacionalidade(pkNaturalidadeEE, lstNacionalidade)

                Dim pkNacionalidadeEE As Integer = drEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade, 0)
                alunoNovo.rEE.nacionalidade = GetNacionalidade(pkNacionalidadeEE, lstNacionalidade)

                Dim pkFormacaoEE As Integer = drEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional, 0)
                alunoNovo.rEE.formacaoAcademica = GetFormacaoAcademica(pkFormacaoEE, lstFormacao)

                Dim pkProfissaoEE As Integer = drEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao, 0)
                alunoNovo.rEE.profissao = GetProfissao(pkProfissaoEE, lstProfissao)

                Dim pkSituacaoEmpregoEE As Integer = drEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego, 0)
                alunoNovo.rEE.sitEmprego = GetSituacaoEmprego(pkSituacaoEmpregoEE, lstSituacaoEmprego)
            End If
            'FIM EE
            Dim pkNivelMatricula As Integer = drMatricula.Try(DALENSINOBASICO.Matricula.Columns.Fk_Nivel, 0)
            ' Counts this student's enrolments at the same level as the current row. For example,
            ' two earlier rows at level 5 plus this one at level 5 give 3.
            alunoNovo.numeroMatriculas = dtAlunosNumMatriculas.Select(DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " = " & pkAluno & " AND " & DALENSINOBASICO.Matricula.Columns.Fk_Nivel & " = " & pkNivelMatricula).Count
            ' currentSituacao and dataSituacao are local copies; the changes below affect only the
            ' exported values.
            Dim currentSituacao As Integer = drMatricula.Try(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula, 0)
            Dim dataSituacao As Date = drMatricula.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataSituacaoDaMatricula, New Date(1900, 1, 1))
            alunoNovo.dataSituacao = drMatricula.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataMatricula, New Date(1900, 1, 1))
            'ALTERAÇÃO MISI 22/7/2021
            If momento = 4 Then
                ' At momento 4 the default becomes 30 July of the following year. For example,
                ' AnoExportar 2020 gives 30/07/2021, and this too is kept only when the situation
                ' stays 1.
                alunoNovo.dataSituacao = New Date(SharedVars.AnoExportar + 1, 7, 30)
            End If

            If dataSituacao > SharedVars.DataExportacao Then
                currentSituacao = 1
            End If
            alunoNovo.cei = drMatricula.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.Cei, False)


            If momento = 4 Then
                ' The final moment derives the situation from the transition text, the evaluation
                ' key and the level as well as the status. The other moments use only status,
                ' birth date, situation date and cei.
                Dim tr As String = drMatricula.Try(DALENSINOBASICO.Matricula.Columns.TransitaExtenso)
                Dim pkAvaliacao As Integer = drMatricula.Try(DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula, 0)
                alunoNovo.situacaoAtual = GetSituacaoMomento4(currentSituacao, tr, pkAvaliacao, pkNivelMatricula, alunoNovo.cei, alunoNovo.nascimento, dataSituacao)
            Else
                alunoNovo.situacaoAtual = GetSituacaoAluno(currentSituacao, alunoNovo.nascimento, dataSituacao, alunoNovo.cei)
            End If
            ' Any situation other than 1 reports its own situation date, replacing the enrolment
            ' date or the 30 July default.
            If currentSituacao <> 1 Then
                alunoNovo.dataSituacao = dataSituacao
            End If

            ' A status-11 row whose situation date is before the window start is left out. At this
            ' point dataSituacao is the row's own situation date.
            If currentSituacao = 11 And alunoNovo.dataSituacao < SharedVars.DataInicioExportacao Then
                Continue For
            End If
            ' For a status-3 row, other enrolments of the same student are looked for in the
            ' loaded table. If one was made inside the window and this row's situation date lies
            ' outside it, this row is dropped in favour of that one.
            If currentSituacao = 3 Then
                Dim matriculaTransferida As DALENSINOBASICO.MatriculaTransferida = listaMatriculasTransferidasParaCalculo.Find(Function(m) m.Fk_Matricula = pkMatricula)
                'erro a excepctionar + tr
                Dim dr2 As DataRow() = dtMatriculas.Select(DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " <> " & pkMatricula & " AND " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " = " & pkAluno)
                Dim outraMatriculaNaJanela As Boolean = dr2.Where(Function(x) x.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataMatricula, New Date(1900, 1, 1)).IsBetween(SharedVars.DataInicioExportacao, SharedVars.DataExportacao)).Any()
                If dataSituacao.IsBetween(SharedVars.DataInicioExportacao, SharedVars.DataExportacao) = False And outraMatriculaNaJanela Then Continue For
                ' Destination type and school name are copied only when a transfer record exists;
                ' otherwise both fields stay unset.
                If matriculaTransferida IsNot Nothing Then
                    alunoNovo.destino = matriculaTransferida.Fk_TipologiaEscolaMISI
                    alunoNovo.transferidoPara = matriculaTransferida.NomeEscola
                End If
            End If
            ' For a PIEFEB level, a conclusion date before the window drops the record. A date up
            ' to the export date reports situation 4 on that date. A later date, or 1 January 1900
            ' meaning none, leaves the situation unchanged.
            If TypeOf alunoNovo.nivel Is PIEFEB Then
                Dim pfi = drMatricula.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataConclusaoPIEF, New Date(1900, 1, 1))
                If pfi <> New Date(1900, 1, 1) Then
                    If (pfi < SharedVars.DataInicioExportacao) Then
                        Continue For
                    End If
                    If pfi <= SharedVars.DataExportacao Then
                        alunoNovo.dataSituacao = pfi
                        alunoNovo.situacaoAtual = 4
                    End If
                End If
            End If

            'DADOS TURMA
            alunoNovo.codEscola = plkEscolaAgrupamento.CodigoEscolaMISI
            alunoNovo.tabalhadorEstudante = drMatricula.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.TrabalhadorEstudante, False)
            alunoNovo.ne = drMatricula.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.AlunoComNEE, False)
            alunoNovo.reduzTurma = drMatricula.Try(DALENSINOBASICO.Matricula.Columns.ReduzTurma, 0)
            alunoNovo.ca = drMatricula.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.CurriculoAlternativo, False)
            ' The stored escalao text is converted to an id by GetIDEscalao.
            alunoNovo.beneficiarioSASE = GetIDEscalao(drMatricula.Try(Of String)(DALENSINOBASICO.Matricula.Columns.EscalaoAse, ""))

            alunoNovo.aec = drMatricula.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.Aec, False)

            ' Collects this record's class entries from one of the two branches below, then
            ' becomes rTurmas.
            Dim turmasFiltradasRegular = New List(Of MomentoXInfo.AlunosExportacaoMomentoX.InscricaoTurma)()

            Dim pkTurmaAux As Integer = drMatricula.Try(DALENSINOBASICO.Matricula.Columns.Fk_Turma, 0)
            ' Filtered by student, not by enrolment, so every enrolment row of the same student
            ' receives the same module classes.
            Dim avaliacoesModulosAluno As List(Of AvaliacaoAlunoModulo) = listaAvaliacoeAlunoModulo.FindAll(Function(x) x.AlunoId = pkAluno)


            ' Students with module evaluations in the window take their classes from them, and the
            ' regular grade table is not consulted for them.
            If avaliacoesModulosAluno.Count > 0 Then
                'Como ja temos a turma independete de se foi com troca ou não, id da turma, seleciona-se so em baixo
                Dim turmaPrincial = avaliacoesModulosAluno.First.TurmaId
                Dim turmas As IEnumerable(Of Integer) = avaliacoesModulosAluno.Select(Function(x) x.TurmaId).Distinct
                For Each t As Integer In turmas
                    Dim avaliacoesModulosDaTurma = avaliacoesModulosAluno.Where(Function(x) x.TurmaId = t)
                    Dim pkTurma2 = t
                    ' Classes without a mapping row in dtEquiMISITurmas are skipped entirely,
                    ' including all of their evaluations.
                    If dtEquiMISITurmas.Select(DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & pkTurma2).Any() Then
                        Dim designac = dtEquiMISITurmas.Select(DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & pkTurma2).First().Try(Of String)(DALENSINOBASICO.Turma.Columns.Designacao, "")
                        Dim pkanoFormacao As Integer = avaliacoesModulosDaTurma.First.AnoId
                        Dim turmasComAvaliacao As New MomentoXInfo.AlunosExportacaoMomentoX.InscricaoTurma()
                        ' The class code is built from the real class key here, unlike the regular
                        ' branch, which uses the group code.
                        turmasComAvaliacao.id = d.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, pkTurma2, False, False, False)
                        turmasComAvaliacao.pkTurma = pkTurma2
                        ' The label follows the moment, P1 to P3 for moments 2 to 4. Any other
                        ' moment leaves tipoAval unset.
                        Select Case momento
                            Case 2
                                turmasComAvaliacao.tipoAval = "P1"
                            Case 3
                                turmasComAvaliacao.tipoAval = "P2"
                            Case 4
                                turmasComAvaliacao.tipoAval = "P3"
                        End Select
                        turmasComAvaliacao.principal = (pkTurma2 = turmaPrincial)

                        For Each amp As AvaliacaoAlunoModulo In avaliacoesModulosDaTurma

                            ' The same "studentId#moduleMatrixId" format used as keys in numFIm
                            ' and numFJm, so the module absences can be found.
                            Dim chaveAlunoModulo As String = amp.AlunoId & "#" & amp.MatrizModuloVocacionalId
                            Dim equi = dtEquiMISITurmas.Select(DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & pkTurma2 & " AND " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & " = " & amp.MatrizCurricularId)
                            ' Count is used as a Boolean, so any matching mapping row counts as
                            ' true. An evaluation whose curricular matrix has no mapping for this
                            ' class is left out.
                            If equi.Count Then
                                Dim nota As New MomentoXInfo.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                                nota.disciplina = equi.First().Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI, "")
                                ' The module name is cut to its first 16 characters.
                                nota.modulo = Left(amp.Modulo, 16)
                                nota.classificacao = amp.Nota

                                nota.fi = numFIm.Try(chaveAlunoModulo, 0)
                                nota.fj = numFJm.Try(chaveAlunoModulo, 0)
                                nota.parametro = equi.First().Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                                turmasComAvaliacao.avalicoes.Add(nota)
                            End If
                        Next
                        turmasFiltradasRegular.Add(turmasComAvaliacao)
                    End If

                Next
            Else
                Dim linhasm As DataRow() = dtAvals.Select(DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " = " & pkMatricula)
                If linhasm.Length > 0 Then
                    ' The principal class is read from the first row's TurmaPrincipal column and
                    ' compared with each class key below.
                    Dim pkTurmaInicialFinal As Integer = linhasm(0).Try("TurmaPrincipal", 0)
                    Dim lstTurmasRegular As List(Of Integer) = linhasm.Distinct(DALENSINOBASICO.Turma.Columns.Pk_Turma)
                    For Each pkt As Integer In lstTurmasRegular
                        Dim rowsAlm As IEnumerable(Of DataRow) = linhasm.Where(Function(x) x.Try(DALENSINOBASICO.Turma.Columns.Pk_Turma, 0) = pkt)
                        Dim pkTurma As Integer = rowsAlm.First.Try(Of Integer)(DALENSINOBASICO.Turma.Columns.Pk_Turma, 0)
                        Dim des As String = rowsAlm.First.Try(Of String)(DALENSINOBASICO.Turma.Columns.Designacao, "")
                        Dim pkanoFormacao As Integer = rowsAlm.First.Try(Of Integer)(DALENSINOBASICO.Turma.Columns.Fk_Ano, 0)
                        Dim turmasComAvaliacao As New MomentoXInfo.AlunosExportacaoMomentoX.InscricaoTurma()
                        Dim jaExistia As Boolean = False
                        ' Classes in the same group share one class entry. If an earlier class
                        ' already produced an entry with this group code, its grades are appended
                        ' to that entry instead of creating another.
                        Dim codigoGrupo As Integer = dicionarioDeAgrupacoes(pkTurma)
                        Dim pturma = turmasFiltradasRegular.Find(Function(x) x.pkTurma = codigoGrupo)
                        If pturma IsNot Nothing Then
                            turmasComAvaliacao = pturma
                            jaExistia = True
                        End If
                        ' Id, label and principal are reassigned even on a reused entry, so the
                        ' last class merged into a group decides its principal flag.
                        turmasComAvaliacao.id = d.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, codigoGrupo, False, False, False)
                        turmasComAvaliacao.pkTurma = codigoGrupo
                        Select Case momento
                            Case 2
                                turmasComAvaliacao.tipoAval = "P1"
                            Case 3
                                turmasComAvaliacao.tipoAval = "P2"
                            Case 4
                                turmasComAvaliacao.tipoAval = "P3"
                        End Select
                        turmasComAvaliacao.principal = (pkTurma = pkTurmaInicialFinal)
                        For Each rw As DataRow In rowsAlm
                            Dim pkLinhaMatricula As Integer = rw.Try(DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                            Dim disciplina As Integer = rw.Try(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI, 0)
                            ' For years 5, 6 and 7 no grades are added and the label is cleared.
                            ' For year 8 only disciplines 22306 and 46104 are kept. Every other
                            ' year keeps all disciplines.
                            If IsIn(pkanoFormacao, 5, 6, 7) Then
                                turmasComAvaliacao.tipoAval = ""
                            ElseIf pkanoFormacao = 8 And IsIn(disciplina, 22306, 46104) = False Then
                                Continue For
                            Else
                                Dim nota As New MomentoXInfo.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                                nota.disciplina = disciplina
                                Dim notaExa As New MomentoXInfo.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                                Dim notaFin As New MomentoXInfo.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                                notaExa.disciplina = disciplina
                                notaFin.disciplina = disciplina
                                ' The grade column follows the moment: Nota1P, Nota2P or Nota3P.
                                ' Other moments leave classificacao empty.
                                Select Case momento
                                    Case 2
                                        nota.classificacao = rw.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota1P, "")
                                    Case 3
                                        nota.classificacao = rw.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota2P, "")
                                    Case 4
                                        nota.classificacao = rw.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota3P, "")
                                End Select

                                ' Period grades carry the period absence counts, and the final
                                ' grade carries the totals, each keyed by enrolment line.
                                nota.fi = numFI.Try(pkLinhaMatricula, 0)
                                nota.fj = numFJ.Try(pkLinhaMatricula, 0)
                                notaFin.fi = numFIt.Try(pkLinhaMatricula, 0)
                                notaFin.fj = numFJt.Try(pkLinhaMatricula, 0)
                                nota.parametro = rw.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                                notaExa.parametro = rw.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                                notaFin.parametro = rw.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                                ' A non-empty parameter on the student's discipline row replaces
                                ' the class-level parameter for all three grades.
                                If rw.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "") <> "" Then
                                    nota.parametro = rw.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                    notaExa.parametro = rw.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                    notaFin.parametro = rw.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                End If
                                turmasComAvaliacao.avalicoes.Add(nota)
                                ' At the final moment, exam and final entries are added for every
                                ' kept discipline. Without an exam record they keep only the
                                ' discipline, the parameter and, for the final grade, the total
                                ' absences.
                                If momento = 4 Then
                                    Dim cf As ClassificacaoExameEFinal = notasExame.Try(pkLinhaMatricula, Nothing)
                                    If cf IsNot Nothing Then
                                        notaExa.fi = 0
                                        notaExa.fj = 0
                                        notaExa.classificacao = cf.NotaExame
                                        ' For year 8 the final grade reports zero absences instead
                                        ' of the totals set above.
                                        If pkanoFormacao = 8 Then
                                            notaFin.fi = 0
                                            notaFin.fj = 0
                                        End If
                                        notaFin.classificacao = cf.NotaFinal
                                    End If
                                    turmasComAvaliacao.avalicoesEx.Add(notaExa)
                                    turmasComAvaliacao.avalicoesFn.Add(notaFin)
                                End If
                            End If
                        Next

                        ' A reused entry is already in the list; adding it again would duplicate
                        ' it.
                        If jaExistia = False Then
                            turmasFiltradasRegular.Add(turmasComAvaliacao)
                        End If
                    Next
                Else
                    Continue For
                End If

            End If

            ' For the vocational branch this list may be empty when none of the student's classes
            ' had a mapping row. The record is still emitted.
            alunoNovo.rTurmas = turmasFiltradasRegular

            alunoNovo.pc = drMatricula.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.TemComputador, False)
            alunoNovo.net = drMatricula.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.TemInternet, False)
            Dim tipoSubsidio As Integer = drAlunos.Try(DALIDENT.IdentAluno.Columns.SubsidioEntidade, 0)
            ' Subsidy entity 2 stores the subsidy number as niss and 3 stores it as ncga. Any
            ' other value leaves both unset.
            If tipoSubsidio = 2 Then
                alunoNovo.niss = drAlunos.Try(DALIDENT.IdentAluno.Columns.SubsidioNumero)
            Else
                If tipoSubsidio = 3 Then
                    alunoNovo.ncga = drAlunos.Try(DALIDENT.IdentAluno.Columns.SubsidioNumero)
                End If
            End If
            alunoNovo.escalao = drMatricula.Try(DALENSINOBASICO.Matricula.Columns.EscalaoAbonoFamilia, 0)

            ' Only rows that passed every Continue For above reach this point.
            result.Add(alunoNovo)
        Next

        Return result
    End Function

End Class
