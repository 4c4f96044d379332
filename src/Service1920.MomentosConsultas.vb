Imports System.ServiceModel
Imports System.Data.SqlClient
Imports InovarDal
Imports InovarMais.Core
Imports InovarMais.Xml
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Shared
Imports InovarDal.DALENSINO_ESPECIALVocacional
Imports InovarDal.DALENSINOBasico
Imports InovarDal.DALENSINOSECUNDARIO
Imports InovarDal.DALENSINOPROFISSIONAL
Imports InovarDal.DALENSINORECORRENTE
Imports InovarDal.DALCONTROLOFERTAEDUCATIVAFORMATIVA
Imports InovarDal.DALENSINOARTISTICOESPECIALIZADO
Imports InovarDal.DALMISI
Imports InovarServices
Imports InovarServices.MSEProfissional
Imports ExportacaoMISI.SharedVars
Partial Public Class Service1920

#Region "Momento Zero"

    ''' <summary>
    ''' Saves a new moment 0 export record and returns the enrolled students followed by the
    ''' home-schooled ones, who replace the enrolled ones with the same document number. The year
    ''' label comes from ano (2019 gives "2019/2020"); the record and the queries use AnoExportar.
    ''' XMLBuilder2122, 2324 and 2425 use this moment 0 as well.
    ''' </summary>
    Public Function LoadDataMomentoZero(ano As Integer, versao As String, responsavel As String, email As String, telefone As String, fax As String) As MomentoZeroInfo
        Dim exportacao = GuardaExportacao(0, versao, responsavel, email, telefone, fax)
        Dim alunos = GenerateDataAlunos()
        Dim domesticos = GenerateDataDomestico()
        Dim bisDomesticos = domesticos.Select(Function(x) x.bi).Distinct.ToArray
        alunos.RemoveAll(Function(x) Not String.IsNullOrEmpty(x.bi) AndAlso bisDomesticos.Contains(x.bi))
        alunos.AddRange(domesticos)
        Return New MomentoZeroInfo With {.alunos = alunos, .codAgrupamento = CodigoAgrupamento(), .anoLetivo = ano & "/" & (ano + 1),
            .dataExportacao = exportacao.DataEnvio, .responsavel = exportacao.NomeResponsavel, .responsavelEmail = exportacao.EmailResponsavel,
            .responsavelTele = exportacao.TelefoneResponsavel, .responsavelFax = exportacao.FaxResponsavel, .versao = versao}
    End Function

    ''' <summary>
    ''' One entry per enrolment row, so a student with two enrolments appears twice. Rows whose
    ''' student has no identity row are left out; an enrolment without a level keeps nivel Nothing,
    ''' and the builders skip it.
    ''' </summary>
    Private Function GenerateDataAlunos() As List(Of MomentoZeroInfo.AlunosExportacao)
        Dim res As New List(Of MomentoZeroInfo.AlunosExportacao)
        Dim matriculas = GetMatriculas()
        If matriculas.Rows.Count = 0 Then Return res

        Dim identificacoes = GetIdentificacoes(matriculas.Distinct(DALENSINOBASICO.Matricula.Columns.Fk_Aluno))
        Dim niveis = New Niveis.Loader().GetAllNivelData1920(AnoExportar)

        For Each dr As DataRow In matriculas.Rows
            Dim idMatricula = dr.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)
            Dim ident = identificacoes.Select(DALIDENT.IdentAluno.Columns.Pk_IdentAluno & " = " & dr.Try(DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)).FirstOrDefault
            If ident Is Nothing Then Continue For

            Dim aluno As New MomentoZeroInfo.AlunosExportacao With {
                .nome = ident.Try(DALIDENT.IdentAluno.Columns.Nome),
                .tipoBi = ident.Try(DALIDENT.IdentAluno.Columns.Id_TipoDocIdent, 0),
                .bi = ident.Try(DALIDENT.IdentAluno.Columns.OutroDocIdent),
                .numMatriculaEletronica = Service.DaIdMatriculaMISIStringToInteger(dr.Try(Of String)(DALENSINOBASICO.Matricula.Columns.IDMatriculaMISI, "0"), "-"),
                .nascimento = ident.Try(Of Date)(DALIDENT.IdentAluno.Columns.Nascimento, New Date(1900, 1, 1)),
                .sexo = ident.Try(DALIDENT.IdentAluno.Columns.Sexo),
                .dataSituacao = dr.Try(Of Date)(DALENSINOBASICO.Matricula.Columns.DataMatricula, New Date(1900, 1, 1)),
                .nivel = niveis.Find(Function(n) n.pkMatricula = idMatricula),
                .escalao = dr.Try(DALENSINOBASICO.Matricula.Columns.EscalaoAbonoFamilia, 0),
                .nif = ident.Try(DALIDENT.IdentAluno.Columns.NFiscal, 0)}

            ' A BI gets its computed check digit; a CC is split by DaControloCC into check digit
            ' (first) and number (last); any other document keeps the number as stored.
            If aluno.tipoBi = TipoDocumento.bi Then
                aluno.digitoControlo = DaDigitoBI(aluno.bi)
            ElseIf aluno.tipoBi = TipoDocumento.cc Then
                Dim cc = DaControloCC(aluno.bi)
                aluno.digitoControlo = cc.First
                aluno.bi = cc.Last
            End If

            ' Entity 2 (SS) fills niss and entity 3 (CGA) fills ncga; any other fills neither.
            Select Case ident.Try(DALIDENT.IdentAluno.Columns.SubsidioEntidade, 0)
                Case 2 : aluno.niss = ident.Try(DALIDENT.IdentAluno.Columns.SubsidioNumero)
                Case 3 : aluno.ncga = ident.Try(DALIDENT.IdentAluno.Columns.SubsidioNumero)
            End Select
            res.Add(aluno)
        Next
        Return res
    End Function

    ''' <summary>
    ''' The home-schooled students of moment 0 are those GenerateInfoDomestico gives for a moment
    ''' other than 4: registrations of the export year flagged for export, not deleted and dated
    ''' from 1 June to the export date, in situation 1 dated at registration, with escalao 0.
    ''' </summary>
    Private Function GenerateDataDomestico() As List(Of MomentoZeroInfo.AlunosExportacao)
        Return GenerateInfoDomestico(0).Select(Function(d) New MomentoZeroInfo.AlunosExportacao With {
            .nome = d.nome, .tipoBi = d.tipoBi, .bi = d.bi, .digitoControlo = d.digitoControlo, .nascimento = d.nascimento, .sexo = d.sexo,
            .dataSituacao = d.dataSituacao, .nivel = d.nivel, .niss = d.niss, .ncga = d.ncga, .escalao = d.escalao, .nif = d.nif}).ToList
    End Function

