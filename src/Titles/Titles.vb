' Converts rows of the source titles and title-liens tables into Title and TitleLien rows in the
' destination database, one row per callback from ConvertSourceRows. A title row is read field by
' field into a new TitlesValidator, and whatever Validate returns is stored. A lien row is built
' directly and tied to a title already in the destination by its title number, so ConvertTitles
' has to run before ConvertTitleLiens. Per-field problems gathered by the typed readers are saved
' in one batch after each row. Exceptions and liens without a title go straight to
' WriteConversionLog, and the run moves on.
Imports System.Data.SqlClient
Imports ConversionStorage.Domain
Imports ZENRATOR.Titles.Domain

''' <summary>
''' The Titles and Title Liens sections of Convert. Titles are read from titlesTable through
''' TitlesValidator and stored by CSA.Titles.DataManager; title liens are read from titleLiensTable
''' and stored against the title with their title number. Field names are modMain's settings.
''' </summary>
Module Titles

    ''' <summary>
    ''' sqlDestConnection is only used here for GetDocID lookups. The title itself is stored by
    ''' DataManager over a connection it opens per call, so DataManager.InitializeConnection must
    ''' have been called before this runs.
    ''' </summary>
    Public Sub ConvertTitles(conSrc As Object, sqlDestConnection As SqlConnection)
        ConvertSourceRows(conSrc, titlesTable, Sub(row, status) ProcessTitleRecords(row, sqlDestConnection, status))
    End Sub

    ''' <summary>
    ''' Each lien finds its title by querying the destination database, so liens whose titles have
    ''' not been converted yet are logged as invalid entries and dropped, not retried later.
    ''' </summary>
    Public Sub ConvertTitleLiens(conSrc As Object, sqlDestConnection As SqlConnection)
        ConvertSourceRows(conSrc, titleLiensTable, Sub(row, status) ProcessTitleLienRecords(row, sqlDestConnection, status))
    End Sub

    ''' <summary>
    ''' Builds one Title from a source row with a fresh TitlesValidator (it keeps values between
    ''' records) and stores it. A row without a title number is skipped; a failure, such as a
    ''' number or city over 20 characters, is logged and the run goes on.
    ''' </summary>
    Sub ProcessTitleRecords(dr As Object, sqlDestConnection As SqlConnection, status As Status)
        ' Per-row entries from the typed field readers and the name setters. They are saved after
        ' the Try block, so entries gathered before an exception are kept too.
        Dim logs As New List(Of ConversionLog)
        ' Handed to every typed reader. Its DocNumber is set to the title number before any of
        ' them runs, so their entries name this title.
        Dim logTemplate As New ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.Titles.ToString}
        ' Declared outside the Try so the Catch can still log which title failed; it stays empty
        ' if reading the number field itself throws.
        Dim titleNumber As String = String.Empty

        Try
            titleNumber = GetDataField(dr, titleNumberField)
            logTemplate.DocNumber = titleNumber
            status.UpdateStatus("Converting title " & titleNumber, False)

            Dim validator As New TitlesValidator
            validator.setTitleNumber(titleNumber)
            validator.setTypeCode(GetDataField(dr, titleTypeCodeField))
            ' Document linking is optional. With no doc-number field configured, no lookup is made
            ' at all, and a lookup that returns 0 or less leaves the validator without a DocID.
            If Not String.IsNullOrEmpty(titleDocNumberField) Then
                Dim docID As Integer = GetDocID(sqlDestConnection, GetDataField(dr, titleDocNumberField))
                If docID > 0 Then validator.setDocID(docID)
            End If
            ' Only a date that is present is passed on, so a blank issue date leaves the
            ' validator's value unset instead of sending a default date.
            Dim issued As Date? = GetDataFieldAsDateTime(dr, titleIssueDateField, logs, logTemplate)
            If issued.HasValue Then validator.setIssueDateTime(issued.Value)
            validator.setColor1(GetDataField(dr, titleColor1Field))
            validator.setColor2(GetDataField(dr, titleColor2Field))
            validator.setMake1(GetDataField(dr, titleMake1Field))
            validator.setMake2(GetDataField(dr, titleMake2Field))
            validator.setYear(GetDataField(dr, titleYearField))
            validator.setBody(GetDataField(dr, titleBodyField))
            validator.setModel(GetDataField(dr, titleModelField))
            validator.setVIN(GetDataField(dr, titleVINField))
            validator.setNewUsed(GetDataField(dr, titleNewUsedField))
            validator.setFactoryPrice(GetDataFieldAsDecimal(dr, titleFactoryPriceField, logs, logTemplate))
            validator.setState(GetDataField(dr, titleStateField))
            validator.setCounty(GetDataField(dr, titleCountryField))
            validator.setPriorTitle(GetDataField(dr, titlePriorTitleField))
            validator.setOdometerRead(GetDataField(dr, titleOdometerReadField))
            validator.setOdometerFlag(GetDataField(dr, titleOdometerFlagField))
            validator.setSaleTaxNumber(GetDataField(dr, titleSalesTaxNumberField))
            validator.setFee(GetDataFieldAsDecimal(dr, titleFeeField, logs, logTemplate))
            validator.setBranded(GetDataField(dr, titleBrandedField))
            validator.setBrandAlpha(GetDataField(dr, titleBrandAlphaField))
            validator.setBrandCode(GetDataField(dr, titleBrandCodeField))
            validator.setJTWROS(GetDataField(dr, titleJTWROSField))
            validator.setNotes1(GetDataField(dr, titleNotes1Field))
            validator.setNotes2(GetDataField(dr, titleNotes2Field))
            validator.setNotes3(GetDataField(dr, titleNotes3Field))
            validator.setWeight(GetDataField(dr, titleWeightField))
            validator.setCancelledDescription(GetDataField(dr, titleCancelledDescField))
            ' Unlike the issue date, these four dates use GetValueOrDefault, so a missing date
            ' reaches the validator as Date.MinValue (1 January of year 1) rather than being
            ' skipped.
            validator.setCancelledDate(GetDataFieldAsDate(dr, titleCancelledDateField, logs, logTemplate).GetValueOrDefault())
            validator.setPurchaseDate(GetDataFieldAsDate(dr, titlePurchaseDateField, logs, logTemplate).GetValueOrDefault())
            validator.setEnteredDate(GetDataFieldAsDate(dr, titleEnteredDateField, logs, logTemplate).GetValueOrDefault())
            validator.setPaid(GetDataField(dr, titlePaidField))
            validator.setPaidDate(GetDataFieldAsDate(dr, titlePaidDateField, logs, logTemplate).GetValueOrDefault())
            validator.setRefundFlag(GetDataField(dr, titleRefundFlagField))
            validator.setDuplicateNumber(GetDataField(dr, titleDuplicateNumberField))
            validator.setInLieuOf(GetDataField(dr, titleInLieuOfField))
            validator.setTrust1(GetDataField(dr, titleTrust1Field))
            validator.setTrust2(GetDataField(dr, titleTrust2Field))
            validator.setTrust3(GetDataField(dr, titleTrust3Field))
            validator.setTrust4(GetDataField(dr, titleTrust4Field))
            validator.setComments1(GetDataField(dr, titleComments1Field))
            validator.setComments2(GetDataField(dr, titleComments2Field))
            validator.setCommments3(GetDataField(dr, titleComments3Field))
            validator.setGUIComments(GetDataField(dr, titleGUICommentsField))
            validator.setReturnToName(GetDataField(dr, titleReturnToNameField))
            validator.setReturnToAddr1(GetDataField(dr, titleReturnToAddr1Field))
            validator.setReturnToAddr2(GetDataField(dr, titleReturnToAddr2Field))
            validator.setReturnToAddr3(GetDataField(dr, titleReturnToAddr3Field))
            validator.setReturnToCity(GetDataField(dr, titleReturnToCityField))
            validator.setReturnToState(GetDataField(dr, titleReturnToStateField))
            validator.setReturntoZip(GetDataField(dr, titleReturnToZipField))
            validator.setReturnToPhone(GetDataField(dr, titleReturnToPhoneField))
            validator.setVesselType(GetDataField(dr, titleVesselTypeField))
            validator.setHullType(GetDataField(dr, titleHullTypeField))
            validator.setPropType(GetDataField(dr, titlePropTypeField))
            validator.setEngineType(GetDataField(dr, titleEngineTypeField))
            validator.setPhoneNumber(GetDataField(dr, titlePhoneNumberField))
            ' The owner and seller name setters also get the title number and this row's logs
            ' list, so the entries they add are tied to this title and saved with the rest.
            validator.setOwnerName(GetDataField(dr, titleOwnerNameField), titleNumber, logs)
            validator.setOwner2Name(GetDataField(dr, titleOwner2NameField), titleNumber, logs)
            validator.setOwnerAddr1(GetDataField(dr, titleOwnerAddr1Field))
            validator.setOwnerAddr2(GetDataField(dr, titleOwnerAddr2Field))
            validator.setOwnerCity(GetDataField(dr, titleOwnerCityField))
            validator.setOwnerState(GetDataField(dr, titleOwnerStateField))
            validator.setOwnerZip(GetDataField(dr, titleOwnerZipField))
            validator.setSellerName(GetDataField(dr, titleSellerNameField), titleNumber, logs)
            validator.setSeller2Name(GetDataField(dr, titleSeller2NameField), titleNumber, logs)
            validator.setSellerAddr1(GetDataField(dr, titleSellerAddr1Field))
            validator.setSellerAddr2(GetDataField(dr, titleSellerAddr2Field))
            validator.setSellerCity(GetDataField(dr, titleSellerCityField))
            validator.setSellerState(GetDataField(dr, titleSellerStateField))
            validator.setSellerZip(GetDataField(dr, titleSellerZipField))

            ' When Validate returns Nothing, nothing is stored and nothing is thrown; entries
            ' already in logs are still saved below.
            Dim title As Title = validator.Validate()
            If title IsNot Nothing Then CSA.Titles.DataManager.StoreTitle(title)

        Catch ex As Exception
            ' The exception is not rethrown, so one bad row does not end the conversion. Only the
            ' title number identifies the row here, and the inner exception's full text is
            ' included when there is one.
            WriteConversionLog(0, titleNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty),
                               "Exception occurred writing title record", GlobalMethods.ConversionSections.Titles.ToString, GlobalMethods.EventType.Exception.ToString)
        End Try

        ' This runs whether or not the Try failed, and makes no call for a row with no entries.
        If logs.Any() Then
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
        End If
    End Sub

    ''' <summary>
    ''' Stores one source row as a TitleLien of the latest title with its title number. A lien
    ''' whose title is not found, and any failure, is logged and skipped.
    ''' </summary>
    Sub ProcessTitleLienRecords(dr As Object, sqlDestConnection As SqlConnection, status As Status)
        ' Same pattern as for titles: entries from the typed readers collect here and are saved
        ' after the Try block, even when the row fails.
        Dim logs As New List(Of ConversionLog)
        Dim logTemplate As New ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.TitleLiens.ToString}
        Dim titleNumber As String = String.Empty

        Try
            ' The only link between a lien and its title is this number, so it must match the
            ' title's Number exactly.
            titleNumber = GetDataField(dr, titleLienTitleNumberField)
            logTemplate.DocNumber = titleNumber
            status.UpdateStatus("Converting liens for title " & titleNumber, False)

            ' Queried once per lien row over a new DataManager connection. When several titles
            ' share the number, the highest ID wins, and 0 means no title matched.
            Dim titleID As Integer = CSA.Titles.DataManager.GetTitleID(titleNumber)
            If titleID > 0 Then
                Dim docID As Integer = 0
                ' 0 stands for no document and is turned into Nothing for DocID below.
                If Not String.IsNullOrEmpty(titleLienDocNumberField) Then docID = GetDocID(sqlDestConnection, GetDataField(dr, titleLienDocNumberField))
                ' CType(Nothing, Integer?) is needed because If(docID > 0, docID, Nothing) would
                ' infer Integer and store 0 instead of Nothing. Unlike titles, liens bypass any
                ' validator, so their string fields are stored just as GetDataField returns them.
                Dim lien As New TitleLien With {.TitleID = titleID, .Number = GetDataField(dr, titleLienNumberField),
                    .Line1 = GetDataField(dr, titleLienLine1Field), .Line2 = GetDataField(dr, titleLienLine2Field),
                    .Line3 = GetDataField(dr, titleLienLine3Field), .Line4 = GetDataField(dr, titleLienLine4Field),
                    .Released = GetDataFieldAsBoolean(dr, titleLienReleasedField, logs, logTemplate),
                    .ReleaseDateTime = GetDataFieldAsDate(dr, titleLienReleaseDateField, logs, logTemplate),
                    .Notes = GetDataField(dr, titleLienNotesField), .DocID = If(docID > 0, docID, CType(Nothing, Integer?)),
                    .Amount = GetDataFieldAsDecimal(dr, titleLienAmountField, logs, logTemplate),
                    .Pages = GetDataFieldAsInteger(dr, titleLienPagesField, logs, logTemplate),
                    .LienHolder = GetDataField(dr, titleLienHolderField),
                    .NumberOfTitles = GetDataFieldAsInteger(dr, titleLienNumberOfTitlesField, logs, logTemplate)}
                CSA.Titles.DataManager.StoreTitleLien(lien)
            Else
                ' Logged as an invalid entry rather than an exception; the row is simply not
                ' stored.
                WriteConversionLog(0, titleNumber, String.Empty, String.Empty, "No title found for title# " & titleNumber, String.Empty, "Unable to find title for lien",
                                   GlobalMethods.ConversionSections.TitleLiens.ToString, GlobalMethods.EventType.Invalid_Entry.ToString)
            End If

        Catch ex As Exception
            ' Not rethrown, so the next lien row is still processed; the title number, if it was
            ' read, identifies the failing row.
            WriteConversionLog(0, titleNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty),
                               "Exception occurred writing title lien record", GlobalMethods.ConversionSections.TitleLiens.ToString, GlobalMethods.EventType.Exception.ToString)
        End Try

        If logs.Any() Then
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
        End If
    End Sub
End Module
