Imports System.Reflection
Imports AllaNia

''' <summary>
''' What the tests share: the SQL Server stand-in's address (ALLANIA_SQL, set by tests/run.sh), a
''' fresh destination database per test, temp folders with source files, the program's own main
''' window, and the answer to a message box.
''' </summary>
Module Fixture

    Public ReadOnly Property Server As String
        Get
            Return If(Environment.GetEnvironmentVariable("ALLANIA_SQL"), "127.0.0.1,14330")
        End Get
    End Property

    ''' <summary>A database name the stand-in has not seen; it is made with the schema on first use.</summary>
    Function NewDatabase() As String
        Return "t" & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    Function Connect(database As String) As SqlConnection
        Dim con As New SqlConnection("Data Source=" & Server & ";Initial Catalog=" & database & ";Integrated Security=SSPI;")
        con.Open()
        Return con
    End Function

    Function Scalar(database As String, sql As String) As Object
        Using con = Connect(database), cmd As New SqlCommand(sql, con)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Function Rows(database As String, sql As String) As DataTable
        Dim table As New DataTable
        Using con = Connect(database), adapter As New SqlDataAdapter(sql, con)
            adapter.Fill(table)
        End Using
        Return table
    End Function

    Function TempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "allania-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Writes a source text file, its first line the column names.</summary>
    Sub WriteFile(folder As String, name As String, ParamArray lines As String())
        File.WriteAllLines(Path.Combine(folder, name), lines)
    End Sub

    ''' <summary>
    ''' The program's main window (its default instance, as the program's own code reaches it),
    ''' shown once, pointed at the database and source folder, with no section ticked.
    ''' </summary>
    Function MainForm(database As String, Optional sourceFolder As String = "") As frmMain
        Dim form = Global.AllaNia.My.MyProject.Forms.frmMain
        If Not form.Visible Then form.Show()
        Application.DoEvents()
        form.txtDestSql.Text = Server
        form.txtDestDatabase.Text = database
        form.txtSrcFiles.Text = sourceFolder
        form.txtLogFolder.Text = TempFolder()
        form.txtProjectCounty.Text = "Test"
        form.radTxt.Checked = True
        form.radAddDocs.Checked = True
        form.radCopy.Checked = True
        form.chkDataTable.Checked = False
        For Each box In AllControls(form).OfType(Of CheckBox)()
            If box.Name.StartsWith("chk") Then box.Checked = False
        Next
        form.CheckBoxCancel.Checked = False
        Return form
    End Function

    Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each child In AllControls(c)
                Yield child
            Next
        Next
    End Function

    ''' <summary>
    ''' Ticks the boxes, runs Convert through its button and gives the closing message. mWarning is
    ''' cleared first: only ConvertImages clears it, so an earlier run's warning would carry over.
    ''' </summary>
    Function Run(form As frmMain, ParamArray boxes As CheckBox()) As String
        ConversionReview.Common.GlobalMethods.mWarning = False
        For Each box In boxes
            box.Checked = True
        Next
        Return Answer(Sub() form.btnConvert.PerformClick())
    End Function

    ''' <summary>
    ''' Runs the action and answers the first message box it shows with OK; returns that box's
    ''' text, or Nothing when none was shown.
    ''' </summary>
    Function Answer(action As Action) As String
        Dim text As String = Nothing
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If f.GetType().Name.Contains("MessageBox") Then
                        Dim field = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                        text = If(field IsNot Nothing, CStr(field.GetValue(f)), f.Text)
                        f.DialogResult = DialogResult.OK
                        f.Close()
                    End If
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return text
    End Function
End Module
