' Builds the list of home-schooling (RegistoDeEnsinoDomestico) student records that
' GenerateInfoDomestico returns for one export moment of the year in SharedVars.AnoExportar. Data
' flows in stages: the registrations are queried first, then the matching IdentAluno rows and
' guardian rows are fetched, then each reference table is loaded once with an IN filter over every
' id the students and guardians use, and finally one AlunosExportacaoMomentoX is filled per
' registration from those in-memory tables. Only at Momento_4 are the annotation, grade and exam
' tables loaded and class enrolments with evaluations built. SharedVars must be set before the
' call because both the query window and the situation date come from it.
Imports InovarDal
Imports InovarDal.DALENSINOBASICO
Imports InovarDal.DALIDENT
Imports InovarDal.DALMISI
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarServices.GLOBAL_
Imports SubSonic

Partial Public Class Service2324

    ''' <summary>
    ''' Returns one record per matching registration whose process number resolves to a student;
    ''' registrations without an IdentAluno row are skipped silently, so the count can be lower than
    ''' the registration count.
    ''' </summary>
    Function GenerateInfoDomestico(momento As Integer) As List(Of MomentoXInfo2122.AlunosExportacaoMomentoX)
        ' Used only inside the Momento_4 branch, to build the class code written to each
        ' InscricaoTurma.
        Dim ExportacaoService As New ExportacaoMISIService
        Dim AnoExportar = SharedVars.AnoExportar
        ' DataExportacao is the upper bound of the enrolment window: a registration is taken only
        ' when its DataInscricao lies between 1 June of AnoExportar and this date. At Momento_4 it
        ' also replaces the registration date as dataSituacao.
        Dim DataExportacao = SharedVars.DataExportacao

        '20/06/2023 alterei para ano a 31 de maio do ano letivo, pois a data de 30/06/2023 esta a mudar com mudança
        Dim periodo_inicio = New Date(AnoExportar, 6, 1)

        ' The accumulated result; returned empty, before any other query, when no registration
        ' passes the filter.
        Dim res = New List(Of MomentoXInfo2122.AlunosExportacaoMomentoX)

        ' Recolher lista de Ensino Domestico Inscritos/Matriculados(ativo) para o ano letivo em questão
        '---a data dos ensinos domestico não podem ser mexidas!!!inscritos/matriculads------dos anos anteriores
        Dim RegistosEnsinoDomestico = DALENSINOBASICO.DB.Select() _
            .From(RegistoDeEnsinoDomestico.Schema) _
            .Where(RegistoDeEnsinoDomestico.Columns.AnoLetivo).IsEqualTo(AnoExportar) _
            .And(RegistoDeEnsinoDomestico.Columns.ExportarParaMisi).IsNotEqualTo(0) _
            .And(RegistoDeEnsinoDomestico.Columns.DeletedOn).IsNull _
            .And(RegistoDeEnsinoDomestico.Columns.DataInscricao).IsBetweenAnd(periodo_inicio, DataExportacao) _
            .ExecuteAsCollection(Of RegistoDeEnsinoDomesticoCollection)

        ' Early exit keeps the IN queries below from running with an empty id list.
        If RegistosEnsinoDomestico.Count = 0 Then Return res

        'Vamos assumir que o EE é o Mesmo porque não existe definicao de outra
        Dim NumeroDeProcessos = RegistosEnsinoDomestico.Distinct(RegistoDeEnsinoDomestico.Columns.NumeroDeProcesso)
        ' Primary keys of every student whose NumeroProcesso appears among the registrations; this
        ' single list feeds the identity, annotation, grade and exam loaders.
        Dim PesquisaIdentAluno = DALIDENT.DB.Select(IdentAluno.Columns.Pk_IdentAluno) _
                                  .From(IdentAluno.Schema) _
                                  .Where(IdentAluno.Columns.NumeroProcesso).In(NumeroDeProcessos) _
                                  .ExecuteDataSet().Tables(0).Distinct(IdentAluno.Columns.Pk_IdentAluno)


        ' Guardian ids come from the registration rows, not from the student rows, so the guardian
        ' written for a student is the one linked to that registration.
        Dim EE As IEnumerable(Of Integer) = RegistosEnsinoDomestico.Distinct(RegistoDeEnsinoDomestico.Columns.Fk_EncarregadoDeEducacao)

        ' Levels for all home-schooled students of the year, loaded once and searched in memory by
        ' pkIdent for each student.
        Dim rNiveis = New ExportacaoMISI.Niveis.Loader().GetAllNivelDomesticoIndividual1920(AnoExportar).ToList

        ' DataTable of student identity rows, later filtered per registration with a
        ' DataTable.Select expression on NumeroProcesso.
        Dim Identificacoes = GetIdentificacoes(PesquisaIdentAluno)
        '==============================================================================

        Dim NotasExame = New Dictionary(Of Integer, ClassificacaoExameEFinal)
        ' Keyed by student pk; read only at Momento_4, where a missing key yields
        ' EMiSiSituacao.SemResultado.
        Dim Averbamentos = New Dictionary(Of Integer, Integer)
        ' Grade rows with class, discipline and per-student parameter columns; at other moments an
        ' empty table is used.
        Dim Avaliacoes As DataTable

        ' Averbamentos, Avaliacoes and NotasExame are filled only here, so every later read of
        ' them that needs data sits inside a Momento_4 test as well.
        If momento = EMomentos.Momento_4 Then ' ** VERIFICAR EXAME NACIONAL E/OU FINAL
            Averbamentos = GetAverbamentoDomestico(PesquisaIdentAluno)
            Avaliacoes = GetAvaliacoesDomestico(PesquisaIdentAluno)
            NotasExame = GetNotasExameDomestico(PesquisaIdentAluno)
        Else
            ' An empty table rather than Nothing, so Avaliacoes is always assigned.
            Avaliacoes = New DataTable
        End If

        ' Each distinct id gathered here becomes part of an IN filter below, so every reference
        ' table is read once for all students instead of once per student.
        Dim CPs = Identificacoes.Distinct(IdentAluno.Columns.Id_Codigo_Postal) ' Códigos postais
        Dim Freguesias = Identificacoes.Distinct(IdentAluno.Columns.Id_Freguesia_Residencia) ' Freguesia (Residência)
        ' Country ids from the student, father and mother columns share one list because all of
        ' them resolve against Nacionalidade_Misi.
        Dim nacionalidade_natu = Identificacoes.Distinct(IdentAluno.Columns.Id_NaturalidadePais).ToList
        nacionalidade_natu.AddRange(Identificacoes.Distinct(IdentAluno.Columns.Id_Nacionalidade).ToList)
        nacionalidade_natu.AddRange(Identificacoes.Distinct(IdentAluno.Columns.Id_Naturalidade_Pai).ToList)
        nacionalidade_natu.AddRange(Identificacoes.Distinct(IdentAluno.Columns.Id_Nacionalidade_Pai).ToList)
        nacionalidade_natu.AddRange(Identificacoes.Distinct(IdentAluno.Columns.Id_Naturalidade_Mae).ToList)
        nacionalidade_natu.AddRange(Identificacoes.Distinct(IdentAluno.Columns.Id_Nacionalidade_Mae).ToList)
        ' Father and mother academic-level codes both resolve against FormacaoAcademica_Misi, so
        ' they share a list.
        Dim NvlProfissional = Identificacoes.Distinct(IdentAluno.Columns.Codigo_Nivel_Pai).ToList
        NvlProfissional.AddRange(Identificacoes.Distinct(IdentAluno.Columns.Codigo_Nivel_Mae).ToList)
        ' Father and mother socio-professional codes feed the Profissao_Misi filter.
        Dim Profissao = Identificacoes.Distinct(IdentAluno.Columns.Codigo_Socio_Pai).ToList
        Profissao.AddRange(Identificacoes.Distinct(IdentAluno.Columns.Codigo_Socio_Mae).ToList)

        ' Father and mother employment-situation ids feed the SituacaoEmprego_Misi filter.
        Dim SitEmprego = Identificacoes.Distinct(IdentAluno.Columns.Id_SituacaoEmp_Pai).ToList
        SitEmprego.AddRange(Identificacoes.Distinct(IdentAluno.Columns.Id_SituacaoEmp_Mae).ToList)

        ' Guardian rows for the ids above; their reference ids are appended to the same lists so
        ' the tables loaded next also cover guardians.
        Dim EEs = GetEEs(EE)
        nacionalidade_natu.AddRange(EEs.Distinct(EncarregadoEducacao.Columns.Fk_Naturalidade).ToList)
        nacionalidade_natu.AddRange(EEs.Distinct(EncarregadoEducacao.Columns.Fk_Nacionalidade).ToList)
        NvlProfissional.AddRange(EEs.Distinct(EncarregadoEducacao.Columns.Fk_FormacaoProfissional).ToList)
        Profissao.AddRange(EEs.Distinct(EncarregadoEducacao.Columns.Fk_Profissao).ToList)
        SitEmprego.AddRange(EEs.Distinct(EncarregadoEducacao.Columns.Fk_SituacaoEmprego).ToList)
        Freguesias.AddRange(EEs.Distinct(EncarregadoEducacao.Columns.Fk_Freguesia).ToList)
        ' Duplicates between student and guardian ids may remain in these lists; they only repeat
        ' values inside an IN filter.
        CPs.AddRange(EEs.Distinct(EncarregadoEducacao.Columns.Fk_CodigoPostal).ToList)

        ' carrega a información necessária
        Dim Profissao_Misi = New Profissao_MisiCollection().Where(DALMISI.Profissao_Misi.Columns.Pk_ProfissaoMISI, Comparison.In, Profissao).Load.GetList()
        ' Every Get* lookup below searches these preloaded lists, so an id left out of the lists
        ' above cannot be resolved in the loop.
        Dim Nacionalidade_Misi = New Nacionalidade_MisiCollection().Where(DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, Comparison.In, nacionalidade_natu).Load.GetList()
        Dim SituacaoEmprego_Misi = New SituacaoEmprego_MisiCollection().Where(DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, Comparison.In, SitEmprego).Load.GetList()
        Dim FormacaoAcademica_Misi = New FormacaoAcademica_MisiCollection().Where(DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, Comparison.In, NvlProfissional).Load.GetList()
        ' Postal code rows looked up by Id through GetFullCP for both the student and the guardian
        ' address.
        Dim T_Codigos_Postai = New T_Codigos_PostaiCollection().Where(DALMISI.T_Codigos_Postai.Columns.Id, Comparison.In, CPs).Load().GetList()
        ' Parish rows from which GetDistritoConcelhoFreguesia returns parish, municipality and
        ' district as a three-item tuple.
        Dim Freguesia_Misi = New Freguesias_MisiCollection().Where(Freguesias_Misi.Columns.Pk_FreguesiasMISI, Comparison.In, Freguesias).Load.GetList
        ' Loaded without a filter, because relationship types are read from the guardian rows only
        ' inside the loop.
        Dim Parentesco_Misi = New Parentesco_MisiCollection().Load.GetList

        ' Alunos do ensino doméstico
        For Each pk In RegistosEnsinoDomestico

            ' Localiza no datatable principal de alunos do 2º ano que a informação do aluno
            Dim arrS = Identificacoes.Select(IdentAluno.Columns.NumeroProcesso & " = " & pk.NumeroDeProcesso)
            ' A registration whose process number has no identity row produces no record at all.
            If arrS.Count = 0 Then Continue For ' not found
            ' Only the first matching identity row is used when several share the same process
            ' number.
            Dim ds = arrS.FirstOrDefault

            ' Student pk, defaulting to 0; it keys the level, annotation, grade and exam lookups
            ' below.
            Dim pkAluno = ds.Try(IdentAluno.Columns.Pk_IdentAluno, 0)
            Dim ItemLista = New MomentoXInfo2122.AlunosExportacaoMomentoX
            ItemLista.nome = ds.Try(IdentAluno.Columns.Nome)
            ' Document type id, defaulting to 0, which then takes the plain-document branch below.
            ItemLista.tipoBi = ds.Try(IdentAluno.Columns.Id_TipoDocIdent, 0)

            ' CCE is mapped to outro before the branch, so a CCE document never gets a check digit
            ' computed.
            If ItemLista.tipoBi = TipoDocumento.CCE Then
                ItemLista.tipoBi = TipoDocumento.outro
            End If

            ' For bi the check digit is derived from the stored number; for cc, DaControloCC
            ' returns a sequence whose first element is the check digit and whose last element is
            ' the document number.
            If ItemLista.tipoBi = TipoDocumento.bi Then
                ItemLista.bi = ds.Try(IdentAluno.Columns.OutroDocIdent)
                ItemLista.digitoControlo = DaDigitoBI(ItemLista.bi)
            ElseIf ItemLista.tipoBi = TipoDocumento.cc Then
                Dim cc = DaControloCC(ds.Try(IdentAluno.Columns.OutroDocIdent))
                ItemLista.digitoControlo = cc.First
                ItemLista.bi = cc.Last
            Else
                ItemLista.bi = ds.Try(IdentAluno.Columns.OutroDocIdent)
            End If

            ' A missing birth date falls back to 1 January 1900; the date is written as
            ' zero-padded day-month-year text and converted back with CDate, which parses it using
            ' the current culture.
            ItemLista.nascimento = CDate(ds.Try(Of Date)(IdentAluno.Columns.Nascimento, New Date(1900, 1, 1)).To_ddmmyyyy_ZeroPadded())
            ItemLista.sexo = ds.Try(IdentAluno.Columns.Sexo)
            ' Nothing is assigned when no level has this student's pk.
            ItemLista.nivel = rNiveis.Find(Function(t) t.pkIdent = pkAluno)

            ' Centralizar os dados do aluno
            ItemLista.rContacto.morada = ds.Try(IdentAluno.Columns.Residencia)
            Dim cp = ds.Try(IdentAluno.Columns.Id_Codigo_Postal, 0)
            ' An id of 0 or one missing from the preloaded postal codes is passed to GetFullCP
            ' unchanged.
            ItemLista.rContacto.cp = GetFullCP(cp, T_Codigos_Postai)

            Dim idFreguesiaResidencia = ds.Try(IdentAluno.Columns.Id_Freguesia_Residencia, 0)
            ' Item1 is the parish, Item2 the municipality and Item3 the district, in that order.
            Dim dcf = GetDistritoConcelhoFreguesia(idFreguesiaResidencia, Freguesia_Misi)

            ItemLista.rContacto.freguesia = dcf.Item1
            ItemLista.rContacto.concelho = dcf.Item2
            ItemLista.rContacto.distrito = dcf.Item3

            Dim Fk_NaturalidadePais = ds.Try(IdentAluno.Columns.Id_NaturalidadePais, 0)
            ' Birthplace and nationality both resolve against the same preloaded country list.
            ItemLista.naturalidade = GetNacionalidade(Fk_NaturalidadePais, Nacionalidade_Misi)

            Dim id_nac As Integer = ds.Try(IdentAluno.Columns.Id_Nacionalidade, 0)
            ItemLista.nacionalidade = GetNacionalidade(id_nac, Nacionalidade_Misi)
            ' Spaces are removed and the text must pass IsNumeric before conversion; the first
            ' nine characters are then converted, so "912 345 678" becomes 912345678. A phone that
            ' fails the test leaves telefone unset.
            If IsNumeric(ds.Try(Of String)(IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim) Then
                ItemLista.rContacto.telefone = CInt(Left(ds.Try(Of String)(IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim, 9))
            End If
            ItemLista.rContacto.email = ds.Try(IdentAluno.Columns.Email) ' Não é verificado no proprio MISI

            ' NaturaIdade Pai
            Dim NaturalidadePai As Integer = ds.Try(IdentAluno.Columns.Id_Naturalidade_Pai, 0)
            ' Father fields each use the matching column with 0 as default, then resolve it
            ' against the preloaded reference lists.
            ItemLista.rPai.naturalidade = GetNacionalidade(NaturalidadePai, Nacionalidade_Misi)
            Dim NacionalidadePai As Integer = ds.Try(IdentAluno.Columns.Id_Nacionalidade_Pai, 0)
            ItemLista.rPai.nacionalidade = GetNacionalidade(NacionalidadePai, Nacionalidade_Misi)

            Dim pNvlProf As Integer = ds.Try(IdentAluno.Columns.Codigo_Nivel_Pai, 0)
            ItemLista.rPai.formacaoAcademica = GetFormacaoAcademica(pNvlProf, FormacaoAcademica_Misi)

            Dim pSocProf As Integer = ds.Try(IdentAluno.Columns.Codigo_Socio_Pai, 0)
            ItemLista.rPai.profissao = GetProfissao(pSocProf, Profissao_Misi)

            Dim pSitEmp As Integer = ds.Try(IdentAluno.Columns.Id_SituacaoEmp_Pai, 0)
            ItemLista.rPai.sitEmprego = GetSituacaoEmprego(pSitEmp, SituacaoEmprego_Misi)

            ' A null deceased flag is written as False.
            ItemLista.rPai.falecido = ds.Try(IdentAluno.Columns.Falecido_Pai, False)

            ' NaturaIdade Mãe
            Dim NaturalidadeMae As Integer = ds.Try(IdentAluno.Columns.Id_Naturalidade_Mae, 0)
            ' Mother fields mirror the father block above, reading the _Mae columns instead.
            ItemLista.rMae.naturalidade = GetNacionalidade(NaturalidadeMae, Nacionalidade_Misi)
            Dim NacionalidadeMae As Integer = ds.Try(IdentAluno.Columns.Id_Nacionalidade_Mae, 0)
            ItemLista.rMae.nacionalidade = GetNacionalidade(NacionalidadeMae, Nacionalidade_Misi)
            Dim mNvlProf As Integer = ds.Try(IdentAluno.Columns.Codigo_Nivel_Mae, 0)
            ItemLista.rMae.formacaoAcademica = GetFormacaoAcademica(mNvlProf, FormacaoAcademica_Misi)
            Dim mSocProf As Integer = ds.Try(IdentAluno.Columns.Codigo_Socio_Mae, 0)
            ItemLista.rMae.profissao = GetProfissao(mSocProf, Profissao_Misi)
            Dim mSitEmp As Integer = CType(ds.Try(IdentAluno.Columns.Id_SituacaoEmp_Mae, 0), Integer)
            ItemLista.rMae.sitEmprego = GetSituacaoEmprego(mSitEmp, SituacaoEmprego_Misi)
            ' A null deceased flag is written as False, as for the father.
            ItemLista.rMae.falecido = ds.Try(IdentAluno.Columns.Falecido_Mae, False)

            ' EE
            Dim objEE = EEs.Select(EncarregadoEducacao.Columns.Pk_EncarregadoEducacao & " = " & pk.Fk_EncarregadoDeEducacao).FirstOrDefault()
            ' When no guardian row matches the registration, every rEE field keeps the value it
            ' had on a new record.
            If objEE IsNot Nothing Then ' Alguns alunos do Brasil não tem EE 
                ' Guardian Tipo is treated as the relationship id and resolved against the full
                ' Parentesco_Misi list.
                Dim TipoEE = CInt(objEE.Try(EncarregadoEducacao.Columns.Tipo, 0))
                ItemLista.rEE.parentesco = GetParentesco(TipoEE, Parentesco_Misi)
                Dim EENaturaldade As Integer = objEE.Try(EncarregadoEducacao.Columns.Fk_Naturalidade, 0)
                ItemLista.rEE.naturalidade = GetNacionalidade(EENaturaldade, Nacionalidade_Misi)
                Dim eeNacio As Integer = objEE.Try(EncarregadoEducacao.Columns.Fk_Nacionalidade, 0)
                ItemLista.rEE.nacionalidade = GetNacionalidade(eeNacio, Nacionalidade_Misi)
                Dim eeNvlProf As Integer = objEE.Try(EncarregadoEducacao.Columns.Fk_FormacaoProfissional, 0)
                ItemLista.rEE.formacaoAcademica = GetFormacaoAcademica(eeNvlProf, FormacaoAcademica_Misi)
                Dim eeSocProf As Integer = objEE.Try(EncarregadoEducacao.Columns.Fk_Profissao, 0)
                ItemLista.rEE.profissao = GetProfissao(eeSocProf, Profissao_Misi)
                Dim eeSitEmp As Integer = objEE.Try(EncarregadoEducacao.Columns.Fk_SituacaoEmprego, 0)
                ItemLista.rEE.sitEmprego = GetSituacaoEmprego(eeSitEmp, SituacaoEmprego_Misi)

                ItemLista.rEE.nome = objEE.Try(EncarregadoEducacao.Columns.Nome)
                ' Document type id of the guardian, defaulting to 0.
                ItemLista.rEE.tipoBI = objEE.Try(EncarregadoEducacao.Columns.IdTipoDoc, 0)

                ' This remap runs before the document-type branch, so a row stored as 55 is
                ' handled exactly like one stored as 9.
                If ItemLista.rEE.tipoBI = 55 Then ' o 55 corresponde ao Cartao cidadao -> na bd o 5 foi o utilizado na Migracao
                    ItemLista.rEE.tipoBI = 9
                End If

                ' Same document handling as for the student: bi derives a check digit, cc splits
                ' DaControloCC output into check digit and number, any other type copies DocIdent.
                If ItemLista.rEE.tipoBI = TipoDocumento.bi Then
                    ItemLista.rEE.BI = objEE.Try(EncarregadoEducacao.Columns.DocIdent)
                    ItemLista.rEE.digitoControloBI = DaDigitoBI(ItemLista.rEE.BI)
                ElseIf ItemLista.rEE.tipoBI = TipoDocumento.cc Then
                    Dim cc = DaControloCC(objEE.Try(EncarregadoEducacao.Columns.DocIdent))
                    ItemLista.rEE.digitoControloBI = cc.First
                    ItemLista.rEE.BI = cc.Last
                Else
                    ItemLista.rEE.BI = objEE.Try(EncarregadoEducacao.Columns.DocIdent)
                End If

                ' Same 1900 fallback and text round trip as the student birth date.
                ItemLista.rEE.dataNascimento = CDate(objEE.Try(Of Date)(EncarregadoEducacao.Columns.DataNascimento, New Date(1900, 1, 1)).To_ddmmyyyy_ZeroPadded())
                ItemLista.rEE.sexo = objEE.Try(EncarregadoEducacao.Columns.Sexo)
                ItemLista.rEE.nif = objEE.Try(EncarregadoEducacao.Columns.Nif)
                ItemLista.rEE.morada = objEE.Try(EncarregadoEducacao.Columns.Residencia)

                Dim eeCP = objEE.Try(EncarregadoEducacao.Columns.Fk_CodigoPostal, 0)
                ' Guardian postal code and parish resolve against the same preloaded tables as the
                ' student address.
                ItemLista.rEE.cpCompleto = GetFullCP(eeCP, T_Codigos_Postai)

                Dim eeFreguesia As Integer = objEE.Try(EncarregadoEducacao.Columns.Fk_Freguesia, 0)
                Dim eeDistF As Tuple(Of String, String, String) = GetDistritoConcelhoFreguesia(eeFreguesia, Freguesia_Misi)
                ItemLista.rEE.codFreguesia = eeDistF.Item1
                ItemLista.rEE.codConcelho = eeDistF.Item2
                ItemLista.rEE.codDistrito = eeDistF.Item3
                ItemLista.rEE.telefone = objEE.Try(EncarregadoEducacao.Columns.Telefone)
                ItemLista.rEE.email = objEE.Try(EncarregadoEducacao.Columns.Email)
            End If

            ' Each registration yields exactly one record, so the enrolment count is fixed at 1.
            ItemLista.numeroMatriculas = 1
            ' The same lookup as the nivel set earlier: the level of the student's registration.
            ItemLista.nivel = rNiveis.Find(Function(t) t.pkIdent = pkAluno)
            ' Registration date as the situation date; overwritten at Momento_4 just below.
            ItemLista.dataSituacao = pk.DataInscricao

            If momento = EMomentos.Momento_4 Then
                ' At Momento_4 the situation comes from the student's annotation, for example
                ' SemResultado when none was loaded for that pk; at every other moment the student
                ' is reported as Inscrito.
                ItemLista.situacaoAtual = Averbamentos.Try(pkAluno, EMiSiSituacao.SemResultado)

                ' data das Pautas 
                ItemLista.dataSituacao = DataExportacao
            Else
                ItemLista.situacaoAtual = EMiSiSituacao.Inscrito
            End If

            ' School code comes from the registration row, not from the student identity row.
            ItemLista.codEscola = pk.CodigoEscola
            ItemLista.tabalhadorEstudante = False
            ItemLista.ne = False
            ' These flags are fixed for every home-schooled record and are not read from any
            ' table.
            ItemLista.reduzTurma = 2
            ItemLista.ca = False
            ItemLista.cei = False
            ' SASE benefit id derived from the export year and the registration's Ase value.
            ItemLista.beneficiarioSASE = GetIDEscalao(SharedVars.AnoExportar, pk.Ase)
            ItemLista.aec = False

            ' Class enrolments with evaluations are built only at Momento_4; elsewhere rTurmas is
            ' set to Nothing.
            If momento = EMomentos.Momento_4 Then
                Dim listaXml = New List(Of MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma)

                ' All grade rows of this student; each row pairs a class, an enrolment line and a
                ' discipline.
                Dim rsTurmas = Avaliacoes.Select(Matricula.Columns.Fk_Aluno & " = " & pkAluno)
                ' With no grade rows rTurmas is not assigned at all.
                If rsTurmas.Length > 0 Then
                    ' The main-class pk is read from the first row only, and each class's
                    ' principal flag compares against it.
                    Dim TurmaPrincipal = rsTurmas(0).Try("TurmaPrincipal", 0)
                    ' One InscricaoTurma is built per distinct class pk, holding all of that
                    ' class's rows.
                    Dim PkTurmas = rsTurmas.Distinct(Turma.Columns.Pk_Turma)
                    For Each Line In PkTurmas
                        Dim pkTurma = Line
                        Dim recordsTurmas = rsTurmas.Where(Function(t) t.Try(Turma.Columns.Pk_Turma, 0) = pkTurma)
                        ' Designation and year come from the class's first row, since they are the
                        ' same for every row of the class.
                        Dim RstTurmas As DataRow = recordsTurmas.First
                        Dim pk_Turma = RstTurmas.Try(Turma.Columns.Pk_Turma, 0)
                        Dim designacao = RstTurmas.Try(Of String)(Turma.Columns.Designacao, "")
                        Dim fk_ano = RstTurmas.Try(Turma.Columns.Fk_Ano, 0)
                        Dim TurmaMisi = New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma

                        ' Class code built by ExportacaoService from the year and class pk.
                        TurmaMisi.id = ExportacaoService.ConstroiCodigoTurmaParaMISI(AnoExportar, pk_Turma, False, False, False)
                        TurmaMisi.pkTurma = pk_Turma
                        ' Default evaluation type, cleared below for classes of year 5, 6 or 7.
                        TurmaMisi.tipoAval = "P3"
                        TurmaMisi.principal = (pk_Turma = TurmaPrincipal)

                        For Each regTurmaX In recordsTurmas
                            Dim pkLinha As Integer = regTurmaX.Try(LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                            Dim CodigoDisciplinaMisi = regTurmaX.Try(DisciplinaTurmaMISI.Columns.CodigoMISI, 0)
                            ' Year 5, 6 and 7 classes get an empty tipoAval and no evaluations, so
                            ' their InscricaoTurma is added with empty lists.
                            If fk_ano.IsIn(New Integer() {5, 6, 7}) Then
                                TurmaMisi.tipoAval = ""
                                Continue For
                            End If

                            ' criar uma avaliacao vazia
                            If fk_ano = 8 And Not CodigoDisciplinaMisi.IsIn(New Integer() {22306, 46104}) Then Continue For

                            ' Year 8 rows reach this point only for discipline codes 22306 and
                            ' 46104. Each remaining row yields three evaluations for the same
                            ' discipline: period grade, exam and final.
                            Dim Aval = New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao With {
                                .disciplina = CodigoDisciplinaMisi
                            }
                            Dim AvalEx = New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                            Dim AvalFn = New MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma.avaliacao

                            AvalEx.disciplina = CodigoDisciplinaMisi
                            AvalFn.disciplina = CodigoDisciplinaMisi

                            ' Picks the grade column matching the export moment: Nota1P, Nota2P or
                            ' Nota3P.
                            Select Case momento
                                Case EMomentos.Momento_2
                                    Aval.classificacao = regTurmaX.Try(Of String)(LinhaMatriculaNota.Columns.Nota1P, "")
                                Case EMomentos.Momento_3
                                    Aval.classificacao = regTurmaX.Try(Of String)(LinhaMatriculaNota.Columns.Nota2P, "")
                                Case EMomentos.Momento_4
                                    Aval.classificacao = regTurmaX.Try(Of String)(LinhaMatriculaNota.Columns.Nota3P, "")
                            End Select

                            ' The class-level discipline parameter is set first; a non-empty
                            ' per-student ParametroDisciplina replaces it on all three
                            ' evaluations.
                            Aval.parametro = regTurmaX.Try(Of String)(DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                            AvalEx.parametro = regTurmaX.Try(Of String)(DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                            AvalFn.parametro = regTurmaX.Try(Of String)(DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")

                            ' AQUI VERIFICA-SE O PARAMETRO DISCIPLINA MISI POR ALUNO 

                            If regTurmaX.Try(Of String)(DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "") <> "" Then
                                Aval.parametro = regTurmaX.Try(Of String)(DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                AvalEx.parametro = regTurmaX.Try(Of String)(DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                AvalFn.parametro = regTurmaX.Try(Of String)(DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                            End If

                            ' The period evaluation is added before the exam lookup, so it is
                            ' present whether or not exam grades exist.
                            TurmaMisi.avalicoes.Add(Aval)
                            ' Exam and final grades are keyed by the enrolment line pk, not by the
                            ' student.
                            Dim NotasX As ClassificacaoExameEFinal = NotasExame.Try(pkLinha, Nothing)
                            ' Without exam grades the exam and final evaluations are still added
                            ' with no classification, so the three lists keep the same length and
                            ' order.
                            If NotasX IsNot Nothing Then
                                AvalEx.classificacao = NotasX.NotaExame
                                AvalFn.classificacao = NotasX.NotaFinal
                            End If
                            TurmaMisi.avalicoesEx.Add(AvalEx)
                            TurmaMisi.avalicoesFn.Add(AvalFn)
                        Next
                        ' A class is added even when all its rows were skipped above, leaving its
                        ' evaluation lists empty.
                        listaXml.Add(TurmaMisi)
                    Next
                    ItemLista.rTurmas = listaXml
                End If
            Else
                ' Before Momento_4 no class enrolments are sent.
                ItemLista.rTurmas = Nothing
            End If

            ' Fixed values, not read from any table.
            ItemLista.pc = False
            ItemLista.net = False

            ' Emissores de Subsidios 
            Dim SubsidioEntidade As Integer = ds.Try(IdentAluno.Columns.SubsidioEntidade, 0)
            ' Only entity values 2 and 3 fill a social-security number; any other value leaves
            ' both niss and ncga unset.
            If SubsidioEntidade = 2 Then ' Centro Nacional de Pensões
                ItemLista.niss = ds.Try(IdentAluno.Columns.SubsidioNumero)
            ElseIf SubsidioEntidade = 3 Then ' Caixa geral de aposentações
                ItemLista.ncga = ds.Try(IdentAluno.Columns.SubsidioNumero)
            End If

            ' =========
            '  FINAL
            ' =========
            ItemLista.nif = ds.Try(IdentAluno.Columns.NFiscal, 0)
            ' Unique student number copied as stored, without any check.
            ItemLista.numUnicoAluno = ds.Try(IdentAluno.Columns.NumUnicoMISI)
            ' Fixed at 0, separate from beneficiarioSASE computed above.
            ItemLista.escalao = 0

            ' Não foi possível de Obter o Nº unico do Aluno
            ItemLista.idAluno = pkAluno
            ' Process number comes from the registration, which matched the identity row on the
            ' same value.
            ItemLista.nProcesso = pk.NumeroDeProcesso
            Dim NumeroSNS = ds.Try(IdentAluno.Columns.N_Benef)

            ' SNS is kept only when the social-service id is 1 to 5 and the value is numeric with
            ' exactly nine characters, as with "123456789" under id 2; an eight-digit value or id
            ' 0 gives "999999999".
            If ds.Try(IdentAluno.Columns.Id_Servico_Social, 0).IsIn(New Integer() {1, 2, 3, 4, 5}) AndAlso IsNumeric(NumeroSNS) AndAlso NumeroSNS.Length = 9 Then
                ItemLista.sns = Left(NumeroSNS, 9)
            Else
                ItemLista.sns = "999999999"
            End If

            ' Records are added in the order the registration query returned them.
            res.Add(ItemLista)
        Next

        ' An empty list here means either no registrations or none whose process number matched a
        ' student.
        Return res
    End Function


End Class
