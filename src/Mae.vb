' Builds a Mae XML element only when the mother is not marked as deceased, and flags a missing
' birthplace or nationality through isEmpty. The first constructor writes Profissao and
' SituacaoEmprego as xsi:nil, while the second fills them from its arguments. ToXML returns the
' stored element.
Imports System.Xml.Linq
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">

Public Class Mae
    Implements ExportacaoMISI.IExportXML

    ''' <summary>
    ''' True when naturalidade or nacionalidade is null or empty; it stays False when falecido is
    ''' true.
    ''' </summary>
    Property isEmpty As Boolean

    Property xml As XElement


    Sub New(naturalidade As String, nacionalidade As String, formacaoAcademica As String, falecido As String)
        ' CBool accepts texts such as "True", "False" or numbers and throws on other text; when it
        ' is true, xml stays Nothing and ToXML returns Nothing.
        If Not CBool(falecido) Then
            ' The check runs before Trim, so "  " counts as present yet is written as empty text.
            isEmpty = String.IsNullOrEmpty(naturalidade) OrElse String.IsNullOrEmpty(nacionalidade)
            Me.xml = <Mae>
                         <Naturalidade><%= Trim(naturalidade) %></Naturalidade>
                         <Nacionalidade><%= Trim(nacionalidade) %></Nacionalidade>
                         <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                         <Profissao xsi:nil="true"/>
                         <SituacaoEmprego xsi:nil="true"/>
                     </Mae>
        End If
    End Sub

    Sub New(naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String, falecido As String)
        If Not CBool(falecido) Then
            isEmpty = String.IsNullOrEmpty(naturalidade) OrElse String.IsNullOrEmpty(nacionalidade)
            Me.xml = <Mae>
                         <Naturalidade><%= Trim(naturalidade) %></Naturalidade>
                         <Nacionalidade><%= Trim(nacionalidade) %></Nacionalidade>
                         <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                         <Profissao><%= profissao %></Profissao>
                         <SituacaoEmprego><%= situacaoEmprego %></SituacaoEmprego>
                     </Mae>
        End If
    End Sub

    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