#End Region

#Region "Momento X"

    ''' <summary>
    ''' Saves a new export record for the moment and returns its students, with the classes. A
    ''' home-schooled student replaces the enrolled ones with the same document number.
    ''' </summary>
    Public Function LoadDataMomento(versao As String, momento As Integer, responsavel As String, email As String, telefone As String, fax As String) As MomentoXInfo1920
        Dim exportacao = GuardaExportacao(momento, versao, responsavel, email, telefone, fax)
        Dim alunos = GenerateInfoAlunos(momento)
        Dim domesticos = GenerateInfoDomestico(momento)
        Dim bisDomesticos = domesticos.Select(Function(x) x.bi).Distinct.ToArray
        alunos.RemoveAll(Function(x) Not String.IsNullOrEmpty(x.bi) AndAlso bisDomesticos.Contains(x.bi))
        alunos.AddRange(domesticos)
        Return New MomentoXInfo1920 With {.alunos = alunos, .codAgrupamento = CodigoAgrupamento(), .anoLetivo = AnoExportar & "/" & (AnoExportar + 1),
            .dataExportacao = exportacao.DataEnvio, .responsavel = exportacao.NomeResponsavel, .responsavelEmail = exportacao.EmailResponsavel,
            .responsavelTele = exportacao.TelefoneResponsavel, .responsavelFax = exportacao.FaxResponsavel, .versao = versao, .turma = GenerateListagemTurmas()}
    End Function

    ''' <summary>
    ''' Saves and returns a new export record of AnoExportar for the moment, dated today. It is
    ''' saved before any student is read, so it stays even if the export fails later. Service2122
    ''' uses it too.
    ''' </summary>
    Friend Shared Function GuardaExportacao(momento As Integer, versao As String, responsavel As String, email As String, telefone As String, fax As String) As DALENSINOBASICO.ExportacaoMISI
        Dim exportacao As New DALENSINOBASICO.ExportacaoMISI With {.Momento = momento, .VersaoSoftware = versao, .NomeResponsavel = responsavel, .EmailResponsavel = email,
            .TelefoneResponsavel = telefone, .FaxResponsavel = fax, .AnoLectivoInteiro = AnoExportar, .DataEnvio = Now.Date}
        exportacao.Save()
        Return exportacao
    End Function

    ''' <summary>
    ''' The grouping code of the school with key 1, padded with zeros to 6 digits.
    ''' </summary>
    Friend Shared Function CodigoAgrupamento() As String
        Return UtilXml.ColocaZerosAEsquerda(New GLOBAL_.ExportacaoMISIService().VerificaCodigoEscolaCodigoAgrupamento(New DALIDENT.Escola(1).CodigoEscola), 6)
    End Function

