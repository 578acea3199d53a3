Imports ConversionStorage.Domain

Public Class SubdivisionsValidator
    Public Sub setSubdivisionName(name As String, logMessage As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
        Throw New NotImplementedException()
    End Sub

    Public Sub setSubdivisionNotes(notes As String)
        Throw New NotImplementedException()
    End Sub

    Public Sub setCityID(cityID As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Function Validate() As Subdivision
        Throw New NotImplementedException()
    End Function
End Class
