-- Destination tables that the conversion reads and writes, in their plainest working form.
-- ConversionKey, ConversionLog and ConvReviewMissingDocsDB are made by Convert itself.
CREATE TABLE Departments ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DeptName] varchar(50));
INSERT INTO Departments (DeptName) VALUES ('RECORDER');
INSERT INTO Departments (DeptName) VALUES ('MARRIAGE');
INSERT INTO Departments (DeptName) VALUES ('UCC');
INSERT INTO Departments (DeptName) VALUES ('MARRIAGE APPLICATIONS');
INSERT INTO Departments (DeptName) VALUES ('BIRTH');
INSERT INTO Departments (DeptName) VALUES ('DEATH');
INSERT INTO Departments (DeptName) VALUES ('MILITARY DISCHARGE');
INSERT INTO Departments (DeptName) VALUES ('BRANDS');
CREATE TABLE Options ([OptionKey] varchar(50) NOT NULL PRIMARY KEY, [OptionValue] varchar(255));
INSERT INTO Options (OptionKey, OptionValue) VALUES ('resource_path', 'Resources');
CREATE TABLE Instruments ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Code] varchar(15), [Name] varchar(50));
CREATE TABLE DeptInstruments ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DeptID] int, [InstrumentId] int);
CREATE TABLE TitleBodyTypes ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Code] varchar(6), [Name] varchar(30), [Active] bit, [UseVinCheck] bit);
CREATE TABLE TitleBrands ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Alpha] varchar(1), [Name] varchar(30), [Code] int, [Active] bit);
CREATE TABLE TitleMakes ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Code] varchar(6), [Name] varchar(30), [Active] bit);
CREATE TABLE TitleModels ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Code] varchar(10), [Name] varchar(40), [Active] bit);
CREATE TABLE TitleOdometerFlags ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Code] varchar(1), [Name] varchar(30), [Active] bit);
CREATE TABLE Cities ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Name] varchar(50));
CREATE TABLE Subdivisions ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Name] varchar(100), [Notes] varchar(255), [CityID] int);
CREATE TABLE Customers ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Code] varchar(20), [Name] varchar(100));
CREATE TABLE Documents ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DocNumber] varchar(20), [DepartmentID] int, [InstrumentID] int,
    [RecordDateTime] datetime, [DocumentDate] datetime, [DateReturned] datetime, [CreateDateTime] datetime, [LastModDateTime] datetime, [ExpirationDate] datetime,
    [Source] varchar(50), [ReceivedFrom] varchar(100), [ReturnMethod] varchar(50), [ReturnTo] varchar(100), [ReturnAdd1] varchar(100), [ReturnAdd2] varchar(100),
    [ReturnCity] varchar(50), [ReturnState] varchar(20), [ReturnZip] varchar(10), [Book] varchar(30), [Page] varchar(10), [Pages] int,
    [Notes] varchar(MAX), [InternalNotes] varchar(MAX), [UCCDesc] varchar(255), [FileNumber] varchar(30), [TitleNumber] varchar(20), [ReleasedBy] varchar(100),
    [CustomerID] int, [FilingFee] decimal(18,2), [Consideration] decimal(18,2), [MortgageAmount] decimal(18,2), [Paid] decimal(18,2), [ReceiptID] int, [eRecorded] bit);
CREATE TABLE DocumentInstruments ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DocID] int, [InstrumentID] int, [Book] varchar(30), [Page] varchar(10));
CREATE TABLE Receipts ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [ReceiptNumber] varchar(20), [ReceiptDateTime] datetime, [CreateDateTime] datetime, [Amount] decimal(18,2));
CREATE TABLE ReceiptItems ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [ReceiptID] int, [DocID] int, [InstrumentID] int, [Amount] decimal(18,2));
CREATE TABLE Fees ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [ReceiptID] int, [DocID] int, [InstrumentID] int, [DeptID] int, [Amount] decimal(18,2));
CREATE TABLE Transactions ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [ReceiptID] int, [DocID] int, [Amount] decimal(18,2));
CREATE TABLE EventLogs ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DocID] int, [DocNumber] varchar(20), [EventTypeID] int, [UserID] int, [EventDateTime] datetime);
CREATE TABLE Parties ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DocID] int, [PartyType] varchar(20), [Name] varchar(255), [Sort] int);
CREATE TABLE Legals ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DocID] int, [CityID] int, [SubdivisionID] int, [Lot] varchar(20), [Block] varchar(20), [Section] varchar(20),
    [Twp] varchar(20), [Range] varchar(20), [Custom1] varchar(50), [Custom2] varchar(50), [Custom3] varchar(50), [Notes] varchar(MAX), [Page] int, [LegalSort] int);
