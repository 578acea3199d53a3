Imports System.Data.SqlClient

Namespace Global.ConversionReview.Common

    Partial Public Module GlobalMethods

        Public Function GetKeyId(con As SqlConnection, docNumber As String) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function getLegalSort(con As SqlConnection, docID As Integer) As Integer
            Throw New NotImplementedException()
        End Function
    End Module
End Namespace
