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
        sRelatedDocNumber = FieldLength.Cut(docNumber, 20, "Related Doc Number", GlobalMethods.ConversionSections.Related, If(logMessage, logs, Nothing), logTemplate)
    End Sub

    Public Sub setRelatedBook(book As String)
        sRelatedBook = FieldLength.Cut(book, 30, "Related Book", GlobalMethods.ConversionSections.Related, Nothing, Nothing)
    End Sub

    Public Sub setRelatedPage(page As String)
        sRelatedPage = FieldLength.Cut(page, 10, "Related Page", GlobalMethods.ConversionSections.Related, Nothing, Nothing)
    End Sub

    Public Function Validate() As RelatedDocument
        Return New RelatedDocument With {.DocID = iDocID, .RelatedDocNumber = sRelatedDocNumber, .RelatedBook = sRelatedBook, .RelatedPage = sRelatedPage}
    End Function
End Class

''' <summary>
''' Cuts a value to its column length for the legal and related-document validators.
''' </summary>
Friend Module FieldLength
    ''' <summary>
    ''' Nothing becomes "". A value over max keeps its first max characters, and when logs is
    ''' given a Truncation entry (document from the template, if any) records both values.
    ''' </summary>
    Function Cut(value As String, max As Integer, fieldName As String, section As GlobalMethods.ConversionSections, logs As List(Of ConversionLog), logTemplate As ConversionLog) As String
        value = If(value, String.Empty)
        If value.Length <= max Then Return value
        Dim cutValue As String = value.Substring(0, max)
        If logs IsNot Nothing Then
            logs.Add(New ConversionLog With {.DocID = If(logTemplate Is Nothing, 0, logTemplate.DocID), .DocNumber = If(logTemplate Is Nothing, String.Empty, logTemplate.DocNumber),
                                             .ConversionSection = section.ToString, .Type = GlobalMethods.EventType.Truncation.ToString,
                                             .Comment = "Truncating " & fieldName, .Exception = fieldName & " value is longer than " & max & " characters, truncating this value",
                                             .InnerException = String.Empty, .OriginalValue = value, .NewValue = cutValue})
        End If
        Return cutValue
    End Function
End Module
