' Groups father, mother and guardian XML into one Filiacao element, always in that order. The
' guardian type picks the overload, and the overload decides whether empty parents are dropped.
Imports System.Xml.Linq

Public Class Filiacao
    Implements IExportXML

    Public Property xml As XElement

    Sub New(pai As Pai, mae As Mae, encEdu As EncEducacao)
        xml =
<Filiacao>
    <%= pai.ToXML() %>
    <%= mae.ToXML() %>
    <%= encEdu.ToXML() %>
</Filiacao>
    End Sub

    Sub New(pai As Pai, mae As Mae, encEdu As EncEducacao1920)
        ' From AnoExportar 2020 on, Pai and Mae are left out when isEmpty is true, but the
        ' guardian element is always kept.
        If AnoExportar >= 2020 Then
            Dim listChilds As New List(Of XElement)

            If Not pai.isEmpty Then listChilds.Add(pai.ToXML())
            If Not mae.isEmpty Then listChilds.Add(mae.ToXML())

            xml =
<Filiacao>
    <%= listChilds %>
    <%= encEdu.ToXML() %>
</Filiacao>
        Else
            xml =
<Filiacao>
    <%= pai.ToXML() %>
    <%= mae.ToXML() %>
    <%= encEdu.ToXML() %>
</Filiacao>
        End If
    End Sub

    ''' <summary>
    ''' This overload always drops empty parents, whatever AnoExportar is.
    ''' </summary>
    Sub New(pai As Pai, mae As Mae, encEdu As EncEducacao2122)
        Dim listChilds As New List(Of XElement)

        If Not pai.isEmpty Then listChilds.Add(pai.ToXML())
        If Not mae.isEmpty Then listChilds.Add(mae.ToXML())

        xml =
<Filiacao>
    <%= listChilds %>
    <%= encEdu.ToXML() %>
</Filiacao>
    End Sub

    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
