' Builds a Secundario/RegularCH fragment with year and course for a given pkMatricula. Its
' structure matches Profissional except for the child tag name, and pkIdent remains zero unless a
' caller sets it.
Namespace Niveis
Public Class RegularCH
    Implements INivel
    Sub New(ano As AnosSec, curso As Integer, pkMatricula As Integer)
        Me.pkMatricula = pkMatricula

        Me.xml = New XElement("Secundario",
                    New XElement("RegularCH",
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
