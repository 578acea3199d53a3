' Plain data holders for one title and one title lien, with no logic of their own.
' Titles.ProcessTitleRecords gets a Title from TitlesValidator.Validate, while
' ProcessTitleLienRecords fills a TitleLien directly; both are handed to CSA.Titles.DataManager,
' which writes each as one row of the Titles or TitleLiens table. A lien reaches its title only
' through TitleID, which comes from DataManager.GetTitleID looking up the lien's title number
' among titles already stored. A lien read before its title exists is therefore logged and
' skipped, not held back.
Namespace Global.ZENRATOR.Titles.Domain

    ''' <summary>
    ''' One row of the Titles table, as TitlesValidator builds it; the property names are its columns.
    ''' </summary>
    Public Class Title
        ''' <summary>
        ''' DataManager.GetTitleID reads this back and takes the highest ID among titles that share
        ''' one Number, so when a number repeats, its liens attach to the most recently added title.
        ''' </summary>
        Public Property ID As Integer
        ''' <summary>
        ''' Matched exactly by GetTitleID against the title number on each lien row, so a number
        ''' that differs in spacing or padding between the two source tables leaves its liens
        ''' unmatched.
        ''' </summary>
        Public Property Number As String
        Public Property TypeCode As String
        ''' <summary>
        ''' ProcessTitleRecords hands the validator an issue date only when the source value yields
        ''' a date, so a blank source value never arrives here as a default date.
        ''' </summary>
        Public Property IssueDate As Date?
        Public Property Color1 As String
        Public Property Color2 As String
        Public Property Make1 As String
        Public Property Make2 As String
        Public Property Year As Integer
        Public Property Body As String
        Public Property Model As String
        Public Property VIN As String
        Public Property IsNew As Boolean
        Public Property FactoryPrice As Decimal?
        ''' <summary>
        ''' This date, with CancelledDateTime, EnteredDateTime and PaidDateTime, is passed to the
        ''' validator with GetValueOrDefault, so a missing source date reaches it as Date.MinValue
        ''' rather than Nothing.
        ''' </summary>
        Public Property PurchaseDate As Date?
        Public Property State As String
        Public Property Country As String
        Public Property PriorTitleNumber As String
        Public Property OdometerRead As Integer
        Public Property OdometerFlag As String
        Public Property DamageDisclose As Boolean
        Public Property SalesTaxNumber As String
        Public Property Fee As Decimal?
        Public Property Branded As String
        Public Property BrandAlpha As String
        Public Property BrandCode As Integer
        Public Property BrandCodeId As Integer
        Public Property VinInspect As Boolean
        Public Property JTWROS As Boolean
        Public Property Notes1 As String
        Public Property Notes2 As String
        Public Property Notes3 As String
        Public Property Released As Boolean
        Public Property ReleasedDateTime As Date?
        Public Property Weight As Integer
        Public Property Cancelled As Boolean
        Public Property CancelledDateTime As Date?
        Public Property CancelledDescription As String
        Public Property EnteredDateTime As Date?
        Public Property Paid As Boolean
        Public Property PaidDateTime As Date?
        Public Property RefundFlag As String
        Public Property ReceiptID As Integer
        Public Property DuplicateNumber As String
        Public Property InLieuOfNumber As String
        Public Property Trust1 As String
        Public Property Trust2 As String
        Public Property Trust3 As String
        Public Property Trust4 As String
        Public Property Comments1 As String
        Public Property Comments2 As String
        Public Property Comments3 As String
        Public Property GUIComments As String
        ''' <summary>
        ''' The validator is given a document ID only when titleDocNumberField is configured and
        ''' GetDocID returns a value above 0.
        ''' </summary>
        Public Property DocID As Integer?
        Public Property ReturnToName As String
        Public Property ReturnToAddress1 As String
        Public Property ReturnToAddress2 As String
        Public Property ReturnToAddress3 As String
        Public Property ReturnToCity As String
        Public Property ReturnToState As String
        Public Property ReturnToZip As String
        Public Property ReturnToPhone As String
        Public Property ReturnedByMail As Boolean
        Public Property ReturnedInPerson As Boolean
        Public Property VesselType As String
        Public Property HullType As String
        Public Property PropType As String
        Public Property EngineType As String
        Public Property PhoneNumber As String
        Public Property OwnerName As String
        Public Property OwnerName2 As String
        Public Property OwnerAddress1 As String
        Public Property OwnerAddress2 As String
        Public Property OwnerCity As String
        Public Property OwnerState As String
        Public Property OwnerZip As String
        Public Property SellerName As String
        Public Property SellerName2 As String
        Public Property SellerAddress1 As String
        Public Property SellerAddress2 As String
        Public Property SellerCity As String
        Public Property SellerState As String
        Public Property SellerZip As String
        Public Property NoCharge As Boolean
    End Class

    ''' <summary>
    ''' One row of the TitleLiens table, linked to its title by TitleID.
    ''' </summary>
    Public Class TitleLien
        Public Property ID As Integer
        ''' <summary>
        ''' Always above 0 on a stored lien, because ProcessTitleLienRecords stores a lien only when
        ''' GetTitleID found a title.
        ''' </summary>
        Public Property TitleID As Integer
        Public Property Number As String
        Public Property Line1 As String
        Public Property Line2 As String
        Public Property Line3 As String
        Public Property Line4 As String
        Public Property Released As Boolean
        Public Property ReleaseDateTime As Date?
        Public Property Notes As String
        ''' <summary>
        ''' Nothing when no lien doc-number field is configured or GetDocID returned 0 or less. For
        ''' example, a lookup result of 0 gives Nothing, and 17 gives 17.
        ''' </summary>
        Public Property DocID As Integer?
        Public Property Amount As Decimal
        Public Property Pages As Integer
        Public Property LienHolder As String
        Public Property NumberOfTitles As Integer?
    End Class
End Namespace
