' Builds the residence part of an export as an XElement that is kept in xml and returned by ToXML.
' The five-argument constructor writes a Residencia element with Freguesia, Concelho and Distrito.
' The three-argument one writes a Contacto element with ConcelhoResidencia. Both take their postal
' code parts from EncEducacao2122.SplitCP.
Imports System.Collections.Generic
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">

Public Class Residencia2122
    Implements IExportXML

    Public Property xml As XElement

    Public Sub New(morada As String, codigoPostal As String, freguesia As String, concelho As String, distrito As String)
        Dim residencia = New List(Of XElement)
        residencia.Add(<Morada><%= morada %></Morada>)

        Dim cod = EncEducacao2122.SplitCP(codigoPostal)
        ' The parsed parts are used only when, untrimmed, CP4 has exactly four characters, CP3
        ' exactly three and a locality exists. Otherwise a zero placeholder with an empty CPLocal
        ' is written, so ("1000", "001", "") falls back too.
        If cod.Item1.Length <> 4 OrElse cod.Item2.Length <> 3 OrElse String.IsNullOrEmpty(cod.Item3) Then
            residencia.Add(
                <CodigoPostal>
                    <CP4>0000</CP4>
                    <CP3>000</CP3>
                    <CPLocal></CPLocal>
                </CodigoPostal>
            )
        Else
            residencia.Add(
               <CodigoPostal>
                   <CP4><%= Left(Trim(cod.Item1), 4) %></CP4>
                   <CP3><%= Left(Trim(cod.Item2), 3) %></CP3>
                   <CPLocal><%= cod.Item3 %></CPLocal>
               </CodigoPostal>
           )
        End If
        ' An empty freguesia is written as a nil element, not omitted.
        If Not String.IsNullOrEmpty(freguesia) Then
            residencia.Add(<Freguesia><%= freguesia %></Freguesia>)
        Else
            residencia.Add(<Freguesia xsi:nil="true"></Freguesia>)
        End If

        residencia.Add(<Concelho><%= concelho %></Concelho>)
        residencia.Add(<Distrito><%= distrito %></Distrito>)

        Dim ee = <Residencia>
                     <%= residencia %>
                 </Residencia>

        xml = ee
    End Sub
    Public Sub New(morada As String, codigoPostal As String, concelho As String)
        ' This variant does no length check: the parts are only trimmed and cut to four and three
        ' characters.
        Dim cod = EncEducacao2122.SplitCP(codigoPostal)
        Dim residencia = <Contacto>
                             <Morada><%= morada %></Morada>
                             <CodigoPostal>
                                 <CP4><%= Left(Trim(cod.Item1), 4) %></CP4>
                                 <CP3><%= Left(Trim(cod.Item2), 3) %></CP3>
                                 <CPLocal><%= cod.Item3 %></CPLocal>
                             </CodigoPostal>
                             <ConcelhoResidencia><%= concelho %></ConcelhoResidencia>
                         </Contacto>
        xml = residencia
    End Sub

    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
