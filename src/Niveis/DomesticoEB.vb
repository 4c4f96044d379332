' Basic-level counterpart keyed by pkIdent. The constructor writes cycle and year as enum integers
' under Basico/DomesticoEB, and ToXML returns that same element instance on every call, so changes
' made through it persist in the object.
Namespace Niveis
Public Class DomesticoEB
    Implements INivel

    Sub New(cicloEB As CicloEB, anoEB As AnoEB, pkIdent As Integer)
        Me.pkIdent = pkIdent
        Me.xml = New XElement("Basico",
                    New XElement("DomesticoEB",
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
