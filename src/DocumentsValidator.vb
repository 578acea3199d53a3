' Builds one Documents row from a source document. Each set method converts, cuts or looks up one
' value and writes it into a single Document held by the instance; several of the lookups run on
' the caller's open connection. Validate fills Paid, logs a missing instrument and returns that
' same object. ValidateDocInstrument then derives the DocumentInstruments row from the same state,
' so call it after the instrument, Book and Page setters. Log entries are added to the caller's
' list.
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain

''' <summary>
''' Collects one source document's values through its set methods and builds the Document in
''' Validate. Text longer than its Documents column is cut to the column's length and the cut is
''' logged; a value never set stays Nothing (NULL, and kept as it is by an update).
''' </summary>
Public Class DocumentsValidator
    ''' <summary>The instrument of documents without a document type.</summary>
    Public Const UNKNOWN_INSTRUMENT_CODE As String = "99-980"

    ''' <summary>
    ''' The only state of the validator. Validate returns this object itself, so later set calls
    ''' still change a document already handed out; use a new instance for each source document.
    ''' </summary>
    Private ReadOnly doc As New Document

    ''' <summary>A number over the column's 20 characters throws; a cut number would name another document.</summary>
    Public Sub setDocNumber(docNumber As String)
        ' docNumber must not be Nothing, because reading Length on Nothing throws before the check
        ' is made.
        If docNumber.Length > 20 Then Throw New ArgumentOutOfRangeException("DocNumber", "document number must be 20 characters or fewer")
        doc.DocNumber = docNumber
    End Sub

    Public Sub setInstrumentName(con As SqlConnection, name As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        ' Any ID the lookup returns replaces an earlier instrument; Validate logs the document if
        ' InstrumentID ends up 0.
        doc.InstrumentID = GlobalMethods.GetInstIDByName(con, name)
    End Sub

    ''' <summary>
    ''' Sets the instrument with this code (0 when there is none). An empty code means the unknown
    ''' instrument 99-980, which is added (department 1) and logged the first time it is needed.
    ''' </summary>
    Public Sub setInstrumentCode(con As SqlConnection, code As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        ' Nothing and "" are both treated as a missing code.
        If String.IsNullOrEmpty(code) Then code = UNKNOWN_INSTRUMENT_CODE
        doc.InstrumentID = GlobalMethods.GetInstIDByCode(con, code)
        ' Only the unknown code is created. A non-empty code that is not found, such as "ABC",
        ' keeps ID 0 and is logged later by Validate.
        If doc.InstrumentID = 0 And code = UNKNOWN_INSTRUMENT_CODE Then
            ' StoreInstrument inserts through DataController's own connection string, not con, so
            ' both must point at the same database for the lookup on the next line to find the new
            ' row.
            DataController.Instruments.StoreInstrument(New Instrument With {.Code = code, .Name = "UNKNOWN"})
            ' Insert returns a row count rather than the new identity, so the ID is read back by
            ' code.
            doc.InstrumentID = GlobalMethods.GetInstIDByCode(con, code)
            GlobalMethods.NonQuery(con, "INSERT INTO DeptInstruments (DeptID, InstrumentId) VALUES (1, @InstrumentId)", "@InstrumentId", doc.InstrumentID)
            ' Logged only when the instrument is created; later documents find 99-980 and log
            ' nothing here.
            ConversionLogWriter.logErrorMessages("Instrument Code", GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " "), "Unknown Instrument",
                "The document has no instrument code; the unknown instrument " & code & " was used", String.Empty, "Added to instrument table", logs, logTemplate)
        End If
    End Sub

    Public Sub setDepartmentID(departmentID As Integer)
        doc.DepartmentID = departmentID
    End Sub

    ''' <summary>Date.MinValue (no readable date) gives the default date.</summary>
    Public Sub setRecordingDateTime(recordDateTime As Date, defaultDate As Date, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        ' Only Date.MinValue is replaced with defaultDate; any other date is stored as given.
        doc.RecordDateTime = If(recordDateTime = Date.MinValue, defaultDate, recordDateTime)
    End Sub

    Public Sub setDocumentDate(value As Date?, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        ' The date setters store the value unchanged; Nothing stays Nothing, which Insert writes
        ' as NULL.
        doc.DocumentDate = value
    End Sub

    Public Sub setDateReturned(value As Date?, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.DateReturned = value
    End Sub

    Public Sub setCreateDateTime(value As Date?, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.CreateDateTime = value
    End Sub

    Public Sub setLastModDateTime(value As Date?, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.LastModDateTime = value
    End Sub

    Public Sub setExpirationDate(value As Date?, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.ExpirationDate = value
    End Sub

    ''' <summary>
    ''' Shared by the text setters. The length is the Documents column size, so a 12-character zip
    ''' passed to setReturnZip keeps its first 10 characters, and the cut is logged under the field
    ''' name given here.
    ''' </summary>
    Private Shared Function Cut(value As String, length As Integer, field As String, logs As List(Of ConversionLog), logTemplate As ConversionLog) As String
        Return ConversionLogWriter.Truncate(value, length, field, logs, logTemplate)
    End Function

    Public Sub setSource(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.Source = Cut(value, 50, "Source", logs, logTemplate)
    End Sub

    Public Sub setReceivedFrom(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.ReceivedFrom = Cut(value, 100, "Received From", logs, logTemplate)
    End Sub

    Public Sub setReturnMethod(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.ReturnMethod = Cut(value, 50, "Return Method", logs, logTemplate)
    End Sub

    Public Sub setReturnTo(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.ReturnTo = Cut(value, 100, "Return To", logs, logTemplate)
    End Sub

    Public Sub setReturnAdd1(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.ReturnAdd1 = Cut(value, 100, "Return Address 1", logs, logTemplate)
    End Sub

    Public Sub setReturnAdd2(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.ReturnAdd2 = Cut(value, 100, "Return Address 2", logs, logTemplate)
    End Sub

    Public Sub setReturnCity(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.ReturnCity = Cut(value, 50, "Return City", logs, logTemplate)
    End Sub

    Public Sub setReturnState(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.ReturnState = Cut(value, 20, "Return State", logs, logTemplate)
    End Sub

    Public Sub setReturnZip(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.ReturnZip = Cut(value, 10, "Return Zip", logs, logTemplate)
    End Sub

    Public Sub setBook(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.Book = Cut(value, 30, "Book", logs, logTemplate)
    End Sub

    Public Sub setPage(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.Page = Cut(value, 10, "Page", logs, logTemplate)
    End Sub

    ''' <summary>Each non-empty value is added to the notes, one per line.</summary>
    Public Sub setNotes(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        If String.IsNullOrEmpty(value) Then Return
        ' Values accumulate across calls: "A", then "", then "B" gives "A" & vbCrLf & "B". Notes
        ' are not cut to a length here.
        doc.Notes = If(String.IsNullOrEmpty(doc.Notes), value, doc.Notes & vbCrLf & value)
    End Sub

    Public Sub setInternalNotes(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        ' Replaces any earlier value rather than adding to it, and is not cut to a length.
        doc.InternalNotes = value
    End Sub

    Public Sub setUCCDesc(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.UCCDesc = Cut(value, 255, "UCC Description", logs, logTemplate)
    End Sub

    Public Sub setFileNumber(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.FileNumber = Cut(value, 30, "File Number", logs, logTemplate)
    End Sub

    Public Sub setTitleNumber(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.TitleNumber = Cut(value, 20, "Title Number", logs, logTemplate)
    End Sub

    Public Sub setReleasedBy(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.ReleasedBy = Cut(value, 100, "Released By", logs, logTemplate)
    End Sub

    ''' <summary>The customer with this code; an unknown code is logged and leaves no customer.</summary>
    Public Sub setCustomerID(value As String, con As SqlConnection, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        ' An empty code leaves CustomerID as it was, which is Nothing if it was never set.
        If String.IsNullOrEmpty(value) Then Return
        ' When several customers share a code, the lowest ID wins; the code treats a result of 0
        ' as no match.
        Dim id = GlobalMethods.ScalarInteger(con, "SELECT TOP 1 ID FROM Customers WHERE Code = @Code ORDER BY ID", "@Code", value)
        If id = 0 Then
            ' The unknown code goes into the log entry, and CustomerID is left unchanged.
            logs.Add(ConversionLogWriter.CreateLogEntry(logTemplate, "Unknown customer", Nothing, String.Empty, value, GlobalMethods.EventType.Invalid_Entry))
        Else
            doc.CustomerID = id
        End If
    End Sub

    Public Sub setFilingFee(value As Decimal, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        ' The Decimal is widened to Decimal?, so passing 0 stores 0, not NULL, and 0 is then also
        ' counted as paid.
        doc.FilingFee = value
    End Sub

    Public Sub setConsideration(value As Decimal, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.Consideration = value
    End Sub

    Public Sub setMortgageAmount(value As Decimal, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.MortgageAmount = value
    End Sub

    Public Sub setPages(value As Integer, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        ' Like the amount setters, any call stores a number, so a value of 0 is kept as 0 rather
        ' than NULL.
        doc.Pages = value
    End Sub

    Public Sub seteRecorded(value As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        doc.eRecorded = value
    End Sub

    ''' <summary>
    ''' The document; the converted filing fee counts as paid (0 without one). A document left
    ''' without an instrument is logged.
    ''' </summary>
    Public Function Validate(logs As List(Of ConversionLog)) As Document
        ' Recomputed on every Validate call: a FilingFee of 25.00 gives Paid 25.00, and a fee
        ' never set gives 0.
        doc.Paid = doc.FilingFee.GetValueOrDefault()
        If doc.InstrumentID = 0 Then
            ' Built directly, not from a template, so only DocNumber, section, type and comment
            ' are set and DocID stays 0; the document is still returned.
            logs.Add(New ConversionLog With {.DocNumber = doc.DocNumber, .ConversionSection = GlobalMethods.ConversionSections.Documents.ToString(),
                     .Type = GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " "), .Comment = "Document has no instrument"})
        End If
        Return doc
    End Function

    Public Function ValidateDocInstrument(docID As Integer) As DocumentInstrument
        ' docID comes from the caller because no setter gives the validator's Document an ID. Book
        ' and Page are the values already cut to 30 and 10 characters.
        Return New DocumentInstrument With {.DocID = docID, .InstrumentId = doc.InstrumentID, .Book = doc.Book, .Page = doc.Page}
    End Function
End Class
