' Describes a vocational basic-level enrolment as a Basico/VocacionalEB fragment of cycle, course
' duration and year. All three values are stored as enum integers, the record is keyed by
' pkMatricula, and ToXML returns that element.
Namespace Niveis
Public Class VocacionalEB
    Implements INivel
    Public Property CicloEB As String
    Public Property DuracaoCurso As String
    Public Property Ano As String


    ''' <summary>
    ''' The year uses AnosCursoVoc rather than AnosSec, so its integer follows that enum's
    ''' numbering. All three children are siblings under VocacionalEB despite the uneven
    ''' indentation.
    ''' </summary>
    Sub New(cicloEB As CicloEB, duracaoCurso As DuracaoCursoVoc, ano As AnosCursoVoc, pkMatricula As Integer)
        Me.pkMatricula = pkMatricula

        Me.xml = New XElement("Basico",
                    New XElement("VocacionalEB",
                            New XElement("CicloEB", CInt(cicloEB)),
                                         New XElement("DuracaoCurso", CInt(duracaoCurso)),
                                         New XElement("Ano", CInt(ano))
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
