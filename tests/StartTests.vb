Imports AllaNia

''' <summary>
''' The start: the main window restores the saved settings and shows its title and version.
''' </summary>
Public Class StartTests

    Public Sub StartShowsCountyTitleAndVersion()
        Dim settings = Global.AllaNia.My.MySettings.Default
        settings.ProjectCounty = "Adams"
        settings.DestDatabase = ""
        settings.LogFolder = "logs-folder"
        ' A window shown by an earlier test has loaded already; closing it makes the next one new.
        Global.AllaNia.My.MyProject.Forms.frmMain.Close()
        Dim form = Global.AllaNia.My.MyProject.Forms.frmMain
        form.Show()
        Application.DoEvents()
        Check.Equal("Adams Data and Image Conversion", form.Text)
        Check.IsTrue(form.lblVersion.Text.StartsWith("Version "), form.lblVersion.Text)
        Check.Equal("logs-folder", form.txtLogFolder.Text)
    End Sub
End Class
