' Stand-in for two small parts of the host's InovarDal library that are not table classes:
' InovarDal.SubSonicHelper (the connection strings of the SubSonic providers) and
' InovarDal.DataStructRegular (the per-class configuration records kept as extra class data).

Namespace InovarDal.SubSonicHelper

    Public Class ConnString

        ''' <summary>The connection string of each database, as its SubSonic provider holds it.</summary>
        Public Class SubsonicProviderHelpers

            Public Shared ReadOnly Property Profissional As String
                Get
                    Return SubSonic.DataService.Providers("SubSonicProviderProfissional").DefaultConnectionString
                End Get
            End Property

            Public Shared ReadOnly Property Basico As String
                Get
                    Return SubSonic.DataService.Providers("SubSonicProviderEnsinoBasico").DefaultConnectionString
                End Get
            End Property

        End Class

    End Class

End Namespace

Namespace InovarDal.DataStructRegular

    ''' <summary>The summary settings of one class: the length of a lesson period, in minutes.</summary>
    Public Class ConfigTurmaSumario
        Public Property MinutosTempoLectivo As Integer
    End Class

End Namespace