CREATE TABLE RelatedDocuments ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DocID] int, [RelatedDocID] int, [RelatedDocNumber] varchar(20), [RelatedBook] varchar(30), [RelatedPage] varchar(10));
CREATE TABLE Images ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DocID] int, [PageNumber] int, [FilePath] varchar(255));
CREATE TABLE Titles ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Number] varchar(255), [TypeCode] varchar(255), [IssueDate] datetime, [Color1] varchar(255),
    [Color2] varchar(255), [Make1] varchar(255), [Make2] varchar(255), [Year] int, [Body] varchar(255), [Model] varchar(255), [VIN] varchar(255), [IsNew] bit,
    [FactoryPrice] decimal(18,2), [PurchaseDate] datetime, [State] varchar(255), [Country] varchar(255), [PriorTitleNumber] varchar(255), [OdometerRead] int,
    [OdometerFlag] varchar(255), [DamageDisclose] bit, [SalesTaxNumber] varchar(255), [Fee] decimal(18,2), [Branded] varchar(255), [BrandAlpha] varchar(255),
    [BrandCode] int, [BrandCodeId] int, [VinInspect] bit, [JTWROS] bit, [Notes1] varchar(255), [Notes2] varchar(255), [Notes3] varchar(255), [Released] bit,
    [ReleasedDateTime] datetime, [Weight] int, [Cancelled] bit, [CancelledDateTime] datetime, [CancelledDescription] varchar(255), [EnteredDateTime] datetime,
    [Paid] bit, [PaidDateTime] datetime, [RefundFlag] varchar(255), [ReceiptID] int, [DuplicateNumber] varchar(255), [InLieuOfNumber] varchar(255),
    [Trust1] varchar(255), [Trust2] varchar(255), [Trust3] varchar(255), [Trust4] varchar(255), [Comments1] varchar(255), [Comments2] varchar(255),
    [Comments3] varchar(255), [GUIComments] varchar(MAX), [DocID] int, [ReturnToName] varchar(255), [ReturnToAddress1] varchar(255), [ReturnToAddress2] varchar(255),
    [ReturnToAddress3] varchar(255), [ReturnToCity] varchar(255), [ReturnToState] varchar(255), [ReturnToZip] varchar(255), [ReturnToPhone] varchar(255),
    [ReturnedByMail] bit, [ReturnedInPerson] bit, [VesselType] varchar(255), [HullType] varchar(255), [PropType] varchar(255), [EngineType] varchar(255),
    [PhoneNumber] varchar(255), [OwnerName] varchar(255), [OwnerName2] varchar(255), [OwnerAddress1] varchar(255), [OwnerAddress2] varchar(255),
    [OwnerCity] varchar(255), [OwnerState] varchar(255), [OwnerZip] varchar(255), [SellerName] varchar(255), [SellerName2] varchar(255), [SellerAddress1] varchar(255),
    [SellerAddress2] varchar(255), [SellerCity] varchar(255), [SellerState] varchar(255), [SellerZip] varchar(255), [NoCharge] bit);
CREATE TABLE TitleLiens ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [TitleID] int, [Number] varchar(20), [Line1] varchar(50), [Line2] varchar(50), [Line3] varchar(50), [Line4] varchar(50),
    [Released] bit, [ReleaseDateTime] datetime, [Notes] varchar(MAX), [DocID] int, [Amount] decimal(18,2), [Pages] int, [LienHolder] varchar(100), [NumberOfTitles] int);
