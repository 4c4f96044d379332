' Builds a Secundario/Profissional fragment of year and course number for one pkMatricula. The
' year goes through CInt so the numeric AnosSec value is stored, while curso is already an integer
' and is written as given.
Namespace Niveis
Public Class Profissional
    Implements INivel
    Sub New(ano As AnosSec, curso As Integer, pkMatricula As Integer)
        Me.pkMatricula = pkMatricula

        Me.xml = New XElement("Secundario",
                    New XElement("Profissional",
                                 New XElement("Ano", CInt(ano)),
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
