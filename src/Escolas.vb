' Holds a list of esc items behind a plain read/write property.
Imports System.Xml.Serialization
Partial Public Class Escolas

    ''' <summary>
    ''' Stays Nothing until a list is assigned.
    ''' </summary>
    Private _EscolasMISI As List(Of esc)
    Public Property EscolasMISI() As List(Of esc)
        Get
            Return Me._EscolasMISI
        End Get
        Set(ByVal value As List(Of esc))
            ' Stores the caller's list reference, so both sides share one list.
            Me._EscolasMISI = value
        End Set
    End Property

End Class
