Imports System.Data.SqlClient
Imports ExportacaoMISI.DadosBase
Imports ExportacaoMISI.Exports
Imports ExportacaoMISI.MomentoXInfo.AlunosExportacaoMomentoX
Imports ExportacaoMISI.Parameters
Imports InovarDal
Imports InovarDal.DALMISI
Imports InovarDal.DALIDENT
Imports InovarExportacaoMISI
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Types
Imports InovarServices.EnsinoBasico.Vocacional


Partial Public Class Service

#Region "Utils Exportações"


    ''' <summary>
    ''' Retorna o determinado codigo de formação em texto através do seu indice
    ''' </summary>
    ''' <param name="id">indice do codigo na tabela FormacaoAcademica_</param>
    ''' <returns></returns>
    ''' <remarks>2018.06.28 updated to V2</remarks>
    Private Function GetFormacaoAcademica(id As Integer, fAcademica As List(Of FormacaoAcademica_Misi)) As Integer

        Dim fA = fAcademica.Find(Function(f) f.Pk_FormacaoAcademicaMISI = id)

        ' An id missing from the list yields 98 instead of failing.
        If fA Is Nothing Then Return 98

        Return fA.CodFormacao

    End Function

    ''' <summary>
    ''' Retorna a sigla de pais de uma determinada nacionalidade identificada pelo indice
    ''' </summary>
    ''' <param name="id">indice da nacionalidade</param>
    ''' <returns></returns>
    ''' <remarks>2018.06.28 updated to V2</remarks>
    Private Function GetNacionalidade(id As Integer, nacionalidades As List(Of Nacionalidade_Misi)) As String

        Dim nac = nacionalidades.Find(Function(f) f.Pk_NacionalidadeMISI = id)

        If nac Is Nothing Then Return ""

        Return nac.Sigla

    End Function

    ''' <summary>
    ''' Retorna o código do codigo universal de uma freguesia
    ''' </summary>
    ''' <param name="idFreguesia"></param>
    ''' <returns>string com concelho + freguesia | concelho | Distrito</returns>
    ''' <remarks>2018.06.28 updated to V2</remarks>
    Private Function GetDistritoConcelhoFreguesia(idFreguesia As Integer, freguesias As List(Of Freguesias_Misi)) As Tuple(Of String, String, String)

        Dim item = freguesias.Find(Function(f) f.Pk_FreguesiasMISI = idFreguesia)

        ' An unknown id gives three empty strings rather than Nothing.
        If item Is Nothing Then Return New Tuple(Of String, String, String)("", "", "")

        ' Concelho and distrito are the first 4 and 2 characters of the parish code, e.g. "110608"
        ' gives ("110608", "1106", "11").
        Return New Tuple(Of String, String, String)(item.CodFreg, Left(item.CodFreg, 4), Left(item.CodFreg, 2))

    End Function

    ''' <summary>
    ''' Retorna um codigo de postal + localidade com os dados de um determinado Codigo Posta indicado pelo seu Id
    ''' </summary>
    ''' <param name="idCP">Id do codigo postal</param>
    ''' <returns></returns>
    ''' <remarks>2018.06.28 updated to V2</remarks>
    Private Function GetFullCP(idCP As Integer, lCPs As List(Of T_Codigos_Postai)) As String

        Dim item = lCPs.Find(Function(cp) cp.Id = idCP)

        If item Is Nothing Then Return ""

        Dim full = item.Codigo
        ' Without CP3 the result is "Codigo Localidade"; with it, "1000" and "001" give "1000-001
        ' Localidade".
        If Not item.CP3 Is Nothing Then full += "-" + item.CP3

        Return full + " " + item.Localidade

    End Function

    ''' <summary>
    ''' Determinar digito de BI para criar Id de Aluno unico
    ''' </summary>
    ''' <param name="bi">Numero de Bi</param>
    ''' <returns>numero com o digito de controlo do bi</returns>
    ''' <remarks></remarks>
    Public Function DaDigitoBI(bi As String) As Integer

        Dim soma, codControlo As Integer
        Dim bistr As String

        Dim i As Integer
        bistr = Trim(bi)


        ' Only 8 or 9 characters after trimming are accepted; anything else returns -1.
        If (bistr.Length < 8) OrElse (bistr.Length > 9) Then
            Return -1
        End If

        soma = 0

        For i = 0 To bistr.Length - 1

            ' Reads from the rightmost character, so the last digit gets weight 2 and each digit
            ' to its left one more.
            Dim a As String = bistr(bistr.Length - (i + 1)).ToString

            If Not IsNumeric(a) Then

                Return -1 '"Numero BI inválido"
            Else

                soma = soma + (CInt(a) * (i + 2))

            End If

        Next

        ' Distance from soma up to the next multiple of 11. For example, "12345678" gives soma
        ' 156, the next multiple is 165, so the digit is 9. An exact multiple gives 11.
        codControlo = (Math.Floor(soma / 11) + 1) * 11 - soma
        ' Both 10 and 11 become 0, so the result is always 0..9, or -1 for invalid input.
        If codControlo > 9 Then
            codControlo = 0
        End If
        Return codControlo

    End Function


    ''' <summary>
    ''' determinada o codigo de controlo e o numero do cartao de cidadao
    ''' </summary>
    ''' <param name="nDoc">Numero de documento completo</param>
    ''' <returns>[0] é o codigo [1] é o numero</returns>
    ''' <remarks></remarks>
    Public Function DaControloCC(nDoc As String) As List(Of String)

        Dim ct, id As New List(Of String)
        Dim ccComp As String
        Dim index As Integer
        Dim nDoc_ As String

        ccComp = nDoc.Trim

        index = ccComp.Length

        ' Shorter input is not split: index 0 is empty and index 1 holds the trimmed text, so
        ' callers always get two items.
        If Not index >= 12 Then
            ct.Add("")
            id.Add(ccComp)
            Dim lista As New List(Of String)
            lista.AddRange(ct)
            lista.AddRange(id)
            Return lista
        End If

        ' The 12-character minimum was checked before spaces are removed here, so spaces count
        ' towards it.
        nDoc_ = ccComp.Replace(" ", "")

        ' The last 4 characters go to index 0 and the rest to index 1, e.g. "12345678 9ZZ4" gives
        ' "9ZZ4" and "12345678".
        Dim idCC As String = Right(nDoc_, 4)

        Dim ctCC As String = nDoc_.Replace(idCC, "")

        ct.Add(idCC)
        id.Add(ctCC)

        Dim ccLista = ct.Concat(id).ToList()

        Return ccLista

    End Function

    Public Shared Function DaIdMatriculaMISIStringToInteger(idMatriculaStr As String, Optional separador As String = "-") As Integer
        Dim defaultResult = 0
        ' Empty, blank or "0" input maps to 0, the same value used for unparsable ids.
        If (String.IsNullOrWhiteSpace(idMatriculaStr) OrElse idMatriculaStr = "0") Then Return defaultResult

        If idMatriculaStr.Contains(separador) Then
            'modeling: xxxx-2
            Dim idMatriculaPart = idMatriculaStr.Split(CChar(separador))(1)
            If (idMatriculaPart Is Nothing) Then Return defaultResult

            ' Only the part after the first separator counts, without leading zeros, so "1234-007"
            ' yields 7.
            idMatriculaPart = idMatriculaPart.TrimStart("0"c)

            If (Not idMatriculaPart.IsInteger) Then Return defaultResult

            defaultResult = CInt(idMatriculaPart)
        End If

        'modeling: 2
        If idMatriculaStr.IsInteger Then defaultResult = CInt(idMatriculaStr)

        ' A plain integer such as "2" is also taken as is; anything unparsable ends as 0.
        Return defaultResult
    End Function

