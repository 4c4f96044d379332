' Validates, for one school year, student identification records, teachers' tax numbers and class
' setup, and returns dictionaries that map each failing record to its list of error codes. Student
' checks take the distinct students enrolled for a year and moment and load their identification
' rows in batches. Each row then runs through field checks that read the reference lists
' ValidaIdentificacoesAlunos stores in the instance fields, so those checks only work after that
' method has set them. Teacher validation is a two-step query across the teaching and identity
' databases. Class validation merges four independent queries into one error list per class.
Imports Subsonic
Imports System.Data.SqlClient
Imports InovarServices.GLOBAL_
Imports InovarDal.DALMISI
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarServices
Imports InovarDal
Imports InovarMais.Core.Extensions.Data
Public Class Validacao

    ''' <summary>
    ''' Reference lists that the Check methods search with Find. They stay Nothing until
    ''' ValidaIdentificacoesAlunos assigns them, and each call replaces the lists left by the
    ''' previous call.
    ''' </summary>
    Private nacionalidades As List(Of Nacionalidade_Misi)
    Private freguesias As List(Of Freguesias_Misi)
    Private formAcademica As List(Of FormacaoAcademica_Misi)
    Private profissao As List(Of Profissao_Misi)
    Private sitEmprego As List(Of SituacaoEmprego_Misi)

    ''' <summary>
    ''' Stores the five lookup lists, reduces the year/moment enrolment rows to distinct FK_Aluno
    ''' keys and validates those students. Only students with at least one failed check appear in
    ''' the returned dictionary.
    ''' </summary>
    Public Function ValidaIdentificacoesAlunos(ByVal ano As Integer, ByVal momento As Integer, ByVal nacionalidades As List(Of Nacionalidade_Misi), ByVal freguesias As List(Of Freguesias_Misi), ByVal formAcademica As List(Of FormacaoAcademica_Misi), ByVal profissao As List(Of Profissao_Misi), ByVal sitEmprego As List(Of SituacaoEmprego_Misi)) As Dictionary(Of DALIDENT.IdentAluno, List(Of ErroValidacao))
        Me.nacionalidades = nacionalidades
        Me.freguesias = freguesias
        Me.formAcademica = formAcademica
        Me.profissao = profissao
        Me.sitEmprego = sitEmprego

        ' A student with several enrolment rows yields one key here, so each student is validated
        ' and reported once.
        Dim aux = DataTables.Distinct(New Service().GetMatriculasBasico(ano, momento), "FK_Aluno")

        Return ValidaIdentificacoes(aux)
    End Function

    ''' <summary>
    ''' Loads the IdentAluno rows for the given keys and runs all nineteen checks on each row.
    ''' Errors are appended in a fixed order: the student's own fields first, then the mother's,
    ''' then the father's.
    ''' </summary>
    Private Function ValidaIdentificacoes(ByVal lIdent As List(Of Integer)) As Dictionary(Of DALIDENT.IdentAluno, List(Of ErroValidacao))
        Dim dic As New Dictionary(Of DALIDENT.IdentAluno, List(Of ErroValidacao))

        ' With no keys there is nothing to load, so the empty dictionary is returned without
        ' touching the database.
        If lIdent.Count = 0 Then Return dic

        Dim listaIdent As New List(Of DALIDENT.IdentAluno)
        Dim util As New UtilService
        ' The keys go to the IN query in the groups that GetSplittedList returns for the argument
        ' 2000. Rows from every group are appended to one list, and keys with no matching row
        ' simply produce no entry.
        For Each iLista In util.GetSplittedList(lIdent, 2000)
            listaIdent.AddRange(New DALIDENT.IdentAlunoCollection().Where(DALIDENT.IdentAluno.Columns.Pk_IdentAluno, Comparison.In, iLista).Load.GetList)
        Next

        For Each ident As DALIDENT.IdentAluno In listaIdent

            Dim listaErros As New List(Of ErroValidacao)

            If Not CheckNome(ident) Then
                listaErros.Add(ErroValidacao.Nome)
            End If
            If Not CheckSexo(ident) Then
                listaErros.Add(ErroValidacao.Sexo)
            End If
            If Not CheckDataNascimento(ident) Then
                listaErros.Add(ErroValidacao.DataNascimento)
            End If
            If Not CheckTipoIdentificacao(ident) Then
                listaErros.Add(ErroValidacao.TipoIdentificacao)
            End If
            If Not CheckNumeroIdentificacao(ident) Then
                listaErros.Add(ErroValidacao.NumeroIdentificacao)
            End If
            If Not CheckNumeroSGASS(ident) Then
                listaErros.Add(ErroValidacao.NumeroSGASS)
            End If
            If Not CheckNacionalidade(ident) Then
                listaErros.Add(ErroValidacao.Nacionalidade)
            End If
            If Not CheckNaturalidade(ident) Then
                listaErros.Add(ErroValidacao.Naturalidade)
            End If
            If Not CheckFreguesia(ident) Then
                listaErros.Add(ErroValidacao.Freguesia)
            End If
            If Not CheckNacionalidadeMae(ident) Then
                listaErros.Add(ErroValidacao.NacionalidadeMae)
            End If
            If Not CheckNaturalidadeMae(ident) Then
                listaErros.Add(ErroValidacao.NaturalidadeMae)
            End If
            If Not CheckFormacaoAcademicaMae(ident) Then
                listaErros.Add(ErroValidacao.FormacaoAcademicaMae)
            End If
            If Not CheckProfissaoMae(ident) Then
                listaErros.Add(ErroValidacao.ProfissaoMae)
            End If
            If Not CheckSituacaoEmpregoMae(ident) Then
                listaErros.Add(ErroValidacao.SituacaoEmpregoMae)
            End If
            If Not CheckNacionalidadePai(ident) Then
                listaErros.Add(ErroValidacao.NacionalidadePai)
            End If
            If Not CheckNaturalidadePai(ident) Then
                listaErros.Add(ErroValidacao.NaturalidadePai)
            End If
            If Not CheckFormacaoAcademicaPai(ident) Then
                listaErros.Add(ErroValidacao.FormacaoAcademicaPai)
            End If
            If Not CheckProfissaoPai(ident) Then
                listaErros.Add(ErroValidacao.ProfissaoPai)
            End If
            If Not CheckSituacaoEmpregoPai(ident) Then
                listaErros.Add(ErroValidacao.SituacaoEmpregoPai)
            End If


            ' A student whose checks all pass is left out, so the caller can treat dictionary
            ' membership as "has errors".
            If (listaErros.Count <> 0) Then
                dic.Item(ident) = listaErros
            End If

        Next
        Return dic
    End Function
#Region "Checks"
    ''' <summary>
    ''' Fails on Nothing or on text that trims to empty. For example, "   " trims to "" and fails.
    ''' </summary>
    Private Function CheckNome(ByVal i As DALIDENT.IdentAluno) As Boolean
        If i.Nome Is Nothing Then
            Return False
        ElseIf (i.Nome.Trim = "") Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only presence is checked. Any non-blank value passes, and it is not compared with a list of
    ''' allowed codes.
    ''' </summary>
    Private Function CheckSexo(ByVal i As DALIDENT.IdentAluno) As Boolean
        If i.Sexo Is Nothing Then
            Return False
        ElseIf (i.Sexo.Trim = "") Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fails when the record has no birth date. Otherwise the value must also be accepted by
    ''' IsDate.
    ''' </summary>
    Private Function CheckDataNascimento(ByVal i As DALIDENT.IdentAluno) As Boolean
        If Not i.NascimentoHasValue Then
            Return False
        ElseIf Not IsDate(i.Nascimento) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Zero means no document type was chosen; any non-zero type passes here.
    ''' </summary>
    Private Function CheckTipoIdentificacao(ByVal i As DALIDENT.IdentAluno) As Boolean
        If (i.Id_TipoDocIdent = 0) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A blank number fails for every document type. Once the number is non-blank, types other than
    ''' 1 and 5 pass without further checks. Type 1 numbers go through VerificaBIValido and type 5
    ''' numbers through VerificaCCValido.
    ''' </summary>
    Private Function CheckNumeroIdentificacao(ByVal i As DALIDENT.IdentAluno) As Boolean
        If i.OutroDocIdent Is Nothing Then
            Return False
        ElseIf i.OutroDocIdent.Trim = "" Then
            Return False
        End If
        If Not IsIn(i.Id_TipoDocIdent, 1, 5) Then
            Return True
        End If
        If i.Id_TipoDocIdent = 1 Then
            Return VerificaBIValido(i.OutroDocIdent)
        End If
        If i.Id_TipoDocIdent = 5 Then
            Return VerificaCCValido(i.OutroDocIdent)
        End If

        Return False

    End Function

    ''' <summary>
    ''' Requires a non-blank value of exactly 11 characters, and the characters themselves are not
    ''' checked. Length is measured before trimming: "12345678901" passes, while "1234567890" (10
    ''' characters) fails, and so does a 10-digit value padded to 11 with a space.
    ''' </summary>
    Private Function CheckNumeroSGASS(ByVal i As DALIDENT.IdentAluno) As Boolean
        If i.SubsidioNumero Is Nothing Then
            Return False
        ElseIf i.SubsidioNumero.Trim = "" Then
            Return False
        ElseIf i.SubsidioNumero.Length <> 11 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Zero means unset and fails. Any other id must equal some Pk_NacionalidadeMISI in the
    ''' nationalities list, which is searched linearly once per student.
    ''' </summary>
    Private Function CheckNacionalidade(ByVal i As DALIDENT.IdentAluno) As Boolean
        If (i.Id_Nacionalidade = 0) Then
            Return False
        ElseIf nacionalidades.Find(Function(x) x.Pk_NacionalidadeMISI = i.Id_Nacionalidade) Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The country of birth is looked up in the same nationalities list as the nationality itself.
    ''' </summary>
    Private Function CheckNaturalidade(ByVal i As DALIDENT.IdentAluno) As Boolean
        If (i.Id_NaturalidadePais = 0) Then
            Return False
        ElseIf nacionalidades.Find(Function(x) x.Pk_NacionalidadeMISI = i.Id_NaturalidadePais) Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The parish of residence must be non-zero and present in the parish reference list.
    ''' </summary>
    Private Function CheckFreguesia(ByVal i As DALIDENT.IdentAluno) As Boolean
        If (i.Id_Freguesia_Residencia = 0) Then
            Return False
        ElseIf freguesias.Find(Function(x) x.Pk_FreguesiasMISI = i.Id_Freguesia_Residencia) Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Mother's nationality follows the same rule: non-zero and found in the nationalities list.
    ''' </summary>
    Private Function CheckNacionalidadeMae(ByVal i As DALIDENT.IdentAluno) As Boolean
        If (i.Id_Nacionalidade_Mae = 0) Then
            Return False
        ElseIf nacionalidades.Find(Function(x) x.Pk_NacionalidadeMISI = i.Id_Nacionalidade_Mae) Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Mother's country of birth is also resolved against the nationalities list.
    ''' </summary>
    Private Function CheckNaturalidadeMae(ByVal i As DALIDENT.IdentAluno) As Boolean
        If (i.Id_Naturalidade_Mae = 0) Then
            Return False
        ElseIf nacionalidades.Find(Function(x) x.Pk_NacionalidadeMISI = i.Id_Naturalidade_Mae) Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The mother's education level code must be non-zero and match a Pk_FormacaoAcademicaMISI.
    ''' </summary>
    Private Function CheckFormacaoAcademicaMae(ByVal i As DALIDENT.IdentAluno) As Boolean
        If (i.Codigo_Nivel_Mae = 0) Then
            Return False
        ElseIf formAcademica.Find(Function(x) x.Pk_FormacaoAcademicaMISI = i.Codigo_Nivel_Mae) Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The zero test reads Codigo_Prof_Mae, while the lookup matches Codigo_Socio_Mae against
    ''' Pk_ProfissaoMISI, so the result depends on both fields.
    ''' </summary>
    Private Function CheckProfissaoMae(ByVal i As DALIDENT.IdentAluno) As Boolean
        If (i.Codigo_Prof_Mae = 0) Then
            Return False
        ElseIf profissao.Find(Function(x) x.Pk_ProfissaoMISI = i.Codigo_Socio_Mae) Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The mother's employment situation must be non-zero and present in the employment situation
    ''' list.
    ''' </summary>
    Private Function CheckSituacaoEmpregoMae(ByVal i As DALIDENT.IdentAluno) As Boolean
        If (i.Id_SituacaoEmp_Mae = 0) Then
            Return False
        ElseIf sitEmprego.Find(Function(x) x.Pk_SituacaoEmpregoMISI = i.Id_SituacaoEmp_Mae) Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Father's nationality uses the same rule as the mother's, against the nationalities list.
    ''' </summary>
    Private Function CheckNacionalidadePai(ByVal i As DALIDENT.IdentAluno) As Boolean
        If (i.Id_Nacionalidade_Pai = 0) Then
            Return False
        ElseIf nacionalidades.Find(Function(x) x.Pk_NacionalidadeMISI = i.Id_Nacionalidade_Pai) Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Father's country of birth is resolved against the nationalities list.
    ''' </summary>
    Private Function CheckNaturalidadePai(ByVal i As DALIDENT.IdentAluno) As Boolean
        If (i.Id_Naturalidade_Pai = 0) Then
            Return False
        ElseIf nacionalidades.Find(Function(x) x.Pk_NacionalidadeMISI = i.Id_Naturalidade_Pai) Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The father's education level code must be non-zero and match a Pk_FormacaoAcademicaMISI.
    ''' </summary>
    Private Function CheckFormacaoAcademicaPai(ByVal i As DALIDENT.IdentAluno) As Boolean
        If (i.Codigo_Nivel_Pai = 0) Then
            Return False
        ElseIf formAcademica.Find(Function(x) x.Pk_FormacaoAcademicaMISI = i.Codigo_Nivel_Pai) Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The zero test reads Codigo_Prof_Pai, while the lookup matches Codigo_Socio_Pai against
    ''' Pk_ProfissaoMISI.
    ''' </summary>
    Private Function CheckProfissaoPai(ByVal i As DALIDENT.IdentAluno) As Boolean
        If (i.Codigo_Prof_Pai = 0) Then
            Return False
        ElseIf profissao.Find(Function(x) x.Pk_ProfissaoMISI = i.Codigo_Socio_Pai) Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The father's employment situation must be non-zero and present in the employment situation
    ''' list.
    ''' </summary>
    Private Function CheckSituacaoEmpregoPai(ByVal i As DALIDENT.IdentAluno) As Boolean
        If (i.Id_SituacaoEmp_Pai = 0) Then
            Return False
        ElseIf sitEmprego.Find(Function(x) x.Pk_SituacaoEmpregoMISI = i.Id_SituacaoEmp_Pai) Is Nothing Then
            Return False
        End If
        Return True
    End Function
#End Region
#Region "Tratar BI/CC"
    ''' <summary>
    ''' Computes a weighted sum of the digits read from right to left. Numbers of the wrong length
    ''' and numbers containing any non-digit return True before the sum is used.
    ''' </summary>
    Private Function VerificaBIValido(ByVal bi As String) As Boolean
        'Trim the BI
        bi = Trim(bi)
        'BI without 8/9 digits is not checked
        If bi.Length < 8 OrElse bi.Length > 9 Then
            Return True
        End If

        ' --------------------
        ' Check digit validation
        Dim c As Integer = 0

        Dim i As Integer
        ' When i is 0 the loop reads the last character with weight 2, and the weight rises by one
        ' per position leftwards. For "12345678" the products are 8*2, 7*3, 6*4, 5*5, 4*6, 3*7,
        ' 2*8 and 1*9, which total 156.
        For i = 0 To bi.Length - 1
            Dim digit = bi(bi.Length - (i + 1)).ToString

            If (Not IsNumeric(digit)) Then
                Return True
            Else
                c = c + CInt(digit) * (i + 2)
            End If
        Next

        ' This is the distance from c up to the next multiple of 11 above it. For c = 156, (14 +
        ' 1) * 11 - 156 = 9. For c = 154, an exact multiple, the result is 11.
        Dim ecdigit As Double = ((Math.Floor((c / 11)) + 1) * 11) - c
        ' Values of 10 or 11 are mapped to 0 before the membership test.
        Return IsIn(If(ecdigit > 9, 0, CInt(ecdigit)), 0, 1, 2, 3, 4, 5, 6, 7, 8, 9)
    End Function

    ''' <summary>
    ''' A mod-10 check over 12 characters in which letters count 10 to 35. Working from the
    ''' rightmost character, every second character is doubled, and any doubled value over 9 has 9
    ''' subtracted before it is added to the total.
    ''' </summary>
    Private Function VerificaCCValido(ByVal cc As String) As Boolean
        Dim total As Integer = 0 ' Total internal number
        Dim mult As Boolean = False ' Boolean multiplying each algorithm number by two
        Dim x As Integer

        ' Spaces are removed first, so a number typed in groups is still measured as 12
        ' characters.
        cc = cc.Replace(" ", "")
        ' CC without 12 digits is invalid
        If cc.Length <> 12 Then
            Return False
        End If

        ' GetNumberFromChar only knows upper-case letters, so lower-case input is converted here
        ' rather than rejected.
        cc = cc.ToUpper()

        Dim i As Integer
        For i = cc.Length - 1 To 0 Step -1
            x = GetNumberFromChar(cc(i))

            ' Any character outside 0-9 and A-Z makes the whole number invalid.
            If (x < 0) Then
                Return False
            End If

            ' mult starts False, so the rightmost character is added as-is and the one to its left
            ' is doubled. A doubled "A" gives 20 - 9 = 11, while an undoubled "A" adds 10.
            If (mult = True) Then
                x = (x * 2)
                If (x > 9) Then
                    x = x - 9
                End If
            End If

            total = total + x

            mult = Not mult
        Next i
        ' Returns Citizen Card validity
        Return (total Mod 10) = 0
    End Function

    ''' <summary>
    ''' Digits map to their own value and A to Z map to 10 to 35. Every other character, lower-case
    ''' letters included, yields -1, which the caller treats as invalid.
    ''' </summary>
    Private Function GetNumberFromChar(ByVal letter As Char) As Integer
        Select Case letter
            Case "0"c
                Return 0
            Case "1"c
                Return 1
            Case "2"c
                Return 2
            Case "3"c
                Return 3
            Case "4"c
                Return 4
            Case "5"c
                Return 5
            Case "6"c
                Return 6
            Case "7"c
                Return 7
            Case "8"c
                Return 8
            Case "9"c
                Return 9
            Case "A"c
                Return 10
            Case "B"c
                Return 11
            Case "C"c
                Return 12
            Case "D"c
                Return 13
            Case "E"c
                Return 14
            Case "F"c
                Return 15
            Case "G"c
                Return 16
            Case "H"c
                Return 17
            Case "I"c
                Return 18
            Case "J"c
                Return 19
            Case "K"c
                Return 20
            Case "L"c
                Return 21
            Case "M"c
                Return 22
            Case "N"c
                Return 23
            Case "O"c
                Return 24
            Case "P"c
                Return 25
            Case "Q"c
                Return 26
            Case "R"c
                Return 27
            Case "S"c
                Return 28
            Case "T"c
                Return 29
            Case "U"c
                Return 30
            Case "V"c
                Return 31
            Case "W"c
                Return 32
            Case "X"c
                Return 33
            Case "Y"c
                Return 34
            Case "Z"c
                Return 35
            Case Else
                Return -1
        End Select
    End Function
