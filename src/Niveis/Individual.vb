' Wraps only a secondary year in Secundario/Individual XML and is keyed by pkIdent, while
' pkMatricula stays zero. The xml property is public and writable, so ToXML returns whatever was
' last assigned to it.
Namespace Niveis
Public Class Individual
    Implements INivel
    Sub New(ano As AnosSec, pkIdent As Integer)
        Me.pkIdent = pkIdent
        Me.xml = New XElement("Secundario",
                    New XElement("Individual",
                                 New XElement("Ano", CInt(ano))))

    End Sub

    Public Function ToXML() As XElement Implements INivel.ToXML
        Return Me.xml
    End Function

    Public Property xml As XElement
    Public Property pkIdent As Integer Implements INivel.pkIdent
    Public Property pkMatricula As Integer Implements INivel.pkMatricula
End Class
End Namespace
