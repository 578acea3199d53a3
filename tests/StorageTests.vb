' Each test makes a new database and a temporary folder, writes the input files a conversion
' section reads, runs that section through the main form, and then checks the stored rows with SQL
' through Scalar and Rows. Logged cuts, invalid entries, unknown instruments and exceptions are
' checked by counting ConversionLog rows with LogCount. A test that changes the shared
' modMain.docInstCodeField puts the old value back in a Finally block, so the tests after it read
' the field unchanged. The cancel test depends on a Windows Forms timer ticking while Convert lets
' the form's messages run.
Imports AllaNia

''' <summary>
''' The lookup sections and Documents, each run through Convert from a folder of CSV files, and the
''' storage rules they rest on: typed readers, cuts, the unknown instrument, update mode.
''' </summary>
Public Class StorageTests

    ''' <summary>
    ''' Header of LRPRCV.csv as the document section reads it; the stored page count comes from
    ''' STARTPAGE and ENDDPAGE, so 12 to 14 gives 3 pages.
    ''' </summary>
    Const DocHeader = "RECNUM,FILEDATE,FILETIME,INSTRUMENTDATE,DOCTYPE,BOOKNUM,STARTPAGE,ENDDPAGE,RECFEE,NOTES"

    ''' <summary>
    ''' The condition is pasted straight into the SQL, so callers write string values in single
    ''' quotes inside it.
    ''' </summary>
    Private Shared Function LogCount(database As String, where As String) As Integer
        Return CInt(Scalar(database, "SELECT COUNT(*) FROM ConversionLog WHERE " & where))
    End Function

    Public Sub InstrumentsGetUniqueNamesAndDepartments()
        Dim database = NewDatabase(), folder = TempFolder()
        ' WD appears twice but is stored once; WD and QC share DEED, so one keeps it and WD
        ' becomes DEED-WD; the empty description becomes "(MISC)"; FS UCC goes to department 3 and
        ' the rest to 1.
        WriteFile(folder, "lrpcoi.csv", "DocCode,DocDesc", "WD,DEED", "QC,DEED", "FS UCC,FINANCING", "WD,DEED", "MISC,")
        Dim form = MainForm(database, folder)
        Check.Equal("Done!", Run(form, form.chkInst))
        Dim table = Rows(database, "SELECT i.Code, i.Name, d.DeptID FROM Instruments i JOIN DeptInstruments d ON d.InstrumentId = i.ID ORDER BY i.Code")
        Check.Equal("FS UCC|FINANCING|3 MISC|(MISC)|1 QC|DEED|1 WD|DEED-WD|1",
                    String.Join(" ", table.Rows.Cast(Of DataRow).Select(Function(r) r(0) & "|" & r(1) & "|" & r(2))))
    End Sub

    Public Sub SubdivisionsOncePerNameWithLongNameCutAndLogged()
        Dim database = NewDatabase(), folder = TempFolder()
        ' The second OAK HILLS row is dropped, so its first notes stay; the row with no name
        ' stores nothing; the 105-character name is cut to 100 and logged with its full length.
        WriteFile(folder, "lrpsubd.csv", "SubDivName,SubDivDesc", "OAK HILLS,first", "OAK HILLS,again", ",no name", New String("X"c, 105) & ",long")
        Dim form = MainForm(database, folder)
        Check.Equal("Done!", Run(form, form.chkSubdiv))
        Check.Equal(2, Scalar(database, "SELECT COUNT(*) FROM Subdivisions"))
        Check.Equal("first", Scalar(database, "SELECT Notes FROM Subdivisions WHERE Name = 'OAK HILLS'"))
        Check.Equal(100, Scalar(database, "SELECT LEN(Name) FROM Subdivisions WHERE Notes = 'long'"))
        Check.Equal(1, LogCount(database, "Type = 'Truncation' AND Comment = 'Truncating Subdivision Name' AND LEN(OriginalValue) = 105"))
    End Sub

    Public Sub TitleLookupsStoreTheirRowsAndLogCuts()
        Dim database = NewDatabase(), folder = TempFolder()
        WriteFile(folder, "ttpbody.csv", "BodyCode,BodyDesc", "SEDAN4DR,SEDAN", "PU,PICKUP")
        WriteFile(folder, "ttpmake.csv", "VMMAK,VMLIN1,VMLIN2", "CHEV,CHEVROLET,TRUCK", "FORD,FORD,")
        ' The blank line in the models file adds no row; MALIBU's expected code is "2".
        WriteFile(folder, "TitleVehicleModels.txt", "CODE", "MALIBU", "", "F150")
        Dim form = MainForm(database, folder)
        ' Run is given chkTitleModels, so the other four sections are ticked first and all five
        ' run together.
        form.chkBodyType.Checked = True
        form.chkTitleMakes.Checked = True
        form.chkTitleBrands.Checked = True
        form.chkOdomFlags.Checked = True
        Check.Equal("Done!", Run(form, form.chkTitleModels))
        Check.Equal("PU SEDAN4", String.Join(" ", Rows(database, "SELECT Code FROM TitleBodyTypes ORDER BY Code").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        ' For CHEV, VMLIN1 and VMLIN2 are joined with a comma; FORD's empty VMLIN2 still gives a
        ' stored row, for two makes in all.
        Check.Equal("CHEVROLET,TRUCK", Scalar(database, "SELECT Name FROM TitleMakes WHERE Code = 'CHEV'"))
        Check.Equal(2, Scalar(database, "SELECT COUNT(*) FROM TitleMakes"))
        Check.Equal("2", Scalar(database, "SELECT Code FROM TitleModels WHERE Name = 'MALIBU'") & "")
        ' Brands and odometer flags come out as 7 and 4 rows though the test writes no file for
        ' them.
        Check.Equal(7, Scalar(database, "SELECT COUNT(*) FROM TitleBrands"))
        Check.Equal(4, Scalar(database, "SELECT COUNT(*) FROM TitleOdometerFlags"))
        ' SEDAN4DR is cut to the six-character SEDAN4 and logged with both values.
        Check.Equal(1, LogCount(database, "Comment = 'Truncating Title Body Type Code' AND OriginalValue = 'SEDAN4DR' AND NewValue = 'SEDAN4'"))
    End Sub

    Public Sub DocumentsAddModeStoresDocumentsReceiptsAndLogs()
        Dim database = NewDatabase(), folder = TempFolder()
        Scalar(database, "INSERT INTO Instruments (Code, Name) VALUES ('WD', 'WARRANTY DEED')")
        ' 1001 is complete, 1002 has the unknown type ZZ, 1003 has an unreadable fee, and "10 04"
        ' contains a space and is rejected, so three documents are stored.
        WriteFile(folder, "LRPRCV.csv", DocHeader,
                  "1001,2015-03-04,02:10:00,2015-03-01,WD,B1,12,14,15.00,first note",
                  "1002,2015-03-05,09:00:00,,ZZ,,0,0,5,",
                  "1003,2015-03-06,,,WD,,,,abc,",
                  "10 04,2015-03-07,,,WD,,,,1,")
        Dim form = MainForm(database, folder)
        Run(form, form.chkDocs)
        Dim doc = Rows(database, "SELECT d.*, i.Code FROM Documents d JOIN Instruments i ON i.ID = d.InstrumentID WHERE DocNumber = '1001'").Rows(0)
        Check.Equal("WD", doc("Code"))
        ' FILETIME 02:10:00 on 2015-03-04 is stored as 14:10.
        Check.Equal(New Date(2015, 3, 4, 14, 10, 0), doc("RecordDateTime"))
        Check.Equal(New Date(2015, 3, 1), doc("DocumentDate"))
        Check.Equal("B1|12|3|15.00|first note", doc("Book") & "|" & doc("Page") & "|" & doc("Pages") & "|" & CDec(doc("FilingFee")).ToString("0.00") & "|" & doc("Notes"))
        Check.Equal(3, Scalar(database, "SELECT COUNT(*) FROM Documents"))
        Check.Equal("ZZ", Scalar(database, "SELECT i.Name FROM Documents d JOIN Instruments i ON i.ID = d.InstrumentID WHERE DocNumber = '1002'"))
        Check.Equal(1, LogCount(database, "DocNumber = '1002' AND Comment LIKE '%Unknown Instrument' AND OriginalValue = 'ZZ'"))
        ' The fee "abc" is logged and counts as no fee, so only 1001 and 1002 are paid.
        Check.Equal(1, LogCount(database, "DocNumber = '1003' AND Type = 'Invalid Entry' AND OriginalValue = 'abc'"))
        ' Receipts are numbered CO plus six digits, only for documents with a fee; 1003's invalid
        ' fee counts as none, so it gets no receipt.
        Check.Equal("CO000001 1001 15.00|CO000002 1002 5.00",
                    String.Join("|", Rows(database, "SELECT r.ReceiptNumber, d.DocNumber, r.Amount FROM Receipts r JOIN Documents d ON d.ReceiptID = r.ID ORDER BY r.ReceiptNumber").Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1) & " " & CDec(r(2)).ToString("0.00"))))
        ' Each of these tables has one row for each paid document, matched on both DocID and
        ' ReceiptID.
        For Each table In {"Fees", "ReceiptItems", "Transactions"}
            Check.Equal(2, Scalar(database, "SELECT COUNT(*) FROM " & table & " t JOIN Documents d ON d.ID = t.DocID AND d.ReceiptID = t.ReceiptID"), table)
        Next
        ' Each of these tables has one row for each stored document, paid or not.
        For Each table In {"ConversionKey", "DocumentInstruments", "EventLogs"}
            Check.Equal(3, Scalar(database, "SELECT COUNT(*) FROM " & table & " t JOIN Documents d ON d.ID = t.DocID"), table)
        Next
        Check.Equal("B1", Scalar(database, "SELECT t.Book FROM DocumentInstruments t JOIN Documents d ON d.ID = t.DocID WHERE d.DocNumber = '1001'"))
        ' The rejected number is logged as an Exception whose text mentions spaces.
        Check.Equal(1, LogCount(database, "DocNumber = '10 04' AND Type = 'Exception' AND Exception LIKE '%spaces%'"))
    End Sub

    Public Sub DocumentsLinkANewUccInstrumentToOfficeOneAndThree()
        Dim database = NewDatabase(), folder = TempFolder()
        WriteFile(folder, "LRPRCV.csv", DocHeader, "1001,2015-03-04,,,FS UCC,,,,0,", "1002,2015-03-04,,,ZZ,,,,0,")
        Dim form = MainForm(database, folder)
        Run(form, form.chkDocs)
        ' The new FS UCC is linked to departments 1 and 3, while the new ZZ gets only department
        ' 1.
        Check.Equal("FS UCC|1 FS UCC|3 ZZ|1", String.Join(" ", Rows(database, "SELECT i.Code, d.DeptID FROM DeptInstruments d JOIN Instruments i ON i.ID = d.InstrumentId ORDER BY i.Code, d.DeptID").Rows.Cast(Of DataRow).Select(Function(r) r(0) & "|" & r(1))))
    End Sub

    Public Sub DocumentsUpdateModeUpdatesExistingAndLogsMissing()
        Dim database = NewDatabase(), folder = TempFolder()
        Scalar(database, "INSERT INTO Instruments (Code, Name) VALUES ('WD', 'WARRANTY DEED')")
        WriteFile(folder, "LRPRCV.csv", DocHeader, "1001,2015-03-04,,,WD,B1,12,12,15,")
        Dim form = MainForm(database, folder)
        Run(form, form.chkDocs)
        ' The second file changes 1001 and adds 1009, which is not in the database.
        WriteFile(folder, "LRPRCV.csv", DocHeader, "1001,2015-03-04,,,WD,B2,7,8,20,later", "1009,2015-03-04,,,WD,,,,1,")
        ' Update mode changes the stored documents in place: the count stays at 1, and 1009 is
        ' only logged.
        form.radUpdateDocs.Checked = True
        Run(form, form.chkDocs)
        Check.Equal(1, Scalar(database, "SELECT COUNT(*) FROM Documents"))
        Dim doc = Rows(database, "SELECT * FROM Documents").Rows(0)
        ' Pages 7 to 8 give 2; the receipt item and the transaction take the new fee of 20 as
        ' well.
        Check.Equal("B2|7|2|20.00|later", doc("Book") & "|" & doc("Page") & "|" & doc("Pages") & "|" & CDec(doc("FilingFee")).ToString("0.00") & "|" & doc("Notes"))
        Check.Equal("B2", Scalar(database, "SELECT Book FROM DocumentInstruments"))
        Check.Equal(20D, CDec(Scalar(database, "SELECT Amount FROM ReceiptItems")))
        Check.Equal(20D, CDec(Scalar(database, "SELECT Amount FROM Transactions")))
        Check.Equal(1, LogCount(database, "DocNumber = '1009' AND Comment = 'Unable to find document docId to do update'"))
    End Sub

    Public Sub DocumentsWithoutDocTypeFieldGetTheUnknownInstrument()
        Dim database = NewDatabase(), folder = TempFolder()
        WriteFile(folder, "LRPRCV.csv", DocHeader, "1001,2015-03-04,,,WD,,,,0,", "1002,2015-03-04,,,WD,,,,0,")
        Dim form = MainForm(database, folder)
        Dim saved = modMain.docInstCodeField
        ' An empty field name means no doc-type column is read, so every document gets the
        ' instrument 99-980 and no other instrument is created.
        modMain.docInstCodeField = ""
        Try
            Run(form, form.chkDocs)
        Finally
            modMain.docInstCodeField = saved
        End Try
        Check.Equal(2, Scalar(database, "SELECT COUNT(*) FROM Documents d JOIN Instruments i ON i.ID = d.InstrumentID WHERE i.Code = '99-980'"))
        Check.Equal(1, Scalar(database, "SELECT COUNT(*) FROM Instruments"))
    End Sub

    Public Sub CancelStopsTheSectionAfterTheRowInHand()
        Dim database = NewDatabase(), folder = TempFolder()
        WriteFile(folder, "lrpcoi.csv", "DocCode,DocDesc", "A,ONE", "B,TWO", "C,THREE")
        Dim form = MainForm(database, folder)
        form.chkInst.Checked = True
        ' The first row's status update lets the form's messages run; the timer ticks the box there.
        Dim timer As New Timer With {.Interval = 1}
        ' Ticks on the form's thread while Convert runs, ticking the cancel box partway through
        ' the section.
        AddHandler timer.Tick, Sub() form.CheckBoxCancel.Checked = True
        timer.Start()
        Try
            ' Convert is called directly rather than through Run, so the timer can tick inside it.
            form.Convert()
        Finally
            timer.Dispose()
        End Try
        ' Only row A is stored; the rows after the one being handled when cancel was ticked are
        ' skipped.
        Check.Equal(1, Scalar(database, "SELECT COUNT(*) FROM Instruments"))
    End Sub
End Class
