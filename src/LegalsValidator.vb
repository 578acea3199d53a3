Imports ConversionStorage.Domain

Namespace LegalsReview

    Public Class LegalsValidator
        Public Sub setDocID(docID As Integer)
            Throw New NotImplementedException()
        End Sub

        Public Sub setCityID(cityID As Integer)
            Throw New NotImplementedException()
        End Sub

        Public Sub setSubdivisionID(subdivisionID As Integer)
            Throw New NotImplementedException()
        End Sub

        Public Sub setNotes(notes As String)
            Throw New NotImplementedException()
        End Sub

        Public Sub setPage(page As Integer)
            Throw New NotImplementedException()
        End Sub

        Public Sub setLegalSort(legalSort As Integer)
            Throw New NotImplementedException()
        End Sub

        Public Sub setTwp(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            Throw New NotImplementedException()
        End Sub

        Public Sub setRange(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            Throw New NotImplementedException()
        End Sub

        Public Sub setCustom1(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            Throw New NotImplementedException()
        End Sub

        Public Sub setCustom2(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            Throw New NotImplementedException()
        End Sub

        Public Sub setCustom3(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            Throw New NotImplementedException()
        End Sub

        Public Sub setLot(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            Throw New NotImplementedException()
        End Sub

        Public Sub setBlock(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            Throw New NotImplementedException()
        End Sub

        Public Sub setSection(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            Throw New NotImplementedException()
        End Sub

        Public Function Validate() As Legal
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
