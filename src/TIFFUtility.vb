Namespace ZENRATORImaging

    ''' <summary>
    ''' Splits multi-page TIFF files into one file per page.
    ''' </summary>
    Public Class TIFFUtility

        ''' <summary>
        ''' Writes each page of sourceFile into folder as baseName_0001.tif, baseName_0002.tif, ...
        ''' numbered from startPage. Files are read and written through FileStreams with '\' taken
        ''' as the folder separator, because under Mono System.Drawing's own file access does not
        ''' follow MONO_IOMAP. Each page is drawn into a new bitmap before saving, since libgdiplus
        ''' saves every frame of a loaded multi-page image.
        ''' </summary>
        Public Sub SplitMultiPageTiff(sourceFile As String, baseName As String, startPage As Integer, folder As String)
            Using input As New IO.FileStream(NativePath(sourceFile), IO.FileMode.Open, IO.FileAccess.Read), tiff As Image = Image.FromStream(input)
                For i As Integer = 0 To tiff.GetFrameCount(Imaging.FrameDimension.Page) - 1
                    tiff.SelectActiveFrame(Imaging.FrameDimension.Page, i)
                    Using page As New Bitmap(tiff), output As New IO.FileStream(NativePath(folder & "\" & baseName & "_" & (startPage + i).ToString.PadLeft(4, "0"c) & ".tif"), IO.FileMode.Create)
                        If tiff.HorizontalResolution > 0 Then page.SetResolution(tiff.HorizontalResolution, tiff.VerticalResolution)
                        page.Save(output, Imaging.ImageFormat.Tiff)
                    End Using
                Next
            End Using
        End Sub

        ''' <summary>The path with '\' as the folder separator made native (no change on Windows).</summary>
        Friend Shared Function NativePath(filePath As String) As String
            Return filePath.Replace("\"c, IO.Path.DirectorySeparatorChar)
        End Function
    End Class
End Namespace
