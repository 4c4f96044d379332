' Builds a Secundario/Domestico fragment that carries only the year, written as the integer of the
' AnosSec value. Unlike the course-based levels, it is keyed by pkIdent and leaves pkMatricula at
' zero.
Namespace Niveis
Public Class Domestico
    Implements INivel
    Sub New(ano As AnosSec, pkIdent As Integer)
        Me.pkIdent = pkIdent
        Me.xml = New XElement("Secundario",
                    New XElement("Domestico",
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
