' Converts related-document rows and image rows from a source database into the destination SQL
' Server database, and splits or relocates image files on disk. ConvertRelatedDocs and
' ConvertImages each build OleDb or ODBC objects according to radDb and size a Status progress
' object with either a COUNT(*) query or a full DataTable fill. They then stream the source table
' through a data reader and pass each row to ProcessRelatedDocs or ProcessImages until the rows
' run out or CheckBoxCancel is checked. SplitImages first counts files recursively into the
' module-level totalFileCount with getFileCount, then ForEachFileAndFolder walks the same tree,
' splitting multi-page TIFFs into numbered pages and placing files in a mirrored destination tree
' through copySplitImages. Per-row failures become ConversionLog entries that are stored at once
' instead of stopping the run, and Option Compare Text makes the `<>` and Select Case string
' comparisons here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Runtime.CompilerServices
Imports System.Diagnostics.Stopwatch
Imports System.Environment
Imports System.Globalization.CultureInfo
Imports ConversionStorage
Imports ZENRATOR.Titles
Imports AllaNia.ZENRATORImaging
Imports ConversionReview.ConversionReviewer

Partial Module modMain

#Region "Variables and Structures"

#End Region

#Region "Related Docs"

    ''' <summary>
    ''' conSrc must be an OleDbConnection when radDb is checked and an OdbcConnection otherwise,
    ''' because the Object-typed commands created below are bound to it at run time. The caller owns
    ''' the connection and it is left open.
    ''' </summary>
    Public Sub ConvertRelatedDocs(ByVal conSrc As Object, ByVal sqlDestConnection As SqlConnection)
        Dim dt As New DataTable
        Dim sourceCommand As Object
        Dim countCommand As Object
        Dim dataAdapter As Object
        Dim tableName As String = String.Empty
        Dim commandText As String
        Dim totalRecords As Integer = 0

        ' The same radDb test picks the reader type further down, so both branches must agree on
        ' the provider.
        If frmMain.radDb.Checked Then
            sourceCommand = New OleDbCommand
            countCommand = New OleDbCommand
            dataAdapter = New OleDbDataAdapter
        Else
            sourceCommand = New OdbcCommand
            countCommand = New OdbcCommand
            dataAdapter = New OdbcDataAdapter
        End If

        tableName = relatedDocsTable
        sourceCommand.Connection = conSrc
        countCommand.Connection = conSrc
        ' The whole related-docs table is read, with its name concatenated into the SQL as it
        ' stands.
        commandText = "SELECT * FROM " & tableName
        sourceCommand.CommandText = commandText

        Dim status As Status

        'Use Record count for the status bar if in click once mode and for users that select recordcount button -- use data table if execute from network share and selected the data table button
        If (System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed) Or Not frmMain.chkDataTable.Checked Then
            ' COUNT(*) is used when the app is network deployed or the DataTable box is unchecked,
            ' so the rows are only read once, by the reader.
            countCommand.CommandText = "SELECT COUNT(*) FROM " & tableName
            ' Appending "" turns a Nothing or DBNull result into "", which Val reads as 0, so an
            ' empty count gives a total of 0 instead of an exception.
            totalRecords = Val(countCommand.ExecuteScalar & "")
        Else
            ' This branch loads the entire table into memory only to count it. The reader below
            ' then queries the rows a second time.
            dataAdapter.SelectCommand = sourceCommand
            ' A timeout of 0 lets the fill run with no time limit.
            dataAdapter.SelectCommand.CommandTimeout = 0
            dataAdapter.Fill(dt)
            totalRecords = dt.Rows.Count
        End If
        ' Status is sized before any row is processed so progress can be shown against the total.
        status = New Status(totalRecords)


        If frmMain.radDb.Checked Then
            ' executeReader is resolved at run time on the Object variable, and late binding in VB
            ' ignores case, so the lowercase name still finds ExecuteReader.
            Dim oleDbReader As OleDb.OleDbDataReader = sourceCommand.executeReader()
            ' Read data and display each row.
            While oleDbReader.Read And Not frmMain.CheckBoxCancel.Checked
                ' The loop condition uses And, not AndAlso, so Read runs even after cancel is set
                ' and the row it moved to is dropped. The count is raised before processing, so
                ' rows that fail still count.
                status.incrementCount()
                'No update status call for related docs yet
                ProcessRelatedDocs(oleDbReader, sqlDestConnection, status)
            End While
            ' The reader is closed before the commands are disposed. The source connection itself
            ' is not touched.
            oleDbReader.Close()
        Else
            Dim odbcReader As Odbc.OdbcDataReader = sourceCommand.executeReader()
            ' Read data and display each row.
            While odbcReader.Read And Not frmMain.CheckBoxCancel.Checked
                status.incrementCount()
                'No update status call for related docs yet
                ProcessRelatedDocs(odbcReader, sqlDestConnection, status)
            End While
            odbcReader.Close()
        End If

        'Cleanup
        sourceCommand.Dispose()
        countCommand.Dispose()
        ' The adapter is disposed in both count modes. The DataTable is only filled in the
        ' DataTable mode.
        dataAdapter.Dispose()
    End Sub

    ''' <summary>
    ''' Handles one related-docs row with its own validator and log list, and stores any logs before
    ''' returning. Nothing is written when the key does not resolve or the row carries no reference.
    ''' </summary>
    Public Sub ProcessRelatedDocs(ByVal dataReader As Object, ByVal sqlDestconnection As SqlClient.SqlConnection, ByVal status As Status)

        Dim exceptionsList As New List(Of ConversionStorage.Domain.ConversionLog)
        Dim DocId As Integer = 0
        Dim DocNumber As String = String.Empty

        Dim relDocId As Integer = 0

        Dim relDocsValidator As New RelatedDocsValidator

        Dim populateRelatedDoc As Boolean = False

        Try

            ' The document key is read first so the catch block can report it even if a later step
            ' fails.
            DocNumber = GetDataField(dataReader, relatedDocKeyField)
            status.UpdateStatus("Converting related documents for doc key " & DocNumber, False)

            ' Only a positive id from GetKeyId counts as a found document. Rows with no match are
            ' skipped without any log entry.
            DocId = GetKeyId(sqlDestconnection, DocNumber)

            'Only process doc id >0
            If DocId > 0 Then

                'Set values in validator
                relDocsValidator.setDocID(DocId)

                Dim tempRelatedDocNum As String = GetDataField(dataReader, relatedDocNumField)
                Dim tempRelatedDocYear As String = GetDataField(dataReader, relatedDocYearField)
                ' The year is joined directly in front of the number with no separator. Year
                ' "1998" and number "123" give "1998123", and year "1998" with a blank number
                ' gives just "1998".
                If (Not String.IsNullOrWhiteSpace(tempRelatedDocYear)) Then
                    relDocsValidator.setRelatedDocNumber(tempRelatedDocYear + tempRelatedDocNum, True, exceptionsList, Nothing)
                    populateRelatedDoc = True
                Else
                    If Not String.IsNullOrWhiteSpace(tempRelatedDocNum) Then
                        relDocsValidator.setRelatedDocNumber(tempRelatedDocNum, True, exceptionsList, Nothing)
                        populateRelatedDoc = True
                    End If
                End If

                'related book record
                Dim relBook1 As String = GetDataField(dataReader, relatedBook1Field)
                Dim relPage1 As String = GetDataField(dataReader, relatedPage1Field)
                ' Either a book or a page on its own is enough. Both values are passed on, even
                ' when one of them is blank.
                If Not String.IsNullOrWhiteSpace(relBook1) Or Not String.IsNullOrWhiteSpace(relPage1) Then
                    relDocsValidator.setRelatedBook(relBook1)
                    relDocsValidator.setRelatedPage(relPage1)
                    populateRelatedDoc = True
                End If


                ' The flag is set only when a doc number or a book/page value was found, so rows
                ' without any reference store nothing.
                If populateRelatedDoc Then

                    Dim newRelDoc As ConversionStorage.Domain.RelatedDocument = relDocsValidator.Validate()

                    ' The lookup uses the number the validator returns, not the raw field values.
                    relDocId = GetKeyId(sqlDestconnection, newRelDoc.RelatedDocNumber)

                    'Only add if Related doc actually exists else still store reference to related doc number
                    If relDocId > 0 Then
                        ' Once the id is known, book and page are cleared along with the number,
                        ' so the stored record references the document only by id.
                        newRelDoc.RelatedDocID = relDocId
                        newRelDoc.RelatedDocNumber = String.Empty
                        newRelDoc.RelatedBook = String.Empty
                        newRelDoc.RelatedPage = String.Empty
                    End If

                    'Store record
                    ConversionStorage.DataController.RelatedDocs.StoreRelatedDoc(newRelDoc)

                End If

            End If

        Catch ex As Exception
            ' DocId stays 0 when the failure comes before the destination lookup. DocNumber shows
            ' "Unknown" when the key field was never read.
            Dim newException = New ConversionStorage.Domain.ConversionLog With {
                                    .DocID = DocId,
                                    .DocNumber = If(String.IsNullOrEmpty(DocNumber), "Unknown", DocNumber),
                                    .OriginalValue = String.Empty,
                                    .NewValue = String.Empty,
                                    .Exception = ex.Message,
                                    .InnerException = String.Empty,
                                    .Comment = "Exception occurred writing related record",
                                    .ConversionSection = GlobalMethods.ConversionSections.Related.ToString,
                                    .Type = GlobalMethods.EventType.Exception.ToString
                                }
            exceptionsList.Add(newException)
        End Try

        ' Logs are written and cleared per row, so a later crash cannot lose the entries of rows
        ' already done.
        If exceptionsList.Any Then
            'insert exceptions here
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(exceptionsList)
            exceptionsList.Clear()
        End If


    End Sub

#End Region

#Region "Images"

    ''' <summary>
    ''' Works entirely on the file system. It needs no database and takes both roots from the form's
    ''' text boxes.
    ''' </summary>
    Public Sub SplitImages()

        Dim SourceFolder As String
        SourceFolder = frmMain.txtSrcImages.Text & String.Empty
        ' A trailing backslash is added so later relative-path slicing and concatenation line up.
        ' An empty folder stays empty, Directory.Exists("") is false, and nothing is counted or
        ' processed.
        If Not String.IsNullOrEmpty(SourceFolder) AndAlso Not SourceFolder.EndsWith("\") Then
            SourceFolder = SourceFolder & "\"
        End If

        Dim DestFolder As String
        DestFolder = frmMain.txtDestImages.Text & String.Empty
        If Not String.IsNullOrEmpty(DestFolder) AndAlso Not DestFolder.EndsWith("\") Then
            DestFolder = DestFolder & "\"
        End If

        ' Both counters live at module level. getFileCount only adds to totalFileCount, so the
        ' reset must come before the count pass.
        filesProcessed = 0
        totalFileCount = 0

        ' The first pass counts files so Status knows the total before the second pass moves
        ' anything.
        getFileCount(SourceFolder)

        Dim status As New Status(totalFileCount)

        ForEachFileAndFolder(SourceFolder, DestFolder, SourceFolder, status)

    End Sub

    ''' <summary>
    ''' Recursive depth-first count of the same tree ForEachFileAndFolder walks, stopping at any
    ''' level once cancel is checked. Only the subfolder listing is inside the Try, so an access
    ''' error there is traced and this folder's own files are still counted.
    ''' </summary>
    Public Sub getFileCount(folderBeingProcessed As String)
        'If the given folder exists
        If Directory.Exists(folderBeingProcessed) And Not frmMain.CheckBoxCancel.Checked Then

            Dim myFileSystemInfo() As String
            Try
                myFileSystemInfo = Directory.GetDirectories(folderBeingProcessed)

                Dim numSubFolders As Integer
                numSubFolders = myFileSystemInfo.Length

                For i As Integer = 0 To numSubFolders - 1

                    Dim subFolder As String
                    subFolder = myFileSystemInfo(i)

                    getFileCount(subFolder)
                Next
            Catch e As UnauthorizedAccessException
                Trace.TraceWarning(e.Message)
            End Try

            Dim files As String() = Directory.GetFiles(folderBeingProcessed)
            For Each filespec As String In files

                'Make sure the file exists
                If File.Exists(filespec) Then
                    ' Only entries that still exist as files add to the total.
                    totalFileCount += 1
                End If

            Next


        End If
    End Sub

    ''' <summary>
    ''' sSourceFolder and sDestFolder stay fixed as the roots through the recursion, while
    ''' folderBeingProcessed is the current folder. Subfolders are handled before the folder's own
    ''' files, and the one status object is shared by every level.
    ''' </summary>
    Public Sub ForEachFileAndFolder(ByVal sSourceFolder As String, ByVal sDestFolder As String, folderBeingProcessed As String, ByRef status As Status)


        'If the given folder exists
        If Directory.Exists(folderBeingProcessed) And Not frmMain.CheckBoxCancel.Checked Then

            Dim myFileSystemInfo() As String
            Try
                myFileSystemInfo = Directory.GetDirectories(folderBeingProcessed)

                Dim numSubFolders As Integer
                numSubFolders = myFileSystemInfo.Length

                For i As Integer = 0 To numSubFolders - 1

                    Dim subFolder As String
                    subFolder = myFileSystemInfo(i)

                    ForEachFileAndFolder(sSourceFolder, sDestFolder, subFolder, status)
                Next
            Catch e As UnauthorizedAccessException
                Trace.TraceWarning(e.Message)
            End Try


            'Create destination folder
            Dim subDestFolder As String = ""
            Dim strDestFolder As String

            ' The relative part is the current path with the root prefix removed. With root
            ' "C:\Src\" and current "C:\Src\A\B", subDestFolder is "A\B", and with dest root
            ' "D:\Dst\" the target is "D:\Dst\A\B". The root itself compares equal,
            ' case-insensitively, and gives "".
            If sSourceFolder <> folderBeingProcessed Then
                subDestFolder = folderBeingProcessed.Substring(Len(sSourceFolder))
            End If

            strDestFolder = sDestFolder & subDestFolder

            'Create subfolder if it doesn't exist
            If Not Directory.Exists(strDestFolder) Then
                ' CreateDirectory also builds missing parents. It runs even for folders with no
                ' files, so empty source folders are mirrored too.
                Directory.CreateDirectory(strDestFolder)
            End If

            'Decide whether or not to move or copy the file
            Dim copyMove As GlobalMethods.CopyOrMoveImage
            ' The radio state is read again for each folder, so the mode applies to single-page
            ' files only. Split pages are always moved.
            If frmMain.radMove.Checked Then
                copyMove = GlobalMethods.CopyOrMoveImage.Move
            ElseIf frmMain.radCopySkip.Checked Then
                copyMove = GlobalMethods.CopyOrMoveImage.CopySkip
            Else
                copyMove = GlobalMethods.CopyOrMoveImage.CopyOverwrite
            End If

            Dim files As String() = Directory.GetFiles(folderBeingProcessed)
            For Each filespec As String In files

                ' Every listed file is counted, including ones later skipped as non-images, so the
                ' progress count stays in step with getFileCount's total.
                status.incrementCount()

                'Make sure the file exists
                If File.Exists(filespec) Then

                    ' The raw text-box value has no added backslash, so the shown relative path
                    ' keeps its leading "\", for example "\A\B".
                    status.UpdateStatus("Splitting Images " & folderBeingProcessed.Substring(Len(frmMain.txtSrcImages.Text)) & " ", True)

                    frmMain.WriteLogEntry("processing file ... " & filespec.Substring(Len(frmMain.txtSrcImages.Text)))
                    ' Flushing writes the log entry to disk before the image load, which may be
                    ' slow or fail.
                    GlobalMethods.mLogFileStreamWriter.Flush()

                    Dim newImage As System.Drawing.Bitmap
                    Try
                        newImage = Drawing.Bitmap.FromFile(filespec)
                    Catch ex As Exception
                        ' A file that is no image, such as a thumbnail cache or a text file, is
                        ' logged and left where it is, and the run goes on with the next file.
                        frmMain.WriteLogEntry(filespec & " is not an image and was skipped: " & ex.Message)
                        Continue For
                    End Try
                    ' The bitmap is disposed right after reading the page count, because
                    ' Bitmap.FromFile keeps the file locked and the file is moved or copied next.
                    Dim totalPages As Integer = newImage.GetFrameCount(Drawing.Imaging.FrameDimension.Page)
                    newImage.Dispose()

                    'Get filename without tif or extension
                    Dim newFilename As String
                    ' The name is the text after the last backslash, with everything after its
                    ' last dot removed. "scan.v2.tif" becomes "scan.v2", and a name with no dot is
                    ' kept whole.
                    newFilename = filespec.Substring(filespec.LastIndexOf("\") + 1)
                    If newFilename.Contains(".") Then newFilename = newFilename.Substring(0, newFilename.LastIndexOf(".")) 'filename without extension

                    ' For multi-page files only the split pages reach the destination. The
                    ' original multi-page file is neither copied nor moved.
                    If totalPages > 1 Then
                        Dim splitTiff As New TIFFUtility()
                        'Create multiple temp tiffs in source folder
                        splitTiff.SplitMultiPageTiff(filespec, newFilename, 1, folderBeingProcessed)
                        'Rename and copy new files
                        For iFileName As Integer = 1 To totalPages
                            Dim fileName As String
                            ' Page numbers are padded to four digits, so page 12 of "deed" gives
                            ' "deed_0012.tif". Page 12345 keeps all five digits.
                            fileName = newFilename & "_" & iFileName.ToString.PadLeft(4, "0"c) & ".tif"

                            ' Pages are always moved so the temporary files do not remain in the
                            ' source folder. copySplitImages skips any expected page name that
                            ' does not exist.
                            copySplitImages(folderBeingProcessed & "\" & fileName, strDestFolder & "\" & fileName, GlobalMethods.CopyOrMoveImage.Move)

                        Next
                    Else
                        'Also rename non multi-page tiffs
                        Dim fileName As String
                        ' Single-page files get the same "_0001.tif" suffix whatever their
                        ' original extension. Only the name changes; the file content is left as
                        ' it is.
                        fileName = newFilename & "_0001.tif"

                        copySplitImages(filespec, strDestFolder & "\" & fileName, copyMove)
                    End If

                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Does nothing when sourceFile is missing. How a destination conflict is handled depends on
    ''' copyMoveType.
    ''' </summary>
    Public Sub copySplitImages(ByVal sourceFile As String, ByVal destFile As String, ByVal copyMoveType As GlobalMethods.CopyOrMoveImage)

        If File.Exists(sourceFile) Then
            If copyMoveType = GlobalMethods.CopyOrMoveImage.Move Then

                Try
                    ' File.Move throws when destFile exists. The exception is caught and logged,
                    ' so the source file stays where it is and the run goes on.
                    File.Move(sourceFile, destFile)
                Catch ex As Exception
                    frmMain.WriteLogEntry(destFile & " image file already exists")
                End Try

            ElseIf copyMoveType = GlobalMethods.CopyOrMoveImage.CopySkip Then
                Try
                    ' Copy without overwrite throws on an existing destFile, which turns "copy"
                    ' into "skip existing".
                    File.Copy(sourceFile, destFile)
                Catch ex As Exception
                    frmMain.WriteLogEntry(destFile & " image file already exists")
                End Try
            Else
                ' Only an overwrite of an existing file is guarded. Errors from a fresh copy in
                ' the Else branch reach the caller.
                If System.IO.File.Exists(destFile) Then
                    Try
                        File.Copy(sourceFile, destFile, True)
                    Catch ex As Exception
                        frmMain.WriteLogEntry("Overwriting file " & destFile & " failed: " & ex.Message)
                    End Try
                Else
                    File.Copy(sourceFile, destFile, True)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Follows the same provider choice, count and read loop as ConvertRelatedDocs. One destination
    ''' SqlCommand is shared by every ProcessImages call of the run.
    ''' </summary>
    Public Sub ConvertImages(ByVal conSrc As Object, ByVal sqlDestConnection As SqlConnection)
        Dim dt As New DataTable
        Dim sqlComm As New SqlClient.SqlCommand
        Dim sourceCommand As Object
        Dim countCommand As Object
        Dim dataAdapter As Object
        Dim tableName As String = String.Empty
        Dim commandText As String
        Dim deptName As String = frmMain.cboDeptImageList.Text
        Dim totalRecords As Integer = 0
        Dim Exceptions As New List(Of ConversionStorage.Domain.ConversionLog)

        If frmMain.radDb.Checked Then
            sourceCommand = New OleDbCommand
            countCommand = New OleDbCommand
            dataAdapter = New OleDbDataAdapter
        Else
            sourceCommand = New OdbcCommand
            countCommand = New OdbcCommand
            dataAdapter = New OdbcDataAdapter
        End If

        sourceCommand.Connection = conSrc
        countCommand.Connection = conSrc
        sqlComm.Connection = sqlDestConnection

        ' mWarning is a module-level flag that ProcessImages sets whenever an image file is
        ' missing.
        mWarning = False

        'Source Images directory  
        Dim srcImagesFolder As String
        srcImagesFolder = frmMain.txtSrcImages.Text & String.Empty
        If Not String.IsNullOrEmpty(srcImagesFolder) AndAlso Not srcImagesFolder.EndsWith("\") Then
            ' The trailing backslash matters because ProcessImages joins srcFolder and the
            ' relative path with no separator.
            srcImagesFolder = srcImagesFolder & "\"
        End If

        'Decide whether or not to move or copy the file
        Dim copyMove As GlobalMethods.CopyOrMoveImage
        If frmMain.radMove.Checked Then
            copyMove = GlobalMethods.CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            copyMove = GlobalMethods.CopyOrMoveImage.CopySkip
        Else
            copyMove = GlobalMethods.CopyOrMoveImage.CopyOverwrite
        End If

        ' The destination root is the resource_path option plus "\Images\". With no such row,
        ' ExecuteScalar returns Nothing, which concatenates as "", and the folder becomes just
        ' "\Images\".
        commandText = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        sqlComm.CommandText = commandText
        Dim destImagesFolder As String = sqlComm.ExecuteScalar() & "\Images\"


        'Choose table based on Dept dropdown
        Select Case deptName
            ' Under Option Compare Text the dropdown text matches the department names regardless
            ' of case.
            Case MARRIAGE_DEPT_NAME
                tableName = marriageImagesTable
            Case MARRIAGE_APP_DEPT_NAME
                tableName = marriageAppsImagesTable
            Case BIRTH_DEPT_NAME
                tableName = birthImagesTable
            Case DEATH_DEPT_NAME
                tableName = deathImagesTable
            ' imagesTable itself is never overwritten, so unknown department names fall back to
            ' the general images table.
            Case Else
                'Default so tableName is set
                tableName = imagesTable
        End Select
        commandText = "SELECT * FROM " & tableName
        sourceCommand.CommandText = commandText

        Dim status As Status

        'Use Record count for the status bar if in click once mode and for users that select recordcount button -- use data table if execute from network share and selected the data table button
        If (System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed) Or Not frmMain.chkDataTable.Checked Then
            ' The count uses the table the department selected, so progress matches the rows
            ' actually read.
            countCommand.CommandText = "SELECT COUNT(*) FROM " & tableName
            totalRecords = Val(countCommand.ExecuteScalar & "")
        Else
            dataAdapter.SelectCommand = sourceCommand
            dataAdapter.SelectCommand.CommandTimeout = 0
            dataAdapter.Fill(dt)
            totalRecords = dt.Rows.Count
        End If
        status = New Status(totalRecords)

        If frmMain.radDb.Checked Then
            Dim oleDbReader As OleDb.OleDbDataReader = sourceCommand.executeReader()
            ' Read data and display each row.
            While oleDbReader.Read And Not frmMain.CheckBoxCancel.Checked
                status.incrementCount()

                ' The document number is read here only for the status text. ProcessImages reads
                ' it again from the same row.
                status.UpdateStatus("Converting Images for Doc " & GlobalMethods.GetDataField(oleDbReader, sImageDocumentNumField), False)

                ' The same log list is passed for every row. ProcessImages stores and empties it
                ' before returning, so it starts each row empty.
                ProcessImages(oleDbReader, sqlDestConnection, sqlComm, srcImagesFolder, destImagesFolder, copyMove, Exceptions)
            End While
            oleDbReader.Close()
        Else
            Dim odbcReader As Odbc.OdbcDataReader = sourceCommand.executeReader()
            ' Read data and display each row.
            While odbcReader.Read And Not frmMain.CheckBoxCancel.Checked
                status.incrementCount()

                status.UpdateStatus("Converting Images for Doc " & GlobalMethods.GetDataField(odbcReader, sImageDocumentNumField), False)

                ProcessImages(odbcReader, sqlDestConnection, sqlComm, srcImagesFolder, destImagesFolder, copyMove, Exceptions)
            End While
            odbcReader.Close()
        End If

        'Cleanup
        sourceCommand.Dispose()
        ' Only the commands are disposed. Both connections remain open for the caller.
        sqlComm.Dispose()
        countCommand.Dispose()

    End Sub

    ''' <summary>
    ''' Handles one image row: the file sImagelocation1Field\sImageFileField under srcFolder is
    ''' copied or moved (copySplitImages, as copyMove says) to the same relative path under
    ''' destFolder, and an Images row with its path under resource_path ("Images\...") is stored
    ''' for the document with the number in sImageDocumentNumField. The page comes from
    ''' sImagePageNumberField, else it follows the document's last image. A row without a document
    ''' or with a missing file is logged; a missing file also sets mWarning. The logs are stored
    ''' and cleared per row, as ProcessDocumentRecords does with its shared list.
    ''' </summary>
    Public Sub ProcessImages(ByVal dataReader As Object, ByVal sqlDestConnection As SqlConnection, ByVal cmdDest As SqlCommand, ByVal srcFolder As String, ByVal destFolder As String, ByVal copyMove As GlobalMethods.CopyOrMoveImage, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim docNumber As String = String.Empty
        Dim docID As Integer = 0
        Dim relPath As String = String.Empty
        ' The template carries the section, and later the doc number, for GetDataFieldAsInteger's
        ' use.
        Dim logTemplate As New ConversionStorage.Domain.ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.Images.ToString}
        Dim comment As String = String.Empty

        Try
            docNumber = GlobalMethods.GetDataField(dataReader, sImageDocumentNumField)
            logTemplate.DocNumber = docNumber
            ' Slashes are trimmed from both ends of both fields before joining. Location "Vol1\"
            ' and file "\p1.tif" give "Vol1\p1.tif".
            relPath = GlobalMethods.GetDataField(dataReader, sImageFileField).Trim("\"c, "/"c)
            Dim location As String = GlobalMethods.GetDataField(dataReader, sImagelocation1Field).Trim("\"c, "/"c)
            If Not String.IsNullOrEmpty(location) Then relPath = location & "\" & relPath

            ' The file system gets native paths: under Mono, MONO_IOMAP maps "\" only in absolute ones.
            Dim sourceFile As String = TIFFUtility.NativePath(srcFolder & relPath)
            docID = GlobalMethods.GetDocID(sqlDestConnection, docNumber)
            ' The document check comes first, so a row with neither a document nor a file logs
            ' only the document problem and leaves mWarning unchanged.
            If docID <= 0 Then
                comment = "Unable to find document for image"
            ElseIf Not File.Exists(sourceFile) Then
                comment = "Image file not found"
                frmMain.WriteLogEntry("Missing image file " & srcFolder & relPath)
                mWarning = True
            Else
                Dim destFile As String = TIFFUtility.NativePath(destFolder & relPath)
                ' Creating the parent folder is a no-op when it already exists. It builds any
                ' nested folders the relative path needs.
                Directory.CreateDirectory(Path.GetDirectoryName(destFile))
                ' The file is placed before the database insert, so if the insert fails the file
                ' is already in the destination and the row is logged as an exception.
                copySplitImages(sourceFile, destFile, copyMove)

                Dim pageNumber As Integer = GlobalMethods.GetDataFieldAsInteger(dataReader, sImagePageNumberField, logs, logTemplate)
                ' cmdDest is reused across rows, so old parameters must be cleared. @DocID then
                ' serves both the count query and the insert.
                cmdDest.Parameters.Clear()
                cmdDest.Parameters.AddWithValue("@DocID", docID)
                If pageNumber <= 0 Then
                    ' A document that already has 3 images gets page 4. When every row lacks a
                    ' page number, each insert appends in reading order.
                    cmdDest.CommandText = "SELECT COUNT(*) FROM Images WHERE DocID = @DocID"
                    pageNumber = CInt(cmdDest.ExecuteScalar()) + 1
                End If
                cmdDest.CommandText = "INSERT INTO Images (DocID, PageNumber, FilePath) VALUES (@DocID, @PageNumber, @FilePath)"
                cmdDest.Parameters.AddWithValue("@PageNumber", pageNumber)
                ' The stored path is relative to resource_path and matches where destFolder placed
                ' the file, for example "Images\Vol1\p1.tif".
                cmdDest.Parameters.AddWithValue("@FilePath", "Images\" & relPath)
                cmdDest.ExecuteNonQuery()
            End If
            ' comment is set only by the no-document and missing-file branches, so a successful
            ' insert adds no entry.
            If comment <> String.Empty Then
                logs.Add(New ConversionStorage.Domain.ConversionLog With {.DocID = docID, .DocNumber = docNumber, .OriginalValue = srcFolder & relPath, .NewValue = String.Empty,
                                                                         .Exception = String.Empty, .InnerException = String.Empty, .Comment = comment,
                                                                         .ConversionSection = logTemplate.ConversionSection, .Type = GlobalMethods.EventType.Invalid_Entry.ToString})
            End If
        Catch ex As Exception
            ' Unlike the related-docs handler, the exception entry keeps the full inner exception
            ' text.
            logs.Add(New ConversionStorage.Domain.ConversionLog With {.DocID = docID, .DocNumber = docNumber, .OriginalValue = srcFolder & relPath, .NewValue = String.Empty,
                                                                     .Exception = ex.Message, .InnerException = If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty),
                                                                     .Comment = "Exception occurred converting image", .ConversionSection = logTemplate.ConversionSection, .Type = GlobalMethods.EventType.Exception.ToString})
        End Try

        ' Storing and clearing here keeps the shared list empty between rows.
        If logs.Any Then
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub


#End Region

End Module
