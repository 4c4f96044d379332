' Assembles the student data for the MISI export of the year held in AnoExportar, either for
' moment zero or for a later moment. Each public method formats the school grouping code, then
' saves a new ExportacaoMISI record with the contact details and today's date. It then merges
' enrolled students with home-schooled students, dropping enrolled entries whose non-empty
' document number also appears among the home-schooled ones. The header of the returned object is
' read back from the saved record. GenerateDataAlunos and GenerateDataDomestico feed moment zero
' and map identity rows to export entries with the same document-type and subsidy rules. Results
' depend on AnoExportar and SharedVars.DataExportacao, which are read from shared state.
Imports System.Data.OleDb
Imports ExportacaoMISI.SharedVars
Imports InovarDal
Imports InovarDal.DALENSINOBASICO
Imports InovarDal.DALIDENT
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarServices
Imports InovarServices.GLOBAL_
Imports SubSonic


Partial Public Class Service
    ''' <summary>
    ''' Builds the moment-zero payload. The school-year label comes from the ano argument, so ano
    ''' 2023 gives "2023/2024", while the saved record and both student lists use AnoExportar.
    ''' </summary>
    Public Function LoadDataMomentoZero(ano As Integer, versao As String, responsavel As String,
    email As String, telefone As String, fax As String) _
        As MomentoZeroInfo

        Dim escola As New DALIDENT.Escola(1)
        Dim cod = New GLOBAL_.ExportacaoMISIService().VerificaCodigoEscolaCodigoAgrupamento(escola.CodigoEscola)
        ' The grouping code of the school with key 1 comes from
        ' VerificaCodigoEscolaCodigoAgrupamento and goes through UtilXml.ColocaZerosAEsquerda with
        ' width 6 before it reaches the header.
        Dim codAgrupamento = UtilXml.ColocaZerosAEsquerda(cod, 6)

        Dim exportacao = DALENSINOBASICO.DB.Select().
            From(DALENSINOBASICO.ExportacaoMISI.Schema).
            Where(DALENSINOBASICO.ExportacaoMISI.Columns.AnoLectivoInteiro).IsEqualTo(AnoExportar).
            And(DALENSINOBASICO.ExportacaoMISI.Columns.Momento) _
            .IsEqualTo(0).ExecuteAsCollection(Of ExportacaoMISICollection)().FirstOrDefault()

        ' A new record for moment 0 is filled from the arguments and saved. DataEnvio is today's
        ' date with no time part, and the header fields of the result are read from this record.
        exportacao = New DALENSINOBASICO.ExportacaoMISI
        exportacao.Momento = 0
        exportacao.VersaoSoftware = versao
        exportacao.NomeResponsavel = responsavel
        exportacao.EmailResponsavel = email
        exportacao.TelefoneResponsavel = telefone
        exportacao.FaxResponsavel = fax
        exportacao.AnoLectivoInteiro = AnoExportar
        exportacao.DataEnvio = Now.Date
        exportacao.Save()

        ' Home-schooled students replace enrolled ones that share a document number, as in the
        ' later moments.
        Dim l = GenerateDataAlunos()
        Dim domesticos = GenerateDataDomestico()
        ' Every home-schooled entry is appended, even several that share one document number. The
        ' distinct array only serves the membership test.
        Dim identificadores = domesticos.Select(Function(x) x.bi).Distinct.ToArray()
        l.RemoveAll(Function(x) Not String.IsNullOrEmpty(x.bi) AndAlso identificadores.Contains(x.bi))
        l.AddRange(domesticos)

        Dim data = New MomentoZeroInfo() With _
        {
            .alunos = l,
            .codAgrupamento = codAgrupamento,
            .anoLetivo = ano.ToString() + "/" + (ano + 1).ToString(),
            .dataExportacao = exportacao.DataEnvio,
            .responsavel = exportacao.NomeResponsavel,
            .responsavelEmail = exportacao.EmailResponsavel,
            .responsavelTele = exportacao.TelefoneResponsavel,
            .responsavelFax = exportacao.FaxResponsavel,
            .versao = versao
        }
        Return data
    End Function

    ''' <summary>
    ''' Produces one entry per enrolment row from GetMatriculas, so a student with several enrolment
    ''' rows appears several times. Identity rows are fetched once for the distinct student keys and
    ''' then looked up in memory.
    ''' </summary>
    Private Function GenerateDataAlunos() As List(Of MomentoZeroInfo.AlunosExportacao)
        Dim alunos = GetMatriculas()
        Dim ids = alunos.Distinct(DALENSINOBASICO.Matricula.Columns.Fk_Aluno)
        Dim niveis = New Niveis.Loader().GetAllNivelData(AnoExportar)

        Dim identificacoes = GetIdentificacoes(ids)

        Dim alunosExportacao As New List(Of MomentoZeroInfo.AlunosExportacao)

        For Each a As DataRow In alunos.Rows
            Dim FkAluno = a.Try(DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
            Dim matriculaId = a.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)
            ' DataTable.Select with a filter string finds the identity row whose primary key
            ' equals the enrolment's student key. FirstOrDefault gives Nothing when no row
            ' matches.
            Dim ident = identificacoes _
                .Select(DALIDENT.IdentAluno.Columns.Pk_IdentAluno & " = " & FkAluno) _
                .FirstOrDefault()
            Dim aluno As New MomentoZeroInfo.AlunosExportacao()

            aluno.nome = ident.Try(IdentAluno.Columns.Nome)
            aluno.tipoBi = ident.Try(IdentAluno.Columns.Id_TipoDocIdent, 0)
            ' For type bi, the stored number is kept and DaDigitoBI computes the check digit. For
            ' type cc, DaControloCC returns a sequence whose first item becomes the check digit
            ' and whose last item becomes the number. Any other type keeps the raw number and sets
            ' no check digit.
            If aluno.tipoBi = TipoDocumento.bi Then
                aluno.bi = ident.Try(IdentAluno.Columns.OutroDocIdent)
                aluno.digitoControlo = DaDigitoBI(aluno.bi)
            ElseIf aluno.tipoBi = TipoDocumento.cc Then
                Dim l = DaControloCC(ident.Try(IdentAluno.Columns.OutroDocIdent))
                aluno.digitoControlo = l.First()
                aluno.bi = l.Last()
            Else
                aluno.bi = ident.Try(IdentAluno.Columns.OutroDocIdent)
            End If
            ' A missing birth date or enrolment date falls back to 1 January 1900.
            aluno.nascimento = ident.Try(Of DateTime)(IdentAluno.Columns.Nascimento, New DateTime(1900, 1, 1))
            aluno.sexo = ident.Try(IdentAluno.Columns.Sexo)
            aluno.dataSituacao = a.Try(Of DateTime)(DALENSINOBASICO.Matricula.Columns.DataMatricula, New DateTime(1900, 1, 1))
            ' The level is matched on the enrolment key, so each enrolment row gets its own level.
            ' Find gives Nothing when the loader has none for it.
            aluno.nivel = niveis.Find(Function(x) x.pkMatricula = matriculaId)

            'Subsidios
            Select Case ident.Try(IdentAluno.Columns.SubsidioEntidade, 0)
                ' Entity 2 fills niss and entity 3 fills ncga, both from the same SubsidioNumero
                ' column. Any other entity value leaves both unset.
                Case 2 'SS
                    aluno.niss = ident.Try(IdentAluno.Columns.SubsidioNumero)
                Case 3 'CGA
                    aluno.ncga = ident.Try(IdentAluno.Columns.SubsidioNumero)
            End Select
            ' The allowance bracket comes from the enrolment row and defaults to 0.
            aluno.escalao = a.Try(DALENSINOBASICO.Matricula.Columns.EscalaoAbonoFamilia, 0)
            alunosExportacao.Add(aluno)
        Next
        Return alunosExportacao

    End Function

    ''' <summary>
    ''' Returns one entry per home-schooling record for AnoExportar that is flagged for export, not
    ''' soft-deleted and registered between 1 June of that year and SharedVars.DataExportacao. With
    ''' AnoExportar 2023, the window starts on 2023-06-01.
    ''' </summary>
    Private Function GenerateDataDomestico() As List(Of MomentoZeroInfo.AlunosExportacao)
        Dim alunosExportacao As New List(Of MomentoZeroInfo.AlunosExportacao)
        Dim dataInscDe = New DateTime(AnoExportar, 6, 1)

        Dim domesticos _
            = DALENSINOBASICO.DB.Select().From(RegistoDeEnsinoDomestico.Schema).Where(RegistoDeEnsinoDomestico.Columns.AnoLetivo) _
            .IsEqualTo(AnoExportar).And(RegistoDeEnsinoDomestico.Columns.ExportarParaMisi).IsNotEqualTo(0) _
            .And(RegistoDeEnsinoDomestico.Columns.DeletedOn) _
            .IsNull() _
            .And(RegistoDeEnsinoDomestico.Columns.DataInscricao) _
            .IsBetweenAnd(dataInscDe, SharedVars.DataExportacao) _
            .ExecuteAsCollection(Of RegistoDeEnsinoDomesticoCollection)()

        ' With no records, the identity query is skipped, so it never runs with an empty IN list.
        If domesticos.Count = 0 Then Return alunosExportacao

        ' Process numbers are deduplicated only for the IN clause. The loop still walks every
        ' record, so two records for one process number give two entries.
        Dim domesticosUnique = domesticos.Distinct(RegistoDeEnsinoDomestico.Columns.NumeroDeProcesso)

        Dim alunos = DALIDENT.DB.Select(
            IdentAluno.Columns.Pk_IdentAluno,
            IdentAluno.Columns.Nome,
            IdentAluno.Columns.Id_TipoDocIdent,
            IdentAluno.Columns.OutroDocIdent,
            IdentAluno.Columns.Data_Bi,
            IdentAluno.Columns.Nascimento,
            IdentAluno.Columns.Sexo,
            IdentAluno.Columns.SubsidioEntidade,
            IdentAluno.Columns.SubsidioNumero,
            IdentAluno.Columns.NumeroProcesso) _
            .From(IdentAluno.Schema) _
            .Where(IdentAluno.Columns.NumeroProcesso) _
            .In(domesticosUnique) _
            .ExecuteDataSet() _
            .Tables(0)

        Dim niveis = New Niveis.Loader().GetDomesticoEB(AnoExportar).ToList()

        For Each domestico In domesticos
            Dim a As DataRow = alunos.Select(IdentAluno.Columns.NumeroProcesso & " = " & domestico.NumeroDeProcesso) _
            .FirstOrDefault()
            ' matriculaId here holds Pk_IdentAluno, or 0 when absent. It is compared with pkIdent
            ' of the levels from GetDomesticoEB, not with an enrolment key.
            Dim matriculaId = a.Try(IdentAluno.Columns.Pk_IdentAluno, 0)
            Dim aluno As New MomentoZeroInfo.AlunosExportacao()

            aluno.nome = a.Try(IdentAluno.Columns.Nome)
            aluno.tipoBi = a.Try(IdentAluno.Columns.Id_TipoDocIdent, 0)
            If aluno.tipoBi = TipoDocumento.bi Then
                aluno.bi = a.Try(IdentAluno.Columns.OutroDocIdent)
                aluno.digitoControlo = DaDigitoBI(aluno.bi)
            ElseIf aluno.tipoBi = TipoDocumento.cc Then
                Dim l = DaControloCC(a.Try(IdentAluno.Columns.OutroDocIdent))
                aluno.digitoControlo = l.First()
                aluno.bi = l.Last()
            Else
                aluno.bi = a.Try(IdentAluno.Columns.OutroDocIdent)
            End If
            ' These dates pass through Dates.To_ddmmyyyy_ZeroPadded. The situation date is the
            ' home-schooling registration date, not an enrolment date.
            aluno.nascimento = Dates.To_ddmmyyyy_ZeroPadded(a.Try(Of DateTime)(IdentAluno.Columns.Nascimento, New DateTime(1900, 1, 1)))
            aluno.sexo = a.Try(IdentAluno.Columns.Sexo)
            aluno.dataSituacao = Dates.To_ddmmyyyy_ZeroPadded(domestico.DataInscricao)
            aluno.nivel = niveis.Find(Function(x) x.pkIdent = matriculaId)

            'Subsidios
            Select Case a.Try(IdentAluno.Columns.SubsidioEntidade, 0)
                Case 2 'SS
                    aluno.niss = a.Try(IdentAluno.Columns.SubsidioNumero)
                Case 3 'CGA
                    aluno.ncga = a.Try(IdentAluno.Columns.SubsidioNumero)
            End Select
            ' Home-schooled entries always get allowance bracket 0.
            aluno.escalao = 0

            alunosExportacao.Add(aluno)
        Next

        Return alunosExportacao


    End Function

    ''' <summary>
    ''' Same flow as the moment-zero builder, but for the given moment number, and it adds the class
    ''' listing from GenerateListagemTurmas. Here the year label comes from AnoExportar, so 2023
    ''' gives "2023/2024".
    ''' </summary>
    Public Function LoadDataMomento(versao As String, momento As Integer, responsavel As String, _
    email As String, telefone As String, fax As String) _
        As MomentoXInfo

        Dim escola As New DALIDENT.Escola(1)
        Dim cod = New GLOBAL_.ExportacaoMISIService().VerificaCodigoEscolaCodigoAgrupamento(escola.CodigoEscola)
        Dim codAgrupamento = UtilXml.ColocaZerosAEsquerda(cod, 6)

        Dim exportacao = DALENSINOBASICO.DB.Select().From(DALENSINOBASICO.ExportacaoMISI.Schema).Where(DALENSINOBASICO.ExportacaoMISI.Columns.AnoLectivoInteiro).IsEqualTo(AnoExportar).And(DALENSINOBASICO.ExportacaoMISI.Columns.Momento) _
            .IsEqualTo(momento).ExecuteAsCollection(Of ExportacaoMISICollection)().FirstOrDefault()

        exportacao = New DALENSINOBASICO.ExportacaoMISI
        exportacao.Momento = momento
        exportacao.VersaoSoftware = versao
        exportacao.NomeResponsavel = responsavel
        exportacao.EmailResponsavel = email
        exportacao.TelefoneResponsavel = telefone
        exportacao.FaxResponsavel = fax
        exportacao.AnoLectivoInteiro = AnoExportar
        exportacao.DataEnvio = Now.Date
        exportacao.Save()

        ' Both list builders receive the moment number, which the moment-zero builders do not
        ' take.
        Dim alunosV2 = GenerateInfoAlunos(momento)
        Dim alunosV3_domestico = GenerateInfoDomestico(momento)

        Dim identificadores = alunosV3_domestico.Select(Function(x) x.bi).Distinct.ToArray()

        ' Enrolled entries whose document number also appears among home-schooled entries are
        ' dropped, so the home-schooled entry wins. Entries with an empty document are never
        ' matched, so enrolled students without one are kept.
        alunosV2.RemoveAll(Function(x) _
                           Not String.IsNullOrEmpty(x.bi) AndAlso identificadores.Contains(x.bi))

        ' Surviving enrolled entries stay first, followed by every home-schooled entry.
        alunosV2.AddRange(alunosV3_domestico)

        Dim data = New MomentoXInfo() With _
        {
            .alunos = alunosV2,
            .codAgrupamento = codAgrupamento,
            .anoLetivo = AnoExportar.ToString() + "/" + (AnoExportar + 1).ToString(),
            .dataExportacao = exportacao.DataEnvio,
            .responsavel = exportacao.NomeResponsavel,
            .responsavelEmail = exportacao.EmailResponsavel,
            .responsavelTele = exportacao.TelefoneResponsavel,
            .responsavelFax = exportacao.FaxResponsavel,
            .versao = versao,
            .turma = GenerateListagemTurmas()
        }

        Return data
    End Function
End Class
