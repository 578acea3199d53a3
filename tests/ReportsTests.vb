' Checks the text reports, the log viewers, the date box and the saved server settings by clicking
' the program's own menu items on the shared main window, then reading what they leave behind:
' report files in the log folder, rows in the destination database or the text in the form's
' boxes. Report and Insert are thin helpers over Fixture's file and SQL calls. ConvertNothing runs
' an empty conversion first for the tests that need the conversion tables and exactly two log rows
' (start and end) in place. Report folds all whitespace to single spaces, so one expected string
' can cover several report lines without depending on column padding.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports AllaNia

''' <summary>
''' The Reports and Log menus, the date box and File > Save Server Settings, each through its own
''' menu item or event on the main window.
''' </summary>
Public Class ReportsTests

    ''' <summary>Clicks the item and returns the report file it wrote, blanks folded to one space.</summary>
    Private Shared Function Report(form As frmMain, item As ToolStripMenuItem, file As String) As String
        ' The file is read straight after the click, so the report has to be written before
        ' PerformClick returns.
        item.PerformClick()
        Return Regex.Replace(IO.File.ReadAllText(Path.Combine(form.txtLogFolder.Text, file)), "\s+", " ")
    End Function

    ''' <summary>
    ''' Each statement runs on its own connection in the order given, which the tests rely on where
    ''' a row's identity value matters, such as DocID 2 for the second document.
    ''' </summary>
    Private Shared Sub Insert(database As String, ParamArray statements As String())
        For Each statement In statements
            Scalar(database, statement)
        Next
    End Sub

    ''' <summary>A conversion with no section ticked: it makes the conversion tables and logs its start and end.</summary>
    Private Shared Function ConvertNothing(database As String) As frmMain
        Dim form = MainForm(database, TempFolder())
        Check.Equal("Done!", Run(form))
        Return form
    End Function

    ''' <summary>
    ''' Department 1 prints as RECORDER and 2 as MARRIAGE; document 3 has no instrument, so it is
    ''' counted only under its department, and the grand total is 1 + 2 = 3.
    ''' </summary>
    Public Sub DocCountReportCountsDocumentsPerDepartmentAndInstrument()
        Dim database = NewDatabase()
        Insert(database, "INSERT INTO Instruments (Code, Name) VALUES ('WD', 'DEED')",
               "INSERT INTO Documents (DocNumber, DepartmentID, InstrumentID) VALUES ('1', 1, 1)",
               "INSERT INTO Documents (DocNumber, DepartmentID, InstrumentID) VALUES ('2', 1, 1)",
               "INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('3', 2)")
        Dim form = MainForm(database)
        Dim text = Report(form, form.DocCountReportToolStripMenuItem, "DocCountReport.txt")
        Check.IsTrue(text.Contains("MARRIAGE 1 MARRIAGE total 1 RECORDER DEED 2 RECORDER total 2 Total documents: 3"), text)
    End Sub

    ''' <summary>
    ''' Only departments 2 and 4 (MARRIAGE and MARRIAGE APPLICATIONS) are counted, so the RECORDER
    ''' document with fee 100 is left out.
    ''' </summary>
    Public Sub MarriageLicenseReportCountsAndTotalsOnlyMarriageDepartments()
        Dim database = NewDatabase()
        Insert(database, "INSERT INTO Documents (DocNumber, DepartmentID, FilingFee, Paid) VALUES ('1', 2, 10, 12)",
               "INSERT INTO Documents (DocNumber, DepartmentID, FilingFee, Paid) VALUES ('2', 2, 10.5, 12)",
               "INSERT INTO Documents (DocNumber, DepartmentID, FilingFee, Paid) VALUES ('3', 4, 5, 5)",
               "INSERT INTO Documents (DocNumber, DepartmentID, FilingFee, Paid) VALUES ('4', 1, 100, 100)")
        Dim form = MainForm(database)
        Dim text = Report(form, form.MarriageLicenseReportToolStripMenuItem, "MarriageLicenseReport.txt")
        ' MARRIAGE: fees 10 + 10.5 = 20.50, paid 12 + 12 = 24.00; adding the one application gives
        ' 3 documents, 25.50 and 29.00.
        Check.IsTrue(text.Contains("MARRIAGE 2 20.50 24.00 MARRIAGE APPLICATIONS 1 5.00 5.00 Total 3 25.50 29.00"), text)
    End Sub

    ''' <summary>
    ''' T3 is given only its number, and the expected counts show it is counted neither as released
    ''' nor as cancelled; fees sum to 15.5 + 10 = 25.50, lien amounts to 500.25 + 100 = 600.25.
    ''' </summary>
    Public Sub TitlesReportCountsTitlesAndLiens()
        Dim database = NewDatabase()
        Insert(database, "INSERT INTO Titles (Number, Released, Cancelled, Fee) VALUES ('T1', 1, 0, 15.5)",
               "INSERT INTO Titles (Number, Released, Cancelled, Fee) VALUES ('T2', 0, 1, 10)",
               "INSERT INTO Titles (Number) VALUES ('T3')",
               "INSERT INTO TitleLiens (Number, Released, Amount) VALUES ('L1', 1, 500.25)",
               "INSERT INTO TitleLiens (Number, Released, Amount) VALUES ('L2', 0, 100)")
        Dim form = MainForm(database)
        Dim text = Report(form, form.TitlesReportToolStripMenuItem, "TitlesReport.txt")
        Check.IsTrue(text.Contains("Titles: 3 Titles released: 1 Titles cancelled: 1 Title fees: 25.50 Title liens: 2 Title liens released: 1 Title lien amounts: 600.25"), text)
    End Sub

    ''' <summary>
    ''' The log then holds only the empty run's Start and End rows; the 'OLD' row inserted
    ''' afterwards into the gap table must be gone after the report, since only one gap row is
    ''' expected.
    ''' </summary>
    Public Sub BalancingReportCountsTheLogAndRefillsTheGapsInEachDepartment()
        Dim database = NewDatabase()
        Dim form = ConvertNothing(database)
        Insert(database, "INSERT INTO ConvReviewMissingDocsDB (DocNumber) VALUES ('OLD')",
               "INSERT INTO Documents (DocNumber, DepartmentID, Book, RecordDateTime) VALUES ('1001', 1, 'B1', '2015-03-04')",
               "INSERT INTO Documents (DocNumber, DepartmentID, Book, RecordDateTime) VALUES ('1002', 1, 'B2', '2015-03-05')",
               "INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('1005', 1)",
               "INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('A-7', 1)",
               "INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('1003', 2)")
        Dim text = Report(form, form.BalancingReportToolStripMenuItem, "BalancingReport.txt")
        ' Department 1 holds 1001, 1002, 1005 and 'A-7': after 1002 the expected 1003 is absent
        ' (it belongs to department 2), so the next present number is 1005, giving one gap; 'A-7'
        ' adds none.
        Check.IsTrue(text.Contains("Conversion End Conversion 1 Conversion Start Conversion 1 Total log entries: 2"), text)
        Check.IsTrue(text.Contains("Gaps in document numbering: 1"), text)
        Dim gaps = Rows(database, "SELECT DocNumber, ExpectedNextDocNumber, NextDocNumber, Book, DocID, DepartmentID, RecordingDate FROM ConvReviewMissingDocsDB")
        Check.Equal(1, gaps.Rows.Count)
        ' The gap row describes the document before the gap: 1002, expected 1003, next found 1005,
        ' book B2, DocID 2, department 1 and its record date, which comes back as a DateTime and
        ' is formatted on its own.
        Check.Equal("1002|1003|1005|B2|2|1|2015-03-05", String.Join("|", gaps.Rows(0).ItemArray.Take(6)) & "|" & CDate(gaps.Rows(0)(6)).ToString("yyyy-MM-dd"))
    End Sub

    ''' <summary>Each document without an Images row is logged once, in no table of its own, and the Balancing report counts it.</summary>
    Public Sub DocsWithoutImagesAreLoggedAndCountedByTheBalancingReport()
        Dim database = NewDatabase()
        Dim form = ConvertNothing(database)
        Insert(database, "INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('1001', 1)",
               "INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('1002', 1)",
               "INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('1003', 2)",
               "INSERT INTO Images (DocID, PageNumber, FilePath) VALUES (1, 1, 'a.tif')")
        ' Only DocID 1 (1001) has an Images row, so 1002 and 1003 are logged whatever their
        ' department; these rows use the Type 'Invalid Entry' with a space.
        form.miDocsWithoutImages.PerformClick()
        Check.Equal("1002|2|Document has no images 1003|3|Document has no images", String.Join(" ", Rows(database, "SELECT DocNumber, DocID, Comment FROM ConversionLog " &
                    "WHERE ConversionSection = 'Images' AND Type = 'Invalid Entry' ORDER BY DocNumber").Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))))
        ' The check runs on the whole database, so no table of that name may be left behind by the
        ' menu item.
        Check.Equal(0, Scalar(database, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = 'ConvReviewDocsWithoutImages'"))
        Dim text = Report(form, form.BalancingReportToolStripMenuItem, "BalancingReport.txt")
        Check.IsTrue(text.Contains("Images Invalid Entry 2"), text)
    End Sub

    ''' <summary>
    ''' Each report on an empty database still has to write its file with zero totals; the Balancing
    ''' report is reached here through the Reports menu item itself.
    ''' </summary>
    Public Sub EmptyDatabaseReportsWriteZeroCounts()
        Dim form = MainForm(NewDatabase())
        Check.IsTrue(Report(form, form.DocCountReportToolStripMenuItem, "DocCountReport.txt").Contains("Total documents: 0"))
        Check.IsTrue(Report(form, form.MarriageLicenseReportToolStripMenuItem, "MarriageLicenseReport.txt").Contains("Total 0 0.00 0.00"))
        Check.IsTrue(Report(form, form.TitlesReportToolStripMenuItem, "TitlesReport.txt").Contains("Titles: 0"))
        Dim text = Report(form, form.ReportsToolStripMenuItem, "BalancingReport.txt")
        Check.IsTrue(text.Contains("Total log entries: 0") AndAlso text.Contains("Gaps in document numbering: 0"), text)
    End Sub

    ''' <summary>Both Log menu items list the rows newest first, by the names and through a closed shared connection.</summary>
    Public Sub ViewConversionLogListsTheRowsNewestFirst()
        Dim database = NewDatabase()
        Dim form = ConvertNothing(database)
        Dim shown As New List(Of String)
        ' The click returns only once the log window is closed, so a timer polls the open forms
        ' meanwhile, records the grid's row count and its first row's Type, and closes the window.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each f In Application.OpenForms.OfType(Of ConversionReview.Conversions.frmLog)().ToList()
                                       Dim grid = AllControls(f).OfType(Of DataGridView)().First()
                                       shown.Add(grid.Rows.Count & " " & grid.Rows(0).Cells("Type").Value)
                                       f.Close()
                                   Next
                               End Sub
        timer.Start()
        form.ViewConversionLogToolStripMenuItem.PerformClick()
        ' The second item reads through GlobalMethods.SharedConnection, given here unopened, and
        ' reset to Nothing afterwards so no later code uses this test's database.
        ConversionReview.Common.GlobalMethods.SharedConnection = New SqlConnection("Data Source=" & Server & ";Initial Catalog=" & database & ";Integrated Security=SSPI;")
        form.ViewConversionLogToolStripMenuItem1.PerformClick()
        ConversionReview.Common.GlobalMethods.SharedConnection = Nothing
        timer.Stop()
        ' Both lists show the empty run's two rows, newest first, so End Conversion is on top.
        Check.Equal("2 End Conversion|2 End Conversion", String.Join("|", shown))
    End Sub

    Public Sub DateBoxShowsATypedDateInFullOnLeaving()
        Dim form = MainForm(NewDatabase())
        ' OnLeave is protected, so it is invoked through reflection to raise Leave as if focus had
        ' moved away.
        Dim leave = GetType(Control).GetMethod("OnLeave", BindingFlags.NonPublic Or BindingFlags.Instance)
        form.txtDate.Text = "3/4/15"
        leave.Invoke(form.txtDate, {EventArgs.Empty})
        ' '3/4/15' is read month first and rewritten with two-digit month and day and a four-digit
        ' year.
        Check.Equal("03/04/2015", form.txtDate.Text)
        form.txtDate.Text = "13/4/15"
        leave.Invoke(form.txtDate, {EventArgs.Empty})
        ' '13/4/15' cannot be read month first, so the box keeps the text as typed.
        Check.Equal("13/4/15", form.txtDate.Text)
    End Sub

    ''' <summary>Both File items save; the next start restores the boxes from the saved file.</summary>
    Public Sub SaveServerSettingsAreRestoredAtTheNextStart()
        Dim form = MainForm(NewDatabase())
        form.txtSrcServer.Text = "source-server"
        ' Each Save item is clicked after its own change, so the restored boxes prove that both
        ' items write to the same stored settings.
        Check.Equal("Server settings were successfully saved", Answer(Sub() form.SaveServerSettingsToolStripMenuItem.PerformClick()))
        form.txtProjectCounty.Text = "Boone"
        Check.Equal("Server settings were successfully saved", Answer(Sub() form.SaveServerSettingsToolStripMenuItem1.PerformClick()))
        Dim logFolder = form.txtLogFolder.Text
        ' Reload drops any unsaved values held in memory, so what the new form shows can come only
        ' from what the Save items stored.
        Global.AllaNia.My.MySettings.Default.Reload()
        form.Close()
        form = Global.AllaNia.My.MyProject.Forms.frmMain
        form.Show()
        Application.DoEvents()
        Check.Equal("source-server|" & logFolder & "|Boone", form.txtSrcServer.Text & "|" & form.txtLogFolder.Text & "|" & form.txtProjectCounty.Text)
        ' Cleared so that the next start does not open this test's database.
        Global.AllaNia.My.MySettings.Default.DestDatabase = ""
    End Sub
End Class
