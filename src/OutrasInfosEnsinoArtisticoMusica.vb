' Wraps ensino artístico/música details in an EnsinoArtisticoMusica element, built once in the
' constructor and returned by ToXML for OutraInformacao to embed.
Imports System.Xml.Linq

Public Class OutrasInfosEnsinoArtisticoMusica
    Implements IExportXML

#Region "Propriedades"
    Public Property xml As XElement
#End Region

#Region "Construtores"
    Sub New(ByVal codEscolas As String, ByVal ano As String, ByVal turma As String, ByVal escolaRegular As String, ByVal curso As String, ByVal inscritoAnoAnterior As String)
        ' Code, year and class become attributes of EscolaRegular, the course an attribute of
        ' InscritoAnoAnterior.
        Dim OutrasInfo = <EnsinoArtisticoMusica>
                             <EscolaRegular Codigo=<%= codEscolas %> Ano=<%= ano %> Turma=<%= turma %>><%= escolaRegular %></EscolaRegular>
                             <InscritoAnoAnterior Curso=<%= curso %>><%= inscritoAnoAnterior %></InscritoAnoAnterior>
                         </EnsinoArtisticoMusica>

        xml = OutrasInfo
    End Sub
    ''' <summary>
    ''' Leaves xml as Nothing, so ToXML returns Nothing.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
