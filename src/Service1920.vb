' Builds the per-registration student records for one MISI export moment of the school year held
' in SharedVars.AnoExportar. GenerateInfoAlunos first loads every lookup it needs in bulk, using
' the distinct ids found in the registration table. These lookups cover identities, guardians,
' module evaluations, period grades, absences, levels, transfers and the MISI code tables. It then
' walks each registration row and fills one AlunosExportacaoMomentoX from those in-memory tables.
' The moment number picks the period grade column and the evaluation type label, and moment 4 also
' brings in exam and final grades. Several rules skip rows, so the result can hold fewer records
' than there are registrations.
Imports InovarMais.Core.Extensions.Data
Imports InovarDal
Imports ExportacaoMISI.MomentoXInfo1920
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarServices.EnsinoBasico.Vocacional
Imports InovarServices.EnsinoBasico.Vocacional.AvaliacaoService
Partial Public Class Service1920
    ''' <summary>
    ''' Returns one record per kept registration row, or an empty list when there are no
    ''' registrations or no student or registration ids. Moments 2, 3 and 4 map to evaluation types
    ''' P1, P2 and P3 and to grade columns Nota1P, Nota2P and Nota3P. Moment 4 also loads exam
    ''' grades, fixes the situation date and uses GetSituacaoMomento4. Any other value leaves
    ''' tipoAval and the period grade unset.
    ''' </summary>
    Private Function GenerateInfoAlunos(momento As Integer) As List(Of AlunosExportacaoMomentoX)
        ' Used only to build the MISI class code of each class entry, from the export year and a
        ' class id.
        Dim _exportacaoService As New InovarServices.GLOBAL_.ExportacaoMISIService
        ' Every later query and the main loop are driven by this table. It holds columns of both
        ' Matricula and Turma (Fk_Escola, Pk_Turma), so each row is a registration joined with its
        ' class.
        Dim matriculas = GetMatriculas()

        ' With no registrations there is nothing to look up, so no other query runs.
        If matriculas.Rows.Count = 0 Then
            Return New List(Of AlunosExportacaoMomentoX)
        End If

        'Alunos
        Dim allAlunos = DataTables.Distinct(matriculas, DALENSINOBASICO.Matricula.Columns.Fk_Aluno)
        Dim allPk_Matricula = DataTables.Distinct(matriculas, DALENSINOBASICO.Matricula.Columns.Pk_Matricula)
        Dim allEEs = DataTables.Distinct(matriculas, DALENSINOBASICO.Matricula.Columns.Fk_EncarregadoEducacao)
        Dim allEscolas = DataTables.Distinct(matriculas, DALENSINOBASICO.Turma.Columns.Fk_Escola)

        ' Guards the case where rows exist but yield no student id or no registration id;
        ' everything after this needs both lists.
        If Not allAlunos.Any Or Not allPk_Matricula.Any Then
            Return New List(Of AlunosExportacaoMomentoX)
        End If

        ' Read later with a Select on Fk_Aluno and Fk_Nivel; the number of matching rows becomes
        ' numeroMatriculas.
        Dim numeroDeMatriculas = GetNumeroDeMatriculasAlunos(allAlunos)
        ' Schools are matched in the loop by Pk_EscolaAgrupamento = the row's Fk_Escola; their
        ' CodigoEscolaMISI becomes codEscola.
        Dim allEscolasAgrupamento = New InovarDal.DALIDENT.EscolasAgrupamentoCollection().Where(DALIDENT.EscolasAgrupamento.Columns.Pk_EscolaAgrupamento, SubSonic.Comparison.In, allEscolas).Load().GetList()
        Dim avaliacaoService = New AvaliacaoService
        ' Module evaluations dated between the export start date and the export date. A
        ' registration with any such evaluation for its own class takes the module path when
        ' building rTurmas, instead of the grade-table path.
        Dim allAvaliacoesEntreDatas = avaliacaoService.ListarAvaliacoesEntre(SharedVars.DataInicioExportacao, SharedVars.DataExportacao)
        ' Grade rows per registration. Each row carries the class, its year, the MISI discipline
        ' code and parameter, the period grades and a TurmaPrincipal column used to mark the
        ' principal class.
        Dim tableAvaliacoes = GetAvaliacoes(allPk_Matricula)

        ' Class ids of the export year with their year ids, turned into a class-to-year dictionary
        ' for the nifBrirelin rule.
        Dim turmasAno = DALENSINOBASICO.DB.Select(DALENSINOBASICO.Turma.Columns.Pk_Turma, DALENSINOBASICO.Turma.Columns.Fk_Ano).
                        From(DALENSINOBASICO.Turma.Schema).
                        Where(DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar).ExecuteDataSet.Tables(0)
        Dim dtAnoTurma = DataTables.ToDictionary(Of Integer, Integer)(turmasAno, DALENSINOBASICO.Turma.Columns.Pk_Turma, DALENSINOBASICO.Turma.Columns.Fk_Ano)

        ' Filled only at moment 4 and read only in the moment 4 branch; keyed by registration line
        ' id.
        Dim dicAvalExame As New Dictionary(Of Integer, ClassificacaoExameEFinal)

        If momento = 4 Then
            dicAvalExame = GetNotasExame(allPk_Matricula)
        End If

        ' Period absences keyed by registration line id (Pk_LinhaMatricula), read for the period
        ' entry of each discipline.
        Dim FaltasInjustificadas = GetFaltasInjustificadas(allPk_Matricula)
        Dim FaltasJustificadas = GetFaltasJustificadas(allPk_Matricula)

        ' Total absences with the same key, written into the final entry.
        Dim faltasInjustificadasTotais = GetFaltasInjustificadasTotais(allPk_Matricula)
        Dim faltasJustificadasTotais = GetFaltasJustificadasTotais(allPk_Matricula)

        ' Module absences keyed by "AlunoId#MatrizModuloVocacionalId", the same key the module
        ' loop builds.
        Dim FaltasInjustificadasModulos = GetFaltasInjustificadasModulos(allPk_Matricula)
        Dim FaltasJustificadasModulos = GetFaltasJustificadasModulos(allPk_Matricula)
        'Transferidas
        'TEB Transferidas
        Dim matriculasEquivalenciasMISIVocacionalEscolas = GetEquivalenciasMISIVocacional()
        ' Ids of registrations whose situation is 3. Only their MatriculaTransferida records are
        ' loaded, and the loop looks one up when a row's effective situation is 3.
        Dim idsMatriculasTransferidas = matriculas.Select(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " = 3").Select(Function(x) x.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)).Distinct
        Dim allMatriculasTransferidas = New DALENSINOBASICO.MatriculaTransferidaCollection().Where(DALENSINOBASICO.MatriculaTransferida.Columns.Fk_Matricula, SubSonic.Comparison.In, idsMatriculasTransferidas).Load.GetList()

        Dim loaderNiveis = New ExportacaoMISI.Niveis.Loader()
        ' Level data for the export year, matched to each row by pkMatricula. A record of type
        ' Niveis.PIEFEB triggers the conclusion-date rule in the loop.
        Dim allNiveis = loaderNiveis.GetAllNivelData1920(SharedVars.AnoExportar)

        ' Identity rows of all students. The id lists gathered below are joined without removing
        ' duplicates and serve only as IN filters for the MISI tables.
        Dim allIdentAlunos = GetIdentificacoes(allAlunos)
        Dim allCP = DataTables.Distinct(allIdentAlunos, DALIDENT.IdentAluno.Columns.Id_Codigo_Postal)
        Dim allFreguesias = DataTables.Distinct(allIdentAlunos, DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia)
        ' Birthplace and nationality of the student, father, mother and guardian all resolve
        ' against the nationality table, so all those ids go into one list.
        Dim allNacionalidades = DataTables.Distinct(allIdentAlunos, DALIDENT.IdentAluno.Columns.Id_NaturalidadePais).ToList
        allNacionalidades.AddRange(DataTables.Distinct(allIdentAlunos, DALIDENT.IdentAluno.Columns.Id_Nacionalidade).ToList)
        allNacionalidades.AddRange(DataTables.Distinct(allIdentAlunos, DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai).ToList)
        allNacionalidades.AddRange(DataTables.Distinct(allIdentAlunos, DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai).ToList)
        allNacionalidades.AddRange(DataTables.Distinct(allIdentAlunos, DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae).ToList)
        allNacionalidades.AddRange(DataTables.Distinct(allIdentAlunos, DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae).ToList)
        ' Education-level codes of both parents, plus the guardian's below, feed the
        ' academic-training table.
        Dim allFormacaoAcademicaAlunos = DataTables.Distinct(allIdentAlunos, DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai).ToList
        allFormacaoAcademicaAlunos.AddRange(DataTables.Distinct(allIdentAlunos, DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae).ToList)
        ' Socio-professional codes of both parents, plus the guardian's profession, feed the
        ' profession table.
        Dim allProfissoesAlunos = DataTables.Distinct(allIdentAlunos, DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai).ToList
        allProfissoesAlunos.AddRange(DataTables.Distinct(allIdentAlunos, DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae).ToList)
        Dim allSitEmpAlunos = DataTables.Distinct(allIdentAlunos, DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai).ToList
        allSitEmpAlunos.AddRange(DataTables.Distinct(allIdentAlunos, DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae).ToList)
        'EEs
        Dim allEEsT = GetEEs(allEEs)
        ' Guardian ids extend the same lists, because the guardian block resolves its codes
        ' against the same tables as the parents.
        allNacionalidades.AddRange(DataTables.Distinct(allEEsT, DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade).ToList)
        allNacionalidades.AddRange(DataTables.Distinct(allEEsT, DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade).ToList)
        allFormacaoAcademicaAlunos.AddRange(DataTables.Distinct(allEEsT, DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional).ToList)
        allProfissoesAlunos.AddRange(DataTables.Distinct(allEEsT, DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao).ToList)
        allSitEmpAlunos.AddRange(DataTables.Distinct(allEEsT, DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego).ToList)
        ' Guardian postal codes join the student ones, so tableCPOS serves both GetFullCP calls.
        allCP.AddRange(DataTables.Distinct(allEEsT, DALIDENT.EncarregadoEducacao.Columns.Fk_CodigoPostal).ToList)


        ' Each MISI table is loaded once with an IN filter on the collected ids. The Get* helpers
        ' then search these lists for every row.
        Dim tableProfissoes = New DALMISI.Profissao_MisiCollection().Where(DALMISI.Profissao_Misi.Columns.Pk_ProfissaoMISI, SubSonic.Comparison.In, allProfissoesAlunos).Load().GetList()
        Dim tableNacionalidades = New DALMISI.Nacionalidade_MisiCollection().Where(DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, allNacionalidades).Load().GetList()
        Dim tableSituacoesEmprego = New DALMISI.SituacaoEmprego_MisiCollection().Where(DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In, allSitEmpAlunos).Load().GetList()
        Dim tableFormacoesAcademicas = New DALMISI.FormacaoAcademica_MisiCollection().Where(DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.In, allFormacaoAcademicaAlunos).Load().GetList()
        Dim tableCPOS = New DALMISI.T_Codigos_PostaiCollection().Where(DALMISI.T_Codigos_Postai.Columns.Id, SubSonic.Comparison.In, allCP).Load().GetList()
        Dim tableFreguesias = New DALMISI.Freguesias_MisiCollection().Where(DALMISI.Freguesias_Misi.Columns.Pk_FreguesiasMISI, SubSonic.Comparison.In, allFreguesias).Load().GetList()
        ' The kinship table is loaded without a filter, since no kinship ids were collected.
        Dim tableParentescos = New DALMISI.Parentesco_MisiCollection().Load().GetList()
        ' Maps a class id to the class id reported to MISI. In the grade path, classes that map to
        ' the same id share one class entry.
        Dim dicAgrupamentoPK = AgrupadorDeTurmas.GetDicionarioDeAgrupacoes2()

        Dim allInfoAlunos As New List(Of AlunosExportacaoMomentoX)

#Region "NOVA EXPORTAÇÃO"
        ' One record per registration row, unless a Continue For drops it. A row is dropped for a
        ' missing identity, for situation 11 dated before the window, or for a transfer outside
        ' the window while another registration lies inside it. It is also dropped for a PIEF
        ' conclusion before the window, or for having no grade rows when the module path does not
        ' apply.
        For Each dr As DataRow In matriculas.Rows
            Dim pk_Matricula = dr.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)
            Dim pk_Aluno = dr.Try(DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
            Dim pk_EE = dr.Try(DALENSINOBASICO.Matricula.Columns.Fk_EncarregadoEducacao, 0)
            Dim pk_Escola = dr.Try(DALENSINOBASICO.Turma.Columns.Fk_Escola, 0)
            ' Used only at the end of the loop to set codEscola.
            Dim escolaAgr = allEscolasAgrupamento.Find(Function(f) f.Pk_EscolaAgrupamento = pk_Escola)
            ' Identity row found with a DataTable.Select expression built from pk_Aluno; a
            ' registration without one is skipped.
            Dim identAluno = allIdentAlunos.Select(DALIDENT.IdentAluno.Columns.Pk_IdentAluno & " = " & pk_Aluno)

            If identAluno.Count = 0 Then Continue For
            Dim rowIdentAluno = identAluno.FirstOrDefault
            Dim infoAluno As New AlunosExportacaoMomentoX
            infoAluno.nome = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Nome)
            ' The document type decides how the number is stored. For TipoDocumento.bi, the number
            ' is kept and DaDigitoBI adds a check digit. For .cc, DaControloCC returns a sequence
            ' whose first item is the check digit and whose last item is the number. Any other
            ' type keeps the number unchanged.
            infoAluno.tipoBi = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Id_TipoDocIdent, 0)

            If infoAluno.tipoBi = TipoDocumento.bi Then
                infoAluno.bi = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent)
                infoAluno.digitoControlo = DaDigitoBI(infoAluno.bi)
            ElseIf infoAluno.tipoBi = TipoDocumento.cc Then
                Dim valores = DaControloCC(rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent))
                infoAluno.digitoControlo = valores.First
                infoAluno.bi = valores.Last
            Else
                infoAluno.bi = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent)
            End If

            ' The registration's MISI id string is turned into an integer by the Service helper
            ' with "-" as separator; "0" is used when the column is empty.
            infoAluno.numMatriculaEletronica = Service.DaIdMatriculaMISIStringToInteger(dr.Try(Of String)(DALENSINOBASICO.Matricula.Columns.IDMatriculaMISI, "0"), "-")
            ' A missing birth date defaults to year 1900, day 1 of month 1. The formatted string
            ' is also what the situation helpers receive.
            infoAluno.nascimento = rowIdentAluno.Try(Of Date)(DALIDENT.IdentAluno.Columns.Nascimento, New Date(1900, 1, 1)).To_ddmmyyyy_ZeroPadded
            infoAluno.sexo = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Sexo)
            ' Nothing when no level record has this registration id; the PIEF check below then
            ' does not match.
            infoAluno.nivel = allNiveis.Find(Function(f) f.pkMatricula = pk_Matricula)
            infoAluno.rContacto.morada = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Residencia)
            Dim codPostal = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Id_Codigo_Postal, 0)
            ' The postal code id is resolved to the full code through tableCPOS. The parish id
            ' then yields a tuple whose items are stored as parish, municipality and district.
            infoAluno.rContacto.cp = GetFullCP(codPostal, tableCPOS)
            Dim freguesia = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia, 0)
            Dim id_Freguesia = GetDistritoConcelhoFreguesia(freguesia, tableFreguesias)
            infoAluno.rContacto.freguesia = id_Freguesia.Item1
            infoAluno.rContacto.concelho = id_Freguesia.Item2
            infoAluno.rContacto.distrito = id_Freguesia.Item3
            Dim natuPais = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Id_NaturalidadePais, 0)
            infoAluno.naturalidade = GetNacionalidade(natuPais, tableNacionalidades)
            Dim nacionalidade = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade, 0)
            infoAluno.nacionalidade = GetNacionalidade(nacionalidade, tableNacionalidades)

            ' Spaces are removed before IsNumeric, so "912 345 678" passes as "912345678". Only
            ' the first 9 characters are kept, so "91234567890" becomes "912345678". A value that
            ' fails IsNumeric leaves telefone unset.
            Dim telefone = rowIdentAluno.Try(Of String)(DALIDENT.IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim

            If IsNumeric(telefone) Then
                infoAluno.rContacto.telefone = Left(rowIdentAluno.Try(Of String)(DALIDENT.IdentAluno.Columns.TELEFONE1, "").Replace(" ", "").Trim, 9)
            End If

            infoAluno.rContacto.email = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Email)

            ' The father and mother blocks run the same four lookups on their own columns; ids
            ' default to 0 when the column is empty.
            Dim idNatPai = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai, 0)
            infoAluno.rPai.naturalidade = GetNacionalidade(idNatPai, tableNacionalidades)
            Dim idNacPai = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai, 0)
            infoAluno.rPai.nacionalidade = GetNacionalidade(idNacPai, tableNacionalidades)
            Dim fAPai = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai, 0)
            infoAluno.rPai.formacaoAcademica = GetFormacaoAcademica(fAPai, tableFormacoesAcademicas)
            Dim idProf = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai, 0)
            infoAluno.rPai.profissao = GetProfissao(idProf, tableProfissoes)
            Dim idSitEmp = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai, 0)
            infoAluno.rPai.sitEmprego = GetSituacaoEmprego(idSitEmp, tableSituacoesEmprego)
            ' The deceased flags default to False when the column is empty.
            infoAluno.rPai.falecido = rowIdentAluno.Try(Of Boolean)(DALIDENT.IdentAluno.Columns.Falecido_Pai, False)

            Dim idNatMae = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae, 0)
            infoAluno.rMae.naturalidade = GetNacionalidade(idNatMae, tableNacionalidades)
            Dim idNacMae = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae, 0)
            infoAluno.rMae.nacionalidade = GetNacionalidade(idNacMae, tableNacionalidades)
            Dim fAMae = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae, 0)
            infoAluno.rMae.formacaoAcademica = GetFormacaoAcademica(fAMae, tableFormacoesAcademicas)
            Dim idProfMae = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae, 0)
            infoAluno.rMae.profissao = GetProfissao(idProfMae, tableProfissoes)
            Dim idSitEmpMae = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae, 0)
            infoAluno.rMae.sitEmprego = GetSituacaoEmprego(idSitEmpMae, tableSituacoesEmprego)
            infoAluno.rMae.falecido = rowIdentAluno.Try(Of Boolean)(DALIDENT.IdentAluno.Columns.Falecido_Mae, False)

            ' Guardian data is filled only when the registration's guardian id matches a loaded
            ' guardian row; otherwise rEE keeps whatever the record constructor put there.
            Dim rowEE = allEEsT.Select(DALIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao & " = " & pk_EE).FirstOrDefault
            If rowEE IsNot Nothing Then
                Dim relParentesco = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Tipo, 0)
                ' The kinship type code of the guardian is resolved against the full kinship
                ' table.
                infoAluno.rEE.parentesco = GetParentesco(relParentesco, tableParentescos)
                Dim idNatEe = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade, 0)
                infoAluno.rEE.naturalidade = GetNacionalidade(idNatEe, tableNacionalidades)
                Dim idNacEe = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade, 0)
                infoAluno.rEE.nacionalidade = GetNacionalidade(idNacEe, tableNacionalidades)
                Dim idFormAc = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional, 0)
                infoAluno.rEE.formacaoAcademica = GetFormacaoAcademica(idFormAc, tableFormacoesAcademicas)
                Dim idProfEE = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao, 0)
                infoAluno.rEE.profissao = GetProfissao(idProfEE, tableProfissoes)
                Dim idSitEmprego = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego, 0)
                infoAluno.rEE.sitEmprego = GetSituacaoEmprego(idSitEmprego, tableSituacoesEmprego)
                infoAluno.rEE.nome = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Nome)
                infoAluno.rEE.tipoBI = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.IdTipoDoc, 0)

                ' Here the document type is compared with the literals 1 and 5 rather than the
                ' TipoDocumento members. Type 1 takes the BI check-digit path, type 5 the CC split
                ' path, and other types keep the number as stored.
                If infoAluno.rEE.tipoBI = 1 Then
                    infoAluno.rEE.BI = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.DocIdent)
                    infoAluno.rEE.digitoControloBI = DaDigitoBI(infoAluno.rEE.BI)
                ElseIf infoAluno.rEE.tipoBI = 5 Then
                    Dim valores = DaControloCC(rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.DocIdent))
                    infoAluno.rEE.digitoControloBI = valores.First
                    infoAluno.rEE.BI = valores.Last
                Else
                    infoAluno.rEE.BI = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.DocIdent)
                End If

                ' Same 1900 default and formatting as the student's birth date.
                infoAluno.rEE.dataNascimento = rowEE.Try(Of Date)(DALIDENT.EncarregadoEducacao.Columns.DataNascimento, New Date(1900, 1, 1)).To_ddmmyyyy_ZeroPadded
                infoAluno.rEE.sexo = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Sexo)
                infoAluno.rEE.nif = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Nif)
                infoAluno.rEE.morada = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Residencia)
                Dim codPostalEE = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_CodigoPostal, 0)
                infoAluno.rEE.cpCompleto = GetFullCP(codPostalEE, tableCPOS)
                Dim freguesiaEE = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Fk_Freguesia, 0)
                ' The guardian's parish resolves to the same parish, municipality and district
                ' triple as the student's.
                Dim codigosMISI = GetDistritoConcelhoFreguesia(freguesiaEE, tableFreguesias)
                infoAluno.rEE.codFreguesia = codigosMISI.Item1
                infoAluno.rEE.codConcelho = codigosMISI.Item2
                infoAluno.rEE.codDistrito = codigosMISI.Item3
                infoAluno.rEE.telefone = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Telefone)
                infoAluno.rEE.email = rowEE.Try(DALIDENT.EncarregadoEducacao.Columns.Email)
            End If

            'Cada matriculas tem 1 e so 1 Nivel
            Dim idNivel = dr.Try(DALENSINOBASICO.Matricula.Columns.Fk_Nivel, 0)
            ' Counts registrations of the same student at the same level. For example, two rows in
            ' numeroDeMatriculas with this Fk_Aluno and this Fk_Nivel give 2.
            infoAluno.numeroMatriculas = numeroDeMatriculas.Select(DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " = " & pk_Aluno & " AND " & DALENSINOBASICO.Matricula.Columns.Fk_Nivel & " = " & idNivel).Count
            ' The effective situation id. It may be reset to 1 below, and it drives the date, skip
            ' and transfer rules.
            Dim idSitMat = CInt(dr.Try(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula, 0))

            Dim dataSit As Date = dr.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataSituacaoDaMatricula, New Date(1900, 1, 1))
            ' dataSituacao starts as the registration date. It is replaced by dataSit whenever the
            ' effective situation is not 1, and at moment 4 it is first set to the fixed
            ' end-of-year date.
            infoAluno.dataSituacao = dr.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataMatricula, New Date(1900, 1, 1))

            If momento = 4 Then
                ' Day 30 of month 7 in the year after AnoExportar. This date survives only when
                ' the effective situation is 1.
                infoAluno.dataSituacao = New Date(SharedVars.AnoExportar + 1, 7, 30)
            End If

            ' A situation dated after the export date is not yet in effect. The row is then
            ' reported as situation 1 and keeps its registration date, or the moment 4 date.
            If dataSit > SharedVars.DataExportacao Then
                idSitMat = 1
            End If

            ' Read before the situation is computed, because both situation helpers take it.
            infoAluno.cei = dr.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.Cei, False)

            If momento = 4 Then
                Dim transita = dr.Try(DALENSINOBASICO.Matricula.Columns.TransitaExtenso)
                Dim idAvaliacao = dr.Try(DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula, 0)
                ' Moment 4 also weighs the transit text and the evaluation id joined from
                ' AvaliacaoMatriculaTurma.
                infoAluno.situacaoAtual = GetSituacaoMomento4(idSitMat, transita, idAvaliacao, idNivel, infoAluno.cei, infoAluno.nascimento, dataSit)
            Else
                infoAluno.situacaoAtual = GetSituacaoAluno(idSitMat, infoAluno.nascimento, dataSit, infoAluno.cei)
            End If

            ' Runs after situacaoAtual is set, so the helpers see the date from before this
            ' replacement, while the skip rules below see the situation date.
            If idSitMat <> 1 Then
                infoAluno.dataSituacao = dataSit
            End If

            ' Since idSitMat is not 1 here, dataSituacao already equals dataSit. The row is
            ' dropped when that date falls before the export start.
            If idSitMat = 11 And infoAluno.dataSituacao < SharedVars.DataInicioExportacao Then
                Continue For
            End If

            ' A transferred row is dropped only when its situation date is outside the export
            ' window and the same student has another registration dated inside it. Otherwise the
            ' destination type and school name come from the MatriculaTransferida record, when
            ' there is one.
            If idSitMat = 3 Then
                Dim transferencia = allMatriculasTransferidas.Find(Function(f) f.Fk_Matricula = pk_Matricula)
                Dim existe As Boolean

                ' Looks for another registration of the same student (any other Pk_Matricula)
                ' whose registration date lies in the export window.
                existe = matriculas.Select(DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " <> " & pk_Matricula & " AND " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " = " & pk_Aluno).Where(Function(x) x.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataMatricula, New Date(1900, 1, 1)).IsBetween(SharedVars.DataInicioExportacao, SharedVars.DataExportacao)).Any

                If Not dataSit.IsBetween(SharedVars.DataInicioExportacao, SharedVars.DataExportacao) And existe Then
                    Continue For
                Else
                    If transferencia IsNot Nothing Then
                        infoAluno.destino = transferencia.Fk_TipologiaEscolaMISI
                        infoAluno.transferidoPara = transferencia.NomeEscola
                    End If
                End If
            End If

            ' Applies only when a PIEF conclusion date is set, that is, when it differs from the
            ' 1900 default. A date before the window drops the row. A date up to the export date
            ' makes the row situation 4, dated at the conclusion. A later date changes nothing.
            If TypeOf infoAluno.nivel Is Niveis.PIEFEB Then
                Dim dataPiefEB = dr.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataConclusaoPIEF, New Date(1900, 1, 1))

                If dataPiefEB <> New Date(1900, 1, 1) Then
                    If dataPiefEB < SharedVars.DataInicioExportacao Then
                        Continue For
                    ElseIf dataPiefEB <= SharedVars.DataExportacao Then
                        infoAluno.dataSituacao = dataPiefEB
                        infoAluno.situacaoAtual = 4
                    End If
                End If
            End If

            ' Reads CodigoEscolaMISI from the school found at the top of the loop.
            infoAluno.codEscola = escolaAgr.CodigoEscolaMISI
            infoAluno.tabalhadorEstudante = dr.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.TrabalhadorEstudante, False)
            infoAluno.ne = dr.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.AlunoComNEE, False)
            infoAluno.reduzTurma = dr.Try(DALENSINOBASICO.Matricula.Columns.ReduzTurma, 0)
            infoAluno.ca = dr.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.CurriculoAlternativo, False)

            ' The SASE tier is derived from the export year and the stored tier text by
            ' GetIDEscalao.
            infoAluno.beneficiarioSASE = GetIDEscalao(SharedVars.AnoExportar, dr.Try(Of String)(DALENSINOBASICO.Matricula.Columns.EscalaoAse, ""))

            infoAluno.aec = dr.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.Aec, False)

            Dim tabelaInscricoesTurmas As New List(Of AlunosExportacaoMomentoX.InscricaoTurma)

            'Obter a turma dos modulos
            Dim idTurmaMatricula = dr.Try(DALENSINOBASICO.Matricula.Columns.Fk_Turma, 0)

#Region "IdTurmaPrincipal"
            ' Module evaluations of this registration in its own class, taken from the list loaded
            ' for the export window.
            Dim modulos = allAvaliacoesEntreDatas.FindAll(Function(x) x.MatriculaId = pk_Matricula And x.TurmaId = idTurmaMatricula)

            ' With module evaluations, only this branch fills rTurmas. Without them, the
            ' grade-table branch runs, and it drops the row when it finds no grade rows.
            If modulos.Count > 0 Then
                Dim idTurmaModulo = modulos.First.TurmaId
                ' Because modulos was filtered on idTurmaMatricula, this holds that single class
                ' id, and principal below comes out True.
                Dim todosTurmasModulos = modulos.Select(Function(x) x.TurmaId).Distinct
                'Obter as disciplinas associadas à TurmaPrincipal
                For Each turmaPk In todosTurmasModulos
                    Dim modulosDoGrupo = modulos.Where(Function(modulo) modulo.TurmaId = turmaPk)
                    Dim idTurmaVocacional = turmaPk

                    ' A class gets an entry only when it has a row in the vocational equivalence
                    ' table; otherwise its modules are not reported.
                    If matriculasEquivalenciasMISIVocacionalEscolas.Select(DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & idTurmaVocacional).Any Then
                        Dim designacaoTurmaVocacional = matriculasEquivalenciasMISIVocacionalEscolas.Select(DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & idTurmaVocacional).First.Try(Of String)(DALENSINOBASICO.Turma.Columns.Designacao, "")
                        Dim idAno = modulosDoGrupo.First.AnoId
                        Dim newInscTurma = New AlunosExportacaoMomentoX.InscricaoTurma
                        ' The entry id is the MISI class code built from the export year and the
                        ' class id.
                        newInscTurma.id = _exportacaoService.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, idTurmaVocacional, False, False, False)
                        newInscTurma.pkTurma = idTurmaVocacional

                        Select Case momento
                            Case 2
                                newInscTurma.tipoAval = "P1"
                            Case 3
                                newInscTurma.tipoAval = "P2"
                            Case 4
                                newInscTurma.tipoAval = "P3"
                        End Select

                        ' True when this class is the class of the first module found.
                        newInscTurma.principal = idTurmaVocacional = idTurmaModulo

                        For Each modulo In modulosDoGrupo
                            ' Same key format as the module absence dictionaries, so the lookups
                            ' below hit the matching counts or fall back to 0.
                            Dim keyModulo = modulo.AlunoId & "#" & modulo.MatrizModuloVocacionalId
                            ' The equivalence row for this class and curricular matrix gives the
                            ' MISI discipline code and parameter; a module without one is left
                            ' out.
                            Dim rowMISI = matriculasEquivalenciasMISIVocacionalEscolas.Select(DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & idTurmaVocacional & " AND " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & " = " & modulo.MatrizCurricularId).ToList

                            If rowMISI.Count = 0 Then
                                Continue For
                            End If

                            Dim newAvaliacao = New AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                            ' The MISI code is stored as text and converted with CInt.
                            newAvaliacao.disciplina = CInt(rowMISI.First.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI, ""))
                            ' The module name is cut to its first 16 characters.
                            newAvaliacao.modulo = Left(modulo.Modulo, 16)
                            newAvaliacao.classificacao = modulo.Nota
                            newAvaliacao.fi = FaltasInjustificadasModulos.Try(keyModulo, 0)
                            newAvaliacao.fj = FaltasJustificadasModulos.Try(keyModulo, 0)
                            newAvaliacao.parametro = rowMISI.First.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")

                            newInscTurma.avalicoes.Add(newAvaliacao)
                        Next
                        tabelaInscricoesTurmas.Add(newInscTurma)
                    End If
                Next
            Else
#End Region


                'Avaliações
                Dim rowsLMs = tableAvaliacoes.Select(DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " = " & pk_Matricula)

                ' Only rows of this registration are used. With none, the record is dropped at the
                ' Else below.
                If rowsLMs.Length > 0 Then
                    'Obter as Disciplinas desta Turma
                    Dim idTurmaPrincipal = rowsLMs(0).Try("TurmaPrincipal", 0)
                    ' Year of the principal class, used by the nifBrirelin rule below.
                    Dim idTurmaPrincipalExport = dtAnoTurma.Try(idTurmaPrincipal, 0)
                    ' Each distinct class in the grade rows becomes, or merges into, one class
                    ' entry.
                    Dim allTurmaAV = DataTables.Distinct(rowsLMs, DALENSINOBASICO.Turma.Columns.Pk_Turma)

                    For Each idTurma In allTurmaAV
                        'id ano, id Turma
                        'adicionar turma
                        Dim rowsT = rowsLMs.Where(Function(f) f.Try(DALENSINOBASICO.Turma.Columns.Pk_Turma, 0) = idTurma)
                        Dim idTurmaExport = rowsT.First.Try(DALENSINOBASICO.Turma.Columns.Pk_Turma, 0)
                        Dim designacaoTurma = rowsT.First.Try(DALENSINOBASICO.Turma.Columns.Designacao, "")
                        ' The class year drives the discipline filter and the exam absence rule
                        ' below.
                        Dim idAno = rowsT.First.Try(DALENSINOBASICO.Turma.Columns.Fk_Ano, 0)
                        Dim newInscTurma = New AlunosExportacaoMomentoX.InscricaoTurma
                        Dim naoAddTurma = False
                        ' Classes that map to the same MISI class share one entry. For example, if
                        ' classes 10 and 11 both map to 10, the pass for class 11 finds entry 10,
                        ' adds its rows there and does not append a second entry.
                        Dim idTurmaMISI = dicAgrupamentoPK(idTurmaExport)
                        Dim jaExisteTurma = tabelaInscricoesTurmas.Find(Function(x) x.pkTurma = idTurmaMISI)

                        If jaExisteTurma IsNot Nothing Then
                            newInscTurma = jaExisteTurma
                            naoAddTurma = True
                        End If

                        ' With nifBrirelin set, a class of the same year as the principal class is
                        ' reported under the principal class id. Its rows then go into the
                        ' principal entry.
                        If SharedVars.nifBrirelin Then
                            If idTurmaMISI <> idTurmaPrincipal And idAno = idTurmaPrincipalExport Then
                                idTurmaMISI = idTurmaPrincipal
                                jaExisteTurma = tabelaInscricoesTurmas.Find(Function(x) x.pkTurma = idTurmaMISI)

                                If jaExisteTurma IsNot Nothing Then
                                    newInscTurma = jaExisteTurma
                                    naoAddTurma = True
                                Else
                                    newInscTurma = New AlunosExportacaoMomentoX.InscricaoTurma
                                    naoAddTurma = False
                                End If
                            End If
                        End If

                        ' Set on reused entries too, which overwrites them with the same values,
                        ' since the entry was found by this pkTurma.
                        newInscTurma.id = _exportacaoService.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, idTurmaMISI, False, False, False)
                        newInscTurma.pkTurma = idTurmaMISI

                        Select Case momento
                            Case 2
                                newInscTurma.tipoAval = "P1"
                            Case 3
                                newInscTurma.tipoAval = "P2"
                            Case 4
                                newInscTurma.tipoAval = "P3"
                        End Select

                        ' Compares the source class, not the MISI class, with TurmaPrincipal. On a
                        ' reused entry this overwrites the flag, so the last class merged into it
                        ' decides the value.
                        newInscTurma.principal = idTurmaExport = idTurmaPrincipal

                        For Each rowLM In rowsT
                            'Obter notas da disciplina
                            Dim idLM = rowLM.Try(DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                            Dim idDisciplinaMISI = rowLM.Try(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI, 0)

                            ' For idAno 5, 6 or 7, no grades are added and tipoAval of the whole
                            ' entry is blanked. For idAno 8, only disciplines 22306 and 46104 are
                            ' kept. Every discipline is kept for any other year.
                            If IsIn(idAno, 5, 6, 7) Then
                                newInscTurma.tipoAval = ""
                            ElseIf Not idAno = 8 Or IsIn(idDisciplinaMISI, 22306, 46104) Then
                                'Check disciplina

                                Dim newAvaliao1P As New AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                                ' Three entries per discipline: 1P is the period entry, 2P the
                                ' exam entry and 3P the final entry. All three share the
                                ' discipline code and parameter.
                                newAvaliao1P.disciplina = idDisciplinaMISI
                                Dim newAvaliao2P As New AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                                Dim newAvaliao3P As New AlunosExportacaoMomentoX.InscricaoTurma.avaliacao
                                newAvaliao2P.disciplina = idDisciplinaMISI
                                newAvaliao3P.disciplina = idDisciplinaMISI

                                ' The grade column follows the moment; for other moments the
                                ' period classification stays unset.
                                Select Case momento
                                    Case 2
                                        newAvaliao1P.classificacao = rowLM.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota1P, "")
                                    Case 3
                                        newAvaliao1P.classificacao = rowLM.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota2P, "")
                                    Case 4
                                        newAvaliao1P.classificacao = rowLM.Try(Of String)(DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota3P, "")
                                End Select


                                ' The period entry carries absences for the period. The final
                                ' entry carries the totals from faltasInjustificadasTotais and faltasJustificadasTotais.
                                newAvaliao1P.fi = FaltasInjustificadas.Try(idLM, 0)
                                newAvaliao1P.fj = FaltasJustificadas.Try(idLM, 0)

                                ' The final entry gets the totals before the exam check, which may
                                ' zero them for idAno 8.
                                newAvaliao3P.fi = faltasInjustificadasTotais.Try(idLM, 0)
                                newAvaliao3P.fj = faltasJustificadasTotais.Try(idLM, 0)

                                newAvaliao1P.parametro = rowLM.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                                newAvaliao2P.parametro = rowLM.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")
                                newAvaliao3P.parametro = rowLM.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, "")

                                ' A parameter set for this student overrides the class parameter
                                ' in all three entries when it is not empty.
                                If rowLM.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "") <> "" Then
                                    newAvaliao1P.parametro = rowLM.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                    newAvaliao2P.parametro = rowLM.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                    newAvaliao3P.parametro = rowLM.Try(Of String)(DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina, "")
                                End If

                                ' The period entry is always added. The exam and final lists are
                                ' filled only at moment 4.
                                newInscTurma.avalicoes.Add(newAvaliao1P)

                                If momento = 4 Then
                                    ' Without an exam record, the exam entry still goes out with
                                    ' only its discipline and parameter, and the final entry with
                                    ' the total absences.
                                    Dim avalExe = dicAvalExame.Try(idLM, Nothing)

                                    If avalExe IsNot Nothing Then
                                        newAvaliao2P.fi = 0
                                        newAvaliao2P.fj = 0
                                        newAvaliao2P.classificacao = avalExe.NotaExame

                                        ' With an exam record, idAno 8 zeroes the final entry's
                                        ' absences; other years keep the totals.
                                        If idAno = 8 Then
                                            newAvaliao3P.fi = 0
                                            newAvaliao3P.fj = 0
                                        End If

                                        ' The final grade comes from the exam record, not from the
                                        ' period grade.
                                        newAvaliao3P.classificacao = avalExe.NotaFinal
                                    End If

                                    newInscTurma.avalicoesEx.Add(newAvaliao2P)
                                    newInscTurma.avalicoesFn.Add(newAvaliao3P)
                                End If
                            End If
                        Next

                        ' Entries reused from tabelaInscricoesTurmas are already in the list; only
                        ' new ones are appended.
                        If Not naoAddTurma Then
                            tabelaInscricoesTurmas.Add(newInscTurma)
                        End If
                    Next
                Else
                    ' A registration with neither module evaluations nor grade rows yields no
                    ' record.
                    Continue For
                End If
            End If

            ' Holds the entries from whichever branch ran above.
            infoAluno.rTurmas = tabelaInscricoesTurmas
            infoAluno.pc = dr.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.TemComputador, False)
            infoAluno.net = dr.Try(Of Boolean)(DALENSINOBASICO.Matricula.Columns.TemInternet, False)
            ' Subsidy entity 2 stores the subsidy number as niss, 3 stores it as ncga; any other
            ' value stores neither.
            Dim idSub = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.SubsidioEntidade, 0)

            If idSub = 2 Then
                infoAluno.niss = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.SubsidioNumero)
            ElseIf idSub = 3 Then
                infoAluno.ncga = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.SubsidioNumero)
            End If

            ' The family allowance tier defaults to 0 when the column is empty.
            infoAluno.escalao = dr.Try(DALENSINOBASICO.Matricula.Columns.EscalaoAbonoFamilia, 0)
            ' The student tax number defaults to 0 when empty.
            infoAluno.nif = rowIdentAluno.Try(DALIDENT.IdentAluno.Columns.NFiscal, 0)

            ' Only rows that passed every skip rule reach this point.
            allInfoAlunos.Add(infoAluno)
        Next
#End Region

        ' Records follow the order of the registration rows.
        Return allInfoAlunos
    End Function

End Class
