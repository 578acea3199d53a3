Imports ZENRATOR.Titles.Domain

Namespace Global.CSA.Titles

    ''' <summary>
    ''' Stores titles and title liens in the destination database set by InitializeConnection;
    ''' each call opens its own connection.
    ''' </summary>
    Public Class DataManager
        Private Shared connectionString As String

        Public Shared Sub InitializeConnection(server As String, database As String)
            connectionString = "Data Source=" & server & ";Initial Catalog=" & database & ";Integrated Security=SSPI;"
        End Sub

        Public Shared Sub StoreTitle(title As Title)
            Store("Titles", title)
        End Sub

        Public Shared Sub StoreTitleLien(lien As TitleLien)
            Store("TitleLiens", lien)
        End Sub

        ''' <summary>The ID of the latest title with this number, 0 when there is none.</summary>
        Public Shared Function GetTitleID(number As String) As Integer
            Using con As New SqlClient.SqlConnection(connectionString)
                con.Open()
                Return GlobalMethods.ScalarInteger(con, "SELECT TOP 1 ID FROM Titles WHERE Number = @Number ORDER BY ID DESC", "@Number", If(number, String.Empty))
            End Using
        End Function

        ''' <summary>Inserts the item's properties (all but ID) as one row of table.</summary>
        Private Shared Sub Store(table As String, item As Object)
            Using con As New SqlClient.SqlConnection(connectionString)
                con.Open()
                ConversionStorage.DataController.Insert(table, item, con)
            End Using
        End Sub
    End Class
End Namespace
