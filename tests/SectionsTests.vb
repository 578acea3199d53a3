' Runs each data section of Convert against a temp folder of CSV source files and checks the
' destination tables and ConversionLog rows it leaves. Where a section takes its file and column
' names from modMain's shared fields, the test sets them before building the form and blanks them
' in Finally, so they reach no later test even when Run throws. Joined flattens a query to one
' string, fields split by '|' and rows by a space, so a whole table is compared in one
' Check.Equal. AddDocuments seeds Documents rows in department 1 for the sections that look
' documents up by number, and WriteTiff builds multi-page images for the image section.
Imports AllaNia

''' <summary>
''' Parties, Legals, Related Docs, Titles, Title Liens, Split Images and Images, each run through
''' Convert from a folder of CSV files (and image folders), and the rules they rest on.
''' </summary>
Public Class SectionsTests

    Private Shared Function Joined(database As String, sql As String) As String
        Return String.Join(" ", Rows(database, sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    Private Shared Sub AddDocuments(database As String, ParamArray numbers As String())
        For Each n In numbers
            Scalar(database, "INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('" & n & "', 1)")
        Next
    End Sub

    ''' <summary>
    ''' An uncompressed 8-bit grey TIFF of 16x8 pages, page p filled with the value 40 * p (written
    ''' by hand: libgdiplus has no SaveAdd for multi-frame files).
    ''' </summary>
    Private Shared Sub WriteTiff(file As String, pages As Integer)
        Using w As New BinaryWriter(IO.File.Create(file))
            ' The four fixed bytes are followed by the Integer 8, the position just past these
            ' eight bytes, where the first page's entries begin.
            w.Write(New Byte() {73, 73, 42, 0}) : w.Write(8)
            For p = 0 To pages - 1
                ' Each page is laid out as a 2-byte entry count, nine 12-byte entries, a 4-byte
                ' link to the next page, then 128 pixel bytes, so data is where the pixels start;
                ' for the first page at position 8 that is 8 + 2 + 108 + 4 = 122, and the next
                ' page begins at 122 + 128 = 250.
                Dim data = CInt(w.BaseStream.Position) + 2 + 9 * 12 + 4
                w.Write(CShort(9))
                For Each e In {({256, 3, 16}), ({257, 3, 8}), ({258, 3, 8}), ({259, 3, 1}), ({262, 3, 1}), ({273, 4, data}), ({277, 3, 1}), ({278, 3, 8}), ({279, 4, 128})}
                    ' Each entry is two Shorts, the Integer count 1 and a 4-byte value, 12 bytes
                    ' in all; the entry carrying data points at this page's own pixels.
                    w.Write(CShort(e(0))) : w.Write(CShort(e(1))) : w.Write(1) : w.Write(e(2))
                Next
                ' The link is 0 on the last page, which ends the chain, and otherwise the position
                ' right after this page's pixels.
                w.Write(If(p = pages - 1, 0, data + 128))
                ' 16 x 8 = 128 bytes of a single grey value: 0, 40 and 80 for pages 1 to 3.
                w.Write(Enumerable.Repeat(CByte(p * 40), 128).ToArray())
            Next
        End Using
    End Sub

    Public Sub PartiesStoreGrantorsAndGranteesInOrderAndLogUnknownDocuments()
        Dim database = NewDatabase(), folder = TempFolder()
        AddDocuments(database, "1001")
        ' The grantor file holds two named rows for 1001, one with an empty name and one for 9999,
        ' a document never added; only the two names are stored, numbered 1 and 2 in file order.
        WriteFile(folder, "lrpgntr.csv", "RECNUM,NAME", "1001,SMITH JOHN", "1001,SMITH JANE", "1001,", "9999,NOBODY")
        WriteFile(folder, "lrpgnte.csv", "RECNUM,NAME", "1001,FIRST BANK")
        Dim form = MainForm(database, folder)
        Check.Equal("Done!", Run(form, form.chkNames))
        ' Sorting by PartyType first puts the lone grantee, itself numbered 1, before the
        ' grantors.
        Check.Equal("Grantee|FIRST BANK|1 Grantor|SMITH JOHN|1 Grantor|SMITH JANE|2", Joined(database, "SELECT PartyType, Name, Sort FROM Parties ORDER BY PartyType, Sort"))
        Check.Equal(1, Scalar(database, "SELECT COUNT(*) FROM ConversionLog WHERE DocNumber = '9999' AND Type = 'Invalid_Entry' AND OriginalValue = 'NOBODY'"))
    End Sub

    Public Sub LegalsStoreOneRowWithItsSubdivisionTractAndCutLoggedAndSkipUnknownDocuments()
        Dim database = NewDatabase(), folder = TempFolder()
        AddDocuments(database, "2001")
        ' The township text is 25 characters, so it is stored cut to its first 20 and logged as a
        ' Truncation; 'TR-9' ends up as 9 in Custom1, and the 9999 row leaves no Legals row.
        WriteFile(folder, "lrplgl.csv", "RECNUM,SUBDIVISION,BLOCK,LOT,TOWNSHIP,RANGE,SECTION,TRACT1,TRACT2",
                  "2001,OAK HILLS,3,4,TOWNSHIP TWELVE NORTH WEST,3W,7,TR-9,", "9999,OAK HILLS,1,1,1N,1W,1,,")
        Dim form = MainForm(database, folder)
        Check.Equal("Done!", Run(form, form.chkLegal))
        Check.Equal("OAK HILLS|7|3|4|TOWNSHIP TWELVE NORT|3W|9|1", Joined(database, "SELECT s.Name, l.Section, l.Block, l.Lot, l.Twp, l.Range, l.Custom1, l.LegalSort FROM Legals l JOIN Subdivisions s ON s.ID = l.SubdivisionID"))
        Check.Equal(1, Scalar(database, "SELECT COUNT(*) FROM ConversionLog WHERE Type = 'Truncation' AND Comment = 'Truncating Twp' AND DocNumber = '2001'"))
    End Sub

    Public Sub LegalsExpandSectionsBlocksAndLotsIntoOneRowEach()
        Dim database = NewDatabase(), folder = TempFolder()
        AddDocuments(database, "2001")
        ' '4&5' names two lots and '1=2' two sections, so one source row becomes 2 x 2 = 4 legals,
        ' sections outer and lots inner, numbered 1 to 4 in LegalSort.
        WriteFile(folder, "lrplgl.csv", "RECNUM,SUBDIVISION,BLOCK,LOT,TOWNSHIP,RANGE,SECTION,TRACT1,TRACT2", "2001,,3,4&5,,,1=2,,")
        Dim form = MainForm(database, folder)
        Check.Equal("Done!", Run(form, form.chkLegal))
        Check.Equal("1|3|4|1 1|3|5|2 2|3|4|3 2|3|5|4", Joined(database, "SELECT Section, Block, Lot, LegalSort FROM Legals ORDER BY LegalSort"))
    End Sub

    Public Sub LegalsDropPartsWordsFromBlockAndSection()
        Dim database = NewDatabase(), folder = TempFolder()
        AddDocuments(database, "2001")
        ' '3-PTS' and '9-PTS' keep only their number, while '7 PTS OF 8' and '4 PTS OF 5' each
        ' yield two values, giving sections 7 and 8 for the first row and blocks 4 and 5 for the
        ' second.
        WriteFile(folder, "lrplgl.csv", "RECNUM,SUBDIVISION,BLOCK,LOT,TOWNSHIP,RANGE,SECTION,TRACT1,TRACT2", "2001,,3-PTS,4,,,7 PTS OF 8,,", "2001,,4 PTS OF 5,1,,,9-PTS,,")
        Dim form = MainForm(database, folder)
        Check.Equal("Done!", Run(form, form.chkLegal))
        Check.Equal("7|3|4 8|3|4 9|4|1 9|5|1", Joined(database, "SELECT Section, Block, Lot FROM Legals ORDER BY ID"))
    End Sub

    ''' <summary>
    ''' Related documents find both documents through ConversionKey, written by the Documents section
    ''' of the same run: a related number without a converted document is kept as text, and a row
    ''' whose own document was not converted is skipped.
    ''' </summary>
    Public Sub RelatedDocsLinkConvertedDocumentsAndKeepNumbersOfOthers()
        Dim database = NewDatabase(), folder = TempFolder()
        ' Both 3001 and 3002 are documents of this same run, which is what lets the related rows
        ' resolve them.
        WriteFile(folder, "LRPRCV.csv", "RECNUM,FILEDATE,DOCTYPE", "3001,2015-03-04,WD", "3002,2015-03-05,WD")
        WriteFile(folder, "lrprel.csv", "RECNUM,RELNUM,RELBOOK,RELPAGE", "3001,3002,,", "3001,4444,B9,12", "9999,3002,,")
        ' The related section takes its file and column names from these shared modMain fields, so
        ' they are set before the form runs.
        modMain.relatedDocsTable = "lrprel.csv" : modMain.relatedDocKeyField = "RECNUM" : modMain.relatedDocNumField = "RELNUM"
        modMain.relatedBook1Field = "RELBOOK" : modMain.relatedPage1Field = "RELPAGE"
        Try
            Dim form = MainForm(database, folder)
            Run(form, form.chkDocs, form.chkRelated)
        Finally
            modMain.relatedDocsTable = "" : modMain.relatedDocKeyField = "" : modMain.relatedDocNumField = "" : modMain.relatedBook1Field = "" : modMain.relatedPage1Field = ""
        End Try
        ' 3002 was converted, so the first row gets a RelatedDocID and empty text columns; 4444
        ' was not, so its number, book and page are kept as text with no link, and the 9999 row
        ' yields nothing.
        Check.Equal("3001|3002||| 3001||4444|B9|12", Joined(database, "SELECT d.DocNumber, rd.DocNumber, r.RelatedDocNumber, r.RelatedBook, r.RelatedPage FROM RelatedDocuments r " &
                    "JOIN Documents d ON d.ID = r.DocID LEFT JOIN Documents rd ON rd.ID = r.RelatedDocID ORDER BY r.ID"))
    End Sub

    Public Sub TitlesStoreTheirFieldsCutLongOwnersAndLogBadRows()
        Dim database = NewDatabase(), folder = TempFolder()
        ' Four rows: a full one; a 45-character owner with a blank odometer, fee and date; one
        ' with no title number; and one whose city runs past twenty characters.
        WriteFile(folder, "ttptitle.csv", "TITLENO,OWNER,CITY,ODOM,FEE,ISSUED",
                  "T100,JOHN DOE,BOISE,12000,15.50,2015-01-02", "T101," & New String("O"c, 45) & ",BOISE,,,", ",NO NUMBER,BOISE,,,", "T102,X,A CITY NAME OVER TWENTY,,,")
        modMain.titlesTable = "ttptitle.csv" : modMain.titleNumberField = "TITLENO" : modMain.titleOwnerNameField = "OWNER" : modMain.titleOwnerCityField = "CITY"
        modMain.titleOdometerReadField = "ODOM" : modMain.titleFeeField = "FEE" : modMain.titleIssueDateField = "ISSUED"
        Try
            Dim form = MainForm(database, folder)
            Check.Equal("Done!", Run(form, form.chkTitles))
        Finally
            modMain.titlesTable = "" : modMain.titleNumberField = "" : modMain.titleOwnerNameField = "" : modMain.titleOwnerCityField = ""
            modMain.titleOdometerReadField = "" : modMain.titleFeeField = "" : modMain.titleIssueDateField = ""
        End Try
        ' T101's owner is cut to 40 characters, its blank odometer and fee stored as 0 and 0.00,
        ' its date left NULL and NoCharge True; the numberless row and T102 leave no Titles row.
        Check.Equal("T100|JOHN DOE|BOISE|12000|15.50|2015-01-02|False T101|" & New String("O"c, 40) & "|BOISE|0|0.00||True",
                    String.Join(" ", Rows(database, "SELECT * FROM Titles ORDER BY Number").Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r("Number"), r("OwnerName"), r("OwnerCity"), r("OdometerRead"),
                        If(IsDBNull(r("Fee")), "", CDec(r("Fee")).ToString("0.00")), If(IsDBNull(r("IssueDate")), "", CDate(r("IssueDate")).ToString("yyyy-MM-dd")), r("NoCharge")))))
        ' T101 is logged once as a Truncation, while T102, with the long city, is logged as an
        ' Exception.
        Check.Equal(1, Scalar(database, "SELECT COUNT(*) FROM ConversionLog WHERE DocNumber = 'T101' AND Type = 'Truncation'"))
        Check.Equal(1, Scalar(database, "SELECT COUNT(*) FROM ConversionLog WHERE DocNumber = 'T102' AND Type = 'Exception'"))
    End Sub

    Public Sub TitleLiensLinkToTheirTitleByNumber()
        Dim database = NewDatabase(), folder = TempFolder()
        WriteFile(folder, "ttptitle.csv", "TITLENO", "T100", "T200")
        ' RELEASED 'Y' is stored as True; T999 matches no title, so its lien is logged under that
        ' number rather than stored, and T100 gets no lien.
        WriteFile(folder, "ttplien.csv", "TITLENO,LIENNO,HOLDER,AMOUNT,RELEASED", "T200,L1,FIRST BANK,500.25,Y", "T999,L2,NOBODY,1,N")
        modMain.titlesTable = "ttptitle.csv" : modMain.titleNumberField = "TITLENO" : modMain.titleLiensTable = "ttplien.csv" : modMain.titleLienTitleNumberField = "TITLENO"
        modMain.titleLienNumberField = "LIENNO" : modMain.titleLienHolderField = "HOLDER" : modMain.titleLienAmountField = "AMOUNT" : modMain.titleLienReleasedField = "RELEASED"
        Try
            Dim form = MainForm(database, folder)
            Check.Equal("Done!", Run(form, form.chkTitles, form.chkTitleLiens))
        Finally
            modMain.titlesTable = "" : modMain.titleNumberField = "" : modMain.titleLiensTable = "" : modMain.titleLienTitleNumberField = ""
            modMain.titleLienNumberField = "" : modMain.titleLienHolderField = "" : modMain.titleLienAmountField = "" : modMain.titleLienReleasedField = ""
        End Try
        Check.Equal("T200|L1|FIRST BANK|500.25|True", String.Join(" ", Rows(database, "SELECT t.Number, l.Number, l.LienHolder, l.Amount, l.Released FROM TitleLiens l JOIN Titles t ON t.ID = l.TitleID").Rows.Cast(Of DataRow).
                    Select(Function(r) String.Join("|", r(0), r(1), r(2), CDec(r(3)).ToString("0.00"), r(4)))))
        Check.Equal(1, Scalar(database, "SELECT COUNT(*) FROM ConversionLog WHERE DocNumber = 'T999' AND Comment = 'Unable to find title for lien'"))
    End Sub

    Public Sub SplitImagesWritesOneFilePerPage()
        Dim database = NewDatabase(), src = TempFolder(), dest = TempFolder()
        WriteTiff(Path.Combine(src, "a.tif"), 3)
        WriteTiff(Path.Combine(src, "b.tif"), 1)
        ' notes.txt lies among the images; only the .tif files produce pages.
        File.WriteAllText(Path.Combine(src, "notes.txt"), "not an image")
        ' SplitImages appends "\" to the folder and System.Drawing opens the files natively under
        ' Mono, so a link named "<folder>\" leads there to the folder itself.
        If Path.DirectorySeparatorChar = "/"c Then Diagnostics.Process.Start("ln", "-s '" & src & "' '" & src & "\'").WaitForExit()
        Dim form = MainForm(database, TempFolder())
        form.txtSrcImages.Text = src : form.txtDestImages.Text = dest
        Check.Equal("Done!", Run(form, form.chkSplitImages))
        ' Each page becomes name_NNNN.tif with a four-digit page number: three files for a.tif and
        ' one for b.tif.
        Check.Equal("a_0001.tif a_0002.tif a_0003.tif b_0001.tif", String.Join(" ", Directory.GetFiles(dest).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)))
        Using stream As New FileStream(Path.Combine(dest, "a_0002.tif"), FileMode.Open), page = Drawing.Image.FromStream(stream)
            Check.Equal(1, page.GetFrameCount(Drawing.Imaging.FrameDimension.Page))
            ' Page 2 must come out as a single frame whose pixels keep the grey 40 that WriteTiff
            ' gave the second page.
            Check.Equal(40, CType(page, Drawing.Bitmap).GetPixel(3, 3).R, "page 2's grey")
        End Using
        ' The Mono link sits beside src rather than inside it, so the listing shows only the three
        ' files written at the start.
        Check.Equal("a.tif b.tif notes.txt", String.Join(" ", Directory.GetFiles(src).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)), "the source keeps only the originals")
    End Sub

    ''' <summary>
    ''' Copy, then move, with the schema's own relative resource_path ("Resources"), which lies in the
    ''' program's current folder: a folder of the test's own here.
    ''' </summary>
    Public Sub ImagesCopyOrMoveFilesUnderTheRelativeResourcePathAndWarnOfMissingFiles()
        ' Each pass points Environment.CurrentDirectory at a fresh folder so its Resources tree
        ' starts empty; the working folder is saved here so Finally can put it back.
        Dim folder = TempFolder(), home = Environment.CurrentDirectory
        ' Rows: a.tif as page 1, b.tif with no page, gone.tif that is never written to disk, and
        ' an a.tif row for document 9999, which is never added.
        WriteFile(folder, "lrpimg.csv", "RECNUM,FOLDER,FILE,PAGE", "5001,2015,a.tif,1", "5001,2015,b.tif,", "5001,2015,gone.tif,3", "9999,2015,a.tif,1")
        modMain.imagesTable = "lrpimg.csv" : modMain.sImageDocumentNumField = "RECNUM" : modMain.sImagelocation1Field = "FOLDER"
        modMain.sImageFileField = "FILE" : modMain.sImagePageNumberField = "PAGE"
        Try
            ' Copy first, then move, each pass with its own database and folders so neither sees
            ' the other's files.
            For Each move In {False, True}
                Dim database = NewDatabase(), src = TempFolder(), programFolder = TempFolder()
                AddDocuments(database, "5001")
                Directory.CreateDirectory(Path.Combine(src, "2015"))
                File.WriteAllText(Path.Combine(src, "2015", "a.tif"), "A")
                File.WriteAllText(Path.Combine(src, "2015", "b.tif"), "B")
                Environment.CurrentDirectory = programFolder
                Dim form = MainForm(database, folder)
                form.txtSrcImages.Text = src
                form.radMove.Checked = move
                ' gone.tif is not on disk, so the run closes with the warnings message rather than
                ' 'Done!'.
                Check.Equal("Done, but there were warnings", Run(form, form.chkImages))
                ' b.tif, given no page, is stored as page 2; paths are kept relative, under Images
                ' and the source subfolder, and gone.tif gets no row.
                Check.Equal("1|Images\2015\a.tif 2|Images\2015\b.tif", Joined(database, "SELECT PageNumber, FilePath FROM Images ORDER BY PageNumber"))
                ' The file itself is written under Resources\Images\2015 in the current folder.
                Check.Equal("B", File.ReadAllText(Path.Combine(programFolder, "Resources", "Images", "2015", "b.tif")))
                Check.Equal(Not move, File.Exists(Path.Combine(src, "2015", "b.tif")), "source kept (copy) or gone (move)")
                ' One row for the missing file, logged under its document 5001, and one for the
                ' unknown document 9999.
                Check.Equal("Image file not found|5001 Unable to find document for image|9999", Joined(database, "SELECT Comment, DocNumber FROM ConversionLog WHERE ConversionSection = 'Images' AND Type = 'Invalid_Entry' ORDER BY Comment"))
            Next
        Finally
            Environment.CurrentDirectory = home
            modMain.imagesTable = "" : modMain.sImageDocumentNumField = "" : modMain.sImagelocation1Field = "" : modMain.sImageFileField = "" : modMain.sImagePageNumberField = ""
        End Try
    End Sub
End Class
