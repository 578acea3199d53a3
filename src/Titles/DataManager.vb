Namespace Global.CSA.Titles

    ''' <summary>
    ''' Stores titles and title liens in the destination database set by InitializeConnection.
    ''' </summary>
    Public Class DataManager

        Public Shared Sub InitializeConnection(server As String, database As String)
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
