' Converts lookup data (instruments, subdivisions, title body types, title brands and title makes)
' from a source database into SQL Server tables. Subdivisions, body types and makes each have a
' Convert routine that selects the whole source table, fills a DataTable only to count rows for
' the Status tracker, then runs the same command again as a reader and passes each row to a
' Process routine until rows run out or the cancel checkbox is ticked. Process routines read
' fields through GlobalMethods.GetDataField, skip records the destination (or a shared in-memory
' list) already holds, and write new ones through validators and storage classes or through
' SqlCommands. Problems become ConversionLog entries, stored in a batch per row or written at once
' by GlobalMethods.WriteConversionLog. Option Compare Text makes the = and <> string tests here
' case-insensitive, while String.Contains and List.Contains still compare ordinally.
Option Compare Text

Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain

Partial Module modMain
    'Variables for use in Query strings, as they are not guaranteed to always be the same

    'Body Types

    'Title Makes

    'Instruments

    'Subdivisions and Cities

#Region "Instruments"
    ''' <summary>
    ''' Handles one source instrument row; the shared instrumentCodeList and instrumentNameList
    ''' persist between calls, so each code is converted once and later rows see names already
    ''' taken.
    ''' </summary>
    Private Sub ProcessInstruments(dataReader As Object, sqlDestConnection As SqlConnection, status As Status)
        Dim conversionLogs As New List(Of ConversionLog)
        Dim instrumentCode As String = GlobalMethods.GetDataField(dataReader, instrumentCodeField)
        Dim instrumentName As String = GlobalMethods.GetDataField(dataReader, instrumentNameField)

        ' Both operands of And are evaluated, so the list lookup runs even for an empty code; a
        ' row passes only with a non-empty code not yet in instrumentCodeList.
        If (Not String.IsNullOrEmpty(instrumentCode) And Not instrumentCodeList.Contains(instrumentCode)) Then
            status.UpdateStatus("Converting Instruments: " & instrumentName)
            Try
                If String.IsNullOrEmpty(instrumentName) Then
                    ' An empty name becomes the code in parentheses, e.g. code "WD" gives "(WD)",
                    ' so every instrument gets a non-empty name.
                    instrumentName = "(" & instrumentCode & ")"
                End If
                ' Keeps names unique by appending the code: a second "Deed" with code "QCD"
                ' becomes "Deed-QCD".
                If instrumentNameList.Contains(instrumentName) Then
                    instrumentName = instrumentName & "-" & instrumentCode
                End If

                ' Under Option Compare Text this matches "CLARIF INTERESTS" in any letter case;
                ' such rows are neither stored nor added to instrumentCodeList, so each repeat of
                ' that code reaches this test again and is skipped again.
                If instrumentCode <> "CLARIF INTERESTS" Then
                    CreateNewInstruments(instrumentName, instrumentCode, status)

                    ' DocInstrument Insert
                    Dim instrumentID = GlobalMethods.GetNewRecordID(sqlDestConnection, "Instruments")
                    ' The record ID was read after CreateNewInstruments attempted the store; a
                    ' failed store is only logged there, so this department link is still written.
                    Dim query = New SqlCommand
                    query.Connection = sqlDestConnection
                    Dim departmentID As Integer = 1
                    ' Department 1 is the default. A code containing " UCC" (case-sensitive,
                    ' leading space required) such as "STATE UCC" gets 3, and "UCC FS", which
                    ' lacks the leading space, is matched separately by the case-insensitive =
                    ' test. Plain "UCC" stays 1.
                    If (instrumentCode.Contains(" UCC") Or instrumentCode = "UCC FS") Then departmentID = 3 ' commercial UCC changes feebook
                    Dim commandText = "INSERT INTO DeptInstruments (DeptID, InstrumentId) " & _
                                      "VALUES (" & departmentID & "," & instrumentID & ")"
                    query.CommandText = commandText
                    query.ExecuteNonQuery()
                End If
            Catch ex As Exception
                ' Any exception from building the name, storing, fetching the ID or inserting the
                ' link is logged with the code and name, and the row is abandoned while the caller
                ' moves on to the next.
                GlobalMethods.WriteConversionLog(0, String.Empty, instrumentCode, instrumentName, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), "Exception occurred writing Docinstrument",
                                                 GlobalMethods.ConversionSections.Instruments.ToString(), GlobalMethods.EventType.Exception.ToString())
            End Try
        End If
        If conversionLogs.Any() Then
            ConversionLogProvider.StoreConversionLogs(conversionLogs)
        End If
    End Sub

    ''' <summary>
    ''' The validator builds the Instrument from name and code, appending any adjustments it makes
    ''' to conversionLog, and those entries are stored after the insert.
    ''' </summary>
    Private Sub CreateNewInstruments(instrumentName As String, instrumentCode As String, status As Status)
        Dim conversionLog = New List(Of ConversionLog)

        Dim instrumentsValidator = New InstrumentsValidator
        instrumentsValidator.setInstrumentName(instrumentName, conversionLog)

        status.UpdateStatus("Converting Instruments: " & instrumentName)
        instrumentsValidator.setCode(instrumentCode, instrumentName, conversionLog)

        Dim instrument = instrumentsValidator.Validate()
        InsertInstrument(instrument)

        ' The code and name are recorded even when InsertInstrument logged a failure, because that
        ' method does not rethrow, so the same code is not retried later in the run.
        instrumentCodeList.Add(instrumentCode)
        instrumentNameList.Add(instrumentName)

        If (conversionLog.Any()) Then
            ConversionLogProvider.StoreConversionLogs(conversionLog)
        End If
    End Sub

    ''' <summary>
    ''' Failures are logged rather than thrown, which lets the conversion continue past a bad
    ''' instrument.
    ''' </summary>
    Public Sub InsertInstrument(instrument As Instrument)

        Try
            Instruments.StoreInstrument(instrument)
        Catch ex As Exception
            GlobalMethods.WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty),
                "Exception occurred writing instrument", GlobalMethods.ConversionSections.Instruments.ToString(), GlobalMethods.EventType.Exception.ToString())
        End Try

    End Sub

#End Region

#Region "Subdivisions"
    ''' <summary>
    ''' The radDb option picks OleDb; otherwise ODBC is used. Both are held as Object and late
    ''' bound, so the same statements work with either provider.
    ''' </summary>
    Public Sub ConvertSubdivisions(conSrc As Object, sqlDestConnection As SqlConnection)
        Dim recordTotal As Integer
        Dim table = New DataTable
        Dim command As Object
        Dim adapter As Object
        Dim tableName As String = String.Empty
        Dim commandText As String = String.Empty

        'If radDb is checked. Would be unchecked for SQL Server
        If frmMain.radDb.Checked Then
            command = New OleDbCommand
            adapter = New OleDbDataAdapter
        Else
            command = New OdbcCommand
            adapter = New OdbcDataAdapter
        End If

        tableName = subdivisionsTable

        ' conSrc must already be an open connection of the provider chosen above, since it is
        ' assigned to that provider's command.
        command.Connection = conSrc

        commandText = "SELECT * FROM " & tableName

        'execute SQL statement
        command.CommandText = commandText

        'create new ODBCDataAdapter based on command object
        adapter.SelectCommand = command

        'fill table/dataset with records from mdf
        adapter.Fill(table)
        ' The table is filled only to get the row count for Status; the rows themselves are read
        ' again through the reader below, so the source is queried twice.
        recordTotal = table.Rows.Count()

        Dim status = New Status(recordTotal)

        'DataReader (SQL Server equivalent: Recordset) is used to loop through returned 
        'rows in resultset.
        Dim subdivDataReader As Object = command.executeReader
        ' The loop stops on the first row after the cancel checkbox is ticked; rows already
        ' written stay in the destination.
        Do While subdivDataReader.Read() And Not frmMain.CheckBoxCancel.Checked
            status.incrementCount()
            ProcessSubdivisions(subdivDataReader, sqlDestConnection, status)
        Loop
        subdivDataReader.Close()
        command.Dispose()
    End Sub

    ''' <summary>
    ''' A subdivision is added only when no destination row has the same name, so reruns and
    ''' repeated source names add nothing.
    ''' </summary>
    Public Sub ProcessSubdivisions(dr As Object, sqlDestConnection As SqlConnection, status As Status)
        Dim conversionLogs As New List(Of ConversionLog)
        Dim conversionLogTemplate = New ConversionLog() With {.DocNumber = String.Empty, .ConversionSection = GlobalMethods.ConversionSections.Subdivisions.ToString()}
        Dim subdivision As Subdivision
        Dim subdivisionValidator = New SubdivisionsValidator
        Dim cityName As String = GlobalMethods.GetDataField(dr, cityNameField)
        ' cityID stays 0, so setCityID receives 0 for every subdivision converted here.
        Dim cityID As Integer = 0
        Dim subdivNotes As String = GlobalMethods.GetDataField(dr, subdivDescField)
        Dim subdivName As String = GlobalMethods.GetDataField(dr, subdivNameField)

        status.UpdateStatus("Converting Subdivisions: " & subdivName)

        'If SubdivID doesn't exist with name in [TitleSubdivisions].[Name] insert...
        Dim subdivID = GlobalMethods.GetSubIDByName(sqlDestConnection, subdivName)

        ' GetSubIDByName returning 0 means no match; an empty name is skipped even then.
        If (subdivID = 0) And Not String.IsNullOrEmpty(subdivName) Then
            subdivisionValidator.setSubdivisionName(subdivName, True, conversionLogs, conversionLogTemplate)
            subdivisionValidator.setSubdivisionNotes(subdivNotes)
            subdivisionValidator.setCityID(cityID)
            subdivision = subdivisionValidator.Validate()
            InsertSubdivision(subdivision)
        End If

        If conversionLogs.Any() Then
            ConversionLogProvider.StoreConversionLogs(conversionLogs)
        End If
    End Sub

    ''' <summary>
    ''' Store failures are logged, not rethrown, so one bad subdivision does not stop the loop in
    ''' ConvertSubdivisions.
    ''' </summary>
    Public Sub InsertSubdivision(subdivision As Subdivision)
        Try
            Subdivisions.StoreSubdivision(subdivision)
        Catch ex As Exception
            GlobalMethods.WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty),
                                             "Exception occurred writing subdivision", GlobalMethods.ConversionSections.Subdivisions.ToString(), GlobalMethods.EventType.Exception.ToString())
        End Try
    End Sub

#End Region

#Region "City"
    ''' <summary>
    ''' Same log-and-continue handling as the other Insert routines, filed under the Cities section.
    ''' </summary>
    Public Sub InsertCity(city As City)

        Try
            Cities.StoreCity(city)
        Catch ex As Exception
            GlobalMethods.WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty),
                                             "Exception occurred writing city", GlobalMethods.ConversionSections.Cities.ToString(), GlobalMethods.EventType.Exception.ToString())
        End Try

    End Sub
