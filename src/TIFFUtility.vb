Namespace ZENRATORImaging

    Public Class TIFFUtility

        Public Sub SplitMultiPageTiff(sourceFile As String, baseName As String, startPage As Integer, folder As String)
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
