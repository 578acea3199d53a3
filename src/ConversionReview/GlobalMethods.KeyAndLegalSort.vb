Imports System.Data.SqlClient

Namespace Global.ConversionReview.Common

    Partial Public Module GlobalMethods

        ''' <summary>
        ''' The destination DocID that ConvertDocuments keyed to this source document number in
        ''' ConversionKey (DocumentID), or 0 when there is none.
        ''' </summary>
        Public Function GetKeyId(con As SqlConnection, docNumber As String) As Integer
            Return ScalarInteger(con, "SELECT TOP 1 DocID FROM ConversionKey WHERE DocumentID = @DocumentID ORDER BY DocID DESC", "@DocumentID", If(docNumber, String.Empty))
        End Function

        ''' <summary>
        ''' The highest LegalSort among the document's legals, 0 when it has none yet.
        ''' </summary>
        Public Function getLegalSort(con As SqlConnection, docID As Integer) As Integer
            Return ScalarInteger(con, "SELECT MAX(LegalSort) FROM Legals WHERE DocID = @DocID", "@DocID", docID)
        End Function
    End Module
End Namespace
