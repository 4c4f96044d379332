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

End Module
