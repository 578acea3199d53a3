Imports System.Data.SqlClient
Imports ConversionStorage.Domain

Public Class DocumentsValidator
    Public Sub setDocNumber(docNumber As String)
        Throw New NotImplementedException()
    End Sub

    Public Sub setInstrumentName(con As SqlConnection, name As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setInstrumentCode(con As SqlConnection, code As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setDepartmentID(departmentID As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub setRecordingDateTime(recordDateTime As Date, defaultDate As Date, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setDocumentDate(value As Date?, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setDateReturned(value As Date?, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setCreateDateTime(value As Date?, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setLastModDateTime(value As Date?, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setExpirationDate(value As Date?, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setSource(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setReceivedFrom(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setReturnMethod(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setReturnTo(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setReturnAdd1(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setReturnAdd2(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setReturnCity(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setReturnState(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setReturnZip(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setBook(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setPage(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setNotes(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setInternalNotes(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setUCCDesc(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setFileNumber(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setTitleNumber(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setReleasedBy(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setCustomerID(value As String, con As SqlConnection, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setFilingFee(value As Decimal, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setConsideration(value As Decimal, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setMortgageAmount(value As Decimal, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setPages(value As Integer, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub seteRecorded(value As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Function Validate(logs As List(Of ConversionLog)) As Document
        Throw New NotImplementedException()
    End Function

    Public Function ValidateDocInstrument(docID As Integer) As DocumentInstrument
        Throw New NotImplementedException()
    End Function
End Class
