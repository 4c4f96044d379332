' Builds one export record per enrolment row for an export moment, starting from the enrolment
' table returned by GetMatriculas. GenerateInfoAlunos first collects ID sets from those rows and
' bulk-loads every lookup it needs: identifications, guardians, grade lines, absences, levels,
' transfers and the MISI code tables. It then walks each enrolment row once, filling an
' AlunosExportacaoMomentoX from those in-memory tables only. The momento argument decides which
' grade column and evaluation tag are read; momento 4 also loads exam and final grades and fixes
' the situation date. Rows without identification or grade lines, or rows caught by the situation
' and date filters, are skipped, so the result can be shorter than the enrolment table.
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarDal
Imports InovarServices
Imports ExportacaoMISI.MomentoXInfo2122
Imports InovarServices.EnsinoBasico.Vocacional
Imports InovarServices.Semestres
Imports SubSonic

Partial Public Class Service2324
    ''' <summary>
    ''' Returns an empty list when there are no enrolment rows, or when the student or enrolment ID
    ''' sets are empty. SharedVars.AnoExportar, DataInicioExportacao and DataExportacao are read
    ''' throughout to filter and date records, so they must be set before the call.
    ''' </summary>
    Function GenerateInfoAlunos(momento As Integer) As List(Of MomentoXInfo2122.AlunosExportacaoMomentoX)
        ' Used only to build the class code sent with each class entry, from the export year and a
        ' class or grouping ID.
        Dim exportacaoService As New GLOBAL_.ExportacaoMISIService

        Dim dtMatriculas = GetMatriculas()
        ' Returns before any of the lookup queries below run, so an empty enrolment table costs a
        ' single query.
        If dtMatriculas.Rows.Count = 0 Then
            Return New List(Of MomentoXInfo2122.AlunosExportacaoMomentoX)
        End If

        ' These distinct ID sets feed the Comparison.In filters below, so a student or guardian
        ' shared by several enrolments is requested once.
        Dim listaAlunosID = dtMatriculas.Distinct(DALENSINOBASICO.Matricula.Columns.Fk_Aluno)
        Dim listaMatriculasID = dtMatriculas.Distinct(DALENSINOBASICO.Matricula.Columns.Pk_Matricula)
        Dim listaEEsID = dtMatriculas.Distinct(DALENSINOBASICO.Matricula.Columns.Fk_EncarregadoEducacao)
        ' The school ID is read from the class column carried in the enrolment table. It is
        ' matched against Pk_EscolaAgrupamento to find the school grouping that supplies
        ' codEscola.
        Dim listaEscolasID = dtMatriculas.Distinct(DALENSINOBASICO.Turma.Columns.Fk_Escola)

        If Not listaAlunosID.Any OrElse Not listaMatriculasID.Any Then
            Return New List(Of MomentoXInfo2122.AlunosExportacaoMomentoX)
        End If

        ' Holds the enrolment rows of these students. They are counted at the end of each row to
        ' give numeroMatriculas for the same student and level.
        Dim dtNumMatriculasAlunos = GetNumeroDeMatriculasAlunos(listaAlunosID)


        ' Loaded once for all schools and searched per row by school ID. The grouping's
        ' CodigoEscolaMISI becomes the record's school code.
        Dim listaAgrupamentos = New DALIDENT.EscolasAgrupamentoCollection().Where(DALIDENT.EscolasAgrupamento.Columns.Pk_EscolaAgrupamento, Comparison.In, listaEscolasID).Load().GetList()

        ' Assessments dated inside the export window. A student with any of them takes the
        ' vocational branch, and that branch builds class entries from these assessments instead
        ' of from dtAvaliacoes.
        Dim listaAvaliacoes = (New AvaliacaoService()).ListarAvaliacoesEntre(SharedVars.DataInicioExportacao, SharedVars.DataExportacao)

        ' Grade lines for the enrolments. Each row holds one subject line of one class, with class
        ' columns, TurmaPrincipal, the period grade columns and the MISI subject code and
        ' parameter.
        Dim dtAvaliacoes = GetAvaliacoes(listaMatriculasID)
        ' Maps each class of the export year to its year ID. It gives the year of the main class
        ' in the regular branch and yields 0 for a class outside the export year.
        Dim dicionario = DALENSINOBASICO.DB.Select(DALENSINOBASICO.Turma.Columns.Pk_Turma, DALENSINOBASICO.Turma.Columns.Fk_Ano).
                                            From(DALENSINOBASICO.Turma.Schema).
                                            Where(DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar).
                                            ExecuteDataSet().Tables(0).ToDictionary(Of Integer, Integer)(DALENSINOBASICO.Turma.Columns.Pk_Turma, DALENSINOBASICO.Turma.Columns.Fk_Ano)

        ' As classificacoes dos alunos vem do motor de classificacoes, notas explicitas (2)
        Dim dicClassificacoes As New Dictionary(Of Integer, ClassificacaoExameEFinal)
        ' Exam and final grades are only read for the final moment. For other moments the
        ' dictionary stays empty, and the code that reads it is not reached.
        If momento = 4 Then
            dicClassificacoes = GetNotasExame(listaMatriculasID)
        End If

        ' Per-period absences, keyed by subject line ID. They fill the periodic evaluation of each
        ' subject.
        Dim dicFaltasInjustificadas = GetFaltasInjustificadas(listaMatriculasID)
        Dim dicFaltasJustificadas = GetFaltasJustificadas(listaMatriculasID)

        ' Total absences, also keyed by subject line ID. They fill the final evaluation that is
        ' built for momento 4.
        Dim dicFaltasInjusTotais = GetFaltasInjustificadasTotais(listaMatriculasID)
        Dim dicFaltasJustiTotais = GetFaltasJustificadasTotais(listaMatriculasID)

        ' Module absences, keyed by the string "studentID#moduleID" that is built in the
        ' vocational branch.
        Dim dicFaltasInjusModulos = GetFaltasInjustificadasModulos(listaMatriculasID)
        Dim dicFaltasJustiModulos = GetFaltasJustificadasModulos(listaMatriculasID)

        ' Vocational equivalence rows: a class ID with its MISI designation, and curricular matrix
        ' IDs with their MISI subject code and parameter. Only the vocational branch reads them.
        Dim dtEquivalenciasMISIVocacional = GetEquivalenciasMISIVocacional()

        ' Transferencias
        Dim arDTrans = dtMatriculas.Select(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " = " & 3)
        ' Enrolments whose situation is 3 (the transfer filter above). Their transfer records are
        ' loaded once to fill destino and transferidoPara later.
        Dim listaMatriculasIDTransferidas = arDTrans.Select(Function(x) x.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)).Distinct()
        Dim listaMatriculasQueForamTransferidas = (New DALENSINOBASICO.MatriculaTransferidaCollection().Where(DALENSINOBASICO.MatriculaTransferida.Columns.Fk_Matricula, Comparison.In, listaMatriculasIDTransferidas).Load()).GetList()

        ' Niveis
        Dim listaNiveis = (New Niveis.Loader).GetAllNivelData2122(SharedVars.AnoExportar) ' Encapsula a logica de adquirir Niveis dos célculos


        ' Identificacoes
        Dim dtIdentificacoes = GetIdentificacoes(listaAlunosID)

        ' The postcode list grows below with guardian postcodes, so one loaded table resolves both
        ' student and guardian postcodes.
        Dim listaCPsID = dtIdentificacoes.Distinct(DALIDENT.IdentAluno.Columns.Id_Codigo_Postal)
        Dim listaFreguesiasID = dtIdentificacoes.Distinct(DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia)
        ' Country and nationality IDs come from six student columns here and from two guardian
        ' columns later. One Nacionalidade_Misi table then resolves naturalidade and nacionalidade
        ' for student, father, mother and guardian. Repeated IDs across the AddRange calls are
        ' harmless inside an IN filter.
        Dim listaNacionalidadesID = dtIdentificacoes.Distinct(DALIDENT.IdentAluno.Columns.Id_NaturalidadePais).ToList()
        listaNacionalidadesID.AddRange(dtIdentificacoes.Distinct(DALIDENT.IdentAluno.Columns.Id_Nacionalidade).ToList())
        listaNacionalidadesID.AddRange(dtIdentificacoes.Distinct(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai).ToList())
        listaNacionalidadesID.AddRange(dtIdentificacoes.Distinct(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai).ToList())
        listaNacionalidadesID.AddRange(dtIdentificacoes.Distinct(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae).ToList())
        listaNacionalidadesID.AddRange(dtIdentificacoes.Distinct(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae).ToList())


        ' Academic level IDs of father and mother, later joined by the guardian's formation ID,
        ' all looked up in the same formation table.
        Dim listaFormacoesID = dtIdentificacoes.Distinct(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai).ToList()
        listaFormacoesID.AddRange(dtIdentificacoes.Distinct(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae).ToList())


        ' Profession and employment status IDs follow the same pattern: father and mother first,
        ' then the guardian's columns.
        Dim listaProfissoesID = dtIdentificacoes.Distinct(DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai).ToList()
        listaProfissoesID.AddRange(dtIdentificacoes.Distinct(DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae).ToList())
        Dim listaSitEmpregoID = dtIdentificacoes.Distinct(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai).ToList()
        listaSitEmpregoID.AddRange(dtIdentificacoes.Distinct(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae).ToList())


        ' Encarregados de Educacao
        Dim dtEEs = GetEEs(listaEEsID)
        ' The guardian's birthplace and nationality are added to the shared nationality ID list.
        listaNacionalidadesID.AddRange(dtEEs.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade).ToList())
        listaNacionalidadesID.AddRange(dtEEs.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade).ToList())

        listaFormacoesID.AddRange(dtEEs.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional).ToList())

        listaProfissoesID.AddRange(dtEEs.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao).ToList())
        listaSitEmpregoID.AddRange(dtEEs.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego).ToList())
        ' listaCPsID is extended in place, which is why the guardian postcodes resolve from
        ' listaCPsMISI.
        listaCPsID.AddRange(dtEEs.Distinct(DALIDENT.EncarregadoEducacao.Columns.Fk_CodigoPostal).ToList())


        ' Each MISI code table is loaded once, filtered to the IDs collected above, and then
        ' searched in memory per row by the Get* helpers.
        Dim listaProfissoesMisi = (New DALMISI.Profissao_MisiCollection().Where(DALMISI.Profissao_Misi.Columns.Pk_ProfissaoMISI, Comparison.In, listaProfissoesID).Load()).GetList()
        Dim listaNacionalidadesMISI = (New DALMISI.Nacionalidade_MisiCollection().Where(DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, Comparison.In, listaNacionalidadesID).Load()).GetList()
        Dim listaSitEmpregoMISI = (New DALMISI.SituacaoEmprego_MisiCollection().Where(DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, Comparison.In, listaSitEmpregoID).Load()).GetList()
        Dim listaFormacoesMISI = (New DALMISI.FormacaoAcademica_MisiCollection().Where(DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, Comparison.In, listaFormacoesID).Load()).GetList()
        Dim listaCPsMISI = (New DALMISI.T_Codigos_PostaiCollection().Where(DALMISI.T_Codigos_Postai.Columns.Id, Comparison.In, listaCPsID).Load()).GetList()
        Dim listaFreguesiasMISI = (New DALMISI.Freguesias_MisiCollection().Where(DALMISI.Freguesias_Misi.Columns.Pk_FreguesiasMISI, Comparison.In, listaFreguesiasID).Load()).GetList()
        ' The kinship table is loaded whole, because guardian Tipo values are not collected into
        ' an ID list.
        Dim listaParentescosMISI = (New DALMISI.Parentesco_MisiCollection().Load()).GetList()

        ' Maps a class ID to the class code it is reported under. The regular branch uses it to
        ' merge grouped classes into one class entry.
        Dim dicAgrupacoes = AgrupadorDeTurmas.GetDicionarioDeAgrupacoes2()

        Dim lista As New List(Of MomentoXInfo2122.AlunosExportacaoMomentoX)
        ' One record per enrolment row, so a student with several enrolments can appear more than
        ' once unless filters skip some rows.
        For Each dRow As DataRow In dtMatriculas.Rows
            Dim matriculaID = dRow.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)
            Dim alunoID = dRow.Try(DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
            Dim eeID = dRow.Try(DALENSINOBASICO.Matricula.Columns.Fk_EncarregadoEducacao, 0)
            Dim escolaID = dRow.Try(DALENSINOBASICO.Turma.Columns.Fk_Escola, 0)

            ' The grouping found here is read later to fill codEscola.
            Dim agrup = listaAgrupamentos.Find(Function(x) x.Pk_EscolaAgrupamento = escolaID)

            ' DataTable.Select with a filter expression. Only the first matching identification
            ' row is used. A student with no identification row produces no record for this
            ' enrolment.
            Dim arrDRowsIden = dtIdentificacoes.Select(DALIDENT.IdentAluno.Columns.Pk_IdentAluno & " = " & alunoID)
            If arrDRowsIden.Count = 0 Then Continue For

            Dim dRowIden = arrDRowsIden.FirstOrDefault()

            Dim aluno As New MomentoXInfo2122.AlunosExportacaoMomentoX
            aluno.nome = dRowIden.Try(DALIDENT.IdentAluno.Columns.Nome)
            ' The document type decides how the number is split. A BI number gets its check digit
            ' from DaDigitoBI. For a CC, DaControloCC returns a list whose first element is the
            ' check digit and whose last is the number. Any other type sends the raw number with
            ' no check digit.
            aluno.tipoBi = dRowIden.Try(DALIDENT.IdentAluno.Columns.Id_TipoDocIdent, 0)
            If aluno.tipoBi = TipoDocumento.CCE Then ' Erro ao guardar tipo de documento em ident
                aluno.tipoBi = TipoDocumento.outro
            End If
            If aluno.tipoBi = TipoDocumento.bi Then
                aluno.bi = dRowIden.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent)
                aluno.digitoControlo = DaDigitoBI(aluno.bi)
            ElseIf aluno.tipoBi = TipoDocumento.cc Then
                Dim listaControlEBi = DaControloCC(dRowIden.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent))
                aluno.digitoControlo = listaControlEBi.First()
                aluno.bi = listaControlEBi.Last()
            Else
                aluno.bi = dRowIden.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent)
            End If

            ' A missing electronic enrolment ID defaults to "0" before conversion. The conversion
            ' receives "-" as its separator argument.
            Dim proxNumMatriculaEletronicaString = dRow.Try(DALENSINOBASICO.Matricula.Columns.IDMatriculaMISI, "0")
            aluno.numMatriculaEletronica = Service.DaIdMatriculaMISIStringToInteger(proxNumMatriculaEletronicaString, "-")

            ' A null birth date becomes 1 January 1900 before formatting. This formatted string is
            ' also passed to the situation functions below.
            aluno.nascimento = dRowIden.Try(DALIDENT.IdentAluno.Columns.Nascimento, New DateTime(1900, 1, 1)).To_ddmmyyyy_ZeroPadded()
            aluno.sexo = dRowIden.Try(DALIDENT.IdentAluno.Columns.Sexo)
            ' Matched by enrolment ID, so the result can be Nothing. Its runtime type is checked
            ' later for PIEFEB.
            aluno.nivel = listaNiveis.Find(Function(x) x.pkMatricula = matriculaID)


            aluno.rContacto.morada = dRowIden.Try(DALIDENT.IdentAluno.Columns.Residencia)
            Dim cpID = dRowIden.Try(DALIDENT.IdentAluno.Columns.Id_Codigo_Postal, 0)
            ' GetFullCP and GetDistritoConcelhoFreguesia resolve only against the preloaded lists.
            ' The returned tuple is ordered parish, municipality, district.
            aluno.rContacto.cp = GetFullCP(cpID, listaCPsMISI)

            Dim freguesiaId = dRowIden.Try(DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia, 0)
            Dim arTupleFCD = GetDistritoConcelhoFreguesia(freguesiaId, listaFreguesiasMISI)

            aluno.rContacto.freguesia = arTupleFCD.Item1
            aluno.rContacto.concelho = arTupleFCD.Item2
            aluno.rContacto.distrito = arTupleFCD.Item3

            Dim paisId = dRowIden.Try(DALIDENT.IdentAluno.Columns.Id_NaturalidadePais, 0)
            ' Naturalidade comes from the birthplace country column and nacionalidade from the
            ' nationality column. Both resolve through the same table.
            aluno.naturalidade = GetNacionalidade(paisId, listaNacionalidadesMISI)
            Dim nacioID = dRowIden.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade, 0)
            aluno.nacionalidade = GetNacionalidade(nacioID, listaNacionalidadesMISI)

            'Correção de Bug
            'Não estava a conseguir converter data telefone1 de acordo com o formato na BD (String)
            ' Convertida para valor Int com a ajuda do site https://www.tutorialspoint.com/vb.net/vb.net_type_conversion.htm

            If IsNumeric(dRowIden.Try(DALIDENT.IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim()) Then
                aluno.rContacto.telefone = Strings.Left(dRowIden.Try(DALIDENT.IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim(), 9)
            End If
            aluno.rContacto.email = dRowIden.Try(DALIDENT.IdentAluno.Columns.Email)

            ' The paisId and nacioID variables from the student block are reused for the father's
            ' columns.
            paisId = dRowIden.Try(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai, 0)
            aluno.rPai.naturalidade = GetNacionalidade(paisId, listaNacionalidadesMISI)
            nacioID = dRowIden.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai, 0)
            aluno.rPai.nacionalidade = GetNacionalidade(nacioID, listaNacionalidadesMISI)
            Dim formacaoID = dRowIden.Try(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai, 0)
            aluno.rPai.formacaoAcademica = GetFormacaoAcademica(formacaoID, listaFormacoesMISI)
            Dim profID = dRowIden.Try(DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai, 0)
            aluno.rPai.profissao = GetProfissao(profID, listaProfissoesMisi)
            Dim empID = dRowIden.Try(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai, 0)
            aluno.rPai.sitEmprego = GetSituacaoEmprego(empID, listaSitEmpregoMISI)
            ' A null flag counts as not deceased.
            aluno.rPai.falecido = dRowIden.Try(Of Boolean)(DALIDENT.IdentAluno.Columns.Falecido_Pai, False)


            ' The mother's block mirrors the father's block, with its own variables.
            Dim paisIDMae = dRowIden.Try(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae, 0)
            aluno.rMae.naturalidade = GetNacionalidade(paisIDMae, listaNacionalidadesMISI)
            Dim nacioIDMae = dRowIden.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae, 0)
            aluno.rMae.nacionalidade = GetNacionalidade(nacioIDMae, listaNacionalidadesMISI)
            Dim formacaoIDMae = dRowIden.Try(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae, 0)
            aluno.rMae.formacaoAcademica = GetFormacaoAcademica(formacaoIDMae, listaFormacoesMISI)
            Dim profIDMae = dRowIden.Try(DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae, 0)
            aluno.rMae.profissao = GetProfissao(profIDMae, listaProfissoesMisi)
            Dim empIDMae = dRowIden.Try(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae, 0)
            aluno.rMae.sitEmprego = GetSituacaoEmprego(empIDMae, listaSitEmpregoMISI)
            aluno.rMae.falecido = dRowIden.Try(Of Boolean)(DALIDENT.IdentAluno.Columns.Falecido_Mae, False)

            ' EEs
            Dim dRowEE = dtEEs.Select(DALIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao & " = " & eeID).FirstOrDefault()
            ' With no guardian row, every rEE field keeps its default.
            If dRowEE IsNot Nothing Then
                Dim eeIDTipo = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Tipo, 0)
                ' Kinship is resolved from the guardian's Tipo column against the full kinship
                ' table.
                aluno.rEE.parentesco = GetParentesco(eeIDTipo, listaParentescosMISI)
                Dim naturalidadeId = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade, 0)
                aluno.rEE.naturalidade = GetNacionalidade(naturalidadeId, listaNacionalidadesMISI)
                Dim nacionalidadeId = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade, 0)
                aluno.rEE.nacionalidade = GetNacionalidade(nacionalidadeId, listaNacionalidadesMISI)
                Dim formacaoEEId = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional, 0)
                aluno.rEE.formacaoAcademica = GetFormacaoAcademica(formacaoEEId, listaFormacoesMISI)
                Dim profissaoEEId = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao, 0)
                aluno.rEE.profissao = GetProfissao(profissaoEEId, listaProfissoesMisi)
                Dim empregoEEId = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego, 0)
                aluno.rEE.sitEmprego = GetSituacaoEmprego(empregoEEId, listaSitEmpregoMISI)

                aluno.rEE.nome = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Nome)
                aluno.rEE.tipoBI = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.IdTipoDoc, 0)
                ' The guardian's document type is remapped and split the same way as the
                ' student's, but with numeric codes. Type 1 gets a computed check digit, type 5 is
                ' split by DaControloCC, and any other type sends the raw number.
                If aluno.rEE.tipoBI = 55 Then ' Erro ao guardar tipo de documento em ident
                    aluno.rEE.tipoBI = 9
                End If

                If aluno.rEE.tipoBI = 1 Then
                    aluno.rEE.BI = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.DocIdent)
                    aluno.rEE.digitoControloBI = DaDigitoBI(aluno.rEE.BI)
                ElseIf aluno.rEE.tipoBI = 5 Then
                    Dim listaControlEBi = DaControloCC(dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.DocIdent))
                    aluno.rEE.digitoControloBI = listaControlEBi.First()
                    aluno.rEE.BI = listaControlEBi.Last()
                Else
                    aluno.rEE.BI = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.DocIdent)
                End If

                ' A null guardian birth date defaults to 1 January 1900, as for the student.
                aluno.rEE.dataNascimento = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.DataNascimento, New DateTime(1900, 1, 1)).To_ddmmyyyy_ZeroPadded()
                aluno.rEE.sexo = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Sexo)
                aluno.rEE.nif = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Nif)
                aluno.rEE.morada = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Residencia)

                ' Guardian postcode and parish resolve from the lists that were extended with
                ' guardian IDs above.
                Dim cpEEId = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_CodigoPostal, 0)
                aluno.rEE.cpCompleto = GetFullCP(cpEEId, listaCPsMISI)
                Dim freguesiaEEId = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Freguesia, 0)
                Dim freguesiaConcelhoDistritoEE = GetDistritoConcelhoFreguesia(freguesiaEEId, listaFreguesiasMISI)
                aluno.rEE.codFreguesia = freguesiaConcelhoDistritoEE.Item1
                aluno.rEE.codConcelho = freguesiaConcelhoDistritoEE.Item2
                aluno.rEE.codDistrito = freguesiaConcelhoDistritoEE.Item3
                aluno.rEE.telefone = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Telefone)
                aluno.rEE.email = dRowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Email)
            End If

            Dim nivelID = dRow.Try(DALENSINOBASICO.Matricula.Columns.Fk_Nivel, 0)
            ' Counts this student's enrolments at the same level. For example, a student with two
            ' enrolment rows at level 7 gets numeroMatriculas = 2.
            aluno.numeroMatriculas = dtNumMatriculasAlunos.Select(DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " = " & alunoID & " AND " & DALENSINOBASICO.Matricula.Columns.Fk_Nivel & " = " & nivelID).Count

            ' situacao
            Dim situacaoID = dRow.Try(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula, 0)
            ' dataSituacao is the date of the situation change. aluno.dataSituacao starts as the
            ' enrolment date and is replaced below unless the situation ends up as 1.
            Dim dataSituacao = dRow.Try(DALENSINOBASICO.Matricula.Columns.DataSituacaoDaMatricula, New DateTime(1900, 1, 1))
            aluno.dataSituacao = dRow.Try(DALENSINOBASICO.Matricula.Columns.DataMatricula, New DateTime(1900, 1, 1))
            If momento = 4 Then ' Para o momento 4 a exportação as data de exportação é sempre igual e para todos
                ' For momento 4 every student starts with 30 July of the year after AnoExportar.
                aluno.dataSituacao = New DateTime(SharedVars.AnoExportar + 1, 7, 30)
            End If
            ' A situation change dated after the export date had not happened yet at that date, so
            ' the student is reported as active (1).
            If dataSituacao > SharedVars.DataExportacao Then
                situacaoID = 1 ' Ativo
            End If

            ' CEI
            aluno.cei = dRow.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.Cei, False)
            ' Situação Final
            If momento = 4 Then
                Dim transita = dRow.Try(DALENSINOBASICO.Matricula.Columns.TransitaExtenso)
                Dim avaliacaoID = dRow.Try(DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula, 0)
                ' For momento 4 the situation also depends on the transita text and the evaluation
                ' ID. nivelID < 5 is passed as a flag, and the birth date is passed as the
                ' formatted string.
                aluno.situacaoAtual = GetSituacaoMomento4(situacaoID, transita, avaliacaoID, nivelID, aluno.cei, aluno.nascimento, dataSituacao, nivelID < 5)
            Else
                aluno.situacaoAtual = GetSituacaoAluno(situacaoID, aluno.nascimento, dataSituacao, aluno.cei, nivelID < 5)
            End If

            ' Dados Alunos
            ' -- Data
            If situacaoID <> 1 Then
                ' Only active students keep the enrolment date, or the fixed momento 4 date. Every
                ' other situation is reported with its own change date.
                aluno.dataSituacao = dataSituacao
            End If

            ' -- Codigo escola
            If situacaoID = 11 And aluno.dataSituacao < SharedVars.DataInicioExportacao Then
                ' Suspensos Fora do Agrupamento
                Continue For
            End If

            If situacaoID = 3 Then
                ' A transfer dated outside the window is dropped when the same student has another
                ' enrolment whose enrolment date falls inside the window. Otherwise destino and
                ' transferidoPara come from the transfer record, if one exists.
                Dim datMatricTransf = listaMatriculasQueForamTransferidas.Find(Function(x) x.Fk_Matricula = matriculaID)
                ' Caso exista uma nova matricula que tenha sido registada noutra escola no mesmo intervalor de tempo ignora esta transferencia (fica sem ser exportada).
                Dim dRowsAltMatricula = dtMatriculas.Select(DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " <> " & matriculaID & " AND " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " = " & alunoID)
                Dim temMaisQueUmaMatricula = dRowsAltMatricula.Any(Function(x) x.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataMatricula, New Date(1900, 1, 1)).IsBetween(SharedVars.DataInicioExportacao, SharedVars.DataExportacao))
                If Not dataSituacao.IsBetween(SharedVars.DataInicioExportacao, SharedVars.DataExportacao) And temMaisQueUmaMatricula Then Continue For

                If datMatricTransf IsNot Nothing Then
                    aluno.destino = datMatricTransf.Fk_TipologiaEscolaMISI
                    aluno.transferidoPara = datMatricTransf.NomeEscola
                End If
            End If

            ' Caso seja de um aluno do Piefeb, temos de filtrar:
            If TypeOf (aluno.nivel) Is Niveis.PIEFEB Then
                Dim DC = dRow.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataConclusaoPIEF, New Date(1900, 1, 1))
                If DC <> New Date(1900, 1, 1) Then
                    If DC < SharedVars.DataInicioExportacao Then
                        ' Transitaram dentro do intervalo de datas, os que se foram embora já foram "Transferidos" para já, e aparecerao nas
                        ' Anteriores exportacoes.
                        Continue For
                    ElseIf DC <= SharedVars.DataExportacao Then
                        aluno.dataSituacao = DC
                        aluno.situacaoAtual = 4
                    End If
                End If
            End If

            ' Reads the grouping found for this row's school.
            aluno.codEscola = agrup.CodigoEscolaMISI


            aluno.tabalhadorEstudante = dRow.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.TrabalhadorEstudante, False)
            aluno.ne = dRow.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.AlunoComNEE, False)
            aluno.reduzTurma = dRow.Try(DALENSINOBASICO.Matricula.Columns.ReduzTurma, 0)
            aluno.ca = dRow.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.CurriculoAlternativo, False)
            ' GetIDEscalao turns the export year and the stored escalão text into the value sent
            ' as beneficiarioSASE.
            aluno.beneficiarioSASE = GetIDEscalao(SharedVars.AnoExportar, dRow.Try(Of String)(DALENSINOBASICO.Matricula.Columns.EscalaoAse, ""))
            aluno.aec = dRow.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.Aec, False)


            Dim rTurmas As New List(Of MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma)

            Dim turmaPrinID = dRow.Try(DALENSINOBASICO.Matricula.Columns.Fk_Turma, 0)
            ' Assessments are matched by student, not by enrolment. A student found here takes the
            ' vocational branch on every enrolment of that student.
            Dim listaAvaliacs = listaAvaliacoes.FindAll(Function(x) x.AlunoId = alunoID)

            ' Vocacional:
            If listaAvaliacs.Count > 0 Then
                ' Encaixe vocacional momento X
                Dim turmaPrincipalVocacionalId As Integer = listaAvaliacs.First.TurmaId
                ' Builds one class entry per distinct class. Classes without an equivalence row
                ' are left out of the export.
                For Each turmaID As Integer In listaAvaliacs.Select(Function(x) x.TurmaId).Distinct
                    Dim avaliacoes = listaAvaliacs.Where(Function(x) x.TurmaId = turmaID)

                    If dtEquivalenciasMISIVocacional.Select(DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & turmaID).Any Then
                        Dim turmaMISIMID = dtEquivalenciasMISIVocacional.Select(DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & turmaID).First.Try(DALENSINOBASICO.Turma.Columns.Designacao, "")
                        Dim anoTurmaID As Integer = avaliacoes.First.AnoId


                        Dim item As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma
                        ' The class code is built from the export year and the class ID, with all
                        ' three flags False.
                        item.id = exportacaoService.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, turmaID, False, False, False)
                        item.pkTurma = turmaID

                        ' Semester classes use S1 and S2 for moments 3 and 4, and period classes
                        ' use P1 to P3 for moments 2 to 4. Any other combination leaves tipoAval
                        ' unset.
                        Dim usaSemestres = MomentosAvaliacaoHelper.VerificaConfiguracaoUsaSemestresByTurmaId(turmaID)
                        If usaSemestres Then
                            Select Case momento
                                Case 3
                                    item.tipoAval = "S1"
                                Case 4
                                    item.tipoAval = "S2"
                            End Select
                        Else
                            Select Case momento
                                Case 2
                                    item.tipoAval = "P1"
                                Case 3
                                    item.tipoAval = "P2"
                                Case 4
                                    item.tipoAval = "P3"
                            End Select
                        End If


                        item.principal = turmaID = turmaPrincipalVocacionalId

                        For Each avalialuno In avaliacoes
                            ' The key matches the module absence dictionaries. For example,
                            ' student 10 and module 3 give "10#3", and a missing key counts as 0
                            ' absences.
                            Dim chaveAlunoModulo = avalialuno.AlunoId & "#" & avalialuno.MatrizModuloVocacionalId
                            ' The subject code and parameter come from the equivalence row for
                            ' this class and curricular matrix. An assessment without one is
                            ' skipped.
                            Dim arrMI = dtEquivalenciasMISIVocacional.Select(DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & turmaID & " AND " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & " = " & avalialuno.MatrizCurricularId)
                            If arrMI.Count = 0 Then Continue For

                            Dim aval As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                            aval.disciplina = arrMI.First.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI, "")
                            ' The module name is cut to 16 characters.
                            aval.modulo = Strings.Left(avalialuno.Modulo, 16)
                            aval.classificacao = avalialuno.Nota
                            aval.fi = dicFaltasInjusModulos.Try(chaveAlunoModulo, 0)
                            aval.fj = dicFaltasJustiModulos.Try(chaveAlunoModulo, 0)
                            aval.parametro = arrMI.First.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")

                            item.avalicoes.Add(aval)
                        Next
                        rTurmas.Add(item)
                    Else
                        ' Vai iguinorada e portanto não enviada para o MISI
                    End If
                Next
            Else
                ' Normal do EB e ES
                Dim dRowTurmaPrincipal = dtAvaliacoes.Select(DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " = " & matriculaID)
                ' An enrolment with no grade lines produces no record at all.
                If dRowTurmaPrincipal.Length <= 0 Then Continue For

                ' The main class is read from the first grade line. Its year is then looked up,
                ' giving 0 if the class is outside the export year.
                Dim turmaPrincipalID As Integer = dRowTurmaPrincipal(0).Try("TurmaPrincipal", 0)
                Dim anoTurmaPrincipalID As Integer = dicionario.Try(turmaPrincipalID, 0)

                ' Runs once per distinct class among this enrolment's grade lines. avalID below
                ' equals turmaID.
                For Each turmaID As Integer In dRowTurmaPrincipal.Distinct(DALENSINOBASICO.Turma.Columns.Pk_Turma)
                    Dim arrAvaliacoesID = dRowTurmaPrincipal.Where(Function(x) x.Try(DALENSINOBASICO.Turma.Columns.Pk_Turma, 0) = turmaID)
                    Dim DRowAvaliacao = arrAvaliacoesID.First
                    Dim avalID = DRowAvaliacao.Try(DALENSINOBASICO.Turma.Columns.Pk_Turma, 0)
                    Dim avalNome = DRowAvaliacao.Try(DALENSINOBASICO.Turma.Columns.Designacao, "")
                    Dim avalAno = DRowAvaliacao.Try(DALENSINOBASICO.Turma.Columns.Fk_Ano, 0)

                    ' Construcao da avaliacao

                    Dim item As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma
                    Dim existente As Boolean = False
                    ' The grouping code defaults to 0 for an unmapped class. When an entry with
                    ' that code already exists, it is reused, so classes grouped under one code
                    ' add their subjects to a single entry.
                    Dim codigoMisiAGAlterar = dicAgrupacoes.Try(avalID, 0)
                    Dim inscricaoTurmaAlterar = rTurmas.Find(Function(x) Obter_CodigoTurmaMISI(x) = codigoMisiAGAlterar)
                    If inscricaoTurmaAlterar IsNot Nothing Then
                        item = inscricaoTurmaAlterar
                        existente = True
                    End If
                    ' With nifBrirelin on, a class of the same year as the main class is
                    ' reported under the main class code. Its subjects go into the main class
                    ' entry when that entry already exists.
                    If SharedVars.nifBrirelin Then
                        ' For example, with main class 100 in year 7, a class 200 of year 7 that
                        ' maps to code 0 switches to code 100. Its subjects then go into the entry
                        ' for 100 if that entry is already in rTurmas.
                        If codigoMisiAGAlterar <> turmaPrincipalID Then
                            If avalAno = anoTurmaPrincipalID Then
                                codigoMisiAGAlterar = turmaPrincipalID

                                inscricaoTurmaAlterar = rTurmas.Find(Function(x) Obter_CodigoTurmaMISI(x) = codigoMisiAGAlterar)
                                If inscricaoTurmaAlterar IsNot Nothing Then
                                    item = inscricaoTurmaAlterar
                                    existente = True
                                Else
                                    item = New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma
                                    existente = False
                                End If
                            End If
                        End If

                    End If

                    ' id and pkTurma come from the resolved code, not from the class itself. A
                    ' reused entry is rewritten with the same code.
                    item.id = exportacaoService.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, codigoMisiAGAlterar, False, False, False)

                    item.pkTurma = codigoMisiAGAlterar

                    ' The semester setting is checked on the class being processed, not on the
                    ' entry it may have been merged into.
                    Dim usaSemestres = MomentosAvaliacaoHelper.VerificaConfiguracaoUsaSemestresByTurmaId(avalID)
                    If usaSemestres Then
                        Select Case momento
                            Case 3
                                item.tipoAval = "S1"
                            Case 4
                                item.tipoAval = "S2"
                        End Select
                    Else
                        Select Case momento
                            Case 2
                                item.tipoAval = "P1"
                            Case 3
                                item.tipoAval = "P2"
                            Case 4
                                item.tipoAval = "P3"
                        End Select
                    End If


                    ' The last class written into an entry decides principal. Merging a non-main
                    ' class into the main class entry therefore sets principal to False.
                    item.principal = avalID = turmaPrincipalID


                    ' Adicionar as avaliações correspondentes à turma que se está a tratar
                    For Each datRow As DataRow In arrAvaliacoesID
                        Dim llmID = datRow.Try(DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                        Dim codDiscMISI = datRow.Try(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI, 0)
                        ' Years 5, 6 and 7 clear the evaluation tag. Year 8 keeps only subjects
                        ' with codes 22306 or 46104, and its other subjects are skipped.
                        If IsIn(avalAno, 5, 6, 7) Then
                            item.tipoAval = ""
                        ElseIf avalAno = 8 And Not IsIn(codDiscMISI, 22306, 46104) Then
                            Continue For
                        End If

                        Dim aval As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                        aval.disciplina = codDiscMISI

                        ' Each subject yields up to three evaluations: periodic (aval), exam
                        ' (aval_Ex) and final (avalFin). All three share the subject code and
                        ' parameter.
                        Dim aval_Ex As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                        Dim avalFin As New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao

                        aval_Ex.disciplina = codDiscMISI

                        avalFin.disciplina = codDiscMISI

                        ' The grade column follows the moment. With semesters, moment 3 reads
                        ' Nota1P and moment 4 reads Nota3P. With periods, moments 2, 3 and 4 read
                        ' Nota1P, Nota2P and Nota3P. Other combinations leave classificacao unset.
                        If usaSemestres Then
                            Select Case momento
                                Case 3
                                    aval.classificacao = datRow.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota1P, "")
                                Case 4
                                    aval.classificacao = datRow.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota3P, "")
                            End Select
                        Else
                            Select Case momento
                                Case 2
                                    aval.classificacao = datRow.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota1P, "")
                                Case 3
                                    aval.classificacao = datRow.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota2P, "")
                                Case 4
                                    aval.classificacao = datRow.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota3P, "")
                            End Select
                        End If
                        ' Periodic absences are per subject line. The final evaluation uses the
                        ' total absences of the same line.
                        aval.fi = dicFaltasInjustificadas.Try(llmID, 0)
                        aval.fj = dicFaltasJustificadas.Try(llmID, 0)

                        avalFin.fi = dicFaltasInjusTotais.Try(llmID, 0)
                        avalFin.fj = dicFaltasJustiTotais.Try(llmID, 0)

                        aval.parametro = datRow.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")

                        aval_Ex.parametro = datRow.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                        avalFin.parametro = datRow.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")

                        ' A non-empty student-level parameter replaces the class subject parameter
                        ' on all three evaluations.
                        If datRow.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "") <> "" Then 'Parametro da FP ou Habilidade
                            aval.parametro = datRow.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                            aval_Ex.parametro = datRow.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                            avalFin.parametro = datRow.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                        End If

                        item.avalicoes.Add(aval)

                        ' For momento 4 the exam and final evaluations are added even without an
                        ' exam record. In that case they keep no classification, the exam keeps
                        ' unset absences, and the final keeps the total absences.
                        If momento = 4 Then
                            Dim classExame = dicClassificacoes.Try(llmID, Nothing)
                            If classExame IsNot Nothing Then
                                aval_Ex.fi = 0
                                aval_Ex.fj = 0
                                aval_Ex.classificacao = classExame.NotaExame

                                ' Only year 8 final evaluations have their absences cleared when
                                ' an exam record exists.
                                If avalAno = 8 Then
                                    avalFin.fi = 0
                                    avalFin.fj = 0
                                End If
                                avalFin.classificacao = classExame.NotaFinal
                            End If
                            item.avalicoesEx.Add(aval_Ex)
                            item.avalicoesFn.Add(avalFin)
                        End If
                    Next
                    ' A reused entry is already in rTurmas, so only new entries are appended.
                    If Not existente Then rTurmas.Add(item)
                Next
            End If

            ' The list can be empty, for example when every vocational class lacks an equivalence.
            ' The record is still added.
            aluno.rTurmas = rTurmas


            ' Computador
            aluno.pc = dRow.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.TemComputador, False)
            ' Internet
            aluno.net = dRow.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.TemInternet, False)
            ' SASE
            Dim tipoSubsidio = dRowIden.Try(DALIDENT.IdentAluno.Columns.SubsidioEntidade, 0)
            ' The subsidy number is sent as niss when the entity is 2 and as ncga when it is 3.
            ' Any other entity sends neither.
            If tipoSubsidio = 2 Then 'NISS
                aluno.niss = dRowIden.Try(DALIDENT.IdentAluno.Columns.SubsidioNumero)
            ElseIf tipoSubsidio = 3 Then 'NCGA
                aluno.ncga = dRowIden.Try(DALIDENT.IdentAluno.Columns.SubsidioNumero)
            End If

            ' ABI
            aluno.escalao = dRow.Try(DALENSINOBASICO.Matricula.Columns.EscalaoAbonoFamilia, 0)

            ' NIF
            aluno.nif = dRowIden.Try(DALIDENT.IdentAluno.Columns.NFiscal, 0)

            ' SNS
            Dim numBen As String = dRowIden.Try(DALIDENT.IdentAluno.Columns.N_Benef)

            ' The SNS number is sent only when the social service ID is 1 to 5 and the number is
            ' numeric with exactly 9 characters. Every other case sends the fixed value
            ' "999999999".
            If Lists.IsIn(dRowIden.Try(DALIDENT.IdentAluno.Columns.Id_Servico_Social, 0), 1, 2, 3, 4, 5) AndAlso IsNumeric(numBen) AndAlso numBen.Length = 9 Then
                aluno.sns = Strings.Left(numBen, 9)
            Else
                aluno.sns = "999999999" 'versao errada
            End If

            ' Copied straight from the identification row, with no default.
            aluno.numUnicoAluno = dRowIden.Try(DALIDENT.IdentAluno.Columns.NumUnicoMISI)

            lista.Add(aluno)
        Next

        ' Holds only rows that passed every skip rule above, in enrolment table order.
        Return lista
    End Function

End Class
