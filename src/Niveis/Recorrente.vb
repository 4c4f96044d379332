' Represents a recurrent secondary enrolment as Secundario/Recorrente XML holding the year, course
' and attendance regime, keyed by pkMatricula. ToXML returns the element that the constructor
' built.
Namespace Niveis
Public Class Recorrente
    Implements INivel
    Public Property Ano As String
    Public Property Rec_Curso As String
    Public Property RegimeFrequencia As String

    ''' <summary>
    ''' Both enum arguments become their integer values in the XML. rec_curso is written unchanged
    ''' under the Rec_Curso tag, and pkIdent is left at zero.
    ''' </summary>
    Sub New(ano As AnosSec, rec_curso As Integer, regimeFrequencia As RegimeRecorrente, pkMatricula As Integer)
        Me.pkMatricula = pkMatricula

        Me.xml = New XElement("Secundario",
                    New XElement("Recorrente",
                                 New XElement("Ano", CInt(ano)),
                                 New XElement("Rec_Curso", rec_curso),
                                 New XElement("RegimeFrequencia", CInt(regimeFrequencia))))
    End Sub

    Public Function ToXML() As XElement Implements INivel.ToXML
        Return Me.xml
    End Function

    Public Property xml As XElement
    Public Property pkIdent As Integer Implements INivel.pkIdent
    Public Property pkMatricula As Integer Implements INivel.pkMatricula
End Class
End Namespace
