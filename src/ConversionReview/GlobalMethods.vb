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

        Public Sub WriteConversionLog(docID As Integer, docNumber As String, originalValue As String, newValue As String, exception As String, innerException As String, comment As String, section As String, type As String)
            Throw New NotImplementedException()
        End Sub

        Public Function GetDataField(reader As Object, field As Object) As String
            Throw New NotImplementedException()
        End Function

        Public Function GetDataFieldAsDate(reader As Object, field As Object, logs As List(Of ConversionLog), template As ConversionLog) As Date?
            Throw New NotImplementedException()
        End Function

        Public Function GetDataFieldAsDateTime(reader As Object, field As Object, logs As List(Of ConversionLog), template As ConversionLog) As Date?
            Throw New NotImplementedException()
        End Function

        Public Function GetDataFieldAsDecimal(reader As Object, field As Object, logs As List(Of ConversionLog), template As ConversionLog) As Decimal
            Throw New NotImplementedException()
        End Function

        Public Function GetDataFieldAsInteger(reader As Object, field As Object, logs As List(Of ConversionLog), template As ConversionLog) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GetDataFieldAsBoolean(reader As Object, field As Object, logs As List(Of ConversionLog), template As ConversionLog) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function ParseDateTime(value As String, fieldName As String, logs As List(Of ConversionLog), template As ConversionLog, format As String) As Date?
            Throw New NotImplementedException()
        End Function

        Public Function GetNewRecordID(con As SqlConnection, table As String) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GetSubIDByName(con As SqlConnection, name As String) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GetInstIDByName(con As SqlConnection, name As String) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GetInstIDByCode(con As SqlConnection, code As String) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GetDocID(con As SqlConnection, docNumber As String, Optional deptID As Integer = 0) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GetDocInstrumentID(con As SqlConnection, docID As Integer) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GetReceiptCount(con As SqlConnection) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function UpdateExistingDocFields(existing As Document, updated As Document) As Document
            Throw New NotImplementedException()
        End Function

        Public Function UpdateExistingDocInstrumentFields(existing As DocumentInstrument, updated As DocumentInstrument) As DocumentInstrument
            Throw New NotImplementedException()
        End Function

        Public Sub UpdateConvertedReceiptItems(con As SqlConnection, docID As Integer, receiptID As Integer?, instrumentID As Integer, amount As Decimal)
            Throw New NotImplementedException()
        End Sub

        Public Sub UpdateConvertedTransactions(con As SqlConnection, docID As Integer, receiptID As Integer?, amount As Decimal)
            Throw New NotImplementedException()
        End Sub

        Public Sub InsertEventLogs(con As SqlConnection, docID As Integer, docNumber As String, eventTypeID As Integer, userID As Integer)
            Throw New NotImplementedException()
        End Sub

        Public Sub InsertFees(con As SqlConnection, receiptID As Integer, docID As Integer, instrumentID As Integer, deptID As Integer, amount As Decimal)
            Throw New NotImplementedException()
        End Sub

        Public Function HasConversionTable(con As SqlConnection, tableName As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Sub SetOption(key As String, value As String, con As SqlConnection, transaction As SqlTransaction)
            Throw New NotImplementedException()
        End Sub
    End Module
End Namespace