#End Region

#Region "TitleBodyTypes"
    ''' <summary>
    ''' Always uses ODBC, regardless of the radDb option that ConvertSubdivisions checks.
    ''' </summary>
    Public Sub ConvertTitleBodyTypes(conSrc As Object, sqlDestConnection As SqlConnection)
        Dim recordTotal As Integer
        Dim table = New DataTable
        Dim command As Object
        Dim adapter As Object
        Dim tableName As String = String.Empty
        Dim commandText As String = String.Empty

        command = New OdbcCommand
        adapter = New OdbcDataAdapter

        tableName = titleBodyTable

        command.Connection = conSrc
        ' Ordering by description means that when several source rows share a code, the one whose
        ' description sorts first is the one stored, because later duplicates fail the count check
        ' in ProcessTitleBody.
        commandText = "SELECT * FROM " & tableName & " ORDER BY BodyDesc "
        'execute SQL statement
        command.CommandText = commandText
        'create new ODBCDataAdapter based on command object
        adapter.SelectCommand = command
        'fill table/dataset with records from mdf
        adapter.Fill(table)
        recordTotal = table.Rows.Count()
        'initialize status form for called module to use
        Dim status = New Status(recordTotal)
        'DataReader (SQL Server equivalent: Recordset) is used to loop through returned 
        'rows in resultset.
        Dim titleBodyDataReader As OdbcDataReader = command.executeReader
        ' The Finally closes the reader and disposes the command even if ProcessTitleBody throws
        ' partway through.
        Try
            Do While titleBodyDataReader.Read() And Not frmMain.CheckBoxCancel.Checked
                'call next method with individual row passed in
                status.incrementCount()
                ProcessTitleBody(titleBodyDataReader, sqlDestConnection, status)
            Loop
        Finally
            titleBodyDataReader.Close()
            command.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Truncates code and description to the destination limits, logging each cut with original and
    ''' new values, then inserts the row only if its code is new.
    ''' </summary>
    Public Sub ProcessTitleBody(dr As Object, sqlDestConnection As SqlConnection, status As Status)

        Dim conversionLogs As New List(Of ConversionLog)
        Dim conversionLogTemplate = New ConversionLog() With {.DocNumber = String.Empty, .ConversionSection = GlobalMethods.ConversionSections.TitleLookups.ToString()}

        Dim bodyCode As String = GlobalMethods.GetDataField(dr, bodyCodeField)
        Dim bodyDescription As String = GlobalMethods.GetDataField(dr, bodyDescField)

        status.UpdateStatus("Converting Title Body Types: " & bodyDescription)

        Dim query As New SqlCommand
        query.Connection = sqlDestConnection

        ' Codes over 6 characters keep their first 6, e.g. "MOTORCYCLE" becomes "MOTORC"; two long
        ' codes sharing those 6 characters then collide, and only the first is inserted.
        If (bodyCode.Length > 6) Then
            conversionLogs.Add(New ConversionLog() With {
                    .DocNumber = String.Empty,
                    .ConversionSection = conversionLogTemplate.ConversionSection,
                    .Type = ConversionLog.LogType.Information,
                    .Comment = "Truncating Title Body Type Code",
                    .Exception = "Body Type Code value is longer than 6 characters, truncating this value",
                    .OriginalValue = bodyCode,
                    .NewValue = bodyCode.Substring(0, 6)
                })
            bodyCode = bodyCode.Substring(0, 6)
        End If

        ' Descriptions keep their first 30 characters; the log entry records the full text.
        If (bodyDescription.Length > 30) Then
            conversionLogs.Add(New ConversionLog() With {
                               .DocNumber = String.Empty,
                               .ConversionSection = conversionLogTemplate.ConversionSection,
                               .Type = ConversionLog.LogType.Information,
                               .Comment = "Truncating Title Body Type Desc",
                               .Exception = "Body Type Desc value is longer than 30 characters, truncating this value",
                               .OriginalValue = bodyDescription,
                               .NewValue = bodyDescription.Substring(0, 30)
                               })
            bodyDescription = bodyDescription.Substring(0, 30)
        End If

        ' A body type whose code is already there is not added again, so a rerun adds no
        ' duplicates; a new one is marked active with VIN check off.
        Dim commandText = "INSERT INTO TitleBodyTypes (Code, Name, Active, UseVinCheck) VALUES (@Code, @Name, 1, 0)"

        query.CommandText = commandText
        query.Parameters.AddWithValue("@Code", bodyCode)
        query.Parameters.AddWithValue("@Name", bodyDescription)
        ' The existence check uses the truncated code, the same value that would be inserted.
        If GlobalMethods.ScalarInteger(sqlDestConnection, "SELECT COUNT(*) FROM TitleBodyTypes WHERE Code = @Code", "@Code", bodyCode) = 0 Then query.ExecuteNonQuery()

        If conversionLogs.Any() Then
            ConversionLogProvider.StoreConversionLogs(conversionLogs)
        End If
    End Sub

#End Region

#Region "Title Brands"
    ''' <summary>
    ''' Seeds seven fixed brands whose alpha and name are the same letter and whose codes run 0 to
    ''' 6; conSrc is not read.
    ''' </summary>
    Public Sub ConvertTitleBrandTypes(conSrc As Object, sqlDestConnection As SqlConnection)
        'There are only 7 unique brands in the source data, so ignoring conversion of these.
        InsertTitleBrand(sqlDestConnection, "*", 0, "*")
        InsertTitleBrand(sqlDestConnection, "D", 1, "D")
        InsertTitleBrand(sqlDestConnection, "F", 2, "F")
        InsertTitleBrand(sqlDestConnection, "N", 3, "N")
        InsertTitleBrand(sqlDestConnection, "R", 4, "R")
        InsertTitleBrand(sqlDestConnection, "S", 5, "S")
        InsertTitleBrand(sqlDestConnection, "X", 6, "X")
    End Sub

    Public Sub InsertTitleBrand(sqlDestConnection As SqlConnection, alpha As String, code As Integer, name As String)
        Dim query As New SqlCommand
        query.Connection = sqlDestConnection

        Dim commandText = "INSERT INTO TitleBrands (Alpha, Name, Code, Active) VALUES (@Alpha, @Name, @Code, 1)"
        query.CommandText = commandText
        ' If() turns a Nothing argument into an empty string so each parameter always carries a
        ' value.
        query.Parameters.AddWithValue("@Alpha", If(alpha, String.Empty))
        query.Parameters.AddWithValue("@Name", If(name, String.Empty))
        query.Parameters.AddWithValue("@Code", code)
        ' A brand whose code is already there is not added again, so a rerun adds no duplicates.
        If GlobalMethods.ScalarInteger(sqlDestConnection, "SELECT COUNT(*) FROM TitleBrands WHERE Code = @Code", "@Code", code) = 0 Then query.ExecuteNonQuery()
    End Sub
#End Region

#Region "Title Makes"
    ''' <summary>
    ''' Always uses ODBC, like ConvertTitleBodyTypes, and processes makes in VMMAK order.
    ''' </summary>
    Public Sub ConvertTitleMakes(conSrc As Object, sqlDestConnection As SqlConnection)
        Dim recordTotal As Integer
        Dim table = New DataTable
        Dim command As Object
        Dim adapter As Object
        Dim tableName As String = String.Empty
        Dim commandText As String = String.Empty

        command = New OdbcCommand
        adapter = New OdbcDataAdapter

        tableName = titleMakeTable

        command.Connection = conSrc
        commandText = "SELECT * FROM " & tableName & " ORDER BY VMMAK "
        'execute SQL statement
        command.CommandText = commandText
        'create new ODBCDataAdapter based on command object
        adapter.SelectCommand = command
        'fill table/dataset with records from mdf
        adapter.Fill(table)
        recordTotal = table.Rows.Count()
        'initialize status form for called module to use
        Dim status = New Status(recordTotal)
        'DataReader (SQL Server equivalent: Recordset) is used to loop through returned 
        'rows in resultset.
        Dim titleMakesDataReader As OdbcDataReader = command.executeReader
        Do While titleMakesDataReader.Read() And Not frmMain.CheckBoxCancel.Checked
            'call next method with individual row passed in
            status.incrementCount()
            ProcessTitleMakes(titleMakesDataReader, sqlDestConnection, status)
        Loop
        titleMakesDataReader.Close()
        command.Dispose()
    End Sub


    ''' <summary>
    ''' Inserts a make only if its code is not already in TitleMakes, combining the two description
    ''' fields into one name.
    ''' </summary>
    Public Sub ProcessTitleMakes(dr As Object, sqlDestConnection As SqlConnection, status As Status)
        Dim conversionLogs As New List(Of ConversionLog)
        Dim conversionLogTemplate = New ConversionLog() With {.DocNumber = String.Empty, .ConversionSection = GlobalMethods.ConversionSections.TitleLookups.ToString()}
        Dim titleMakeCode As String = GlobalMethods.GetDataField(dr, vehicleMakeField)

        status.UpdateStatus("Converting Title Makes: " & titleMakeCode)

        Dim query = New SqlCommand
        query.Connection = sqlDestConnection

        'check for vmmak code if exists first
        Dim countText As String = "SELECT count(*) FROM TitleMakes WHERE Code = @Code"
        ' The count uses the code as read, before the 6-character truncation below, so a longer
        ' code is compared in full: "CHEVROLET" is checked as-is, then inserted as "CHEVRO".
        query.CommandText = countText
        query.Parameters.AddWithValue("@Code", If(titleMakeCode, String.Empty))
        ' Appending "" turns a null or DBNull result into "", which Val reads as 0, so an empty
        ' result counts as no existing make.
        Dim makeCount As Integer = Val(query.ExecuteScalar & "")

        If makeCount = 0 Then
            Dim titleMakeDescription1 As String = GlobalMethods.GetDataField(dr, vehicleMakeDesc1Field)
            Dim titleMakeDescription2 As String = GlobalMethods.GetDataField(dr, vehicleMakeDesc2Field)
            Dim titleMakeDescription As String = String.Empty

            If (titleMakeCode.Length > 6) Then
                conversionLogs.Add(New ConversionLog() With {
                    .DocNumber = String.Empty,
                    .ConversionSection = conversionLogTemplate.ConversionSection,
                    .Type = ConversionLog.LogType.Information,
                    .Comment = "Truncating Title Make Code",
                    .Exception = "Make Code value is longer than 6 characters, truncating this value",
                    .OriginalValue = titleMakeCode,
                    .NewValue = titleMakeCode.Substring(0, 6)
                })
                titleMakeCode = titleMakeCode.Substring(0, 6)
            End If

            ' Two descriptions are joined with a comma, e.g. "FORD" and "MOTOR CO" give
            ' "FORD,MOTOR CO"; with an empty second part only the first is used.
            If Not String.IsNullOrEmpty(titleMakeDescription2) Then
                titleMakeDescription = titleMakeDescription1 & "," & titleMakeDescription2
            Else
                titleMakeDescription = titleMakeDescription1
            End If

            ' The 30-character limit applies after joining, so a long second description can be
            ' cut off entirely.
            If (titleMakeDescription.Length > 30) Then
                conversionLogs.Add(New ConversionLog() With {
                                       .DocNumber = String.Empty,
                                       .ConversionSection = conversionLogTemplate.ConversionSection,
                                       .Type = ConversionLog.LogType.Information,
                                       .Comment = "Truncating Title Make Desc",
                                       .Exception = "Make Desc value is longer than 30 characters, truncating this value",
                                       .OriginalValue = titleMakeDescription,
                                       .NewValue = titleMakeDescription.Substring(0, 30)
                                       })
                titleMakeDescription = titleMakeDescription.Substring(0, 30)
            End If

            Dim commandText = "INSERT INTO TitleMakes (Code, Name, Active) VALUES (@Code, @Name, 1)"
            query.CommandText = commandText
            ' Clearing removes the @Code parameter added for the count, which held the untruncated
            ' code, before the insert's own parameters are added.
            query.Parameters.Clear()
            query.Parameters.AddWithValue("@Code", titleMakeCode)
            query.Parameters.AddWithValue("@Name", titleMakeDescription)
            query.ExecuteNonQuery()
        End If

        If conversionLogs.Any() Then
            ConversionLogProvider.StoreConversionLogs(conversionLogs)
        End If
    End Sub

#End Region

End Module
