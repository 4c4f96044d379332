' Nested record type in the partial Escolas class holding five values, all set by one constructor;
' the properties stay publicly writable afterwards.
Imports ExportacaoMISI.Comum
Imports InovarDal
Partial Public Class Escolas
    Class esc
        Public Property codEscola As String
        Public Property codAgrp As String
        Public Property escola As String
        Public Property sede As String
        Public Property encerrada As Boolean

        ''' <summary>
        ''' Each argument is assigned to its matching property as given, with no checks, so Nothing
        ''' or empty strings are stored unchanged.
        ''' </summary>
        Public Sub New(ByVal codEscola As String, ByVal codAgrp As String, ByVal escola As String, ByVal sede As String, ByVal encerrada As Boolean)
            Me.codEscola = codEscola
            Me.codAgrp = codAgrp
            Me.escola = escola
            Me.sede = sede
            Me.encerrada = encerrada
        End Sub
    End Class

End Class
