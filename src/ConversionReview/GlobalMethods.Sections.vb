Imports System.Data.SqlClient

Namespace Global.ConversionReview.Common

    Partial Public Module GlobalMethods

        ''' <summary>
        ''' The destination DocID that ConvertDocuments keyed to this source document number in
        ''' ConversionKey (DocumentID), or 0 when there is none.
        ''' </summary>
        Public Function GetKeyId(con As SqlConnection, docNumber As String) As Integer
            Using cmd As New SqlCommand("SELECT TOP 1 DocID FROM ConversionKey WHERE DocumentID = @DocumentID ORDER BY DocID DESC", con)
                cmd.Parameters.AddWithValue("@DocumentID", If(docNumber, String.Empty))
                Return CInt(Val(cmd.ExecuteScalar() & ""))
            End Using
        End Function

        ''' <summary>
        ''' The highest LegalSort among the document's legals, 0 when it has none yet.
        ''' </summary>
        Public Function getLegalSort(con As SqlConnection, docID As Integer) As Integer
            Using cmd As New SqlCommand("SELECT MAX(LegalSort) FROM Legals WHERE DocID = @DocID", con)
                cmd.Parameters.AddWithValue("@DocID", docID)
                Return CInt(Val(cmd.ExecuteScalar() & ""))
            End Using
        End Function
    End Module
End Namespace
