' Converts title lookup values and document records from an ODBC source into SQL Server tables.
' ConvertTitleModels reads the model table twice: once into a DataTable only to size the Status
' progress counter, then with a data reader that hands each row with a non-empty code to
' ProcessTitleModels. ProcessTitleModels inserts the model unless a row with the same name exists,
' and logs any truncation. ConvertTitleOdometerFlags seeds four fixed flag codes through
' InsertTitleOdometerFlags. ConvertDocuments follows the same count-then-read pattern and passes
' each row to ProcessDocumentRecords along with a command and log list that stay in use across
' rows.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports CSA.Titles.Domain
Imports System.Collections.Generic
Imports ConversionReview.Common

Partial Module modMain

#Region "Conversion Methods"

#Region "  TITLE LOOKUPS  "

    ''' <summary>
    ''' conversion of title  models
    ''' </summary>
    Public Sub ConvertTitleModels(conSrc As Object, sqlDestConnection As SqlConnection)

        Dim dataTable As New DataTable

        Dim odbcSrcCommand
        Dim odbcDataAdapter
        Dim odbcDataReader As OdbcDataReader

        Dim strSQL = String.Empty
        Dim table = String.Empty

        odbcSrcCommand = New OdbcCommand
        odbcDataAdapter = New OdbcDataAdapter

        'initialize selected tables
        table = "TitleVehicleModels.txt"


        '/* Connections */
        odbcSrcCommand.Connection = conSrc

        strSQL = "SELECT * FROM " & table & " ORDER BY CODE "
        odbcSrcCommand.CommandText = strSQL
        odbcDataAdapter.SelectCommand = odbcSrcCommand
        ' The filled table is used only for its row count, so the source query runs once here and
        ' again for the reader below.
        odbcDataAdapter.Fill(dataTable)

        Dim cnt = dataTable.Rows.Count

        Dim st As New Status(cnt)
        Dim recCount = 0

        '/* Copy data from source to destination */
        odbcDataReader = odbcSrcCommand.executeReader
        Try
            ' The cancel checkbox is checked before every row, so cancelling stops the loop and
            ' leaves the remaining rows unconverted.
            While odbcDataReader.Read And Not (frmMain.CheckBoxCancel.Checked)

                ' Progress counts every row read, including rows with an empty code, while
                ' recCount counts only the rows passed on for processing.
                st.incrementCount()

                Dim titleModel = GetDataField(odbcDataReader, "CODE")

                If (Not String.IsNullOrEmpty(titleModel)) Then
                    ' recCount becomes the new model's Code. For example, the third non-empty row
                    ' gets Code "3", even if an earlier row was skipped as a duplicate name.
                    recCount = recCount + 1
                    ProcessTitleModels(odbcDataReader, sqlDestConnection, st, recCount)
                End If

            End While
        Finally
            odbcDataReader.Close()

            odbcSrcCommand.Dispose()
        End Try

    End Sub

    Public Sub ProcessTitleModels(dr As Object, sqlDestConnection As SqlConnection, status As Status, recCount As Integer)
        Dim conversionLogs As New List(Of ConversionLog)
        Dim log As New ConversionLog With {.DocNumber = "",
        .ConversionSection = ConversionReview.Common.GlobalMethods.ConversionSections.TitleLookups.ToString}

        ' Appending "" turns the integer into the string stored in the Code column.
        Dim rec = recCount & ""
        Dim model As String = GetDataField(dr, "CODE")

        status.UpdateStatus("Converting Title Models: " & rec)

        Dim sqlDestComm = New SqlCommand
        sqlDestComm.Connection = sqlDestConnection
        Dim sqlSQL = "SELECT count(*) FROM TitleModels WHERE name = @name"
        sqlDestComm.CommandText = sqlSQL
        ' The name is compared as it would be stored, cut to 40 characters below.
        sqlDestComm.Parameters.AddWithValue("@name", Left(model, 40))
        ' A null scalar plus "" gives "", and Val("") is 0, so a missing result counts as no
        ' match.
        Dim total As Integer = CInt(Val(sqlDestComm.ExecuteScalar() & ""))

        ' An existing model with the same name is left untouched, and its row writes nothing.
        If total = 0 Then

            '' Title Model - Max length 40
            If model.Length > 40 Then
                conversionLogs.Add((New ConversionLog With {
                             .DocNumber = "",
                             .ConversionSection = log.ConversionSection,
                             .Type = ConversionLog.LogType.Information,
                             .Comment = "Truncating Title Model",
                               .Exception = "Model value is longer than 40 characters, truncating this value",
        .OriginalValue = model,
                               .NewValue = model.Substring(0, 40)}))
                ' For example, a 45-character model is logged with its original value and stored
                ' as its first 40 characters, matching the name used in the existence check.
                model = model.Substring(0, 40)
            End If

            sqlSQL = "INSERT INTO TitleModels (Code, Name, Active) VALUES (@code, @name, 1)"
            sqlDestComm.CommandText = sqlSQL
            ' The earlier @name parameter is removed so that the insert has exactly the two
            ' parameters it names.
            sqlDestComm.Parameters.Clear()
            sqlDestComm.Parameters.AddWithValue("@code", If(rec, String.Empty))
            sqlDestComm.Parameters.AddWithValue("@name", If(model, String.Empty))
            sqlDestComm.ExecuteNonQuery()
        End If

        ' Logs are written only when truncation occurred, so most rows store nothing.
        If conversionLogs.Any Then
            ConversionLogProvider.StoreConversionLogs(conversionLogs)
        End If

    End Sub

    ''' <summary>
    ''' convert TitleOdometerStatus
    ''' </summary>
    Public Sub ConvertTitleOdometerFlags(conSrc As Object, sqlDestConnection As SqlConnection)

        ' Each call adds a row whose Code and Name are both the flag letter, unless that code is
        ' already there.
        InsertTitleOdometerFlags(sqlDestConnection, "A")


        InsertTitleOdometerFlags(sqlDestConnection, "E")


        InsertTitleOdometerFlags(sqlDestConnection, "N")


        InsertTitleOdometerFlags(sqlDestConnection, "U")

    End Sub

    ''' <summary>
    ''' Inserts the flag only when ScalarInteger reports no row with that Code, so repeated runs do
    ''' not duplicate flags.
    ''' </summary>
    Public Sub InsertTitleOdometerFlags(sqlDestConnection As SqlConnection, code As String)
        Dim sqlDestComm As New SqlCommand
        sqlDestComm.Connection = sqlDestConnection
        Dim sqlSQL = "INSERT INTO TitleOdometerFlags (Code, Name, Active) VALUES (@code, @name,1)"
        sqlDestComm.CommandText = sqlSQL
        sqlDestComm.Parameters.AddWithValue("@code", If(code, String.Empty))
        sqlDestComm.Parameters.AddWithValue("@name", If(code, String.Empty))
        If GlobalMethods.ScalarInteger(sqlDestConnection, "SELECT COUNT(*) FROM TitleOdometerFlags WHERE Code = @code", "@code", code) = 0 Then sqlDestComm.ExecuteNonQuery()
    End Sub

