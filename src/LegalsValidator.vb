' Builds Legals rows. The set methods keep each value in its own field, and Validate copies the
' fields into a new Legal on every call. Because one instance is reused for many legals, a value
' carries over to the next legal until it is set again. Notes are added to on each call, and
' SubdivisionID cannot go back to Nothing once it has been set. Text is cut and logged through the
' same Truncate helper the other validators use.
Imports ConversionStorage.Domain

Namespace LegalsReview

    ''' <summary>
    ''' Collects one legal description and builds its Legals row. ProcessLegalRecords reuses one
    ''' instance for every section x block x lot of a source row, so values stay until set again;
    ''' text longer than its Legals column is cut and the cut logged.
    ''' </summary>
    Public Class LegalsValidator
        ''' <summary>
        ''' The defaults mean an unset number is 0 and unset text is "", so no text column of the
        ''' Legal is Nothing.
        ''' </summary>
        Private iDocID As Integer = 0
        Private iCityID As Integer = 0
        ''' <summary>
        ''' The only field that starts as Nothing. setSubdivisionID takes an Integer, so once it is
        ''' set, every later legal from the same instance keeps a subdivision.
        ''' </summary>
        Private iSubdivisionID As Integer? = Nothing
        Private sNotes As String = String.Empty
        Private iPage As Integer = 0
        Private iLegalSort As Integer = 0
        Private sTwp As String = String.Empty, sRange As String = String.Empty
        Private sCustom1 As String = String.Empty, sCustom2 As String = String.Empty, sCustom3 As String = String.Empty
        Private sLot As String = String.Empty, sBlock As String = String.Empty, sSection As String = String.Empty

        Public Sub setDocID(docID As Integer)
            iDocID = docID
        End Sub

        Public Sub setCityID(cityID As Integer)
            iCityID = cityID
        End Sub

        Public Sub setSubdivisionID(subdivisionID As Integer)
            iSubdivisionID = subdivisionID
        End Sub

        ''' <summary>
        ''' Adds to the notes: non-empty values are joined with a new line, empty ones are ignored.
        ''' </summary>
        Public Sub setNotes(notes As String)
            If String.IsNullOrWhiteSpace(notes) Then Return
            ' Each value is trimmed before it is joined: "  Lot A " and then "B" give "Lot A" &
            ' NewLine & "B". The notes are never cleared, so a reused instance carries earlier
            ' notes into later legals.
            sNotes = If(sNotes = String.Empty, notes.Trim(), sNotes & Environment.NewLine & notes.Trim())
        End Sub

        Public Sub setPage(page As Integer)
            iPage = page
        End Sub

        Public Sub setLegalSort(legalSort As Integer)
            iLegalSort = legalSort
        End Sub

        Public Sub setTwp(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            sTwp = Cut(value, 20, "Twp", logs, logTemplate)
        End Sub

        Public Sub setRange(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            sRange = Cut(value, 20, "Range", logs, logTemplate)
        End Sub

        Public Sub setCustom1(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            sCustom1 = Cut(value, 50, "Custom1", logs, logTemplate)
        End Sub

        Public Sub setCustom2(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            sCustom2 = Cut(value, 50, "Custom2", logs, logTemplate)
        End Sub

        Public Sub setCustom3(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            sCustom3 = Cut(value, 50, "Custom3", logs, logTemplate)
        End Sub

        Public Sub setLot(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            sLot = Cut(value, 20, "Lot", logs, logTemplate)
        End Sub

        Public Sub setBlock(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            sBlock = Cut(value, 20, "Block", logs, logTemplate)
        End Sub

        Public Sub setSection(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            sSection = Cut(value, 20, "Section", logs, logTemplate)
        End Sub

        Private Shared Function Cut(value As String, max As Integer, fieldName As String, logs As List(Of ConversionLog), logTemplate As ConversionLog) As String
            ' Nothing is turned into "" before the cut, so a field set to Nothing is stored as an
            ' empty string rather than NULL.
            Return ConversionLogWriter.Truncate(If(value, String.Empty), max, fieldName, logs, logTemplate)
        End Function

        ''' <summary>A new Legal from the values set so far.</summary>
        Public Function Validate() As Legal
            ' A new object on every call, so Legals returned earlier are not changed by later set
            ' calls; ID stays 0 and Insert leaves it out.
            Return New Legal With {.DocID = iDocID, .CityID = iCityID, .SubdivisionID = iSubdivisionID, .Lot = sLot, .Block = sBlock, .Section = sSection,
                                   .Twp = sTwp, .Range = sRange, .Custom1 = sCustom1, .Custom2 = sCustom2, .Custom3 = sCustom3,
                                   .Notes = sNotes, .Page = iPage, .LegalSort = iLegalSort}
        End Function
    End Class
End Namespace
