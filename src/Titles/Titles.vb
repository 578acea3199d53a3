Imports System.Data.SqlClient
Imports ConversionStorage.Domain
Imports ZENRATOR.Titles.Domain

''' <summary>
''' The Titles and Title Liens sections of Convert. Titles are read from titlesTable through
''' TitlesValidator and stored by CSA.Titles.DataManager; title liens are read from titleLiensTable
''' and stored against the title with their title number. Field names are modMain's settings.
''' </summary>
Module Titles

    Public Sub ConvertTitles(conSrc As Object, sqlDestConnection As SqlConnection)
        ConvertSourceRows(conSrc, titlesTable, Sub(row, status) ProcessTitleRecords(row, sqlDestConnection, status))
    End Sub

    Public Sub ConvertTitleLiens(conSrc As Object, sqlDestConnection As SqlConnection)
        ConvertSourceRows(conSrc, titleLiensTable, Sub(row, status) ProcessTitleLienRecords(row, sqlDestConnection, status))
    End Sub

    ''' <summary>
    ''' Builds one Title from a source row with a fresh TitlesValidator (it keeps values between
    ''' records) and stores it. A row without a title number is skipped; a failure, such as a
    ''' number or city over 20 characters, is logged and the run goes on.
    ''' </summary>
    Sub ProcessTitleRecords(dr As Object, sqlDestConnection As SqlConnection, status As Status)
        Dim logs As New List(Of ConversionLog)
        Dim logTemplate As New ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.Titles.ToString}
        Dim titleNumber As String = String.Empty
        Dim f = Function(field As String) GetDataField(dr, field)
        Dim d = Function(field As String) GetDataFieldAsDate(dr, field, logs, logTemplate).GetValueOrDefault()

        Try
            titleNumber = f(titleNumberField)
            logTemplate.DocNumber = titleNumber
            status.UpdateStatus("Converting title " & titleNumber, False)

            Dim v As New TitlesValidator
            v.setTitleNumber(titleNumber)
            v.setTypeCode(f(titleTypeCodeField))
            If Not String.IsNullOrEmpty(titleDocNumberField) Then
                Dim docID As Integer = GetDocID(sqlDestConnection, f(titleDocNumberField))
                If docID > 0 Then v.setDocID(docID)
            End If
            Dim issued As Date? = GetDataFieldAsDateTime(dr, titleIssueDateField, logs, logTemplate)
            If issued.HasValue Then v.setIssueDateTime(issued.Value)
            v.setColor1(f(titleColor1Field)) : v.setColor2(f(titleColor2Field))
            v.setMake1(f(titleMake1Field)) : v.setMake2(f(titleMake2Field))
            v.setYear(f(titleYearField)) : v.setBody(f(titleBodyField)) : v.setModel(f(titleModelField)) : v.setVIN(f(titleVINField))
            v.setNewUsed(f(titleNewUsedField))
            v.setFactoryPrice(GetDataFieldAsDecimal(dr, titleFactoryPriceField, logs, logTemplate))
            v.setState(f(titleStateField)) : v.setCounty(f(titleCountryField)) : v.setPriorTitle(f(titlePriorTitleField))
            v.setOdometerRead(f(titleOdometerReadField)) : v.setOdometerFlag(f(titleOdometerFlagField))
            v.setSaleTaxNumber(f(titleSalesTaxNumberField))
            v.setFee(GetDataFieldAsDecimal(dr, titleFeeField, logs, logTemplate))
            v.setBranded(f(titleBrandedField)) : v.setBrandAlpha(f(titleBrandAlphaField)) : v.setBrandCode(f(titleBrandCodeField))
            v.setJTWROS(f(titleJTWROSField))
            v.setNotes1(f(titleNotes1Field)) : v.setNotes2(f(titleNotes2Field)) : v.setNotes3(f(titleNotes3Field))
            v.setWeight(f(titleWeightField))
            v.setCancelledDescription(f(titleCancelledDescField)) : v.setCancelledDate(d(titleCancelledDateField))
            v.setPurchaseDate(d(titlePurchaseDateField)) : v.setEnteredDate(d(titleEnteredDateField))
            v.setPaid(f(titlePaidField)) : v.setPaidDate(d(titlePaidDateField)) : v.setRefundFlag(f(titleRefundFlagField))
            v.setDuplicateNumber(f(titleDuplicateNumberField)) : v.setInLieuOf(f(titleInLieuOfField))
            v.setTrust1(f(titleTrust1Field)) : v.setTrust2(f(titleTrust2Field)) : v.setTrust3(f(titleTrust3Field)) : v.setTrust4(f(titleTrust4Field))
            v.setComments1(f(titleComments1Field)) : v.setComments2(f(titleComments2Field)) : v.setCommments3(f(titleComments3Field))
            v.setGUIComments(f(titleGUICommentsField))
            v.setReturnToName(f(titleReturnToNameField)) : v.setReturnToAddr1(f(titleReturnToAddr1Field)) : v.setReturnToAddr2(f(titleReturnToAddr2Field))
            v.setReturnToAddr3(f(titleReturnToAddr3Field)) : v.setReturnToCity(f(titleReturnToCityField)) : v.setReturnToState(f(titleReturnToStateField))
            v.setReturntoZip(f(titleReturnToZipField)) : v.setReturnToPhone(f(titleReturnToPhoneField))
            v.setVesselType(f(titleVesselTypeField)) : v.setHullType(f(titleHullTypeField)) : v.setPropType(f(titlePropTypeField)) : v.setEngineType(f(titleEngineTypeField))
            v.setPhoneNumber(f(titlePhoneNumberField))
            v.setOwnerName(f(titleOwnerNameField), titleNumber, logs) : v.setOwner2Name(f(titleOwner2NameField), titleNumber, logs)
            v.setOwnerAddr1(f(titleOwnerAddr1Field)) : v.setOwnerAddr2(f(titleOwnerAddr2Field))
            v.setOwnerCity(f(titleOwnerCityField)) : v.setOwnerState(f(titleOwnerStateField)) : v.setOwnerZip(f(titleOwnerZipField))
            v.setSellerName(f(titleSellerNameField), titleNumber, logs) : v.setSeller2Name(f(titleSeller2NameField), titleNumber, logs)
            v.setSellerAddr1(f(titleSellerAddr1Field)) : v.setSellerAddr2(f(titleSellerAddr2Field))
            v.setSellerCity(f(titleSellerCityField)) : v.setSellerState(f(titleSellerStateField)) : v.setSellerZip(f(titleSellerZipField))

            Dim title As Title = v.Validate()
            If title IsNot Nothing Then CSA.Titles.DataManager.StoreTitle(title)

        Catch ex As Exception
            WriteConversionLog(0, titleNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty),
                               "Exception occurred writing title record", GlobalMethods.ConversionSections.Titles.ToString, GlobalMethods.EventType.Exception.ToString)
        End Try

        If logs.Any() Then
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
        End If
    End Sub

    ''' <summary>
    ''' Stores one source row as a TitleLien of the latest title with its title number. A lien
    ''' whose title is not found, and any failure, is logged and skipped.
    ''' </summary>
    Sub ProcessTitleLienRecords(dr As Object, sqlDestConnection As SqlConnection, status As Status)
        Dim logs As New List(Of ConversionLog)
        Dim logTemplate As New ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.TitleLiens.ToString}
        Dim titleNumber As String = String.Empty

        Try
            titleNumber = GetDataField(dr, titleLienTitleNumberField)
            logTemplate.DocNumber = titleNumber
            status.UpdateStatus("Converting liens for title " & titleNumber, False)

            Dim titleID As Integer = CSA.Titles.DataManager.GetTitleID(titleNumber)
            If titleID > 0 Then
                Dim docID As Integer = 0
                If Not String.IsNullOrEmpty(titleLienDocNumberField) Then docID = GetDocID(sqlDestConnection, GetDataField(dr, titleLienDocNumberField))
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
                WriteConversionLog(0, titleNumber, String.Empty, String.Empty, "No title found for title# " & titleNumber, String.Empty, "Unable to find title for lien",
                                   GlobalMethods.ConversionSections.TitleLiens.ToString, GlobalMethods.EventType.Invalid_Entry.ToString)
            End If

        Catch ex As Exception
            WriteConversionLog(0, titleNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty),
                               "Exception occurred writing title lien record", GlobalMethods.ConversionSections.TitleLiens.ToString, GlobalMethods.EventType.Exception.ToString)
        End Try

        If logs.Any() Then
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
        End If
    End Sub
End Module
