' Builds a Residencia address element in the constructor, with Morada, CodigoPostal, Freguesia,
' Concelho and Distrito present in that order; ToXML returns that stored element. The imported xsi
' namespace supplies the prefix for the nil marker.
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">

Public Class Residencia
    Implements IExportXML

    Public Property xml As XElement

    Public Sub New(ByVal morada As String, ByVal codigoPostal As String, ByVal freguesia As String, ByVal concelho As String, ByVal distrito As String)

        Dim xe As List(Of XElement) = New List(Of XElement)
        xe.Add(
            <Morada><%= morada %></Morada>
        )

        xe.Add(
            <CodigoPostal><%= codigoPostal %></CodigoPostal>
        )

        ' A null or empty parish still yields a Freguesia element, marked xsi:nil instead of left
        ' empty.
        If Not String.IsNullOrEmpty(freguesia) Then
            xe.Add(
                <Freguesia><%= freguesia %></Freguesia>
            )

        Else
            xe.Add(
                <Freguesia xsi:nil="true"></Freguesia>
            )


        End If

        xe.Add(
            <Concelho><%= concelho %></Concelho>
        )

        xe.Add(
            <Distrito><%= distrito %></Distrito>
        )

        xml = <Residencia><%= xe %></Residencia>

    End Sub

    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
