' Describes a secondary CEF enrolment as a Secundario/CEF fragment holding the type as its enum
' integer and the course number as given. The record is keyed by pkMatricula, leaving pkIdent at
' zero.
Namespace Niveis
Public Class CEF
    Implements INivel
    Sub New(tipo As TipoCEFSecundario, curso As Integer, pkMatricula As Integer)
        Me.pkMatricula = pkMatricula

        Me.xml = New XElement("Secundario",
                    New XElement("CEF",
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
