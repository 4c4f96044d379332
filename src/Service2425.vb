' Builds the 2024/25 MISI export payloads, one for moment zero and one for any later moment. Each
' public loader first saves a new ExportacaoMISI row, then merges enrolled pupils with
' home-schooled pupils and wraps the list with the school group code, the school year label and
' the contact details read back from the saved row. For moment zero, the two private generators
' read enrolment and identity data and home-schooling registrations, and attach level data from
' Niveis.Loader. Both loaders depend on the shared AnoExportar value, and the home-schooling
' generator also depends on DataExportacao.
Imports ExportacaoMISI.Niveis
Imports InovarDal.DALENSINOBASICO
Imports InovarDal.DALIDENT
Imports InovarServices
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.Collections
Imports InovarServices.GLOBAL_

Partial Public Class Service2425

    Public Function LoadDataMomentoZero(ano As Integer, versao As String, responsavel As String, email As String, telefone As String, fax As String) As MomentoZeroInfo

        Dim escola = New InovarDal.DALIDENT.Escola(1)
        Dim codAgrup As String = UtilXml.ColocaZerosAEsquerda(New ExportacaoMISIService().VerificaCodigoEscolaCodigoAgrupamento(escola.CodigoEscola), 6)

        'Inserir um ExportacaoMISI com momento zero
        Dim exportacao As InovarDal.DALENSINOBASICO.ExportacaoMISI = InovarDal.DALENSINOBASICO.DB.Select().From(InovarDal.DALENSINOBASICO.ExportacaoMISI.Schema).Where(InovarDal.DALENSINOBASICO.ExportacaoMISI.Columns.AnoLectivoInteiro).IsEqualTo(AnoExportar).And(InovarDal.DALENSINOBASICO.ExportacaoMISI.Columns.Momento).IsEqualTo(0).ExecuteAsCollection(Of ExportacaoMISICollection)().FirstOrDefault()
        ' A new row is saved with today's date before any pupil data is gathered, and its
        ' DataEnvio becomes dataExportacao in the returned payload.
        exportacao = New InovarDal.DALENSINOBASICO.ExportacaoMISI()
        exportacao.Momento = 0
        exportacao.VersaoSoftware = versao
        exportacao.NomeResponsavel = responsavel
        exportacao.EmailResponsavel = email
        exportacao.TelefoneResponsavel = telefone
        exportacao.FaxResponsavel = fax
        exportacao.AnoLectivoInteiro = AnoExportar
        exportacao.DataEnvio = Now.Date
        exportacao.Save()

        Dim alunos As List(Of MomentoZeroInfo.AlunosExportacao)
        alunos = GenerateDataAlunos()

        'Obter os alunos domésticos
        Dim alunosDomestico = GenerateDataDomestico()
        ' A pupil on the home-schooling list replaces any enrolled pupil with the same bi, as in
        ' the later moments.
        Dim bisDomestico As String() = alunosDomestico.Select(Function(x) x.bi).Distinct.ToArray
        ' The removal only compares non-empty bi values, so enrolled pupils without a document
        ' number stay in the list even if a home-schooled pupil also has an empty bi.
        alunos.RemoveAll(Function(x) Not String.IsNullOrEmpty(x.bi) AndAlso bisDomestico.Contains(x.bi))
        alunos.AddRange(alunosDomestico)

        ' The year label comes from the ano parameter: for example, 2024 gives "2024/2025".
        Dim momentoZeroInfo As MomentoZeroInfo = New MomentoZeroInfo() With {.alunos = alunos, .codAgrupamento = codAgrup, .anoLetivo = ano & "/" & CInt(ano + 1), .dataExportacao = exportacao.DataEnvio, .responsavel = exportacao.NomeResponsavel, .responsavelEmail = exportacao.EmailResponsavel, .responsavelTele = exportacao.TelefoneResponsavel, .responsavelFax = exportacao.FaxResponsavel, .versao = versao}

        Return momentoZeroInfo


    End Function

    Private Function GenerateDataAlunos() As List(Of MomentoZeroInfo.AlunosExportacao)
        Dim res As New List(Of MomentoZeroInfo.AlunosExportacao)
        Dim matriculaAlunos = GetMatriculas()

        ' Returns an empty list so the caller still gets a valid, empty payload when nobody is
        ' enrolled.
        If matriculaAlunos.Rows.Count = 0 Then 'Se não existe ninguem matriculado retorna
            Return res
        End If 'if matriculaAlunos.Rows.Count = 0

        Dim ids As List(Of Integer) = matriculaAlunos.Distinct(Matricula.Columns.Fk_Aluno) 'Verifica os id's de cada aluno.
        If Not ids.Any Then Return res 'Não existe aluno ? -> Sair

        ' Holds identity rows for every pupil id found in the enrolments; each enrolment row is
        ' matched to its identity row by Pk_IdentAluno below.
        Dim matriculas = GetIdentificacoes(ids)


        ' Level data is loaded once for the year and then looked up per enrolment by pkMatricula,
        ' so no query runs inside the loop.
        Dim alunosNiveis = (New Niveis.Loader()).GetAllNivelData2425(AnoExportar)

        For Each Linha As DataRow In matriculaAlunos.Rows

            Dim idAluno As Integer = Linha.Try(Of Integer)(Matricula.Columns.Fk_Aluno, 0)
            Dim idMatricula As Integer = Linha.Try(Of Integer)(Matricula.Columns.Pk_Matricula, 0)

            Dim d As DataRow = matriculas.Select(IdentAluno.Columns.Pk_IdentAluno & " = " & idAluno).FirstOrDefault()

            '-----------------------------------------------
            'Novos cálculos para versao com validação
            '-----------------------------------------------

            Dim aluno As New MomentoZeroInfo.AlunosExportacao
            aluno.nome = d.Try(Of String)(IdentAluno.Columns.Nome)
            aluno.tipoBi = d.Try(Of Integer)(IdentAluno.Columns.Id_TipoDocIdent, 0)

            ' For a BI, the stored number is kept and its control digit is computed; for a CC,
            ' DaControloCC returns a list whose first item is the control digit and whose last
            ' item is the number; any other document type keeps the raw number with no control
            ' digit.
            If aluno.tipoBi = TipoDocumento.bi Then
                aluno.bi = d.Try(Of String)(IdentAluno.Columns.OutroDocIdent)
                aluno.digitoControlo = DaDigitoBI(aluno.bi)
            ElseIf aluno.tipoBi = TipoDocumento.cc Then
                Dim lista As List(Of String) = DaControloCC(d.Try(Of String)(IdentAluno.Columns.OutroDocIdent))
                aluno.digitoControlo = lista.First()
                aluno.bi = lista.Last()
            Else
                aluno.bi = d.Try(Of String)(IdentAluno.Columns.OutroDocIdent)
            End If

            ' The MISI enrolment id is stored as text with "-" as separator, and a missing value
            ' defaults to "0" before conversion.
            aluno.numMatriculaEletronica = Service.DaIdMatriculaMISIStringToInteger(Linha.Try(Of String)(Matricula.Columns.IDMatriculaMISI, "0"), "-")
            ' A missing birth date becomes 1 January 1900 rather than an empty value.
            aluno.nascimento = d.Try(Of DateTime)(IdentAluno.Columns.Nascimento, New DateTime(1900, 1, 1))
            aluno.sexo = d.Try(Of String)(IdentAluno.Columns.Sexo)
            aluno.dataSituacao = Linha.Try(Of DateTime)(Matricula.Columns.DataMatricula, New DateTime(1900, 1, 1))
            ' List.Find returns the type's default value when no level row has this enrolment's
            ' key.
            aluno.nivel = alunosNiveis.Find(Function(x) x.pkMatricula = idMatricula)
            Dim tipoSubs As Integer = d.Try(Of Integer)(IdentAluno.Columns.SubsidioEntidade, 0)
            ' Subsidy entity 2 stores the subsidy number as niss and entity 3 stores it as ncga;
            ' other values leave both unset.
            If tipoSubs = 2 Then
                aluno.niss = d.Try(Of String)(IdentAluno.Columns.SubsidioNumero)
            ElseIf tipoSubs = 3 Then
                aluno.ncga = d.Try(Of String)(IdentAluno.Columns.SubsidioNumero)
            End If
            aluno.escalao = Linha.Try(Of Integer)(Matricula.Columns.EscalaoAbonoFamilia, 0)
            aluno.nif = d.Try(Of Integer)(IdentAluno.Columns.NFiscal, 0)

            Dim nInscricao As String = d.Try(Of String)(IdentAluno.Columns.N_Benef)

            ' The niss is taken from N_Benef only when the social service id is 1 to 5 and the
            ' value is numeric with exactly 9 characters: "123456789" with service 2 gives
            ' "123456789", while "12345678" gives "999999999". AndAlso stops before Length is read
            ' when the value is not numeric.
            If d.Try(Of Integer)(IdentAluno.Columns.Id_Servico_Social, 0).IsIn(1, 2, 3, 4, 5) AndAlso IsNumeric(nInscricao) AndAlso nInscricao.Length = 9 Then

                aluno.niss = Left(nInscricao, 9)
            Else
                aluno.niss = "999999999"
            End If
            res.Add(aluno)
        Next 'linha As DataRow in matriculaAlunos.Rows


        Return res

    End Function

    Private Function GenerateDataDomestico() As List(Of MomentoZeroInfo.AlunosExportacao)
        Dim res As New List(Of MomentoZeroInfo.AlunosExportacao)
        ' Registrations count only if their DataInscricao falls from 1 June of the export year up
        ' to DataExportacao; for 2024, that window starts on 2024-06-01.
        Dim selecao = New DateTime(AnoExportar, 6, 1)
        ' Only non-deleted registrations of the export year that are flagged for MISI export are
        ' read.
        Dim rees = InovarDal.DALENSINOBASICO.DB.Select().From(RegistoDeEnsinoDomestico.Schema).Where(RegistoDeEnsinoDomestico.Columns.AnoLetivo).IsEqualTo(AnoExportar).And(RegistoDeEnsinoDomestico.Columns.ExportarParaMisi).IsNotEqualTo(0).And(RegistoDeEnsinoDomestico.Columns.DeletedOn).IsNull.And(RegistoDeEnsinoDomestico.Columns.DataInscricao).IsBetweenAnd(selecao, DataExportacao).ExecuteAsCollection(Of RegistoDeEnsinoDomesticoCollection)

        ' With no registrations, an empty list is returned and the caller's merge adds nothing.
        If rees.Count = 0 Then Return res

        ' Registrations link to pupils by process number, so identities are fetched by
        ' NumeroProcesso instead of by primary key.
        Dim ids = rees.Distinct(RegistoDeEnsinoDomestico.Columns.NumeroDeProcesso)
        Dim mats = InovarDal.DALIDENT.DB.Select(New String() {IdentAluno.Columns.Pk_IdentAluno, IdentAluno.Columns.Nome, IdentAluno.Columns.Id_TipoDocIdent, IdentAluno.Columns.OutroDocIdent, IdentAluno.Columns.Data_Bi, IdentAluno.Columns.Nascimento, IdentAluno.Columns.Sexo, IdentAluno.Columns.SubsidioEntidade, IdentAluno.Columns.SubsidioNumero, IdentAluno.Columns.NumeroProcesso, IdentAluno.Columns.NFiscal}).From(IdentAluno.Schema).Where(IdentAluno.Columns.NumeroProcesso).In(ids).ExecuteDataSet().Tables(0)

        Dim alunosNiveis = (New Niveis.Loader()).GetAllNivelDomesticoIndividual2425(AnoExportar).ToList

        For Each ree As RegistoDeEnsinoDomestico In rees

            ' The process number is inserted unquoted into the DataTable filter expression to find
            ' the matching identity row.
            Dim d As DataRow = mats.Select(IdentAluno.Columns.NumeroProcesso & " = " & ree.NumeroDeProcesso).FirstOrDefault()
            ' The identity key defaults to 0 when no row matches, and it is the value used to find
            ' this pupil's level by pkIdent.
            Dim idIdentAluno As Integer = d.Try(Of Integer)(IdentAluno.Columns.Pk_IdentAluno, 0)

            Dim aluno As New MomentoZeroInfo.AlunosExportacao

            aluno.nome = d.Try(Of String)(IdentAluno.Columns.Nome)
            aluno.tipoBi = d.Try(Of Integer)(IdentAluno.Columns.Id_TipoDocIdent, 0)

            If aluno.tipoBi = TipoDocumento.bi Then
                aluno.bi = d.Try(Of String)(IdentAluno.Columns.OutroDocIdent)
                aluno.digitoControlo = DaDigitoBI(aluno.bi)
            ElseIf aluno.tipoBi = TipoDocumento.cc Then
                Dim lista As List(Of String) = DaControloCC(d.Try(Of String)(IdentAluno.Columns.OutroDocIdent))
                aluno.digitoControlo = lista.First()
                aluno.bi = lista.Last()
            Else
                aluno.bi = d.Try(Of String)(IdentAluno.Columns.OutroDocIdent)
            End If

            ' The birth date is formatted as zero-padded dd/mm/yyyy text and parsed back with
            ' CDate, which leaves a date with no time part.
            aluno.nascimento = CDate(d.Try(Of DateTime)(IdentAluno.Columns.Nascimento, New DateTime(1900, 1, 1)).To_ddmmyyyy_ZeroPadded())
            aluno.sexo = d.Try(Of String)(IdentAluno.Columns.Sexo)
            aluno.dataSituacao = CDate(ree.DataInscricao.To_ddmmyyyy_ZeroPadded())
            aluno.nivel = alunosNiveis.Find(Function(x) x.pkIdent = idIdentAluno)
            Dim tipoSubs As Integer = d.Try(Of Integer)(IdentAluno.Columns.SubsidioEntidade, 0)
            If tipoSubs = 2 Then
                aluno.niss = d.Try(Of String)(IdentAluno.Columns.SubsidioNumero)
            ElseIf tipoSubs = 3 Then
                aluno.ncga = d.Try(Of String)(IdentAluno.Columns.SubsidioNumero)
            End If
            ' Home-schooled pupils get escalao 0 and no MISI enrolment number, and their niss
            ' comes only from the subsidy number.
            aluno.escalao = 0

            aluno.nif = d.Try(Of Integer)(IdentAluno.Columns.NFiscal, 0)
            res.Add(aluno)
        Next

        Return res
    End Function

    ''' <summary>
    ''' Works like LoadDataMomentoZero for the given moment, but takes its pupil lists from
    ''' GenerateInfoAlunos and GenerateInfoDomestico and also fills the class listing.
    ''' </summary>
    Public Function LoadDataMomento(versao As String, momento As Integer, responsavel As String, email As String, telefone As String, fax As String) As MomentoXInfo2122

        Dim escola = New InovarDal.DALIDENT.Escola(1)
        Dim codAgrup As String = UtilXml.ColocaZerosAEsquerda(New ExportacaoMISIService().VerificaCodigoEscolaCodigoAgrupamento(escola.CodigoEscola), 6)

        'Inserir um ExportacaoMISI com o momento indicado
        Dim exportacao As InovarDal.DALENSINOBASICO.ExportacaoMISI = InovarDal.DALENSINOBASICO.DB.Select().From(InovarDal.DALENSINOBASICO.ExportacaoMISI.Schema).Where(InovarDal.DALENSINOBASICO.ExportacaoMISI.Columns.AnoLectivoInteiro).IsEqualTo(AnoExportar).And(InovarDal.DALENSINOBASICO.ExportacaoMISI.Columns.Momento).IsEqualTo(momento).ExecuteAsCollection(Of ExportacaoMISICollection)().FirstOrDefault()
        exportacao = New InovarDal.DALENSINOBASICO.ExportacaoMISI()
        exportacao.Momento = momento
        exportacao.VersaoSoftware = versao
        exportacao.NomeResponsavel = responsavel
        exportacao.EmailResponsavel = email
        exportacao.TelefoneResponsavel = telefone
        exportacao.FaxResponsavel = fax
        exportacao.AnoLectivoInteiro = AnoExportar
        exportacao.DataEnvio = Now.Date
        exportacao.Save()

        ' The moment number is passed on so both generators can select the data for that moment.
        Dim alunos As List(Of MomentoXInfo2122.AlunosExportacaoMomentoX) = GenerateInfoAlunos(momento)

        'Obter os alunos domésticos
        Dim alunosDomestico = GenerateInfoDomestico(momento)

        ' removes all students who are also in the domestic list (same bi)
        Dim bisDomestico As String() = alunosDomestico.Select(Function(x) x.bi).Distinct.ToArray
        ' The same bi rule as moment zero applies: pupils with an empty bi are never removed.
        alunos.RemoveAll(Function(x) Not String.IsNullOrEmpty(x.bi) AndAlso bisDomestico.Contains(x.bi))

        alunos.AddRange(alunosDomestico)


        ' Unlike moment zero, the year label is built from AnoExportar: for example, 2024 gives
        ' "2024/2025".
        Dim info2122 As New MomentoXInfo2122() With {.alunos = alunos, .codAgrupamento = codAgrup, .anoLetivo = AnoExportar & "/" & CInt(AnoExportar + 1), .dataExportacao = exportacao.DataEnvio, .responsavel = exportacao.NomeResponsavel, .responsavelEmail = exportacao.EmailResponsavel, .responsavelTele = exportacao.TelefoneResponsavel, .responsavelFax = exportacao.FaxResponsavel, .versao = versao}
        ' The class listing is attached after construction and is only part of the later-moment
        ' payload.
        info2122.turma = GenerateListagemTurmas()
        Return info2122
    End Function
End Class
