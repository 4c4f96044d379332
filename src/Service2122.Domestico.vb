' Builds the home-schooling export records for the year in SharedVars.AnoExportar, at a given
' export moment. GenerateInfoDomestico first reads the qualifying home-schooling registrations. It
' then loads, in one batch each, the students' identification rows, their guardians and every
' lookup table the records refer to, so the loop over registrations only searches memory. Moment 4
' also loads averbamentos, evaluation rows and exam/final grades, and builds the class and
' evaluation lists; other moments leave those empty. Each registration whose process number
' matches an identification row yields one record, and the rest are skipped.
Imports InovarDal
Imports InovarServices
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports System.Data
Imports System.Runtime.CompilerServices

Partial Public Class Service2122

    ''' <summary>
    ''' Returns one AlunosExportacaoMomentoX per exportable registration. The list is empty when no
    ''' registration qualifies. momento 4 is the only value that adds classes, evaluations and
    ''' averbamento status.
    ''' </summary>
    Public Function GenerateInfoDomestico(momento As Integer) As List(Of MomentoXInfo2122.AlunosExportacaoMomentoX)
        ' Used only at moment 4, to build the class code sent for each class.
        Dim service As New GLOBAL_.ExportacaoMISIService

        Dim anoEx As Integer = SharedVars.AnoExportar
        Dim dataExp = SharedVars.DataExportacao

        ' The registration window opens on 1 June of the export year. With anoEx 2021 it covers
        ' registrations from 2021-06-01 through DataExportacao.
        Dim dataPeriodoInicio As New DateTime(anoEx, 6, 1)

        Dim result As New List(Of MomentoXInfo2122.AlunosExportacaoMomentoX)

        ' A registration qualifies when it belongs to the export year, has ExportarParaMisi set to
        ' a non-zero value, is not soft-deleted and has its registration date inside the window.
        Dim rds = DALENSINOBASICO.DB.Select().From(DALENSINOBASICO.RegistoDeEnsinoDomestico.Schema) _
            .Where(DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.AnoLetivo).IsEqualTo(anoEx) _
            .And(DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.ExportarParaMisi).IsNotEqualTo(0) _
            .And(DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DeletedOn).IsNull() _
            .And(DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DataInscricao).IsBetweenAnd(dataPeriodoInicio, dataExp) _
            .ExecuteAsCollection(Of DALENSINOBASICO.RegistoDeEnsinoDomesticoCollection)()
        ' Returning here skips every later query when there is nothing to export.
        If rds.Count = 0 Then Return result

        Dim listaNumeroProcesso = rds.Distinct(DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.NumeroDeProcesso)
        Dim alunos = DALIDENT.DB.Select(DALIDENT.IdentAluno.Columns.Pk_IdentAluno).From(DALIDENT.IdentAluno.Schema) _
            .Where(DALIDENT.IdentAluno.Columns.NumeroProcesso).In(listaNumeroProcesso) _
            .ExecuteDataSet().Tables(0).Distinct(DALIDENT.IdentAluno.Columns.Pk_IdentAluno)
        Dim listaEE = rds.Distinct(DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.Fk_EncarregadoDeEducacao)

        ' Levels for every home-schooling student of the year are loaded once. They are matched
        ' per student by pkIdent inside the loop.
        Dim niveis As List(Of INivel) = (New Niveis.Loader).GetAllNivelDomesticoIndividual1920(anoEx).ToList

        Dim dtIdent As DataTable = GetIdentificacoes(alunos)

        ' Both dictionaries stay empty outside moment 4. Lookups in the loop then fall back to
        ' their defaults.
        Dim dicClassExameFinal As New Dictionary(Of Integer, ClassificacaoExameEFinal)
        Dim dicAver As New Dictionary(Of Integer, Integer)

        Dim dtAval As DataTable
        ' Moment 4 needs the averbamento status, the evaluation rows and the exam/final grades.
        ' Other moments get an empty table, so no class data is built.
        If momento = 4 Then
            dicAver = GetAverbamentoDomestico(alunos)
            dtAval = GetAvaliacoesDomestico(alunos)
            dicClassExameFinal = GetNotasExameDomestico(alunos)

        Else
            dtAval = New DataTable
        End If

        ' Every lookup id that the student rows reference is gathered here. Together with the
        ' guardian ids added below, this lets each lookup table be read with a single IN query
        ' instead of one query per record.
        Dim listaCP = dtIdent.Distinct(DALIDENT.IdentAluno.Columns.Id_Codigo_Postal)
        Dim listaFregResid As List(Of Integer) = dtIdent.Distinct(DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia)
        Dim listaNacionalidades As List(Of Integer) = dtIdent.Distinct(DALIDENT.IdentAluno.Columns.Id_NaturalidadePais).ToList
        listaNacionalidades.AddRange(dtIdent.Distinct(DALIDENT.IdentAluno.Columns.Id_Nacionalidade).ToList)
        listaNacionalidades.AddRange(dtIdent.Distinct(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai).ToList)
        listaNacionalidades.AddRange(dtIdent.Distinct(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai).ToList)
        listaNacionalidades.AddRange(dtIdent.Distinct(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae).ToList)
        listaNacionalidades.AddRange(dtIdent.Distinct(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae).ToList)
        Dim listaForm As List(Of Integer) = dtIdent.Distinct(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai).ToList
        listaForm.AddRange(dtIdent.Distinct(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae).ToList)
        Dim listaProf As List(Of Integer) = dtIdent.Distinct(DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai).ToList
        listaProf.AddRange(dtIdent.Distinct(DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae).ToList)

        Dim listaSitEmp As List(Of Integer) = dtIdent.Distinct(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai).ToList
        listaSitEmp.AddRange(dtIdent.Distinct(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae).ToList)

        ' Guardian rows are fetched by the distinct guardian keys of the registrations, not by
        ' student. Several registrations can therefore share one row.
        Dim dtEEs As DataTable = GetEEs(listaEE)

        ' The guardians' ids go into the same lists as the student and parent ids, so one query
        ' per table serves students, parents and guardians alike. Duplicate ids in a list only
        ' repeat values inside the IN clause.
        listaNacionalidades.AddRange(dtEEs.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade).ToList)
        listaNacionalidades.AddRange(dtEEs.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade).ToList)
        listaForm.AddRange(dtEEs.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional).ToList)
        listaProf.AddRange(dtEEs.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao).ToList)
        listaSitEmp.AddRange(dtEEs.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego).ToList)
        listaFregResid.AddRange(dtEEs.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_Freguesia).ToList)
        listaCP.AddRange(dtEEs.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_CodigoPostal).ToList)


        ' Each lookup table is read once, restricted to the ids collected above. The Get* helpers
        ' then resolve ids against these in-memory lists.
        Dim profList As List(Of DALMISI.Profissao_Misi) = (New DALMISI.Profissao_MisiCollection).Where(DALMISI.Profissao_Misi.Columns.Pk_ProfissaoMISI, SubSonic.Comparison.In, listaProf).Load().GetList()
        Dim nacionList As List(Of DALMISI.Nacionalidade_Misi) = (New DALMISI.Nacionalidade_MisiCollection).Where(DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, listaNacionalidades).Load().GetList()
        Dim sitEmprList As List(Of DALMISI.SituacaoEmprego_Misi) = (New DALMISI.SituacaoEmprego_MisiCollection).Where(DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In, listaSitEmp).Load().GetList()
        Dim formAcadList = (New DALMISI.FormacaoAcademica_MisiCollection).Where(DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.In, listaForm).Load().GetList()
        Dim cpList As List(Of DALMISI.T_Codigos_Postai) = (New DALMISI.T_Codigos_PostaiCollection).Where(DALMISI.T_Codigos_Postai.Columns.Id, SubSonic.Comparison.In, listaCP).Load().GetList()
        Dim fregResidList As List(Of DALMISI.Freguesias_Misi) = (New DALMISI.Freguesias_MisiCollection).Where(DALMISI.Freguesias_Misi.Columns.Pk_FreguesiasMISI, SubSonic.Comparison.In, listaFregResid).Load().GetList()
        ' Kinship values are not filtered by id, so the whole table is loaded.
        Dim parentescoList = (New DALMISI.Parentesco_MisiCollection).Load().GetList()


        For Each r In rds
            Dim pk_aluno As Integer

            ' The student row is found by process number in the preloaded table. When several rows
            ' match, only the first is used.
            Dim rowsAlu As DataRow() = dtIdent.Select(DALIDENT.IdentAluno.Columns.NumeroProcesso & " = " & r.NumeroDeProcesso)

            ' A registration without a matching identification row produces no record.
            If rowsAlu.Count = 0 Then Continue For

            Dim rowAlu As DataRow = rowsAlu.FirstOrDefault
            ' pk_aluno is 0 when the key column is missing. It keys the level, averbamento and
            ' evaluation lookups for this student.
            pk_aluno = rowAlu.Try(DALIDENT.IdentAluno.Columns.Pk_IdentAluno, 0)

            Dim aluno = New MomentoXInfo2122.AlunosExportacaoMomentoX

            aluno.nome = rowAlu.Try(DALIDENT.IdentAluno.Columns.Nome)

            aluno.tipoBi = rowAlu.Try(DALIDENT.IdentAluno.Columns.Id_TipoDocIdent, 0)

            ' Citizen-card numbers are split by DaControloCC into a control digit (first element)
            ' and a number (last element). BI numbers keep the stored value and get their digit
            ' from DaDigitoBI. Any other document type is copied as stored, without a control
            ' digit.
            If aluno.tipoBi = TipoDocumento.bi Then
                aluno.bi = rowAlu.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent)
                aluno.digitoControlo = DaDigitoBI(aluno.bi)
            ElseIf aluno.tipoBi = TipoDocumento.cc Then
                Dim biCC = DaControloCC(rowAlu.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent))
                aluno.digitoControlo = biCC.First
                aluno.bi = biCC.Last
            Else
                aluno.bi = rowAlu.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent)

            End If
            ' A missing birth date falls back to 1 January 1900. The value is formatted as a
            ' zero-padded day/month/year string and then converted back to a date.
            aluno.nascimento = CDate(rowAlu.Try(Of DateTime)(DALIDENT.IdentAluno.Columns.Nascimento, New DateTime(1900, 1, 1)).To_ddmmyyyy_ZeroPadded)
            aluno.sexo = rowAlu.Try(DALIDENT.IdentAluno.Columns.Sexo)

            aluno.nivel = niveis.Find(Function(n) n.pkIdent = pk_aluno)


            aluno.rContacto.morada = rowAlu.Try(DALIDENT.IdentAluno.Columns.Residencia)
            Dim idCodPostAlu As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.Id_Codigo_Postal, 0)
            ' The postal code and the parish are resolved from the preloaded lists by their ids.
            ' The parish helper returns a tuple ordered parish, municipality, district.
            aluno.rContacto.cp = GetFullCP(idCodPostAlu, cpList)
            Dim idFreAlu As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia, 0)
            Dim cdfreguesia As Tuple(Of String, String, String) = GetDistritoConcelhoFreguesia(idFreAlu, fregResidList)

            aluno.rContacto.freguesia = cdfreguesia.Item1
            aluno.rContacto.concelho = cdfreguesia.Item2
            aluno.rContacto.distrito = cdfreguesia.Item3

            Dim idNaturalidade As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.Id_NaturalidadePais, 0)
            ' Birthplace and nationality both resolve against the same nationality list, because
            ' both ids were collected into it.
            aluno.naturalidade = GetNacionalidade(idNaturalidade, nacionList)
            Dim idNacionalidade As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade, 0)
            aluno.nacionalidade = GetNacionalidade(idNacionalidade, nacionList)

            ' The phone is kept only if it is numeric once spaces are removed, and is cut to 9
            ' characters. Otherwise, or when it starts with + or 00, it stays unset.
            Dim telefoneAluno As String = rowAlu.Try(Of String)(DALIDENT.IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim
            If IsNumeric(telefoneAluno) AndAlso Not telefoneAluno.StartsWith("+") AndAlso Not telefoneAluno.StartsWith("00") Then
                aluno.rContacto.telefone = Left(telefoneAluno, 9)
            End If
            aluno.rContacto.email = rowAlu.Try(DALIDENT.IdentAluno.Columns.Email)

            Dim idNaturalidadePai As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai, 0)
            aluno.rPai.naturalidade = GetNacionalidade(idNaturalidadePai, nacionList)
            Dim idNacionalidadePai As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai, 0)
            aluno.rPai.nacionalidade = GetNacionalidade(idNacionalidadePai, nacionList)


            Dim idFormPai As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai, 0)
            aluno.rPai.formacaoAcademica = GetFormacaoAcademica(idFormPai, formAcadList)
            Dim idProfPai As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai, 0)
            aluno.rPai.profissao = GetProfissao(idProfPai, profList)
            Dim idSitPai As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai, 0)
            aluno.rPai.sitEmprego = GetSituacaoEmprego(idSitPai, sitEmprList)
            ' The deceased flags default to False when the column is empty.
            aluno.rPai.falecido = rowAlu.Try(Of Boolean)(DALIDENT.IdentAluno.Columns.Falecido_Pai, False)


            Dim idNaturalidadeMae As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae, 0)
            aluno.rMae.naturalidade = GetNacionalidade(idNaturalidadeMae, nacionList)
            Dim idNacionalidadeMae As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae, 0)
            aluno.rMae.nacionalidade = GetNacionalidade(idNacionalidadeMae, nacionList)

            Dim idFormMae As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae, 0)
            aluno.rMae.formacaoAcademica = GetFormacaoAcademica(idFormMae, formAcadList)
            Dim idProfMae As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae, 0)
            aluno.rMae.profissao = GetProfissao(idProfMae, profList)
            Dim idSitMae As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae, 0)
            aluno.rMae.sitEmprego = GetSituacaoEmprego(idSitMae, sitEmprList)
            aluno.rMae.falecido = rowAlu.Try(Of Boolean)(DALIDENT.IdentAluno.Columns.Falecido_Mae, False)


            'ENCARREGADO DE EDUCAÇÃO
            Dim rowEE = dtEEs.Select(DALIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao & " = " & r.Fk_EncarregadoDeEducacao).FirstOrDefault

            ' When no guardian row matches the registration's guardian key, the rEE fields keep
            ' whatever the new record starts with.
            If rowEE IsNot Nothing Then
                Dim tipoEE As Integer = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Tipo, 0)
                aluno.rEE.parentesco = GetParentesco(tipoEE, parentescoList)

                Dim naturalidadeEE = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade, 0)
                aluno.rEE.naturalidade = GetNacionalidade(naturalidadeEE, nacionList)

                Dim nacionalidadeEE = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade, 0)
                aluno.rEE.nacionalidade = GetNacionalidade(nacionalidadeEE, nacionList)


                Dim formEE = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional, 0)
                aluno.rEE.formacaoAcademica = GetFormacaoAcademica(formEE, formAcadList)

                Dim profEE = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao, 0)
                aluno.rEE.profissao = GetProfissao(profEE, profList)

                Dim sitEE = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego, 0)
                aluno.rEE.sitEmprego = GetSituacaoEmprego(sitEE, sitEmprList)

                aluno.rEE.nome = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Nome)
                aluno.rEE.tipoBI = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.IdTipoDoc, 0)
                ' The guardian's document type uses the literal codes 1 and 5 to choose between
                ' the same BI and citizen-card handling applied to the student above.
                If aluno.rEE.tipoBI = 1 Then
                    aluno.rEE.BI = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.DocIdent)
                    aluno.rEE.digitoControloBI = DaDigitoBI(aluno.rEE.BI)
                ElseIf aluno.rEE.tipoBI = 5 Then
                    Dim biCC = DaControloCC(rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.DocIdent))
                    aluno.rEE.digitoControloBI = biCC.First
                    aluno.rEE.BI = biCC.Last
                Else
                    aluno.rEE.BI = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.DocIdent)
                End If

                ' The guardian's birth date uses the same 1900 fallback and formatting round trip
                ' as the student's.
                aluno.rEE.dataNascimento = CDate(rowEE.Try(Of DateTime)(DALIDENT.EncarregadoEducacao.Columns.DataNascimento, New DateTime(1900, 1, 1)).To_ddmmyyyy_ZeroPadded)
                aluno.rEE.sexo = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Sexo)
                aluno.rEE.nif = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Nif)

                aluno.rEE.morada = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Residencia)
                Dim idCodPostEE As Integer = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_CodigoPostal, 0)
                aluno.rEE.cpCompleto = GetFullCP(idCodPostEE, cpList)
                Dim idFresEE As Integer = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Freguesia, 0)
                Dim cdfreguesiaEE As Tuple(Of String, String, String) = GetDistritoConcelhoFreguesia(idFresEE, fregResidList)

                aluno.rEE.codFreguesia = cdfreguesiaEE.Item1
                aluno.rEE.codConcelho = cdfreguesiaEE.Item2
                aluno.rEE.codDistrito = cdfreguesiaEE.Item3
                aluno.rEE.telefone = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Telefone)
                aluno.rEE.email = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Email)


            End If


            ' Each registration counts as a single enrolment. The situation date starts as the
            ' registration date.
            aluno.numeroMatriculas = 1
            aluno.nivel = niveis.Find(Function(n) n.pkIdent = pk_aluno)
            aluno.dataSituacao = r.DataInscricao
            ' At moment 4 a student with no averbamento entry gets situation 10, and the situation
            ' date becomes the export date. At every other moment the situation is 1 and the
            ' registration date is kept.
            If momento = 4 Then
                aluno.situacaoAtual = dicAver.Try(pk_aluno, 10)
                aluno.dataSituacao = dataExp
            Else
                aluno.situacaoAtual = 1
            End If


            aluno.codEscola = r.CodigoEscola
            aluno.tabalhadorEstudante = False
            aluno.ne = False

            aluno.reduzTurma = 2

            aluno.ca = False
            aluno.cei = False
            ' The ASE bracket id comes from the export year and the registration's Ase value.
            aluno.beneficiarioSASE = GetIDEscalao(SharedVars.AnoExportar, r.Ase)
            aluno.aec = False

            If momento = 4 Then
                Dim listaTurmas As New List(Of MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma)

                ' Evaluation rows are filtered by the student key. One row per enrolment line,
                ' across all of the student's classes, is expected.
                Dim rowsAval = dtAval.Select(DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " = " & pk_aluno)
                If rowsAval.Length > 0 Then
                    ' Only the first row's TurmaPrincipal decides which class is flagged
                    ' principal. Each class is then compared to that key.
                    Dim pkTurmaPricipal = rowsAval(0).Try("TurmaPrincipal", 0)
                    Dim listaPKTurmas As List(Of Integer) = rowsAval.Distinct(DALENSINOBASICO.Turma.Columns.Pk_Turma)
                    For Each idTurma In listaPKTurmas

                        ' This filter is lazy and is re-evaluated by each First call and by the
                        ' inner loop. Every class produces exactly one InscricaoTurma.
                        Dim rowsAux = rowsAval.Where(Function(ra) ra.Try(DALENSINOBASICO.Turma.Columns.Pk_Turma, 0) = idTurma)


                        Dim pkTurma = rowsAux.First.Try(DALENSINOBASICO.Turma.Columns.Pk_Turma, 0)
                        Dim nomeTurma = rowsAux.First.Try(Of String)(DALENSINOBASICO.Turma.Columns.Designacao, "")
                        Dim anoTurma = rowsAux.First.Try(DALENSINOBASICO.Turma.Columns.Fk_Ano, 0)


                        Dim turmaN2 As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma
                        turmaN2.id = service.ConstroiCodigoTurmaParaMISI(anoEx, pkTurma, False, False, False)
                        turmaN2.pkTurma = pkTurma
                        turmaN2.tipoAval = "P3"
                        ' This is a Boolean comparison, not an assignment. principal is True only
                        ' for the class whose key equals pkTurmaPricipal.
                        turmaN2.principal = pkTurma = pkTurmaPricipal
                        For Each rowAval In rowsAux
                            Dim pkLinhaMatricula = rowAval.Try(DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                            Dim codDisciplinaMISI = rowAval.Try(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI, 0)

                            ' In years 5, 6 and 7 the class gets an empty tipoAval and no
                            ' evaluations at all, because every row is skipped. Year 8 keeps only
                            ' the two discipline codes listed.
                            If anoTurma.IsIn(5, 6, 7) Then turmaN2.tipoAval = "" : Continue For
                            If anoTurma = 8 And Not codDisciplinaMISI.IsIn(22306, 46104) Then Continue For

                            Dim avaliacao As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                            avaliacao.disciplina = codDisciplinaMISI

                            Dim avaliacaoExame As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                            Dim avaliacaoFinal As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao

                            avaliacaoExame.disciplina = codDisciplinaMISI
                            avaliacaoFinal.disciplina = codDisciplinaMISI

                            ' Within this block momento is always 4, so the third-period grade
                            ' Nota3P is the one read.
                            Select Case momento
                                Case 2
                                    avaliacao.classificacao = rowAval.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota1P, "")
                                Case 3
                                    avaliacao.classificacao = rowAval.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota2P, "")
                                Case 4
                                    avaliacao.classificacao = rowAval.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota3P, "")
                            End Select

                            ' The discipline parameter set on the class is used by default. A
                            ' non-empty per-student parameter replaces it for all three
                            ' evaluations.
                            avaliacao.parametro = rowAval.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                            avaliacaoExame.parametro = rowAval.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                            avaliacaoFinal.parametro = rowAval.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")

                            If rowAval.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "") <> "" Then
                                avaliacao.parametro = rowAval.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                avaliacaoExame.parametro = rowAval.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                avaliacaoFinal.parametro = rowAval.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")

                            End If
                            turmaN2.avalicoes.Add(avaliacao)
                            ' Exam and final grades are keyed by enrolment line. When there is no
                            ' entry, both classifications stay unset, but the entries are still
                            ' added.
                            Dim notasExFn = dicClassExameFinal.Try(pkLinhaMatricula, Nothing)
                            If notasExFn IsNot Nothing Then
                                avaliacaoExame.classificacao = notasExFn.NotaExame
                                avaliacaoFinal.classificacao = notasExFn.NotaFinal
                            End If
                            ' Each kept row adds one entry to each of the three lists. The period,
                            ' exam and final lists therefore stay aligned by index and discipline.
                            turmaN2.avalicoesEx.Add(avaliacaoExame)
                            turmaN2.avalicoesFn.Add(avaliacaoFinal)

                        Next
                        listaTurmas.Add(turmaN2)
                    Next
                    ' rTurmas is assigned only when the student has evaluation rows. Otherwise it
                    ' keeps its initial value.
                    aluno.rTurmas = listaTurmas
                End If

            Else
                aluno.rTurmas = Nothing
            End If


            aluno.pc = False
            aluno.net = False

            Dim subsidioEntidade As Integer = rowAlu.Try(DALIDENT.IdentAluno.Columns.SubsidioEntidade, 0)
            ' The subsidy number is stored as NISS when the entity is 2 and as NCGA when it is 3.
            ' Any other entity leaves both fields unset.
            If subsidioEntidade = 2 Then
                aluno.niss = rowAlu.Try(DALIDENT.IdentAluno.Columns.SubsidioNumero)
            ElseIf subsidioEntidade = 3 Then
                aluno.ncga = rowAlu.Try(DALIDENT.IdentAluno.Columns.SubsidioNumero)
            End If

            ' A missing tax number becomes 0.
            aluno.nif = rowAlu.Try(DALIDENT.IdentAluno.Columns.NFiscal, 0)
            aluno.numUnicoAluno = rowAlu.Try(DALIDENT.IdentAluno.Columns.NumUnicoMISI)
            aluno.escalao = 0 ' SEMPRE ZERO
            aluno.idAluno = pk_aluno
            aluno.nProcesso = r.NumeroDeProcesso
            Dim sns As String = rowAlu.Try(DALIDENT.IdentAluno.Columns.N_Benef)
            ' The health-service number is kept only when the social service id is 1 to 5 and the
            ' value is numeric with exactly 9 characters. Otherwise the nine-nines value is sent,
            ' for example for an 8-digit number or for service id 0.
            If rowAlu.Try(DALIDENT.IdentAluno.Columns.Id_Servico_Social, 0).IsIn(1, 2, 3, 4, 5) AndAlso IsNumeric(sns) AndAlso sns.Length = 9 Then
                aluno.sns = Left(sns, 9)
            Else
                aluno.sns = "999999999"
            End If


            result.Add(aluno)

        Next

        Return result

    End Function

End Class
