Option Compare Text
Imports System.IO
Imports ConversionReview
Imports System.Deployment.Application
Imports System.Data.SqlClient


''' <summary>
''' Main window of the conversion tool. Its text boxes hold the source, destination, image and log
''' settings. Convert runs the checked sections against one destination connection. The menu
''' handlers open reports, connection tests and the log viewer, and each one reads the same text
''' boxes at the moment it runs.
''' </summary>
Public Class frmMain


    ''' <summary>
    ''' Appends one line to the text log opened by Convert and flushes it at once, so the file on
    ''' disk stays current even if a run stops part way. It needs mLogFileFileStream and
    ''' mLogFileStreamWriter, which are assigned only in Convert. After Convert closes the writer,
    ''' the stream reports CanWrite as False, so later calls fall through to the Debug output
    ''' instead.
    ''' </summary>
    Sub WriteLogEntry(msg As String)

       
        If mLogFileFileStream.CanWrite Then
            mLogFileStreamWriter.WriteLine(msg)
            mLogFileStreamWriter.Flush()
        Else

            Debug.WriteLine("Can't write to log")
        End If
    End Sub

    ''' <summary>
    ''' Switches the lookup group, the image options, the Convert button and the menu together.
    ''' Convert passes False before the long run and True afterwards. Other group boxes on the form
    ''' keep their state.
    ''' </summary>
    Sub SetFormState(ByVal Enabled As Boolean)
        grpAreas.Enabled = Enabled
        gbImageOptions.Enabled = Enabled
        btnConvert.Enabled = Enabled
        MenuStrip1.Enabled = Enabled
    End Sub

    ''' <summary>
    ''' Copies every settings text box into My.Settings, persists it and confirms with a message
    ''' box. Each property-to-box pair must match LoadSettings exactly, or a value saved under one
    ''' key would be reloaded into a different box.
    ''' </summary>
    Sub SaveSettings()
        My.Settings.SourceServer = txtSrcServer.Text
        My.Settings.SourceData = txtSrcData.Text
        My.Settings.DestServer = txtDestSql.Text
        My.Settings.DestDatabase = txtDestDatabase.Text
        My.Settings.LogFolder = txtLogFolder.Text
        My.Settings.ImageLocation = txtSrcImages.Text
        My.Settings.ImageDestLocation = txtDestImages.Text
        My.Settings.SourceText = txtSrcFiles.Text
        My.Settings.SharedServer = txtSharedServer.Text
        My.Settings.SourceDataFile = txtDataFile.Text
        My.Settings.ProjectCounty = txtProjectCounty.Text

        My.Settings.Save()
        MessageBox.Show("Server settings were successfully saved", "Settings Saved", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Reverse of SaveSettings, run from frmMain_Load before anything reads the boxes. The
    ''' destination database box filled here decides whether the combo lists are loaded.
    ''' </summary>
    Sub LoadSettings()
        txtSrcServer.Text = My.Settings.SourceServer
        txtSrcData.Text = My.Settings.SourceData
        txtDestSql.Text = My.Settings.DestServer
        txtDestDatabase.Text = My.Settings.DestDatabase
        txtLogFolder.Text = My.Settings.LogFolder
        txtSrcImages.Text = My.Settings.ImageLocation
        txtDestImages.Text = My.Settings.ImageDestLocation
        txtSrcFiles.Text = My.Settings.SourceText
        txtSharedServer.Text = My.Settings.SharedServer
        txtDataFile.Text = My.Settings.SourceDataFile
        txtProjectCounty.Text = My.Settings.ProjectCounty
    End Sub


    ''' <summary>
    ''' Fills cboInstruments from the Instruments table of the destination database, sorted by Name.
    ''' A blank first entry means no instrument is picked by default.
    ''' </summary>
    Sub LoadInstruments()
        Dim sqlDestConnection As New SqlClient.SqlConnection
        Dim dbServer As String
        Dim dbName As String
        Dim dbConnString As String
        Dim dbCmd As New SqlClient.SqlCommand
        Dim dbRdr As SqlClient.SqlDataReader
        Dim sSql As String

        dbServer = txtDestSql.Text
        dbName = txtDestDatabase.Text

        ' Nested Replace calls swap the placeholders, database first and then server. For example,
        ' server SQL01 and database Recorder give "Data Source=SQL01;Initial
        ' Catalog=Recorder;Integrated Security=SSPI;". Integrated Security signs in with the
        ' Windows account running the tool.
        dbConnString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        dbConnString = Replace(Replace(dbConnString, "[database]", dbName), "[server]", dbServer)
        sqlDestConnection.ConnectionString = dbConnString
        sqlDestConnection.Open()

        dbCmd.Connection = sqlDestConnection

        sSql = "SELECT Name FROM Instruments ORDER BY Name"
        dbCmd.CommandText = sSql
        dbRdr = dbCmd.ExecuteReader

        cboInstruments.Items.Clear()
        cboInstruments.Items.Add("")
        ' In VB, Not binds more loosely than =, so this reads as Not (Read = False). It loops
        ' while Read returns True, one pass per row.
        While Not dbRdr.Read = False
            ' Concatenating with "" turns a DBNull Name into an empty string instead of throwing.
            cboInstruments.Items.Add(dbRdr.Item("Name") & "")
        End While

        dbRdr.Close()
        sqlDestConnection.Close()
        sqlDestConnection.Dispose()
    End Sub

    ''' <summary>
    ''' Same steps as LoadInstruments, filling cboDepartments from Departments.DeptName with a blank
    ''' first entry.
    ''' </summary>
    Sub LoadDepartments()
        Dim sqlDestConnection As New SqlClient.SqlConnection
        Dim dbServer As String
        Dim dbName As String
        Dim dbConnString As String
        Dim dbCmd As New SqlClient.SqlCommand
        Dim dbRdr As SqlClient.SqlDataReader
        Dim sSql As String

        dbServer = txtDestSql.Text
        dbName = txtDestDatabase.Text

        dbConnString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        dbConnString = Replace(Replace(dbConnString, "[database]", dbName), "[server]", dbServer)
        sqlDestConnection.ConnectionString = dbConnString
        sqlDestConnection.Open()

        dbCmd.Connection = sqlDestConnection

        sSql = "SELECT DeptName FROM Departments ORDER BY DeptName"
        dbCmd.CommandText = sSql
        dbRdr = dbCmd.ExecuteReader

        cboDepartments.Items.Clear()
        cboDepartments.Items.Add("")
        While Not dbRdr.Read = False
            cboDepartments.Items.Add(dbRdr.Item("DeptName") & "")
        End While

        dbRdr.Close()
        sqlDestConnection.Close()
        sqlDestConnection.Dispose()
    End Sub
    ''' <summary>
    ''' Builds a fixed image department list: a blank entry, then five department name constants.
    ''' Each IsNullOrEmpty test checks a non-empty constant, so every name is always added. Items are
    ''' appended without clearing, so each call adds another full set; frmMain_Load is its caller
    ''' here.
    ''' </summary>
    Sub LoadImageDepartmentList()

        cboDeptImageList.Items.Add("")
        If Not String.IsNullOrEmpty(LAND_DEPT_NAME) Then
            cboDeptImageList.Items.Add(LAND_DEPT_NAME)
        End If
        If Not String.IsNullOrEmpty(MARRIAGE_DEPT_NAME) Then
            cboDeptImageList.Items.Add(MARRIAGE_DEPT_NAME)
        End If

        If Not String.IsNullOrEmpty(MARRIAGE_APP_DEPT_NAME) Then
            cboDeptImageList.Items.Add(MARRIAGE_APP_DEPT_NAME)
        End If

        If Not String.IsNullOrEmpty(BIRTH_DEPT_NAME) Then
            cboDeptImageList.Items.Add(BIRTH_DEPT_NAME)
        End If
        If Not String.IsNullOrEmpty(DEATH_DEPT_NAME) Then
            cboDeptImageList.Items.Add(DEATH_DEPT_NAME)
        End If
    End Sub

    Private Sub linkSaveSettings_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        SaveSettings()
    End Sub

    ''' <summary>
    ''' Stores the chosen folder as the text-file source. When the text provider is chosen, Convert
    ''' uses this folder as the dbq of the ODBC connection.
    ''' </summary>
    Private Sub btnSrcBrowse_Click(sender As Object, e As EventArgs) Handles btnSrcBrowse.Click
        If dlgFolder.ShowDialog() = DialogResult.OK Then
            txtSrcFiles.Text = dlgFolder.SelectedPath
        End If
    End Sub

    Private Sub btnLog_Click(sender As Object, e As EventArgs)

        If dlgFolder.ShowDialog() = DialogResult.OK Then
            txtLogFolder.Text = dlgFolder.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Restores the saved settings first, because the checks below read the destination database
    ''' box they fill. The three combo lists load only when a destination database name is set,
    ''' since two of them query that database. The title shows the saved county.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        LoadSettings()
        If Not txtDestDatabase.Text = "" Then
            LoadDepartments()
        End If
        If Not txtDestDatabase.Text = "" Then
            LoadInstruments()
        End If
        If Not txtDestDatabase.Text = "" Then
            LoadImageDepartmentList()
        End If
        Me.Text = My.Settings.ProjectCounty & " Data and Image Conversion"
        ' A ClickOnce deployment reports its own deployment version; a locally run build falls
        ' back to the assembly's product version.
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed Then
            Me.lblVersion.Text = "Version " & ApplicationDeployment.CurrentDeployment.CurrentVersion.ToString
        Else
            Me.lblVersion.Text = "Version " & Application.ProductVersion
        End If

    End Sub

    ''' <summary>
    ''' Cancel is enabled and cleared before Convert so each run starts uncancelled. Its checked
    ''' state is read again after Convert returns to choose the closing message.
    ''' </summary>
    Private Sub btnConvert_Click(sender As Object, e As EventArgs) Handles btnConvert.Click

        Me.CheckBoxCancel.Enabled = True
        Me.CheckBoxCancel.Checked = False

        Convert()


        ' mWarning picks the message. When it is clear, the result is "Done!". When it is set, a
        ' checked Cancel gives "Process Canceled" and an unchecked one gives the warnings message.
        ' A checked Cancel with mWarning clear still reports "Done!".
        If Not mWarning Then
            MessageBox.Show("Done!")
        Else
            If Me.CheckBoxCancel.Checked Then
                MessageBox.Show("Process Canceled")
            Else
                MessageBox.Show("Done, but there were warnings")
            End If
        End If
        ' Cancel is disabled and unchecked again so it only has meaning while a run is in
        ' progress.
        Me.CheckBoxCancel.Enabled = False
        Me.CheckBoxCancel.Checked = False

    End Sub

    Private Sub btnSetTestValues_Click(sender As Object, e As EventArgs)
        SetTestVaribleValues()
    End Sub

    ''' <summary>
    ''' Runs one full conversion. It opens the destination SQL connection, makes sure the helper
    ''' tables exist, and opens the text log. It then opens the source connection chosen by the
    ''' provider radio and runs each checked section in a fixed order, whatever order the boxes were
    ''' ticked in, passing every section the same source and destination connections. Nothing here
    ''' catches exceptions, but the closing steps after the last section run in a Finally, so a
    ''' section that throws still leaves the log closed, the connections closed and the form usable.
    ''' </summary>
    Sub Convert()
        Dim dbServer As String
        Dim dbData As String
        Dim dbSql As String
        Dim dbName As String
        Dim logpath As String

        Dim SourceFolder As String


        Dim sqlDestConnection As New SqlClient.SqlConnection

        Dim dbConnString As String

        ' dbServer and dbData name the source server and database; dbSql and dbName name the
        ' destination.
        dbServer = txtSrcServer.Text
        dbData = txtSrcData.Text
        dbSql = txtDestSql.Text
        dbName = txtDestDatabase.Text
        logpath = txtLogFolder.Text
        SourceFolder = txtSrcFiles.Text


        dbConnString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        dbConnString = Replace(Replace(dbConnString, "[database]", dbName), "[server]", dbSql)

        sqlDestConnection.ConnectionString = dbConnString
        sqlDestConnection.Open()
        ' The two storage helpers set up here and at InitializeConnection below get the same
        ' destination server and database as sqlDestConnection, so they reach the same database
        ' as the sections.
        ConversionStorage.DataController.CreateConnectionString(dbSql, dbName)


        If Not SourceFolder.EndsWith("\") Then
            SourceFolder &= "\"
        End If


        Dim cn As New Odbc.OdbcConnection
        SourceFolder = txtSrcFiles.Text
        ' With this text driver, dbq names a folder, and each file in it can be queried as a
        ' table. The same string is assigned again in the text branch just before the connection
        ' opens.
        cn.ConnectionString = "Driver={Microsoft Text-Treiber (*.txt; *.csv)};dbq=" & SourceFolder

        Dim cnOLE As New OleDb.OleDbConnection

        Dim SourceSqlConnect As String
        Dim Connect As Object

        ' Template for the OLE DB source. Its placeholders are filled only when the Database
        ' provider is chosen.
        SourceSqlConnect = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"

        CSA.Titles.DataManager.InitializeConnection(dbSql, dbName)

        ' Each helper table is created only when HasConversionTable reports it missing, so rows
        ' from earlier runs survive a rerun. ConversionKey links an integer DocID to string
        ' DocumentID, Department and AttachmentID values.
        If Not HasConversionTable(sqlDestConnection, "ConversionKey") Then
            Dim sql As String = ""
            Dim cmdCreateTempTable As New SqlClient.SqlCommand
            cmdCreateTempTable.Connection = sqlDestConnection
            sql = "CREATE TABLE ConversionKey ([DocID] int, [DocumentID] varchar(50), [Department] varchar(50), [AttachmentID] varchar(50))"
            cmdCreateTempTable.CommandText = sql
            cmdCreateTempTable.ExecuteNonQuery()
            ' SQL Server scopes index names to their table, so reusing idxID on each helper table
            ' does not clash.
            sql = "CREATE INDEX idxID ON ConversionKey (DocumentID, DocID)"
            cmdCreateTempTable.CommandText = sql
            cmdCreateTempTable.ExecuteNonQuery()
        End If

        If Not HasConversionTable(sqlDestConnection, "ConversionLog") Then
            Dim sql As String = ""
            Dim cmdCreateTempTable As New SqlClient.SqlCommand
            cmdCreateTempTable.Connection = sqlDestConnection
            ' ConversionLog uses an identity LogId as its clustered key, so rows sort in insert
            ' order. The other columns hold the document, section, event type, old and new values
            ' and exception text.
            sql = "CREATE TABLE ConversionLog ([DocNumber] varchar(50), [ConversionSection] varchar(50), [Type] varchar(50), [EventTime] DateTime, [ActionTaken] varchar(50), [Corrected] bit, [Comment] varchar(255), [OriginalValue] varchar(MAX), " _
                & "[NewValue] varchar(MAX), [Exception] varchar(MAX), [InnerException] varchar(MAX), [DocID] int,[LogId] int IDENTITY(1,1) NOT NULL,  CONSTRAINT [PK_ConversionLog] PRIMARY KEY CLUSTERED ([LogId] ASC))"
            cmdCreateTempTable.CommandText = sql
            cmdCreateTempTable.ExecuteNonQuery()
            sql = "CREATE INDEX idxID ON ConversionLog (DocID, DocNumber)"
            cmdCreateTempTable.CommandText = sql
            cmdCreateTempTable.ExecuteNonQuery()
            ' The conversion_data_enabled option is written only on the run that first creates
            ' ConversionLog, using the same open destination connection.
            SetOption("conversion_data_enabled", "yes", sqlDestConnection, Nothing)
            cmdCreateTempTable.Dispose()
        End If

        If Not HasConversionTable(sqlDestConnection, "ConvReviewMissingDocsDB") Then
            Dim sql As String = ""
            Dim cmdCreateTempTable As New SqlClient.SqlCommand
            cmdCreateTempTable.Connection = sqlDestConnection
            ' Holds gaps in document numbering, with the expected and the actual next number,
            ' book, page, department and recording date.
            sql = "CREATE TABLE ConvReviewMissingDocsDB ([ID] int IDENTITY(1,1) NOT NULL, [DocNumber] varchar(20), [ExpectedNextDocNumber] varchar(20), [NextDocNumber] varchar(20), [Book] varchar(30), [Page] varchar(10), [VolCert] varchar(10), [DocID] int, [DepartmentID] int, " _
                & "[RecordingDate] datetime CONSTRAINT [PK_ConvReviewMissingDocsDB] PRIMARY KEY CLUSTERED([ID] ASC))"
            cmdCreateTempTable.CommandText = sql
            cmdCreateTempTable.ExecuteNonQuery()
            sql = "CREATE INDEX idxID ON ConvReviewMissingDocsDB (DocID, DocNumber, RecordingDate)"
            cmdCreateTempTable.CommandText = sql
            cmdCreateTempTable.ExecuteNonQuery()
            cmdCreateTempTable.Dispose()
        End If

        ' The form is locked only after the helper tables exist, so a failure while creating them
        ' leaves the form usable.
        Me.Cursor = Cursors.WaitCursor
        SetFormState(False)

        ' When a section throws, the Finally below still closes the text log and the connections
        ' and unlocks the form before the exception goes on to the caller.
        Try

        If Not logpath.EndsWith("\") Then logpath &= "\"
        ' FileMode.Create truncates any earlier file, so each run starts a fresh log named from
        ' the county text. For example, folder C:\Logs and county Adams give
        ' C:\Logs\AdamsConversionLog.txt. The backslash added on the line above keeps the folder
        ' and the file name apart.
        mLogFileFileStream = New FileStream(logpath & txtProjectCounty.Text & "ConversionLog.txt", FileMode.Create)
        mLogFileStreamWriter = New StreamWriter(mLogFileFileStream)

        ' Each stage writes to both logs. WriteConversionLog records a section name and an event
        ' type name, where Replace turns enum names such as Start_Conversion into "Start
        ' Conversion". WriteLogEntry writes the matching text line with the time.
        WriteConversionLog(0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, "Begin conversion", GlobalMethods.ConversionSections.Conversion.ToString, GlobalMethods.EventType.Start_Conversion.ToString.Replace("_", " "))
        WriteLogEntry("Begin conversion [" & Now.ToShortDateString & " " & Now.ToLongTimeString & "]")

        ' Connect is typed Object so every section can take either the OLE DB connection to the
        ' source database or the ODBC connection to the text folder. Only the chosen one is
        ' opened.
        If Me.radDb.Checked Then
            Connect = cnOLE
            SourceSqlConnect = Replace(Replace(SourceSqlConnect, "[database]", dbData), "[server]", dbServer)
            cnOLE.ConnectionString = SourceSqlConnect
            cnOLE.Open()
        Else
            Connect = cn
            cn.ConnectionString = "Driver={Microsoft Text-Treiber (*.txt; *.csv)};dbq=" & SourceFolder
            cn.Open()
        End If

        If Me.chkInst.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Converting Instruments", GlobalMethods.ConversionSections.Instruments.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Converting Instruments...")
            ConvertInstruments(Connect, sqlDestConnection)
            WriteConversionLog(0, "", "", "", "", "", "Finished Instruments", GlobalMethods.ConversionSections.Instruments.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))
            WriteLogEntry("Finished Converting instruments...")
        End If


        ' Subdivisions and the five title lookup sections all log under the Lookups section name,
        ' while instruments log under their own.
        If Me.chkSubdiv.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Converting Subdivisions", GlobalMethods.ConversionSections.Lookups.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Converting Subdivisions...")
            ConvertSubdivisions(Connect, sqlDestConnection)
            WriteConversionLog(0, "", "", "", "", "", "Finished Subdivisions", GlobalMethods.ConversionSections.Lookups.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))
            WriteLogEntry("Finished Converting subdivisions...")
        End If

        If Me.chkBodyType.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Converting Title Body Types", GlobalMethods.ConversionSections.Lookups.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Converting Title Body Types...")
            ConvertTitleBodyTypes(Connect, sqlDestConnection)
            WriteConversionLog(0, "", "", "", "", "", "Finished Title Body Types", GlobalMethods.ConversionSections.Lookups.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))
            WriteLogEntry("Finished Converting Title Body Types...")
        End If

        If Me.chkTitleMakes.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Converting Title Makes", GlobalMethods.ConversionSections.Lookups.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Converting Title Makes...")
            ConvertTitleMakes(Connect, sqlDestConnection)
            WriteConversionLog(0, "", "", "", "", "", "Finished Title Makes", GlobalMethods.ConversionSections.Lookups.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))
            WriteLogEntry("Finished Converting Title Makes...")
        End If

        If Me.chkTitleBrands.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Converting Title Brands", GlobalMethods.ConversionSections.Lookups.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Converting Title Brands...")
            ConvertTitleBrandTypes(Connect, sqlDestConnection)
            WriteConversionLog(0, "", "", "", "", "", "Finished Title Brands", GlobalMethods.ConversionSections.Lookups.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))
            WriteLogEntry("Finished Converting Title Brands...")
        End If

        If Me.chkTitleModels.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Converting Title Models", GlobalMethods.ConversionSections.Lookups.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Converting Title Models...")
            ConvertTitleModels(Connect, sqlDestConnection)
            WriteConversionLog(0, "", "", "", "", "", "Finished Title Models", GlobalMethods.ConversionSections.Lookups.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))
            WriteLogEntry("Finished Converting Title Models...")
        End If

        If Me.chkOdomFlags.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Converting Title Odometer Flags", GlobalMethods.ConversionSections.Lookups.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Converting Title Odometer Flags...")
            ConvertTitleOdometerFlags(Connect, sqlDestConnection)
            WriteConversionLog(0, "", "", "", "", "", "Finished Title Odometer Flags", GlobalMethods.ConversionSections.Lookups.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))
            WriteLogEntry("Finished Converting Title Odometer Flags...")
        End If


        ' Documents, parties, legals and related documents each pass Connect and sqlDestConnection
        ' in the same way as the lookup sections above.
        If Me.chkDocs.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Converting Documents", GlobalMethods.ConversionSections.Documents.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Converting Documents...")
            ConvertDocuments(Connect, sqlDestConnection)
            WriteConversionLog(0, "", "", "", "", "", "Finished Documents", GlobalMethods.ConversionSections.Documents.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))
        End If
        If Me.chkNames.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Converting Parties", GlobalMethods.ConversionSections.Parties.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Converting Parties...")
            ConvertParties(Connect, sqlDestConnection)
            WriteConversionLog(0, "", "", "", "", "", "Finished Parties", GlobalMethods.ConversionSections.Parties.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))
        End If

        If Me.chkLegal.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Converting Legals", GlobalMethods.ConversionSections.Legals.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Converting Legals...")
            ConvertLegals(Connect, sqlDestConnection)
            WriteConversionLog(0, "", "", "", "", "", "Finished Legals", GlobalMethods.ConversionSections.Legals.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))
        End If

        If Me.chkPartyAddress.Checked Then

        End If

        If Me.chkRelated.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Converting Related Docs", GlobalMethods.ConversionSections.Related.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Converting Related Docs...")
            ConvertRelatedDocs(Connect, sqlDestConnection)
            WriteConversionLog(0, "", "", "", "", "", "Finished Related Docs", GlobalMethods.ConversionSections.Related.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))
        End If

        If Me.chkParcel.Checked Then
        End If

        If Me.chkTitles.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Converting Titles", GlobalMethods.ConversionSections.Titles.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Converting Titles...")
            ' Titles and title liens are converted through the Titles helper, which takes the same
            ' two connections as the form's own section methods.
            Titles.ConvertTitles(Connect, sqlDestConnection)
            WriteConversionLog(0, "", "", "", "", "", "Finished Titles", GlobalMethods.ConversionSections.Titles.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))
        End If

        If Me.chkTitleLiens.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Converting Title Liens", GlobalMethods.ConversionSections.TitleLiens.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Converting Title Liens...")
            Titles.ConvertTitleLiens(Connect, sqlDestConnection)
            WriteConversionLog(0, "", "", "", "", "", "Finished Title Liens", GlobalMethods.ConversionSections.TitleLiens.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))
        End If

        ' Image splitting takes no connection. When both boxes are checked, it runs before image
        ' conversion.
        If Me.chkSplitImages.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Splitting Images", GlobalMethods.ConversionSections.SplitImages.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Splitting Images...")
            SplitImages()
            WriteConversionLog(0, "", "", "", "", "", "Finished Splitting Images", GlobalMethods.ConversionSections.SplitImages.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))

        End If
        ' Image conversion is the last section to run.
        If Me.chkImages.Checked Then
            WriteConversionLog(0, "", "", "", "", "", "Converting Images", GlobalMethods.ConversionSections.Images.ToString, GlobalMethods.EventType.Start_Section.ToString.Replace("_", " "))
            WriteLogEntry("Converting Images...")
            ConvertImages(Connect, sqlDestConnection)
            WriteConversionLog(0, "", "", "", "", "", "Finished Converting Images", GlobalMethods.ConversionSections.Images.ToString, GlobalMethods.EventType.End_Section.ToString.Replace("_", " "))
        End If
        WriteConversionLog(0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, "End conversion", GlobalMethods.ConversionSections.Conversion.ToString, GlobalMethods.EventType.End_Conversion.ToString.Replace("_", " "))
        ' The two trailing new lines leave a blank gap after the end line in the text log.
        WriteLogEntry("End conversion [" & Now.ToShortDateString & " " & Now.ToLongTimeString & "]" & Environment.NewLine & Environment.NewLine)
        mLogFileStreamWriter.Flush()
        ' Closing the writer also closes its file stream, which is what sends any later
        ' WriteLogEntry call to the Debug branch.
        mLogFileStreamWriter.Close()
        ' Completion is also shown through a new Status object; the message box itself follows in
        ' btnConvert_Click.
        Dim s As New Status(0)
        s.UpdateMessage("Conversion complete!", True)

        Finally
        ' Nothing when the log file could not be made on the first run; closing again is harmless.
        mLogFileStreamWriter?.Close()

        Me.Cursor = Cursors.Default

        ' Controls are unlocked before the connections below are closed.
        SetFormState(True)

        If Not IsNothing(cnOLE) Then
            cnOLE.Close()
            cnOLE.Dispose()
        End If

        ' cn is created with New at the top, so it is never Nothing and this branch always runs,
        ' even when the OLE DB provider was used.
        If Not IsNothing(cn) Then
            cn.Close()
            cn.Dispose()
        End If
        ' The destination connection is closed last, after every section that used it has
        ' finished.
        sqlDestConnection.Close()
        sqlDestConnection.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Picks the OLE or the ODBC set of test values from the provider radio and says which set was
    ''' applied.
    ''' </summary>
    Sub SetTestVaribleValues()
        If radDb.Checked Then
            SetOLEVariables()
            MessageBox.Show("Conversion Variables set with testing values for OLE Connection.")
        Else
            SetODBCVariables()
            MessageBox.Show("Conversion Variables set with testing values for ODBC Connection.")
        End If

    End Sub

    Sub SetOLEVariables()

    End Sub

    Sub SetODBCVariables()

    End Sub

    Private Sub txtDestDatabase_Leave(sender As Object, e As EventArgs) Handles txtDestDatabase.Leave
        Try

        Catch ex As Exception

        End Try
    End Sub


    Private Sub btnImageBrowse_Click(sender As Object, e As EventArgs) Handles btnImageBrowse.Click

        If dlgFolder.ShowDialog() = DialogResult.OK Then
            txtSrcImages.Text = dlgFolder.SelectedPath
        End If

    End Sub

    Private Sub RadioButton1_CheckedChanged(sender As Object, e As EventArgs) Handles radCopySkip.CheckedChanged

    End Sub


    ''' <summary>
    ''' Opens its own destination connection from the text boxes, runs the document count report
    ''' into the log folder under a wait cursor, then closes the connection. The marriage license,
    ''' titles and conversion report methods below follow the same steps with a different
    ''' GlobalMethods call.
    ''' </summary>
    Sub CreateDocCountReport()

        Dim sqlDestConnection As New SqlClient.SqlConnection
        Dim dbServer As String
        Dim dbName As String

        Dim dbConnString As String
        Dim logpath As String

        dbServer = txtDestSql.Text
        dbName = txtDestDatabase.Text

        dbConnString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        dbConnString = Replace(Replace(dbConnString, "[database]", dbName), "[server]", dbServer)

        sqlDestConnection.ConnectionString = dbConnString
        sqlDestConnection.Open()

        logpath = txtLogFolder.Text


        Me.Cursor = Cursors.WaitCursor
        Try
            GlobalMethods.DoDocCountsReport(sqlDestConnection, logpath)
        Finally
            Me.Cursor = Cursors.Default
            sqlDestConnection.Close()
            sqlDestConnection.Dispose()
        End Try
    End Sub

    Sub CreateMarriageLicenseReport()

        Dim sqlDestConnection As New SqlClient.SqlConnection
        Dim dbServer As String
        Dim dbName As String

        Dim dbConnString As String
        Dim logpath As String

        dbServer = txtDestSql.Text
        dbName = txtDestDatabase.Text

        dbConnString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        dbConnString = Replace(Replace(dbConnString, "[database]", dbName), "[server]", dbServer)

        sqlDestConnection.ConnectionString = dbConnString
        sqlDestConnection.Open()

        logpath = txtLogFolder.Text


        Me.Cursor = Cursors.WaitCursor
        Try
            GlobalMethods.DoMarriageLicenseBalanceReport(sqlDestConnection, logpath)
        Finally
            Me.Cursor = Cursors.Default
            sqlDestConnection.Close()
            sqlDestConnection.Dispose()
        End Try
    End Sub

    Sub CreateTitlesReport()

        Dim sqlDestConnection As New SqlClient.SqlConnection
        Dim dbServer As String
        Dim dbName As String

        Dim dbConnString As String
        Dim logpath As String

        dbServer = txtDestSql.Text
        dbName = txtDestDatabase.Text

        dbConnString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        dbConnString = Replace(Replace(dbConnString, "[database]", dbName), "[server]", dbServer)

        sqlDestConnection.ConnectionString = dbConnString
        sqlDestConnection.Open()

        logpath = txtLogFolder.Text


        Me.Cursor = Cursors.WaitCursor
        Try
            GlobalMethods.DoTitlesBalancingReport(sqlDestConnection, logpath)
        Finally
            Me.Cursor = Cursors.Default
            sqlDestConnection.Close()
            sqlDestConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the document count, marriage license and titles reports, this report also receives a
    ''' new Status object, as FindDocsWithoutImages does.
    ''' </summary>
    Sub CreateConversionReport()

        Dim sqlDestConnection As New SqlClient.SqlConnection
        Dim dbServer As String
        Dim dbName As String

        Dim dbConnString As String
        Dim logpath As String

        dbServer = txtDestSql.Text
        dbName = txtDestDatabase.Text

        dbConnString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        dbConnString = Replace(Replace(dbConnString, "[database]", dbName), "[server]", dbServer)

        sqlDestConnection.ConnectionString = dbConnString
        sqlDestConnection.Open()

        logpath = txtLogFolder.Text


        Me.Cursor = Cursors.WaitCursor
        Dim sta As New Status(0)


        Try
            GlobalMethods.DoConversionReport(sqlDestConnection, logpath, sta)
        Finally
            Me.Cursor = Cursors.Default
            sqlDestConnection.Close()
            sqlDestConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Searches the destination database for documents that have no images, using its own
    ''' connection and a new Status object.
    ''' </summary>
    Sub FindDocsWithoutImages()

        Dim sqlDestConnection As New SqlClient.SqlConnection
        Dim dbServer As String
        Dim dbName As String

        Dim dbConnString As String

        dbServer = txtDestSql.Text
        dbName = txtDestDatabase.Text

        dbConnString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        dbConnString = Replace(Replace(dbConnString, "[database]", dbName), "[server]", dbServer)

        sqlDestConnection.ConnectionString = dbConnString
        sqlDestConnection.Open()

        ' The storage helper's connection string is set here as well, because this runs outside
        ' Convert, the other place shown that sets it.
        ConversionStorage.DataController.CreateConnectionString(dbServer, dbName)

        Me.Cursor = Cursors.WaitCursor
        Dim sta As New Status(0)


        Try
            GlobalMethods.FindDocumentsWithoutImages(sqlDestConnection, sta)
        Finally
            Me.Cursor = Cursors.Default
            sqlDestConnection.Close()
            sqlDestConnection.Dispose()
        End Try
    End Sub


    Private Sub btnTest_Click(sender As Object, e As EventArgs)

    End Sub


#Region "Menu"

    
    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub SaveServerSettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveServerSettingsToolStripMenuItem.Click
        SaveSettings()
    End Sub

    ''' <summary>
    ''' Tests the source settings by opening and closing an OLE DB connection. Any exception from
    ''' Open counts as failure, and the exception text is not shown. The other check handlers below
    ''' do the same, and the destination ones use SqlClient with the destination template.
    ''' </summary>
    Private Sub CheckSourceToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CheckSourceToolStripMenuItem.Click
        Dim strConnect As String
        Dim SqlDatabaseText As String
        Dim SqlServerText As String
        Dim blnError As Boolean

        SqlServerText = txtSrcServer.Text
        SqlDatabaseText = txtSrcData.Text
        strConnect = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"
        strConnect = Replace(Replace(strConnect, "[database]", SqlDatabaseText), "[server]", SqlServerText)

        Dim cnOLE As New OleDb.OleDbConnection

        cnOLE.ConnectionString = strConnect

        Try
            cnOLE.Open()
            cnOLE.Close()
        Catch ex As Exception
            blnError = True
        End Try

        If blnError Then
            MessageBox.Show("Could not connect to database", "Database or server not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("Successfully connected to database", "Connection successful", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    ''' <summary>
    ''' Uses the same SqlClient connection string as Convert, so a pass here means Convert's
    ''' destination Open will reach the same server and database.
    ''' </summary>
    Private Sub CheckDestinationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CheckDestinationToolStripMenuItem.Click
        Dim strConnect As String
        Dim SqlServer As String
        Dim SqlDatabase As String
        Dim blnError As Boolean

        SqlServer = txtDestSql.Text
        SqlDatabase = txtDestDatabase.Text
        strConnect = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        strConnect = Replace(Replace(strConnect, "[database]", SqlDatabase), "[server]", SqlServer)

        Dim cnSql As New SqlClient.SqlConnection

        cnSql.ConnectionString = strConnect

        Try
            cnSql.Open()
            cnSql.Close()
        Catch ex As Exception
            blnError = True
        End Try

        If blnError Then
            MessageBox.Show("Could not connect to database", "Database or server not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("Successfully connected to database", "Connection successful", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Both Balancing Report menu items call CreateConversionReport.
    ''' </summary>
    Private Sub ReportsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReportsToolStripMenuItem.Click
        CreateConversionReport()
    End Sub

    Private Sub radSrc_CheckedChanged(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' The Using block disposes the log form once its dialog closes.
    ''' </summary>
    Private Sub ViewConversionLogToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ViewConversionLogToolStripMenuItem.Click

        Using frmL As New Conversions.frmLog With {.ServerName = txtDestSql.Text, .DatabaseName = txtDestDatabase.Text}
            frmL.ShowDialog()
        End Using

    End Sub

    ''' <summary>
    ''' Reformats the typed date through AutoFormatDate whenever the box loses focus.
    ''' </summary>
    Private Sub txtDate_Leave(sender As Object, e As EventArgs) Handles txtDate.Leave
        txtDate.Text = AutoFormatDate(txtDate.Text)
    End Sub
    Private Sub txtDate_TextChanged(sender As Object, e As EventArgs) Handles txtDate.TextChanged

    End Sub

    ''' <summary>
    ''' Besides the server and database names, this log viewer also receives
    ''' GlobalMethods.SharedConnection as con.
    ''' </summary>
    Private Sub ViewConversionLogToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ViewConversionLogToolStripMenuItem1.Click
        With New Conversions.frmLog
            .ServerName = txtDestSql.Text
            .DatabaseName = txtDestDatabase.Text
            .con = GlobalMethods.SharedConnection
            .ShowDialog()
            .Dispose()
        End With
    End Sub

    ''' <summary>
    ''' Same OLE DB source test as CheckSourceToolStripMenuItem_Click, wired to the Connections menu
    ''' item with suffix 1.
    ''' </summary>
    Private Sub CheckSourceToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles CheckSourceToolStripMenuItem1.Click
        Dim strConnect As String
        Dim SqlDatabaseText As String
        Dim SqlServerText As String
        Dim blnError As Boolean

        SqlServerText = txtSrcServer.Text
        SqlDatabaseText = txtSrcData.Text
        strConnect = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"
        strConnect = Replace(Replace(strConnect, "[database]", SqlDatabaseText), "[server]", SqlServerText)

        Dim cnOLE As New OleDb.OleDbConnection

        cnOLE.ConnectionString = strConnect

        Try
            cnOLE.Open()
            cnOLE.Close()
        Catch ex As Exception
            blnError = True
        End Try

        If blnError Then
            MessageBox.Show("Could not connect to database", "Database or server not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("Successfully connected to database", "Connection successful", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    ''' <summary>
    ''' Same SqlClient destination test as CheckDestinationToolStripMenuItem_Click, wired to the
    ''' item with suffix 1.
    ''' </summary>
    Private Sub CheckDestinationToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles CheckDestinationToolStripMenuItem1.Click
        Dim strConnect As String
        Dim SqlServer As String
        Dim SqlDatabase As String
        Dim blnError As Boolean

        SqlServer = txtDestSql.Text
        SqlDatabase = txtDestDatabase.Text
        strConnect = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        strConnect = Replace(Replace(strConnect, "[database]", SqlDatabase), "[server]", SqlServer)

        Dim cnSql As New SqlClient.SqlConnection

        cnSql.ConnectionString = strConnect

        Try
            cnSql.Open()
            cnSql.Close()
        Catch ex As Exception
            blnError = True
        End Try

        If blnError Then
            MessageBox.Show("Could not connect to database", "Database or server not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("Successfully connected to database", "Connection successful", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub SaveServerSettingsToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles SaveServerSettingsToolStripMenuItem1.Click
        SaveSettings()
    End Sub

    Private Sub BalancingReportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BalancingReportToolStripMenuItem.Click
        CreateConversionReport()
    End Sub

    Private Sub ExitToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem1.Click
        Me.Close()
    End Sub

#End Region

    ''' <summary>
    ''' SafeFileName holds only the file name without its folder. The folder therefore comes from
    ''' the data file location box, and the two are saved separately as SourceDataFile and
    ''' SourceText.
    ''' </summary>
    Private Sub btnFile_Click(sender As Object, e As EventArgs) Handles btnFile.Click

        If dlgFile.ShowDialog() = DialogResult.OK Then
            txtDataFile.Text = dlgFile.SafeFileName
        End If
    End Sub

    ''' <summary>
    ''' The chosen folder is where Convert writes the text log, and it is passed to every report as
    ''' logpath.
    ''' </summary>
    Private Sub btnLog_Click_1(sender As Object, e As EventArgs) Handles btnLog.Click
        If dlgFolder.ShowDialog() = DialogResult.OK Then
            txtLogFolder.Text = dlgFolder.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Sets the image destination folder that SaveSettings stores as ImageDestLocation.
    ''' </summary>
    Private Sub btnDestImage_Click(sender As Object, e As EventArgs) Handles btnDestImage.Click
        If dlgFolder.ShowDialog() = DialogResult.OK Then
            txtDestImages.Text = dlgFolder.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Each report menu item calls the matching Create method, which builds its own connection when
    ''' it runs.
    ''' </summary>
    Private Sub DocCountReportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DocCountReportToolStripMenuItem.Click
        CreateDocCountReport()
    End Sub

    Private Sub MarriageLicenseReportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MarriageLicenseReportToolStripMenuItem.Click
        CreateMarriageLicenseReport()
    End Sub

    Private Sub TitlesReportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TitlesReportToolStripMenuItem.Click
        CreateTitlesReport()
    End Sub

    ''' <summary>
    ''' Runs the search for documents without images against the destination set in the text boxes.
    ''' </summary>
    Private Sub miDocsWithoutImages_Click(sender As Object, e As EventArgs) Handles miDocsWithoutImages.Click
        FindDocsWithoutImages()
    End Sub

    Private Sub grpDest_Enter(sender As Object, e As EventArgs)

    End Sub

    Private Sub TabPage2_Click(sender As Object, e As EventArgs) Handles TabPage2.Click

    End Sub

    Private Sub Label8_Click(sender As Object, e As EventArgs) Handles Label8.Click

    End Sub

    Private Sub chkSearch_CheckedChanged(sender As Object, e As EventArgs) Handles chkSearch.CheckedChanged

    End Sub
End Class
