' Builds, at construction, a Basico element whose RecorrenteEB child holds only the cycle, written
' as its enum integer; ToXML returns that stored element.
Imports System.Xml.Linq
Imports ExportacaoMISI.MISI

Namespace Niveis
Public Class RecorrenteEB
    Implements INivel

    Property xml As XElement

    ''' <summary>
    ''' Not set by the constructor, so it keeps 0 until assigned.
    ''' </summary>
    Property pkIdent As Integer Implements INivel.pkIdent

    Property pkMatricula As Integer Implements INivel.pkMatricula

    Public Sub New(cicloEB As CicloEB, pkMatricula As Integer)
        Me.pkMatricula = pkMatricula
        Me.xml = <Basico>
                     <RecorrenteEB>
                         <CicloEB><%= CInt(cicloEB) %></CicloEB>
                     </RecorrenteEB>
                 </Basico>
    End Sub

    Public Function ToXML() As XElement Implements INivel.ToXML
        Return xml
    End Function
End Class
End Namespace
