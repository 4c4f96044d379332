Imports System.Globalization

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A school in a fresh folder of SQLite databases, each filled from a small SQL script, with
''' the host's connections pointed at it the way the example points them.</summary>
Public Module School

    Public Function Open(ParamArray scripts As (Db As String, Sql As String)()) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "misi-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each s In scripts
            File.AppendAllText(Path.Combine(folder, s.Db & ".sql"), s.Sql & vbLf)
        Next
        CultureInfo.CurrentCulture = New CultureInfo("pt-PT")
        Example.Program.PointAt(folder)
        Return folder
    End Function

    ''' <summary>A fresh copy of the sample school (stubs/EscolaExemplo): the school row, the rows of one
    ''' format (its *.formato.sql scripts) and any extra scripts.</summary>
    Public Sub OpenSample(formato As String, ParamArray extra As (Db As String, Sql As String)())
        Dim dir = AppContext.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "stubs", "EscolaExemplo"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim pasta = Path.Combine(dir, "stubs", "EscolaExemplo")
        Open({("ident", File.ReadAllText(Path.Combine(pasta, "ident.sql")))}.
            Concat(Directory.GetFiles(pasta, "*." & formato & ".sql").Select(Function(f) (Path.GetFileName(f).Split("."c)(0), File.ReadAllText(f)))).
            Concat(extra).ToArray())
    End Sub

    ''' <summary>The student of that name in an export.</summary>
    Public Function Aluno(xml As XElement, nome As String) As XElement
        Return xml.Element("Alunos").Elements("Aluno").Single(Function(a) a.Element("Identificacao").Element("Nome").Value = nome)
    End Function

    ''' <summary>"P1:103=3 fj1 fi1" for each assessment of the student.</summary>
    Public Function Avaliacoes(aluno As XElement) As String()
        Return aluno.Descendants("AvaliacaoDesc").Select(Function(d) d.Element("TipoAval").Value & ":" & String.Join(",",
            d.Elements("Classificacoes").Select(Function(c) c.Element("Disciplina").Value & "=" & c.Element("Classificacao")?.Value &
            " fj" & c.Element("FaltasJustificadas")?.Value & " fi" & c.Element("FaltasInjustificadas")?.Value))).ToArray()
    End Function

End Module
