Imports System.Data.SqlClient

''' <summary>
''' The Titles and Title Liens sections of Convert.
''' </summary>
Module Titles

    Public Sub ConvertTitles(conSrc As Object, sqlDestConnection As SqlConnection)
        Throw New NotImplementedException()
    End Sub

    Public Sub ConvertTitleLiens(conSrc As Object, sqlDestConnection As SqlConnection)
        Throw New NotImplementedException()
    End Sub
End Module
