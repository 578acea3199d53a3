Imports ConversionStorage.Domain

Namespace Global.ConversionReview.Common

    ''' <summary>
    ''' Builds ConversionLog rows for one section and stores them. Type holds the event type's name
    ''' with spaces for underscores ("Invalid Entry").
    ''' </summary>
    Public Class ConversionLogWriter
        Private ReadOnly section As GlobalMethods.ConversionSections

        Public Sub New(section As GlobalMethods.ConversionSections)
            Me.section = section
        End Sub

        ''' <summary>Stores one row for this section at once.</summary>
        Public Sub LogError(docNumber As String, message As String, type As GlobalMethods.EventType)
            GlobalMethods.WriteConversionLog(0, docNumber, String.Empty, String.Empty, String.Empty, String.Empty, message, section.ToString(), TypeName(type))
        End Sub

        Private Shared Function TypeName(type As GlobalMethods.EventType) As String
            Return type.ToString().Replace("_", " ")
        End Function

        ''' <summary>A new row with the document and section of the template.</summary>
        Public Shared Function CreateLogEntry(template As ConversionLog, comment As String, exception As Exception, newValue As String, originalValue As String, type As GlobalMethods.EventType) As ConversionLog
            Return New ConversionLog With {.DocID = If(template Is Nothing, 0, template.DocID), .DocNumber = template?.DocNumber, .ConversionSection = template?.ConversionSection,
                .Type = TypeName(type), .Comment = comment, .Exception = exception?.Message, .InnerException = exception?.InnerException?.ToString(),
                .NewValue = newValue, .OriginalValue = originalValue}
        End Function

        ''' <summary>Adds to logs a row for the named field, with the action taken about it.</summary>
        Public Shared Sub logErrorMessages(field As String, type As String, comment As String, exception As String, originalValue As String, actionTaken As String, logs As List(Of ConversionLog), template As ConversionLog)
            logs.Add(New ConversionLog With {.DocID = template.DocID, .DocNumber = template.DocNumber, .ConversionSection = template.ConversionSection,
                .Type = type, .Comment = field & ": " & comment, .Exception = exception, .OriginalValue = originalValue, .ActionTaken = actionTaken})
        End Sub

        ''' <summary>Stores a row for an exception at once.</summary>
        Public Shared Sub LogException(docID As Integer, docNumber As String, section As GlobalMethods.ConversionSections, comment As String, ex As Exception, type As GlobalMethods.EventType)
            GlobalMethods.WriteConversionLog(docID, docNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), comment, section.ToString(), TypeName(type))
        End Sub

        ''' <summary>
        ''' The value cut to maxLength; a cut is added to logs (when given) as a Truncation of the
        ''' named field, with the template's document and section.
        ''' </summary>
        Public Shared Function Truncate(value As String, maxLength As Integer, fieldName As String, logs As List(Of ConversionLog), template As ConversionLog) As String
            If value Is Nothing OrElse value.Length <= maxLength Then Return value
            Dim cut = value.Substring(0, maxLength)
            If logs IsNot Nothing Then
                Dim log = CreateLogEntry(template, "Truncating " & fieldName, Nothing, cut, value, GlobalMethods.EventType.Truncation)
                log.Exception = fieldName & " value is longer than " & maxLength & " characters, truncating this value"
                logs.Add(log)
            End If
            Return cut
        End Function
    End Class
End Namespace
