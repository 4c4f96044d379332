' Builds the home-schooling export records for the export year. It loads registrations that are
' flagged for export, not deleted and dated between 1 June of SharedVars.AnoExportar and
' SharedVars.DataExportacao. It then loads the student identity rows, the guardian rows and the
' lookup tables once, in bulk, before the loop. Each registration with a matching student row gets
' one AlunosExportacaoMomentoX, with personal, family, guardian and school data resolved from
' those in-memory lists. Only momento 4 also loads annotations, grades and exam marks to fill the
' situation and the per-class evaluations. Both SharedVars values must be set before the call.
Imports InovarDal.DALENSINOBASICO
Imports InovarDal.DALIDENT
Imports InovarDal.DALMISI
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports ExportacaoMISI.Niveis
Imports System.Linq
Imports InovarMais.Core

Partial Public Class Service1920

    ''' <summary>
    ''' Returns an empty list when no registration matches. Otherwise it returns one entry per
    ''' registration whose NumeroDeProcesso has an identity row, in query order. Two registrations
    ''' for the same student give two entries, and registrations with no identity row are left out.
    ''' </summary>
    Public Function GenerateInfoDomestico(momento As Integer) As List(Of MomentoXInfo1920.AlunosExportacaoMomentoX)
        ' Used only in momento 4, to build the MISI class code for each class the student has
        ' evaluations in.
        Dim ExportarmisiService As New InovarServices.GLOBAL_.ExportacaoMISIService()


        Dim anoLetivo = SharedVars.AnoExportar
        Dim dataExportacao = SharedVars.DataExportacao

        ' The window starts on 1 June of the export year and ends at the export date. For example,
        ' export year 2019 selects registrations dated from 1 June 2019 up to DataExportacao.
        Dim dataInicioExportar = New DateTime(anoLetivo, 6, 1)
        Dim res = New List(Of MomentoXInfo1920.AlunosExportacaoMomentoX)

        ' Keeps only rows of the export year with a nonzero ExportarParaMisi flag, a null
        ' DeletedOn and a DataInscricao inside the window.
        Dim ensinoDomestico = InovarDal.DALENSINOBASICO.DB.Select().
                                       From(RegistoDeEnsinoDomestico.Schema).
                                       Where(
                                           RegistoDeEnsinoDomestico.Columns.AnoLetivo).IsEqualTo(anoLetivo).And(
                                           RegistoDeEnsinoDomestico.Columns.ExportarParaMisi).IsNotEqualTo(0).And(
                                           RegistoDeEnsinoDomestico.Columns.DeletedOn).IsNull().And(
                                           RegistoDeEnsinoDomestico.Columns.DataInscricao).IsBetweenAnd(dataInicioExportar, dataExportacao
                                               ).ExecuteAsCollection(Of RegistoDeEnsinoDomesticoCollection)()
        ' Returning here stops the IN queries below from running with empty key lists.
        If ensinoDomestico.Count = 0 Then
            Return res
        End If

        ' The distinct process numbers are the link from registrations to identity rows, which are
        ' matched on NumeroProcesso.
        Dim numerosProcessoEnsinoDomestico = ensinoDomestico.Distinct(RegistoDeEnsinoDomestico.Columns.NumeroDeProcesso)


        ' Collects the identity primary keys of those students. They feed GetIdentificacoes and,
        ' in momento 4, the annotation, grade and exam loaders.
        Dim ids = InovarDal.DALIDENT.DB.Select(IdentAluno.Columns.Pk_IdentAluno).From(IdentAluno.Schema).Where(
            IdentAluno.Columns.NumeroProcesso).In(numerosProcessoEnsinoDomestico).ExecuteDataSet().Tables(0).Distinct(
                IdentAluno.Columns.Pk_IdentAluno)

        ' Guardian keys come from the registrations, not from the student rows, so the guardian
        ' exported is the one named on the registration.
        Dim pkEncarregados = ensinoDomestico.Distinct(
            RegistoDeEnsinoDomestico.Columns.Fk_EncarregadoDeEducacao)


        ' Loads the levels for the whole year at once. Each student's level is matched later by
        ' pkIdent.
        Dim NiveisDomestico = New Loader().GetAllNivelDomesticoIndividual1920(anoLetivo).ToList()

        Dim identificacoes = GetIdentificacoes(ids)
        Dim matriculas As New Dictionary(Of Integer, ClassificacaoExameEFinal)
        Dim averbamentos As New Dictionary(Of Integer, Integer)
        Dim Avaliacoes As DataTable
        ' Only momento 4 fills these. In other momentos the dictionaries stay empty and Avaliacoes
        ' is an empty table, which the loop never queries because it checks momento again.
        If momento = 4 Then   '3º periodo 
            averbamentos = GetAverbamentoDomestico(ids)
            Avaliacoes = GetAvaliacoesDomestico(ids)
            matriculas = GetNotasExameDomestico(ids)
        Else
            Avaliacoes = New DataTable()
        End If


        ' Each lookup key list gathers every foreign key that will be resolved against one table.
        ' The nationality list mixes birthplace and nationality of the student, father and mother,
        ' because all of them resolve against Nacionalidade_Misi. Repeated keys across the
        ' AddRange calls only repeat values inside the IN list.
        Dim listaPksCodigoPostal = identificacoes.Distinct(IdentAluno.Columns.Id_Codigo_Postal)

        Dim pksFreguesias = identificacoes.Distinct(
            IdentAluno.Columns.Id_Freguesia_Residencia)
        Dim pkNacionalidadesTodas = identificacoes.Distinct(
                                        IdentAluno.Columns.Id_NaturalidadePais).ToList()
        pkNacionalidadesTodas.AddRange(identificacoes.Distinct(IdentAluno.Columns.Id_Nacionalidade).ToList())
        pkNacionalidadesTodas.AddRange(identificacoes.Distinct(
            IdentAluno.Columns.Id_Naturalidade_Pai).ToList())
        pkNacionalidadesTodas.AddRange(identificacoes.Distinct(
            IdentAluno.Columns.Id_Nacionalidade_Pai).ToList())
        pkNacionalidadesTodas.AddRange(identificacoes.Distinct(
            IdentAluno.Columns.Id_Naturalidade_Mae).ToList())
        pkNacionalidadesTodas.AddRange(identificacoes.Distinct(
            IdentAluno.Columns.Id_Nacionalidade_Mae).ToList())
        ' Father and mother education levels share one list, which the guardian's training key
        ' joins later.
        Dim pkFormAcademica = identificacoes.Distinct(
            IdentAluno.Columns.Codigo_Nivel_Pai).ToList()
        pkFormAcademica.AddRange(identificacoes.Distinct(
            IdentAluno.Columns.Codigo_Nivel_Mae).ToList())
        Dim pkProfissao = identificacoes.Distinct(
            IdentAluno.Columns.Codigo_Socio_Pai).ToList()
        pkProfissao.AddRange(identificacoes.Distinct(
            IdentAluno.Columns.Codigo_Socio_Mae).ToList())
        Dim pkSitEmprego = identificacoes.Distinct(
            IdentAluno.Columns.Id_SituacaoEmp_Pai).ToList()
        pkSitEmprego.AddRange(identificacoes.Distinct(
            IdentAluno.Columns.Id_SituacaoEmp_Mae).ToList())

        ' The guardian rows are loaded before the lookup queries, so their keys can join the same
        ' lists. One query per lookup table then covers both students and guardians.
        Dim EEs = GetEEs(pkEncarregados)
        '*Ir buscar prof, sit emprego, formaçãoa acad do EE

        pkNacionalidadesTodas.AddRange(EEs.Distinct(EncarregadoEducacao.Columns.Fk_Naturalidade).ToList())
        pkNacionalidadesTodas.AddRange(EEs.Distinct(EncarregadoEducacao.Columns.Fk_Nacionalidade).ToList())
        ' The guardian's Fk_FormacaoProfissional is resolved against the academic training table,
        ' which matches how rEE.formacaoAcademica is filled in the loop.
        pkFormAcademica.AddRange(
            EEs.Distinct(EncarregadoEducacao.Columns.Fk_FormacaoProfissional).ToList())
        pkProfissao.AddRange(
            EEs.Distinct(EncarregadoEducacao.Columns.Fk_Profissao).ToList())
        pkSitEmprego.AddRange(
            EEs.Distinct(EncarregadoEducacao.Columns.Fk_SituacaoEmprego).ToList())
        pksFreguesias.AddRange(
            EEs.Distinct(EncarregadoEducacao.Columns.Fk_Freguesia).ToList())
        listaPksCodigoPostal.AddRange(EEs.Distinct(EncarregadoEducacao.Columns.Fk_CodigoPostal).ToList())

        ' Each lookup table is read once, limited to the collected keys. The per-student Get*
        ' calls below then search these lists in memory.
        Dim listaProfissoes = New Profissao_MisiCollection().Where(
            Profissao_Misi.Columns.Pk_ProfissaoMISI, SubSonic.Comparison.In, pkProfissao).Load().GetList()


        Dim listaNacionalidades = New Nacionalidade_MisiCollection().Where(
            Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In,
            pkNacionalidadesTodas).Load().GetList()
        Dim listaSituacaoEmprego = New SituacaoEmprego_MisiCollection().Where(
            SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In,
            pkSitEmprego).Load().GetList()
        Dim listaFormacaoAcademica = New FormacaoAcademica_MisiCollection().Where(
            FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.In,
            pkFormAcademica).Load().GetList()
        Dim listaDadosCP = New T_Codigos_PostaiCollection().Where(
            T_Codigos_Postai.Columns.Id, SubSonic.Comparison.In, listaPksCodigoPostal).Load().GetList()
        Dim listaFreguesias = New Freguesias_MisiCollection().Where(
            Freguesias_Misi.Columns.Pk_FreguesiasMISI, SubSonic.Comparison.In,
            pksFreguesias).Load().GetList()
        ' Kinship types are few, so the whole table is loaded without a filter.
        Dim ListaParentescoMISI = New Parentesco_MisiCollection().Load().GetList()

        ' The loop runs over every registration, not over distinct students.
        For Each ensinoDomesticoAluno In ensinoDomestico


            'create new instance of variables on each loop
            Dim dataRowAlunoPriv As DataRow()
            Dim pkAluno As Integer


            ' DataTable.Select with a filter string built from the process number. If several
            ' identity rows match, only the first is used.
            dataRowAlunoPriv = identificacoes.Select(
                IdentAluno.Columns.NumeroProcesso & " = " & ensinoDomesticoAluno.NumeroDeProcesso)


            ' A registration whose process number has no identity row produces no record.
            If dataRowAlunoPriv.Count() <> 0 Then
                Dim dataRowAluno = dataRowAlunoPriv.FirstOrDefault()
                ' pkAluno becomes 0 when the key column is null. Later lookups by 0 then find no
                ' level, annotation or evaluation.
                pkAluno = dataRowAluno.Try(IdentAluno.Columns.Pk_IdentAluno, 0)

                Dim aluno As New MomentoXInfo1920.AlunosExportacaoMomentoX()

                aluno.nome = dataRowAluno.Try(IdentAluno.Columns.Nome)
                ' For a BI, the number is kept and its check digit is computed. For a CC,
                ' DaControloCC returns a sequence whose first element is the check digit and whose
                ' last element is the number. Any other type keeps the raw document text with no
                ' check digit.
                aluno.tipoBi = dataRowAluno.Try(IdentAluno.Columns.Id_TipoDocIdent, 0)
                If aluno.tipoBi = TipoDocumento.bi Then
                    aluno.bi = dataRowAluno.Try(IdentAluno.Columns.OutroDocIdent)
                    aluno.digitoControlo = DaDigitoBI(aluno.bi)
                ElseIf aluno.tipoBi = TipoDocumento.cc Then
                    Dim aux = DaControloCC(dataRowAluno.Try(IdentAluno.Columns.OutroDocIdent))
                    aluno.digitoControlo = aux.First()
                    aluno.bi = aux.Last()
                Else
                    aluno.bi = dataRowAluno.Try(IdentAluno.Columns.OutroDocIdent)
                End If
                ' A missing birth date becomes 1 January 1900 before formatting, so the field is
                ' never empty.
                aluno.nascimento = dataRowAluno.Try(
                    Of DateTime)(IdentAluno.Columns.Nascimento, New DateTime(1900, 1, 1)).To_ddmmyyyy_ZeroPadded()
                aluno.sexo = dataRowAluno.Try(IdentAluno.Columns.Sexo)

                Dim pkNivelAuxDomestico = ensinoDomesticoAluno.Fk_NivelInscricao
                ' List.Find returns Nothing when no level has this student's key, leaving nivel
                ' unset. The same lookup is assigned again further down.
                aluno.nivel = NiveisDomestico.Find(
                    Function(f) f.pkIdent = pkAluno)

                aluno.rContacto.morada = dataRowAluno.Try(IdentAluno.Columns.Residencia)
                Dim pkCodigoPostal = dataRowAluno.Try(IdentAluno.Columns.Id_Codigo_Postal, 0)
                ' Resolved against the postal codes preloaded above. A key of 0 comes from a null
                ' column.
                aluno.rContacto.cp = GetFullCP(pkCodigoPostal, listaDadosCP)

                Dim pkFreguesiaAluno = dataRowAluno.Try(IdentAluno.Columns.Id_Freguesia_Residencia, 0)
                ' The tuple holds freguesia, concelho and distrito in that order, all taken from
                ' the preloaded parish list.
                Dim dadosLocal = GetDistritoConcelhoFreguesia(pkFreguesiaAluno, listaFreguesias)
                aluno.rContacto.freguesia = dadosLocal.Item1
                aluno.rContacto.concelho = dadosLocal.Item2
                aluno.rContacto.distrito = dadosLocal.Item3

                Dim pkNacionalidadeNaturalidade = dataRowAluno.Try(IdentAluno.Columns.Id_NaturalidadePais, 0)
                ' Birthplace and nationality both resolve against the same nationality list.
                aluno.naturalidade = GetNacionalidade(pkNacionalidadeNaturalidade, listaNacionalidades)

                Dim pkNacionalidade = dataRowAluno.Try(IdentAluno.Columns.Id_Nacionalidade, 0)
                aluno.nacionalidade = GetNacionalidade(pkNacionalidade, listaNacionalidades)

                ' Spaces are stripped and only a numeric value is kept, cut to its first 9
                ' characters. For example, "912 345 678" becomes 912345678. A non-numeric phone,
                ' or one starting with + or 00, leaves telefone unset.
                Dim telefoneAluno As String = dataRowAluno.Try(Of String)(IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim()
                ' Keeping at most 9 digits keeps CInt within Integer range: the largest value,
                ' 999999999, is below 2147483647.
                If IsNumeric(telefoneAluno) AndAlso Not telefoneAluno.StartsWith("+") AndAlso Not telefoneAluno.StartsWith("00") Then
                    aluno.rContacto.telefone = CInt(Left(telefoneAluno, 9))

                End If
                aluno.rContacto.email = dataRowAluno.Try(IdentAluno.Columns.Email)

                'Dados do pai
                Dim pkNacionalidadeNaturalidadePai = dataRowAluno.Try(IdentAluno.Columns.Id_Naturalidade_Pai, 0)
                ' The father's fields follow one pattern: the key defaults to 0 when null and is
                ' resolved against the matching preloaded list.
                aluno.rPai.naturalidade = GetNacionalidade(pkNacionalidadeNaturalidadePai, listaNacionalidades)

                Dim pkNacionalidadePai = dataRowAluno.Try(IdentAluno.Columns.Id_Nacionalidade_Pai, 0)
                aluno.rPai.nacionalidade = GetNacionalidade(pkNacionalidadePai, listaNacionalidades)

                Dim pkFormAcademicaPai = dataRowAluno.Try(IdentAluno.Columns.Codigo_Nivel_Pai, 0)
                aluno.rPai.formacaoAcademica = GetFormacaoAcademica(pkFormAcademicaPai, listaFormacaoAcademica)

                Dim pkProfissaoPai = dataRowAluno.Try(IdentAluno.Columns.Codigo_Socio_Pai, 0)
                aluno.rPai.profissao = GetProfissao(pkProfissaoPai, listaProfissoes)

                Dim pkSitEmpregoPai = dataRowAluno.Try(IdentAluno.Columns.Id_SituacaoEmp_Pai, 0)
                aluno.rPai.sitEmprego = GetSituacaoEmprego(pkSitEmpregoPai, listaSituacaoEmprego)
                ' A null deceased flag is exported as False. The same holds for the mother below.
                aluno.rPai.falecido = dataRowAluno.Try(Of Boolean)(IdentAluno.Columns.Falecido_Pai, False)

                Dim pkNacionalidadeNaturalidadeMae = dataRowAluno.Try(IdentAluno.Columns.Id_Naturalidade_Mae, 0)
                ' The mother's fields mirror the father's, using the _Mae columns.
                aluno.rMae.naturalidade = GetNacionalidade(pkNacionalidadeNaturalidadeMae, listaNacionalidades)

                Dim pkNacionalidadeMae = dataRowAluno.Try(IdentAluno.Columns.Id_Nacionalidade_Mae, 0)
                aluno.rMae.nacionalidade = GetNacionalidade(pkNacionalidadeMae, listaNacionalidades)

                Dim pkFormAcademicaMae = dataRowAluno.Try(IdentAluno.Columns.Codigo_Nivel_Mae, 0)
                aluno.rMae.formacaoAcademica = GetFormacaoAcademica(pkFormAcademicaMae, listaFormacaoAcademica)

                Dim pkProfissaoMae = dataRowAluno.Try(IdentAluno.Columns.Codigo_Socio_Mae, 0)
                aluno.rMae.profissao = GetProfissao(pkProfissaoMae, listaProfissoes)

                Dim pkSitEmpregoMae = dataRowAluno.Try(IdentAluno.Columns.Id_SituacaoEmp_Mae, 0)
                aluno.rMae.sitEmprego = GetSituacaoEmprego(pkSitEmpregoMae, listaSituacaoEmprego)
                aluno.rMae.falecido = dataRowAluno.Try(Of Boolean)(IdentAluno.Columns.Falecido_Mae, False)


                'Dados do EE
                Dim dataRowEE = EEs.Select(
                    EncarregadoEducacao.Columns.Pk_EncarregadoEducacao & " = " &
                    ensinoDomesticoAluno.Fk_EncarregadoDeEducacao).FirstOrDefault()

                If dataRowEE IsNot Nothing Then
                    Dim tppParentesco = dataRowEE.Try(EncarregadoEducacao.Columns.Tipo, 0)
                    ' The guardian's Tipo code is mapped to the exported kinship through the full
                    ' kinship list.
                    aluno.rEE.parentesco = GetParentesco(tppParentesco, ListaParentescoMISI)

                    Dim pkNacionalidadeNaturalidadeEE = dataRowEE.Try(EncarregadoEducacao.Columns.Fk_Naturalidade, 0)
                    aluno.rEE.naturalidade = GetNacionalidade(pkNacionalidadeNaturalidadeEE, listaNacionalidades)

                    Dim pkNacionalidadeEE = dataRowEE.Try(EncarregadoEducacao.Columns.Fk_Nacionalidade, 0)
                    aluno.rEE.nacionalidade = GetNacionalidade(pkNacionalidadeEE, listaNacionalidades)

                    Dim pkFormAcademicaEE = dataRowEE.Try(EncarregadoEducacao.Columns.Fk_FormacaoProfissional, 0)
                    aluno.rEE.formacaoAcademica = GetFormacaoAcademica(pkFormAcademicaEE, listaFormacaoAcademica)

                    Dim pkProfissaoEE = dataRowEE.Try(EncarregadoEducacao.Columns.Fk_Profissao, 0)
                    aluno.rEE.profissao = GetProfissao(pkProfissaoEE, listaProfissoes)

                    Dim pkSitEmpregoEE = dataRowEE.Try(EncarregadoEducacao.Columns.Fk_SituacaoEmprego, 0)
                    aluno.rEE.sitEmprego = GetSituacaoEmprego(pkSitEmpregoEE, listaSituacaoEmprego)

                    aluno.rEE.nome = dataRowEE.Try(EncarregadoEducacao.Columns.Nome)

                    aluno.rEE.tipoBI = dataRowEE.Try(EncarregadoEducacao.Columns.IdTipoDoc, 0)
                    ' The guardian branch tests the literal type codes 1 and 5 where the student
                    ' branch uses TipoDocumento. Its CC branch unpacks DaControloCC the same way:
                    ' check digit first, number last.
                    If aluno.rEE.tipoBI = 1 Then
                        aluno.rEE.BI = dataRowEE.Try(EncarregadoEducacao.Columns.DocIdent)
                        aluno.rEE.digitoControloBI = DaDigitoBI(aluno.rEE.BI)
                    ElseIf aluno.rEE.tipoBI = 5 Then
                        Dim aux = DaControloCC(dataRowEE.Try(EncarregadoEducacao.Columns.DocIdent))
                        aluno.rEE.digitoControloBI = aux.First()
                        aluno.rEE.BI = aux.Last()
                    Else
                        aluno.rEE.BI = dataRowEE.Try(EncarregadoEducacao.Columns.DocIdent)
                    End If

                    ' As for the student, a missing birth date becomes 1 January 1900.
                    aluno.rEE.dataNascimento = dataRowEE.Try(
                        Of DateTime)(EncarregadoEducacao.Columns.DataNascimento,
                                     New DateTime(1900, 1, 1)).To_ddmmyyyy_ZeroPadded()
                    aluno.rEE.sexo = dataRowEE.Try(EncarregadoEducacao.Columns.Sexo)
                    aluno.rEE.nif = dataRowEE.Try(EncarregadoEducacao.Columns.Nif)
                    aluno.rEE.morada = dataRowEE.Try(EncarregadoEducacao.Columns.Residencia)
                    Dim pkCodigoPostalEE = dataRowEE.Try(EncarregadoEducacao.Columns.Fk_CodigoPostal, 0)
                    ' The guardian's postal code and parish codes resolve against the same lists
                    ' as the student's, which were extended with the guardian keys above.
                    aluno.rEE.cpCompleto = GetFullCP(pkCodigoPostalEE, listaDadosCP)

                    Dim pkFreguesiaEE = dataRowEE.Try(EncarregadoEducacao.Columns.Fk_Freguesia, 0)
                    Dim dadosLocalEE = GetDistritoConcelhoFreguesia(pkFreguesiaEE, listaFreguesias)
                    aluno.rEE.codFreguesia = dadosLocalEE.Item1
                    aluno.rEE.codConcelho = dadosLocalEE.Item2
                    aluno.rEE.codDistrito = dadosLocalEE.Item3

                    aluno.rEE.telefone = dataRowEE.Try(EncarregadoEducacao.Columns.Telefone)
                    aluno.rEE.email = dataRowEE.Try(EncarregadoEducacao.Columns.Email)
                End If

                ' The match count is fixed at 1 for every home-schooling record.
                aluno.numeroMatriculas = 1 'ñ existe no ph  rExa.numeroMatriculas 
                aluno.nivel = NiveisDomestico.Find(
                    Function(f) f.pkIdent = pkAluno)

                ' The situation date starts as the registration date. Momento 4 replaces it with
                ' the export date.
                aluno.dataSituacao = ensinoDomesticoAluno.DataInscricao

                If momento = 4 Then
                    ' In momento 4, a student with no annotation entry gets situation 10. Other
                    ' momentos always export situation 1.
                    aluno.situacaoAtual = averbamentos.Try(pkAluno, 10)
                    aluno.dataSituacao = dataExportacao
                Else
                    aluno.situacaoAtual = 1
                End If

                ' Only the school code comes from the registration. The flags that follow are
                ' fixed values for every home-schooling record.
                aluno.codEscola = ensinoDomesticoAluno.CodigoEscola 'rExa.codEscola
                aluno.tabalhadorEstudante = False 'rExa.tabalhadorEstudante
                aluno.ne = False 'rExa.ne
                aluno.reduzTurma = 2 'rExa.reduzTurma
                aluno.ca = False 'rExa.ca
                aluno.cei = False 'rExa.Uauc

                Dim pkAse = ensinoDomesticoAluno.Ase
                ' The SASE value comes from the registration's Ase key, mapped through
                ' GetIDEscalao for the export year.
                aluno.beneficiarioSASE = GetIDEscalao(SharedVars.AnoExportar, pkAse) 'rExa.aseBeneficiario
                aluno.aec = False 'Utilizado pela MISI 20-21

                ''RECOLHER TURMAS DOMESTICO
                If momento = 4 Then
                    ' Avaliacoes has one row per discipline line, each carrying its class key. The
                    ' rows are grouped here by Pk_Turma into one InscricaoTurma per class. When
                    ' the student has no rows, rTurmas is left as constructed.
                    Dim turmas As New List(Of MomentoXInfo1920.AlunosExportacaoMomentoX.InscricaoTurma)
                    Dim pkTurmasDoAluno = Avaliacoes.Select(
                        Matricula.Columns.Fk_Aluno & " = " & pkAluno)
                    If pkTurmasDoAluno.Length > 0 Then
                        ' The main-class key is read from the first row only. It is 0 when the
                        ' column is null, in which case no class is marked principal.
                        Dim pkTurmaPrincipal = pkTurmasDoAluno(0).Try(Of Integer)("TurmaPrincipal", 0)
                        Dim pkTurmas = pkTurmasDoAluno.Distinct(Turma.Columns.Pk_Turma)

                        For Each pkTurma In pkTurmas
                            ' Every key in pkTurmas came from these same rows, so turma_sql always
                            ' has at least one row and First() has something to return.
                            Dim turma_sql = pkTurmasDoAluno.Where(Function(u) u.Try(Of Integer)(Turma.Columns.Pk_Turma, 0) =
                                                                  pkTurma)
                            Dim pkTurmaBD = turma_sql.First().Try(Of Integer)(Turma.Columns.Pk_Turma, 0)
                            Dim designacao = turma_sql.First().Try(Of String)(Turma.Columns.Designacao, "")
                            Dim ano = turma_sql.First().Try(Of Integer)(Turma.Columns.Fk_Ano, 0)

                            Dim turmaInscricao = New MomentoXInfo1920.AlunosExportacaoMomentoX.InscricaoTurma()
                            ' The class id is built by ExportacaoMISIService from the year and the
                            ' class key, with all three flags False.
                            turmaInscricao.id = ExportarmisiService.ConstroiCodigoTurmaParaMISI(anoLetivo, pkTurmaBD, False, False, False)
                            turmaInscricao.pkTurma = pkTurmaBD
                            ' Starts as "P3". For years 5, 6 and 7 it is cleared and no
                            ' evaluations are added, so those classes are exported with empty
                            ' evaluation lists.
                            turmaInscricao.tipoAval = "P3"
                            turmaInscricao.principal = (pkTurmaBD = pkTurmaPrincipal)


                            For Each disciplina In turma_sql
                                Dim pkLinhaMatricula = disciplina.Try(Of Integer)(LinhaMatricula.Columns.Pk_LinhaMatricula,
                                                                                  0)
                                Dim pkDisciplina = disciplina.Try(Of Integer)(DisciplinaTurmaMISI.Columns.CodigoMISI, 0)
                                If IsIn(ano, 5, 6, 7) Then
                                    turmaInscricao.tipoAval = ""
                                Else
                                    ' In year 8, only the two listed discipline codes are
                                    ' exported. Other disciplines of that class are skipped.
                                    If ano = 8 And Not IsIn(pkDisciplina, 22306, 46104) Then
                                        Continue For
                                    End If

                                    Dim avaliacao As New MomentoXInfo1920.AlunosExportacaoMomentoX.InscricaoTurma.
                                                       avaliacao
                                    avaliacao.disciplina = pkDisciplina
                                    Dim exame As New MomentoXInfo1920.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao()
                                    Dim final As New MomentoXInfo1920.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao()
                                    exame.disciplina = pkDisciplina
                                    final.disciplina = pkDisciplina

                                    ' This block runs only when momento is 4, so the Nota3P column
                                    ' is the one read here.
                                    Select Case (momento)
                                        Case 2
                                            avaliacao.classificacao = disciplina.Try(Of String)(
                                                LinhaMatriculaNota.Columns.Nota1P, "")
                                        Case 3
                                            avaliacao.classificacao = disciplina.Try(Of String)(
                                                LinhaMatriculaNota.Columns.Nota2P, "")
                                        Case 4
                                            avaliacao.classificacao = disciplina.Try(Of String)(
                                                LinhaMatriculaNota.Columns.Nota3P, "")
                                    End Select
                                    ' The parameter defaults to the class discipline's MISI
                                    ' parameter. A non-empty student-specific parameter replaces
                                    ' it in all three evaluations.
                                    avaliacao.parametro = disciplina.Try(Of String)(
                                        DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                                    exame.parametro = disciplina.Try(Of String)(
                                        DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                                    final.parametro = disciplina.Try(Of String)(
                                        DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")

                                    If disciplina.Try(
                                        Of
                                        String)(DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "") <> "" Then
                                        avaliacao.parametro = disciplina.Try(
                                            Of String)(DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                        exame.parametro = disciplina.Try(
                                            Of String)(DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                        final.parametro = disciplina.Try(
                                            Of String)(DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                    End If



                                    ' Each kept discipline adds exactly one entry to each of the
                                    ' three lists, so the same index refers to the same discipline
                                    ' in all of them.
                                    turmaInscricao.avalicoes.Add(avaliacao)

                                    ' Exam and final marks are keyed by the enrolment line.
                                    ' Without an entry, exame and final carry only the discipline
                                    ' and the parameter.
                                    Dim classificacao = matriculas.Try(pkLinhaMatricula, Nothing)
                                    If classificacao IsNot Nothing Then
                                        exame.classificacao = classificacao.NotaExame
                                        final.classificacao = classificacao.NotaFinal
                                    End If

                                    turmaInscricao.avalicoesEx.Add(exame)
                                    turmaInscricao.avalicoesFn.Add(final)
                                End If

                            Next

                            turmas.Add(turmaInscricao)
                        Next
                        aluno.rTurmas = turmas
                    End If
                Else
                    aluno.rTurmas = Nothing
                End If

                aluno.pc = False 'Utilizado pela MISI 20-21
                aluno.net = False 'Utilizado pela MISI 20-21
                Dim entidade = dataRowAluno.Try(IdentAluno.Columns.SubsidioEntidade, 0)
                ' Entity code 2 fills niss and code 3 fills ncga from the same subsidy number. Any
                ' other code leaves both unset.
                If entidade = 2 Then
                    aluno.niss = dataRowAluno.Try(IdentAluno.Columns.SubsidioNumero)
                ElseIf entidade = 3 Then
                    aluno.ncga = dataRowAluno.Try(IdentAluno.Columns.SubsidioNumero)
                End If
                ' The NIF defaults to 0 when null. escalao is always 0 here.
                aluno.nif = dataRowAluno.Try(IdentAluno.Columns.NFiscal, 0)
                aluno.escalao = 0 'Não está no iNOVAR
                ' idAluno is the identity key, while nProcesso comes from the registration. Both
                ' identify the same student because the identity row was matched on that process
                ' number.
                aluno.idAluno = pkAluno
                aluno.nProcesso = ensinoDomesticoAluno.NumeroDeProcesso

                res.Add(aluno)
            End If
        Next ' End for each aluno


        ' When no registration had a matching identity row, the list is empty.
        Return res
    End Function


End Class
