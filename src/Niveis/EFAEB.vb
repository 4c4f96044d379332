' Produces a Basico/EFAEB fragment from the EFA course type and course number, tied to a
' pkMatricula. Its tags are TipoEFA and Curso, unlike the Tipo tag used by the CEF classes.
Namespace Niveis
Public Class EFAEB
    Implements INivel
    Sub New(TipoEFA As TipoCursoEFA, Curso As Integer, pkMatricula As Integer)
        Me.pkMatricula = pkMatricula

        Me.xml = New XElement("Basico",
                    New XElement("EFAEB",
                        New XElement("TipoEFA", CInt(TipoEFA)),
                        New XElement("Curso", Curso)))
    End Sub


    Public Function ToXML() As XElement Implements INivel.ToXML
        Return Me.xml
    End Function

    Public Property xml As XElement
    Public Property pkIdent As Integer Implements INivel.pkIdent
    Public Property pkMatricula As Integer Implements INivel.pkMatricula
End Class
End Namespace
