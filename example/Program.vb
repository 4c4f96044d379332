' Does the host's part and no more: points the stand-in's databases at a folder, sets the culture
' that the library's date text assumes, calls one entry point and prints what it returns.
Imports System.Globalization
Imports System.IO
Imports ExportacaoMISI
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports SubSonic

Public Module Program

    ''' <summary>
    ''' Printed to standard error when fewer than two arguments are given or the command is unknown,
    ''' and in both cases Main returns 2.
    ''' </summary>
    Private Const Usage As String =
        "uso: Example <pasta-das-bases> <comando>" & vbLf &
        "  momento <base|1920|2122|2324|2425> <ano> <0..4> [--profissional] [--efa] [--recorrente] [--versao V] [--responsavel R] [--email E] [--telefone T] [--fax F] [--nif N]" & vbLf &
        "  domestico <2122|2324|2425> <ano> <1..4> [opções de momento]" & vbLf &
        "  validar <ano> <momento>" & vbLf &
        "  xsd <ficheiro.xml> <estrutura.xsd> <tipos.xsd>" & vbLf &
        "  agrupamentos"

    ''' <summary>
    ''' The first argument is the database folder and the second the command; everything after them
    ''' belongs to that command, and a normal finish returns 0.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine(Usage)
            Return 2
        End If
        ' Both the default for new threads and the current thread get pt-PT before any database or
        ' builder call, so day-first date text such as "31-07-2018" parses as 31 July.
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("pt-PT")
        CultureInfo.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
        PointAt(args(0))
        ' For "momento 2324 2023 2 --efa", a is {"2324", "2023", "2", "--efa"}, so a(0) is the
        ' format, a(1) the year, a(2) the moment and a.Skip(3) the options.
        Dim a = args.Skip(2).ToArray()
        Select Case args(1)
            ' Console.WriteLine prints the returned XElement as its XML text.
            Case "momento" : Console.WriteLine(Momento(a(0), CInt(a(1)), CInt(a(2)), a.Skip(3).ToArray()))
            Case "domestico"
                Dim r = Domestico(a(0), CInt(a(1)), CInt(a(2)), a.Skip(3).ToArray())
                ' With no home-schooled student the builders return no list.
                For Each x In If(r.Item1, New List(Of XElement))
                    Console.WriteLine(x)
                Next
                For Each e In If(r.Item2, New List(Of String))
                    Console.Error.WriteLine(e)
                Next
            Case "validar" : Validar(CInt(a(0)), CInt(a(1)))
            Case "xsd"
                ' The two lists in the returned pair are read by the same index, with Item2(i)
                ' printed before Item1(i), and Item2's count is reported as the number of errors.
                Dim r = New Validate().ValidaXSDVersao2(a(0), a(1), a(2))
                For i = 0 To r.Item2.Count - 1
                    Console.WriteLine(r.Item2(i))
                    Console.WriteLine(r.Item1(i))
                Next
                Console.WriteLine(r.Item2.Count & " erros")
            Case "agrupamentos"
                ' Each group prints as three tab-separated fields: codAgrp, agrp and codConcelho.
                For Each g In New Agrupamentos().AgrupamentosMISI
                    Console.WriteLine(g.codAgrp & vbTab & g.agrp & vbTab & g.codConcelho)
                Next
            Case Else
                Console.Error.WriteLine(Usage)
                Return 2
        End Select
        Return 0
    End Function

    ''' <summary>Points the host's connections at the SQLite files of a folder, as XMLBuilder.SetCnn
    ''' points them at the host's SQL Server databases.</summary>
    Sub PointAt(folder As String)
        ' With folder "bases", cs("misi") gives "Data Source=" followed by the absolute path of
        ' bases/misi.db.
        Dim cs = Function(name As String) "Data Source=" & Path.GetFullPath(Path.Combine(folder, name & ".db"))
        DataService.Providers("SubSonicProviderMISI").DefaultConnectionString = cs("misi")
        DataService.Providers("SubSonicProviderEnsinoBasico").DefaultConnectionString = cs("basico")
        DataService.Providers("SubSonicProviderIdentificacao").DefaultConnectionString = cs("ident")
        DataService.Providers("SubSonicProviderEFA").DefaultConnectionString = cs("efa")
        DataService.Providers("SubSonicProviderProfissional").DefaultConnectionString = cs("profissional")
        DataService.Providers("SubSonicProviderInovarRecorrente").DefaultConnectionString = cs("recorrente")
        ' The unnamed default provider shares the profissional file.
        DataService.Providers("SubSonicProvider").DefaultConnectionString = cs("profissional")
        ' The SQL helper is pointed at the same files as the SubSonic providers, so both ways of
        ' reaching a database read the same data.
        SQL.SetConnectionString(BdItem.Identificacao, cs("ident"))
        SQL.SetConnectionString(BdItem.EnsinoBasico, cs("basico"))
        SQL.SetConnectionString(BdItem.EnsinoProfissional, cs("profissional"))
        SQL.SetConnectionString(BdItem.InovarRecorrente, cs("recorrente"))
        SQL.SetConnectionString(BdItem.EducacaoFormacaoAdultos, cs("efa"))
        SQL.SetConnectionString(BdItem.MISI, cs("misi"))
    End Sub

    ''' <summary>
    ''' Opt returns the argument after "--name". If the option is absent, or is the last argument
    ''' with nothing after it, def is returned; for example {"--versao", "2"} gives "2".
    ''' </summary>
    Private Function Opt(rest As String(), name As String, Optional def As String = "") As String
        Dim i = Array.IndexOf(rest, "--" & name)
        Return If(i >= 0 AndAlso i + 1 < rest.Length, rest(i + 1), def)
    End Function

    ''' <summary>
    ''' Unknown formats fall through the Select and throw ArgumentException.
    ''' </summary>
    Function Momento(formato As String, ano As Integer, n As Integer, rest As String()) As XElement
        Select Case formato
            Case "base" : Return Momento(New XMLBuilder(), ano, n, rest)
            Case "1920" : Return Momento(New XMLBuilder1920(), ano, n, rest)
            Case "2122" : Return Momento(New XMLBuilder2122(), ano, n, rest)
            Case "2324" : Return Momento(New XMLBuilder2324(), ano, n, rest)
            Case "2425" : Return Momento(New XMLBuilder2425(), ano, n, rest)
        End Select
        Throw New ArgumentException("formato: base, 1920, 2122, 2324 ou 2425")
    End Function

    ''' <summary>MomentoZero (n = 0) or Momento of a builder; the base and 1920 builders also take the EFA flag.</summary>
    Function Momento(b As Object, ano As Integer, n As Integer, rest As String()) As XElement
        ' Flags count only by being present. Missing options default to version "1", telephone and
        ' fax "0", and empty text for the rest.
        Dim prof = rest.Contains("--profissional"), efa = rest.Contains("--efa"), rec = rest.Contains("--recorrente")
        Dim versao = Opt(rest, "versao", "1"), resp = Opt(rest, "responsavel"), email = Opt(rest, "email")
        Dim tel = Opt(rest, "telefone", "0"), fax = Opt(rest, "fax", "0"), nif = Opt(rest, "nif")
        ' Because b is Object, the calls below are bound at run time, and comEFA picks the
        ' argument list that includes efa for the two builders that take it.
        Dim comEFA = TypeOf b Is XMLBuilder OrElse TypeOf b Is XMLBuilder1920
        ' Moment 0 calls MomentoZero, which takes no NIF. Any other n calls Momento with the NIF
        ' last.
        If n = 0 Then
            Return If(comEFA, b.MomentoZero(ano, versao, prof, efa, rec, resp, email, tel, fax), b.MomentoZero(ano, versao, prof, rec, resp, email, tel, fax))
        End If
        Return If(comEFA, b.Momento(ano, versao, n, prof, efa, rec, resp, email, tel, fax, nif), b.Momento(ano, versao, n, prof, rec, resp, email, tel, fax, nif))
    End Function

    ''' <summary>The home-schooled students' XML of a moment. As in the host, it follows that moment's
    ''' export on the same builder, which sets the year and the export window it reads.</summary>
    Function Domestico(formato As String, ano As Integer, n As Integer, rest As String()) As Tuple(Of List(Of XElement), List(Of String))
        Select Case formato
            Case "2122"
                Dim b As New XMLBuilder2122()
                ' The XML this returns is thrown away.
                Momento(b, ano, n, rest)
                Return b.GetXMLPrivado_Domestico(n)
            Case "2324"
                Dim b As New XMLBuilder2324()
                Momento(b, ano, n, rest)
                Return b.GetXMLPrivado_Domestico(n)
            Case "2425"
                Dim b As New XMLBuilder2425()
                Momento(b, ano, n, rest)
                Return b.GetXMLPrivado_Domestico(n)
        End Select
        Throw New ArgumentException("formato: 2122, 2324 ou 2425")
    End Function

    ''' <summary>Validacao's three checks, with the lookup lists read from the MISI database as the host passes them.</summary>
    Sub Validar(ano As Integer, momento As Integer)
        Dim v As New Validacao()
        ' The five lookup collections are loaded from the database on each call, in the order
        ' ValidaIdentificacoesAlunos expects them.
        Dim alunos = v.ValidaIdentificacoesAlunos(ano, momento,
            New InovarDal.DALMISI.Nacionalidade_MisiCollection().Load().GetList(),
            New InovarDal.DALMISI.Freguesias_MisiCollection().Load().GetList(),
            New InovarDal.DALMISI.FormacaoAcademica_MisiCollection().Load().GetList(),
            New InovarDal.DALMISI.Profissao_MisiCollection().Load().GetList(),
            New InovarDal.DALMISI.SituacaoEmprego_MisiCollection().Load().GetList())
        Print("aluno", alunos)
        Print("professor", v.VerificaProfessoresSemNIF(ano))
        Print("turma", v.ValidaTurmas(ano))
    End Sub

    ''' <summary>
    ''' Generic over the key type, so one routine serves the three result dictionaries even though
    ''' their keys are students, teachers and classes. It writes one line per error, and an empty
    ''' dictionary prints nothing.
    ''' </summary>
    Private Sub Print(Of K)(kind As String, erros As Dictionary(Of K, List(Of ErroValidacao)))
        For Each e In erros
            For Each erro In e.Value
                Console.WriteLine(kind & " " & Describe(e.Key) & ": " & erro.ToString())
            Next
        Next
    End Sub

    ''' <summary>The record that has the error: its id and name (and a teacher's tax number).</summary>
    Private Function Describe(o As Object) As String
        If TypeOf o Is InovarDal.DALIDENT.IdentAluno Then
            Dim a = CType(o, InovarDal.DALIDENT.IdentAluno)
            Return a.Pk_IdentAluno & " '" & a.Nome & "'"
        ElseIf TypeOf o Is Validacao.Professor Then
            Dim p = CType(o, Validacao.Professor)
            Return p.pk & " '" & p.nome & "' NIF '" & p.nif & "'"
        ElseIf TypeOf o Is Validacao.Turma Then
            Dim t = CType(o, Validacao.Turma)
            Return t.pk & " '" & t.turma & "'"
        End If
        ' Any key of another type is shown by its own ToString.
        Return o.ToString()
    End Function

End Module