#End Region

    ''' <summary>
    ''' A plain data holder with no equality override, so every instance is a distinct dictionary
    ''' key.
    ''' </summary>
    Public Class Professor
        Public Property pk As Integer
        Public Property nome As String
        Public Property nif As String
    End Class


    ''' <summary>
    ''' First collects the distinct teacher keys linked to the year's classes through curricular
    ''' offer, shift offer and teacher offer. It then asks the identity database which of those
    ''' teachers have a tax number that is null, empty, not 9 characters long, or rejected by
    ''' ISNUMERIC. Each such teacher gets a single DocenteSemNIF error.
    ''' </summary>
    Public Function VerificaProfessoresSemNIF(ByVal ano As Integer) As Dictionary(Of Professor, List(Of ErroValidacao))

        Dim listaPkProfessor As List(Of Integer) = DataTables.Distinct(DALENSINOBASICO.DB.Select("DISTINCT " & DALENSINOBASICO.OfertaProfessor.Columns.Fk_Professor).From(DALENSINOBASICO.Turma.Schema).
                                  InnerJoin(DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn, DALENSINOBASICO.Turma.Pk_TurmaColumn).
                                  InnerJoin(DALENSINOBASICO.OfertaTurno.Fk_OfertaCurricularColumn, DALENSINOBASICO.OfertaCurricular.Pk_OfertaCurricularColumn).
                                  InnerJoin(DALENSINOBASICO.OfertaProfessor.Fk_OfertaTurnoColumn, DALENSINOBASICO.OfertaTurno.Pk_OfertaTurnoColumn).
                                  Where(DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(ano).ExecuteDataSet().Tables(0), DALENSINOBASICO.OfertaProfessor.Columns.Fk_Professor)

        ' The -1 placed before the keys keeps the IN list non-empty when the year has no teachers,
        ' so the query still runs as "IN (-1)". The keys are integers taken from the first query
        ' and are joined into the SQL text as a CSV list.
        Dim query As String = "SELECT " & DALIDENT.Professor.Columns.Pk_Professor & ", " &
            DALIDENT.Professor.Columns.Nome & ", " & DALIDENT.Professor.Columns.NumeroContribuinte &
            " FROM " & DALIDENT.Tables.Professor & " WHERE " & DALIDENT.Professor.Columns.Pk_Professor &
            " IN (" & Lists.ToCsv({-1}.Concat(listaPkProfessor)) & ")" &
            " AND (" & DALIDENT.Professor.Columns.NumeroContribuinte &
            " IS NULL OR " & DALIDENT.Professor.Columns.NumeroContribuinte & " = ''" &
            " OR LEN(" & DALIDENT.Professor.Columns.NumeroContribuinte & ") <> 9" &
            " OR ISNUMERIC(" & DALIDENT.Professor.Columns.NumeroContribuinte & ") = 0)"

        Dim dt As DataTable = SQL.Q(BdItem.SGE_Ident, query)

        Dim dic As New Dictionary(Of Professor, List(Of ErroValidacao))

        For Each dr As DataRow In dt.Rows
            ' Null columns fall back to 0 or "", so a teacher with no tax number is reported with
            ' an empty nif.
            Dim pk As Integer = DataRows.Try(dr, DALIDENT.Professor.Columns.Pk_Professor, 0)
            Dim nome As String = DataRows.Try(dr, DALIDENT.Professor.Columns.Nome, "")
            Dim nif As String = DataRows.Try(dr, DALIDENT.Professor.Columns.NumeroContribuinte, "")
            Dim _professor As New Professor With {.pk = pk, .nome = nome, .nif = nif}
            ' Each row builds a new Professor, so each row becomes its own entry; no merging
            ' happens here.
            dic.Item(_professor) = {ErroValidacao.DocenteSemNIF}.ToList
        Next

        Return dic
    End Function

    ''' <summary>
    ''' Equal by pk, so ValidaTurmas gathers each class's errors under one key.
    ''' </summary>
    Public Class Turma
        Public Property pk As Integer
        Public Property turma As String

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Turma AndAlso CType(obj, Turma).pk = pk
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return pk
        End Function
    End Class

    ''' <summary>
    ''' Runs the four class checks and merges their results. A class that fails several checks ends
    ''' up under one key with its errors in this order: summary configuration, minutes per period,
    ''' missing MISI code, missing teacher. The turma name stored is the one from the first list in
    ''' which the class appears.
    ''' </summary>
    Public Function ValidaTurmas(ByVal ano As Integer) As Dictionary(Of Turma, List(Of ErroValidacao))

        Dim listaTurmasSemConfiguracaoSumarios As List(Of Turma) = VerificaTurmasSemConfiguracaoDeSumarios(ano)

        Dim listaTurmasComNumMinutosErradosPorTempo As List(Of Turma) = VerificaTurmasComNumeroMinutosErradosPorTempo(ano)

        Dim listaTurmasComDisciplinasSemCodigoMISI As List(Of Turma) = VerificaDisciplinasTurmaSemCodigoMISI(ano)

        Dim listaTurmasComDisciplinasSemProfessor As List(Of Turma) = VerificaTurmasDisciplinasSemProfessores(ano)

        Dim dic As New Dictionary(Of Turma, List(Of ErroValidacao))

        For Each t As Turma In listaTurmasSemConfiguracaoSumarios
            ' ContainsKey finds a Turma from an earlier list because equality and hashing use pk
            ' only, even though it is a different instance.
            If dic.ContainsKey(t) Then
                dic(t).Add(ErroValidacao.TurmaSemConfiguracaoSumarios)
            Else
                dic(t) = {ErroValidacao.TurmaSemConfiguracaoSumarios}.ToList
            End If
        Next

        For Each t As Turma In listaTurmasComNumMinutosErradosPorTempo
            If dic.ContainsKey(t) Then
                dic(t).Add(ErroValidacao.TurmaComNumMinutosErrosPorTempo)
            Else
                dic(t) = {ErroValidacao.TurmaComNumMinutosErrosPorTempo}.ToList
            End If
        Next

        For Each t As Turma In listaTurmasComDisciplinasSemCodigoMISI
            If dic.ContainsKey(t) Then
                dic(t).Add(ErroValidacao.DisciplinaSemCodigosMISI)
            Else
                dic(t) = {ErroValidacao.DisciplinaSemCodigosMISI}.ToList
            End If
        Next

        For Each t As Turma In listaTurmasComDisciplinasSemProfessor
            If dic.ContainsKey(t) Then
                dic(t).Add(ErroValidacao.TurmaSemProfessorDisciplina)
            Else
                dic(t) = {ErroValidacao.TurmaSemProfessorDisciplina}.ToList
            End If
        Next

        Return dic
    End Function

    ''' <summary>
    ''' Selects the year's classes that have a discipline marked for MISI export on the same
    ''' curricular matrix. It keeps only those for which DadosExtraTurmaService.Exists, called with
    ''' the class key and 9, returns False.
    ''' </summary>
    Private Function VerificaTurmasSemConfiguracaoDeSumarios(ByVal ano As Integer) As List(Of Turma)

        Dim query As String = "SELECT DISTINCT " & DALENSINOBASICO.Turma.Columns.Pk_Turma & ", " & DALENSINOBASICO.Turma.Columns.Fk_Ano & ", " & DALENSINOBASICO.Turma.Columns.Designacao &
                       " FROM " & DALENSINOBASICO.Tables.Turma & " JOIN " & DALENSINOBASICO.Tables.OfertaCurricular & " OC ON " & DALENSINOBASICO.Turma.Columns.Pk_Turma &
                       " = OC." & DALENSINOBASICO.OfertaCurricular.Columns.Fk_Turma &
                       " JOIN " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI & " M ON " & DALENSINOBASICO.Turma.Columns.Pk_Turma &
                        " = M." & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_Turma &
                        " AND OC." & DALENSINOBASICO.OfertaCurricular.Columns.Fk_MatrizCurricular &
                         " = M." & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_MatrizCurricular &
                        " WHERE " & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @ano " & " AND " &
                        DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " = 1"

        ' The year is passed as the @ano parameter instead of being concatenated into the SQL
        ' text.
        Dim dt As DataTable = SQL.Q(BdItem.SGE_EnsinoBasico, query, SQL.Parameter(Of Integer)("ano", ano))

        ' All school-year names are loaded once per call and reused to build each class's display
        ' name.
        Dim listaAno As List(Of DALIDENT.NomeAnoEscolar) = (New DALIDENT.NomeAnoEscolarCollection).Load.GetList

        Dim listaTurmas As New List(Of Turma)

        Dim _DadosExtraTurmaService As New DadosExtraTurmaService

        For Each dr As DataRow In dt.Rows
            Dim anoPk As Integer = DataRows.Try(dr, DALENSINOBASICO.Turma.Columns.Fk_Ano, 0)
            Dim designacao As String = DataRows.Try(dr, DALENSINOBASICO.Turma.Columns.Designacao)
            Dim turmaPk As Integer = DataRows.Try(dr, DALENSINOBASICO.Turma.Columns.Pk_Turma, 0)

            If Not _DadosExtraTurmaService.Exists(turmaPk, 9) Then
                ' The display name is the year's abbreviated name, a space and the class
                ' designation. Every Fk_Ano must exist in NomeAnoEscolar; otherwise Find returns
                ' Nothing and reading NomeAbreviadoParaTurma throws.
                Dim nomeTurma As String = listaAno.Find(Function(x) x.Pk_NomeAnoEscolar = anoPk).NomeAbreviadoParaTurma & " " & designacao

                listaTurmas.Add(New Turma With {.pk = turmaPk, .turma = nomeTurma})
            End If
        Next
        Return listaTurmas
    End Function

    ''' <summary>
    ''' Uses the same class selection as the summary-configuration check, then flags classes whose
    ''' configured minutes per teaching period are not 45, 50 or 60. A class set to 55 is flagged,
    ''' while one set to 50 passes.
    ''' </summary>
    Private Function VerificaTurmasComNumeroMinutosErradosPorTempo(ByVal ano As Integer) As List(Of Turma)

        Dim query As String = "SELECT DISTINCT " & DALENSINOBASICO.Turma.Columns.Pk_Turma & ", " & DALENSINOBASICO.Turma.Columns.Fk_Ano & ", " & DALENSINOBASICO.Turma.Columns.Designacao &
               " FROM " & DALENSINOBASICO.Tables.Turma & " JOIN " & DALENSINOBASICO.Tables.OfertaCurricular & " OC ON " & DALENSINOBASICO.Turma.Columns.Pk_Turma &
               " = OC." & DALENSINOBASICO.OfertaCurricular.Columns.Fk_Turma &
               " JOIN " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI & " M ON " & DALENSINOBASICO.Turma.Columns.Pk_Turma &
                " = M." & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_Turma &
                " AND OC." & DALENSINOBASICO.OfertaCurricular.Columns.Fk_MatrizCurricular &
                 " = M." & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_MatrizCurricular &
                " WHERE " & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @ano " & " AND " &
                DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " = 1"

        Dim dt As DataTable = SQL.Q(BdItem.SGE_EnsinoBasico, query, SQL.Parameter(Of Integer)("ano", ano))

        Dim listaAno As List(Of DALIDENT.NomeAnoEscolar) = (New DALIDENT.NomeAnoEscolarCollection).Load.GetList

        Dim listaTurmas As New List(Of Turma)

        Dim _DadosExtraTurmaService As New DadosExtraTurmaService

        For Each dr As DataRow In dt.Rows
            Dim anoPk As Integer = DataRows.Try(dr, DALENSINOBASICO.Turma.Columns.Fk_Ano, 0)
            Dim designacao As String = DataRows.Try(dr, DALENSINOBASICO.Turma.Columns.Designacao)
            Dim turmaPk As Integer = DataRows.Try(dr, DALENSINOBASICO.Turma.Columns.Pk_Turma, 0)

            ' The configuration is read from DadosExtraTurmaService once for each returned class
            ' row.
            If Not IsIn(_DadosExtraTurmaService.Get(Of DataStructRegular.ConfigTurmaSumario)(turmaPk).MinutosTempoLectivo, 45, 50, 60) Then
                Dim nomeTurma As String = listaAno.Find(Function(x) x.Pk_NomeAnoEscolar = anoPk).NomeAbreviadoParaTurma & " " & designacao

                listaTurmas.Add(New Turma With {.pk = turmaPk, .turma = nomeTurma})
            End If
        Next
        Return listaTurmas
    End Function

    ''' <summary>
    ''' The SQL filter alone decides the result: the query adds a condition for a MISI code that is
    ''' null or 0, so every returned class is a failing one and no per-row service call is needed.
    ''' </summary>
    Private Function VerificaDisciplinasTurmaSemCodigoMISI(ByVal ano As Integer) As List(Of Turma)

        Dim query As String = "SELECT DISTINCT " & DALENSINOBASICO.Turma.Columns.Pk_Turma & ", " & DALENSINOBASICO.Turma.Columns.Fk_Ano & ", " & DALENSINOBASICO.Turma.Columns.Designacao &
               " FROM " & DALENSINOBASICO.Tables.Turma & " JOIN " & DALENSINOBASICO.Tables.OfertaCurricular & " OC ON " & DALENSINOBASICO.Turma.Columns.Pk_Turma &
               " = OC." & DALENSINOBASICO.OfertaCurricular.Columns.Fk_Turma &
               " JOIN " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI & " M ON " & DALENSINOBASICO.Turma.Columns.Pk_Turma &
                " = M." & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_Turma &
                " AND OC." & DALENSINOBASICO.OfertaCurricular.Columns.Fk_MatrizCurricular &
                 " = M." & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_MatrizCurricular &
                " WHERE " & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @ano " & " AND " &
                DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " = 1" & " AND (" & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI & " IS NULL OR " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI & " = 0)"

        Dim dt As DataTable = SQL.Q(BdItem.SGE_EnsinoBasico, query, SQL.Parameter(Of Integer)("ano", ano))

        Dim listaAno As List(Of DALIDENT.NomeAnoEscolar) = (New DALIDENT.NomeAnoEscolarCollection).Load.GetList

        Dim listaTurmas As New List(Of Turma)

        For Each dr As DataRow In dt.Rows
            Dim anoPk As Integer = DataRows.Try(dr, DALENSINOBASICO.Turma.Columns.Fk_Ano, 0)
            Dim designacao As String = DataRows.Try(dr, DALENSINOBASICO.Turma.Columns.Designacao)

            Dim nomeTurma As String = listaAno.Find(Function(x) x.Pk_NomeAnoEscolar = anoPk).NomeAbreviadoParaTurma & " " & designacao

            listaTurmas.Add(New Turma With {.pk = DataRows.Try(dr, DALENSINOBASICO.Turma.Columns.Pk_Turma, 0), .turma = nomeTurma})
        Next
        Return listaTurmas
    End Function


    ''' <summary>
    ''' The LEFT JOIN with the Pk_OfertaProfessor IS NULL filter keeps only shift offers that have
    ''' no teacher row. A class is reported when at least one such shift belongs to a curricular
    ''' matrix for which the class has an exported MISI discipline row.
    ''' </summary>
    Private Function VerificaTurmasDisciplinasSemProfessores(ByVal ano As Integer) As List(Of Turma)
        Dim query As String = "SELECT DISTINCT " & DALENSINOBASICO.Turma.Columns.Pk_Turma & ", " & DALENSINOBASICO.Turma.Columns.Fk_Ano & ", " & DALENSINOBASICO.Turma.Columns.Designacao &
               " FROM " & DALENSINOBASICO.Tables.Turma & " JOIN " & DALENSINOBASICO.Tables.OfertaCurricular & " OC ON " & DALENSINOBASICO.Turma.Columns.Pk_Turma &
               " = OC." & DALENSINOBASICO.OfertaCurricular.Columns.Fk_Turma &
               " JOIN " & DALENSINOBASICO.Tables.OfertaTurno & " OT ON OC." & DALENSINOBASICO.OfertaCurricular.Columns.Pk_OfertaCurricular & " = OT." & DALENSINOBASICO.OfertaTurno.Columns.Fk_OfertaCurricular &
               " LEFT JOIN " & DALENSINOBASICO.Tables.OfertaProfessor &
               " ON OT." & DALENSINOBASICO.OfertaTurno.Columns.Pk_OfertaTurno & " = " & DALENSINOBASICO.OfertaProfessor.Columns.Fk_OfertaTurno &
               " JOIN " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI & " M ON " & DALENSINOBASICO.Turma.Columns.Pk_Turma &
                " = M." & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_Turma &
                " AND OC." & DALENSINOBASICO.OfertaCurricular.Columns.Fk_MatrizCurricular &
                 " = M." & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_MatrizCurricular &
                " WHERE " & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @ano " & " AND " &
                DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " = 1" & " AND " & DALENSINOBASICO.OfertaProfessor.Columns.Pk_OfertaProfessor & " IS NULL"

        Dim dt As DataTable = SQL.Q(BdItem.SGE_EnsinoBasico, query, SQL.Parameter(Of Integer)("ano", ano))

        Dim listaAno As List(Of DALIDENT.NomeAnoEscolar) = (New DALIDENT.NomeAnoEscolarCollection).Load.GetList

        Dim listaTurmas As New List(Of Turma)

        ' As in the other class checks, the display name requires Fk_Ano to match a NomeAnoEscolar
        ' row.
        For Each dr As DataRow In dt.Rows
            Dim anoPk As Integer = DataRows.Try(dr, DALENSINOBASICO.Turma.Columns.Fk_Ano, 0)
            Dim designacao As String = DataRows.Try(dr, DALENSINOBASICO.Turma.Columns.Designacao)

            Dim nomeTurma As String = listaAno.Find(Function(x) x.Pk_NomeAnoEscolar = anoPk).NomeAbreviadoParaTurma & " " & designacao

            listaTurmas.Add(New Turma With {.pk = DataRows.Try(dr, DALENSINOBASICO.Turma.Columns.Pk_Turma, 0), .turma = nomeTurma})
        Next
        Return listaTurmas
    End Function
End Class
