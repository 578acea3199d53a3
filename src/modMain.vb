' Holds the settings for a records conversion run and the step that reads instrument codes.
' Module-level constants and fields give the source table names, which are .csv files read through
' ODBC or database tables. They also give the source column for each target value, plus department
' names, image folder names and default dates. These are grouped by record kind: land documents,
' parties, legals, titles, marriages, births, deaths, brands and military discharges.
' ConvertInstruments uses these settings to build its query on the ODBC connection, counts the
' distinct code and name pairs, then hands them one at a time to ProcessInstruments together with
' the SQL Server destination connection and a progress Status.
Imports System.IO
Imports System.Data.SqlClient
Imports ConversionStorage.DataPrep

Partial Module modMain
    ''' <summary>
    ''' Chooses the source kind: True means tables are read as text files, which matches the .csv
    ''' names set below. Being a Const, switching the source means editing this value and
    ''' rebuilding.
    ''' </summary>
    Public Const USE_SOURCE_TEXT_FILE As Boolean = True
    ''' <summary>
    ''' Derived as the negation of USE_SOURCE_TEXT_FILE, so exactly one of the two flags is True at
    ''' any time; with the current setting this one is False.
    ''' </summary>
    Public Const USE_SOURCE_DATABASE As Boolean = Not USE_SOURCE_TEXT_FILE

    ''' <summary>
    ''' Shared status flag that starts False for the run; as a Public module field it can be set or
    ''' read from anywhere in the program and keeps its value until something assigns it again.
    ''' </summary>
    Public bImageFileSplitFailed As Boolean = False

    ''' <summary>
    ''' DateValue parses the text with the current culture; because day and month are both 01, the
    ''' result is January 1, 1800 at midnight whether the culture puts month or day first.
    ''' </summary>
    Public DEFAULT_DATE As Date = DateValue("01/01/1800")              'Used when date found is null or invalid
    ''' <summary>
    ''' Same value as DEFAULT_DATE: DateValue returns a date only, so the time part of this "date
    ''' time" default is midnight.
    ''' </summary>
    Public DEFAULT_DATE_TIME As Date = DateValue("01/01/1800")     'Used when date found is null or invalid
    Public Const DATE_FORMAT As String = ""
    Public Const DATE_TIME_FORMAT As String = ""

    ''' <summary>
    ''' Fixed department names, one per kind of record handled by the conversion; VITALS is listed
    ''' alongside separate BIRTH and DEATH names.
    ''' </summary>
    Public Const LAND_DEPT_NAME As String = "RECORDER"
    Public Const MARRIAGE_DEPT_NAME As String = "MARRIAGE"
    Public Const MARRIAGE_APP_DEPT_NAME As String = "MARRIAGE APPLICATIONS"
    Public Const UCC_DEPT_NAME As String = "UCC"
    Public Const VITALS_DEPT_NAME As String = "VITALS"
    Public Const BIRTH_DEPT_NAME As String = "BIRTH"
    Public Const DEATH_DEPT_NAME As String = "DEATH"
    Public Const MILITART_DISCH_DEPT_NAME As String = "MILITARY DISCHARGE"
    Public Const BRANDS_DEPT_NAME As String = "BRANDS"
    Public Const DOCUMENT_DEFAULT_DEPT_NAME As String = ""

    'Instruments
    Public instrumentsTable As String = "lrpcoi.csv"
    ''' <summary>
    ''' instrumentsTable just above, and the other table names in this module, are .csv file names
    ''' while USE_SOURCE_TEXT_FILE is True and table names otherwise; ConvertInstruments puts
    ''' instrumentsTable straight into its FROM clause, so the text must be a name the ODBC source
    ''' accepts as a table.
    ''' </summary>
    Public instrumentsMappingTable As String = ""
    Public subdivisionsTable As String = "lrpsubd.csv"          'filename if source is text file
    Public customersTable As String = ""
    Public imagesTable As String = ""
    Public marriageImagesTable As String = ""
    Public marriageAppsImagesTable As String = ""
    Public birthImagesTable As String = ""
    Public deathImagesTable As String = ""

    'title tables

    'Titles
    Public titleBodyTable As String = "ttpbody.csv"             ' or table name in database
    ''' <summary>
    ''' Declared without As, so this and the other untyped settings in this module are Object rather
    ''' than String; since they hold strings they still concatenate normally when query text is
    ''' built.
    ''' </summary>
    Public bodyCodeField = "BodyCode"                'field name if input table is a database table
    Public bodyDescField = "BodyDesc"
    Public vehicleTypeTable As String = "ttptype.csv"           ' or table name in database
    Public vehicleCodeField = "VtCode"               'field name if input table is a database table
    Public vehicleTypeField = "VtType"
    Public vehicleDescField = "VtDesc"
    ''' <summary>
    ''' The make table uses upper-case source column names, unlike the mixed-case body and vehicle
    ''' type columns above, so each must match the source exactly.
    ''' </summary>
    Public titleMakeTable As String = "ttpmake.csv"
    Public vehicleMakeField = "VMMAK"
    Public vehicleMakeDesc1Field = "VMLIN1"
    Public vehicleMakeDesc2Field = "VMLIN2"
    Public vehicleMakeLastUpdateField = "VMUDAT"
    Public vehicleMakeWhoLastUpdateField = "VMOPER"
    Public titlePropTable As String = "ttpprop.csv"
    Public vehiclePropTypeField = "VPTYPE"
    Public vehiclePropDescField = "VPDESC"

    ''' <summary>
    ''' Document, grantor, grantee and legal rows come from separate files. The key-column settings
    ''' for documents, parties and legals all name the same column, RECNUM, which lets a party or
    ''' legal row be matched to its document.
    ''' </summary>
    Public documentsTable As String = "LRPRCV.csv"
    Public grantorsTable As String = "lrpgntr.csv"
    Public granteesTable As String = "lrpgnte.csv"
    Public partiesTable As String = ""
    Public legalsTable As String = "lrplgl.csv"
    Public parcelsTable As String = ""
    Public relatedDocsTable As String = ""
    Public titlesTable As String = ""

    'instruments
    Public instrumentCodeField = "DocCode"
    ''' <summary>
    ''' The column pair ConvertInstruments reads: its query selects distinct combinations of
    ''' instrumentCodeField, declared just above as Object, and this name column.
    ''' </summary>
    Public instrumentNameField = "DocDesc"

    ''' <summary>
    ''' Module-level lists that ConvertInstruments clears at the start of each call, so a second run
    ''' in the same session starts empty and holds no codes left from the first.
    ''' </summary>
    Private instrumentCodeList As New List(Of String)
    Private instrumentNameList As New List(Of String)


    ''' <summary>
    ''' Fixed label text; unlike the field settings around it, it holds a value rather than a source
    ''' column name.
    ''' </summary>
    Public sNoCityName As String = "No City"

    'customers
    Public cityNameField As String = ""

    'subdivisions
    Public subdivNameField As String = "SubDivName"
    Public subdivCodeField As String = ""
    Public subdivDescField As String = "SubDivDesc"

    'documents
    Public defaultRecordDate As String = "1/1/1800"  'populate with when blank on older records

    ''' <summary>
    ''' Document column settings: each string is a column name in the documents source, and the
    ''' settings that follow are read against that same file.
    ''' </summary>
    Public sDocNumberField As String = "RECNUM"
    Public sBackupDocNumberField As String = ""
    Public sDocLinkKeyField As String = ""
    ''' <summary>
    ''' Record date and time come from two separate columns; defaultRecordDate just above is the
    ''' same January 1, 1800 as DEFAULT_DATE, kept as text instead of as a Date.
    ''' </summary>
    Public recordDateField As String = "FILEDATE"
    Public recordTimeField As String = "FILETIME"
    Public recordTimeAorP As String = ""
    Public documentDateField As String = "INSTRUMENTDATE"
    Public docInstNameField As String = ""
    Public docInstCodeField As String = "DOCTYPE"
    Public docBookField As String = "BOOKNUM"
    Public docPageField As String = ""
    Public docStartPageField As String = "STARTPAGE"
    Public docEndPageField As String = "ENDDPAGE"
    Public docVolField As String = ""
    Public pagesField As String = ""
    Public createByField As String = "CREATEDBYUSER"
    Public createDateTimeField As String = ""
    Public modifiedDateTimeField As String = "LASTCHANGEDATE"
    Public feeField As String = "RECFEE"

    Public considerationField As String = ""
    Public mortgageAmountField As String = ""
    Public docCustomerIdField = ""
    ''' <summary>
    ''' Intake and delivery columns in the documents source: how the document came in, who sent it,
    ''' and the delivery method, addressee, address parts and date.
    ''' </summary>
    Public howReceivedField As String = "RECIEVEDHOW"
    Public receiveFromField As String = "RECIEVEDFROMWHO"
    Public returnMethodField As String = "DELIVEREDMETHOD"
    Public returnToField As String = "DELIVEREDTOWHO"
    Public returnAdd1Field As String = "DELIVEREDADDR"
    Public returnAdd2Field As String = ""
    Public returnAdd3Field As String = ""
    Public returnCityField As String = "DELIVEREDCITY"
    Public returnStateField As String = "DELIVEREDSTATE"
    Public returnZipField As String = "DELIVEREDZIP"
    Public returnDateField As String = "DELIVEREDDATE"
    Public docNotesField As String = "NOTES"
    Public docNote1Field As String = ""
    Public docNote2Field As String = ""
    Public docNote3Field As String = ""
    Public docInternalNoteField As String = ""
    Public uccDescField As String = ""
    Public fileNumberField As String = ""
    Public docTitleNumberField As String = ""
    Public releasedByField As String = ""
    Public expirationDateField As String = ""
    Public validatedDateField As String = ""
    Public voidField As String = ""
    Public eRecordedField As String = ""


    'parties
    Public sPartyDocKeyField As String = "RECNUM"
    Public sPartyTypeField As String = ""
    ''' <summary>
    ''' Party name column; like the party key column RECNUM, it is a single setting and not split
    ''' into separate grantor and grantee values.
    ''' </summary>
    Public sPartyNameField As String = "NAME"
    Public sPartySortField As String = ""

    'grantors
    Public sGrantorType As String = ""
    ''' <summary>
    ''' Grantor name and address columns; the grantee block below mirrors it field for field, so a
    ''' change to one side usually needs the matching change on the other.
    ''' </summary>
    Public sGrantorNameField As String = ""
    Public sGrantorAddress1Field As String = ""
    Public sGrantorAddress2Field As String = ""
    Public sGrantorAddress3Field As String = ""
    Public sGrantorCityField As String = ""
    Public sGrantorStateField As String = ""
    Public sGrantorZipField As String = ""

    'grantees
    Public sGranteeType As String = ""
    Public sGranteeNameField As String = ""
    Public sGranteeAddress1Field As String = ""
    Public sGranteeAddress2Field As String = ""
    Public sGranteeAddress3Field As String = ""
    Public sGranteeCityField As String = ""
    Public sGranteeStateField As String = ""
    Public sGranteeZipField As String = ""

    'legals
    Public legalDocKeyField As String = "RECNUM"
    ''' <summary>
    ''' Legal description columns: subdivision, block and lot on one side, township, range and
    ''' section on the other, plus two tract columns, all keyed to their document by
    ''' legalDocKeyField.
    ''' </summary>
    Public legalCityField As String = ""
    Public legalSubdivisionField As String = "SUBDIVISION"
    Public legalBlockField As String = "BLOCK"
    Public legalLotField As String = "LOT"
    Public legalTwpField As String = "TOWNSHIP"
    Public legalRgeField As String = "RANGE"
    Public legalSecField As String = "SECTION"
    Public legalNotesField As String = ""
    Public tract1Field As String = "TRACT1"
    Public tract2Field As String = "TRACT2"
    Public legal3Field As String = ""
    Public legalPageField As String = ""
    Public legalAbstractNumberField As String = ""
    Public legalParcelNumberField As String = ""
    Public legalSurveyNameField As String = ""
    Public legalSortOrderField As String = ""

    'related documents
    Public relatedDocKeyField As String = ""
    ''' <summary>
    ''' Related-document columns: a link to another document can be given by year and number or by
    ''' book, page and volume.
    ''' </summary>
    Public relatedDocYearField As String = ""
    Public relatedDocNumField As String = ""
    Public relatedBook1Field As String = ""
    Public relatedPage1Field As String = ""
    Public relatedVolField As String = ""

    'titles stuff
    Public titleLiensTable As String = ""
    ''' <summary>
    ''' Vehicle and vessel title columns. The title lookup tables near the top (body, vehicle type,
    ''' make and property type) have their own column settings and are separate from these.
    ''' </summary>
    Public titleNumberField As String = ""
    Public titleTypeCodeField As String = ""
    Public titleDocNumberField As String = ""
    Public titleIssueDateField As String = ""
    Public titleColor1Field As String = ""
    Public titleColor2Field As String = ""
    Public titleMake1Field As String = ""
    Public titleMake2Field As String = ""
    Public titleYearField As String = ""
    Public titleBodyField As String = ""
    Public titleModelField As String = ""
    Public titleVINField As String = ""
    Public titleNewUsedField As String = ""
    Public titleFactoryPriceField As String = ""
    Public titleStateField As String = ""
    Public titleCountryField As String = ""
    Public titlePriorTitleField As String = ""
    Public titleOdometerReadField As String = ""
    Public titleOdometerFlagField As String = ""
    Public titleSalesTaxNumberField As String = ""
    Public titleFeeField As String = ""
    Public titleBrandedField As String = ""
    Public titleBrandAlphaField As String = ""
    Public titleBrandCodeField As String = ""
    Public titleJTWROSField As String = ""
    Public titleNotes1Field As String = ""
    Public titleNotes2Field As String = ""
    Public titleNotes3Field As String = ""
    Public titleWeightField As String = ""
    Public titleCancelledDescField As String = ""
    Public titleCancelledDateField As String = ""
    Public titlePurchaseDateField As String = ""
    Public titleEnteredDateField As String = ""
    Public titlePaidField As String = ""
    Public titlePaidDateField As String = ""
    Public titleRefundFlagField As String = ""
    Public titleDuplicateNumberField As String = ""
    Public titleInLieuOfField As String = ""
    Public titleTrust1Field As String = ""
    Public titleTrust2Field As String = ""
    Public titleTrust3Field As String = ""
    Public titleTrust4Field As String = ""
    Public titleComments1Field As String = ""
    Public titleComments2Field As String = ""
    Public titleComments3Field As String = ""
    Public titleGUICommentsField As String = ""
    Public titleReturnToNameField As String = ""
    Public titleReturnToAddr1Field As String = ""
    Public titleReturnToAddr2Field As String = ""
    Public titleReturnToAddr3Field As String = ""
    Public titleReturnToCityField As String = ""
    Public titleReturnToStateField As String = ""
    Public titleReturnToZipField As String = ""
    Public titleReturnToPhoneField As String = ""
    Public titleVesselTypeField As String = ""
    Public titleHullTypeField As String = ""
    Public titlePropTypeField As String = ""
    Public titleEngineTypeField As String = ""
    Public titlePhoneNumberField As String = ""
    Public titleOwnerNameField As String = ""
    Public titleOwner2NameField As String = ""
    Public titleOwnerAddr1Field As String = ""
    Public titleOwnerAddr2Field As String = ""
    Public titleOwnerCityField As String = ""
    Public titleOwnerStateField As String = ""
    Public titleOwnerZipField As String = ""
    Public titleSellerNameField As String = ""
    Public titleSeller2NameField As String = ""
    Public titleSellerAddr1Field As String = ""
    Public titleSellerAddr2Field As String = ""
    Public titleSellerCityField As String = ""
    Public titleSellerStateField As String = ""
    Public titleSellerZipField As String = ""

    'title liens
    Public titleLienTitleNumberField As String = ""
    ''' <summary>
    ''' Lien columns; titleLienTitleNumberField, just above, names the column holding the title
    ''' number each lien row belongs to.
    ''' </summary>
    Public titleLienNumberField As String = ""
    Public titleLienLine1Field As String = ""
    Public titleLienLine2Field As String = ""
    Public titleLienLine3Field As String = ""
    Public titleLienLine4Field As String = ""
    Public titleLienReleasedField As String = ""
    Public titleLienReleaseDateField As String = ""
    Public titleLienNotesField As String = ""
    Public titleLienDocNumberField As String = ""
    Public titleLienAmountField As String = ""
    Public titleLienPagesField As String = ""
    Public titleLienHolderField As String = ""
    Public titleLienNumberOfTitlesField As String = ""

    ''' <summary>
    ''' Private progress counters starting at zero; only code in this module can change them.
    ''' </summary>
    Private filesProcessed As Integer = 0
    Private totalFileCount As Integer = 0
    ''' <summary>
    ''' Image index columns: document number, book and page, a location, the file name and the page
    ''' number within that file.
    ''' </summary>
    Public sImageDocumentNumField As String = ""
    Public sImageBookField As String = ""
    Public sImagePageField As String = ""
    Public sImagelocation1Field As String = ""
    Public sImageFileField As String = ""
    Public sImagePageNumberField As String = ""

    ''' <summary>
    ''' Source image folder names, one per record kind, written as bare folder names with no path
    ''' separators.
    ''' </summary>
    Public realPropertySourceImageFolder As String = "Real Property"
    Public birthSourceImageFolder As String = "Births Index"
    Public brandsSourceImageFolder As String = "Brands"
    ''' <summary>
    ''' Unlike the source folder names, the brands destination folder ends with a backslash, so a
    ''' file name can be appended to it directly.
    ''' </summary>
    Public brandsDestFolder As String = "MB\"
    Public deathSourceImageFolder As String = "Deaths Index"
    Public marriagesSourceImageFolder As String = "Marriages"
    Public militarySourceImageFolder As String = "Military"

    'marriage license fields
    Public marriageLicenseNumberField As String = ""
    ''' <summary>
    ''' Marriage license columns cover the license itself, two parties with their parents, two
    ''' witnesses and the officiant; party 1 and party 2 use parallel sets of settings.
    ''' </summary>
    Public marriageCertificateNumberField As String = ""
    Public marriageAppDateField As String = ""
    Public marriageAppTimeField As String = ""
    Public marriageDocTypeField As String = ""
    Public marriageDocTypeNameField As String = ""
    Public marriageDateField As String = ""
    Public marriageStatusField As String = ""
    Public marriageCeremonyCityField As String = ""
    Public marriageCeremonyCountyField As String = ""
    Public marriageCeremonyStateField As String = ""
    Public marriageReturnedDateField As String = ""
    Public marriageRetunedByField As String = ""
    Public marriageRetunedByTitleField As String = ""
    Public marriageResidenceStreetField As String = ""
    Public marriageResidenceCityField As String = ""
    Public marriageResidenceStateField As String = ""
    Public marriageResidenceZipField As String = ""
    Public marriageIssuedDateField As String = ""
    Public marriageIssuedByField As String = ""
    Public marriageIssuedByCountyField As String = ""
    Public marriageIssuedByTitleField As String = ""
    Public marriageLocationField As String = ""
    Public marriageRecordedDateField As String = ""
    Public marriageRecordedByField As String = ""
    Public marriageRecordedByTitleField As String = ""
    Public marriageMailtoStreetField As String = ""
    Public marriageMailToCityField As String = ""
    Public marriageMailToStateField As String = ""
    Public marriageMailToZipField As String = ""
    Public marriagePerformedByField As String = ""
    Public marriageTypeField As String = ""
    Public marriageFiveDayWaiverField As String = ""
    Public marriageHadCouncelingField As String = ""
    Public marriageAreApplicantsRelatedField As String = ""
    Public marriageHowRelatedField As String = ""
    Public marriageDocRecordDateField As String = ""
    Public marriageDocReturnToField As String = ""
    Public marriageDocReceivedFromField As String = ""
    Public marriageDocBookField As String = ""
    Public marriageDocPageField As String = ""
    Public marriageDocVolField As String = ""
    Public marriageDocPagesField As String = ""
    Public marriageDocNotesField As String = ""
    Public marriagePartyFullNameField As String = ""
    Public marriagePartyFirstNameField As String = ""
    Public marriagePartyMiddleNameField As String = ""
    Public marriagePartyLastNameField As String = ""
    Public marriagePartySuffixNameField As String = ""
    Public marriagePartyAltFirstNameField As String = ""
    Public marriagePartyAltMiddleNameField As String = ""
    Public marriagePartyAltLastNameField As String = ""
    Public marriagePartySSNField As String = ""
    Public marriagePartyProofTypeIDField As String = ""
    Public marriagePartyProofDescriptionField As String = ""
    Public marriagePartyRaceIDField As String = ""
    Public marriagePartyDOBField As String = ""
    Public marriagePartyBirthNameField As String = ""
    Public marriagePartyMaidenNameField As String = ""
    Public marriagePartyBirthStateCountryField As String = ""
    Public marriagePartyBirthplaceField As String = ""
    Public marriagePartyMarriageCountField As String = ""
    Public marriagePartyPrevMarriageLocationField As String = ""
    Public marriagePartyDateEndedField As String = ""
    Public marriagePartyApproximateEndDateField As String = ""
    Public marriagePartyEndReasonIDField As String = ""
    Public marriagePartyStreetField As String = ""
    Public marriagePartyCityField As String = ""
    Public marriagePartyStateField As String = ""
    Public marriagePartyZipField As String = ""
    Public marriagePartyResidenceCountyField As String = ""
    Public marriagePartyCollegeField As String = ""
    Public marriagePartyEducationField As String = ""
    Public marriagePartyHasFelonyConvictionField As String = ""
    Public marriagePartyFelonyLocationField As String = ""
    Public marriagePartyCourtTypeField As String = ""
    Public marriagePartyPreviousPartnerField As String = ""
    Public marriagePartyClassificationField As String = ""
    Public marriagePartyGenderField As String = ""
    Public marriagePartyProofAgeField As String = ""
    Public marriagePartyRelatedToApplicantField As String = ""
    Public marriagePartyDelinquentSupportField As String = ""
    Public marriagePartyDivorcedLast30Field As String = ""
    Public marriagePartyEmailAddressField As String = ""
    Public marriagePartyTelephoneField As String = ""
    Public marriagePartyBirthCountyField As String = ""
    Public marriagePartyBirthCityField As String = ""
    Public marriagePartyEitherMarriedField As String = ""
    Public marriagePartyVoluntaryContributionField As String = ""
    Public marriagePartyOtherMarriedField As String = ""
    Public marriagePartyIsFirstMarriageField As String = ""
    Public marriagePartyMotherFullNameField As String = ""
    Public marriagePartyMotherFirstNameField As String = ""
    Public marriagePartyMotherMiddleNameField As String = ""
    Public marriagePartyMotherLastNameField As String = ""
    Public marriagePartyMotherMaidenNameField As String = ""
    Public marriagePartyMotherPOBField As String = ""
    Public marriagePartyMotherLocationField As String = ""
    Public marriagePartyMotherAddressField As String = ""
    Public marriagePartyMotherCityField As String = ""
    Public marriagePartyMotherStateField As String = ""
    Public marriagePartyMotherZipField As String = ""
    Public marriagePartyFatherFullNameField As String = ""
    Public marriagePartyFatherFirstNameField As String = ""
    Public marriagePartyFatherMiddleNameField As String = ""
    Public marriagePartyFatherLastNameField As String = ""
    Public marriagePartyFatherMaidenNameField As String = ""
    Public marriagePartyFatherPOBField As String = ""
    Public marriagePartyFatherLocationField As String = ""
    Public marriagePartyFatherAddressField As String = ""
    Public marriagePartyFatherCityField As String = ""
    Public marriagePartyFatherStateField As String = ""
    Public marriagePartyFatherZipField As String = ""
    Public marriageParty2FullNameField As String = ""
    Public marriageParty2FirstNameField As String = ""
    Public marriageParty2MiddleNameField As String = ""
    Public marriageParty2LastNameField As String = ""
    Public marriageParty2SuffixNameField As String = ""
    Public marriageParty2AltFirstNameField As String = ""
    Public marriageParty2AltMiddleNameField As String = ""
    Public marriageParty2AltLastNameField As String = ""
    Public marriageParty2SSNField As String = ""
    Public marriageParty2ProofTypeIDField As String = ""
    Public marriageParty2ProofDescriptionField As String = ""
    Public marriageParty2RaceIDField As String = ""
    Public marriageParty2DOBField As String = ""
    Public marriageParty2BirthNameField As String = ""
    Public marriageParty2MaidenNameField As String = ""
    Public marriageParty2StateCountryField As String = ""
    Public marriageParty2BirthplaceField As String = ""
    Public marriageParty2MarriageCountField As String = ""
    Public marriageParty2PrevMarriageLocationField As String = ""
    Public marriageParty2DateEndedField As String = ""
    Public marriageParty2ApproximateEndDateField As String = ""
    Public marriageParty2EndReasonIDField As String = ""
    Public marriageParty2StreetField As String = ""
    Public marriageParty2CityField As String = ""
    Public marriageParty2StateField As String = ""
    Public marriageParty2ZipField As String = ""
    Public marriageParty2ResidenceCountyField As String = ""
    Public marriageParty2CollegeField As String = ""
    Public marriageParty2EducationField As String = ""
    ''' <summary>
    ''' These three party 2 settings begin with a capital M. VB identifiers are case-insensitive, so
    ''' code can refer to them with either capitalization.
    ''' </summary>
    Public MarriageParty2HasFelonyConvictionField As String = ""
    Public MarriageParty2FelonyLocationField As String = ""
    Public MarriageParty2CourtTypeField As String = ""
    Public marriageParty2PreviousPartnerField As String = ""
    Public marriageParty2ClassificationField As String = ""
    Public marriageParty2GenderField As String = ""
    Public marriageParty2ProofAgeField As String = ""
    Public marriageParty2RelatedToApplicantField As String = ""
    Public marriageParty2DelinquentSupportField As String = ""
    Public marriageParty2DivorcedLast30Field As String = ""
    Public marriageParty2EmailAddressField As String = ""
    Public marriageParty2TelephoneField As String = ""
    Public marriageParty2BirthCountyField As String = ""
    Public marriageParty2BirthCityField As String = ""
    Public marriageParty2EitherMarriedField As String = ""
    Public marriageParty2VoluntaryContributionField As String = ""
    Public marriageParty2OtherMarriedField As String = ""
    Public marriageParty2IsFirstMarriageField As String = ""
    Public marriageParty2MotherFullNameField As String = ""
    Public marriageParty2MotherFirstNameField As String = ""
    Public marriageParty2MotherMiddleNameField As String = ""
    Public marriageParty2MotherLastNameField As String = ""
    Public marriageParty2MotherMaidenNameField As String = ""
    Public marriageParty2MotherPOBField As String = ""
    Public marriageParty2MotherLocationField As String = ""
    Public marriageParty2MotherAddressField As String = ""
    Public marriageParty2MotherCityField As String = ""
    Public marriageParty2MotherStateField As String = ""
    Public marriageParty2MotherZipField As String = ""
    Public marriageParty2FatherFullNameField As String = ""
    Public marriageParty2FatherFirstNameField As String = ""
    Public marriageParty2FatherMiddleNameField As String = ""
    Public marriageParty2FatherLastNameField As String = ""
    Public marriageParty2FatherMaidenNameField As String = ""
    Public marriageParty2FatherPOBField As String = ""
    Public marriageParty2FatherLocationField As String = ""
    Public marriageParty2FatherAddressField As String = ""
    Public marriageParty2FatherCityField As String = ""
    Public marriageParty2FatherStateField As String = ""
    Public marriageParty2FatherZipField As String = ""
    Public marriageWitness1NameField As String = ""
    Public marriageWitness1FirstNameField As String = ""
    Public marriageWitness1LastNameField As String = ""
    Public marriageWitness1AddressField As String = ""
    Public marriageWitness1CityField As String = ""
    Public marriageWitness1CountyField As String = ""
    Public marriageWitness1StateField As String = ""
    Public marriageWitness1ZipField As String = ""
    Public marriageWitness1PhoneField As String = ""
    Public marriageWitness2NameField As String = ""
    Public marriageWitness2FirstNameField As String = ""
    Public marriageWitness2LastNameField As String = ""
    Public marriageWitness2AddressField As String = ""
    Public marriageWitness2CityField As String = ""
    Public marriageWitness2CountyField As String = ""
    Public marriageWitness2StateField As String = ""
    Public marriageWitness2ZipField As String = ""
    Public marriageWitness2PhoneField As String = ""
    Public marriageOfficientNameField As String = ""
    Public marriageOfficientFirstNameField As String = ""
    Public marriageOfficientLastNameField As String = ""
    Public marriageOfficientTitleField As String = ""
    Public marriageOfficientAddressField As String = ""
    Public marriageOfficientCityField As String = ""
    Public marriageOfficientCountyField As String = ""
    Public marriageOfficientStateField As String = ""
    Public marriageOfficientZipField As String = ""
    Public marriageOfficientCredentialsField As String = ""
    Public marriageOfficientPhoneField As String = ""

    'sHI listings
    Public sHIListingNameFromField As String = ""
    ''' <summary>
    ''' Index listing columns: a from and to name range, plus image path, file name, page number and
    ''' parent.
    ''' </summary>
    Public sHIListingNameToField As String = ""
    Public sHIImagePathField As String = ""
    Public sHIFileNameField As String = ""
    Public sHIPageNumberField As String = ""
    Public sHIParentField As String = ""

    'birth fields
    Public birthKeyField As String = ""
    ''' <summary>
    ''' Birth record columns, covering the person, the parents, the certificate, alerts and images,
    ''' plus the recording book, page and return address.
    ''' </summary>
    Public birthLastNameField As String = ""
    Public birthFirstNameField As String = ""
    Public birthMiddleNameField As String = ""
    Public birthDOBField As String = ""
    Public birthDODField As String = ""
    Public birthFatherNameField As String = ""
    Public birthMotherNameField As String = ""
    Public birthSexField As String = ""
    Public birthPrintCountField As String = ""
    Public birthStolenField As String = ""
    Public birthImageFlagField As String = ""
    Public birthCertNumField As String = ""
    Public birthCountyField As String = ""
    Public birthCityField As String = ""
    Public birthAlertField As String = ""
    Public birthAlertMsgField As String = ""
    Public birthRaceField As String = ""
    Public birthAmendmentField As String = ""
    Public birthImageKeyField As String = ""
    Public birthRecNumField As String = ""
    Public birthDateEnteredField As String = ""
    Public birthDocTypeField As String = ""
    Public birthDocBookField As String = ""
    Public birthDocPageField As String = ""
    Public birthDocVolCertField As String = ""
    Public birthDocFileNumberField As String = ""
    Public birthDocReturnDateField As String = ""
    Public birthDocReturnToField As String = ""
    Public birthDocReturnAddress1Field As String = ""
    Public birthDocReturnAddress2Field As String = ""
    Public birthDocReturnCityField As String = ""
    Public birthDocReturnStateField As String = ""
    Public birthDocReturnZipField As String = ""
    Public birthDocReceivedFromField As String = ""
    Public birthDocPagesField As String = ""
    Public birthDocCommentsField As String = ""

    'death fields
    Public deathLastNameField As String = ""
    ''' <summary>
    ''' Death record columns: the person, age parts (years, months, hours, minutes), place, burial,
    ''' informant and certificate, plus recording and return details.
    ''' </summary>
    Public deathFirstNameField As String = ""
    Public deathMiddleNameField As String = ""
    Public deathSexField As String = ""
    Public deathRaceField As String = ""
    Public deathFatherNameField As String = ""
    Public deathMotherNameField As String = ""
    Public deathImageKeyField As String = ""
    Public deathAmendmentField As String = ""
    Public deathDODField As String = ""
    Public deathSSNField As String = ""
    Public deathDOBField As String = ""
    Public deathCertNumField As String = ""
    Public deathFullNameField As String = ""
    Public deathImageFlgField As String = ""
    Public deathDisinterDateField As String = ""
    Public deathImageFlg2Field As String = ""
    Public deathImageKey2Field As String = ""
    Public deathYearsField As String = ""
    Public deathMonthsField As String = ""
    Public deathHrsField As String = ""
    Public deathMinsField As String = ""
    Public deathCityField As String = ""
    Public deathPlaceField As String = ""
    Public deathCountyField As String = ""
    Public deathCemeteryField As String = ""
    Public deathPlotField As String = ""
    Public deathOccupationField As String = ""
    Public deathAddressField As String = ""
    Public deathInformantField As String = ""
    Public deathMaidenNameField As String = ""
    Public deathDocNumField As String = ""
    Public deathRecDateField As String = ""
    Public deathDocTypeField As String = ""
    Public deathDocBookField As String = ""
    Public deathDocPageField As String = ""
    Public deathDocVolCertField As String = ""
    Public deathDocFileNumberField As String = ""
    Public deathDocReturnDateField As String = ""
    Public deathDocReturnToField As String = ""
    Public deathDocReturnAddress1Field As String = ""
    Public deathDocReturnAddress2Field As String = ""
    Public deathDocReturnCityField As String = ""
    Public deathDocReturnStateField As String = ""
    Public deathDocReturnZipField As String = ""
    Public deathDocReceivedFromField As String = ""
    Public deathDocPagesField As String = ""
    Public deathCommentsField As String = ""

    'brand stuff

    Public brandsDocNumField As String = ""
    ''' <summary>
    ''' Most brand attributes come in pairs: a source column setting and a matching custom-field
    ''' name setting.
    ''' </summary>
    Public brandsIdField As String = ""
    Public brandsInstrumentTypeName As String = ""
    Public brandsSourceFolder As String = ""
    ''' <summary>
    ''' Declared without As, so this field is Object, like militaryFileDateField further down.
    ''' </summary>
    Public brandsFileDateField = ""
    Public brandsBookField As String = ""
    Public brandsPageField As String = ""
    Public brandsVolCertField As String = ""
    Public brandsPagesField As String = ""
    Public brandsDocumentDateField As String = ""
    Public brandsValidationDateField As String = ""
    Public brandsOwnerNameField As String = ""
    Public brandsReturnToField As String = ""
    Public brandsReturnAdd1Field As String = ""
    Public brandsReturnAdd2Field As String = ""
    Public brandsReturnAdd3Field As String = ""
    Public brandsReturnCityField As String = ""
    Public brandsReturnStateField As String = ""
    Public brandsReturnZipField As String = ""
    Public brandsReturnDateField As String = ""
    Public brandsFeeField As String = ""
    Public brandsPhoneField As String = ""
    Public brandsEmailField As String = ""
    Public brandsAgentNameField As String = ""
    Public brandsCommentsField As String = ""
    Public brandsCustomFieldGroupName As String = ""
    Public brandsBrandNameField As String = ""
    Public brandsNameCustomFieldName As String = ""
    Public brandsLetterFieldName As String = ""
    Public brandsLetterCustomFieldName As String = ""
    Public brandsNumbersFieldName As String = ""
    Public brandsNumberCustomFieldName As String = ""
    Public brandsCharacterFieldName As String = ""
    Public brandsCharacterCustomFieldName As String = ""
    Public brandsRanchFieldName As String = ""
    Public brandsRanchCustomFieldName As String = ""
    Public brandsTransferredToFieldName As String = ""
    Public brandsTransferredToCustomFieldName As String = ""
    Public brandsTransferredFromFieldName As String = ""
    Public brandsTransferredFromCustomFieldName As String = ""
    Public brandsFileDateCustomFieldName As String = ""
    Public brandsTransferDateField As String = ""
    Public brandsTransferDateCustomField As String = ""
    Public brandsAnimalTypeField As String = ""
    Public brandsAnimalTypeCustomField As String = ""
    Public brandsAnimalSexField As String = ""
    Public brandsAnimalSexCustomField As String = ""
    Public brandsEarMarkField As String = ""
    Public brandsEarMarkCustomField As String = ""
    Public brandsSide1Field As String = ""
    Public brandsSide1CustomField As String = ""
    Public brandsSide2Field As String = ""
    Public brandsSide2CustomField As String = ""
    Public brandsLocation1FieldName As String = ""
    Public brandsLocation1CustomFieldName As String = ""
    Public brandsLocation2FieldName As String = ""
    Public brandsLocation2CustomFieldName As String = ""

    'military stuff

    Public militaryDocNumField As String = "InstNum"
    ''' <summary>
    ''' Military discharge settings name their source columns directly, such as InstNum, ImageKey,
    ''' Book, Page, Volume, DOB and the veteran name parts.
    ''' </summary>
    Public militaryImageKeyField As String = "ImageKey"
    Public militaryInstrumentTypeName As String = ""
    ''' <summary>
    ''' Holds a code value, not a column name: the instrument type given to military discharge
    ''' records.
    ''' </summary>
    Public militaryInstrumentTypeCode As String = "DD214"
    Public militarySourceFolder As String = ""
    ''' <summary>
    ''' Declared without As, so this setting is typed Object.
    ''' </summary>
    Public militaryFileDateField = "DateEntered"
    Public militaryBookField As String = "Book"
    Public militaryPageField As String = "Page"
    Public militaryVolCertField As String = "Volume"
    Public militaryPagesField As String = ""
    Public militaryDateOfBirthField As String = "DOB"
    Public militaryValidationDateField As String = ""
    Public militaryVeteranFullNameField As String = ""
    Public militaryVeteranLastNameField As String = "LastName"
    Public militaryVeteranFirstNameField As String = "FirstName"
    Public militaryVeteranMiddleNameField As String = "MiddleName"
    Public militarySSNField As String = "SSN"
    Public militaryServiceNumberField As String = "ServiceNumber"
    Public militaryDischargeTypeField As String = "DischargeType"
    Public militaryReturnToField As String = ""
    Public militaryReturnAdd1Field As String = ""
    Public militaryReturnAdd2Field As String = ""
    Public militaryReturnAdd3Field As String = ""
    Public militaryReturnCityField As String = ""
    Public militaryReturnStateField As String = ""
    Public militaryReturnZipField As String = ""
    Public militaryReturnDateField As String = ""
    Public militaryFeeField As String = ""
    Public militaryBranchField As String = "MilitaryBranch"
    Public militaryDischargeDateField As String = "DischargeDate"
    Public militaryCommentsField As String = ""

    'marriage/vitals stuff

    Private sLastImageFile = ""
    ''' <summary>
    ''' Private last-seen values; sLastImageFile just above and these two are declared without As
    ''' and are therefore Object.
    ''' </summary>
    Private sLastDocNum = ""
    Private sLastBusName = ""
    ''' <summary>
    ''' Last document id and running record count, both zero at start and kept at module level
    ''' between calls.
    ''' </summary>
    Private iLastDocID As Integer = 0
    Private docRecCount As Integer = 0

    ''' <summary>
    ''' Reads each distinct instrument code and name pair from the source and passes it to
    ''' ProcessInstruments. conSrc must already be open: the adapter's Fill opens and closes a
    ''' closed connection by itself, but ExecuteReader throws on a closed one. Rows are processed
    ''' one at a time until the reader runs out or the Cancel box on frmMain is ticked.
    ''' </summary>
    Sub ConvertInstruments(ByVal conSrc As Odbc.OdbcConnection, ByVal sqlDestConnection As SqlClient.SqlConnection)

        Dim table As New DataTable
        Dim iNumOfRows As Integer
        Dim myStatus As Status
        Dim dataReader As Odbc.OdbcDataReader
        Dim tableName As String = String.Empty
        Dim commandText As String

        ' Declared As Object, so the command and adapter members are bound at run time. That is
        ' why the lowercase executeReader call further down still resolves: late-bound member
        ' names ignore case.
        Dim odbcSrcCommand As Object = New Odbc.OdbcCommand
        Dim adp As Object = New Odbc.OdbcDataAdapter

        ' Under the text-file source this is a .csv file name, which becomes the FROM target of
        ' the query.
        tableName = instrumentsTable

        odbcSrcCommand.Connection = conSrc

        ' Emptied before any rows are read, so the lists only reflect the current call.
        instrumentCodeList.Clear()
        instrumentNameList.Clear()

        ' With the current settings this builds: SELECT distinct DocCode,DocDesc FROM lrpcoi.csv
        ' ORDER BY DocCode,DocDesc. DISTINCT applies to the pair, so a code listed with two
        ' different names gives two rows, and ordering by code and then name keeps those rows next
        ' to each other.
        commandText = "SELECT distinct " & instrumentCodeField & "," & instrumentNameField _
                        & " FROM " & tableName _
                        & " ORDER BY " & instrumentCodeField & "," & instrumentNameField

        odbcSrcCommand.CommandText = commandText

        ' The same command is used twice. First the adapter loads every row into table only to
        ' learn the count; then the command runs again below as a reader for row-by-row work. The
        ' query therefore runs against the source two times.
        adp.SelectCommand = odbcSrcCommand
        adp.Fill(table)

        ' Example: if the source holds 40 distinct code and name pairs, iNumOfRows is 40. That
        ' total is fixed before any row is processed.
        iNumOfRows = table.Rows.Count

        ' The Status is built with the row total and advanced once per row in the loop below.
        myStatus = New Status(iNumOfRows)
        ' Executed before the Try, so if this call throws there is no reader and the Finally block
        ' below is never entered.
        dataReader = odbcSrcCommand.executeReader

        Try
            ' And evaluates both sides, so Read has already advanced the reader before the Cancel
            ' box is checked. When Cancel is ticked, that row is read but not processed. The box
            ' is rechecked on every pass, so cancelling takes effect between rows.
            While dataReader.Read And Not frmMain.CheckBoxCancel.Checked

                ' The count advances before ProcessInstruments runs, so a row that throws has
                ' still been counted.
                myStatus.incrementCount()

                ' ProcessInstruments receives the reader positioned on the current row, the
                ' destination connection and the Status.
                ProcessInstruments(dataReader, sqlDestConnection, myStatus)

            End While
        Finally
            ' The reader is closed before the command is disposed, also when a row throws, leaving
            ' conSrc free for the next conversion step. That step can then run its own reader on
            ' the same connection.
            dataReader.Close()

            ' Only the command is disposed here. conSrc and sqlDestConnection are left
            ' open for the caller, which owns them and may reuse them for further conversions.
            odbcSrcCommand.Dispose()
        End Try


    End Sub

End Module