#End Region

#Region "Consultas"

    ''' <summary>
    ''' Identity rows of the given students; Nascimento is read as dd-mm-yyyy text (style 105).
    ''' Service2122 reads the same columns.
    ''' </summary>
    Friend Function GetIdentificacoes(lId As IEnumerable(Of Integer)) As DataTable
        Dim sqlText As String = DALIDENT.DB.Select(DALIDENT.IdentAluno.Columns.Pk_IdentAluno, DALIDENT.IdentAluno.Columns.Nome, DALIDENT.IdentAluno.Columns.Id_TipoDocIdent,
            DALIDENT.IdentAluno.Columns.OutroDocIdent, DALIDENT.IdentAluno.Columns.Data_Bi, "CONVERT(DATETIME," & DALIDENT.IdentAluno.Columns.Nascimento & ", 105) AS Nascimento",
            DALIDENT.IdentAluno.Columns.Sexo, DALIDENT.IdentAluno.Columns.SubsidioEntidade, DALIDENT.IdentAluno.Columns.SubsidioNumero, DALIDENT.IdentAluno.Columns.Id_NaturalidadePais,
            DALIDENT.IdentAluno.Columns.Id_Nacionalidade, DALIDENT.IdentAluno.Columns.TELEFONE1, DALIDENT.IdentAluno.Columns.Email, DALIDENT.IdentAluno.Columns.Residencia,
            DALIDENT.IdentAluno.Columns.Id_Codigo_Postal, DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia, DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai,
            DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai, DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai, DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai,
            DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai, DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae, DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae,
            DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae, DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae, DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae,
            DALIDENT.IdentAluno.Columns.NumeroProcesso, DALIDENT.IdentAluno.Columns.Falecido_Pai, DALIDENT.IdentAluno.Columns.Falecido_Mae, DALIDENT.IdentAluno.Columns.NFiscal,
            DALIDENT.IdentAluno.Columns.N_Benef, DALIDENT.IdentAluno.Columns.Id_Servico_Social, DALIDENT.IdentAluno.Columns.NumUnicoMISI).From(DALIDENT.IdentAluno.Schema).BuildSqlStatement()
        ' -1 keeps the IN list valid when no id is given.
        sqlText &= " Where " & DALIDENT.IdentAluno.Columns.Pk_IdentAluno & " IN (" & lId.DefaultIfEmpty(-1).ToCsv & ")"
        Dim dt = SQL.Q(BdItem.DB_IDENT_Normal, sqlText, SQL.EmptyParam)
        dt.UnNullify()
        Return dt
    End Function

    Friend Function GetEEs(lIdEE As IEnumerable(Of Integer)) As DataTable
        Dim sqlText As String = DALIDENT.DB.Select(DALIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao, DALIDENT.EncarregadoEducacao.Columns.Tipo,
            DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade, DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade, DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional,
            DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao, DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego, DALIDENT.EncarregadoEducacao.Columns.Nome,
            DALIDENT.EncarregadoEducacao.Columns.IdTipoDoc, DALIDENT.EncarregadoEducacao.Columns.DocIdent, DALIDENT.EncarregadoEducacao.Columns.DataNascimento,
            DALIDENT.EncarregadoEducacao.Columns.Sexo, DALIDENT.EncarregadoEducacao.Columns.Nif, DALIDENT.EncarregadoEducacao.Columns.Residencia,
            DALIDENT.EncarregadoEducacao.Columns.Fk_CodigoPostal, DALIDENT.EncarregadoEducacao.Columns.Fk_Freguesia, DALIDENT.EncarregadoEducacao.Columns.Fk_Concelho,
            DALIDENT.EncarregadoEducacao.Columns.Fk_Distrito, DALIDENT.EncarregadoEducacao.Columns.Telefone, DALIDENT.EncarregadoEducacao.Columns.Email
            ).From(DALIDENT.EncarregadoEducacao.Schema).BuildSqlStatement()
        sqlText &= " Where " & DALIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao & " IN (" & lIdEE.DefaultIfEmpty(-1).ToCsv & ")"
        Dim dt = SQL.Q(BdItem.DB_IDENT_Normal, sqlText, SQL.EmptyParam)
        dt.UnNullify()
        Return dt
    End Function

    ''' <summary>
    ''' Type 4 (justified) absences per student and vocational module in the export window, keyed
    ''' "aluno#módulo"; the counterpart of GetFaltasInjustificadasModulos.
    ''' </summary>
    Private Function GetFaltasJustificadasModulos(lIdMatriculas As IEnumerable(Of Integer)) As Dictionary(Of String, Integer)
        Return ContaFaltas(Of String)(lIdMatriculas, 4, True, True)
    End Function

    ''' <summary>
    ''' Counts absences of one type (1 unjustified, 4 justified) of the given enrolments, per
    ''' enrolment line, or per student and vocational module (key "aluno#módulo", e.g. "1523#87")
    ''' when porModulo. With naJanela only absences dated from DataInicioExportacao to
    ''' DataExportacao, both included, count. Keys without absences are missing, read as 0.
    ''' </summary>
    Friend Shared Function ContaFaltas(Of TKey)(lIdMatriculas As IEnumerable(Of Integer), tipoFalta As Integer, naJanela As Boolean, porModulo As Boolean) As Dictionary(Of TKey, Integer)
        Dim chave = If(porModulo, "CAST(" & DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " AS VARCHAR) + '#' + CAST(" & DALENSINOBASICO.MatriculaFaltum.Columns.Fk_MatrizModuloVocacional & " AS VARCHAR)", DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula)
        Dim grupo = If(porModulo, DALENSINOBASICO.Matricula.Columns.Fk_Aluno & ", " & DALENSINOBASICO.MatriculaFaltum.Columns.Fk_MatrizModuloVocacional, DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula)
        Dim sqlText = "SELECT " & chave & " ID, COUNT(" & DALENSINOBASICO.MatriculaFaltum.Columns.Fk_TipoFalta & ") N FROM " & DALENSINOBASICO.Tables.LinhaMatricula &
            If(porModulo, " JOIN " & DALENSINOBASICO.Tables.Matricula & " ON " & DALENSINOBASICO.LinhaMatricula.Columns.Fk_Matricula & " = " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula, "") &
            " JOIN " & DALENSINOBASICO.Tables.MatriculaFaltum & " ON " & DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & DALENSINOBASICO.MatriculaFaltum.Columns.Fk_LinhaMatricula &
            " WHERE " & DALENSINOBASICO.MatriculaFaltum.Columns.Fk_TipoFalta & " = @TipoFalta AND " & DALENSINOBASICO.LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.DefaultIfEmpty(-1).ToCsv & ")" &
            If(naJanela, " AND " & DALENSINOBASICO.MatriculaFaltum.Columns.DataFalta & " BETWEEN @DataInicioExportacao AND @DataExportacao", "") & " GROUP BY " & grupo
        Return SQL.Q(BdItem.InovarDb, sqlText, SQL.Parameter("TipoFalta", tipoFalta), SQL.Parameter("DataInicioExportacao", DataInicioExportacao.Date),
                     SQL.Parameter("DataExportacao", DataExportacao.Date)).ToDictionary(Of TKey, Integer)("ID", "N")
    End Function

    ''' <summary>
    ''' The export year's classes with vocational modules, with the MISI code and parameter of each
    ''' curricular matrix, for subjects flagged for export.
    ''' </summary>
    Friend Function GetEquivalenciasMISIVocacional() As DataTable
        Dim query = "SELECT DISTINCT " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & ", " & DALENSINOBASICO.Turma.Columns.Pk_Turma & ", " & DALENSINOBASICO.Turma.Columns.Designacao & ", " &
            DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI & ", " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI &
            " FROM " & DALENSINOBASICO.Tables.MatrizModuloVocacional & " v JOIN " & DALENSINOBASICO.Tables.MatrizCurricular & " ON v." & DALENSINOBASICO.MatrizModuloVocacional.Columns.Fk_MatrizCurricular & " = " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular &
            " JOIN " & DALENSINOBASICO.Tables.OfertaCurricular & " m ON " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & " = m." & DALENSINOBASICO.OfertaCurricular.Columns.Fk_MatrizCurricular &
            " JOIN " & DALENSINOBASICO.Tables.Turma & " t ON m." & DALENSINOBASICO.OfertaCurricular.Columns.Fk_Turma & " = " & DALENSINOBASICO.Turma.Columns.Pk_Turma &
            " JOIN " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI & " d ON " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & " = d." & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_MatrizCurricular &
            " AND " & DALENSINOBASICO.Turma.Columns.Pk_Turma & " = d." & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_Turma &
            " WHERE " & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @AnoExportar AND " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " = 1"
        Return SQL.Q(BdItem.InovarDb, query, SQL.Parameter("AnoExportar", AnoExportar))
    End Function

