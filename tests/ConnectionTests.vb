' Drives the main window's connection checks, its start-up lists and two edge cases of Convert
' through the program's own menu items, buttons and settings, reading each message box through
' Answer. Every test works on the program's single default instance of frmMain through MainForm,
' so text boxes, ticks and shared modMain fields carry over from one test to the next unless a
' test puts them back. Tests that write My.Settings before reopening the form clear DestDatabase
' afterwards, because the form reads those settings each time it is shown.
Imports AllaNia

''' <summary>
''' The jobs that need only the destination and the sources: the connection checks, the lists
''' filled at the start, a conversion with no section ticked and one whose section fails.
''' </summary>
Public Class ConnectionTests

    ''' <summary>
    ''' Both Check Destination items are exercised: the first against the live test server, the
    ''' second after pointing the box at port 1 on the loopback address, where no connection is
    ''' expected to succeed.
    ''' </summary>
    Public Sub CheckDestinationAnswersForStandInAndForDeadPort()
        Dim form = MainForm(NewDatabase())
        Check.Equal("Successfully connected to database", Answer(Sub() form.CheckDestinationToolStripMenuItem.PerformClick()))
        form.txtDestSql.Text = "127.0.0.1,1"
        Check.Equal("Could not connect to database", Answer(Sub() form.CheckDestinationToolStripMenuItem1.PerformClick()))
    End Sub

    ''' <summary>
    ''' The source needs both a server and a database name; the second item is tried against the
    ''' same port-1 address so the connection fails.
    ''' </summary>
    Public Sub CheckSourceAnswersForStandInAndForWrongServer()
        Dim form = MainForm(NewDatabase())
        form.txtSrcServer.Text = Server
        form.txtSrcData.Text = NewDatabase()
        Check.Equal("Successfully connected to database", Answer(Sub() form.CheckSourceToolStripMenuItem1.PerformClick()))
        form.txtSrcServer.Text = "127.0.0.1,1"
        Check.Equal("Could not connect to database", Answer(Sub() form.CheckSourceToolStripMenuItem.PerformClick()))
    End Sub

    ''' <summary>
    ''' The settings are written before the default form is closed and reopened, because the lists
    ''' are filled when the form starts; Close disposes the form, so the next access to
    ''' My.Forms.frmMain builds a new one.
    ''' </summary>
    Public Sub StartListsDepartmentsAndInstrumentsAfterABlank()
        Dim database = NewDatabase()
        Scalar(database, "INSERT INTO Instruments (Code, Name) VALUES ('WD', 'WARRANTY DEED')")
        Global.AllaNia.My.MySettings.Default.DestServer = Server
        Global.AllaNia.My.MySettings.Default.DestDatabase = database
        Global.AllaNia.My.MyProject.Forms.frmMain.Close()
        Dim form = Global.AllaNia.My.MyProject.Forms.frmMain
        form.Show()
        Application.DoEvents()
        ' The instrument list begins with a blank entry, then the inserted name; the nine
        ' department entries include that leading blank, with BIRTH right after it.
        Check.Equal("", form.cboInstruments.Items(0))
        Check.Equal("WARRANTY DEED", form.cboInstruments.Items(1))
        Check.Equal(9, form.cboDepartments.Items.Count)
        Check.Equal("BIRTH", form.cboDepartments.Items(1))
        ' Cleared so that a later reopening of the form does not start against this test's
        ' database.
        Global.AllaNia.My.MySettings.Default.DestDatabase = ""
    End Sub

    ''' <summary>
    ''' Two runs in a row must both succeed, so the second finds the conversion tables already
    ''' there; the log then holds four rows, a begin and end pair per run, with rows 2 and 3 from
    ''' the second run.
    ''' </summary>
    Public Sub ConvertWithNoSectionMakesTheConversionTablesOnce()
        Dim database = NewDatabase()
        Dim form = MainForm(database, TempFolder())
        Check.Equal("Done!", Run(form))
        Check.Equal("Done!", Run(form))
        Check.Equal("yes", Scalar(database, "SELECT OptionValue FROM Options WHERE OptionKey = 'conversion_data_enabled'"))
        Check.Equal(0, Scalar(database, "SELECT COUNT(*) FROM ConvReviewMissingDocsDB"))
        Check.Equal(0, Scalar(database, "SELECT COUNT(*) FROM ConversionKey"))
        Dim log = Rows(database, "SELECT Comment, ConversionSection FROM ConversionLog ORDER BY LogId")
        Check.Equal(4, log.Rows.Count)
        Check.Equal("Begin conversion", log.Rows(2)("Comment"))
        Check.Equal("End conversion", log.Rows(3)("Comment"))
        ' The text log is written to the log folder MainForm set, under a name that begins with
        ' the county 'Test' typed there.
        Dim text = File.ReadAllText(Path.Combine(form.txtLogFolder.Text, "TestConversionLog.txt"))
        Check.IsTrue(text.StartsWith("Begin conversion [") AndAlso text.Contains("End conversion ["), text)
    End Sub

    ''' <summary>
    ''' Convert is called directly rather than through the button so its exception reaches the test;
    ''' ticking Documents over an empty source folder makes that section fail, and the form, cursor
    ''' and text log stream are read only after the exception.
    ''' </summary>
    Public Sub ConvertWhoseSectionFailsClosesTheLogAndUnlocksTheForm()
        Dim form = MainForm(NewDatabase(), TempFolder())
        form.chkDocs.Checked = True
        Dim failed = False
        Try
            form.Convert()
        Catch ex As Exception
            failed = True
        End Try
        Check.IsTrue(failed, "the folder has no documents file")
        Check.IsTrue(form.btnConvert.Enabled AndAlso form.MenuStrip1.Enabled, "form unlocked")
        Check.Equal(Cursors.Default, form.Cursor)
        Check.IsTrue(Not ConversionReview.Common.GlobalMethods.mLogFileFileStream.CanWrite, "text log closed")
    End Sub

    Public Sub DatabaseModeReadsSubdivisionsFromTheSourceDatabase()
        Dim source = NewDatabase(), destination = NewDatabase()
        Scalar(source, "CREATE TABLE SourceSubdivisions (SubDivName varchar(100), SubDivDesc varchar(255))")
        Scalar(source, "INSERT INTO SourceSubdivisions VALUES ('OAK HILLS', 'first'), ('PINE RIDGE', NULL)")
        Dim form = MainForm(destination)
        ' radDb switches the source to a SQL database; subdivisionsTable is a shared modMain field
        ' naming the source table, so it is saved and put back in Finally even if Run throws.
        form.radDb.Checked = True
        form.txtSrcServer.Text = Server
        form.txtSrcData.Text = source
        form.chkSubdiv.Checked = True
        Dim saved = modMain.subdivisionsTable
        modMain.subdivisionsTable = "SourceSubdivisions"
        Try
            Check.Equal("Done!", Run(form))
        Finally
            modMain.subdivisionsTable = saved
        End Try
        ' Both rows arrive, including the one with a NULL description, and SubDivDesc is stored as
        ' Notes.
        Check.Equal(2, Scalar(destination, "SELECT COUNT(*) FROM Subdivisions"))
        Check.Equal("first", Scalar(destination, "SELECT Notes FROM Subdivisions WHERE Name = 'OAK HILLS'"))
    End Sub
End Class
