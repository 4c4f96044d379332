' Assembles the student data for two export reporting periods of the school year: period zero and
' a numbered period. Each public entry point reads the school code from the Escola record with key
' 1 and saves an ExportacaoMISI row holding the contact details of the person responsible and
' today's date. It then merges regular enrolments and home-schooling registrations into one list.
' Home-schooled entries replace regular ones that have the same non-empty document number, and the
' saved row's fields are copied into the returned info object. The saved row, the level data and
' the home-schooling query use SharedVars.AnoExportar, and the home-schooling window ends at
' SharedVars.DataExportacao, so both must be set before these calls.
Imports InovarDal
Imports System.Data.OleDb
Imports InovarServices.GLOBAL_
Imports InovarServices
Imports InovarDal.DALIDENT
Imports InovarDal.DALENSINOBASICO
Imports InovarMais.Core
Imports InovarMais.Core.Constants
Imports InovarMais.Core.Extensions
Imports InovarDal.DALGLOBAL
Imports InovarDal.DALPROFISSIONAL
Imports InovarDal.DALRECORRENTE
Imports System.Security.Cryptography
Imports SubSonic
Imports ExportacaoMISI.Niveis

Partial Public Class Service2324

#Region "Momento Zero"

    ''' <summary>
    ''' Period-zero export: the submission row is saved first so that its DataEnvio and contact
    ''' fields feed the result, and then the two student sources are merged. The ano argument only
    ''' shapes the anoLetivo label, while the saved row uses SharedVars.AnoExportar.
    ''' </summary>
    Public Function LoadDataMomentoZero(ano As Integer, versao As String, responsavel As String, email As String, telefone As String, fax As String) As MomentoZeroInfo
        'Loads Escola Schema
        Dim schema As New DALIDENT.Escola(1)
        ' The school's code goes through VerificaCodigoEscolaCodigoAgrupamento, and the result is
        ' passed to ColocaZerosAEsquerda with width 6.
        Dim codAgrupamento As String = UtilXml.ColocaZerosAEsquerda(New ExportacaoMISIService().VerificaCodigoEscolaCodigoAgrupamento(schema.CodigoEscola), 6)

        Dim expo As DALENSINOBASICO.ExportacaoMISI = (From q As DALENSINOBASICO.ExportacaoMISI
                                                      In DALENSINOBASICO.DB.Select().From(DALENSINOBASICO.ExportacaoMISI.Schema) _
                                                         .Where(DALENSINOBASICO.ExportacaoMISI.Columns.AnoLectivoInteiro).IsEqualTo(SharedVars.AnoExportar) _
                                                         .And(DALENSINOBASICO.ExportacaoMISI.Columns.Momento).IsEqualTo(0) _
                                                         .ExecuteAsCollection(Of DALENSINOBASICO.ExportacaoMISICollection)()
                                                      ).FirstOrDefault()

        expo = New DALENSINOBASICO.ExportacaoMISI()
        expo.Momento = 0
        expo.VersaoSoftware = versao
        expo.NomeResponsavel = responsavel
        expo.EmailResponsavel = email
        expo.TelefoneResponsavel = telefone
        expo.FaxResponsavel = fax
        expo.AnoLectivoInteiro = SharedVars.AnoExportar
        ' Only the date part is kept, and this value is returned below as dataExportacao.
        expo.DataEnvio = Now.Date
        ' Saved before the student lists are built, so the row is written even if a builder
        ' throws.
        expo.Save()

        ' Home-schooled students replace regular enrolments that share a document number, as in
        ' the later reporting periods.
        Dim listAlunos As List(Of MomentoZeroInfo.AlunosExportacao) = GenerateDataAlunos()
        Dim listAlunosDoms As List(Of MomentoZeroInfo.AlunosExportacao) = GenerateDataDomestico()
        ' Example: regular bi values "123", "" and "456" with a home-schooled bi of "456" leave
        ' "123" and "" and then append the home-schooled "456". Entries with an empty bi are never
        ' removed.
        Dim idsAlunosinDoms As String() = listAlunosDoms.Select(Function(x) x.bi).Distinct().ToArray
        listAlunos.RemoveAll(Function(x) Not String.IsNullOrEmpty(x.bi) AndAlso idsAlunosinDoms.Contains(x.bi))
        listAlunos.AddRange(listAlunosDoms)

        Dim infoMomento As New MomentoZeroInfo
        With infoMomento
            .alunos = listAlunos
            .codAgrupamento = codAgrupamento
            ' With ano = 2023 the label is "2023/2024".
            .anoLetivo = ano.ToString() & "/" & (ano + 1).ToString()
            .dataExportacao = expo.DataEnvio
            .responsavel = expo.NomeResponsavel
            .responsavelEmail = expo.EmailResponsavel
            .responsavelTele = expo.TelefoneResponsavel
            .responsavelFax = expo.FaxResponsavel
            .versao = versao
        End With

        Return infoMomento
    End Function

    ''' <summary>
    ''' Builds one export entry per enrolment row returned by GetMatriculas, so a student with two
    ''' rows yields two entries. Identification data is fetched once for all distinct student keys
    ''' and matched in memory for each row. An empty enrolment table or an empty key list returns an
    ''' empty list.
    ''' </summary>
    Private Function GenerateDataAlunos() As List(Of MomentoZeroInfo.AlunosExportacao)
        Dim alunosList As New List(Of MomentoZeroInfo.AlunosExportacao)

        Dim dtMatriculas As DataTable = GetMatriculas()

        If dtMatriculas.Rows.Count = 0 Then
            Return alunosList
        End If

        Dim alunosArray As List(Of Integer) = Inovarmais.Core.Extensions.Data.DataTables.Distinct(dtMatriculas, DALENSINOBASICO.Matricula.Columns.Fk_Aluno)

        If Not alunosArray.Any() Then
            Return alunosList
        End If

        Dim dtIdentificacoes As DataTable = GetIdentificacoes(alunosArray)
        ' Level data for the whole export year is loaded once and searched for each enrolment.
        Dim listNiveisData As List(Of INivel) = New Niveis.Loader().GetAllNivelData2122(SharedVars.AnoExportar)

        For Each row As DataRow In dtMatriculas.Rows

            Dim idAluno As Integer = Data.DataRows.Try(row, DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
            Dim idMatricula As Integer = Data.DataRows.Try(row, DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)
            ' FirstOrDefault leaves row_Ident as Nothing when no identification row has this
            ' student key.
            Dim row_Ident As DataRow = dtIdentificacoes.Select(DALIDENT.IdentAluno.Columns.Pk_IdentAluno & " = " & idAluno).FirstOrDefault()
            Dim opaux As New MomentoZeroInfo.AlunosExportacao

            With opaux
                .nome = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.Nome)
                .tipoBi = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.Id_TipoDocIdent, 0)

                ' CCE documents are reported as outro, so they fall to the final Else branch below
                ' and keep the raw document text.
                If .tipoBi = TipoDocumento.CCE Then
                    .tipoBi = TipoDocumento.outro
                End If

                ' For bi, the raw number is kept and DaDigitoBI computes its check digit. For cc,
                ' DaControloCC returns a list whose first item becomes the check digit and whose
                ' last item becomes the number, so a one-item list puts the same value in both.
                If .tipoBi = TipoDocumento.bi Then
                    .bi = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.OutroDocIdent)
                    .digitoControlo = DaDigitoBI(.bi)
                ElseIf .tipoBi = TipoDocumento.cc Then
                    Dim lstCC As List(Of String) = DaControloCC(Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.OutroDocIdent))
                    .digitoControlo = lstCC.First()
                    .bi = lstCC.Last()
                Else
                    .bi = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.OutroDocIdent)
                End If

                ' IDMatriculaMISI falls back to "0" and is converted by
                ' DaIdMatriculaMISIStringToInteger with "-" as the separator argument.
                .numMatriculaEletronica = DaIdMatriculaMISIStringToInteger(Data.DataRows.Try(Of String)(row, DALENSINOBASICO.Matricula.Columns.IDMatriculaMISI, "0"), "-")
                ' Missing birth and enrolment dates fall back to 1 January 1900.
                .nascimento = Data.DataRows.Try(Of Date)(row_Ident, DALIDENT.IdentAluno.Columns.Nascimento, New Date(1900, 1, 1))
                .sexo = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.Sexo)
                .dataSituacao = Data.DataRows.Try(Of Date)(row, DALENSINOBASICO.Matricula.Columns.DataMatricula, New Date(1900, 1, 1))

                'load the nivel with the momento
                .nivel = listNiveisData.Find(Function(x) x.pkMatricula = BuscaFormacaoMatricula(idMatricula))

                Dim idServiceSocial As Integer = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.SubsidioEntidade, 0)

                ' Entity 2 puts SubsidioNumero in niss and entity 3 puts it in ncga. Other values
                ' set neither field here.
                If idServiceSocial = 2 Then
                    .niss = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.SubsidioNumero)
                ElseIf idServiceSocial = 3 Then
                    .ncga = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.SubsidioNumero)
                End If

                .escalao = Data.DataRows.Try(row, DALENSINOBASICO.Matricula.Columns.EscalaoAbonoFamilia, 0)
                .nif = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.NFiscal, 0)

                Dim numBenefStr As String = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.N_Benef)

                ' Rule for niss: when Id_Servico_Social is 1 to 5 and N_Benef is numeric with
                ' exactly 9 characters, for example "123456789", that value is used. Otherwise,
                ' for example with "12345678" or an empty value, the fixed value "999999999" is
                ' used.
                If Inovarmais.Core.Extensions.Collections.Lists.IsIn(Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.Id_Servico_Social, 0), 1, 2, 3, 4, 5) AndAlso IsNumeric(numBenefStr) AndAlso numBenefStr.Length = 9 Then
                    .niss = Left(numBenefStr, 9)
                Else
                    .niss = "999999999"
                End If
            End With

            alunosList.Add(opaux)
        Next
        Return alunosList
    End Function

    ''' <summary>
    ''' Builds entries for home-schooling registrations of the export year that are flagged for
    ''' export, are not deleted, and have a DataInscricao between 1 June of AnoExportar and
    ''' SharedVars.DataExportacao. For example, AnoExportar 2023 opens the window on 1 June 2023.
    ''' Unlike the regular builder, it matches on process number, formats dates with
    ''' To_ddmmyyyy_ZeroPadded, and sets no electronic enrolment number.
    ''' </summary>
    Private Function GenerateDataDomestico() As List(Of MomentoZeroInfo.AlunosExportacao)
        Dim alunosList As New List(Of MomentoZeroInfo.AlunosExportacao)
        Dim dataMomento As New Date(SharedVars.AnoExportar, 6, 1)

        Dim listOUT As DALENSINOBASICO.RegistoDeEnsinoDomesticoCollection = DALENSINOBASICO.DB.Select().From(DALENSINOBASICO.RegistoDeEnsinoDomestico.Schema) _
                                .Where(DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.AnoLetivo).IsEqualTo(SharedVars.AnoExportar) _
                                .And(DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.ExportarParaMisi).IsNotEqualTo(0) _
                                .And(DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DeletedOn).IsNull() _
                                .And(DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DataInscricao).IsBetweenAnd(dataMomento, SharedVars.DataExportacao) _
                                .ExecuteAsCollection(Of DALENSINOBASICO.RegistoDeEnsinoDomesticoCollection)() 'quero que seja entre o 01/06/ano letivo e a data do momento

        If listOUT.Count = 0 Then
            Return alunosList
        End If

        ' The distinct process numbers bound the identification query, so a single query serves
        ' every registration.
        Dim listProcesso As IEnumerable(Of Integer) = Inovarmais.Core.Extensions.Collections.Lists.Distinct(listOUT, DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.NumeroDeProcesso)


        Dim dtIdentificacoes As DataTable = DALIDENT.DB.Select(IdentAluno.Columns.Pk_IdentAluno, IdentAluno.Columns.Nome, IdentAluno.Columns.Id_TipoDocIdent, IdentAluno.Columns.OutroDocIdent, IdentAluno.Columns.Data_Bi, IdentAluno.Columns.Nascimento, IdentAluno.Columns.Sexo, IdentAluno.Columns.SubsidioEntidade, IdentAluno.Columns.SubsidioNumero, IdentAluno.Columns.NumeroProcesso, IdentAluno.Columns.NFiscal).From(IdentAluno.Schema).Where(IdentAluno.Columns.NumeroProcesso).In(listProcesso).ExecuteDataSet().Tables(0)

        ' Level data for individual home schooling is loaded once for the export year and searched
        ' for each registration.
        Dim listOfNiveis As List(Of INivel) = (From q In New Loader().GetAllNivelDomesticoIndividual2122(SharedVars.AnoExportar)).ToList()

        For Each matriculas In listOUT

            ' Registration and identification are joined on NumeroProcesso, and FirstOrDefault
            ' gives Nothing when no identification row carries that number.
            Dim row_Ident As DataRow = dtIdentificacoes.Select(DALIDENT.IdentAluno.Columns.NumeroProcesso & " = " & matriculas.NumeroDeProcesso).FirstOrDefault()

            ' idAluno, with 0 as the fallback given to Try, is the key passed to
            ' BuscaFormacaoDomestico in the level lookup below.
            Dim idAluno As Integer = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.Pk_IdentAluno, 0)

            Dim opaux As New MomentoZeroInfo.AlunosExportacao
            With opaux
                .nome = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.Nome)
                .tipoBi = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.Id_TipoDocIdent, 0)

                If .tipoBi = TipoDocumento.CCE Then
                    .tipoBi = TipoDocumento.outro
                End If

                If .tipoBi = TipoDocumento.bi Then
                    .bi = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.OutroDocIdent)
                    .digitoControlo = DaDigitoBI(.bi)
                ElseIf .tipoBi = TipoDocumento.cc Then
                    Dim lstCC As List(Of String) = DaControloCC(Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.OutroDocIdent))
                    .digitoControlo = lstCC.First()
                    .bi = lstCC.Last()
                Else
                    .bi = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.OutroDocIdent)
                End If

                .nascimento = To_ddmmyyyy_ZeroPadded(Data.DataRows.Try(Of Date)(row_Ident, DALIDENT.IdentAluno.Columns.Nascimento, New Date(1900, 1, 1)))
                .sexo = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.Sexo)
                .dataSituacao = To_ddmmyyyy_ZeroPadded(matriculas.DataInscricao)
                'load the nivel with the momento
                .nivel = listOfNiveis.Find(Function(x) x.pkIdent = BuscaFormacaoDomestico(idAluno))

                Dim idServiceSocial As Integer = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.SubsidioEntidade, 0)

                ' Same entity rule as for regular enrolments: entity 2 fills niss and entity 3
                ' fills ncga. No N_Benef rule follows here, so niss keeps this value.
                If idServiceSocial = 2 Then
                    .niss = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.SubsidioNumero)
                ElseIf idServiceSocial = 3 Then
                    .ncga = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.SubsidioNumero)
                End If

                ' Home-schooled entries always report escalao 0.
                .escalao = 0
                .nif = Data.DataRows.Try(row_Ident, DALIDENT.IdentAluno.Columns.NFiscal, 0)

            End With

            alunosList.Add(opaux)
        Next

        Return alunosList
    End Function

