' Builds the Extraccao header element from the extraction date, the responsible person's contact
' data and the software version. ToXML returns it as built.
Imports System.Xml.Linq

Public Class Extraccao
    Implements IExportXML

    Public Property xml As XElement

    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function

    Sub New(DataExtraccao As Date, NomeResponsavel As String, Email As String, Telefone As Integer, Fax As Integer, versaoApp As String)
        ' The date is formatted yyyy-MM-dd. Telefone and Fax are Integers, so they are written as
        ' plain digits, and a 0 value appears as "0".
        xml =
<Extraccao>
    <DataExtraccao><%= DataExtraccao.ToString("yyyy-MM-dd") %></DataExtraccao>
    <NomeResponsavelPreenchimento><%= NomeResponsavel %></NomeResponsavelPreenchimento>
    <EmailResponsavel><%= Email %></EmailResponsavel>
    <TelefoneResponsavel><%= Telefone %></TelefoneResponsavel>
    <FaxResponsavel><%= Fax %></FaxResponsavel>
    <Software_versao><%= versaoApp %></Software_versao>
</Extraccao>
    End Sub
End Class
