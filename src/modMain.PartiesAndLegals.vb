' Copies party (grantor and grantee) rows and legal-description rows from a source database,
' reached through OLE DB or ODBC, into the destination SQL Server tables, one source row at a
' time. ConvertParties and ConvertLegals each pass a per-row handler to ConvertSourceRows, which
' owns the reader loop, the Status progress counter and the Cancel check. Each handler looks up
' the destination DocID from the row's document number and stores nothing for that row unless the
' ID is above zero. Messages are gathered in a per-row ConversionLog list and stored after the
' handler's Try block, and an exception inside a handler is caught and logged for that row only.
' Option Compare Text makes the = string tests here case-insensitive, while String methods such as
' Contains, Replace, StartsWith and Equals keep their own case-sensitive rules.
Option Compare Text

Imports System.Data.SqlClient
Imports AllaNia.LegalsReview
Imports ConversionStorage
Imports ConversionStorage.Domain.Factories

Partial Module modMain

#Region "PARTIES"
    ''' <summary>
    ''' Reads every row of a section's source table and hands it to rowStep, the way
    ''' ConvertRelatedDocs does: the command objects follow the provider radio (OLE DB or ODBC),
    ''' the status total comes from COUNT(*) or a filled data table (chkDataTable; always COUNT(*)
    ''' when network deployed), and the loop stops once the Cancel box is ticked. Both
    ''' connections stay open for the caller.
    ''' </summary>
    Public Sub ConvertSourceRows(conSrc As Object, tableName As String, rowStep As Action(Of Object, Status))
        ' Only filled on the data-table counting path, and then only so that its row count can be
        ' read.
        Dim dt As New DataTable
        ' Declared as Object so that one late-bound code path drives either provider's command,
        ' adapter and reader.
        Dim sourceCommand As Object
        Dim countCommand As Object
        Dim dataAdapter As Object
        Dim totalRecords As Integer = 0

        ' conSrc must match the chosen provider, because an OLE DB command cannot take an ODBC
        ' connection, or the reverse.
        If frmMain.radDb.Checked Then
            sourceCommand = New OleDb.OleDbCommand
            countCommand = New OleDb.OleDbCommand
            dataAdapter = New OleDb.OleDbDataAdapter
        Else
            sourceCommand = New Odbc.OdbcCommand
            countCommand = New Odbc.OdbcCommand
            dataAdapter = New Odbc.OdbcDataAdapter
        End If

        sourceCommand.Connection = conSrc
        countCommand.Connection = conSrc
        ' The table name is joined into the SQL unquoted, so the setting must already be a valid
        ' table reference for the source's dialect.
        sourceCommand.CommandText = "SELECT * FROM " & tableName

        ' Example: with the box unticked and 1,200 source rows, COUNT(*) gives 1200. With the box
        ' ticked, Fill loads all 1,200 rows and Rows.Count gives the same total.
        If (System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed) Or Not frmMain.chkDataTable.Checked Then
            countCommand.CommandText = "SELECT COUNT(*) FROM " & tableName
            ' Appending "" turns a Nothing result into an empty string, and Val then yields 0
            ' rather than failing.
            totalRecords = Val(countCommand.ExecuteScalar & "")
        Else
            dataAdapter.SelectCommand = sourceCommand
            ' A timeout of 0 lets the fill wait without limit. Because it is set on sourceCommand,
            ' it also applies to the ExecuteReader call below.
            dataAdapter.SelectCommand.CommandTimeout = 0
            dataAdapter.Fill(dt)
            totalRecords = dt.Rows.Count
        End If
        ' Built before the loop so that progress has its total from the first row on.
        Dim status As New Status(totalRecords)

        ' On the data-table path this runs the same SELECT a second time, and the rows already in
        ' dt are not used.
        Dim dataReader As Object = sourceCommand.ExecuteReader()
        ' The Cancel box is read after each Read, so ticking it stops the loop before the handler
        ' sees the row that was just read.
        While dataReader.Read And Not frmMain.CheckBoxCancel.Checked
            ' Counting before rowStep means the handler sees the 1-based position of the row it is
            ' given.
            status.incrementCount()
            rowStep(dataReader, status)
        End While
        dataReader.Close()

        sourceCommand.Dispose()
        countCommand.Dispose()
    End Sub

    ''' <summary>
    ''' Converts the grantors table and then the grantees table (a table setting left empty is
    ''' skipped). An empty name field setting falls back to sPartyNameField, an empty type to
    ''' "Grantor" or "Grantee".
    ''' </summary>
    Public Sub ConvertParties(conSrc As Object, sqlDestConnection As SqlConnection)
        ' Example: with sGrantorNameField empty and sPartyNameField "NAME", grantor names are read
        ' from the NAME column.
        Dim grantorName As String = If(String.IsNullOrEmpty(sGrantorNameField), sPartyNameField, sGrantorNameField)
        Dim granteeName As String = If(String.IsNullOrEmpty(sGranteeNameField), sPartyNameField, sGranteeNameField)
        ' The resolved type is stored in PartyType and is also what the default sort counts
        ' against.
        Dim grantorType As String = If(String.IsNullOrEmpty(sGrantorType), "Grantor", sGrantorType)
        Dim granteeType As String = If(String.IsNullOrEmpty(sGranteeType), "Grantee", sGranteeType)

        ' Grantors are fully converted before grantees, and each table gets its own Status and its
        ' own count.
        If Not String.IsNullOrEmpty(grantorsTable) Then
            ' The lambda fits the handler to ConvertSourceRows' two-argument step by capturing the
            ' destination connection and the resolved name field and party type.
            ConvertSourceRows(conSrc, grantorsTable, Sub(row, status) ProcessPartyRecords(row, sqlDestConnection, status, grantorName, grantorType))
        End If
        If Not String.IsNullOrEmpty(granteesTable) Then
            ConvertSourceRows(conSrc, granteesTable, Sub(row, status) ProcessPartyRecords(row, sqlDestConnection, status, granteeName, granteeType))
        End If
    End Sub

    ''' <summary>
    ''' Stores one source row's name as a party of the document with its number. Empty names are
    ''' skipped; a number with no document, a cut name and any failure are logged, and the run goes
    ''' on. Sort comes from sPartySortField when set, else it is the next number among the
    ''' document's parties of this type.
    ''' </summary>
    Sub ProcessPartyRecords(dataReader As Object, sqlDestConnection As SqlConnection, status As Status, nameField As String, partyType As String)
        Dim docID As Integer = 0
        Dim docNumber As String = String.Empty
        Dim name As String = String.Empty
        Dim conversionLogs As New List(Of Domain.ConversionLog)
        ' Passed to Truncate and GetDataFieldAsInteger so the entries they add carry this row's
        ' section, doc number and DocID.
        Dim exceptionLog As New Domain.ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString}

        Try
            docNumber = GlobalMethods.GetDataField(dataReader, sPartyDocKeyField)
            ' Trimming makes a whitespace-only name count as empty, so such rows store no party
            ' and write no log.
            name = GlobalMethods.GetDataField(dataReader, nameField).Trim()
            status.UpdateStatus("Converting parties for doc# " & docNumber, False)
            exceptionLog.DocNumber = docNumber

            If Not String.IsNullOrEmpty(name) Then
                docID = GlobalMethods.GetDocID(sqlDestConnection, docNumber)
                exceptionLog.DocID = docID

                If docID > 0 Then
                    ' Any entry describing a cut to 255 characters goes into conversionLogs and is
                    ' stored at the end of the method.
                    name = ConversionLogWriter.Truncate(name, 255, "Party Name", conversionLogs, exceptionLog)

                    Dim sort As Integer
                    ' IsNullOrWhiteSpace is used here, so a sort setting of blanks counts as
                    ' unset.
                    If Not String.IsNullOrWhiteSpace(sPartySortField) Then
                        sort = GlobalMethods.GetDataFieldAsInteger(dataReader, sPartySortField, conversionLogs, exceptionLog)
                    Else
                        ' Example: if DocID 42 already has two Grantor rows in Parties, COUNT(*)
                        ' returns 2 and this party gets sort 3. Because the count is per type,
                        ' grantors and grantees each number from 1.
                        sort = GlobalMethods.ScalarInteger(sqlDestConnection, "SELECT COUNT(*) FROM Parties WHERE DocID = @DocID AND PartyType = @PartyType", "@DocID", docID, "@PartyType", partyType) + 1
                    End If

                    ' Values are sent as parameters, so quotes or other characters in a name
                    ' cannot change the statement.
                    GlobalMethods.NonQuery(sqlDestConnection, "INSERT INTO Parties (DocID, PartyType, Name, Sort) VALUES (@DocID, @PartyType, @Name, @Sort)",
                                           "@DocID", docID, "@PartyType", partyType, "@Name", name, "@Sort", sort)
                Else
                    ' This entry is written straight away with DocID 0 instead of being added to
                    ' conversionLogs.
                    GlobalMethods.WriteConversionLog(0, docNumber, name, String.Empty, "No document found for doc# " & docNumber, String.Empty, "Unable to find document for " & partyType,
                                                     GlobalMethods.ConversionSections.Parties.ToString, GlobalMethods.EventType.Invalid_Entry.ToString)
                End If
            End If

        Catch ex As Exception
            ' docID is still 0 here if the failure came before or during the DocID lookup.
            GlobalMethods.WriteConversionLog(docID, docNumber, name, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty),
                                             "Exception occurred writing party record", GlobalMethods.ConversionSections.Parties.ToString, GlobalMethods.EventType.Exception.ToString)
        End Try

        ' Placed after the Try so that entries gathered before an exception are still stored.
        If conversionLogs.Any() Then
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(conversionLogs)
        End If
    End Sub

