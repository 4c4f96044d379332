' Builds a student's Identificacao element in one of three shapes, chosen by constructor overload,
' and ToXML returns the stored element. Every shape writes Nome, then a document element with Tipo
' and DigitosControlo attributes, then the birth date as yyyy-MM-dd. The shapes differ in which
' fields follow.
Imports System.Xml.Linq

Public Class Identificacao
    Implements IExportXML

    Public Property xml As XElement

    ''' <summary>
    ''' This is the basic shape: there is no nationality or birthplace, and Sexo closes the element.
    ''' </summary>
    Sub New(nome As String,
            tipoBI As Integer,
            digControl As String,
            bi As String,
            dataNascimento As DateTime,
            sexo As String)

        ' tipoBI is an Integer, so the Tipo attribute is always numeric text.
        xml =
<Identificacao>
    <Nome><%= nome %></Nome>
    <BI Tipo=<%= tipoBI %> DigitosControlo=<%= digControl %>><%= bi %></BI>
    <DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>
    <Sexo><%= sexo %></Sexo>
</Identificacao>
    End Sub

    ''' <summary>
    ''' Adds trimmed Nacionalidade and Naturalidade between DataNascimento and Sexo. Here
    ''' Nacionalidade comes first, the reverse of the guardian element's order.
    ''' </summary>
    Sub New(nome As String,
            tipoBI As Integer,
            digControl As String,
            bi As String,
            dataNascimento As DateTime,
            sexo As String,
            nacionalidade As String,
            naturalidade As String)

        xml =
<Identificacao>
    <Nome><%= nome %></Nome>
    <BI Tipo=<%= tipoBI %> DigitosControlo=<%= digControl %>><%= bi %></BI>
    <DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>
    <Nacionalidade><%= Trim(nacionalidade) %></Nacionalidade>
    <Naturalidade><%= Trim(naturalidade) %></Naturalidade>
    <Sexo><%= sexo %></Sexo>
</Identificacao>
    End Sub

    ''' <summary>
    ''' Same fields and order as the previous overload, but the document number is written as
    ''' DocIdent instead of BI.
    ''' </summary>
    Sub New(nome As String,
            tipoBI As Integer,
            digControl As String,
            bi As String,
            dataNascimento As DateTime,
            sexo As String,
            nacionalidade As String,
            naturalidade As String, Privado As Boolean)

        xml =
<Identificacao>
    <Nome><%= nome %></Nome>
    <DocIdent Tipo=<%= tipoBI %> DigitosControlo=<%= digControl %>><%= bi %></DocIdent>
    <DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>
    <Nacionalidade><%= Trim(nacionalidade) %></Nacionalidade>
    <Naturalidade><%= Trim(naturalidade) %></Naturalidade>
    <Sexo><%= sexo %></Sexo>
</Identificacao>
    End Sub

    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
