Imports ConversionStorage.Domain

''' <summary>
''' Collects an instrument's code and name, cut to their column lengths (Code 15, Name 50) with the
''' cut logged, and builds the Instrument in Validate.
''' </summary>
Public Class InstrumentsValidator
    Private sCode As String = String.Empty
    Private sName As String = String.Empty

    Private Shared Function LogTemplate(name As String) As ConversionLog
        Return New ConversionLog With {.DocNumber = name, .ConversionSection = GlobalMethods.ConversionSections.Instruments.ToString()}
    End Function

    Public Sub setInstrumentName(name As String, logs As List(Of ConversionLog))
        sName = ConversionLogWriter.Truncate(name, 50, "Instrument Name", logs, LogTemplate(String.Empty))
    End Sub

    ''' <summary>The name stands in the log of a cut code for the instrument.</summary>
    Public Sub setCode(code As String, name As String, logs As List(Of ConversionLog))
        sCode = ConversionLogWriter.Truncate(code, 15, "Instrument Code", logs, LogTemplate(name))
    End Sub

    Public Function Validate() As Instrument
        Return New Instrument With {.Code = sCode, .Name = sName}
    End Function
End Class
