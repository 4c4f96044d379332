''' <summary>
''' XML-exportable record keyed by two integer identifiers.
''' </summary>
Public Interface INivel
    Inherits IExportXML

    Property pkIdent As Integer
    Property pkMatricula As Integer

End Interface
