Option Compare Text

Imports ConversionStorage
Imports ConversionStorage.Domain
Imports CSA
Imports System.Data.SqlClient

Partial Module modMain

#Region "Process Document"

    ''' <summary>
    ''' Processes the document record.
    ''' </summary>
    Public Sub ProcessDocumentRecords(ByVal dataReader As Object, ByVal sqlDestConnection As SqlConnection, ByVal cmdDest As SqlCommand, ByVal status As Status, ByVal logsList As List(Of Domain.ConversionLog), ByVal instMap As Dictionary(Of String, String))

        ' A new validator per record keeps values from the previous record from carrying over.
        Dim validator As DocumentsValidator = New DocumentsValidator()

        ' docId stays 0 until the document is inserted or, in update mode, found. The log loop
        ' below relies on that.
        Dim docId As Integer
        Dim fee As Decimal

        'Set an initial conversion log here so we have access to the docID and we can reuse the object
        Dim conversionLog As New Domain.ConversionLog With {.DocNumber = "Unknown", .ConversionSection = GlobalMethods.ConversionSections.Documents.ToString}

        'Declare variables for document
        Dim oldRec As String = String.Empty
        Dim instCode As String = String.Empty
        Dim instName As String = String.Empty

        'Retrieve a clean document ID from the datareader
        Dim documentNumber As String = "Unknown"

        'Get Department ID to insert
        Dim depID As Integer = 0

        Dim actionFieldName As String = String.Empty

        ' The mode is read from the main form once per record. Anything other than the add option
        ' checked means update.
        If My.Forms.frmMain.radAddDocs.Checked Then
            actionFieldName = "Add Records"
        Else
            actionFieldName = "Update Records"
        End If

        Try
            'We wrap the document number cleaning because if and unhandled
            'error occurs we want to know what document it's associated to
            'besides the document create date, account number can be
            'duplicated as can the slave doc's receipt

            documentNumber = "Unknown"
            ' Without a configured document number field the number stays "Unknown" and
            ' setDocNumber is never called.
            If Not String.IsNullOrEmpty(sDocNumberField) Then

                'We definitely want a doc number
                documentNumber = GlobalMethods.GetDataField(dataReader, sDocNumberField)

                'Our required field, clean it up and assign it
                If String.IsNullOrEmpty(documentNumber) Then documentNumber = "Unknown"

                'Update conversion log document ID with current document number
                conversionLog.DocNumber = documentNumber

                'Writer changes if any to conversion log
                documentNumber = Cleaner.cleanText(documentNumber, logsList, conversionLog)

                'Validate document number
                validator.setDocNumber(documentNumber)

            End If

            status.UpdateStatus("Processing doc " & documentNumber, False)

            If (documentNumber.Contains(" ")) Then
                ' A space in the number aborts the record through the outer Catch, which logs it,
                ' so nothing is inserted or updated.
                Throw New GlobalMethods.DataFormatException("Document Number has spaces in it so we know we need to fix them")
            End If

            Dim instrumentID = 0

            'Clean up doctype name
            Dim docTypeCode As String = String.Empty

            'If we don't have a docType field we don't have a document type
            If Not String.IsNullOrEmpty(docInstCodeField) Then
                'Get the docType string
                docTypeCode = GlobalMethods.GetDataField(dataReader, docInstCodeField)

                'Clean the document type string
                instCode = Cleaner.cleanText(docTypeCode, logsList, conversionLog)

                'If the string is longer than 15 characters we have a problem
                If instCode.Length > 15 Then
                    ' The names matched below are written against the cut value. "COMMUNITIZ AGRE"
                    ' and "SUPP OPER AGREE" are each exactly 15 characters.
                    instCode = instCode.Substring(0, 15)
                End If

                'If we have a doc type string
                If Not String.IsNullOrEmpty(instCode) Then

                    'Compare against a list of strings which we use to get instruments from
                    'If not clean like this we will get invalid (99-980) codes
                    If instCode = "ADDEND CONTRACT" Then
                        ' The If tests use Option Compare Text, so a lowercase source code such as
                        ' "addend contract" takes the same branch. These codes are looked up by
                        ' full instrument name instead of by code.
                        instName = "ADDENDUM TO CONTRACT"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    ElseIf instCode = "ADDEND OGL" Then
                        instName = "ADDENDUM TO OIL & GAS LEASE"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    ElseIf instCode = "AFFID" Then
                        instName = "AFFIDAVIT"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    ElseIf instCode = "AFFID RATIF" Then
                        instName = "AFFID RATIFICATION"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    ElseIf instCode = "CONSENT SUBD" Then
                        instName = "CONSENT SUBDIVIDE"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    ElseIf instCode = "COMMUNITIZ AGRE" Then
                        instName = "COMMUNITIZATION AGREEMENT"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    ElseIf instCode = "CORR DESCRIP" Then
                        instName = "CORRECT DESCRIPTION LEASE"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    ElseIf instCode = "DECREEE DISTR" Then
                        instName = "DECREE DISTRIBUTION"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    ElseIf instCode = "LETTERS" Then
                        instName = "LETTER"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    ElseIf instCode = "PR REL EASE" Then
                        instName = "Partial RELEASE EASEMENT"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    ElseIf instCode = "SUPP ASSN CONV" Then
                        instName = "SUPPL ASSN CONV B/SALELAT"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    ElseIf instCode = "SUPP CERT SALE" Then
                        instName = "SUPPLEMENT CERTIFICATE SALE"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    ElseIf instCode = "SUPP MTG" Then
                        instName = "SUPPLEMENTAL MORTGAGE"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    ElseIf instCode = "SUPP OPER AGREE" Then
                        instName = "SUPPLEMENT TO OPERATING AGREE"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    ElseIf instCode = "SUPP PIPE EASE" Then
                        instName = "SUPPLEMENT PIPELINE EASE & R/W"
                        instrumentID = GlobalMethods.GetInstIDByName(sqlDestConnection, instName)
                        Call validator.setInstrumentName(sqlDestConnection, instName, logsList, conversionLog)

                    Else
                        ' Codes not listed above are looked up by code as they stand.
                        instrumentID = GlobalMethods.GetInstIDByCode(sqlDestConnection, instCode)
                        Call validator.setInstrumentCode(sqlDestConnection, instCode, logsList, conversionLog)
                    End If

                    ' A zero id means neither lookup found an instrument. One is then created,
                    ' linked to an office and logged before the record continues.
                    If instrumentID = 0 Then

                        'Create new instruments
                        Call CreateNewInstruments(instCode, GlobalMethods.GetDataField(dataReader, docInstCodeField), status)

                        'Get the new instrument id
                        instrumentID = GlobalMethods.GetNewRecordID(sqlDestConnection, "Instruments")

                        'We need to relate it to the Quatelor office
                        Dim cmdDeptInst As New SqlCommand With {
                            .Connection = sqlDestConnection
                        }
                        Dim strDeptInst As String
                        ' Office 1, which every document uses, always gets the instrument. UCC
                        ' codes also go to office 3.
                        Dim officeID As Integer = 1
                        ' " UCC" has a leading space, so a code that is just "UCC FS" would not
                        ' match the Contains test. That is why it is checked on its own.
                        If instCode.Contains(" UCC") Or instCode = "UCC FS" Then
                            officeID = 3 'Beldebex office needs UCC instruments too
                        End If
                        strDeptInst = "INSERT INTO DeptInstruments (DeptID, InstrumentId) VALUES (@DeptID, @InstrumentId)"
                        cmdDeptInst.CommandText = strDeptInst
                        cmdDeptInst.Parameters.AddWithValue("@DeptID", 1)
                        cmdDeptInst.Parameters.AddWithValue("@InstrumentId", instrumentID)
                        Try
                            cmdDeptInst.ExecuteNonQuery()
                            If officeID <> 1 Then
                                cmdDeptInst.Parameters("@DeptID").Value = officeID
                                cmdDeptInst.ExecuteNonQuery()
                            End If
                        Finally
                            cmdDeptInst.Dispose()
                        End Try

                        ' The event type "Invalid_Entry" is logged as "Invalid Entry".
                        ConversionLogWriter.logErrorMessages("Instrument Code",
                        GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " "),
                        "Unknown Instrument",
                        "The given instrument code could not be found in the instrument table",
                        instCode, "Added to instrument table", logsList, conversionLog)

                        ' The code lookup is repeated after the insert so it can find the
                        ' instrument just added.
                        Call validator.setInstrumentCode(sqlDestConnection, instCode, logsList, conversionLog)


                    End If

                End If

            Else

                'No document type available, Unknown instrument type with default code 99-980
                Call validator.setInstrumentCode(sqlDestConnection, String.Empty, logsList, conversionLog)

            End If

            'Make department id Quatelor always 1
            depID = 1

            ' The department is fixed at 1. The same value is used for the document lookup and the
            ' conversion key.
            validator.setDepartmentID(depID)

            Dim recDate As String = GlobalMethods.GetDataField(dataReader, recordDateField)
            Dim recTime As String = GlobalMethods.GetDataField(dataReader, recordTimeField)

            Dim recDateTime As DateTime = DateTime.MinValue

            Try
                'We're making  lot of assumptions here because we don't know what the time means exactly
                If Not String.IsNullOrEmpty(recTime) Then

                    'We need to strip the seconds off, AM/PM is not set perfectly, but close enough
                    If recTime.StartsWith("00") Then
                        ' An hour of "00" is replaced outright with 8 in the morning rather than
                        ' given a suffix.
                        recTime = "08:00:00 am"
                    ElseIf recTime < "07" Or recTime.StartsWith("12") Then
                        recTime = recTime & " pm"
                    Else
                        recTime = recTime & " am"
                    End If

                End If

                ' A date of "2015-03-04" and a time of "02:10:00" give "2015-03-04 02:10:00 pm".
                Dim recordDateTime As String = recDate & " " & recTime

                'Force add it to the destination table
                If Not String.IsNullOrEmpty(recordDateTime) Then
                    ' Any exception here, including one from reading .Value, sends the record to
                    ' the inner Catch, so a bad date never stops the document.
                    recDateTime = GlobalMethods.ParseDateTime(recordDateTime, "RecDate", logsList, conversionLog, "").Value
                    Call validator.setRecordingDateTime(recDateTime, DEFAULT_DATE, logsList, conversionLog)
                Else
                    Call validator.setRecordingDateTime(DateTime.MinValue, DEFAULT_DATE, logsList, conversionLog)
                End If
            Catch ex As Exception
                Call validator.setRecordingDateTime(DateTime.MinValue, DEFAULT_DATE, logsList, conversionLog)
            End Try

            ' This call runs whatever happened above. If parsing threw, recDateTime is still
            ' DateTime.MinValue, so this last call gets the same fallback the Catch passed.
            Call validator.setRecordingDateTime(recDateTime, DEFAULT_DATE, logsList, conversionLog)

            Dim docDate As String = GlobalMethods.GetDataField(dataReader, documentDateField)

            ' The placeholder dates "0001-01-01" and "01/01/0001" count as no date, so
            ' setDocumentDate is not called.
            If Not String.IsNullOrEmpty(docDate) And docDate <> "0001-01-01" And docDate <> "01/01/0001" Then
                Call validator.setDocumentDate(GlobalMethods.GetDataFieldAsDate(dataReader, documentDateField, logsList, conversionLog), logsList, conversionLog)
            End If

            Call validator.setSource(GlobalMethods.GetDataField(dataReader, howReceivedField), logsList, conversionLog)
            Call validator.setReceivedFrom(GlobalMethods.GetDataField(dataReader, receiveFromField), logsList, conversionLog)
            Call validator.setReturnMethod(GlobalMethods.GetDataField(dataReader, returnMethodField), logsList, conversionLog)

            Dim returnDate As String = GlobalMethods.GetDataField(dataReader, returnDateField)

            ' The same placeholder dates skip setDateReturned.
            If Not String.IsNullOrEmpty(returnDate) And returnDate <> "0001-01-01" And returnDate <> "01/01/0001" Then
                Call validator.setDateReturned(GlobalMethods.GetDataFieldAsDate(dataReader, returnDateField, logsList, conversionLog), logsList, conversionLog)
            End If

            Call validator.setReturnTo(GlobalMethods.GetDataField(dataReader, returnToField), logsList, conversionLog)
            Call validator.setReturnAdd1(GlobalMethods.GetDataField(dataReader, returnAdd1Field), logsList, conversionLog)
            Call validator.setReturnAdd2(GlobalMethods.GetDataField(dataReader, returnAdd2Field), logsList, conversionLog)
            Call validator.setReturnCity(GlobalMethods.GetDataField(dataReader, returnCityField), logsList, conversionLog)
            Call validator.setReturnState(GlobalMethods.GetDataField(dataReader, returnStateField), logsList, conversionLog)
            ' An all-zero zip "00000" becomes empty. The Replace removes that run wherever it
            ' appears in the value.
            Call validator.setReturnZip(GlobalMethods.GetDataField(dataReader, returnZipField).replace("00000", ""), logsList, conversionLog)

            fee = GlobalMethods.GetDataFieldAsDecimal(dataReader, feeField, logsList, conversionLog)

            Call validator.setFilingFee(fee, logsList, conversionLog)

            Call validator.setConsideration(GlobalMethods.GetDataFieldAsDecimal(dataReader, considerationField, logsList, conversionLog), logsList, conversionLog)

            ' The create time is only set when adding. Updates keep the existing document's create
            ' time.
            If actionFieldName = "Add Records" Then
                Call validator.setCreateDateTime(GlobalMethods.GetDataFieldAsDateTime(dataReader, createDateTimeField, logsList, conversionLog), logsList, conversionLog)
            End If

            Call validator.setLastModDateTime(GlobalMethods.GetDataFieldAsDateTime(dataReader, modifiedDateTimeField, logsList, conversionLog), logsList, conversionLog)

            Dim pages As Integer = 1
            Dim docStartPage As Integer = GlobalMethods.GetDataFieldAsInteger(dataReader, docStartPageField, logsList, conversionLog)
            Dim docEndPage As Integer = GlobalMethods.GetDataFieldAsInteger(dataReader, docEndPageField, logsList, conversionLog)
            ' Pages are computed only when both pages are positive. Start 12 and end 14 gives 3.
            ' If either is zero, the default of 1 is used.
            If docStartPage > 0 And docEndPage > 0 Then
                pages = docEndPage - docStartPage + 1
            End If

            ' When the end page is before the start page the count is zero or negative. For
            ' example, start 14 and end 12 gives -1, and setPages is skipped.
            If pages > 0 Then

                Call validator.setPages(pages, logsList, conversionLog)

            End If

            Dim dataBookType As String = GlobalMethods.GetDataField(dataReader, docBookField)

            ' This is the start page field read as text. It feeds setPage and, on update,
            ' docInstrument.Page.
            Dim dataBookNumber As String = GlobalMethods.GetDataField(dataReader, docStartPageField)

            ' A "0" book or page counts as absent, so two zeros alone never create a book
            ' reference.
            If dataBookNumber = "0" Then
                dataBookNumber = ""
            End If

            If dataBookType = "0" Then
                dataBookType = ""
            End If

            ' Either value is enough. The other may go through as an empty string.
            If Not String.IsNullOrEmpty(dataBookType) Or Not String.IsNullOrEmpty(dataBookNumber) Then

                dataBookType = GetBookTypeTranslation(dataBookType)

                Call validator.setBook(dataBookType, logsList, conversionLog)
                Call validator.setPage(dataBookNumber, logsList, conversionLog)

            End If

            Call validator.setNotes(GlobalMethods.GetDataField(dataReader, docNotesField), logsList, conversionLog)
            Call validator.setNotes(GlobalMethods.GetDataField(dataReader, docNote1Field), logsList, conversionLog)
            Call validator.setNotes(GlobalMethods.GetDataField(dataReader, docNote2Field), logsList, conversionLog)
            Call validator.setNotes(GlobalMethods.GetDataField(dataReader, docNote3Field), logsList, conversionLog)

            'Validate internal notes - not affected by column mapping
            Call validator.setInternalNotes(GlobalMethods.GetDataField(dataReader, docInternalNoteField), logsList, conversionLog)

            Call validator.setCustomerID(GlobalMethods.GetDataField(dataReader, docCustomerIdField), sqlDestConnection, logsList, conversionLog)
            Call validator.setUCCDesc(GlobalMethods.GetDataField(dataReader, uccDescField), logsList, conversionLog)
            Call validator.setFileNumber(GlobalMethods.GetDataField(dataReader, fileNumberField), logsList, conversionLog)
            Call validator.setTitleNumber(GlobalMethods.GetDataField(dataReader, docTitleNumberField), logsList, conversionLog)
            Call validator.setReleasedBy(GlobalMethods.GetDataField(dataReader, releasedByField), logsList, conversionLog)
            Call validator.setExpirationDate(GlobalMethods.GetDataFieldAsDate(dataReader, expirationDateField, logsList, conversionLog), logsList, conversionLog)
            Call validator.setMortgageAmount(GlobalMethods.GetDataFieldAsDecimal(dataReader, mortgageAmountField, logsList, conversionLog), logsList, conversionLog)
            Call validator.seteRecorded(GlobalMethods.GetDataFieldAsBoolean(dataReader, eRecordedField, logsList, conversionLog), logsList, conversionLog)

            'validate the document
            Dim doc As Document = validator.Validate(logsList)

            ' Paid is read through .Value. A failure here lands in the outer Catch before any
            ' document, receipt or fee is written for this record.
            Dim actualPaidAmt As Decimal = doc.Paid.Value

            If actionFieldName = "Update Records" Then
                status.UpdateStatus("Updating existing doc " & documentNumber, False)

                'Look for doc to update using doc_num and department ID
                Dim doc_id As Integer = GlobalMethods.GetDocID(sqlDestConnection, documentNumber, depID)

                ' Update mode never inserts. With no matching document, a log entry is written and
                ' the record ends here.
                If doc_id > 0 Then
                    docId = doc_id

                    Dim existingDocInstId As Integer = GlobalMethods.GetDocInstrumentID(sqlDestConnection, doc_id)

                    'Retrieve existing document record
                    Dim existingDoc = ConversionStorage.DataController.Documents.GetDocument(documentNumber, depID)

                    'Update existing document values
                    existingDoc = GlobalMethods.UpdateExistingDocFields(existingDoc, doc)

                    'Update document record in WIN database
                    ConversionStorage.DataController.Documents.UpdateDocument(existingDoc)

                    'Update the doc instrument record
                    Dim docInstrument As DocumentInstrument = validator.ValidateDocInstrument(doc_id)

                    'Update existing doc_inst type and slave for saving
                    docInstrument.Book = dataBookType
                    ' Book and Page are overwritten with the translated book type and page text,
                    ' even when these are empty.
                    docInstrument.Page = dataBookNumber

                    Dim existingDocInst As DocumentInstrument = ConversionStorage.DataController.DocumentInstruments.GetDocInstrument(existingDocInstId)

                    'Update existing doc instrument values
                    existingDocInst = GlobalMethods.UpdateExistingDocInstrumentFields(existingDocInst, docInstrument)

                    'Update doc instrument record in WIN database
                    ConversionStorage.DataController.DocumentInstruments.UpdateDocumentInstrument(existingDocInst)

                    ' Receipt items and transactions are only touched for a positive paid amount.
                    ' Zero leaves them as they are.
                    If actualPaidAmt > 0 Then

                        'Update receipt items and fees tables
                        Call GlobalMethods.UpdateConvertedReceiptItems(sqlDestConnection, doc_id, existingDoc.ReceiptID, docInstrument.InstrumentId, actualPaidAmt)

                        'Update transactions table
                        Call GlobalMethods.UpdateConvertedTransactions(sqlDestConnection, doc_id, existingDoc.ReceiptID, actualPaidAmt)

                    End If

                Else
                    GlobalMethods.WriteConversionLog(0, _
                    conversionLog.DocNumber, _
                    oldRec, _
                    instCode, _
                    "Unable to find existing docId", _
                    "No DocID found", _
                    "Unable to find document docId to do update", _
                    GlobalMethods.ConversionSections.Documents.ToString, _
                    GlobalMethods.EventType.Invalid_Entry.ToString)

                End If

            Else
                status.UpdateStatus("Inserting new doc " & documentNumber, False)

                Dim receiptId = 0
                Dim actualReceiptNumber As String = String.Empty

                If actualPaidAmt > 0 Then

                    Dim actualNewReceiptCounter As Integer = GlobalMethods.GetReceiptCount(sqlDestConnection) + 1
                    ' The number is the receipt count plus one, padded to six digits. A count of
                    ' 41 gives "CO000042". PadLeft never truncates, so a count of 999999 gives
                    ' "CO1000000".
                    actualReceiptNumber = "CO" & actualNewReceiptCounter.ToString().PadLeft(6, "0"c)

                    'Create receipt object
                    Dim receipt As New Receipt With {.ReceiptNumber = actualReceiptNumber, .ReceiptDateTime = doc.RecordDateTime, .CreateDateTime = Now, .Amount = actualPaidAmt}

                    'Store receipt
                    ConversionStorage.DataController.Receipt.StoreReceipt(receipt)

                    'Retireve receipt id
                    receiptId = GlobalMethods.GetNewRecordID(sqlDestConnection, "Receipts")

                    ' ReceiptID is only assigned when something was paid. With no payment,
                    ' whatever Validate set is kept.
                    doc.ReceiptID = receiptId

                End If

                'We now have a doc object and logs list -> insert the doc
                If InsertDocRecord(sqlDestConnection, doc) > 0 Then

                    'Get the new doc id
                    docId = GlobalMethods.GetNewRecordID(sqlDestConnection, "Documents")

                    'Create a new doc-id -> source doc id conversion key
                    ' The key ties the new DocID to the cleaned source document number. Department
                    ' is stored as text, e.g. "1".
                    Dim convKey As ConversionStorage.Domain.ConversionKey = New ConversionStorage.Domain.ConversionKey() With {.DocID = docId, .DocumentID = documentNumber, .Department = depID.ToString(), .AttachmentID = String.Empty}
                    'Insert the conversion key
                    DataController.ConversionKeyProvider.StoreConversionKey(convKey)

                    'Create doc instrument object
                    Dim docInstrument As DocumentInstrument = validator.ValidateDocInstrument(docId)

                    'Store the document instrument
                    DataController.DocumentInstruments.StoreDocumentInstrument(docInstrument)

                    'Insert the eventlogs and register them in conversion log, pass the new doc_id
                    Call GlobalMethods.InsertEventLogs(sqlDestConnection, docId, conversionLog.DocNumber, 1, 0)

                    If actualPaidAmt > 0 Then

                        ' Fees are written only with a positive paid amount, so receiptId here is
                        ' always the receipt stored above.
                        GlobalMethods.InsertFees(sqlDestConnection, receiptId, docId, docInstrument.InstrumentId, depID, actualPaidAmt)

                    End If

                End If

            End If

            If logsList.Any Then

                'Update doc_id in table
                For Each log In logsList
                    ' docId is the inserted or updated document. When no document was found to
                    ' update, or InsertDocRecord returns 0, every log keeps DocID 0.
                    log.DocID = docId
                Next

                DataController.ConversionLogProvider.StoreConversionLogs(logsList)

                ' Clearing happens after storing here, and in the outer Catch when an exception
                ' reaches it, so no entry is left for the next record.
                logsList.Clear()

            End If

        Catch e As Exception

            ' This record's entries are dropped, so they are not stored under the next record's
            ' document id.
            logsList.Clear()

            ' DocNumber is still "Unknown" if the exception came before the number was read.
            GlobalMethods.WriteConversionLog(0, _
            conversionLog.DocNumber, _
            oldRec, _
            instCode, _
            e.Message, _
            If(e.InnerException IsNot Nothing, e.InnerException.ToString(), String.Empty), _
            "Exception occurred creating document record", _
            GlobalMethods.ConversionSections.Documents.ToString, _
            GlobalMethods.EventType.Exception.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Translates a source book type code to the book name stored. This county's book types are
    ''' stored as they are, trimmed.
    ''' </summary>
    Public Function GetBookTypeTranslation(ByVal bookType As String) As String
        Return (bookType & "").Trim()
    End Function

    ''' <summary>
    ''' Inserts the document as a new Documents row and returns the rows inserted, so more than 0
    ''' means it was stored. A failure is logged and gives 0.
    ''' </summary>
    Public Function InsertDocRecord(ByVal sqlDestConnection As SqlConnection, ByVal doc As Document) As Integer
        Try
            Return DataController.Insert("Documents", doc, sqlDestConnection)
        Catch ex As Exception
            GlobalMethods.WriteConversionLog(0, doc.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty),
                                             "Exception occurred writing document", GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Exception.ToString())
            Return 0
        End Try
    End Function

#End Region


End Module
