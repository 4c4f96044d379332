' Contract for a type that renders itself as a LINQ to XML element.
Imports System.Xml.Linq

Public Interface IExportXML
    ''' <summary>
    ''' Each implementer builds and returns its own element.
    ''' </summary>
    Function ToXML() As XElement
End Interface
