' Stand-in for the host's InovarServices.GLOBAL_ enums of the MISI export: the reporting moments
' and the MISI situation codes of a student.
Namespace InovarServices.GLOBAL_

    ''' <summary>The reporting moments of a school year: the value is the moment's number.</summary>
    Public Enum EMomentos As Integer
        Momento_2 = 2
        Momento_3 = 3
        Momento_4 = 4
    End Enum

    ''' <summary>The MISI codes of a student's current situation (SituacaoActual).</summary>
    Public Enum EMiSiSituacao As Integer
        ''' <summary>Enrolled (matriculado).</summary>
        Inscrito = 1
        ''' <summary>No result recorded at the end of the year.</summary>
        SemResultado = 10
    End Enum

End Namespace
