' Builds a Basico element holding an ArtisticoEB level at construction and stores the enrolment
' key; ToXML returns that stored element.
Imports System.Xml.Linq
Imports ExportacaoMISI.MISI

Namespace Niveis
Public Class ArtisticoEB
    Implements INivel

    Public Property xml As XElement
    ''' <summary>
    ''' Not set by the constructor, so it stays 0 until assigned.
    ''' </summary>
    Public Property pkIdent As Integer Implements INivel.pkIdent
    Public Property pkMatricula As Integer Implements INivel.pkMatricula

    Public Sub New(cicloEB As CicloEB, anoEB As AnoEB, regime As Regime, curso As Integer, pkMatricula As Integer)
        Me.pkMatricula = pkMatricula
        ' Each enum is written as its integer value through CInt.
        Me.xml = <Basico>
                     <ArtisticoEB>
                         <CicloEB><%= CInt(cicloEB) %></CicloEB>
                         <AnoEB><%= CInt(anoEB) %></AnoEB>
                         <Regime><%= CInt(regime) %></Regime>
                         <Curso><%= curso %></Curso>
                     </ArtisticoEB>
                 </Basico>
    End Sub

    Public Function ToXML() As XElement Implements INivel.ToXML
        Return xml
    End Function
End Class
End Namespace