#End Region

#Region " DOCUMENTS - maybe doesn't go together with other conversions, but shares functions with train using dictionary for Instruments "
    ''' <summary>
    ''' conversion of documents
    ''' </summary>
    Public Sub ConvertDocuments(conSrc As Object, sqlDestConnection As SqlConnection)

        Dim dataTable As New DataTable
        Dim sqlDestCommand As New SqlCommand

        Dim odbcSrcCommand
        Dim odbcSrcCountCommand
        Dim odbcDataAdapter
        Dim conversionLogs As New List(Of ConversionLog)


        Dim strSQL = String.Empty
        Dim table = String.Empty
        Dim cnt = 0

        odbcSrcCommand = New OdbcCommand
        odbcSrcCountCommand = New OdbcCommand
        odbcDataAdapter = New OdbcDataAdapter

        '/* Connections */
        odbcSrcCommand.Connection = conSrc
        odbcSrcCountCommand.Connection = conSrc

        sqlDestCommand.Connection = sqlDestConnection
        Dim instrumentsMappingDictionary As Dictionary(Of String, String) = Nothing


        table = documentsTable

        ' Documents are read in filing-date order, with RECNUM breaking ties, so each later row is
        ' processed after the earlier ones.
        strSQL = "SELECT * FROM " & table & " ORDER BY FILEDATE,RECNUM"
        odbcSrcCommand.CommandText = strSQL

        ' On a network-deployed install, or when the data-table option is off, the count comes
        ' from a COUNT(*) query. Otherwise the whole table is loaded just to count it.
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed Or frmMain.chkDataTable.Checked = False Then
            odbcSrcCountCommand.CommandText = "SELECT COUNT(*) FROM " & table
            ' Appending "" lets Val treat a null count as 0.
            cnt = Val(odbcSrcCountCommand.ExecuteScalar() & "")
        Else
            odbcDataAdapter.SelectCommand = odbcSrcCommand
            ' A CommandTimeout of 0 lets the full table load wait without a time limit.
            odbcDataAdapter.SelectCommand.CommandTimeout = 0
            odbcDataAdapter.Fill(dataTable)
            cnt = dataTable.Rows.Count
        End If

        Dim st As New Status(cnt)


        '/* Copy data from source to destination */
        Dim odbcDataReader As OdbcDataReader
        odbcDataReader = odbcSrcCommand.executeReader
        Try
            While odbcDataReader.Read And Not (frmMain.CheckBoxCancel.Checked)
                st.incrementCount()
                ' The same destination command, log list and mapping dictionary are handed to
                ' every row, so whatever ProcessDocumentRecords leaves in them carries over to the
                ' next row.
                ProcessDocumentRecords(odbcDataReader, sqlDestConnection, sqlDestCommand, st, conversionLogs, instrumentsMappingDictionary)
            End While
        Finally
            odbcDataReader.Close()

            ' The Finally block closes the reader and disposes the commands even if a row throws.
            sqlDestCommand.Dispose()
            odbcSrcCommand.Dispose()
            odbcSrcCountCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds an OldCode-to-NewCode lookup from the source. It overwrites the caller's command text
    ''' and the adapter's SelectCommand, so the caller must not rely on either afterwards.
    ''' </summary>
    Public Function loadInstrumentsMappingFile(odbcSrcCommand As OdbcCommand, odbcDataAdapter As OdbcDataAdapter) As Dictionary(Of String, String)
        Dim instrumentsMappingDictionary = New Dictionary(Of String, String)
        Dim dataTable = New DataTable
        Dim strSQL = "SELECT OldCode, NewCode FROM " & instrumentsMappingTable & " where OldCode IS NOT NULL"
        odbcSrcCommand.CommandText = strSQL
        odbcDataAdapter.SelectCommand = odbcSrcCommand
        odbcDataAdapter.Fill(dataTable)

        Dim odbcDataReader = odbcSrcCommand.ExecuteReader
        Dim count = 0
        While odbcDataReader.Read
            count = count + 1
            Dim key = ""
            Dim val = ""
            ' The WHERE clause excludes null OldCode. Appending "" turns a null NewCode into an
            ' empty string.
            key = odbcDataReader.Item("OldCode")
            val = odbcDataReader.Item("NewCode") & ""
            ' A repeated OldCode takes the NewCode of its last row.
            instrumentsMappingDictionary(key) = val
        End While

        odbcDataReader.Close()
        Return instrumentsMappingDictionary
    End Function



#End Region


#End Region


#Region "Titles Conversion"

#End Region

End Module
