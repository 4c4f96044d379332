' Has the same shape as the secondary CEF class but under a Basico root with a CEFEB child. The
' tipo enum goes through CInt, so its numeric value, not its name, appears in the XML.
Namespace Niveis
Public Class CEFEB
    Implements INivel
    Sub New(tipo As TipoCursoCEFEB, curso As Integer, pkMatricula As Integer)
        Me.pkMatricula = pkMatricula

        Me.xml = New XElement("Basico",
                    New XElement("CEFEB",
                        New XElement("Tipo", CInt(tipo)),
                        New XElement("Curso", curso)))
    End Sub


    Public Function ToXML() As XElement Implements INivel.ToXML
        Return Me.xml
    End Function

    Public Property xml As XElement
    Public Property pkIdent As Integer Implements INivel.pkIdent
    Public Property pkMatricula As Integer Implements INivel.pkMatricula
End Class
End Namespace
