' Collects the fields of one title record through separate setter calls, normalising some values
' on the way in, and then builds a ZENRATOR.Titles.Domain.Title from them in Validate. Setters
' store either raw strings or typed nullable values in private fields. A few of them enforce
' lengths, either by throwing ArgumentOutOfRangeException or by cutting the value to 40 characters
' and adding a Truncation entry to a ConversionLog list the caller supplies. Setters can run in
' any order, but Validate must come last, because it reads the fields as they stand at that moment
' and never resets them. With Option Compare Text, every string =, <> and > in the class compares
' text without regard to case.
Option Compare Text

Imports ConversionStorage
Imports ConversionStorage.Domain

Public Class TitlesValidator
   ' instantiate the fields and default them to empty strings
   Private titleNum As String = String.Empty, docNum As String = String.Empty
   ''' <summary>
   ''' The Date? and Decimal? fields start as Nothing, and Validate copies that Nothing straight
   ''' into the Title when the matching setter was never called. Dates that go through the 1900
   ''' check are also copied as Nothing when that check rejects them. dtIssueDate is the one date
   ''' taken from its setter without that check.
   ''' </summary>
   Private docID As Integer?, issueDate As String = String.Empty, issueTime As String = String.Empty, dtIssueDate As Date?
   ''' <summary>
   ''' sYear stays a string here and becomes a number only in Validate, where Val and CInt turn an
   ''' empty or non-numeric year into 0.
   ''' </summary>
   Private make As String = String.Empty, make2 As String = String.Empty, model As String = String.Empty, sYear As String = String.Empty, sVin As String = String.Empty
   Private bodyStyle As String = String.Empty, newOrUsed As String = String.Empty
   ''' <summary>
   ''' setState writes sState rather than state, and Validate reads sState for the Title's State.
   ''' odometerRead is a string, and its text decides which Validate branch builds the Title.
   ''' </summary>
   Private factoryPrice As String = String.Empty, dFactoryPrice As Decimal?, state As String = String.Empty, priorTitle As String = String.Empty, odometerRead As String = String.Empty, odometerFlag As String = String.Empty
   ''' <summary>
   ''' dFees drives two Title members: Fee gets it as is, and NoCharge is derived from whether it is
   ''' above zero. The country field is filled by setCounty.
   ''' </summary>
   Private purchaseDate As String = String.Empty, dtPurchaseDate As Date?, fees As String = String.Empty, dFees As Decimal?, sState As String = String.Empty, country As String = String.Empty
   Private damageDisclosure As String = String.Empty, duplicateNum As String = String.Empty
   Private vesselType As String = String.Empty, hullType As String = String.Empty, propType As String = String.Empty, engineType As String = String.Empty, bodyType As String = String.Empty, color1 As String = String.Empty, color2 As String = String.Empty
   Private cancelled As String = String.Empty, cancelledDesc As String = String.Empty, cancelDate As String = String.Empty, dtCancelDate As Date?
   Private sellerName As String = String.Empty, sellerName2 As String = String.Empty, sellerAddr1 As String = String.Empty, sellerAddr2 As String = String.Empty, sellerCity As String = String.Empty, sellerState As String = String.Empty, sellerZip As String = String.Empty, sellerZipPlus As String = String.Empty
   Private ownerName As String = String.Empty, owner2Name As String = String.Empty, ownerAddr1 As String = String.Empty, ownerAddr2 As String = String.Empty, ownerCity As String = String.Empty, ownerState As String = String.Empty, ownerZip As String = String.Empty, ownerZipPlus As String = String.Empty
   Private salesTax As String = String.Empty, vinInspect As String = String.Empty
   ''' <summary>
   ''' weight is compared as text in Validate to choose a branch and converted with Val only for the
   ''' Weight value. guiComments builds up across setGUIComments calls rather than being replaced.
   ''' </summary>
   Private notes As String = String.Empty, notes2 As String = String.Empty, notes3 As String = String.Empty, released As String = String.Empty, weight As String = String.Empty, jtwros As String = String.Empty, guiComments As String = String.Empty
   ''' <summary>
   ''' brandCodeId starts at 1, not 0, so a Title built without a setBrandCodeId call carries
   ''' BrandCodeId 1. brandCode is kept as text and converted with Val in Validate, so "" gives 0.
   ''' </summary>
   Private branded As String = String.Empty, brandAlpha As String = String.Empty, brandCode As String = String.Empty, brandCodeId As Integer = 1
   Private nr As String = String.Empty, titleType As String = String.Empty
   Private enterDate As String = String.Empty, dtEnterDate As Date?, outName As String = String.Empty, outAddr1 As String = String.Empty, outAddr2 As String = String.Empty, outCity As String = String.Empty, outState As String = String.Empty, outZip As String = String.Empty, outZipPlus As String = String.Empty, inName As String = String.Empty, interfaceFlag As String = String.Empty
   ''' <summary>
   ''' paidStatus is only tested for emptiness when the Title's Paid flag is set, so its actual
   ''' letters do not matter.
   ''' </summary>
   Private paidDate As String = String.Empty, paidTime As String = String.Empty, dtPaidDate As Date?, paidOper As String = String.Empty, paidStatus As String = String.Empty, refundFlag As String = String.Empty, ttlStatus As String = String.Empty, changeDue As String = String.Empty, checkNum As String = String.Empty, checkAmt As String = String.Empty, coinAmt As String = String.Empty, currAmt As String = String.Empty, otherAmt As String = String.Empty
   Private inLieuOf As String = String.Empty, trust1 As String = String.Empty, trust2 As String = String.Empty, trust3 As String = String.Empty, trust4 As String = String.Empty, comment1 As String = String.Empty, comment2 As String = String.Empty, comment3 As String = String.Empty
   ''' <summary>
   ''' dtMailedDate is filled by setReturnDate, and mailedTo holds the return-to name from
   ''' setReturnToName. Validate passes both on under ReturnTo names.
   ''' </summary>
   Private mailedTo As String = String.Empty, mailInPerson As String = String.Empty, mailedDate As String = String.Empty, dtMailedDate As Date?, mailedToName As String = String.Empty, mailedToAddr1 As String = String.Empty, mailedToAddr2 As String = String.Empty, mailedToAddr3 As String = String.Empty, mailedToCity As String = String.Empty, mailedToState As String = String.Empty, mailedToZip As String = String.Empty, mailedToZipPlus As String = String.Empty, mailedToPhone As String = String.Empty
   Private phoneNumber As String = String.Empty

   Private titleId As Integer?, lNumber As String = String.Empty, line1 As String = String.Empty, line2 As String = String.Empty, line3 As String = String.Empty, line4 As String = String.Empty, lReleased As Boolean = False, lReleaseDateTime As Date?, lNotes As String = String.Empty,
         lDocID As Integer?, lAmount As Decimal = 0, lPages As Integer = 0, lienHolder As String = String.Empty, lNumberOfTitles As Integer?

   ''' <summary>
   ''' If the number is more than 20 characters it throws an exception. Otherwise it sets
   ''' the number in the model.
   ''' </summary>
   ''' <param name="num"></param>
   Public Sub setTitleNumber(ByVal num As String)
      ' A number of exactly 20 characters is accepted. Unlike the name setters, nothing is
      ' truncated or logged here. The exception goes to the caller and titleNum keeps whatever it
      ' held before, which matters because Validate returns Nothing while titleNum is empty.
      If num.Length > 20 Then
         Throw New ArgumentOutOfRangeException("TitleNumber", "title number must be 20 characters or fewer")
      Else
         titleNum = num
      End If
   End Sub

   Public Sub setTypeCode(ByVal cd As String)
      ' ToUpper together with text comparison means "w" and "W" both store "W". Every other code,
      ' including an empty string, becomes "R", so after this call TypeCode can only be one of
      ' those two letters. If the method is never called, titleType stays empty.
      If cd.ToUpper <> "W" Then
         titleType = "R"
      Else
         titleType = cd.ToUpper
      End If
   End Sub

   Public Sub setDocNum(ByVal doc As String)
      docNum = doc
   End Sub

   Public Sub setDocID(ByVal id As Integer)
      ' Stored as Integer? and copied to the Title's DocID. Until this is called, the Title gets
      ' Nothing there.
      docID = id
   End Sub

   Public Sub setIssueDateTime(ByVal dateTime As Date)
      ' No lower-bound check applies here, unlike the other date setters, so Date's default value
      ' would be passed through to IssueDate unchanged.
      dtIssueDate = dateTime
   End Sub

   Public Sub setColor1(ByVal clr As String)
      color1 = clr
   End Sub

   Public Sub setColor2(ByVal clr As String)
      color2 = clr
   End Sub

   Public Sub setMake1(ByVal mk As String)
      make = mk
   End Sub

   Public Sub setMake2(ByVal mk As String)
      make2 = mk
   End Sub

   Public Sub setYear(ByVal yr As String)
      sYear = yr
   End Sub

   Public Sub setBody(ByVal bdy As String)
      bodyType = bdy
   End Sub

   Public Sub setModel(ByVal mdl As String)
      model = mdl
   End Sub

   Public Sub setVIN(ByVal vin As String)
      sVin = vin
   End Sub

   Public Sub setNewUsed(ByVal n As String)
      ' Stored in upper case. Validate sets IsNew only when this equals "N", so "n" or "N" give
      ' True and "U", "" or any other value give False.
      newOrUsed = n.ToUpper
   End Sub

   Public Sub setFactoryPrice(ByVal fp As Decimal)
      ' Kept as Decimal? and copied to FactoryPrice as is. If this is never called, FactoryPrice
      ' is Nothing.
      dFactoryPrice = fp
   End Sub

   Public Sub setState(ByVal st As String)
      sState = st
   End Sub

   Public Sub setCounty(ByVal cntry As String)
      ' The value goes into the country field, which Validate hands on as the Title's Country.
      country = cntry
   End Sub

   Public Sub setOwnerName(ByVal nm As String, ByVal tn As String, ByVal logs As List(Of ConversionLog))
      ' Names longer than 40 characters are cut to their first 40 and the change is recorded. For
      ' a 52-character name, ownerName keeps characters 1 to 40, and one log entry holds the full
      ' 52 characters as OriginalValue and the 40-character result as NewValue. A name of exactly
      ' 40 passes unchanged and adds no entry.
      If nm.Length > 40 Then
         ' DocNumber takes the tn argument, while DocID is written as 0 whatever setDocID
         ' received. The entry goes into the caller's list, so one list can gather truncations
         ' from many records.
         Dim log As New ConversionLog With {.DocNumber = tn, .DocID = 0, .OriginalValue = nm, .NewValue = nm.Substring(0, 40),
             .Exception = String.Empty, .InnerException = String.Empty,
             .Comment = "Owner name too long to fit", .ConversionSection = GlobalMethods.ConversionSections.Titles.ToString, .Type = GlobalMethods.EventType.Truncation.ToString}
         ownerName = nm.Substring(0, 40)
         logs.Add(log)
      Else
         ownerName = nm
      End If
   End Sub

   Public Sub setOwner2Name(ByVal nm As String, ByVal tn As String, ByVal logs As List(Of ConversionLog))
      ' Same 40-character cut and Truncation entry as setOwnerName, with its own Comment text,
      ' stored in owner2Name.
      If nm.Length > 40 Then
         Dim log As New ConversionLog With {.DocNumber = tn, .DocID = 0, .OriginalValue = nm, .NewValue = nm.Substring(0, 40),
             .Exception = String.Empty, .InnerException = String.Empty,
             .Comment = "Owner 2 name too long to fit", .ConversionSection = GlobalMethods.ConversionSections.Titles.ToString, .Type = GlobalMethods.EventType.Truncation.ToString}
         owner2Name = nm.Substring(0, 40)
         logs.Add(log)
      Else
         owner2Name = nm
      End If
   End Sub

   Public Sub setOwnerAddr1(ByVal addrs As String)
      ownerAddr1 = addrs
   End Sub

   Public Sub setOwnerAddr2(ByVal addrs As String)
      ownerAddr2 = addrs
   End Sub

   Public Sub setOwnerCity(ByVal city As String)
      ' A city over 20 characters is rejected, not truncated: this throws with parameter name
      ' OwnerCity and writes no log entry. A 21-character city throws, while a 20-character one is
      ' stored.
      If city.Length > 20 Then
         Throw New ArgumentOutOfRangeException("OwnerCity", "Owner city must be 20 characters or fewer")
      Else
         ownerCity = city
      End If
   End Sub

   Public Sub setOwnerState(ByVal st As String)
      ownerState = st
   End Sub

   Public Sub setOwnerZip(ByVal zip As String)
      ownerZip = zip
   End Sub

   Public Sub setSellerName(ByVal nm As String, ByVal tn As String, ByVal logs As List(Of ConversionLog))
      ' Same 40-character cut and logging rule as the owner name setters, applied to sellerName.
      If nm.Length > 40 Then
         Dim log As New ConversionLog With {.DocNumber = tn, .DocID = 0, .OriginalValue = nm, .NewValue = nm.Substring(0, 40),
             .Exception = String.Empty, .InnerException = String.Empty,
             .Comment = "Seller name too long to fit", .ConversionSection = GlobalMethods.ConversionSections.Titles.ToString, .Type = GlobalMethods.EventType.Truncation.ToString}
         sellerName = nm.Substring(0, 40)
         logs.Add(log)
      Else
         sellerName = nm
      End If
   End Sub

   Public Sub setSeller2Name(ByVal nm As String, ByVal tn As String, ByVal logs As List(Of ConversionLog))
      ' Same 40-character rule again; the result lands in sellerName2, which Validate maps to
      ' SellerName2.
      If nm.Length > 40 Then
         Dim log As New ConversionLog With {.DocNumber = tn, .DocID = 0, .OriginalValue = nm, .NewValue = nm.Substring(0, 40),
             .Exception = String.Empty, .InnerException = String.Empty,
             .Comment = "Seller 2 name too long to fit", .ConversionSection = GlobalMethods.ConversionSections.Titles.ToString, .Type = GlobalMethods.EventType.Truncation.ToString}
         sellerName2 = nm.Substring(0, 40)
         logs.Add(log)
      Else
         sellerName2 = nm
      End If
   End Sub

   Public Sub setSellerAddr1(ByVal addrs As String)
      sellerAddr1 = addrs
   End Sub

   Public Sub setSellerAddr2(ByVal addrs As String)
      sellerAddr2 = addrs
   End Sub

   Public Sub setSellerCity(ByVal city As String)
      ' Same 20-character limit as setOwnerCity, reported with parameter name SellerCity. The
      ' previous sellerCity value survives the exception.
      If city.Length > 20 Then
         Throw New ArgumentOutOfRangeException("SellerCity", "Seller city must be 20 characters or fewer")
      Else
         sellerCity = city
      End If
   End Sub

   Public Sub setSellerState(ByVal st As String)
      sellerState = st
   End Sub

   Public Sub setSellerZip(ByVal zip As String)
      sellerZip = zip
   End Sub

   Public Sub setPriorTitle(ByVal pt As String)
      priorTitle = pt
   End Sub

   Public Sub setOdometerRead(ByVal od As String)
      odometerRead = od
   End Sub

   Public Sub setOdometerFlag(ByVal flg As String)
      odometerFlag = flg
   End Sub

   Public Sub setDamageDisclosure(ByVal dd As String)
      ' damageDisclosure is stored, but Validate writes DamageDisclose as False whatever this
      ' received.
      damageDisclosure = dd
   End Sub

   Public Sub setSaleTaxNumber(ByVal stn As String)
      salesTax = stn
   End Sub

   Public Sub setFee(ByVal fee As Decimal)
      ' The fee feeds Fee directly and also NoCharge: a fee of 25.00 gives NoCharge False, while 0
      ' gives True.
      dFees = fee
   End Sub

   Public Sub setBranded(ByVal brd As String)
      branded = brd
   End Sub

   Public Sub setBrandAlpha(ByVal ba As String)
      brandAlpha = ba
   End Sub

   Public Sub setBrandCodeId(ByVal id As Integer)
      ' Replaces the default of 1 held by brandCodeId.
      brandCodeId = id
   End Sub

   Public Sub setBrandCode(ByVal bc As String)
      brandCode = bc
   End Sub

   Public Sub setVinInspect(ByVal vi As String)
      ' vinInspect is stored, but Validate always sets the Title's VinInspect to False.
      vinInspect = vi
   End Sub

   Public Sub setJTWROS(ByVal jt As String)
      ' Validate compares this value with "JTWROS" as text, so "jtwros" also sets the flag and any
      ' other text clears it.
      jtwros = jt
   End Sub

   Public Sub setNotes1(ByVal note As String)
      notes = note
   End Sub

   Public Sub setNotes2(ByVal note As String)
      notes2 = note
   End Sub

   Public Sub setNotes3(ByVal note As String)
      notes3 = note
   End Sub

   Public Sub setReleased(ByVal tf As String)
      ' released is stored, but the Title always gets Released False and ReleasedDateTime Nothing.
      released = tf
   End Sub

   Public Sub setReleasedDate(ByVal dt As String, ByVal dtm As Date)

   End Sub

   Public Sub setWeight(ByVal wt As String)
      weight = wt
   End Sub

   Public Sub setCancelled(ByVal cncld As String)
      ' This string does not reach the Title. The Title's Cancelled flag comes only from whether
      ' setCancelledDate kept a date.
      cancelled = cncld
   End Sub

   Public Sub setCancelledDescription(ByVal desc As String)
      cancelledDesc = desc
   End Sub

   Public Sub setCancelledDate(ByVal dtm As Date)
      ' Only dates strictly after 1 January 1900 are kept. That date itself and Date's default of
      ' 1 January 0001 become Nothing. Because Validate sets Cancelled from dtCancelDate.HasValue,
      ' a rejected date also leaves the title marked not cancelled. The literal "1/1/1900" reads
      ' the same in month-first and day-first order.
      If dtm > DateValue("1/1/1900") Then
         dtCancelDate = dtm
      Else
         dtCancelDate = Nothing
      End If
   End Sub

   Public Sub setPurchaseDate(ByVal dtm As Date)
      ' Same 1900 cut-off: for example 15 March 1985 is kept, while 1 January 1900 leaves
      ' PurchaseDate as Nothing.
      If dtm > DateValue("1/1/1900") Then
         dtPurchaseDate = dtm
      Else
         dtPurchaseDate = Nothing
      End If
   End Sub

   Public Sub setReturnDate(ByVal dtm As Date)
      ' Same cut-off, written to dtMailedDate. Validate does not copy dtMailedDate into any Title
      ' member.
      If dtm > DateValue("1/1/1900") Then
         dtMailedDate = dtm
      Else
         dtMailedDate = Nothing
      End If
   End Sub

   Public Sub setEnteredDate(ByVal dtm As Date)
      ' Same cut-off, feeding EnteredDateTime.
      If dtm > DateValue("1/1/1900") Then
         dtEnterDate = dtm
      Else
         dtEnterDate = Nothing
      End If
   End Sub

   Public Sub setPaid(ByVal pd As String)
      ' Any non-empty value, whatever it says, makes Validate set Paid to True. Only an empty
      ' string leaves Paid False.
      paidStatus = pd
   End Sub

   Public Sub setPaidDate(ByVal dtm As Date)
      ' Same 1900 cut-off, feeding PaidDateTime independently of the Paid flag, so a title can be
      ' Paid with no date.
      If dtm > DateValue("1/1/1900") Then
         dtPaidDate = dtm
      Else
         dtPaidDate = Nothing
      End If
   End Sub

   Public Sub setPaidBy(ByVal nm As String)
      paidOper = nm
   End Sub

   Public Sub setRefundFlag(ByVal flg As String)
      refundFlag = flg
   End Sub

   Public Sub setReceiptID(ByVal rcpt As String)

   End Sub

   Public Sub setDuplicateNumber(ByVal dupe As String)
      duplicateNum = dupe
   End Sub

   Public Sub setInLieuOf(ByVal lieu As String)
      inLieuOf = lieu
   End Sub

   Public Sub setTrust1(ByVal trst As String)
      trust1 = trst
   End Sub

   Public Sub setTrust2(ByVal trst As String)
      trust2 = trst
   End Sub

   Public Sub setTrust3(ByVal trst As String)
      trust3 = trst
   End Sub

   Public Sub setTrust4(ByVal trst As String)
      trust4 = trst
   End Sub

   Public Sub setComments1(ByVal cmt As String)
      comment1 = cmt
   End Sub

   Public Sub setComments2(ByVal cmt As String)
      comment2 = cmt
   End Sub

   Public Sub setCommments3(ByVal cmt As String)
      comment3 = cmt
   End Sub

   Public Sub setGUIComments(ByVal cmts As String)
      ' Later calls are joined with a line break. The first call with "A" stores "A", and a second
      ' call with "B" gives "A", a newline, then "B". No separator is added while the field is
      ' empty, but an empty argument after existing text still adds a trailing newline.
      If Not String.IsNullOrEmpty(guiComments) Then
         guiComments += Environment.NewLine + cmts
      Else
         guiComments += cmts
      End If
   End Sub

   Public Sub setReturnToName(ByVal nm As String)
      mailedTo = nm
   End Sub

   Public Sub setReturnToAddr1(ByVal addr As String)
      mailedToAddr1 = addr
   End Sub

   Public Sub setReturnToAddr2(ByVal addr As String)
      mailedToAddr2 = addr
   End Sub

   Public Sub setReturnToAddr3(ByVal addr As String)
      mailedToAddr3 = addr
   End Sub

   Public Sub setReturnToCity(ByVal city As String)
      mailedToCity = city
   End Sub

   Public Sub setReturnToState(ByVal st As String)
      mailedToState = st
   End Sub

   Public Sub setReturntoZip(ByVal zip As String)
      mailedToZip = zip
   End Sub

   Public Sub setReturnToPhone(ByVal ph As String)
      mailedToPhone = ph
   End Sub

   Public Sub setReturnedByMail(ByVal rm As String)

   End Sub

   Public Sub setReturnedInPerson(ByVal ip As String)

   End Sub

   Public Sub setVesselType(ByVal vssl As String)
      vesselType = vssl
   End Sub

   Public Sub setHullType(ByVal hull As String)
      hullType = hull
   End Sub

   Public Sub setPropType(ByVal prop As String)
      propType = prop
   End Sub

   Public Sub setEngineType(ByVal eng As String)
      engineType = eng
   End Sub

   Public Sub setPhoneNumber(ByVal number As String)
      phoneNumber = number
   End Sub

   Public Sub setNoCharge(ByVal nc As String)

   End Sub

   Public Sub setIssuedBy(ByVal issuedBy As String)

   End Sub

   Public Sub setInspectionType(ByVal insp As String)

   End Sub

   Public Sub setCustomer(ByVal cust As String)

   End Sub

   Public Sub setReturnCustomer(ByVal cust As String)

   End Sub

   Public Sub setSurrendered(ByVal yn As String)

   End Sub

   Public Sub setSurrenderDate(ByVal dt As String, ByVal dtm As Date)

   End Sub

   Public Sub setSurrenderedReason(ByVal reason As String)

   End Sub

   ''' <summary>
   ''' Returns Nothing when no title number has been set. Otherwise it maps the collected fields
   ''' onto a new Title. DamageDisclose, VinInspect, Released, ReturnedByMail and ReturnedInPerson
   ''' are always set to False, ReceiptID to 0 and ReleasedDateTime to Nothing, whatever their
   ''' setters received. The four initialisers below assign the same members except Weight and
   ''' OdometerRead.
   ''' </summary>
   Public Function Validate() As ZENRATOR.Titles.Domain.Title
      'all regular titles require a number so we look for number and bypass if not present
      If Not String.IsNullOrEmpty(titleNum) Then
         'build new title object
         Dim ml As ZENRATOR.Titles.Domain.Title
         ' These are text comparisons, not numeric ones. A weight of "1500" or an odometer of
         ' "85000" sorts after "0" and selects a branch that sets that member, while "" or "0"
         ' does not. Text such as "abc" also sorts after "0", so it selects the branch, and Val
         ' then turns it into 0. Branch order: both values set, weight only, odometer only,
         ' neither; a member a branch skips is left unassigned on the new Title.
         If weight > "0" And odometerRead > "0" Then
            'boat data and vehicle data
            ml = New ZENRATOR.Titles.Domain.Title With {.Number = titleNum, .TypeCode = titleType,
                                                  .IssueDate = dtIssueDate, .Color1 = color1, .Color2 = color2,
                                                  .Make1 = make, .Make2 = make2, .Year = CInt(Val(sYear)), .Body = bodyType, .Model = model, .VIN = sVin, .IsNew = newOrUsed = "N", .FactoryPrice = dFactoryPrice,
                                                  .PurchaseDate = dtPurchaseDate, .State = sState, .Country = country, .PriorTitleNumber = priorTitle,
                                                  .OdometerRead = If(Val(odometerRead) = 0, 0, CInt(Val(odometerRead))),
                                                  .OdometerFlag = odometerFlag, .DamageDisclose = False, .SalesTaxNumber = salesTax, .Fee = dFees,
                                                  .Branded = branded, .BrandAlpha = brandAlpha, .BrandCode = CInt(Val(brandCode)), .BrandCodeId = brandCodeId,
                                                  .VinInspect = False, .JTWROS = jtwros = "JTWROS",
                                                  .Notes1 = notes, .Notes2 = notes2, .Notes3 = notes3, .Released = False, .ReleasedDateTime = Nothing,
                                                  .Weight = If(Val(weight) = 0, 0, CInt(Val(weight))),
                                                  .Cancelled = dtCancelDate.HasValue, .CancelledDateTime = dtCancelDate, .CancelledDescription = cancelledDesc,
                                                  .EnteredDateTime = dtEnterDate, .Paid = Not String.IsNullOrEmpty(paidStatus), .PaidDateTime = dtPaidDate, .RefundFlag = refundFlag, .ReceiptID = 0, .DuplicateNumber = duplicateNum,
                                                  .InLieuOfNumber = inLieuOf, .Trust1 = trust1, .Trust2 = trust2, .Trust3 = trust3, .Trust4 = trust4,
                                                  .Comments1 = comment1, .Comments2 = comment2, .Comments3 = comment3, .GUIComments = guiComments, .DocID = docID,
                                                  .ReturnToName = mailedTo, .ReturnToAddress1 = mailedToAddr1, .ReturnToAddress2 = mailedToAddr2, .ReturnToAddress3 = mailedToAddr3,
                                                  .ReturnToCity = mailedToCity, .ReturnToState = mailedToState, .ReturnToZip = mailedToZip, .ReturnToPhone = mailedToPhone,
                                                  .ReturnedByMail = False, .ReturnedInPerson = False, .VesselType = vesselType, .HullType = hullType, .PropType = propType,
                                                  .EngineType = engineType, .PhoneNumber = phoneNumber,
                                                  .OwnerName = ownerName, .OwnerName2 = owner2Name, .OwnerAddress1 = ownerAddr1, .OwnerAddress2 = ownerAddr2,
                                                  .OwnerCity = ownerCity, .OwnerState = ownerState, .OwnerZip = ownerZip,
                                                  .SellerName = sellerName, .SellerName2 = sellerName2, .SellerAddress1 = sellerAddr1, .SellerAddress2 = sellerAddr2,
                                                  .SellerCity = sellerCity, .SellerState = sellerState, .SellerZip = sellerZip, .NoCharge = If(dFees > 0, False, True)}
         ElseIf weight > "0" Then
            'only boat data
            ml = New ZENRATOR.Titles.Domain.Title With {.Number = titleNum, .TypeCode = titleType,
                                                  .IssueDate = dtIssueDate, .Color1 = color1, .Color2 = color2,
                                                  .Make1 = make, .Make2 = make2, .Year = CInt(Val(sYear)), .Body = bodyType, .Model = model, .VIN = sVin, .IsNew = newOrUsed = "N", .FactoryPrice = dFactoryPrice,
                                                  .PurchaseDate = dtPurchaseDate, .State = sState, .Country = country, .PriorTitleNumber = priorTitle,
                                                  .OdometerFlag = odometerFlag, .DamageDisclose = False, .SalesTaxNumber = salesTax, .Fee = dFees,
                                                  .Branded = branded, .BrandAlpha = brandAlpha, .BrandCode = CInt(Val(brandCode)), .BrandCodeId = brandCodeId,
                                                  .VinInspect = False, .JTWROS = jtwros = "JTWROS",
                                                  .Notes1 = notes, .Notes2 = notes2, .Notes3 = notes3, .Released = False, .ReleasedDateTime = Nothing,
                                                  .Weight = If(Val(weight) = 0, 0, CInt(Val(weight))),
                                                  .Cancelled = dtCancelDate.HasValue, .CancelledDateTime = dtCancelDate, .CancelledDescription = cancelledDesc,
                                                  .EnteredDateTime = dtEnterDate, .Paid = Not String.IsNullOrEmpty(paidStatus), .PaidDateTime = dtPaidDate, .RefundFlag = refundFlag, .ReceiptID = 0, .DuplicateNumber = duplicateNum,
                                                  .InLieuOfNumber = inLieuOf, .Trust1 = trust1, .Trust2 = trust2, .Trust3 = trust3, .Trust4 = trust4,
                                                  .Comments1 = comment1, .Comments2 = comment2, .Comments3 = comment3, .GUIComments = guiComments, .DocID = docID,
                                                  .ReturnToName = mailedTo, .ReturnToAddress1 = mailedToAddr1, .ReturnToAddress2 = mailedToAddr2, .ReturnToAddress3 = mailedToAddr3,
                                                  .ReturnToCity = mailedToCity, .ReturnToState = mailedToState, .ReturnToZip = mailedToZip, .ReturnToPhone = mailedToPhone,
                                                  .ReturnedByMail = False, .ReturnedInPerson = False, .VesselType = vesselType, .HullType = hullType, .PropType = propType,
                                                  .EngineType = engineType, .PhoneNumber = phoneNumber,
                                                  .OwnerName = ownerName, .OwnerName2 = owner2Name, .OwnerAddress1 = ownerAddr1, .OwnerAddress2 = ownerAddr2,
                                                  .OwnerCity = ownerCity, .OwnerState = ownerState, .OwnerZip = ownerZip,
                                                  .SellerName = sellerName, .SellerName2 = sellerName2, .SellerAddress1 = sellerAddr1, .SellerAddress2 = sellerAddr2,
                                                  .SellerCity = sellerCity, .SellerState = sellerState, .SellerZip = sellerZip, .NoCharge = If(dFees > 0, False, True)}
         ElseIf odometerRead > "0" Then
            'only vehicle data
            ml = New ZENRATOR.Titles.Domain.Title With {.Number = titleNum, .TypeCode = titleType,
                                                  .IssueDate = dtIssueDate, .Color1 = color1, .Color2 = color2,
                                                  .Make1 = make, .Make2 = make2, .Year = CInt(Val(sYear)), .Body = bodyType, .Model = model, .VIN = sVin, .IsNew = newOrUsed = "N", .FactoryPrice = dFactoryPrice,
                                                  .PurchaseDate = dtPurchaseDate, .State = sState, .Country = country, .PriorTitleNumber = priorTitle,
                                                  .OdometerRead = If(Val(odometerRead) = 0, 0, CInt(Val(odometerRead))),
                                                  .OdometerFlag = odometerFlag, .DamageDisclose = False, .SalesTaxNumber = salesTax, .Fee = dFees,
                                                  .Branded = branded, .BrandAlpha = brandAlpha, .BrandCode = CInt(Val(brandCode)), .BrandCodeId = brandCodeId,
                                                  .VinInspect = False, .JTWROS = jtwros = "JTWROS",
                                                  .Notes1 = notes, .Notes2 = notes2, .Notes3 = notes3, .Released = False, .ReleasedDateTime = Nothing,
                                                  .Cancelled = dtCancelDate.HasValue, .CancelledDateTime = dtCancelDate, .CancelledDescription = cancelledDesc,
                                                  .EnteredDateTime = dtEnterDate, .Paid = Not String.IsNullOrEmpty(paidStatus), .PaidDateTime = dtPaidDate, .RefundFlag = refundFlag, .ReceiptID = 0, .DuplicateNumber = duplicateNum,
                                                  .InLieuOfNumber = inLieuOf, .Trust1 = trust1, .Trust2 = trust2, .Trust3 = trust3, .Trust4 = trust4,
                                                  .Comments1 = comment1, .Comments2 = comment2, .Comments3 = comment3, .GUIComments = guiComments, .DocID = docID,
                                                  .ReturnToName = mailedTo, .ReturnToAddress1 = mailedToAddr1, .ReturnToAddress2 = mailedToAddr2, .ReturnToAddress3 = mailedToAddr3,
                                                  .ReturnToCity = mailedToCity, .ReturnToState = mailedToState, .ReturnToZip = mailedToZip, .ReturnToPhone = mailedToPhone,
                                                  .ReturnedByMail = False, .ReturnedInPerson = False, .VesselType = vesselType, .HullType = hullType, .PropType = propType,
                                                  .EngineType = engineType, .PhoneNumber = phoneNumber,
                                                  .OwnerName = ownerName, .OwnerName2 = owner2Name, .OwnerAddress1 = ownerAddr1, .OwnerAddress2 = ownerAddr2,
                                                  .OwnerCity = ownerCity, .OwnerState = ownerState, .OwnerZip = ownerZip,
                                                  .SellerName = sellerName, .SellerName2 = sellerName2, .SellerAddress1 = sellerAddr1, .SellerAddress2 = sellerAddr2,
                                                  .SellerCity = sellerCity, .SellerState = sellerState, .SellerZip = sellerZip, .NoCharge = If(dFees > 0, False, True)}
         Else
            'NO boat data and NO vehicle data
            ml = New ZENRATOR.Titles.Domain.Title With {.Number = titleNum, .TypeCode = titleType,
                                                  .IssueDate = dtIssueDate, .Color1 = color1, .Color2 = color2,
                                                  .Make1 = make, .Make2 = make2, .Year = CInt(Val(sYear)), .Body = bodyType, .Model = model, .VIN = sVin, .IsNew = newOrUsed = "N", .FactoryPrice = dFactoryPrice,
                                                  .PurchaseDate = dtPurchaseDate, .State = sState, .Country = country, .PriorTitleNumber = priorTitle,
                                                  .OdometerFlag = odometerFlag, .DamageDisclose = False, .SalesTaxNumber = salesTax, .Fee = dFees,
                                                  .Branded = branded, .BrandAlpha = brandAlpha, .BrandCode = CInt(Val(brandCode)), .BrandCodeId = brandCodeId,
                                                  .VinInspect = False, .JTWROS = jtwros = "JTWROS",
                                                  .Notes1 = notes, .Notes2 = notes2, .Notes3 = notes3, .Released = False, .ReleasedDateTime = Nothing,
                                                  .Cancelled = dtCancelDate.HasValue, .CancelledDateTime = dtCancelDate, .CancelledDescription = cancelledDesc,
                                                  .EnteredDateTime = dtEnterDate, .Paid = Not String.IsNullOrEmpty(paidStatus), .PaidDateTime = dtPaidDate, .RefundFlag = refundFlag, .ReceiptID = 0, .DuplicateNumber = duplicateNum,
                                                  .InLieuOfNumber = inLieuOf, .Trust1 = trust1, .Trust2 = trust2, .Trust3 = trust3, .Trust4 = trust4,
                                                  .Comments1 = comment1, .Comments2 = comment2, .Comments3 = comment3, .GUIComments = guiComments, .DocID = docID,
                                                  .ReturnToName = mailedTo, .ReturnToAddress1 = mailedToAddr1, .ReturnToAddress2 = mailedToAddr2, .ReturnToAddress3 = mailedToAddr3,
                                                  .ReturnToCity = mailedToCity, .ReturnToState = mailedToState, .ReturnToZip = mailedToZip, .ReturnToPhone = mailedToPhone,
                                                  .ReturnedByMail = False, .ReturnedInPerson = False, .VesselType = vesselType, .HullType = hullType, .PropType = propType,
                                                  .EngineType = engineType, .PhoneNumber = phoneNumber,
                                                  .OwnerName = ownerName, .OwnerName2 = owner2Name, .OwnerAddress1 = ownerAddr1, .OwnerAddress2 = ownerAddr2,
                                                  .OwnerCity = ownerCity, .OwnerState = ownerState, .OwnerZip = ownerZip,
                                                  .SellerName = sellerName, .SellerName2 = sellerName2, .SellerAddress1 = sellerAddr1, .SellerAddress2 = sellerAddr2,
                                                  .SellerCity = sellerCity, .SellerState = sellerState, .SellerZip = sellerZip, .NoCharge = If(dFees > 0, False, True)}
         End If

         ' Inside each initialiser, Val reads the leading number, so "85000 mi" becomes 85000.
         ' CInt then rounds half to even, turning 1500.5 into 1500. NoCharge is True when dFees is
         ' 0 or was never set, because a Nothing comparison counts as False in If.
         Return ml
      Else
         ' A record without a title number gives Nothing instead of an exception, so callers have
         ' to test the result before using it.
         Return Nothing
      End If
   End Function
End Class
