''' <summary>
''' Tracks a running count and writes throttled progress text to the main form's status label,
''' calling Application.DoEvents so the label repaints during long work. Callers raise the count
''' with incrementCount and report with UpdateMessage or UpdateStatus, which share the last-write
''' time, so a write from either delays the other. With a positive total, UpdateStatus shows percent
''' and an ETA; otherwise it shows the count and its gain.
''' </summary>
Public Class Status
    Private total As Integer
    Private currentCount As Integer = 0
    Private previousCount As Integer = 0
    ''' <summary>
    ''' Starts at -1 so the first percent computed counts as a change.
    ''' </summary>
    Private previousPercent As Integer = -1
    Private dtLastUpdate As Date
    Private dtStartDate As Date
    Sub New(Total As Integer)
        Me.total = Total
        dtStartDate = Now
    End Sub
    Public Sub UpdateMessage(Message As String, Optional ByVal Force As Boolean = False)
        If dtLastUpdate.AddSeconds(1) <= Now Or Force Then
            frmMain.lblStatus.Text = Message
            Application.DoEvents()
            dtLastUpdate = Now
        End If
    End Sub
    Public Sub UpdateStatus(Message As String, Optional ByVal Force As Boolean = False)
        If dtLastUpdate.AddSeconds(5) <= Now Or Force Then
            If total > 0 Then
                Dim percent As Integer = CInt(100 * currentCount / total)
                ' Force skips only the 5-second throttle; the change-or-15-seconds test still
                ' applies.
                If previousPercent <> percent Or dtLastUpdate.AddSeconds(15) <= Now Then
                    ' Raising 0 to 1 avoids dividing by zero, and 1 is what gets stored as
                    ' previousPercent.
                    If percent = 0 Then
                        percent = 1
                    End If
                    ' Elapsed time scaled by 100/percent, less the time already elapsed, so 10
                    ' minutes elapsed at 25% gives 30 minutes still to go. Hours include whole days.
                    Dim elapsed As Long = Now.Subtract(dtStartDate).Ticks
                    Dim eta As New TimeSpan(CLng((elapsed * 100) / percent) - elapsed)

                    frmMain.lblStatus.Text = " Percent: " & percent & "% Count: " & currentCount & " " & Message & " ETA: " & Int(eta.TotalHours) & " hours " & eta.Minutes & " minutes"
                    dtLastUpdate = Now
                End If
                previousPercent = percent
            Else
                ' The bracketed figure is the gain since the last call that got past the throttle.
                frmMain.lblStatus.Text = Message & " Count: " & currentCount & " (" & currentCount - previousCount & ") " & "ETA: "
                dtLastUpdate = Now
            End If
            previousCount = currentCount
            Application.DoEvents()
        End If
    End Sub
    Public Sub incrementCount()
        currentCount += 1
    End Sub
    Public Sub incrementCount(amount As Integer)
        currentCount += amount
    End Sub
End Class
