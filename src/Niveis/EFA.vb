Namespace Niveis
''' <summary>
''' Builds one Secundario/EFA XML fragment at construction and serves it through INivel.
''' </summary>
Public Class EFA
    Implements INivel
    Sub New(curso As Integer, pkMatricula As Integer)
        Me.pkMatricula = pkMatricula

        ' TipoEFA is always 1 here; unlike EFAEB, no argument chooses it. pkIdent stays 0.
        Dim TipoEFA = 1

        ' Nesting is Secundario, then EFA, then TipoEFA and Curso; for example, curso 7 yields
        ' <Curso>7</Curso>.
        Me.xml = New XElement("Secundario",
                    New XElement("EFA",
                        New XElement("TipoEFA", TipoEFA),
                        New XElement("Curso", curso)))

    End Sub

    Public Function ToXML() As XElement Implements INivel.ToXML
        ' Returns the stored element itself, not a copy, so a caller's edits persist.
        Return Me.xml
    End Function

    ''' <summary>
    ''' Settable, so a caller can replace what ToXML returns.
    ''' </summary>
    Public Property xml As XElement
    Public Property pkIdent As Integer Implements INivel.pkIdent
    Public Property pkMatricula As Integer Implements INivel.pkMatricula
End Class
End Namespace
