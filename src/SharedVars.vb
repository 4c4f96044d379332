' Holds export settings as shared properties, so every caller sees one set of values; the year and
' window dates must be set before an export or absence count reads them.
Imports InovarMais.Core.Shared

Public Class SharedVars
    Public Shared Property DataExportacao As DateTime
    Public Shared Property ExportProfissional As Boolean
    Public Shared Property ExportEFA As Boolean
    Public Shared Property ExportRecorrente As Boolean
    Public Shared Property AnoExportar As Integer
    Public Shared Property DataFinalPeriodoParaMT As DateTime
    ''' <summary>
    ''' With DataExportacao, bounds the absence window, both days included; only the date part
    ''' counts.
    ''' </summary>
    Public Shared Property DataInicioExportacao As DateTime
    Public Shared Property nifIxrenix As Boolean
    Public Shared Property nifBrirelin As Boolean
    Public Shared Property nifJalteza As Boolean
    Public Shared Property nifCamoes As Boolean
    Public Shared Property alunosPorAplicacao As Dictionary(Of Integer, AppItem)

End Class
