' Wraps one INivel's XML in an EnsinoMatricula element, built once and returned by ToXML.
Imports System.Xml.Linq

Public Class EnsinoMatricula
    Implements IExportXML

    Public Property xml As XElement

    Sub New(nivel As INivel)

        ' A Nothing nivel yields Nothing here, leaving the element empty.
        xml =
<EnsinoMatricula>
    <%= nivel?.ToXML() %>
</EnsinoMatricula>

    End Sub


    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
