Imports System.Xml
Imports System.Xml.Schema
Imports System.IO

''' <summary>
''' Both schema reads and the document read report through the same handler.
''' </summary>
Public Class Validate

    ''' <summary>
    ''' Shared with ValidacaoXSD, which reads its LineNumber, so it must be assigned before any
    ''' handler call can happen.
    ''' </summary>
    Dim Reader As XmlTextReader
    ''' <summary>
    ''' Each validation call overwrites this, and ConstruirErros reopens the file by this path to
    ''' cut excerpts.
    ''' </summary>
    Private CaminhoXML As String = "C:\D\SolucaoInovar\SolucaoInovar\Tester\validacao\xml.xml"
    ''' <summary>
    ''' Replaced at the start of each validation call, so repeat calls do not add to earlier results.
    ''' </summary>
    Dim LinhasErro As New List(Of Integer), ListaErros As New List(Of String), ListaErrosComXml As New List(Of String)

    ''' <summary>
    ''' Once 100 messages are stored, later errors are dropped without notice.
    ''' </summary>
    Private Sub ValidacaoXSD(ByVal sender As Object, ByVal e As ValidationEventArgs)

        ' Caps messages at 100; ListaErros and LinhasErro stay index-aligned.
        If ListaErros.Count <> 100 Then
            ListaErros.Add(e.Message)
            ' Errors from reading the schema files also arrive here, yet the line recorded is
            ' always the XML file reader's.
            LinhasErro.Add(Reader.LineNumber)
        End If
    End Sub

    ''' <summary>
    ''' Returns the excerpts as Item1 and the raw messages as Item2; errors from reading the schema
    ''' files come first in both.
    ''' </summary>
    Public Function ValidaXSDVersao2(ByVal XMLPath As String, ByVal FichStruct As String, ByVal FichGlobalTypes As String) As Tuple(Of List(Of String), IList(Of String))

        CaminhoXML = XMLPath
        LinhasErro = New List(Of Integer) : ListaErros = New List(Of String) : ListaErrosComXml = New List(Of String)
        ' Opened outside the Try, so the Finally can close it unconditionally.
        Reader = New XmlTextReader(XMLPath)
        Dim ReaderSchemaStruct As StreamReader = Nothing
        Dim ReaderSchemaGlobalTypes As StreamReader = Nothing
        Dim SchemaStruct As New XmlSchema
        Dim SchemaGlobalTypes As New XmlSchema
        Dim XMLsettings As New XmlReaderSettings
        Dim ReaderXML As XmlReader = Nothing

        Try
            ReaderSchemaStruct = New StreamReader(FichStruct)
            ReaderSchemaGlobalTypes = New StreamReader(FichGlobalTypes)

            SchemaStruct = XmlSchema.Read(ReaderSchemaStruct, AddressOf ValidacaoXSD)
            SchemaGlobalTypes = XmlSchema.Read(ReaderSchemaGlobalTypes, AddressOf ValidacaoXSD)

            XMLsettings.ValidationType = ValidationType.Schema
            XMLsettings.Schemas.Add(SchemaStruct)
            XMLsettings.Schemas.Add(SchemaGlobalTypes)

            AddHandler XMLsettings.ValidationEventHandler, AddressOf ValidacaoXSD

            ' Wrapping the text reader means Reader.LineNumber follows the validating reader's
            ' position when the handler fires.
            ReaderXML = XmlReader.Create(Reader, XMLsettings)

            ' The empty body is deliberate: each Read advances validation, and errors arrive
            ' through the handler.
            While ReaderXML.Read() AndAlso ListaErrosComXml.Count <> 100
            End While
        Finally
            If ReaderXML IsNot Nothing Then ReaderXML.Close()
            Reader.Close()
            If ReaderSchemaGlobalTypes IsNot Nothing Then ReaderSchemaGlobalTypes.Close()
            If ReaderSchemaStruct IsNot Nothing Then ReaderSchemaStruct.Close()
        End Try
        ' Runs after every reader is closed, since it reopens the XML file once per recorded
        ' error.
        ConstruirErros()

        ValidaXSDVersao2 = New Tuple(Of List(Of String), IList(Of String))(ListaErrosComXml, ListaErros)

    End Function

    Private Sub ConstruirErros()
        If LinhasErro.Count <> 0 Then
            ' One excerpt per recorded error, so ListaErrosComXml matches ListaErros by index.
            For Each errline In LinhasErro
                Dim res As New Text.StringBuilder
                Dim line = 0
                Using sr As New StreamReader(CaminhoXML)
                    ' Any non-Nothing value lets the loop start; it is overwritten before use.
                    Dim linha As String = "will be ignored"
                    While (linha IsNot Nothing)
                        linha = sr.ReadLine()
                        line += 1
                        If line >= errline - 30 Then
                            If line > errline + 10 Then
                                Exit While
                            End If
                            ' At end of file ReadLine gives Nothing, which appends one empty line
                            ' before the loop stops.
                            If line = errline Then res.AppendLine("## " + linha + " ##") Else res.AppendLine(linha)
                        End If
                    End While
                End Using
                ListaErrosComXml.Add(res.ToString)
            Next
        End If
    End Sub


End Class
