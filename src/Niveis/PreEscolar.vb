' Represents the pre-school level; only the enrolment key is stored, and each ToXML call builds a
' new, empty PreEscolar element.
Imports System.Xml.Linq

Namespace Niveis
Public Class PreEscolar
    Implements INivel

    Property pkIdent As Integer Implements INivel.pkIdent

    Property pkMatricula As Integer Implements INivel.pkMatricula

    Public Sub New(pkMatricula As Integer)
        Me.pkMatricula = pkMatricula
    End Sub

    Public Function ToXML() As XElement Implements INivel.ToXML
        Return <PreEscolar>
               </PreEscolar>
    End Function
End Class
End Namespace