#End Region

#Region "Momento X"

    ''' <summary>
    ''' Numbered-period export. It follows the same steps as period zero, but stores momento in the
    ''' saved row, passes it to both student builders, and adds a class listing. With no year
    ''' argument, the anoLetivo label is built from SharedVars.AnoExportar, e.g. 2023 gives
    ''' "2023/2024".
    ''' </summary>
    Public Function LoadDataMomento(versao As String, momento As Integer, responsavel As String, email As String, telefone As String, fax As String) As MomentoXInfo2122
        Dim idsAlunosinDoms As String()
        'Loads Escola Schema
        Dim schema As New DALIDENT.Escola(1)
        Dim codAgrupamento As String = UtilXml.ColocaZerosAEsquerda(New ExportacaoMISIService().VerificaCodigoEscolaCodigoAgrupamento(schema.CodigoEscola), 6)

        Dim expo As DALENSINOBASICO.ExportacaoMISI = (From q As DALENSINOBASICO.ExportacaoMISI
                                                      In DALENSINOBASICO.DB.Select().From(DALENSINOBASICO.ExportacaoMISI.Schema) _
                                                         .Where(DALENSINOBASICO.ExportacaoMISI.Columns.AnoLectivoInteiro).IsEqualTo(SharedVars.AnoExportar) _
                                                         .And(DALENSINOBASICO.ExportacaoMISI.Columns.Momento).IsEqualTo(momento) _
                                                         .ExecuteAsCollection(Of DALENSINOBASICO.ExportacaoMISICollection)()
                                                      ).FirstOrDefault()

        expo = New DALENSINOBASICO.ExportacaoMISI()
        expo.Momento = momento
        expo.VersaoSoftware = versao
        expo.NomeResponsavel = responsavel
        expo.EmailResponsavel = email
        expo.TelefoneResponsavel = telefone
        expo.FaxResponsavel = fax
        expo.AnoLectivoInteiro = SharedVars.AnoExportar
        expo.DataEnvio = Now.Date
        ' As in period zero, the row is saved before the student lists are built, and its
        ' DataEnvio and contact fields are copied into the result below.
        expo.Save()

        Dim listAlunos As List(Of MomentoXInfo2122.AlunosExportacaoMomentoX) = GenerateInfoAlunos(momento)
        Dim listAlunosDoms As List(Of MomentoXInfo2122.AlunosExportacaoMomentoX) = GenerateInfoDomestico(momento)

        ' Same replacement rule as period zero: regular entries whose non-empty bi matches a
        ' home-schooled bi are dropped before the home-schooled list is appended.
        idsAlunosinDoms = listAlunosDoms.Select(Function(x) x.bi).Distinct().ToArray
        listAlunos.RemoveAll(Function(x) Not String.IsNullOrEmpty(x.bi) AndAlso idsAlunosinDoms.Contains(x.bi))
        listAlunos.AddRange(listAlunosDoms)

        Dim loadMomento As New MomentoXInfo2122() With {.alunos = listAlunos, .codAgrupamento = codAgrupamento}
        With loadMomento
            .anoLetivo = SharedVars.AnoExportar.ToString() & "/" & (SharedVars.AnoExportar + 1).ToString()
            .dataExportacao = expo.DataEnvio
            .responsavel = expo.NomeResponsavel
            .responsavelEmail = expo.EmailResponsavel
            .responsavelTele = expo.TelefoneResponsavel
            .responsavelFax = expo.FaxResponsavel
            .versao = versao
            ' Of the two exports, only the numbered-period one fills turma, using
            ' GenerateListagemTurmas.
            .turma = GenerateListagemTurmas()
        End With

        Return loadMomento
    End Function

#End Region

End Class
