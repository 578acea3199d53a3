Imports ConversionStorage.Domain

''' <summary>
''' Collects one related-document reference and builds the RelatedDocument row; values longer
''' than their RelatedDocuments columns are cut.
''' </summary>
Public Class RelatedDocsValidator
    Private iDocID As Integer = 0
    Private sRelatedDocNumber As String = String.Empty
    Private sRelatedBook As String = String.Empty
    Private sRelatedPage As String = String.Empty

    Public Sub setDocID(docID As Integer)
        iDocID = docID
    End Sub

    ''' <summary>
    ''' Over 20 characters keeps the first 20; the cut is logged when logMessage is set and logs
    ''' is given (the template may be Nothing).
    ''' </summary>
    Public Sub setRelatedDocNumber(docNumber As String, logMessage As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        sRelatedDocNumber = ConversionLogWriter.Truncate(If(docNumber, String.Empty), 20, "Related Doc Number", If(logMessage, logs, Nothing),
                                                         If(logTemplate, New ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.Related.ToString}))
    End Sub

    Public Sub setRelatedBook(book As String)
        sRelatedBook = ConversionLogWriter.Truncate(If(book, String.Empty), 30, "Related Book", Nothing, Nothing)
    End Sub

    Public Sub setRelatedPage(page As String)
        sRelatedPage = ConversionLogWriter.Truncate(If(page, String.Empty), 10, "Related Page", Nothing, Nothing)
    End Sub

    Public Function Validate() As RelatedDocument
        Return New RelatedDocument With {.DocID = iDocID, .RelatedDocNumber = sRelatedDocNumber, .RelatedBook = sRelatedBook, .RelatedPage = sRelatedPage}
    End Function
End Class
