' Describes an artistic secondary enrolment as a Secundario/Artistico XML fragment that the
' constructor builds once and ToXML returns. Only pkMatricula is set, so pkIdent stays zero unless
' a caller assigns it.
Namespace Niveis
Public Class Artistico
    Implements INivel
    Sub New(ano As AnosSec, curso As Integer, regime As Regime, pkMatricula As Integer)
        Me.pkMatricula = pkMatricula

        Me.xml = New XElement("Secundario",
                    New XElement("Artistico",
                                 New XElement("Ano", CInt(ano)),
                                 New XElement("Curso", curso),
                                 New XElement("Regime", CInt(regime))))

    End Sub

    Public Function ToXML() As XElement Implements INivel.ToXML
        ' Returns the stored element itself rather than a copy, so changes made by a caller
        ' persist in this object.
        Return Me.xml
    End Function

    Public Property xml As XElement
    Public Property pkIdent As Integer Implements INivel.pkIdent
    Public Property pkMatricula As Integer Implements INivel.pkMatricula
End Class
End Namespace
