' Writes balancing and count reports as text files into a log folder, and fills review data in the
' destination database. Each report method starts a StringBuilder with ReportHeader, reads its
' rows through ReportRows as object arrays, formats them into fixed-width columns, and hands the
' builder to WriteReport, which saves the file and shows its path. DoConversionReport also
' rebuilds ConvReviewMissingDocsDB through ClearReviewTable before filling it.
' FindDocumentsWithoutImages stores ConversionLog rows instead of writing a file. Every query runs
' on the connection the caller passes, which must already be open.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports ConversionStorage.Domain

Namespace Global.ConversionReview.Common

    Partial Public Module GlobalMethods

        ''' <summary>
        ''' Writes DocCountReport.txt into the log folder: the documents of each department and
        ''' instrument, a total per department and the grand total.
        ''' </summary>
        Public Sub DoDocCountsReport(con As SqlConnection, logPath As String)
            Dim sb = ReportHeader("Document Count Report", con)
            Dim rows = ReportRows(con, "SELECT p.DeptName, i.Name, COUNT(*) FROM Documents d LEFT JOIN Departments p ON p.ID = d.DepartmentID " &
                                       "LEFT JOIN Instruments i ON i.ID = d.InstrumentID GROUP BY p.DeptName, i.Name ORDER BY p.DeptName, i.Name")
            ' Concatenating with "" turns a NULL department name from the LEFT JOIN into an empty
            ' key, so documents without a department form one group. Groups keep the order of the
            ' query.
            For Each dept In rows.GroupBy(Function(r) r(0) & "")
                For Each r In dept
                    ' Columns are 30, 40 and 8 characters wide, and a NULL instrument name prints
                    ' as blank.
                    sb.AppendLine(String.Format("{0,-30} {1,-40} {2,8}", dept.Key, r(1) & "", r(2)))
                Next
                ' The width 71 equals 30 + 1 + 40, so each department total lines up under the
                ' count column.
                sb.AppendLine(String.Format("{0,-71} {1,8}", dept.Key & " total", dept.Sum(Function(r) CInt(r(2)))))
                sb.AppendLine()
            Next
            ' The grand total sums the same counts over all rows, and it is 0 when Documents is
            ' empty.
            sb.AppendLine("Total documents: " & rows.Sum(Function(r) CInt(r(2))))
            WriteReport(logPath, "DocCountReport.txt", sb)
        End Sub

        ''' <summary>
        ''' Writes MarriageLicenseReport.txt: count, filing fees and paid amounts of the documents of
        ''' the MARRIAGE and MARRIAGE APPLICATIONS departments, and their totals.
        ''' </summary>
        Public Sub DoMarriageLicenseBalanceReport(con As SqlConnection, logPath As String)
            Dim sb = ReportHeader("Marriage License Balancing Report", con)
            ' Departments drive the LEFT JOIN, so a named department with no documents still gives
            ' a row with count 0 and sums of 0 from ISNULL. A department name that does not exist
            ' gives no row at all.
            Dim rows = ReportRows(con, "SELECT p.DeptName, COUNT(d.ID), ISNULL(SUM(d.FilingFee), 0), ISNULL(SUM(d.Paid), 0) FROM Departments p " &
                                       "LEFT JOIN Documents d ON d.DepartmentID = p.ID WHERE p.DeptName IN (@Marriage, @Applications) GROUP BY p.DeptName ORDER BY p.DeptName",
                                  "@Marriage", "MARRIAGE", "@Applications", "MARRIAGE APPLICATIONS")
            sb.AppendLine(String.Format("{0,-30} {1,8} {2,14} {3,14}", "Department", "Count", "Filing Fees", "Paid"))
            For Each r In rows
                sb.AppendLine(String.Format("{0,-30} {1,8} {2,14} {3,14}", r(0), r(1), Money(r(2)), Money(r(3))))
            Next
            ' With no rows, every total is 0 and Money prints 0.00.
            sb.AppendLine(String.Format("{0,-30} {1,8} {2,14} {3,14}", "Total", rows.Sum(Function(r) CInt(r(1))),
                                        Money(rows.Sum(Function(r) CDec(r(2)))), Money(rows.Sum(Function(r) CDec(r(3))))))
            WriteReport(logPath, "MarriageLicenseReport.txt", sb)
        End Sub

        ''' <summary>
        ''' Writes TitlesReport.txt: titles (count, released, cancelled, fees) and title liens
        ''' (count, released, amounts).
        ''' </summary>
        Public Sub DoTitlesBalancingReport(con As SqlConnection, logPath As String)
            Dim sb = ReportHeader("Titles Balancing Report", con)
            ' An aggregate with no GROUP BY always returns exactly one row, even for an empty
            ' table, so index 0 always exists.
            Dim t = ReportRows(con, "SELECT COUNT(*), ISNULL(SUM(CASE WHEN Released = 1 THEN 1 ELSE 0 END), 0), " &
                                    "ISNULL(SUM(CASE WHEN Cancelled = 1 THEN 1 ELSE 0 END), 0), ISNULL(SUM(Fee), 0) FROM Titles")(0)
            sb.AppendLine("Titles: " & t(0))
            sb.AppendLine("Titles released: " & t(1))
            sb.AppendLine("Titles cancelled: " & t(2))
            sb.AppendLine("Title fees: " & Money(t(3)))
            sb.AppendLine()
            ' This is the same single-row aggregate as for titles, here over TitleLiens.
            Dim l = ReportRows(con, "SELECT COUNT(*), ISNULL(SUM(CASE WHEN Released = 1 THEN 1 ELSE 0 END), 0), ISNULL(SUM(Amount), 0) FROM TitleLiens")(0)
            sb.AppendLine("Title liens: " & l(0))
            sb.AppendLine("Title liens released: " & l(1))
            sb.AppendLine("Title lien amounts: " & Money(l(2)))
            WriteReport(logPath, "TitlesReport.txt", sb)
        End Sub

        ''' <summary>
        ''' Writes BalancingReport.txt with the ConversionLog entries counted by section and event
        ''' type, and refills ConvReviewMissingDocsDB with the gaps in the numeric document numbers
        ''' of each department: one row for each number whose next number is more than one higher.
        ''' </summary>
        Public Sub DoConversionReport(con As SqlConnection, logPath As String, status As Global.AllaNia.Status)
            Dim sb = ReportHeader("Conversion Balancing Report", con)
            Dim logRows As New List(Of Object())
            ' When ConversionLog does not exist, logRows stays empty, so this section prints only
            ' its column header and a total of 0.
            If HasConversionTable(con, "ConversionLog") Then
                logRows = ReportRows(con, "SELECT ConversionSection, Type, COUNT(*) FROM ConversionLog GROUP BY ConversionSection, Type ORDER BY ConversionSection, Type")
            End If
            sb.AppendLine(String.Format("{0,-20} {1,-20} {2,8}", "Section", "Event Type", "Count"))
            For Each r In logRows
                sb.AppendLine(String.Format("{0,-20} {1,-20} {2,8}", r(0) & "", r(1) & "", r(2)))
            Next
            sb.AppendLine("Total log entries: " & logRows.Sum(Function(r) CInt(r(2))))
            sb.AppendLine()

            ' The table is created or emptied on every run, so it holds only this run's gaps.
            ClearReviewTable(con, "ConvReviewMissingDocsDB", "[DocNumber] varchar(20), [ExpectedNextDocNumber] varchar(20), [NextDocNumber] varchar(20), [Book] varchar(30), " &
                             "[Page] varchar(10), [VolCert] varchar(10), [DocID] int, [DepartmentID] int, [RecordingDate] datetime")
            Dim docs As New List(Of Tuple(Of Long, Object()))
            ' The row layout is 0 ID, 1 DocNumber, 2 department (0 when NULL), 3 Book, 4 Page, 5
            ' RecordDateTime. Documents without a department are checked together as department 0.
            For Each r In ReportRows(con, "SELECT ID, DocNumber, ISNULL(DepartmentID, 0), Book, Page, RecordDateTime FROM Documents")
                Dim number As Long
                ' NumberStyles.None accepts digits only, so "00123" parses to 123. Numbers such as
                ' "123A" or "-5" are dropped and never take part in the gap check.
                If Long.TryParse((r(1) & "").Trim(), NumberStyles.None, CultureInfo.InvariantCulture, number) Then docs.Add(Tuple.Create(number, r))
            Next
            ' Sorting by department and then by numeric value makes neighbouring entries the
            ' closest numbers within one department.
            docs = docs.OrderBy(Function(d) CInt(d.Item2(2))).ThenBy(Function(d) d.Item1).ToList()
            Dim gaps = 0
            ' Each pass compares one document with the one before it. With fewer than two
            ' documents the loop does not run.
            For i = 1 To docs.Count - 1
                Dim doc = docs(i - 1).Item2, nextDoc = docs(i).Item2
                ' The count rises for every compared pair, including pairs that are skipped.
                status.incrementCount()
                status.UpdateStatus("Checking document numbers")
                ' A pair is skipped when it crosses a department boundary, or when the next number
                ' is a duplicate or directly follows. For example, 105 then 106 is skipped, and
                ' 105 then 109 is a gap.
                If CInt(doc(2)) <> CInt(nextDoc(2)) OrElse docs(i).Item1 <= docs(i - 1).Item1 + 1 Then Continue For
                ' The expected number is the previous one plus 1, padded with zeros to the trimmed
                ' length of the previous text. For example, "00105" gives 106 and then "00106". A
                ' gap from 105 to 109 gives a single row with expected 00106 and next 00109, not
                ' one row per missing number.
                Dim expected = (docs(i - 1).Item1 + 1).ToString(CultureInfo.InvariantCulture).PadLeft((doc(1) & "").Trim().Length, "0"c)
                NonQuery(con, "INSERT INTO ConvReviewMissingDocsDB (DocNumber, ExpectedNextDocNumber, NextDocNumber, Book, Page, DocID, DepartmentID, RecordingDate) " &
                         "VALUES (@DocNumber, @Expected, @Next, @Book, @Page, @DocID, @DepartmentID, @RecordingDate)",
                         "@DocNumber", doc(1), "@Expected", expected, "@Next", nextDoc(1), "@Book", doc(3), "@Page", doc(4),
                         "@DocID", doc(0), "@DepartmentID", doc(2), "@RecordingDate", doc(5))
                sb.AppendLine(String.Format("Department {0}: after {1} expected {2}, next is {3}", doc(2), doc(1), expected, nextDoc(1)))
                gaps += 1
            Next
            sb.AppendLine("Gaps in document numbering: " & gaps)
            WriteReport(logPath, "BalancingReport.txt", sb)
            status.UpdateMessage("Balancing report written; gaps in document numbering: " & gaps, True)
        End Sub

        ''' <summary>
        ''' Stores an Images "Invalid Entry" ConversionLog row for every document that has no row in
        ''' Images, through the storage helper whose connection the caller set.
        ''' </summary>
        Public Sub FindDocumentsWithoutImages(con As SqlConnection, status As Global.AllaNia.Status)
            Dim logs As New List(Of ConversionLog)
            For Each r In ReportRows(con, "SELECT d.ID, d.DocNumber FROM Documents d WHERE NOT EXISTS (SELECT 1 FROM Images i WHERE i.DocID = d.ID) ORDER BY d.DepartmentID, d.DocNumber")
                ' The type text is built the same way as in ConversionLogWriter, giving "Invalid
                ' Entry".
                logs.Add(New ConversionLog With {.DocID = CInt(r(0)), .DocNumber = r(1) & "", .ConversionSection = ConversionSections.Images.ToString,
                                                 .Type = EventType.Invalid_Entry.ToString.Replace("_", " "), .Comment = "Document has no images"})
                status.incrementCount()
                status.UpdateStatus("Documents without images")
            Next
            ' All rows are stored in one call after the loop.
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
            status.UpdateMessage("Documents without images: " & logs.Count, True)
        End Sub

        ''' <summary>
        ''' Shows a typed date such as 3/4/15 or 3-4-2015 (month first) as 03/04/2015; other text is
        ''' returned as it is.
        ''' </summary>
        Public Function AutoFormatDate(text As String) As String
            Dim value As Date
            ' The exact formats use the invariant culture, with the month first and one- or
            ' two-digit parts. A two-digit year follows that calendar's century rule, so 3/4/15
            ' becomes 03/04/2015. Text that does not parse comes back untrimmed.
            If Date.TryParseExact(Trim(text), {"M/d/yy", "M/d/yyyy", "M-d-yy", "M-d-yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then
                Return value.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
            End If
            Return text
        End Function

        Private Function ReportHeader(title As String, con As SqlConnection) As StringBuilder
            Dim sb As New StringBuilder
            sb.AppendLine(title)
            ' The creation time is local time.
            sb.AppendLine("Database: " & con.Database & "    Created: " & Now.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
            sb.AppendLine()
            Return sb
        End Function

        ''' <summary>
        ''' Writes the report into the log folder (with or without a trailing separator) and shows
        ''' where it went in the status label.
        ''' </summary>
        Private Sub WriteReport(logPath As String, fileName As String, sb As StringBuilder)
            ' Concatenating with "" turns a Nothing folder into "", which makes Path.Combine give
            ' a path relative to the current directory. File.WriteAllText replaces any earlier
            ' report of the same name.
            Dim target = Path.Combine(logPath & "", fileName)
            File.WriteAllText(target, sb.ToString())
            Call New Global.AllaNia.Status(0).UpdateMessage("Report written to " & target, True)
        End Sub

        Private Function Money(value As Object) As String
            ' Money formats with a dot and two decimals, so 12.5 becomes 12.50. The callers wrap
            ' their sums in ISNULL, so no DBNull reaches here.
            Return Convert.ToDecimal(value, CultureInfo.InvariantCulture).ToString("0.00", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Makes a review table (ID identity plus the given columns) when it is missing, and empties
        ''' it, so each run holds only its own results.
        ''' </summary>
        Private Sub ClearReviewTable(con As SqlConnection, table As String, columns As String)
            If Not HasConversionTable(con, table) Then
                ' An identity column ID is placed ahead of the given column definitions.
                NonQuery(con, "CREATE TABLE " & table & " ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, " & columns & ")")
            End If
            ' DELETE keeps the identity seed, so the IDs keep rising from run to run.
            NonQuery(con, "DELETE FROM " & table)
        End Sub

        Private Function ReportRows(con As SqlConnection, sql As String, ParamArray params() As Object) As List(Of Object())
            Dim rows As New List(Of Object())
            ' Reading every row into a list closes the reader before the caller runs other
            ' commands on the same connection. A connection without multiple active result sets
            ' needs that, for example for the inserts in DoConversionReport.
            Using cmd = Command(con, sql, params), rdr = cmd.ExecuteReader()
                While rdr.Read()
                    ' The array is sized to the column count, and GetValues places DBNull in it
                    ' for NULL columns.
                    Dim row(rdr.FieldCount - 1) As Object
                    rdr.GetValues(row)
                    rows.Add(row)
                End While
            End Using
            Return rows
        End Function
    End Module
End Namespace
