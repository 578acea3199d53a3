Imports ConversionStorage.Domain

Namespace Global.ConversionReview.Common

    ''' <summary>
    ''' Builds ConversionLog rows for one section and stores them.
    ''' </summary>
    Public Class ConversionLogWriter

        Public Sub New(section As GlobalMethods.ConversionSections)
            Throw New NotImplementedException()
        End Sub

        Public Sub LogError(docNumber As String, message As String, type As GlobalMethods.EventType)
            Throw New NotImplementedException()
        End Sub

        Public Shared Function CreateLogEntry(template As ConversionLog, comment As String, exception As Exception, newValue As String, originalValue As String, type As GlobalMethods.EventType) As ConversionLog
            Throw New NotImplementedException()
        End Function

        Public Shared Sub logErrorMessages(field As String, type As String, comment As String, exception As String, originalValue As String, actionTaken As String, logs As List(Of ConversionLog), template As ConversionLog)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub LogException(docID As Integer, docNumber As String, section As GlobalMethods.ConversionSections, comment As String, ex As Exception, type As GlobalMethods.EventType)
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
