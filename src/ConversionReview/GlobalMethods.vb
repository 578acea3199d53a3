Imports System.Data.SqlClient
Imports System.IO
Imports ConversionStorage.Domain

Namespace Global.ConversionReview.Common

    ''' <summary>
    ''' Shared helpers of the conversion: the log, reading typed values from a source row, and
    ''' the destination lookups and writes that the sections share.
    ''' </summary>
    Partial Public Module GlobalMethods

        Public Enum EventType
            Start_Conversion
            End_Conversion
            Start_Section
            End_Section
            Exception
            Invalid_Entry
            Data_Correction
            Truncation
        End Enum

        Public Enum ConversionSections
            Conversion
            Instruments
            Lookups
            Documents
            Parties
            Legals
            Related
            Titles
            TitleLiens
            SplitImages
            Images
            Subdivisions
            Cities
            TitleLookups
        End Enum

        Public Enum CopyOrMoveImage
            Move
            CopySkip
            CopyOverwrite
        End Enum

        ''' <summary>
        ''' Thrown for a source value that the conversion cannot take as it is.
        ''' </summary>
        Public Class DataFormatException
            Inherits Exception

            Public Sub New(message As String)
                MyBase.New(message)
            End Sub
        End Class

        ' The text log of the running conversion, opened and closed by frmMain.Convert.
        Public mLogFileFileStream As FileStream
        Public mLogFileStreamWriter As StreamWriter
        ' Set when a section met a problem worth the closing "there were warnings" message.
        Public mWarning As Boolean
        Public SharedConnection As SqlConnection

        ''' <summary>Stores one ConversionLog row, stamped with the time now.</summary>
        Public Sub WriteConversionLog(docID As Integer, docNumber As String, originalValue As String, newValue As String, exception As String, innerException As String, comment As String, section As String, type As String)
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(New List(Of ConversionLog) From {
                New ConversionLog With {.DocID = docID, .DocNumber = docNumber, .OriginalValue = originalValue, .NewValue = newValue, .Exception = exception,
                                        .InnerException = innerException, .Comment = comment, .ConversionSection = section, .Type = type}})
        End Sub

        ''' <summary>
        ''' The field's value, or Nothing for an empty field name, a column this source lacks (read as
        ''' empty, like an unset field name) or a NULL. reader is any data reader (IDataRecord).
        ''' </summary>
        Private Function RawValue(reader As Object, field As Object) As Object
            Dim name As String = If(field, String.Empty).ToString()
            If name = String.Empty Then Return Nothing
            Dim record As IDataRecord = reader
            For i = 0 To record.FieldCount - 1
                If String.Equals(record.GetName(i), name, StringComparison.OrdinalIgnoreCase) Then
                    Dim value = record.GetValue(i)
                    Return If(IsDBNull(value), Nothing, value)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>The field's value as text, trimmed (fixed-width sources pad their values); "" when there is none.</summary>
        Public Function GetDataField(reader As Object, field As Object) As String
            Dim value = RawValue(reader, field)
            Return If(value Is Nothing, String.Empty, value.ToString().Trim())
        End Function

        ''' <summary>
        ''' The field's value as a T: taken as it is when the source gives a T, else parsed from its
        ''' text. A value that doesn't parse is logged as an invalid entry; empty and bad give Nothing.
        ''' </summary>
        Private Function GetTyped(Of T As Structure)(reader As Object, field As Object, logs As List(Of ConversionLog), template As ConversionLog, parse As Func(Of String, T?), kind As String) As T?
            Dim value = RawValue(reader, field)
            If value Is Nothing Then Return Nothing
            If TypeOf value Is T Then Return DirectCast(value, T)
            Dim text = value.ToString().Trim()
            If text = String.Empty Then Return Nothing
            Dim result = parse(text)
            If Not result.HasValue Then LogInvalid(field.ToString(), text, kind, logs, template)
            Return result
        End Function

        Private Sub LogInvalid(field As String, text As String, kind As String, logs As List(Of ConversionLog), template As ConversionLog)
            If logs Is Nothing Then Return
            Dim log = ConversionLogWriter.CreateLogEntry(template, "Invalid " & kind & " in " & field, Nothing, String.Empty, text, EventType.Invalid_Entry)
            log.Exception = "'" & text & "' is not a valid " & kind
            logs.Add(log)
        End Sub

        Private Function ToDate(text As String) As Date?
            Dim result As Date
            If Date.TryParse(text, result) Then Return result
            Return Nothing
        End Function

        Private Function ToDecimal(text As String) As Decimal?
            Dim result As Decimal
            If Decimal.TryParse(text, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, result) Then Return result
            Return Nothing
        End Function

        Private Function ToInteger(text As String) As Integer?
            Dim result As Integer
            If Integer.TryParse(text, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, result) Then Return result
            Return Nothing
        End Function

        Private Function ToBoolean(text As String) As Boolean?
            Select Case text.ToUpperInvariant()
                Case "1", "Y", "YES", "T", "TRUE" : Return True
                Case "0", "N", "NO", "F", "FALSE" : Return False
            End Select
            Return Nothing
        End Function

        Public Function GetDataFieldAsDate(reader As Object, field As Object, logs As List(Of ConversionLog), template As ConversionLog) As Date?
            Dim value = GetTyped(Of Date)(reader, field, logs, template, AddressOf ToDate, "date")
            Return If(value.HasValue, value.Value.Date, value)
        End Function

        Public Function GetDataFieldAsDateTime(reader As Object, field As Object, logs As List(Of ConversionLog), template As ConversionLog) As Date?
            Return GetTyped(Of Date)(reader, field, logs, template, AddressOf ToDate, "date")
        End Function

        Public Function GetDataFieldAsDecimal(reader As Object, field As Object, logs As List(Of ConversionLog), template As ConversionLog) As Decimal
            Return GetTyped(Of Decimal)(reader, field, logs, template, AddressOf ToDecimal, "number").GetValueOrDefault()
        End Function

        Public Function GetDataFieldAsInteger(reader As Object, field As Object, logs As List(Of ConversionLog), template As ConversionLog) As Integer
            Return GetTyped(Of Integer)(reader, field, logs, template, AddressOf ToInteger, "whole number").GetValueOrDefault()
        End Function

        Public Function GetDataFieldAsBoolean(reader As Object, field As Object, logs As List(Of ConversionLog), template As ConversionLog) As Boolean
            Return GetTyped(Of Boolean)(reader, field, logs, template, AddressOf ToBoolean, "yes/no value").GetValueOrDefault()
        End Function

        ''' <summary>
        ''' The text as a date and time (in the given format, or any the culture reads when format is
        ''' ""); Nothing for a blank, and Nothing with an invalid-entry log for text that doesn't parse.
        ''' </summary>
        Public Function ParseDateTime(value As String, fieldName As String, logs As List(Of ConversionLog), template As ConversionLog, format As String) As Date?
            If String.IsNullOrWhiteSpace(value) Then Return Nothing
            Dim result As Date
            If String.IsNullOrEmpty(format) Then
                If Date.TryParse(value.Trim(), result) Then Return result
            ElseIf Date.TryParseExact(value.Trim(), format, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.AllowWhiteSpaces, result) Then
                Return result
            End If
            LogInvalid(fieldName, value, "date", logs, template)
            Return Nothing
        End Function

        ''' <summary>A command on con with the given name/value parameter pairs (Nothing as NULL).</summary>
        Friend Function Command(con As SqlConnection, sql As String, ParamArray nameValues As Object()) As SqlCommand
            Dim cmd As New SqlCommand(sql, con)
            For i = 0 To nameValues.Length - 1 Step 2
                cmd.Parameters.AddWithValue(nameValues(i), If(nameValues(i + 1), DBNull.Value))
            Next
            Return cmd
        End Function

        ''' <summary>The first value the query returns as an Integer; 0 when it returns nothing or NULL.</summary>
        Friend Function ScalarInteger(con As SqlConnection, sql As String, ParamArray nameValues As Object()) As Integer
            Using cmd = Command(con, sql, nameValues)
                Dim value = cmd.ExecuteScalar()
                Return If(value Is Nothing OrElse IsDBNull(value), 0, CInt(value))
            End Using
        End Function

        Friend Sub NonQuery(con As SqlConnection, sql As String, ParamArray nameValues As Object())
            Using cmd = Command(con, sql, nameValues)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>The identity last made in the table.</summary>
        Public Function GetNewRecordID(con As SqlConnection, table As String) As Integer
            Return ScalarInteger(con, "SELECT IDENT_CURRENT(@Table)", "@Table", table)
        End Function

        Public Function GetSubIDByName(con As SqlConnection, name As String) As Integer
            Return ScalarInteger(con, "SELECT TOP 1 ID FROM Subdivisions WHERE Name = @Name ORDER BY ID", "@Name", name)
        End Function

        Public Function GetInstIDByName(con As SqlConnection, name As String) As Integer
            Return ScalarInteger(con, "SELECT TOP 1 ID FROM Instruments WHERE Name = @Name ORDER BY ID", "@Name", name)
        End Function

        Public Function GetInstIDByCode(con As SqlConnection, code As String) As Integer
            Return ScalarInteger(con, "SELECT TOP 1 ID FROM Instruments WHERE Code = @Code ORDER BY ID", "@Code", code)
        End Function

        ''' <summary>The document with this number, in the department when one is given (> 0).</summary>
        Public Function GetDocID(con As SqlConnection, docNumber As String, Optional deptID As Integer = 0) As Integer
            If deptID > 0 Then Return ScalarInteger(con, "SELECT TOP 1 ID FROM Documents WHERE DocNumber = @DocNumber AND DepartmentID = @DeptID ORDER BY ID", "@DocNumber", docNumber, "@DeptID", deptID)
            Return ScalarInteger(con, "SELECT TOP 1 ID FROM Documents WHERE DocNumber = @DocNumber ORDER BY ID", "@DocNumber", docNumber)
        End Function

        Public Function GetDocInstrumentID(con As SqlConnection, docID As Integer) As Integer
            Return ScalarInteger(con, "SELECT TOP 1 ID FROM DocumentInstruments WHERE DocID = @DocID ORDER BY ID", "@DocID", docID)
        End Function

        Public Function GetReceiptCount(con As SqlConnection) As Integer
            Return ScalarInteger(con, "SELECT COUNT(*) FROM Receipts")
        End Function

        ''' <summary>Copies every value the update holds (not Nothing) onto the existing row, except the named ones.</summary>
        Private Function CopyOnto(Of T)(existing As T, updated As T, ParamArray keep As String()) As T
            If existing Is Nothing Then Return updated
            For Each p In GetType(T).GetProperties()
                Dim value = p.GetValue(updated)
                If value IsNot Nothing AndAlso Not keep.Contains(p.Name) Then p.SetValue(existing, value)
            Next
            Return existing
        End Function

        ''' <summary>The existing document with the new values; its ID, and what the update leaves unset (create time, receipt), stay.</summary>
        Public Function UpdateExistingDocFields(existing As Document, updated As Document) As Document
            Return CopyOnto(existing, updated, "ID")
        End Function

        Public Function UpdateExistingDocInstrumentFields(existing As DocumentInstrument, updated As DocumentInstrument) As DocumentInstrument
            Return CopyOnto(existing, updated, "ID", "DocID")
        End Function

        ''' <summary>Sets the instrument and amount of the document's receipt items and fees on that receipt.</summary>
        Public Sub UpdateConvertedReceiptItems(con As SqlConnection, docID As Integer, receiptID As Integer?, instrumentID As Integer, amount As Decimal)
            For Each table In {"ReceiptItems", "Fees"}
                NonQuery(con, "UPDATE " & table & " SET InstrumentID = @InstrumentID, Amount = @Amount WHERE DocID = @DocID AND ReceiptID = @ReceiptID",
                         "@InstrumentID", instrumentID, "@Amount", amount, "@DocID", docID, "@ReceiptID", receiptID)
            Next
        End Sub

        Public Sub UpdateConvertedTransactions(con As SqlConnection, docID As Integer, receiptID As Integer?, amount As Decimal)
            NonQuery(con, "UPDATE Transactions SET Amount = @Amount WHERE DocID = @DocID AND ReceiptID = @ReceiptID", "@Amount", amount, "@DocID", docID, "@ReceiptID", receiptID)
        End Sub

        ''' <summary>Records an event (type, user) of the document, dated now.</summary>
        Public Sub InsertEventLogs(con As SqlConnection, docID As Integer, docNumber As String, eventTypeID As Integer, userID As Integer)
            NonQuery(con, "INSERT INTO EventLogs (DocID, DocNumber, EventTypeID, UserID, EventDateTime) VALUES (@DocID, @DocNumber, @EventTypeID, @UserID, @EventDateTime)",
                     "@DocID", docID, "@DocNumber", docNumber, "@EventTypeID", eventTypeID, "@UserID", userID, "@EventDateTime", Now)
        End Sub

        ''' <summary>Writes the fee, receipt item and transaction of a paid converted document.</summary>
        Public Sub InsertFees(con As SqlConnection, receiptID As Integer, docID As Integer, instrumentID As Integer, deptID As Integer, amount As Decimal)
            Dim values = {"@ReceiptID", receiptID, "@DocID", docID, "@InstrumentID", instrumentID, "@DeptID", deptID, "@Amount", amount}
            NonQuery(con, "INSERT INTO Fees (ReceiptID, DocID, InstrumentID, DeptID, Amount) VALUES (@ReceiptID, @DocID, @InstrumentID, @DeptID, @Amount)", values)
            NonQuery(con, "INSERT INTO ReceiptItems (ReceiptID, DocID, InstrumentID, Amount) VALUES (@ReceiptID, @DocID, @InstrumentID, @Amount)", values)
            NonQuery(con, "INSERT INTO Transactions (ReceiptID, DocID, Amount) VALUES (@ReceiptID, @DocID, @Amount)", values)
        End Sub

        Public Function HasConversionTable(con As SqlConnection, tableName As String) As Boolean
            Return ScalarInteger(con, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @Name", "@Name", tableName) > 0
        End Function

        ''' <summary>Sets the Options row of the key, adding it when there is none.</summary>
        Public Sub SetOption(key As String, value As String, con As SqlConnection, transaction As SqlTransaction)
            Using cmd = Command(con, "UPDATE Options SET OptionValue = @Value WHERE OptionKey = @Key", "@Value", value, "@Key", key)
                cmd.Transaction = transaction
                If cmd.ExecuteNonQuery() = 0 Then
                    cmd.CommandText = "INSERT INTO Options (OptionKey, OptionValue) VALUES (@Key, @Value)"
                    cmd.ExecuteNonQuery()
                End If
            End Using
        End Sub
    End Module
End Namespace
