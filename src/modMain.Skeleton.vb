Imports System.Data.SqlClient
Imports ConversionStorage.Domain

Partial Module modMain
    ' TEMPORARY skeleton: each member moves to its own modMain part with its real body.
    Public Sub ConvertParties(conSrc As Object, sqlDestConnection As SqlConnection)
        Throw New NotImplementedException()
    End Sub

    Public Sub ConvertLegals(conSrc As Object, sqlDestConnection As SqlConnection)
        Throw New NotImplementedException()
    End Sub

    Public Sub ProcessImages(dataReader As Object, sqlDestConnection As SqlConnection, cmdDest As SqlCommand, srcFolder As String, destFolder As String, copyMove As GlobalMethods.CopyOrMoveImage, logs As List(Of ConversionLog))
        Throw New NotImplementedException()
    End Sub

    Public Function GetBookTypeTranslation(bookType As String) As String
        Throw New NotImplementedException()
    End Function

    Public Function InsertDocRecord(con As SqlConnection, doc As Document) As Integer
        Throw New NotImplementedException()
    End Function
End Module
