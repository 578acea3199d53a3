' Plain row classes for the destination tables, which DataController reads and writes through
' reflection: each public read/write property is a column of the same name. Insert leaves out a
' property named ID. Update writes the other properties and finds the row by ID. ReadOne fills
' properties from same-named columns and skips NULLs. Nullable properties can therefore carry
' Nothing in both directions, while Integer, Decimal and Boolean properties always write a value,
' 0 or False when never set.
Namespace Global.ConversionStorage.Domain

    ''' <summary>
    ''' One row of the ConversionLog table. Type holds an event type name, or a LogType number.
    ''' </summary>
    Public Class ConversionLog
        Public Enum LogType
            Information = 3
        End Enum

        ''' <summary>
        ''' ConversionLog has no ID property, so Insert writes all eleven properties, DocID
        ''' included.
        ''' </summary>
        Public Property DocID As Integer
        Public Property DocNumber As String
        Public Property ConversionSection As String
        Public Property Type As String
        Public Property Comment As String
        Public Property Exception As String
        Public Property InnerException As String
        Public Property OriginalValue As String
        Public Property NewValue As String
        Public Property ActionTaken As String
        ''' <summary>
        ''' Nothing until StoreConversionLogs stamps it with Now just before each insert.
        ''' </summary>
        Public Property EventTime As Date?
    End Class

    ''' <summary>
    ''' Links a new destination DocID to the source document number and department.
    ''' </summary>
    Public Class ConversionKey
        ''' <summary>
        ''' No ID here either, so Insert writes all four properties.
        ''' </summary>
        Public Property DocID As Integer
        Public Property DocumentID As String
        Public Property Department As String
        Public Property AttachmentID As String
    End Class

    Public Class AssessorNumber
        Public Property AssessorNumber As String
    End Class

    Public Class Instrument
        ''' <summary>
        ''' Insert always leaves this identity out and returns a row count rather than the new key,
        ''' so setInstrumentCode looks the ID up again by Code after storing.
        ''' </summary>
        Public Property ID As Integer
        Public Property Code As String
        Public Property Name As String
    End Class

    Public Class City
        Public Property ID As Integer
        Public Property Name As String
    End Class

    Public Class Subdivision
        Public Property ID As Integer
        Public Property Name As String
        Public Property Notes As String
        Public Property CityID As Integer
    End Class

    ''' <summary>
    ''' One row of the Documents table; the property names are its column names.
    ''' </summary>
    Public Class Document
        ''' <summary>
        ''' Update finds the row by this value, so a Document to update must carry its real ID, as
        ''' one read by GetDocument does; the Document that DocumentsValidator builds keeps 0.
        ''' </summary>
        Public Property ID As Integer
        Public Property DocNumber As String
        Public Property DepartmentID As Integer
        Public Property InstrumentID As Integer
        Public Property RecordDateTime As Date?
        Public Property DocumentDate As Date?
        Public Property DateReturned As Date?
        Public Property CreateDateTime As Date?
        Public Property LastModDateTime As Date?
        Public Property ExpirationDate As Date?
        Public Property Source As String
        Public Property ReceivedFrom As String
        Public Property ReturnMethod As String
        Public Property ReturnTo As String
        Public Property ReturnAdd1 As String
        Public Property ReturnAdd2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
        Public Property Book As String
        Public Property Page As String
        ''' <summary>
        ''' When the column is not NULL, ReadOne converts it to Integer, the type under Integer?,
        ''' before setting it; a NULL leaves Nothing.
        ''' </summary>
        Public Property Pages As Integer?
        Public Property Notes As String
        Public Property InternalNotes As String
        Public Property UCCDesc As String
        Public Property FileNumber As String
        Public Property TitleNumber As String
        Public Property ReleasedBy As String
        Public Property CustomerID As Integer?
        ''' <summary>
        ''' DocumentsValidator.Validate copies this into Paid, using 0 when it is Nothing.
        ''' </summary>
        Public Property FilingFee As Decimal?
        Public Property Consideration As Decimal?
        Public Property MortgageAmount As Decimal?
        Public Property Paid As Decimal?
        Public Property ReceiptID As Integer?
        ''' <summary>
        ''' Not nullable, so every insert and every update writes it, False when never set.
        ''' </summary>
        Public Property eRecorded As Boolean
    End Class

    Public Class DocumentInstrument
        Public Property ID As Integer
        Public Property DocID As Integer
        ''' <summary>
        ''' Spelled InstrumentId, unlike Document.InstrumentID; the column name is taken from the
        ''' property name as it is written here.
        ''' </summary>
        Public Property InstrumentId As Integer
        Public Property Book As String
        Public Property Page As String
    End Class

    Public Class Receipt
        Public Property ID As Integer
        Public Property ReceiptNumber As String
        Public Property ReceiptDateTime As Date?
        Public Property CreateDateTime As Date?
        ''' <summary>
        ''' Not nullable, so a receipt stored without an amount writes 0.
        ''' </summary>
        Public Property Amount As Decimal
    End Class

    Public Class Legal
        Public Property ID As Integer
        Public Property DocID As Integer
        Public Property CityID As Integer
        ''' <summary>
        ''' Stays Nothing, stored as NULL, until LegalsValidator.setSubdivisionID gives it a value.
        ''' </summary>
        Public Property SubdivisionID As Integer?
        Public Property Lot As String
        Public Property Block As String
        Public Property Section As String
        Public Property Twp As String
        Public Property Range As String
        Public Property Custom1 As String
        Public Property Custom2 As String
        Public Property Custom3 As String
        Public Property Notes As String
        Public Property Page As Integer
        Public Property LegalSort As Integer
    End Class

    Public Class RelatedDocument
        Public Property ID As Integer
        Public Property DocID As Integer
        ''' <summary>
        ''' RelatedDocsValidator.Validate never sets this, so the rows it builds carry Nothing here.
        ''' </summary>
        Public Property RelatedDocID As Integer?
        Public Property RelatedDocNumber As String
        Public Property RelatedBook As String
        Public Property RelatedPage As String
    End Class
End Namespace
