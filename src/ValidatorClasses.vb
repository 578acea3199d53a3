' Stores an assessor number of at most 30 characters and returns it as a Domain.AssessorNumber,
' and provides shared helpers that strip Unicode control characters from text. A caller sets the
' number first, then calls Validate to read the stored value back. The two cleanText overloads
' differ only in how they record a change: one appends to a log list, the other writes through a
' ConversionLogWriter.
Imports System.Text.RegularExpressions
Imports ConversionStorage

Public Class AssessorNumbersValidator
    Dim iDocID As Integer = 0
    Dim sAssessorNumber As String = String.Empty

    Public Enum Field
        AssessorNumber
    End Enum

    Public Sub setDocID(DocID As Integer)
        iDocID = DocID
    End Sub

    ''' <summary>
    ''' Passes no log list or template, so any value over 30 characters throws instead of being
    ''' truncated.
    ''' </summary>
    Public Sub setCitynName(AssessorNumber As String)
        setAssessorNumber(AssessorNumber, False, Nothing, Nothing)
    End Sub

    Public Sub setAssessorNumber(AssessorNumber As String, logMessage As Boolean, logs As List(Of Domain.ConversionLog), logTemplate As Domain.ConversionLog)
        If AssessorNumber.Length > 30 Then
            ' Truncation happens only when logging is requested and both the list and the template
            ' are supplied; otherwise an over-long value is rejected. For example, a 35-character
            ' value keeps its first 30 characters.
            If logMessage And Not logs Is Nothing And Not logTemplate Is Nothing Then
                Me.sAssessorNumber = AssessorNumber.Substring(0, 30)

                logs.Add(New Domain.ConversionLog With {.DocNumber = logTemplate.DocNumber, .ConversionSection = logTemplate.ConversionSection, .Type = GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " "),
                                                        .Comment = "Truncating Assessor Number", .Exception = "Assessor Number value is longer than 30 characters, truncating this value", .OriginalValue = AssessorNumber, .NewValue = sAssessorNumber})

            Else
                Throw New ArgumentException("Assessor Number value is longer than 30 characters", NameOf(AssessorNumber))
            End If
        Else
            Me.sAssessorNumber = AssessorNumber
        End If

    End Sub

    ''' <summary>
    ''' Performs no checks of its own; it copies whatever the last setter stored, or an empty string
    ''' if no setter was called.
    ''' </summary>
    Public Function Validate() As Domain.AssessorNumber
        Dim assessor As New Domain.AssessorNumber

        assessor.AssessorNumber = Me.sAssessorNumber

        Return assessor

    End Function

End Class


Public Class Cleaner
    Public Shared Function cleanText(sourceText As String, logs As List(Of Domain.ConversionLog), errorMessageTemplate As Domain.ConversionLog) As String
        ' A null input yields an empty string and writes no log entry.
        If sourceText Is Nothing Then Return String.Empty

        ' \p{C} matches Unicode control, format, private-use, surrogate and unassigned characters,
        ' and runs of them are removed, so a log entry is added only when something was stripped.
        Dim sText As String = Regex.Replace(sourceText, "\p{C}+", "")
        If Not sText.Equals(sourceText) Then
            logs.Add(ConversionLogWriter.CreateLogEntry(errorMessageTemplate, "Replaced the control characters", Nothing, sText, sourceText, GlobalMethods.EventType.Data_Correction))
        End If
        Return sText

    End Function

    Public Shared Function cleanText(sourceText As String, logEntries As ConversionLogWriter, DocNumber As String) As String
        If sourceText Is Nothing Then Return String.Empty

        Dim sText As String = Regex.Replace(sourceText, "\p{C}+", "")
        If Not sText.Equals(sourceText) Then
            ' Unlike the list-based overload, this records the change as an invalid entry.
            logEntries.LogError(DocNumber, "Replaced the control characters", GlobalMethods.EventType.Invalid_Entry)
        End If
        Return sText

    End Function

End Class