#End Region

#Region "Códigos MISI"

    ''' <summary>
    ''' Maps the ASE bracket text by its ending: A gives 2, B gives 1, and C or any text with "SE"
    ''' gives 3 from 2020 on. Nothing or any other text gives 0.
    ''' </summary>
    Friend Function GetIDEscalao(anoLetivo As Integer, escalao As String) As Integer
        If escalao Is Nothing Then Return 0
        If escalao.ToUpper.EndsWith("A") Then Return 2
        If escalao.ToUpper.EndsWith("B") Then Return 1
        If (escalao.ToUpper.EndsWith("C") OrElse escalao.ToUpper.Contains("SE")) AndAlso anoLetivo > 2019 Then Return 3
        Return 0
    End Function

    ''' <summary>
    ''' MISI situation of an enrolment outside moment 4. Situation 4 (dropped out) gives 11 under
    ''' 18 years of age at dataSituacao and 9 from 18 on; unknown ids give 1.
    ''' </summary>
    Friend Function GetSituacaoAluno(idSit As Integer, nascimento As Date, dataSituacao As Date, cei As Boolean) As Integer
        Select Case idSit
            Case 2 : Return 7
            Case 3 : Return 8
            Case 4 : Return If(CalculaIdade(nascimento, dataSituacao) < 18, 11, 9)
            Case 10 : Return 6
            Case 11 : Return 15
            Case Else : Return 1
        End Select
    End Function

    ''' <summary>
    ''' MISI situation at moment 4. Situations 2, 3, 4, 10 and 11 map as in GetSituacaoAluno; any
    ''' other is decided by the year, then by idAverb (years 14 to 16) or by the outcome text, with
    ''' cei giving 13 (passed) or 14.
    ''' </summary>
    Friend Function GetSituacaoMomento4(idSit As Integer, transitaExtenso As String, idAverb As Integer, idAno As Integer, cei As Boolean, nascimento As Date, dataSituacao As Date) As Integer
        If idSit.IsIn(2, 3, 4, 10, 11) Then Return GetSituacaoAluno(idSit, nascimento, dataSituacao, cei)
        ' Pre-school years and exam-only years always give 10.
        If idAno.IsIn(1, 2, 3, 4, 18, 21, 42) Then Return 10
        ' For these years an unknown outcome gives 5 instead of 3.
        Dim semAprovacao = If(idAno.IsIn(8, 10, 13, 16, 19, 20, 22, 23, 43, 44, 45, 47, 48, 49, 51, 53, 56, 59, 62), 5, 3)
        Dim texto = If(transitaExtenso, "").ToUpperInvariant

        If idAverb <> 0 AndAlso idAno.IsIn(14, 15, 16) Then
            If cei Then Return If(idAverb.IsIn(1, 3), 13, 14)
            Select Case idAverb
                Case 1 : Return 2
                Case 2 : Return 3
                Case 3 : Return 4
                Case 4 : Return 5
                Case Else : Return semAprovacao
            End Select
        End If

        If cei Then Return If(texto.IsIn("TRANSITA", "APROVADO"), 13, 14)
        ' In years 48 to 62 only a final outcome closes the year; anything else is still being
        ' assessed (10).
        If idAno >= 48 AndAlso idAno <= 62 AndAlso Not texto.IsIn("APROVADO", "NÃO APROVADO", "CONCLUIU", "NÃO CONCLUIU") Then Return 10

        Select Case texto
            Case "TRANSITA" : Return 2
            Case "NÃO TRANSITA" : Return 3
            Case "APROVADO", "CONCLUIU" : Return 4
            Case "NÃO APROVADO", "NÃO CONCLUIU" : Return 5
            Case "CERTIFICADO ESCOLAR" : Return 12
            Case "EM PROC. AVALIAÇÃO" : Return 10
            Case Else : Return semAprovacao
        End Select
    End Function

    ''' <summary>
    ''' Completed years at outraData: born 10 May, it is one less through 9 May.
    ''' </summary>
    Private Function CalculaIdade(dn As Date, outraData As Date) As Integer
        Dim idade = outraData.Year - dn.Year
        If outraData.Month < dn.Month OrElse (outraData.Month = dn.Month AndAlso outraData.Day < dn.Day) Then idade -= 1
        Return idade
    End Function

    ''' <summary>
    ''' The lookup lists below are loaded filtered by their key, so each id is matched on that key.
    ''' An id not in the list gives the MISI default: kinship 99, employment 8, profession "9998",
    ''' education 98, nationality "".
    ''' </summary>
    Friend Function GetParentesco(id As Integer, parentescos As List(Of DALMISI.Parentesco_Misi)) As Integer
        Dim p = parentescos.Find(Function(x) x.Pk_ParentescoMISI = id)
        Return If(p Is Nothing, 99, p.CodPar)
    End Function

    Friend Function GetSituacaoEmprego(id As Integer, sitEmprego As List(Of DALMISI.SituacaoEmprego_Misi)) As Integer
        Dim s = sitEmprego.Find(Function(x) x.Pk_SituacaoEmpregoMISI = id)
        Return If(s Is Nothing, 8, s.CodSitEmp)
    End Function

    Friend Function GetProfissao(id As Integer, profissoes As List(Of DALMISI.Profissao_Misi)) As String
        Dim p = profissoes.Find(Function(x) x.Pk_ProfissaoMISI = id)
        Return If(p Is Nothing, "9998", p.CodProf)
    End Function

    Friend Function GetFormacaoAcademica(id As Integer, fAcademica As List(Of DALMISI.FormacaoAcademica_Misi)) As Integer
        Dim f = fAcademica.Find(Function(x) x.Pk_FormacaoAcademicaMISI = id)
        Return If(f Is Nothing, 98, f.CodFormacao)
    End Function

    Friend Function GetNacionalidade(id As Integer, nacionalidades As List(Of DALMISI.Nacionalidade_Misi)) As String
        Dim n = nacionalidades.Find(Function(x) x.Pk_NacionalidadeMISI = id)
        Return If(n Is Nothing, "", n.Sigla)
    End Function

    ''' <summary>
    ''' (freguesia, concelho, distrito) codes of a parish: "110608" gives ("110608", "1106", "11").
    ''' An unknown parish gives three empty strings.
    ''' </summary>
    Public Function GetDistritoConcelhoFreguesia(idFreguesia As Integer, freguesias As List(Of DALMISI.Freguesias_Misi)) As Tuple(Of String, String, String)
        Return New Service2324().GetDistritoConcelhoFreguesia(idFreguesia, freguesias)
    End Function

    ''' <summary>
    ''' The MISI code of a district, or "" when it is not in the list.
    ''' </summary>
    Public Function GetDistrito(idDistrito As Integer, distritos As List(Of DALMISI.Distritos_Misi)) As String
        Dim d = distritos.Find(Function(x) x.Pk_DistritosMISI = idDistrito)
        Return If(d Is Nothing, "", d.CodDistrito)
    End Function

    ''' <summary>
    ''' The MISI code of a municipality, or "" when it is not in the list.
    ''' </summary>
    Public Function GetConcelho(idConcelho As Integer, concelhos As List(Of DALMISI.Concelhos_Misi)) As String
        Dim c = concelhos.Find(Function(x) x.Pk_ConcelhosMISI = idConcelho)
        Return If(c Is Nothing, "", c.CodConcelho)
    End Function

    ''' <summary>
    ''' "Codigo-CP3 Localidade" of a postal code, e.g. "1000-001 Lisboa"; Service2324 matches on the
    ''' same Id the lists are loaded by.
    ''' </summary>
    Public Function GetFullCP(idCP As Integer, lCPs As List(Of DALMISI.T_Codigos_Postai)) As String
        Return New Service2324().GetFullCP(idCP, lCPs)
    End Function

    Public Function DaDigitoBI(bi As String) As Integer
        Return New Service().DaDigitoBI(bi)
    End Function

    ''' <summary>
    ''' {check digits, number} of a citizen card number.
    ''' </summary>
    Public Function DaControloCC(nDoc As String) As List(Of String)
        Return New Service().DaControloCC(nDoc)
    End Function

    Friend Function GetAno(id As Integer) As String
        Return New DALIDENT.NomeAnoEscolar(id).NomeAbreviadoParaTurma
    End Function

#End Region

End Class
