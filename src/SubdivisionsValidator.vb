Imports ConversionStorage.Domain

''' <summary>
''' Collects a subdivision's name, notes and city and builds the Subdivision in Validate. Values
''' longer than their columns (Name 100, Notes 255) are cut.
''' </summary>
Public Class SubdivisionsValidator
    Private sName As String = String.Empty
    Private sNotes As String = String.Empty
    Private iCityID As Integer = 0

    ''' <summary>
    ''' A name over 100 characters is cut and logged when logging is on and both the list and the
    ''' template are given; otherwise it throws, as AssessorNumbersValidator does.
    ''' </summary>
    Public Sub setSubdivisionName(name As String, logMessage As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        If name.Length > 100 And Not (logMessage And logs IsNot Nothing And logTemplate IsNot Nothing) Then
            Throw New ArgumentException("Subdivision Name value is longer than 100 characters", name)
        End If
        sName = ConversionLogWriter.Truncate(name, 100, "Subdivision Name", logs, logTemplate)
    End Sub

    Public Sub setSubdivisionNotes(notes As String)
        sNotes = ConversionLogWriter.Truncate(notes, 255, "Subdivision Notes", Nothing, Nothing)
    End Sub

    Public Sub setCityID(cityID As Integer)
        iCityID = cityID
    End Sub

    Public Function Validate() As Subdivision
        Return New Subdivision With {.Name = sName, .Notes = sNotes, .CityID = iCityID}
    End Function
End Class
