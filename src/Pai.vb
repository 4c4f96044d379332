' Builds the Pai element of a record unless falecido is set, in which case xml stays Nothing and
' isEmpty keeps its default of False. Naturalidade and Nacionalidade are trimmed before output.
' The imported xsi namespace lets the shorter constructor mark Profissao and SituacaoEmprego as
' nil instead of giving them text.
Imports System.Xml.Linq
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">

Public Class Pai
    Implements IExportXML

#Region "Propriedades"
    ''' <summary>
    ''' True only when a living father lacks naturalidade or nacionalidade; the element is still
    ''' built in that case.
    ''' </summary>
    Public Property isEmpty As Boolean
    Public Property xml As XElement
#End Region

#Region "Construtores"
    Sub New(ByVal naturalidade As String, ByVal nacionalidade As String, ByVal formacaoAcademica As String, ByVal falecido As Boolean)

        If Not falecido Then
            ' The test uses the untrimmed values, while the output uses the trimmed ones.
            isEmpty = (String.IsNullOrEmpty(naturalidade) OrElse String.IsNullOrEmpty(nacionalidade))

            xml = <Pai>
                      <Naturalidade><%= Trim(naturalidade) %></Naturalidade>
                      <Nacionalidade><%= Trim(nacionalidade) %></Nacionalidade>
                      <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                      <Profissao xsi:nil="true"/>
                      <SituacaoEmprego xsi:nil="true"/>
                  </Pai>
        End If

    End Sub

    ''' <summary>
    ''' Same as the first form but writes profissao and situacaoEmprego as element text, with no nil
    ''' marking.
    ''' </summary>
    Sub New(ByVal naturalidade As String, ByVal nacionalidade As String, ByVal formacaoAcademica As String, ByVal profissao As String, ByVal situacaoEmprego As String, ByVal falecido As Boolean)

        If Not falecido Then
            isEmpty = (String.IsNullOrEmpty(naturalidade) OrElse String.IsNullOrEmpty(nacionalidade))

            xml = <Pai>
                      <Naturalidade><%= Trim(naturalidade) %></Naturalidade>
                      <Nacionalidade><%= Trim(nacionalidade) %></Nacionalidade>
                      <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                      <Profissao><%= profissao %></Profissao>
                      <SituacaoEmprego><%= situacaoEmprego %></SituacaoEmprego>
                  </Pai>
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns Nothing for a falecido father, so callers must allow for a null element.
    ''' </summary>
    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
