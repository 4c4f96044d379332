' Stand-in for the host's InovarMais.Core constants and shared enums that src/ reads.
Namespace InovarMais.Core.Constants

    Public Class NivelEnsinoConstants
        ''' <summary>The school year from which the basic-education programme applies.</summary>
        Public Const EBProgramaAnoImplementacao As Integer = 2015
    End Class

End Namespace

Namespace InovarMais.Core.Shared

    ''' <summary>The reporting moments 1 to 4 of a school year.</summary>
    Public Enum MomentoExportExtra
        Momento01 = 1
        Momento02 = 2
        Momento03 = 3
        Momento04 = 4
    End Enum

End Namespace
