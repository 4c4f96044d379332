' Holds the smallest basic-level fragment, Basico/PIEFEB, containing only the cycle as an integer
' and tied to a pkMatricula. ToXML hands back the element built in the constructor without
' rebuilding it.
Namespace Niveis
Public Class PIEFEB
    Implements INivel
    Sub New(cicloEB As CicloEB, pkMatricula As Integer)
        Me.pkMatricula = pkMatricula

        Me.xml = New XElement("Basico",
                    New XElement("PIEFEB",
                            New XElement("CicloEB", CInt(cicloEB))))
    End Sub

    Public Function ToXML() As XElement Implements INivel.ToXML
        Return Me.xml
    End Function

    Public Property xml As XElement
    Public Property pkIdent As Integer Implements INivel.pkIdent
    Public Property pkMatricula As Integer Implements INivel.pkMatricula

End Class
End Namespace
