' Builds a Basico/IndividualEB fragment with cycle and year written as enum integers, keyed by
' pkIdent. Its layout and keying match DomesticoEB except for the child element name, so that tag
' is what distinguishes the two fragments.
Namespace Niveis
Public Class IndividualEB
    Implements INivel

    Sub New(cicloEB As CicloEB, anoEB As AnoEB, pkIdent As Integer)
        Me.pkIdent = pkIdent
        Me.xml = New XElement("Basico",
                    New XElement("IndividualEB",
                        New XElement("CicloEB", CInt(cicloEB)),
                        New XElement("AnoEB", CInt(anoEB))
                        ))
    End Sub


    Public Function ToXML() As XElement Implements INivel.ToXML
        Return Me.xml
    End Function

    Public Property xml As XElement
    Public Property pkIdent As Integer Implements INivel.pkIdent
    Public Property pkMatricula As Integer Implements INivel.pkMatricula
End Class
End Namespace
