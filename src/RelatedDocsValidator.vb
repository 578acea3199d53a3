Imports ConversionStorage.Domain

Public Class RelatedDocsValidator
    Public Sub setDocID(docID As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub setRelatedDocNumber(docNumber As String, logMessage As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setRelatedBook(book As String)
        Throw New NotImplementedException()
    End Sub

    Public Sub setRelatedPage(page As String)
        Throw New NotImplementedException()
    End Sub

    Public Function Validate() As RelatedDocument
        Throw New NotImplementedException()
    End Function
End Class
