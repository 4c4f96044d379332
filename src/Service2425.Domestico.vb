' Builds one AlunosExportacaoMomentoX record for each RegistoDeEnsinoDomestico registration of the
' export year that is flagged for export, not deleted, and dated from 1 June of that year up to
' the export date. It first runs batched lookups: identity rows, guardian rows, levels and
' reference tables are each loaded once for all students. A single loop then fills each record
' from those in-memory sets. Export year and date come from SharedVars and are read once at the
' start. The momento argument decides the situation, the situation date and whether class
' inscriptions with grades are loaded and attached; only momento 4 loads averbamentos, evaluations
' and exam/final grades.
Imports InovarDal.DALENSINOBASICO
Imports InovarDal.DALIDENT
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports SubSonic

Partial Public Class Service2425
    ''' <summary>
    ''' Returns an empty list when no registration matches, and otherwise returns one entry per
    ''' matching registration whose process number has an identity row.
    ''' </summary>
    Public Function GenerateInfoDomestico(momento As Integer) As List(Of MomentoXInfo2122.AlunosExportacaoMomentoX)
        ' The proxy is used only inside the class loop, to build each class code from the export
        ' year and class key.
        Dim proxy As New InovarServices.GLOBAL_.ExportacaoMISIService
        Dim anoExportacao As Integer = SharedVars.AnoExportar
        Dim dataExportacao As DateTime = SharedVars.DataExportacao

        ' The window runs from 1 June of the export year to the export date, both through BETWEEN.
        ' For example, export year 2024 with export date 15 Sep 2024 picks DataInscricao values
        ' from 1 Jun 2024 to 15 Sep 2024.
        Dim periodStart As New DateTime(anoExportacao, 6, 1) 'de 1 de junho até à data da exportação
        Dim toReturn As New List(Of MomentoXInfo2122.AlunosExportacaoMomentoX)
        Dim lstDomestico = InovarDal.DALENSINOBASICO.DB.Select() _
            .From(RegistoDeEnsinoDomestico.Schema) _
            .Where(RegistoDeEnsinoDomestico.Columns.AnoLetivo).IsEqualTo(anoExportacao) _
            .And(RegistoDeEnsinoDomestico.Columns.ExportarParaMisi).IsNotEqualTo(0) _
            .And(RegistoDeEnsinoDomestico.Columns.DeletedOn).IsNull() _
            .And(RegistoDeEnsinoDomestico.Columns.DataInscricao).IsBetweenAnd(periodStart, dataExportacao) _
            .ExecuteAsCollection(Of RegistoDeEnsinoDomesticoCollection)()

        ' Returning here skips every IN query that follows, which would otherwise run with empty
        ' key lists.
        If lstDomestico.Count = 0 Then
            Return toReturn
        End If

        ' Process numbers are the only link between the registration data and the IdentAluno table
        ' in the other data layer; the student keys found here drive all later per-student
        ' lookups.
        Dim nProcessosDom = lstDomestico.Distinct(RegistoDeEnsinoDomestico.Columns.NumeroDeProcesso)
        Dim idsAlunos = InovarDal.DALIDENT.DB.Select(IdentAluno.Columns.Pk_IdentAluno) _
            .From(IdentAluno.Schema) _
            .Where(IdentAluno.Columns.NumeroProcesso).In(nProcessosDom) _
            .ExecuteDataSet().Tables(0).Distinct(IdentAluno.Columns.Pk_IdentAluno)

        ' Guardian keys come from the registrations themselves, not from the student rows, so each
        ' registration can point to its own guardian.
        Dim fkEEs = lstDomestico.Distinct(RegistoDeEnsinoDomestico.Columns.Fk_EncarregadoDeEducacao)
        ' Levels are loaded for the whole year and matched later by pkIdent; a student with no
        ' level gets Nothing from Find.
        Dim niveis = (New ExportacaoMISI.Niveis.Loader).GetAllNivelDomesticoIndividual1920(anoExportacao).ToList

        Dim dtInfoAlunos = GetIdentificacoes(idsAlunos)

        ' The dictionaries start empty and the DataTable stays empty outside momento 4. This keeps
        ' later lookups returning their defaults without needing extra checks.
        Dim notas As New Dictionary(Of Integer, ClassificacaoExameEFinal)
        Dim averbamentos As New Dictionary(Of Integer, Integer)
        Dim dtAvaliacoesDomestico As DataTable

        If momento = 4 Then
            averbamentos = GetAverbamentoDomestico(idsAlunos)
            dtAvaliacoesDomestico = GetAvaliacoesDomestico(idsAlunos)
            notas = GetNotasExameDomestico(idsAlunos)
        Else
            dtAvaliacoesDomestico = New DataTable
        End If


        ' Keys from students, parents and guardians are pooled per reference table so each table
        ' is queried once with a single IN list. Duplicates across the appended lists only repeat
        ' values in the IN clause.
        Dim fkCPs = dtInfoAlunos.Distinct(IdentAluno.Columns.Id_Codigo_Postal)
        Dim fkFregs = dtInfoAlunos.Distinct(IdentAluno.Columns.Id_Freguesia_Residencia)
        ' One nationality table serves both naturalidade and nacionalidade, for the student, both
        ' parents and the guardian, so all six student columns feed the same list.
        Dim naturalidadesNacionalidades As List(Of Integer) = dtInfoAlunos.Distinct(IdentAluno.Columns.Id_NaturalidadePais).ToList
        naturalidadesNacionalidades.AddRange(dtInfoAlunos.Distinct(IdentAluno.Columns.Id_Nacionalidade).ToList)

        naturalidadesNacionalidades.AddRange(dtInfoAlunos.Distinct(IdentAluno.Columns.Id_Naturalidade_Pai).ToList)
        naturalidadesNacionalidades.AddRange(dtInfoAlunos.Distinct(IdentAluno.Columns.Id_Nacionalidade_Pai).ToList)
        naturalidadesNacionalidades.AddRange(dtInfoAlunos.Distinct(IdentAluno.Columns.Id_Naturalidade_Mae).ToList)
        naturalidadesNacionalidades.AddRange(dtInfoAlunos.Distinct(IdentAluno.Columns.Id_Nacionalidade_Mae).ToList)

        Dim fkFormacaoAlunos = dtInfoAlunos.Distinct(IdentAluno.Columns.Codigo_Nivel_Pai).ToList
        fkFormacaoAlunos.AddRange(dtInfoAlunos.Distinct(IdentAluno.Columns.Codigo_Nivel_Mae).ToList)
        Dim fkProfissoesAlunos = dtInfoAlunos.Distinct(IdentAluno.Columns.Codigo_Socio_Pai).ToList
        fkProfissoesAlunos.AddRange(dtInfoAlunos.Distinct(IdentAluno.Columns.Codigo_Socio_Mae).ToList)

        Dim fkSituacaoEmpregoAlunos = dtInfoAlunos.Distinct(IdentAluno.Columns.Id_SituacaoEmp_Pai).ToList
        fkSituacaoEmpregoAlunos.AddRange(dtInfoAlunos.Distinct(IdentAluno.Columns.Id_SituacaoEmp_Mae).ToList)


        ' Guardian rows must be loaded before the reference queries, because their keys are
        ' appended to the same lists below.
        Dim dtEEs = GetEEs(fkEEs)

        naturalidadesNacionalidades.AddRange(dtEEs.Distinct(EncarregadoEducacao.Columns.Fk_Naturalidade).ToList)
        naturalidadesNacionalidades.AddRange(dtEEs.Distinct(EncarregadoEducacao.Columns.Fk_Nacionalidade).ToList)

        fkFormacaoAlunos.AddRange(dtEEs.Distinct(EncarregadoEducacao.Columns.Fk_FormacaoProfissional).ToList)
        fkProfissoesAlunos.AddRange(dtEEs.Distinct(EncarregadoEducacao.Columns.Fk_Profissao).ToList)
        fkSituacaoEmpregoAlunos.AddRange(dtEEs.Distinct(EncarregadoEducacao.Columns.Fk_SituacaoEmprego).ToList)
        fkFregs.AddRange(dtEEs.Distinct(EncarregadoEducacao.Columns.Fk_Freguesia).ToList)
        fkCPs.AddRange(dtEEs.Distinct(EncarregadoEducacao.Columns.Fk_CodigoPostal).ToList)

        ' Each collection is turned into a list and passed to the matching Get helper in the loop,
        ' which resolves a key against it in memory.
        Dim fkProfDataTable = New InovarDal.DALMISI.Profissao_MisiCollection().Where(InovarDal.DALMISI.Profissao_Misi.Columns.Pk_ProfissaoMISI, Comparison.In, fkProfissoesAlunos).Load()
        Dim listProfAlunos = fkProfDataTable.GetList
        Dim fkNacionalidade = New InovarDal.DALMISI.Nacionalidade_MisiCollection().Where(InovarDal.DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, Comparison.In, naturalidadesNacionalidades).Load()
        Dim listNacionalidade = fkNacionalidade.GetList

        Dim fkSit = New InovarDal.DALMISI.SituacaoEmprego_MisiCollection().Where(InovarDal.DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, Comparison.In, fkSituacaoEmpregoAlunos).Load()
        Dim listSituacao = fkSit.GetList

        Dim fkFormacao = New InovarDal.DALMISI.FormacaoAcademica_MisiCollection().Where(InovarDal.DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, Comparison.In, fkFormacaoAlunos).Load()
        Dim listFormacao = fkFormacao.GetList

        Dim aFkCodigosPost = New InovarDal.DALMISI.T_Codigos_PostaiCollection().Where(InovarDal.DALMISI.T_Codigos_Postai.Columns.Id, Comparison.In, fkCPs).Load()
        Dim listcp = aFkCodigosPost.GetList
        Dim aFkFreguesias = New InovarDal.DALMISI.Freguesias_MisiCollection().Where(InovarDal.DALMISI.Freguesias_Misi.Columns.Pk_FreguesiasMISI, Comparison.In, fkFregs).Load()
        Dim listFreg = aFkFreguesias.GetList

        ' Parentesco values are loaded without a filter because guardian relationship keys were
        ' not collected.
        Dim aParentescos = New InovarDal.DALMISI.Parentesco_MisiCollection().Load().GetList

        ' Each registration yields at most one record. A process number with several registrations
        ' in the window therefore yields several records.
        For Each pk In lstDomestico


            ' The identity row is found by a DataTable.Select filter on the process number.
            ' Registrations with no matching row are skipped entirely.
            Dim rowsWithInfo As DataRow() = dtInfoAlunos.Select(IdentAluno.Columns.NumeroProcesso & " = " & pk.NumeroDeProcesso)

            If rowsWithInfo.Count <> 0 Then
                Dim rowInfoAluno = rowsWithInfo.FirstOrDefault()


                ' The student key defaults to 0 when absent. It is the key for levels,
                ' averbamentos and evaluation rows below.
                Dim alunoDataRow = rowInfoAluno.Try(IdentAluno.Columns.Pk_IdentAluno, 0)


                Dim preenchido = New MomentoXInfo2122.AlunosExportacaoMomentoX()


                preenchido.nome = rowInfoAluno.Try(IdentAluno.Columns.Nome)


                ' For TipoDocumento.bi the control digit is computed from the number. For cc,
                ' DaControloCC returns a list whose first item is the control digit and whose last
                ' item is the number. Any other type copies the raw document value with no control
                ' digit.
                preenchido.tipoBi = rowInfoAluno.Try(IdentAluno.Columns.Id_TipoDocIdent, 0)

                If preenchido.tipoBi = TipoDocumento.bi Then
                    preenchido.bi = rowInfoAluno.Try(IdentAluno.Columns.OutroDocIdent)
                    preenchido.digitoControlo = DaDigitoBI(preenchido.bi)
                ElseIf preenchido.tipoBi = TipoDocumento.cc Then
                    Dim lstDadosCC = DaControloCC(rowInfoAluno.Try(IdentAluno.Columns.OutroDocIdent))
                    preenchido.digitoControlo = lstDadosCC.First
                    preenchido.bi = lstDadosCC.Last
                Else
                    preenchido.bi = rowInfoAluno.Try(IdentAluno.Columns.OutroDocIdent)

                End If
                ' A missing birth date becomes 1 Jan 1900 before formatting as a zero-padded
                ' day-month-year string.
                preenchido.nascimento = Dates.To_ddmmyyyy_ZeroPadded(rowInfoAluno.Try(IdentAluno.Columns.Nascimento, New DateTime(1900, 1, 1)))
                preenchido.sexo = rowInfoAluno.Try(IdentAluno.Columns.Sexo)
                preenchido.nivel = niveis.Find(Function(x) x.pkIdent = alunoDataRow)

                preenchido.rContacto.morada = rowInfoAluno.Try(IdentAluno.Columns.Residencia)
                Dim fkCP = rowInfoAluno.Try(IdentAluno.Columns.Id_Codigo_Postal, 0)
                preenchido.rContacto.cp = GetFullCP(fkCP, listcp)
                Dim fkFreg = rowInfoAluno.Try(IdentAluno.Columns.Id_Freguesia_Residencia, 0)
                ' The tuple carries freguesia, concelho and distrito in Item1, Item2 and Item3
                ' order, all resolved from the one freguesia key.
                Dim distConcFreg = GetDistritoConcelhoFreguesia(fkFreg, listFreg)
                preenchido.rContacto.freguesia = distConcFreg.Item1
                preenchido.rContacto.concelho = distConcFreg.Item2
                preenchido.rContacto.distrito = distConcFreg.Item3


                Dim fk_Naturalidade As Integer = rowInfoAluno.Try(IdentAluno.Columns.Id_NaturalidadePais, 0)
                preenchido.naturalidade = GetNacionalidade(fk_Naturalidade, listNacionalidade)
                Dim fkNac = rowInfoAluno.Try(IdentAluno.Columns.Id_Nacionalidade, 0)
                preenchido.nacionalidade = GetNacionalidade(fkNac, listNacionalidade)

                ' Spaces are removed before the numeric check, and only a numeric value is kept,
                ' cut to 9 characters. For example, "912 345 678 0" becomes "9123456780" and is
                ' sent as "912345678"; a value with letters leaves the phone unset.
                Dim telefone = rowInfoAluno.Try(IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim
                If IsNumeric(telefone) Then preenchido.rContacto.telefone = Microsoft.VisualBasic.Left(telefone, 9)

                preenchido.rContacto.email = rowInfoAluno.Try(IdentAluno.Columns.Email)

                ' Father and mother data come from the student's own identity row, not from the
                ' guardian table.
                Dim Fk_nat_Pai = rowInfoAluno.Try(IdentAluno.Columns.Id_Naturalidade_Pai, 0)
                preenchido.rPai.naturalidade = GetNacionalidade(Fk_nat_Pai, listNacionalidade)

                Dim fk_Nac_Pai = rowInfoAluno.Try(IdentAluno.Columns.Id_Nacionalidade_Pai, 0)
                preenchido.rPai.nacionalidade = GetNacionalidade(fk_Nac_Pai, listNacionalidade)

                Dim fkFormacaoPai = rowInfoAluno.Try(IdentAluno.Columns.Codigo_Nivel_Pai, 0)
                preenchido.rPai.formacaoAcademica = GetFormacaoAcademica(fkFormacaoPai, listFormacao)

                Dim fkProfissaoPai = rowInfoAluno.Try(IdentAluno.Columns.Codigo_Socio_Pai, 0)
                preenchido.rPai.profissao = GetProfissao(fkProfissaoPai, listProfAlunos)

                Dim fkSitPai = rowInfoAluno.Try(IdentAluno.Columns.Id_SituacaoEmp_Pai, 0)
                preenchido.rPai.sitEmprego = GetSituacaoEmprego(fkSitPai, listSituacao)

                ' A missing deceased flag is treated as False.
                preenchido.rPai.falecido = rowInfoAluno.Try(IdentAluno.Columns.Falecido_Pai, False)

                Dim Fk_nat_mae = rowInfoAluno.Try(IdentAluno.Columns.Id_Naturalidade_Mae, 0)
                preenchido.rMae.naturalidade = GetNacionalidade(Fk_nat_mae, listNacionalidade)

                Dim fk_Nac_Mae = rowInfoAluno.Try(IdentAluno.Columns.Id_Nacionalidade_Mae, 0)
                preenchido.rMae.nacionalidade = GetNacionalidade(fk_Nac_Mae, listNacionalidade)

                Dim fkFormacaoMae = rowInfoAluno.Try(IdentAluno.Columns.Codigo_Nivel_Mae, 0)
                preenchido.rMae.formacaoAcademica = GetFormacaoAcademica(fkFormacaoMae, listFormacao)

                Dim fkProfissaoMae = rowInfoAluno.Try(IdentAluno.Columns.Codigo_Socio_Mae, 0)
                preenchido.rMae.profissao = GetProfissao(fkProfissaoMae, listProfAlunos)

                Dim fkSitMae = rowInfoAluno.Try(IdentAluno.Columns.Id_SituacaoEmp_Mae, 0)
                preenchido.rMae.sitEmprego = GetSituacaoEmprego(fkSitMae, listSituacao)
                preenchido.rMae.falecido = rowInfoAluno.Try(IdentAluno.Columns.Falecido_Mae, False)

                ' The guardian row is chosen by the registration's guardian key. When none is
                ' found, rEE keeps whatever the record's constructor gave it.
                Dim rowEE = dtEEs.Select(EncarregadoEducacao.Columns.Pk_EncarregadoEducacao & " = " & pk.Fk_EncarregadoDeEducacao).FirstOrDefault
                If Not rowEE Is Nothing Then
                    Dim fkParentesco = rowEE.Try(EncarregadoEducacao.Columns.Tipo, 0)
                    preenchido.rEE.parentesco = GetParentesco(fkParentesco, aParentescos)

                    Dim FK_Nat_EE = rowEE.Try(EncarregadoEducacao.Columns.Fk_Naturalidade, 0)
                    preenchido.rEE.naturalidade = GetNacionalidade(FK_Nat_EE, listNacionalidade)

                    Dim FK_Nac_EE = rowEE.Try(EncarregadoEducacao.Columns.Fk_Nacionalidade, 0)
                    preenchido.rEE.nacionalidade = GetNacionalidade(FK_Nac_EE, listNacionalidade)

                    Dim FK_Formacao_EE = rowEE.Try(EncarregadoEducacao.Columns.Fk_FormacaoProfissional, 0)
                    preenchido.rEE.formacaoAcademica = GetFormacaoAcademica(FK_Formacao_EE, listFormacao)

                    Dim FK_Profissa_EE = rowEE.Try(EncarregadoEducacao.Columns.Fk_Profissao, 0)
                    preenchido.rEE.profissao = GetProfissao(FK_Profissa_EE, listProfAlunos)

                    Dim FK_Situ_EE = rowEE.Try(EncarregadoEducacao.Columns.Fk_SituacaoEmprego, 0)
                    preenchido.rEE.sitEmprego = GetSituacaoEmprego(FK_Situ_EE, listSituacao)

                    preenchido.rEE.nome = rowEE.Try(EncarregadoEducacao.Columns.Nome)
                    preenchido.rEE.tipoBI = rowEE.Try(EncarregadoEducacao.Columns.IdTipoDoc, 0)
                    ' The guardian branch uses literal type codes 1 and 5 with the same split as
                    ' the student: a computed digit for 1, the DaControloCC first/last items for
                    ' 5, and the raw value for any other code.
                    If preenchido.rEE.tipoBI = 1 Then
                        preenchido.rEE.BI = rowEE.Try(EncarregadoEducacao.Columns.DocIdent)
                        preenchido.rEE.digitoControloBI = DaDigitoBI(preenchido.rEE.BI)

                    ElseIf preenchido.rEE.tipoBI = 5 Then

                        Dim lstDadosCC = DaControloCC(rowEE.Try(EncarregadoEducacao.Columns.DocIdent))
                        preenchido.rEE.digitoControloBI = lstDadosCC.First
                        preenchido.rEE.BI = lstDadosCC.Last
                    Else
                        preenchido.rEE.BI = rowEE.Try(EncarregadoEducacao.Columns.DocIdent)

                    End If
                    ' The guardian birth date falls back to 1 Jan 1900, as the student's does.
                    preenchido.rEE.dataNascimento = Dates.To_ddmmyyyy_ZeroPadded(rowEE.Try(EncarregadoEducacao.Columns.DataNascimento, New DateTime(1900, 1, 1)))
                    preenchido.rEE.sexo = rowEE.Try(EncarregadoEducacao.Columns.Sexo)
                    preenchido.rEE.nif = rowEE.Try(EncarregadoEducacao.Columns.Nif)

                    preenchido.rEE.morada = rowEE.Try(EncarregadoEducacao.Columns.Residencia)
                    Dim fkCPEE = rowEE.Try(EncarregadoEducacao.Columns.Fk_CodigoPostal, 0)
                    preenchido.rEE.cpCompleto = GetFullCP(fkCPEE, listcp)
                    Dim fkFreg_EE = rowEE.Try(EncarregadoEducacao.Columns.Fk_Freguesia, 0)
                    Dim distConcFreg_EE = GetDistritoConcelhoFreguesia(fkFreg_EE, listFreg)
                    preenchido.rEE.codFreguesia = distConcFreg_EE.Item1
                    preenchido.rEE.codConcelho = distConcFreg_EE.Item2
                    preenchido.rEE.codDistrito = distConcFreg_EE.Item3

                    preenchido.rEE.telefone = rowEE.Try(EncarregadoEducacao.Columns.Telefone)
                    preenchido.rEE.email = rowEE.Try(EncarregadoEducacao.Columns.Email)

                End If
                ' Each record counts a single enrolment; the level is looked up again with the
                ' same expression used earlier.
                preenchido.numeroMatriculas = 1
                preenchido.nivel = niveis.Find(Function(x) x.pkIdent = alunoDataRow)

                ' The registration date is the default situation date. Momento 4 overrides it with
                ' the export date and takes the situation from averbamentos, or 10 when the
                ' student has no entry. Other moments always send 1.
                preenchido.dataSituacao = pk.DataInscricao
                If momento = 4 Then
                    preenchido.situacaoAtual = averbamentos.Try(alunoDataRow, 10)
                    preenchido.dataSituacao = dataExportacao
                Else
                    preenchido.situacaoAtual = 1 'ensino basico regular - matriculado
                End If


                ' These flags are fixed for every record, and only the school code and the
                ' Ase-based SASE value vary per registration.
                preenchido.codEscola = pk.CodigoEscola
                preenchido.tabalhadorEstudante = False
                preenchido.ne = False
                preenchido.reduzTurma = 2
                preenchido.ca = False
                preenchido.cei = False
                preenchido.beneficiarioSASE = GetIDEscalao(SharedVars.AnoExportar, pk.Ase)
                preenchido.aec = False
                ' In momento 4, evaluation rows are grouped by class, and each distinct class
                ' becomes one InscricaoTurma.
                If momento = 4 Then
                    Dim apoio = New List(Of MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma)


                    ' The evaluation table is filtered by the student key. When no rows match,
                    ' rTurmas is not assigned at all.
                    Dim aRowsAvaliacoesDomestico As DataRow() = dtAvaliacoesDomestico.Select(Matricula.Columns.Fk_Aluno & " = " & alunoDataRow)

                    If aRowsAvaliacoesDomestico.Length > 0 Then
                        ' The principal class is read from the first row only. A class is marked
                        ' principal when its key equals that value.
                        Dim fkTurmaPrincipal As Integer = aRowsAvaliacoesDomestico(0).Try("TurmaPrincipal", 0) 'Turma Principal

                        Dim distinctTurmas = aRowsAvaliacoesDomestico.Distinct(Turma.Columns.Pk_Turma)

                        For Each turmaPk In distinctTurmas

                            Dim rowsDaTurma = aRowsAvaliacoesDomestico.Where(Function(x) x.Try(Turma.Columns.Pk_Turma, 0) = turmaPk)

                            Dim fkTurma = rowsDaTurma.First.Try(Turma.Columns.Pk_Turma, 0)
                            Dim designTurma = rowsDaTurma.First.Try(Turma.Columns.Designacao, "")
                            Dim fk_Ano = rowsDaTurma.First.Try(Turma.Columns.Fk_Ano, 0)
                            Dim inscricaoTurma = New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma
                            ' The class code is built by the export service from the year and
                            ' class key, with all three flags False.
                            inscricaoTurma.id = proxy.ConstroiCodigoTurmaParaMISI(anoExportacao, fkTurma, False, False, False)
                            inscricaoTurma.pkTurma = fkTurma 'pkTurma
                            ' P3 is the default evaluation type and is blanked only for years 5, 6
                            ' and 7.
                            inscricaoTurma.tipoAval = "P3"
                            inscricaoTurma.principal = fkTurma = fkTurmaPrincipal
                            For Each rowAvalDom In rowsDaTurma
                                Dim pkLM = rowAvalDom.Try(LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                                Dim aDisciplina As Integer = rowAvalDom.Try(DisciplinaTurmaMISI.Columns.CodigoMISI, 0)
                                ' Years 5–7 add no evaluation items at all. In year 8 only
                                ' disciplines 22306 and 46104 pass; for example, year 8 with 22306
                                ' gives Not(True And False), which is True, so the item is added,
                                ' while year 8 with 100 gives Not(True And True), which is False,
                                ' so it is skipped. Every other year adds all disciplines.
                                If Lists.IsIn(fk_Ano, {5, 6, 7}) Then
                                    inscricaoTurma.tipoAval = "" 'se for do 5,6,7º não enviamos avaliações
                                ElseIf Not (fk_Ano = 8 And Not Lists.IsIn(aDisciplina, {22306, 46104})) Then
                                    Dim itemAvaliacaoP3 = New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao()
                                    itemAvaliacaoP3.disciplina = aDisciplina

                                    Dim itemAvalExame = New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao()
                                    Dim itemAvalFinal = New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao()
                                    itemAvalExame.disciplina = aDisciplina
                                    itemAvalFinal.disciplina = aDisciplina
                                    ' The term grade column follows the moment: 2 reads Nota1P, 3
                                    ' reads Nota2P and 4 reads Nota3P, and any other value leaves
                                    ' the classification unset.
                                    Select Case momento
                                        Case 2
                                            itemAvaliacaoP3.classificacao = rowAvalDom.Try(LinhaMatriculaNota.Columns.Nota1P, "")
                                        Case 3
                                            itemAvaliacaoP3.classificacao = rowAvalDom.Try(LinhaMatriculaNota.Columns.Nota2P, "")
                                        Case 4
                                            itemAvaliacaoP3.classificacao = rowAvalDom.Try(LinhaMatriculaNota.Columns.Nota3P, "")
                                    End Select
                                    ' The class-level discipline parameter is the default. A
                                    ' non-empty per-student parameter replaces it in all three
                                    ' items.
                                    itemAvaliacaoP3.parametro = rowAvalDom.Try(DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                                    itemAvalExame.parametro = rowAvalDom.Try(DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                                    itemAvalFinal.parametro = rowAvalDom.Try(DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                                    If rowAvalDom.Try(DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "") <> "" Then
                                        itemAvaliacaoP3.parametro = rowAvalDom.Try(DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                        itemAvalExame.parametro = rowAvalDom.Try(DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                        itemAvalFinal.parametro = rowAvalDom.Try(DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                    End If
                                    ' The P3, exam and final lists grow together, one item each
                                    ' per passing row, so they stay aligned by index. Exam and
                                    ' final classifications are filled only when notas has an
                                    ' entry for that LinhaMatricula key.
                                    inscricaoTurma.avalicoes.Add(itemAvaliacaoP3)
                                    Dim avalExameEFinal = notas.Try(pkLM, Nothing)
                                    If Not avalExameEFinal Is Nothing Then
                                        itemAvalExame.classificacao = avalExameEFinal.NotaExame
                                        itemAvalFinal.classificacao = avalExameEFinal.NotaFinal
                                    End If
                                    inscricaoTurma.avalicoesEx.Add(itemAvalExame)
                                    inscricaoTurma.avalicoesFn.Add(itemAvalFinal)
                                End If
                            Next

                            ' A class is added even when its year blanked the evaluation type and
                            ' added no items.
                            apoio.Add(inscricaoTurma)
                        Next
                        preenchido.rTurmas = apoio

                    End If
                Else
                    ' Outside momento 4, no class data is sent.
                    preenchido.rTurmas = Nothing
                End If

                preenchido.pc = False
                preenchido.net = False


                ' SubsidioNumero goes to niss for entity 2 and to ncga for entity 3. Any other
                ' entity leaves both unset.
                Dim subsidioEntidade As Integer = rowInfoAluno.Try(IdentAluno.Columns.SubsidioEntidade, 0)
                If subsidioEntidade = 2 Then
                    preenchido.niss = rowInfoAluno.Try(IdentAluno.Columns.SubsidioNumero)
                ElseIf subsidioEntidade = 3 Then
                    preenchido.ncga = rowInfoAluno.Try(IdentAluno.Columns.SubsidioNumero)
                End If

                preenchido.nif = rowInfoAluno.Try(IdentAluno.Columns.NFiscal, 0)
                preenchido.numUnicoAluno = rowInfoAluno.Try(IdentAluno.Columns.NumUnicoMISI)
                ' The escalao is always 0 here; the SASE value travels in beneficiarioSASE
                ' instead.
                preenchido.escalao = 0
                preenchido.idAluno = alunoDataRow
                preenchido.nProcesso = pk.NumeroDeProcesso
                Dim numUtenteSalud = rowInfoAluno.Try(IdentAluno.Columns.N_Benef)
                Dim fkTipoSNS = rowInfoAluno.Try(IdentAluno.Columns.Id_Servico_Social, 0)
                ' The health number is kept only when the service type is 1 to 5 and the value is
                ' numeric with exactly 9 characters. For example, type 2 with "12345678" has 8
                ' characters and gets "999999999", as does any other type.
                If Lists.IsIn(fkTipoSNS, {1, 2, 3, 4, 5}) AndAlso IsNumeric(numUtenteSalud) Then
                    If numUtenteSalud.Length = 9 Then
                        preenchido.sns = Microsoft.VisualBasic.Left(numUtenteSalud, 9)
                    Else
                        preenchido.sns = "999999999"

                    End If
                Else
                    preenchido.sns = "999999999"

                End If

                ' Records are added only when an identity row was found, so the list keeps the
                ' order of the registration query.
                toReturn.Add(preenchido)
            End If

        Next
        Return toReturn

    End Function

End Class