#End Region

#Region "LEGALS"
    ''' <summary>
    ''' Reads legalsTable and hands each row to ProcessLegalRecords.
    ''' </summary>
    Public Sub ConvertLegals(conSrc As Object, sqlDestConnection As SqlConnection)
        ' Unlike ConvertParties, this performs no empty-setting check, so legalsTable must name a
        ' table.
        ConvertSourceRows(conSrc, legalsTable, Sub(row, status) ProcessLegalRecords(row, sqlDestConnection, status))
    End Sub

    ''' <summary>
    ''' Splits one legal row into its parts: markers for tract, unit, building and SEE RECORD are
    ''' pulled out of the tract, lot, block and section fields, and lot, block and section lists and
    ''' numeric ranges are expanded. An unknown subdivision is created, then one legal is stored per
    ''' section × block × lot combination.
    ''' </summary>
    Sub ProcessLegalRecords(dataReader As Object, sqlDestConnection As SqlConnection, status As Status)

        Dim validDocID As Integer = 0
        Dim currentDocNumber As String = String.Empty
        Dim legal As Domain.Legal
        Dim exceptionLog As Domain.ConversionLog = New Domain.ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.Legals.ToString}
        Dim conversionLogs As New List(Of Domain.ConversionLog)
        Dim logWriter As New ConversionLogWriter(GlobalMethods.ConversionSections.Legals)


        Try

            currentDocNumber = GlobalMethods.GetDataField(dataReader, legalDocKeyField)
            status.UpdateStatus("Converting legals for doc# " & currentDocNumber, False)
            exceptionLog.DocNumber = currentDocNumber


            ' A DocID of zero or less skips the row without storing a legal or a log.
            validDocID = GlobalMethods.GetDocID(sqlDestConnection, currentDocNumber)
            exceptionLog.DocID = validDocID

            If validDocID > 0 Then

                ' Every field that matches SEE RECORD is blanked and its text is kept here, later
                ' going into the notes.
                Dim seeRecord As String = ""
                Dim bldg As String = ""
                Dim firstTract As String = GlobalMethods.GetDataField(dataReader, tract1Field)
                Dim secTract As String = GlobalMethods.GetDataField(dataReader, tract2Field)

                ' Because this is an = test under Option Compare Text, "see record" also matches,
                ' and the field's own casing is what goes into the notes.
                If secTract = "SEE RECORD" Then
                    seeRecord = secTract
                    secTract = ""
                End If

                Dim unit As String = ""

                ' Unit values go to unit (custom2) and tract values to firstTract (custom1). The
                ' UNIT test runs first, so "UNIT-4" gives unit "4" before the "U-" branch is
                ' tried.
                If firstTract.Contains("UNIT") Then
                    ' Removing "UNIT-" before the bare "UNIT" keeps the dash out of the result:
                    ' "UNIT-4" and "UNIT 4" both give "4".
                    unit = firstTract.Replace("UNIT-", "").Replace("UNIT", "").Trim()
                    firstTract = ""
                ElseIf firstTract.StartsWith("U-") Or firstTract.StartsWith("UN-") Then
                    ' Example: "U-5 TR-3" gives unit "5" and firstTract "3".
                    unit = firstTract.Substring(firstTract.IndexOf("-") + 1)
                    ' Example: "UN-5,TR 2" has no "TR-", so the Else branch gives tract "2" and
                    ' unit "5," which the Replace cleans to "5".
                    If unit.Contains("TR") Then
                        If unit.Contains("TR-") Then
                            secTract = unit.Substring(unit.IndexOf("TR-") + 3).Trim()
                            unit = unit.Substring(0, unit.IndexOf("TR-")).Replace(",", "").Trim
                        Else

                            secTract = unit.Substring(unit.IndexOf("TR") + 2).Trim()
                            unit = unit.Substring(0, unit.IndexOf("TR")).Replace(",", "").Trim
                        End If

                        ' The tract found inside the unit text replaces secTract, so the value
                        ' read from tract2 is discarded on this path.
                        firstTract = secTract
                        secTract = ""

                    End If
                ElseIf firstTract.StartsWith("TR-") And firstTract.Contains("UN-") Then
                    ' Example: "TR-3,UN-5" gives unit "5" and firstTract "3".
                    unit = firstTract.Substring(firstTract.IndexOf("UN-") + 3).Trim()
                    ' Substring(3) drops the leading "TR-". The next line cuts the text just
                    ' before "UN-" and removes commas.
                    firstTract = firstTract.Substring(3).Trim()
                    firstTract = firstTract.Substring(0, firstTract.IndexOf("UN-")).Replace(",", "").Trim()
                ElseIf firstTract.Contains("TR") Then
                    ' "TR." and "TR-" are removed before the bare "TR", so "TR. 7" gives "7"
                    ' rather than ". 7".
                    firstTract = firstTract.Replace("TR.", "").Replace("TR-", "").Replace("TR", "").Trim()
                End If

                ' secTract is not read after this step, so the second tract field only survives
                ' when no tract came from the first one.
                If String.IsNullOrEmpty(firstTract) And Not String.IsNullOrEmpty(secTract) Then
                    firstTract = secTract
                End If


                Dim lotText = GlobalMethods.GetDataField(dataReader, legalLotField)
                ' For a lot, BLDG goes to the building note and UNIT replaces the unit. TR becomes
                ' the tract only when none is set yet; otherwise the TR text remains in lotText
                ' and is split as lots.
                If lotText.Contains("BLDG") Then
                    bldg = lotText.Trim()
                    lotText = ""
                ElseIf lotText.Contains("UNIT") Then
                    unit = lotText.Replace("UNIT", "").Trim()
                    lotText = ""
                ElseIf lotText.Contains("TR") Then
                    If String.IsNullOrEmpty(firstTract) Then
                        firstTract = lotText.Replace("TR.", "").Replace("TR-", "").Replace("TR", "").Trim()
                        lotText = ""
                    End If
                End If

                ' "BLK" is stripped before the tests below. A UNIT found here replaces any unit
                ' set from the tract or lot fields.
                Dim blockText = GlobalMethods.GetDataField(dataReader, legalBlockField).Replace("BLK", "")

                If blockText.Contains("BLDG") Then
                    bldg = blockText.Trim()
                    blockText = ""
                ElseIf blockText.Contains("UNIT") Then
                    ' Unlike the lot field, dashes are also removed here, so a block of "UNIT-4"
                    ' gives unit "4".
                    unit = blockText.Replace("UNIT", "").Replace("-", "").Trim()
                    blockText = ""
                ElseIf blockText.Contains("TR") Then
                    If String.IsNullOrEmpty(firstTract) Then
                        firstTract = blockText.Replace("TR.", "").Replace("TR-", "").Replace("TR", "").Trim()
                        blockText = ""
                    End If
                End If

                Dim section As String = GlobalMethods.GetDataField(dataReader, legalSecField)
                ' The section field provides a tract only as a last resort, when the tract, lot
                ' and block fields gave none.
                If section.Contains("TR") Then
                    If String.IsNullOrEmpty(firstTract) Then
                        firstTract = section.Replace("TR.", "").Replace("TR-", "").Replace("TR", "").Trim()
                        section = ""
                    End If
                End If

                ' An upper bound of -1 gives an empty array. Each append below grows it by one.
                Dim lots(-1) As String

                ' The blanked lotText is still appended, so lots holds one empty entry and legals
                ' are written with an empty lot.
                If lotText = "SEE RECORD" Then
                    seeRecord = lotText
                    lotText = ""

                    'add lot1 to the lot array
                    ReDim Preserve lots(lots.Length)
                    lots(lots.Length - 1) = lotText
                Else
                    ' The separator is chosen in order: comma, then &, then space. Example: "1, 2
                    ' & 3" splits on the comma into "1" and "2 & 3".
                    If Not String.IsNullOrEmpty(lotText) And (lotText.Contains(",") Or lotText.Contains("&") Or lotText.Contains(" ")) Then
                        Dim tmpLotArray() As String

                        If lotText.Contains(",") Then
                            tmpLotArray = lotText.Split(",")
                        ElseIf lotText.Contains("&") Then
                            tmpLotArray = lotText.Split("&")
                        Else
                            tmpLotArray = lotText.Split(" ")
                        End If

                        ' Blank pieces are dropped. If every piece is blank, lots stays empty and
                        ' no legal is stored for this row.
                        For Each l In tmpLotArray
                            Dim myLot As String = l.Trim()
                            If Not String.IsNullOrEmpty(myLot) Then
                                ReDim Preserve lots(lots.Length)
                                lots(lots.Length - 1) = myLot
                            End If
                        Next
                    Else
                        ' A single lot, or an empty lot field, gives exactly one entry. Lots are
                        ' never expanded as ranges, unlike blocks and sections.
                        ReDim Preserve lots(lots.Length)
                        lots(lots.Length - 1) = lotText
                    End If
                End If

                If blockText.Contains("-P") Or blockText.Contains("PT") Or blockText.StartsWith("PTS") Then
                    ' Longer forms go first: "-PT OF" and "-PTS" before "-PT", " PTS OF" before
                    ' " PTS", so no " OF" or "S" is left behind.
                    blockText = blockText.Replace("-PT OF", "").Replace("-PTS", "").Replace("-PT", "").Replace("-P", "")
                    ' Example: "3-PT OF" loses "-PT OF" and becomes "3", and "PTS 4" becomes "4"
                    ' after the trim below.
                    blockText = blockText.Replace(" PTS OF", "").Replace(" PTS", "").Replace("PTS", "").Replace("PT", "")
                    blockText = blockText.Trim()
                End If

                Dim blocks(-1) As String

                ' Turning & into a comma makes "1 & 2" split on commas into "1" and "2".
                blockText = blockText.Replace("&", ",")
                If blockText = "SEE RECORD" Then
                    seeRecord = blockText
                    blockText = ""

                    'add section to section array
                    ReDim Preserve blocks(blocks.Length)
                    blocks(blocks.Length - 1) = blockText
                Else
                    ' "-" is part of the test so that a lone range like "2-4" reaches the loop.
                    ' With no comma or space, Split(" ") returns it as one piece.
                    If Not String.IsNullOrEmpty(blockText) And (blockText.Contains(",") Or blockText.Contains("-") Or blockText.Contains(" ")) Then
                        Dim tmpblockArray() As String

                        If blockText.Contains(",") Then
                            tmpblockArray = blockText.Split(",")
                        ElseIf blockText.Contains("&") Then
                            tmpblockArray = blockText.Split("&")
                        Else
                            tmpblockArray = blockText.Split(" ")
                        End If


                        For Each b In tmpblockArray
                            Dim myBlock As String = b.Trim()
                            If Not String.IsNullOrEmpty(myBlock) Then
                                If myBlock.Contains("-") Then
                                    ' Example: "2-4" becomes blocks 2, 3 and 4. A piece such as
                                    ' "A-C" or "2-4-6" is kept as written, and "5-3" adds nothing
                                    ' because the For loop runs zero times.
                                    Dim tmpBlocklot() As String = myBlock.Split("-")
                                    If tmpBlocklot.Length = 2 Then
                                        Dim sBlock As String = tmpBlocklot(0)
                                        Dim eBlock As String = tmpBlocklot(1)
                                        If IsNumeric(sBlock) And IsNumeric(eBlock) Then
                                            Dim sB As Integer = Integer.Parse(sBlock)
                                            Dim eB As Integer = Integer.Parse(eBlock)

                                            For i As Integer = sB To eB
                                                ReDim Preserve blocks(blocks.Length)
                                                blocks(blocks.Length - 1) = i.ToString
                                            Next
                                        Else
                                            ReDim Preserve blocks(blocks.Length)
                                            blocks(blocks.Length - 1) = myBlock
                                        End If
                                    Else
                                        ReDim Preserve blocks(blocks.Length)
                                        blocks(blocks.Length - 1) = myBlock
                                    End If

                                Else
                                    ReDim Preserve blocks(blocks.Length)
                                    blocks(blocks.Length - 1) = myBlock
                                End If
                            End If
                        Next

                    Else
                        'add section to section array
                        ReDim Preserve blocks(blocks.Length)
                        blocks(blocks.Length - 1) = blockText
                    End If
                End If


                ' Part markers are stripped from the section in the same order as for blocks.
                If section.Contains("-P") Or section.Contains("PT") Or section.StartsWith("PTS") Then
                    section = section.Replace("-PT OF", "").Replace("-PTS", "").Replace("-PT", "").Replace("-P", "")
                    section = section.Replace(" PTS OF", "").Replace(" PTS", "").Replace("PTS", "").Replace("PT", "")
                    section = section.Trim()
                End If

                Dim sections(-1) As String

                ' Example: "12M14" becomes "12,14" and "3=5" becomes "3-5". Each "--" is reduced
                ' to one dash in a single pass.
                section = section.Replace("M", ",").Replace("&", ",").Replace(".", ",").Replace("=", "-").Replace("--", "-")
                ' Equals is ordinal and case-sensitive, unlike the = tests used for tract, lot and
                ' block.
                If section.Equals("SEE RECORD") Then
                    seeRecord = section
                    section = ""

                    'add section to section array
                    ReDim Preserve sections(sections.Length)
                    sections(sections.Length - 1) = section
                Else
                    ' & has already become a comma, so only commas and spaces split the section.
                    ' "1-3" expands to 1, 2 and 3, as with blocks.
                    If Not String.IsNullOrEmpty(section) And (section.Contains(",") Or section.Contains("-") Or section.Contains(" ")) Then
                        Dim tmpSection() As String

                        If section.Contains(",") Then
                            tmpSection = section.Split(",")
                        Else
                            tmpSection = section.Split(" ")
                        End If

                        For Each s In tmpSection
                            Dim mySection As String = s.Trim()
                            If Not String.IsNullOrEmpty(mySection) Then
                                If mySection.Contains("-") Then
                                    Dim tmpSec() As String = mySection.Split("-")
                                    If tmpSec.Length = 2 Then
                                        Dim sSec As String = tmpSec(0)
                                        Dim eSec As String = tmpSec(1)
                                        If IsNumeric(sSec) And IsNumeric(eSec) Then
                                            Dim tmpValue1 As Integer = Integer.Parse(sSec)
                                            Dim tmpValue2 As Integer = Integer.Parse(eSec)

                                            For i As Integer = tmpValue1 To tmpValue2
                                                ReDim Preserve sections(sections.Length)
                                                sections(sections.Length - 1) = i.ToString
                                            Next
                                        Else
                                            ReDim Preserve sections(sections.Length)
                                            sections(sections.Length - 1) = mySection
                                        End If
                                    Else
                                        ReDim Preserve sections(sections.Length)
                                        sections(sections.Length - 1) = mySection
                                    End If

                                Else
                                    ReDim Preserve sections(sections.Length)
                                    sections(sections.Length - 1) = mySection
                                End If

                            End If
                        Next

                    Else
                        'add section to section array
                        ReDim Preserve sections(sections.Length)
                        sections(sections.Length - 1) = section
                    End If
                End If


                Dim subdivision As String = GlobalMethods.GetDataField(dataReader, legalSubdivisionField)
                ' Subdivision and township are matched with Equals, so only the exact upper-case
                ' text counts as SEE RECORD.
                If subdivision.Equals("SEE RECORD") Then
                    seeRecord = subdivision
                    subdivision = ""
                End If

                Dim twp As String = GlobalMethods.GetDataField(dataReader, legalTwpField)
                If twp.Equals("SEE RECORD") Then
                    seeRecord = twp
                    twp = ""
                End If

                ' One validator serves every combination below. Values set before the loop repeat
                ' in each legal, and only lot, block, section and sort change.
                Dim validator As New LegalsValidator
                validator.setDocID(validDocID)
                validator.setCityID(0)


                If Not String.IsNullOrEmpty(subdivision) Then
                    ' An ID of 0 means no subdivision by that name exists. It is created and then
                    ' looked up again, and if that second lookup still gives 0, no subdivision ID
                    ' is set.
                    Dim subID As Integer = GlobalMethods.GetSubIDByName(sqlDestConnection, subdivision)
                    If subID = 0 Then
                        'create them
                        Dim subValidator As New SubdivisionsValidator
                        subValidator.setSubdivisionName(subdivision, True, conversionLogs, exceptionLog)
                        subValidator.setCityID(0)
                        Dim mySub As Domain.Subdivision = subValidator.Validate()
                        InsertSubdivision(mySub)

                        subID = GlobalMethods.GetSubIDByName(sqlDestConnection, subdivision)
                        ' Records the new subdivision under this row's doc, with event type
                        ' Exception.
                        Dim log As New Domain.ConversionLog With {
                            .DocID = validDocID,
                            .DocNumber = currentDocNumber,
                            .OriginalValue = String.Empty,
                            .NewValue = subdivision,
                            .Exception = "",
                            .InnerException = String.Empty,
                            .Comment = "New Subidivsion Added",
                            .ConversionSection = GlobalMethods.ConversionSections.Legals.ToString,
                            .Type = GlobalMethods.EventType.Exception.ToString
                            }
                        conversionLogs.Add(log)

                    End If
                    If subID > 0 Then
                        validator.setSubdivisionID(subID)
                    End If
                End If

                validator.setTwp(twp, conversionLogs, exceptionLog)
                validator.setRange(GlobalMethods.GetDataField(dataReader, legalRgeField), conversionLogs, exceptionLog)
                validator.setCustom1(firstTract, conversionLogs, exceptionLog)
                validator.setCustom2(unit, conversionLogs, exceptionLog)
                validator.setCustom3(GlobalMethods.GetDataField(dataReader, legal3Field), conversionLogs, exceptionLog)
                ' setNotes is called for the building text, the SEE RECORD text and the notes
                ' field, in that order; how the three combine is up to LegalsValidator.
                validator.setNotes(bldg)
                validator.setNotes(seeRecord)
                validator.setNotes(GlobalMethods.GetDataField(dataReader, legalNotesField))
                validator.setPage(GlobalMethods.GetDataFieldAsInteger(dataReader, legalPageField, conversionLogs, exceptionLog))

                ' Example: sections {1, 2}, blocks {1, 2, 3} from "1-3" and lots {A, B} store 12
                ' legals. If any array is empty, nothing is stored.
                For Each s In sections
                    For Each b In blocks
                        For Each l In lots
                            validator.setLot(l, conversionLogs, exceptionLog)
                            validator.setBlock(b, conversionLogs, exceptionLog)
                            validator.setSection(s, conversionLogs, exceptionLog)

                            ' A sort taken from the field repeats on every combination of the row.
                            ' Otherwise getLegalSort is read again before each store, after the
                            ' previous combination's legal has been saved.
                            If Not String.IsNullOrWhiteSpace(legalSortOrderField) Then

                                validator.setLegalSort(GlobalMethods.GetDataFieldAsInteger(dataReader, legalSortOrderField, conversionLogs, exceptionLog))

                            Else

                                Dim legalSort As Integer = GlobalMethods.getLegalSort(sqlDestConnection, validDocID)
                                validator.setLegalSort(legalSort + 1)

                            End If

                            legal = validator.Validate

                            ' Each combination is stored as soon as it is built, so an exception
                            ' partway through keeps the legals already saved.
                            ConversionStorage.DataController.Legals.StoreLegal(legal)

                        Next
                    Next
                Next

            End If


        Catch ex As Exception
            ' Written directly rather than through conversionLogs, so it still appears when the
            ' list below is empty.
            ConversionLogWriter.LogException(validDocID, currentDocNumber, GlobalMethods.ConversionSections.Legals, "Exception occurred while writing legal record", ex, GlobalMethods.EventType.Exception)
        End Try


        ' Entries from the setters and from subdivision creation are stored once per row,
        ' including after a caught exception.
        If conversionLogs.Any() Then
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(conversionLogs)
            conversionLogs.Clear()
        End If

    End Sub

#End Region

End Module
