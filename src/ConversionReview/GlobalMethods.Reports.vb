Imports System.Data.SqlClient

Namespace Global.ConversionReview.Common

    Partial Public Module GlobalMethods

        Public Sub DoDocCountsReport(con As SqlConnection, logPath As String)
            Throw New NotImplementedException()
        End Sub

        Public Sub DoMarriageLicenseBalanceReport(con As SqlConnection, logPath As String)
            Throw New NotImplementedException()
        End Sub

        Public Sub DoTitlesBalancingReport(con As SqlConnection, logPath As String)
            Throw New NotImplementedException()
        End Sub

        Public Sub DoConversionReport(con As SqlConnection, logPath As String, status As Global.AllaNia.Status)
            Throw New NotImplementedException()
        End Sub

        Public Sub FindDocumentsWithoutImages(con As SqlConnection, status As Global.AllaNia.Status)
            Throw New NotImplementedException()
        End Sub

        Public Function AutoFormatDate(text As String) As String
            Throw New NotImplementedException()
        End Function
    End Module
End Namespace
