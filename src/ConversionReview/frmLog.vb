Imports System.Data.SqlClient

Namespace Global.ConversionReview.Conversions

    ''' <summary>
    ''' Lists the ConversionLog rows of the destination, newest first. It reads through con when
    ''' that is set (open or closed; the adapter leaves it as it was), otherwise through its own
    ''' connection to ServerName and DatabaseName.
    ''' </summary>
    Public Class frmLog
        Inherits Form

        Public Property ServerName As String
        Public Property DatabaseName As String
        Public Property con As SqlConnection

        Private ReadOnly grdLog As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}

        Public Sub New()
            Text = "Conversion Log"
            Size = New Size(900, 500)
            StartPosition = FormStartPosition.CenterParent
            Dim btnClose As New Button With {.Text = "Close", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.Cancel}
            Controls.Add(grdLog)
            Controls.Add(btnClose)
            CancelButton = btnClose
        End Sub

        Private Sub frmLog_Load(sender As Object, e As EventArgs) Handles Me.Load
            Dim connection = If(con, New SqlConnection("Data Source=" & ServerName & ";Initial Catalog=" & DatabaseName & ";Integrated Security=SSPI;"))
            Try
                Using da As New SqlDataAdapter("SELECT * FROM ConversionLog ORDER BY LogId DESC", connection)
                    Dim table As New DataTable
                    da.Fill(table)
                    grdLog.DataSource = table
                End Using
            Catch ex As Exception
                MessageBox.Show("Could not read the conversion log: " & ex.Message, "Conversion Log", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                If con Is Nothing Then connection.Dispose()
            End Try
        End Sub
    End Class
End Namespace
