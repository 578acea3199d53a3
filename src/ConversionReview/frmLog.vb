Imports System.Data.SqlClient

Namespace Global.ConversionReview.Conversions

    Public Class frmLog
        Inherits Form

        Public Property ServerName As String
        Public Property DatabaseName As String
        Public Property con As SqlConnection
    End Class
End Namespace