#End Region

#Region "V 2018"

    Private Function GetAno(id As Integer) As String

        Return New NomeAnoEscolar(id).NomeAbreviadoParaTurma

    End Function

    ''' <summary>
    ''' Retorna uma lista com as equivalencias  entre as Turma , Modulo Vocacional e o codigo de identificação na MISI
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetEquivalenciasMISIVocacional() As DataTable

        Dim query As String

        ' DISTINCT because a matriz with several vocational modules would otherwise repeat each
        ' turma row; only the export year and subjects marked for export are kept.
        query = "SELECT DISTINCT " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & "," &
            DALENSINOBASICO.Turma.Columns.Pk_Turma & ", " & DALENSINOBASICO.Turma.Columns.Designacao & ", " &
            DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI & ", " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI & " FROM " &
            DALENSINOBASICO.Tables.MatrizModuloVocacional & " v JOIN " & DALENSINOBASICO.Tables.MatrizCurricular & " ON v." &
            DALENSINOBASICO.MatrizModuloVocacional.Columns.Fk_MatrizCurricular & " = " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular &
            " JOIN " & DALENSINOBASICO.Tables.OfertaCurricular & " m ON " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & " = m." & DALENSINOBASICO.OfertaCurricular.Columns.Fk_MatrizCurricular &
            " JOIN " & DALENSINOBASICO.Tables.Turma & " t ON m." & DALENSINOBASICO.OfertaCurricular.Columns.Fk_Turma & " = " & DALENSINOBASICO.Turma.Columns.Pk_Turma &
            " JOIN " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI & " d ON " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & " = d." & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_MatrizCurricular &
            " AND " & DALENSINOBASICO.Turma.Columns.Pk_Turma & " = d." & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_Turma &
            " WHERE " & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @AnoExportar AND " &
            DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " = 1"

        Return SQL.Q(BdItem.InovarDb, query, SQL.Parameter("AnoExportar", SharedVars.AnoExportar))

    End Function

#End Region

End Class
