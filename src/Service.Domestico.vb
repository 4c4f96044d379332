' Builds the export records for home-schooling registrations of the year being exported. The
' registrations are read first, and their process numbers are resolved to student identity keys.
' All lookup data is then loaded in bulk: identity rows, guardians, levels, and the coded tables
' for country, profession, employment, schooling, postcode and parish. Only momento 4 also loads
' status entries, evaluation rows and exam grades. Finally each registration is turned into one
' AlunosExportacaoMomentoX, matched against those preloaded tables in memory, so no queries run
' inside the loop.
Imports ExportacaoMISI.MomentoXInfo
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data

Partial Public Class Service

#Region "geras"

    ''' <summary>
    ''' Returns an empty list when no registration qualifies. Otherwise it returns one entry per
    ''' qualifying registration whose process number finds an identity row, so two registrations of
    ''' the same student in the year give two entries. The momento value decides the situation
    ''' fields and whether class enrolments with grades are produced.
    ''' </summary>
    Private Function GenerateInfoDomestico(momento As Integer) As List(Of AlunosExportacaoMomentoX)
        ' Only used further down to build the class code sent with each class enrolment.
        Dim domesticoService = New InovarServices.GLOBAL_.ExportacaoMISIService
        ' Registrations count only from 1 June of the exported year up to
        ' SharedVars.DataExportacao, both ends included through IsBetweenAnd.
        Dim dataMinima = New Date(SharedVars.AnoExportar, 6, 1)

        'todos os alunos que estão a ser expostos
        Dim query = InovarDal.DALENSINOBASICO.DB.Select() _
                .From(InovarDal.DALENSINOBASICO.RegistoDeEnsinoDomestico.Schema) _
                .Where(InovarDal.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.AnoLetivo).IsEqualTo(SharedVars.AnoExportar) _
                .And(InovarDal.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.ExportarParaMisi).IsNotEqualTo(0) _
                .And(InovarDal.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DeletedOn).IsNull _
                .And(InovarDal.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DataInscricao).IsBetweenAnd(dataMinima, SharedVars.DataExportacao) _
                .ExecuteAsCollection(Of InovarDal.DALENSINOBASICO.RegistoDeEnsinoDomesticoCollection)()

        ' Returning here keeps the later IN queries from running with empty key lists.
        If query.Count = 0 Then Return New List(Of AlunosExportacaoMomentoX)

        ' The registration stores the process number, but grades, status entries and levels are
        ' keyed by the identity primary key, so the numbers are translated to Pk_IdentAluno here.
        Dim fkAlunos = query.Distinct(InovarDal.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.NumeroDeProcesso)
        Dim nprocessos As List(Of Integer) = InovarDal.DALIDENT.DB.Select(InovarDal.DALIDENT.IdentAluno.Columns.Pk_IdentAluno) _
                .From(InovarDal.DALIDENT.IdentAluno.Schema) _
                .Where(InovarDal.DALIDENT.IdentAluno.Columns.NumeroProcesso).In(fkAlunos) _
                .ExecuteDataSet().Tables(0).Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Pk_IdentAluno)
        ' Guardian keys come from the registration itself, not from the student identity row, and
        ' drive the GetEEs load and the per-student guardian match.
        Dim fksEEs = query.Distinct(InovarDal.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.Fk_EncarregadoDeEducacao)

        ' Loaded once for the year and searched per student by pkIdent; a student without a level
        ' gets Nothing from Find.
        Dim niveisDomestico = (New Niveis.Loader).GetDomesticoEB(SharedVars.AnoExportar).ToList

        ' Identity rows, returned as a table that is later filtered with DataTable.Select on
        ' NumeroProcesso.
        Dim infoAlgAlunos = GetIdentificacoes(nprocessos)

        ' Outside momento 4 these stay empty, so later lookups simply find nothing instead of
        ' failing.
        Dim notasExame = New Dictionary(Of Integer, ClassificacaoExameEFinal)()
        Dim averbamento = New Dictionary(Of Integer, Integer)
        Dim infoAvaliacao As DataTable
        ' Status entries, evaluation rows and exam grades are only needed for momento 4 and are
        ' only queried then.
        If momento = 4 Then
            averbamento = GetAverbamentoDomestico(nprocessos)
            infoAvaliacao = GetAvaliacoesDomestico(nprocessos)
            notasExame = GetNotasExameDomestico(nprocessos)
        Else
            infoAvaliacao = New DataTable
        End If

        ' The key lists below gather every code that any student or guardian refers to, so each
        ' coded table is read once with a single IN filter. Duplicates across columns are harmless
        ' in an IN list.
        Dim ccs_fr As List(Of Integer) = infoAlgAlunos.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_Codigo_Postal)
        Dim fr As List(Of Integer) = infoAlgAlunos.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia)

        ' Country keys combine the student's birthplace and nationality with those of both
        ' parents; guardian values are appended after GetEEs.
        Dim pais As List(Of Integer) = infoAlgAlunos.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_NaturalidadePais).ToList
        pais.AddRange(infoAlgAlunos.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_Nacionalidade))
        pais.AddRange(infoAlgAlunos.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai))
        pais.AddRange(infoAlgAlunos.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai))
        pais.AddRange(infoAlgAlunos.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae))
        pais.AddRange(infoAlgAlunos.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae))

        Dim fas As List(Of Integer) = infoAlgAlunos.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai).ToList
        fas.AddRange(infoAlgAlunos.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae))

        Dim profs As List(Of Integer) = infoAlgAlunos.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai).ToList
        profs.AddRange(infoAlgAlunos.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae))

        Dim sitEmps As List(Of Integer) = infoAlgAlunos.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai).ToList
        sitEmps.AddRange(infoAlgAlunos.Distinct(InovarDal.DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae))

        ' Guardian rows must be loaded before the coded tables, because their codes are added to
        ' the same key lists.
        Dim infoEEs = GetEEs(fksEEs)
        'adicionar info que falta das ees
        pais.AddRange(infoEEs.Distinct(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade))
        pais.AddRange(infoEEs.Distinct(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade))
        fas.AddRange(infoEEs.Distinct(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional))
        profs.AddRange(infoEEs.Distinct(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao))
        sitEmps.AddRange(infoEEs.Distinct(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego))


        ' Each coded table is filtered to the collected keys; parentescos is small enough to be
        ' loaded whole.
        Dim profissao = New InovarDal.DALMISI.Profissao_MisiCollection().Where(InovarDal.DALMISI.Profissao_Misi.Columns.Pk_ProfissaoMISI, SubSonic.Comparison.In, profs).Load.GetList
        Dim paises = New InovarDal.DALMISI.Nacionalidade_MisiCollection().Where(InovarDal.DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, pais).Load.GetList
        Dim sitEmp = New InovarDal.DALMISI.SituacaoEmprego_MisiCollection().Where(InovarDal.DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In, sitEmps).Load.GetList
        Dim formAc = New InovarDal.DALMISI.FormacaoAcademica_MisiCollection().Where(InovarDal.DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.In, fas).Load.GetList
        Dim codigosPostais = New InovarDal.DALMISI.T_Codigos_PostaiCollection().Where(InovarDal.DALMISI.T_Codigos_Postai.Columns.Id, SubSonic.Comparison.In, ccs_fr).Load.GetList

        Dim freguesias = New InovarDal.DALMISI.Freguesias_MisiCollection().Where(InovarDal.DALMISI.Freguesias_Misi.Columns.Pk_FreguesiasMISI, SubSonic.Comparison.In, fr).Load.GetList
        Dim parentescos = New InovarDal.DALMISI.Parentesco_MisiCollection().Load.GetList

        ' Accumulates one record per registration that passes the identity match.
        Dim saida As New List(Of AlunosExportacaoMomentoX)

        For Each registo In query

            Dim aluno As AlunosExportacaoMomentoX

            ' Select filter string with a numeric comparison; the process number comes from the
            ' registration row, not from user input.
            Dim aux_rows = infoAlgAlunos.Select(InovarDal.DALIDENT.IdentAluno.Columns.NumeroProcesso & " = " & registo.NumeroDeProcesso)

            ' A registration whose process number has no identity row is left out of the output
            ' entirely.
            If aux_rows.Count = 0 Then Continue For

            Dim rowIdentAluno = aux_rows.FirstOrDefault

            ' Falls back to 0 when the key is missing, which then matches no level, status entry
            ' or evaluation.
            Dim pkAlunoAtual As Integer = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Pk_IdentAluno, 0)

            aluno = New AlunosExportacaoMomentoX
            aluno.nome = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Nome)

            ' The document type decides how the number and its control digit are obtained. For bi
            ' the digit is computed from the stored number. For cc DaControloCC returns a pair
            ' whose first element is the control digit and whose last is the number. Any other
            ' type keeps the raw value and no digit.
            aluno.tipoBi = CType(rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_TipoDocIdent, 0), TipoDocumento)
            If aluno.tipoBi = TipoDocumento.bi Then
                aluno.bi = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.OutroDocIdent)
                aluno.digitoControlo = DaDigitoBI(aluno.bi)
            ElseIf aluno.tipoBi = TipoDocumento.cc Then
                Dim tt = DaControloCC(rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.OutroDocIdent))
                aluno.digitoControlo = tt.First
                aluno.bi = tt.Last
            Else
                aluno.bi = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.OutroDocIdent)
            End If

            ' A missing birth date falls back to the fixed default before formatting, so the field
            ' is never empty.
            aluno.nascimento = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Nascimento, New Date(1900, 1, 1)).To_ddmmyyyy_ZeroPadded
            aluno.sexo = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Sexo)
            aluno.nivel = niveisDomestico.Find(Function(a) a.pkIdent = pkAlunoAtual)
            aluno.rContacto.morada = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Residencia)
            Dim aux_codPostal = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Codigo_Postal, 0)
            ' The postcode key is resolved against the preloaded codigosPostais list only.
            aluno.rContacto.cp = GetFullCP(aux_codPostal, codigosPostais)

            Dim aux_freguesia = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia, 0)
            ' One parish key yields a tuple of parish, municipality and district, in that order.
            Dim t = GetDistritoConcelhoFreguesia(aux_freguesia, freguesias)
            aluno.rContacto.freguesia = t.Item1
            aluno.rContacto.concelho = t.Item2
            aluno.rContacto.distrito = t.Item3

            Dim aux_naturalidade = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_NaturalidadePais, 0)
            aluno.naturalidade = GetNacionalidade(aux_naturalidade, paises)
            Dim aux_Nacionalidade = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Nacionalidade, 0)
            aluno.nacionalidade = GetNacionalidade(aux_Nacionalidade, paises)

            ' Spaces are stripped and the value must be numeric before it is used. Only the first
            ' 9 characters are kept, so "912 345 678 (casa)" is skipped, while "912 345 678"
            ' becomes 912345678. A non-numeric phone, or one starting with + or 00, leaves telefone unset.
            Dim telefoneAluno As String = rowIdentAluno.Try(Of String)(InovarDal.DALIDENT.IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim
            If (IsNumeric(telefoneAluno) AndAlso Not telefoneAluno.StartsWith("+") AndAlso Not telefoneAluno.StartsWith("00")) Then
                ' Left keeps at most 9 digits, which always fit in an Integer, so the CType cannot
                ' overflow here.
                aluno.rContacto.telefone = CType(Left(telefoneAluno, 9), Integer)

            End If
            aluno.rContacto.email = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Email)

            ' Parent fields use the same preloaded lists as the student, with 0 as the default for
            ' a missing key.
            Dim aux_naturalidade_pai = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai, 0)
            aluno.rPai.naturalidade = GetNacionalidade(aux_naturalidade_pai, paises)
            Dim aux_Nacionalidade_pai = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai, 0)
            aluno.rPai.nacionalidade = GetNacionalidade(aux_Nacionalidade_pai, paises)

            Dim aux_NivelPai = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai, 0)
            aluno.rPai.formacaoAcademica = GetFormacaoAcademica(aux_NivelPai, formAc)
            Dim aux_prof_pai = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai, 0)
            aluno.rPai.profissao = GetProfissao(aux_prof_pai, profissao)
            Dim aux_sitEmp_pai = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai, 0)
            aluno.rPai.sitEmprego = GetSituacaoEmprego(aux_sitEmp_pai, sitEmp)
            ' A null or missing flag counts as not deceased.
            aluno.rPai.falecido = rowIdentAluno.Try(Of Boolean)(InovarDal.DALIDENT.IdentAluno.Columns.Falecido_Pai, False)


            Dim aux_naturalidade_mae = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae, 0)
            aluno.rMae.naturalidade = GetNacionalidade(aux_naturalidade_mae, paises)
            Dim aux_Nacionalidade_mae = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae, 0)
            aluno.rMae.nacionalidade = GetNacionalidade(aux_Nacionalidade_mae, paises)

            Dim aux_NivelEscolar_Mae = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae, 0)
            aluno.rMae.formacaoAcademica = GetFormacaoAcademica(aux_NivelEscolar_Mae, formAc)
            Dim aux_prof_mae = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae, 0)
            aluno.rMae.profissao = GetProfissao(aux_prof_mae, profissao)
            Dim aux_sitEmp_mae = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae, 0)
            aluno.rMae.sitEmprego = GetSituacaoEmprego(aux_sitEmp_mae, sitEmp)
            aluno.rMae.falecido = rowIdentAluno.Try(Of Boolean)(InovarDal.DALIDENT.IdentAluno.Columns.Falecido_Mae, False)


            ' The guardian is found through the registration's guardian key, not the student's
            ' identity row.
            Dim uu = infoEEs.Select(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao & " = " & registo.Fk_EncarregadoDeEducacao).FirstOrDefault

            'EE
            If uu IsNot Nothing Then
                Dim aux_tipo_EE = uu.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Tipo, 0)
                aluno.rEE.parentesco = GetParentesco(aux_tipo_EE, parentescos)

                Dim aux_naturalidade_EE = uu.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade, 0)
                aluno.rEE.naturalidade = GetNacionalidade(aux_naturalidade_EE, paises)

                Dim aux_Nacionalidade_EE = uu.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade, 0)
                aluno.rEE.nacionalidade = GetNacionalidade(aux_Nacionalidade_EE, paises)

                ' The guardian's schooling comes from Fk_FormacaoProfissional but is resolved
                ' against the same academic training list as the parents.
                Dim aux_NivelEscolar_EE = uu.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional, 0)
                aluno.rEE.formacaoAcademica = GetFormacaoAcademica(aux_NivelEscolar_EE, formAc)

                Dim aux_prof_EE = uu.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao, 0)
                aluno.rEE.profissao = GetProfissao(aux_prof_EE, profissao)

                Dim aux_sitEmp_EE = uu.Try(InovarDal.DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego, 0)
                aluno.rEE.sitEmprego = GetSituacaoEmprego(aux_sitEmp_EE, sitEmp)
            End If

            ' Every entry reports exactly one enrolment.
            aluno.numeroMatriculas = 1
            aluno.nivel = niveisDomestico.Find(Function(a) a.pkIdent = pkAlunoAtual)
            aluno.dataSituacao = registo.DataInscricao

            ' In momento 4 the situation comes from the status dictionary, defaulting to 10 when
            ' the student has none, and its date becomes the export date. Other momentos report
            ' situation 1 dated at the registration's DataInscricao.
            If momento = 4 Then
                aluno.situacaoAtual = averbamento.Try(pkAlunoAtual, 10)
                aluno.dataSituacao = SharedVars.DataExportacao
            Else
                aluno.situacaoAtual = 1
            End If


            ' The school code comes from the registration, not from the identity row.
            aluno.codEscola = registo.CodigoEscola

            aluno.tabalhadorEstudante = False

            ' These support and benefit fields are always exported with fixed values for this kind
            ' of registration.
            aluno.ne = False
            aluno.reduzTurma = 2
            aluno.ca = False
            aluno.cei = False

            aluno.beneficiarioSASE = 0
            aluno.aec = False

            'Se estiver no 4º momento
            If momento = 4 Then

                Dim turmas As New List(Of AlunosExportacaoMomentoX.InscricaoTurma)

                ' Evaluation rows hold one line per student, class and subject; filtering by
                ' Fk_Aluno gives this student's lines across all of their classes.
                Dim rows = infoAvaliacao.Select(InovarDal.DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " = " & pkAlunoAtual)

                If rows.Length > 0 Then

                    ' The main class key is read from the first row only and compared with each
                    ' class key to set the principal flag.
                    Dim turmaPrincipal = rows(0).Try("TurmaPrincipal", 0)
                    ' One InscricaoTurma is produced per distinct class key, each covering the
                    ' lines of that class.
                    Dim disciplinasTurma = rows.Distinct(InovarDal.DALENSINOBASICO.Turma.Columns.Pk_Turma)

                    For Each pk_turma In disciplinasTurma

                        Dim linhas_da_turma = rows.Where(Function(a) a.Try(InovarDal.DALENSINOBASICO.Turma.Columns.Pk_Turma, 0) = pk_turma)


                        ' Class key, name and year level are read from the first line of the
                        ' class, since they repeat on every line of it.
                        Dim pk_turmacorreto = linhas_da_turma.First.Try(InovarDal.DALENSINOBASICO.Turma.Columns.Pk_Turma, 0)
                        Dim designacao = linhas_da_turma.First.Try(Of String)(InovarDal.DALENSINOBASICO.Turma.Columns.Designacao, "")
                        Dim fk_NivelTurma = linhas_da_turma.First.Try(InovarDal.DALENSINOBASICO.Turma.Columns.Fk_Ano, 0)

                        Dim inscricaoTurma = New AlunosExportacaoMomentoX.InscricaoTurma
                        inscricaoTurma.id = domesticoService.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, pk_turmacorreto, False, False, False)
                        inscricaoTurma.pkTurma = pk_turmacorreto
                        ' P3 is the default, cleared below for year levels 5, 6 and 7.
                        inscricaoTurma.tipoAval = "P3"
                        inscricaoTurma.principal = (pk_turmacorreto = turmaPrincipal)

                        For Each aLinhas In linhas_da_turma

                            Dim aux_linhasmatriculanotaspk = aLinhas.Try(InovarDal.DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                            Dim cod_misi = aLinhas.Try(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI, 0)

                            ' Year levels 5 to 7 only clear tipoAval and add no evaluations. Level
                            ' 8 keeps only the two listed subject codes and skips the rest. All
                            ' other levels add evaluations for every line. For example, a level 8
                            ' line with subject code 22306 is exported, while any other code on
                            ' level 8 is dropped.
                            If IsIn(fk_NivelTurma, 5, 6, 7) Then
                                inscricaoTurma.tipoAval = ""
                            ElseIf fk_NivelTurma = 8 And Not IsIn(cod_misi, 22306, 46104) Then
                                Continue For
                            Else

                                ' Three evaluation objects are built per subject: the period
                                ' grade, the exam grade and the final grade. All three share the
                                ' subject code and parameter.
                                Dim aux_avaliacao_aluno_turma = New AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                                aux_avaliacao_aluno_turma.disciplina = cod_misi
                                Dim aux_avalicao_aluno_turma_exame = New AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                                Dim aux_avalicao_aluno_turma_final = New AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                                aux_avalicao_aluno_turma_exame.disciplina = cod_misi
                                aux_avalicao_aluno_turma_final.disciplina = cod_misi


                                ' The grade column follows momento: 2 reads Nota1P, 3 reads Nota2P
                                ' and 4 reads Nota3P; any other value leaves classificacao unset.
                                Select Case momento
                                    Case 2
                                        aux_avaliacao_aluno_turma.classificacao = aLinhas.Try(Of String)(InovarDal.DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota1P, "")
                                    Case 3
                                        aux_avaliacao_aluno_turma.classificacao = aLinhas.Try(Of String)(InovarDal.DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota2P, "")
                                    Case 4
                                        aux_avaliacao_aluno_turma.classificacao = aLinhas.Try(Of String)(InovarDal.DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota3P, "")
                                End Select
                                ' The class-level subject parameter is the default, and a
                                ' non-empty student-level parameter replaces it on all three
                                ' evaluations.
                                aux_avaliacao_aluno_turma.parametro = aLinhas.Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                                aux_avalicao_aluno_turma_exame.parametro = aLinhas.Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                                aux_avalicao_aluno_turma_final.parametro = aLinhas.Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")

                                If aLinhas.Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "") <> "" Then
                                    aux_avaliacao_aluno_turma.parametro = aLinhas.Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                    aux_avalicao_aluno_turma_exame.parametro = aLinhas.Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                    aux_avalicao_aluno_turma_final.parametro = aLinhas.Try(Of String)(InovarDal.DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                End If

                                inscricaoTurma.avalicoes.Add(aux_avaliacao_aluno_turma)


                                ' Exam data is keyed by the enrolment line key; a line without it
                                ' still gets exam and final entries, carrying only subject and
                                ' parameter.
                                Dim aux_nota = notasExame.Try(Of Integer, ClassificacaoExameEFinal)(aux_linhasmatriculanotaspk, Nothing)

                                If aux_nota IsNot Nothing Then
                                    aux_avalicao_aluno_turma_exame.classificacao = aux_nota.NotaExame
                                    aux_avalicao_aluno_turma_final.classificacao = aux_nota.NotaFinal

                                End If
                                inscricaoTurma.avalicoesEx.Add(aux_avalicao_aluno_turma_exame)
                                inscricaoTurma.avalicoesFn.Add(aux_avalicao_aluno_turma_final)
                            End If
                        Next
                        ' A class is added even when it has no evaluations, for example on year
                        ' levels 5 to 7.
                        turmas.Add(inscricaoTurma)
                    Next

                    ' When the student has no evaluation rows, rTurmas is not assigned here.
                    aluno.rTurmas = turmas

                End If
            Else
                ' Class enrolments are sent only in momento 4.
                aluno.rTurmas = Nothing
            End If

            aluno.pc = False
            aluno.net = False

            ' The subsidy number goes to niss for entity code 2 and to ncga for entity code 3. Any
            ' other code sets neither field.
            Dim aux_tipoSubsidio = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.SubsidioEntidade, 0)
            If aux_tipoSubsidio = 2 Then
                aluno.niss = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.SubsidioNumero)
            ElseIf aux_tipoSubsidio = 3 Then
                aluno.ncga = rowIdentAluno.Try(InovarDal.DALIDENT.IdentAluno.Columns.SubsidioNumero)
            End If

            aluno.escalao = 0
            saida.Add(aluno)

        Next

        Return saida

    End Function

#End Region

End Class
