Imports ConversionStorage.Domain

Public Class InstrumentsValidator
    Public Sub setInstrumentName(name As String, logs As List(Of ConversionLog))
        Throw New NotImplementedException()
    End Sub

    Public Sub setCode(code As String, name As String, logs As List(Of ConversionLog))
        Throw New NotImplementedException()
    End Sub

    Public Function Validate() As Instrument
        Throw New NotImplementedException()
    End Function
End Class
