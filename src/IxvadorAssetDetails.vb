' Moves one asset record, with the contact it is assigned to, between SQL Server and in-memory
' fields, and links assets to calls. GetAssetDetails fills the fields from one SELECT, callers
' change them through the properties, and SetAssetDetails checks whether the AssetID exists to
' choose between INSERT and UPDATE. Every statement is built as text, with string values in single
' quotes and embedded quotes doubled, and run through SqlHelper on a new connection each time.
' GenerateAuditLogs compares two loaded instances and passes one HTML entry per changed group to
' an audit-log object, using the Get lookup functions to turn IDs into names. AddAssetToCall and
' RemoveAssetFromCall set or clear a Removed flag on tbl_CallAssets rows and stamp a replication
' value derived from the site.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SqlClient

	
''' <summary>
''' Holds one row of tbl_IxvadorAssets with its assigned contact, and reads and writes that row by
''' AssetID. ConnectionString and AssetID must be set before any method that touches the database. A
''' new instance starts with 0, False, Nothing and Date.MinValue in every field.
''' </summary>
Public Class IxvadorAssetDetails
	
	
#Region "     Class Declarations    "
	
	'module variables
	Private strConnectionString As String	 
	
	'Declare asset variables
	Private intAssetID As Integer	
	''' <summary>
	''' Integer IDs and counts start at 0. GetAssetDetails turns a NULL column into 0 instead of
	''' keeping the old value, so a reload replaces each of them. SiteID and SysReplication are the
	''' exceptions: the SELECT lists them but nothing copies them into their fields. Both write
	''' paths send each integer as bare decimal text.
	''' </summary>
	Private intAssetPID As Integer	
	''' <summary>
	''' Besides GetAssetDetails, two other places touch this value. SetAssetDetails overwrites the
	''' field with the stored SMSID whenever the row already exists. SetSMSID changes only the
	''' database column and leaves this field as it was.
	''' </summary>
	Private intSMSID As Integer	
	Private intAssetTypeID As Integer	
	''' <summary>
	''' Has no setter. Only GetAssetDetails fills it, from the ModuleTypeID of the asset's type row
	''' in tbl_IxvadorAssetTypes. Neither write statement sends it back.
	''' </summary>
	Private intModuleTypeID As Integer	
	Private intAssetManufacturerID As Integer	
	Private intAssetStatusID As Integer	
	Private intLocaleID As Integer	
	Private intSupplierID As Integer	
	Private intWarrantyTypeID As Integer	
	Private intSoldToID As Integer	
	Private intQuantity As Integer	
	Private intSMSQuantity As Integer	
	''' <summary>
	''' Written by SetAssetDetails only when it inserts. An UPDATE leaves the stored SiteID
	''' untouched, and GetAssetDetails does not read it back.
	''' </summary>
	Private intSiteID As Integer	
	''' <summary>
	''' Sent unchanged by both the INSERT and the UPDATE. Nothing in this class computes it, unlike
	''' the call-link value that AddAssetToCall and RemoveAssetFromCall derive from their site
	''' argument.
	''' </summary>
	Private intSysReplication As Integer	
	
	''' <summary>
	''' String fields start as Nothing. After a successful GetAssetDetails each one holds text, with
	''' an empty string for a NULL column. VB string comparison treats Nothing and "" as equal, so
	''' GenerateAuditLogs records no change between an unloaded value and an empty one.
	''' </summary>
	Private strAssetDisplayID As String	
	Private strAssetTag As String
	Private strSerialNumber As String
	Private strModel As String
	Private strConfiguration As String
	Private strComputerName As String
	Private strPurchaseInvoice As String
	Private strSupplier As String
	Private strSaleInvoice As String
	Private strSoldTo As String
	''' <summary>
	''' Maps to the asset's Location column. The contact's business location is a separate field,
	''' strLocation, stored in BLocation.
	''' </summary>
	Private strAssetLocation As String
	Private strNotes As String
	Private strWarrantyDetails As String
	Private strLeasedFrom As String
	Private strLeaseSchedule As String
	
	''' <summary>
	''' Date fields start as Date.MinValue, which both write paths store as SQL NULL.
	''' GetAssetDetails assigns a date only when its column is not NULL, so a NULL column leaves the
	''' field holding whatever it held before. On a fresh instance that is Date.MinValue, so a NULL
	''' date survives a load-and-save round trip.
	''' </summary>
	Private datDateEntered As Date
	''' <summary>
	''' The write methods never send this field. The column is stamped with Now by every INSERT,
	''' every UPDATE and every SetSMSID call, so the field changes only through GetAssetDetails or
	''' the setter.
	''' </summary>
	Private datLastUpdated As Date
	Private datPurchaseDate As Date
	Private datSaleDate As Date
	Private datWarrantyStartDate As Date
	Private datWarrantyExpiryDate As Date
	Private datLeaseStartDate As Date
	Private datLeaseExpiryDate As Date
	
	''' <summary>
	''' Money fields read a NULL column as 0. Both write paths append Decimal.ToString without
	''' quotes, so the text the runtime produces is what reaches the SQL.
	''' </summary>
	Private decPurchasePrice As Decimal
	Private decSalePrice As Decimal
	Private decCurrentValue As Decimal
	Private decTotalServiceCost As Decimal
	Private decTotalDepreciation As Decimal
	
	''' <summary>
	''' A NULL bit column reads as False. Both write paths send 1 or 0.
	''' </summary>
	Private blnIsComputer As Boolean
	Private blnIsUnderWarranty As Boolean
	Private blnIsBeingServiced As Boolean
	
	'Declare Company + Contact details
	Private intCompanyID As Integer
	''' <summary>
	''' CompanyID and ContactID sit in the asset row itself, next to copies of the contact's name
	''' and business details. GetAssetDetails reads all of them from tbl_IxvadorAssets, not from a
	''' separate contact table.
	''' </summary>
	Private intContactID As Integer
	
	Private strTitle As String
	''' <summary>
	''' Built by GetAssetDetails from Title, FirstName, MiddleName and Surname. No column holds it
	''' and neither write statement sends it.
	''' </summary>
	Private strFullName As String
	Private strFirstName As String
	Private strMiddleName As String
	Private strSurname As String
	Private strKnownAs As String
	Private strCompany As String
	''' <summary>
	''' Read from and written to the JobTitle column.
	''' </summary>
	Private strPosition As String
	''' <summary>
	''' In audit entries, Org1 and Org2 are labelled with the caller's SysLabel28 and SysLabel29
	''' hashtable entries instead of fixed text.
	''' </summary>
	Private strOrg1 As String
	Private strOrg2 As String
	''' <summary>
	''' Org3 and Org4 are loaded from BOrg3 and BOrg4. Neither the INSERT nor the UPDATE in
	''' SetAssetDetails names those columns, and GenerateAuditLogs does not compare them.
	''' </summary>
	Private strOrg3 As String
	Private strOrg4 As String
	''' <summary>
	''' The contact's business location, column BLocation. Audit entries label it with SysLabel30.
	''' </summary>
	Private strLocation As String
	Private strPhone As String
	Private strExtension As String
	Private strFax As String
	Private strMobile As String
	Private strEmail As String
	
	
#End Region

#Region " Public Properties "
	
	' *********************************************************************************
	' Property:		ConnectionString
	' Purpose:		To hold the database connection string
	' *********************************************************************************
	Public Property ConnectionString() As String
		Get
			' Every database method passes this string straight to SqlHelper, which opens a
			' connection for each call. No connection is kept between calls, so the value can be
			' changed between operations.
			Return strConnectionString
		End Get
		Set(ByVal Value As String)
			strConnectionString = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		AssetID
	' *********************************************************************************
	Public Property AssetID() As Integer
		Get
			' The key in the WHERE clause of GetAssetDetails, SetSMSID and SetAssetDetails, and
			' the value the INSERT stores as AssetID. No method generates it, so the caller sets
			' it even for a new asset.
			Return intAssetID
		End Get
		Set(ByVal Value As Integer)
			intAssetID = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		AssetPID
	' *********************************************************************************
	Public Property AssetPID() As Integer
		Get
			Return intAssetPID
		End Get
		Set(ByVal Value As Integer)
			intAssetPID = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		SMSID(local copy of number assigned to asset by SMS asset module)
	' *********************************************************************************
	Public Property SMSID() As Integer
		Get
			Return intSMSID
		End Get
		Set(ByVal Value As Integer)
			' When SetAssetDetails finds an existing row, it replaces this value with the stored
			' SMSID before writing. For an existing asset, only SetSMSID changes the column.
			intSMSID = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		AssetTypeID
	' *********************************************************************************
	Public Property AssetTypeID() As Integer
		Get
			Return intAssetTypeID
		End Get
		Set(ByVal Value As Integer)
			intAssetTypeID = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		ModuleTypeID (1 (asset), 2 (equipment))
	' *********************************************************************************
	Public ReadOnly Property ModuleTypeID() As Integer
		Get
			' Stays 0 until GetAssetDetails runs. It is also 0 when the asset's AssetTypeID has no
			' row in tbl_IxvadorAssetTypes, because the subquery then yields NULL.
			Return intModuleTypeID
		End Get
	End Property

	' *********************************************************************************
	' Property:		AssetManufacturerID
	' *********************************************************************************
	Public Property AssetManufacturerID() As Integer
		Get
			Return intAssetManufacturerID
		End Get
		Set(ByVal Value As Integer)
			intAssetManufacturerID = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		AssetStatusID
	' *********************************************************************************
	Public Property AssetStatusID() As Integer
		Get
			Return intAssetStatusID
		End Get
		Set(ByVal Value As Integer)
			intAssetStatusID = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		LocaleID
	' *********************************************************************************
	Public Property LocaleID() As Integer
		Get
			Return intLocaleID
		End Get
		Set(ByVal Value As Integer)
			intLocaleID = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		SupplierID
	' *********************************************************************************
	Public Property SupplierID() As Integer
		Get
			Return intSupplierID
		End Get
		Set(ByVal Value As Integer)
			intSupplierID = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		WarrantyTypeID
	' *********************************************************************************
	Public Property WarrantyTypeID() As Integer
		Get
			Return intWarrantyTypeID
		End Get
		Set(ByVal Value As Integer)
			intWarrantyTypeID = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		SoldToID
	' *********************************************************************************
	Public Property SoldToID() As Integer
		Get
			Return intSoldToID
		End Get
		Set(ByVal Value As Integer)
			intSoldToID = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		Quantity(Number of assets at a particular locale or of a particular configuration)
	' *********************************************************************************
	Public Property Quantity() As Integer
		Get
			Return intQuantity
		End Get
		Set(ByVal Value As Integer)
			intQuantity = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		SMSQuantity(Number of assets at a particular locale or of a particular configuration connected to SMS)
	' *********************************************************************************
	Public Property SMSQuantity() As Integer
		Get
			Return intSMSQuantity
		End Get
		Set(ByVal Value As Integer)
			intSMSQuantity = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		SiteID
	' *********************************************************************************
	Public Property SiteID() As Integer
		Get
			Return intSiteID
		End Get
		Set(ByVal Value As Integer)
			' Only matters for the INSERT branch of SetAssetDetails.
			intSiteID = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		SysReplication
	' Purpose:		PowerOfTwo (SiteID)
	' *********************************************************************************
	Public Property SysReplication() As Integer
		Get
			Return intSysReplication
		End Get
		Set(ByVal Value As Integer)
			intSysReplication = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		AssetDisplayID
	' *********************************************************************************
	Public Property AssetDisplayID() As String
		Get
			Return strAssetDisplayID
		End Get
		Set(ByVal Value As String)
			strAssetDisplayID = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		AssetTag
	' *********************************************************************************
	Public Property AssetTag() As String
		Get
			Return strAssetTag
		End Get
		Set(ByVal Value As String)
			strAssetTag = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		AssetLocation
	' *********************************************************************************
	Public Property AssetLocation() As String
		Get
			Return strAssetLocation
		End Get
		Set(ByVal Value As String)
			strAssetLocation = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		SerialNumber
	' *********************************************************************************
	Public Property SerialNumber() As String
		Get
			Return strSerialNumber
		End Get
		Set(ByVal Value As String)
			strSerialNumber = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		Model
	' *********************************************************************************
	Public Property Model() As String
		Get
			Return strModel
		End Get
		Set(ByVal Value As String)
			strModel = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		Configuration
	' *********************************************************************************
	Public Property Configuration() As String
		Get
			Return strConfiguration
		End Get
		Set(ByVal Value As String)
			strConfiguration = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		ComputerName
	' *********************************************************************************
	Public Property ComputerName() As String
		Get
			Return strComputerName
		End Get
		Set(ByVal Value As String)
			strComputerName = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		Supplier
	' *********************************************************************************
	Public Property Supplier() As String
		Get
			Return strSupplier
		End Get
		Set(ByVal Value As String)
			strSupplier = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		PurchaseInvoice
	' *********************************************************************************
	Public Property PurchaseInvoice() As String
		Get
			Return strPurchaseInvoice
		End Get
		Set(ByVal Value As String)
			strPurchaseInvoice = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		SaleInvoice
	' *********************************************************************************
	Public Property SaleInvoice() As String
		Get
			Return strSaleInvoice
		End Get
		Set(ByVal Value As String)
			strSaleInvoice = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		SoldTo
	' *********************************************************************************
	Public Property SoldTo() As String
		Get
			Return strSoldTo
		End Get
		Set(ByVal Value As String)
			strSoldTo = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		Notes
	' *********************************************************************************
	Public Property Notes() As String
		Get
			Return strNotes
		End Get
		Set(ByVal Value As String)
			strNotes = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		WarrantyDetails
	' *********************************************************************************
	Public Property WarrantyDetails() As String
		Get
			Return strWarrantyDetails
		End Get
		Set(ByVal Value As String)
			strWarrantyDetails = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		LeasedFrom
	' *********************************************************************************
	Public Property LeasedFrom() As String
		Get
			Return strLeasedFrom
		End Get
		Set(ByVal Value As String)
			strLeasedFrom = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		LeaseSchedule
	' *********************************************************************************
	Public Property LeaseSchedule() As String
		Get
			Return strLeaseSchedule
		End Get
		Set(ByVal Value As String)
			strLeaseSchedule = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		PurchasePrice
	' *********************************************************************************
	Public Property PurchasePrice() As Decimal
		Get
			Return decPurchasePrice
		End Get
		Set(ByVal Value As Decimal)
			decPurchasePrice = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		SalePrice
	' *********************************************************************************
	Public Property SalePrice() As Decimal
		Get
			Return decSalePrice
		End Get
		Set(ByVal Value As Decimal)
			decSalePrice = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		CurrentValue
	' *********************************************************************************
	Public Property CurrentValue() As Decimal
		Get
			Return decCurrentValue
		End Get
		Set(ByVal Value As Decimal)
			decCurrentValue = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		TotalServiceCost
	' *********************************************************************************
	Public Property TotalServiceCost() As Decimal
		Get
			Return decTotalServiceCost
		End Get
		Set(ByVal Value As Decimal)
			decTotalServiceCost = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		TotalDepreciation
	' *********************************************************************************
	Public Property TotalDepreciation() As Decimal
		Get
			Return decTotalDepreciation
		End Get
		Set(ByVal Value As Decimal)
			decTotalDepreciation = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		DateEntered
	' *********************************************************************************
	Public Property DateEntered() As Date
		Get
			' SetAssetDetails ignores this value. An insert stamps DateEntered with Now, and an
			' update never touches the column.
			Return datDateEntered
		End Get
		Set(ByVal Value As Date)
			datDateEntered = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		LastUpdated
	' *********************************************************************************
	Public Property LastUpdated() As Date
		Get
			Return datLastUpdated
		End Get
		Set(ByVal Value As Date)
			datLastUpdated = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		PurchaseDate
	' *********************************************************************************
	Public Property PurchaseDate() As Date
		Get
			Return datPurchaseDate
		End Get
		Set(ByVal Value As Date)
			' Assigning Date.MinValue makes the next SetAssetDetails store NULL. Any other value
			' is stored with its time of day.
			datPurchaseDate = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		SaleDate
	' *********************************************************************************
	Public Property SaleDate() As Date
		Get
			Return datSaleDate
		End Get
		Set(ByVal Value As Date)
			datSaleDate = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		WarrantyStartDate
	' ********************************************************************************
	Public Property WarrantyStartDate() As Date
		Get
			Return datWarrantyStartDate
		End Get
		Set(ByVal Value As Date)
			datWarrantyStartDate = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		WarrantyExpiryDate
	' *********************************************************************************
	Public Property WarrantyExpiryDate() As Date
		Get
			Return datWarrantyExpiryDate
		End Get
		Set(ByVal Value As Date)
			datWarrantyExpiryDate = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		LeaseStartDate
	' *********************************************************************************
	Public Property LeaseStartDate() As Date
		Get
			Return datLeaseStartDate
		End Get
		Set(ByVal Value As Date)
			datLeaseStartDate = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		LeaseExpiryDate
	' *********************************************************************************
	Public Property LeaseExpiryDate() As Date
		Get
			Return datLeaseExpiryDate
		End Get
		Set(ByVal Value As Date)
			datLeaseExpiryDate = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		IsComputer
	' *********************************************************************************
	Public Property IsComputer() As Boolean
		Get
			Return blnIsComputer
		End Get
		Set(ByVal Value As Boolean)
			blnIsComputer = value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		IsUnderWarranty
	' *********************************************************************************
	Public Property IsUnderWarranty() As Boolean
		Get
			Return blnIsUnderWarranty
		End Get
		Set(ByVal Value As Boolean)
			blnIsUnderWarranty = value
		End Set
	End Property

	' *********************************************************************************
	' Property:		IsBeingServiced
	' *********************************************************************************
	Public Property IsBeingServiced() As Boolean
		Get
			Return blnIsBeingServiced
		End Get
		Set(ByVal Value As Boolean)
			blnIsBeingServiced = value
		End Set
	End Property


	' Company and Contact	
	' *********************************************************************************
	' Property:		CompanyID
	' *********************************************************************************
	Public Property CompanyID() As Integer
		Get
			Return intCompanyID
		End Get
		Set(ByVal Value As Integer)
			intCompanyID = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		ContactID
	' *********************************************************************************
	Public Property ContactID() As Integer
		Get
			Return intContactID
		End Get
		Set(ByVal Value As Integer)
			intContactID = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		Email
	' *********************************************************************************
	Public Property Email() As String
		Get
			Return strEmail
		End Get
		Set(ByVal Value As String)
			strEmail = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		Fax
	' *********************************************************************************
	Public Property Fax() As String
		Get
			Return strFax
		End Get
		Set(ByVal Value As String)
			strFax = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		Mobile
	' *********************************************************************************
	Public Property Mobile() As String
		Get
			Return strMobile
		End Get
		Set(ByVal Value As String)
			strMobile = Value
		End Set
	End Property
		
	' *********************************************************************************
	' Property:		Phone
	' *********************************************************************************
	Public Property Phone() As String
		Get
			Return strPhone
		End Get
		Set(ByVal Value As String)
			strPhone = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		Extension
	' *********************************************************************************
	Public Property Extension() As String
		Get
			Return strExtension
		End Get
		Set(ByVal Value As String)
			strExtension = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		Title
	' *********************************************************************************
	Public Property Title() As String
		Get
			Return strTitle
		End Get
		Set(ByVal Value As String)
			strTitle = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		FullName
	' *********************************************************************************
	Public Property FullName() As String
		Get
			Return strFullName
		End Get
		Set(ByVal Value As String)
			' A value set here lives only in memory. The next GetAssetDetails rebuilds it from the
			' name parts.
			strFullName = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		FirstName
	' *********************************************************************************
	Public Property FirstName() As String
		Get
			Return strFirstName
		End Get
		Set(ByVal Value As String)
			strFirstName = Value
		End Set
	End Property

	' *********************************************************************************
	' Property:		MiddleName
	' *********************************************************************************
	Public Property MiddleName() As String
		Get
			Return strMiddleName
		End Get
		Set(ByVal Value As String)
			strMiddleName = Value
		End Set
	End Property
			
	' *********************************************************************************
	' Property:		Surname
	' *********************************************************************************
	Public Property Surname() As String
		Get
			Return strSurname
		End Get
		Set(ByVal Value As String)
			strSurname = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		KnownAs
	' *********************************************************************************
	Public Property KnownAs() As String
		Get
			Return strKnownAs
		End Get
		Set(ByVal Value As String)
			strKnownAs = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		Company
	' *********************************************************************************
	Public Property Company() As String
		Get
			Return strCompany
		End Get
		Set(ByVal Value As String)
			strCompany = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		Position
	' *********************************************************************************
	Public Property Position() As String
		Get
			Return strPosition
		End Get
		Set(ByVal Value As String)
			strPosition = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		Org1
	' *********************************************************************************
	Public Property Org1() As String
		Get
			Return strOrg1
		End Get
		Set(ByVal Value As String)
			strOrg1 = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		Org2
	' *********************************************************************************
	Public Property Org2() As String
		Get
			Return strOrg2
		End Get
		Set(ByVal Value As String)
			strOrg2 = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		Org3
	' *********************************************************************************
	Public Property Org3() As String
		Get
			Return strOrg3
		End Get
		Set(ByVal Value As String)
			strOrg3 = Value
		End Set
	End Property

	
	' *********************************************************************************
	' Property:		Org4
	' *********************************************************************************
	Public Property Org4() As String
		Get
			Return strOrg4
		End Get
		Set(ByVal Value As String)
			strOrg4 = Value
		End Set
	End Property
	
	' *********************************************************************************
	' Property:		Location
	' *********************************************************************************
	Public Property Location() As String
		Get
			Return strLocation
		End Get
		Set(ByVal Value As String)
			strLocation = Value
		End Set
	End Property
	
#End Region
	
#Region "     Class Methods   "
	
	' **********************************************************************************
	' Sub:			GetAssetDetails
	' Input:		AssetID (primary key)
	' Output:		Status (Boolean)
	' Purpose:		Fetch details for an asset from the database
	' **********************************************************************************
	Public Function GetAssetDetails() As Boolean
	
		' Stays False unless the SELECT returns a row, and it is the method's result. When no row
		' matches, every field keeps its previous value.
		Dim blnStatus As Boolean = False
		Dim strSQL As String	
		Dim rdrDataReader As SqlDataReader
	
		' Lists every column the method reads. A correlated subquery fetches the ModuleTypeID of
		' the row's asset type, and a missing type row makes that column NULL. AssetID is appended
		' as integer text, so it needs no quotes.
		strSQL = "SELECT AssetPID, SMSID, DateEntered, LastUpdated, AssetDisplayID, AssetTag, " & _
		"AssetTypeID, AssetManufacturerID, AssetStatusID, LocaleID, Quantity, SMSQuantity, " & _
		"SerialNumber, Model, Location, Configuration, IsComputer, ComputerName, " & _
		"PurchaseDate, PurchasePrice, PurchaseInvoice, Supplier, SupplierID, SaleDate, SalePrice, " & _
		"SaleInvoice, SoldTo, SoldToID, CurrentValue, TotalServiceCost, TotalDepreciation, Notes, " & _
		"IsUnderWarranty, WarrantyStartDate, WarrantyExpiryDate, WarrantyDetails, WarrantyTypeID, " & _
		"IsBeingServiced, LeasedFrom, LeaseSchedule, LeaseStartDate, LeaseExpiryDate, " & _
		"CompanyID, ContactID, Title, FirstName, MiddleName, Surname, KnownAs, JobTitle, Company, " & _
		"BOrg1, BOrg2, BOrg3, BOrg4, BLocation, BExtension, BPhone, BFax, BMobile, BEmail, " & _
		"SiteID, SysReplication, (select ModuleTypeID from tbl_IxvadorAssetTypes where AssetTypeID = tbl_IxvadorAssets.AssetTypeID) AS ModuleTypeID FROM tbl_IxvadorAssets WHERE AssetID = " & intAssetID.ToString
		' SqlHelper opens its own connection for this reader, and closing the reader below also
		' closes that connection. Any new early return must still reach the Close.
		rdrDataReader = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
				
		' AssetID is the lookup key, so only the first row is read. Any further rows are ignored.
		If rdrDataReader.Read Then
			blnStatus = True
			
			' Each nullable number follows the same pattern. DBNull gives 0; otherwise the Object
			' from the reader is converted implicitly to the field's type.
			If Not IsDBNull(rdrDataReader("AssetPID")) Then
				intAssetPID = rdrDataReader("AssetPID")
			Else
				intAssetPID = 0
			End If
								
			If Not IsDBNull(rdrDataReader("SMSID")) Then
				intSMSID = rdrDataReader("SMSID")
			Else
				intSMSID = 0
			End If
			
			' Dates have no Else branch. When the instance already holds a date and the column is
			' NULL, the held date stays; on a fresh instance it stays Date.MinValue.
			If Not IsDBNull(rdrDataReader("DateEntered")) Then datDateEntered = rdrDataReader("DateEntered")
			
			If Not IsDBNull(rdrDataReader("LastUpdated")) Then datLastUpdated = rdrDataReader("LastUpdated")
			If Not IsDBNull(rdrDataReader("PurchaseDate")) Then datPurchaseDate = rdrDataReader("PurchaseDate")
			If Not IsDBNull(rdrDataReader("SaleDate")) Then datSaleDate = rdrDataReader("SaleDate")

			If Not IsDBNull(rdrDataReader("WarrantyStartDate")) Then datWarrantyStartDate = rdrDataReader("WarrantyStartDate")
			If Not IsDBNull(rdrDataReader("WarrantyExpiryDate")) Then datWarrantyExpiryDate = rdrDataReader("WarrantyExpiryDate")
			
			If Not IsDBNull(rdrDataReader("LeaseStartDate")) Then datLeaseStartDate = rdrDataReader("LeaseStartDate")
			If Not IsDBNull(rdrDataReader("LeaseExpiryDate")) Then datLeaseExpiryDate = rdrDataReader("LeaseExpiryDate")
			
			If Not IsDBNull(rdrDataReader("AssetTypeID")) Then
				intAssetTypeID = rdrDataReader("AssetTypeID")
			Else
				intAssetTypeID = 0
			End If
			
			' Comes from the subquery alias, not from a column of tbl_IxvadorAssets.
			If Not IsDBNull(rdrDataReader("ModuleTypeID")) Then
				intModuleTypeID = rdrDataReader("ModuleTypeID")
			Else
				intModuleTypeID = 0
			End If
			
			If Not IsDBNull(rdrDataReader("AssetManufacturerID")) Then
				intAssetManufacturerID = rdrDataReader("AssetManufacturerID")
			Else
				intAssetManufacturerID = 0
			End If
			
			If Not IsDBNull(rdrDataReader("AssetStatusID")) Then
				intAssetStatusID = rdrDataReader("AssetStatusID")
			Else
				intAssetStatusID = 0
			End If
			
			If Not IsDBNull(rdrDataReader("LocaleID")) Then
				intLocaleID = rdrDataReader("LocaleID")
			Else
				intLocaleID = 0
			End If
			
			If Not IsDBNull(rdrDataReader("Quantity")) Then
				intQuantity = rdrDataReader("Quantity")
			Else
				intQuantity = 0
			End If
			
			If Not IsDBNull(rdrDataReader("SMSQuantity")) Then
				intSMSQuantity = rdrDataReader("SMSQuantity")
			Else
				intSMSQuantity = 0
			End If
			
			If Not IsDBNull(rdrDataReader("SupplierID")) Then
				intSupplierID = rdrDataReader("SupplierID")
			Else
				intSupplierID = 0
			End If
			
			If Not IsDBNull(rdrDataReader("SoldToID")) Then
				intSoldToID = rdrDataReader("SoldToID")
			Else
				intSoldToID = 0
			End If
			
			If Not IsDBNull(rdrDataReader("WarrantyTypeID")) Then
				intWarrantyTypeID = rdrDataReader("WarrantyTypeID")
			Else
				intWarrantyTypeID = 0
			End If
			
			' Concatenating "" with the reader value turns DBNull into an empty string and any
			' other value into its text. After a successful read these fields are never Nothing.
			strAssetDisplayID = "" & rdrDataReader("AssetDisplayID")
			strAssetTag = "" & rdrDataReader("AssetTag")
			strSerialNumber = "" & rdrDataReader("SerialNumber")
			strModel = "" & rdrDataReader("Model")
			' The Location column feeds AssetLocation. The contact's BLocation is read further
			' down into the Location property.
			strAssetLocation = "" & rdrDataReader("Location")
			strConfiguration = "" & rdrDataReader("Configuration")
			strComputerName = "" & rdrDataReader("ComputerName")
			
			strSupplier = "" & rdrDataReader("Supplier")
			strPurchaseInvoice = "" & rdrDataReader("PurchaseInvoice")
			strSaleInvoice = "" & rdrDataReader("SaleInvoice")
			strSoldTo = "" & rdrDataReader("SoldTo")
			
			strNotes = "" & rdrDataReader("Notes")
			strWarrantyDetails = "" & rdrDataReader("WarrantyDetails")
			strLeasedFrom = "" & rdrDataReader("LeasedFrom")
			strLeaseSchedule = "" & rdrDataReader("LeaseSchedule")
			
			If Not IsDBNull(rdrDataReader("PurchasePrice")) Then
				decPurchasePrice = rdrDataReader("PurchasePrice")
			Else
				decPurchasePrice = 0
			End If
			
			If Not IsDBNull(rdrDataReader("SalePrice")) Then
				decSalePrice = rdrDataReader("SalePrice")
			Else
				decSalePrice = 0
			End If
			
			If Not IsDBNull(rdrDataReader("CurrentValue")) Then
				decCurrentValue = rdrDataReader("CurrentValue")
			Else
				decCurrentValue = 0
			End If
			
			If Not IsDBNull(rdrDataReader("TotalServiceCost")) Then
				decTotalServiceCost = rdrDataReader("TotalServiceCost")
			Else
				decTotalServiceCost = 0
			End If
			
			If Not IsDBNull(rdrDataReader("TotalDepreciation")) Then
				decTotalDepreciation = rdrDataReader("TotalDepreciation")
			Else
				decTotalDepreciation = 0
			End If
						
			' Bit columns arrive as Boolean and are assigned directly; NULL becomes False.
			If Not IsDBNull(rdrDataReader("IsComputer")) Then
				blnIsComputer = rdrDataReader("IsComputer")
			Else
				blnIsComputer = False
			End If
			
			If Not IsDBNull(rdrDataReader("IsUnderWarranty")) Then
				blnIsUnderWarranty = rdrDataReader("IsUnderWarranty")
			Else
				blnIsUnderWarranty = False
			End If
			
			If Not IsDBNull(rdrDataReader("IsBeingServiced")) Then
				blnIsBeingServiced = rdrDataReader("IsBeingServiced")
			Else
				blnIsBeingServiced = False
			End If	
			
			'Contact / Company details
			If Not IsDBNull(rdrDataReader("CompanyID")) Then
				intCompanyID = rdrDataReader("CompanyID")
			Else
				intCompanyID = 0
			End If	
				
			If Not IsDBNull(rdrDataReader("ContactID")) Then
				intContactID = rdrDataReader("ContactID")
			Else
				intContactID = 0
			End If
			
			' The name parts must be read before FullName is assembled from them below.
			strTitle = "" & rdrDataReader("Title")
			strFirstName = "" & rdrDataReader("FirstName")
			strMiddleName = "" & rdrDataReader("MiddleName")
			strSurname = "" & rdrDataReader("Surname")
			strKnownAs = "" & rdrDataReader("KnownAs")
						
			' Title, FirstName, MiddleName and Surname are joined by one space only between
			' non-empty parts. Title "Mr" with an empty FirstName gives "Mr", a Surname alone "Doe".
			strFullName = ""
			If strTitle <> "" Then
				strFullName = strTitle
			End If
			If strFirstName <> "" Then
				If strFullName <> "" Then
					strFullName = strFullName & " " & strFirstName
				Else
					strFullName = strFirstName
				End If
			End If
			If strMiddleName <> "" Then
				If strFullName <> "" Then
					strFullName = strFullName & " " & strMiddleName
				Else
					strFullName = strMiddleName
				End If
			End If
			If strSurname <> "" Then	
				If strFullName <> "" Then
					strFullName = strFullName & " " & strSurname
				Else
					strFullName = strSurname
				End If
			End If
			
			strCompany = "" & rdrDataReader("Company")
			' JobTitle is the column behind the Position property.
			strPosition = "" & rdrDataReader("JobTitle")
			' Org1 to Org4 come from the B-prefixed business columns, like the phone and email
			' fields after them.
			strOrg1 = "" & rdrDataReader("BOrg1")
			strOrg2 = "" & rdrDataReader("BOrg2")
			strOrg3 = "" & rdrDataReader("BOrg3")
			strOrg4 = "" & rdrDataReader("BOrg4")
			strLocation = "" & rdrDataReader("BLocation")
			strPhone = "" & rdrDataReader("BPhone")
			strExtension = "" & rdrDataReader("BExtension")
			strFax = "" & rdrDataReader("BFax")
			strMobile = "" & rdrDataReader("BMobile")
			strEmail = "" & rdrDataReader("BEmail")
		End If
				
		' Runs whether or not a row was found, releasing the reader and its connection before the
		' result is returned.
		rdrDataReader.Close()
		rdrDataReader = Nothing
		
		' True means the fields now hold the stored row. False means no asset has this AssetID.
		Return blnStatus
		
	End Function
	
	' **********************************************************************************
	' Sub:			SetSMSID
	' Input:		New SMSID
	' Output:		Status (Boolean)
	' Purpose:		Set the local SMSID (for the version of the asset in the local DB)
	' **********************************************************************************
	Public Function SetSMSID(ByVal intNewSMSID As Integer) As Boolean
		
		' Changes only the SMSID and LastUpdated columns. The instance's own SMSID field is not
		' updated, so it matches the table again only after another GetAssetDetails.
		Dim blnStatus As Boolean
		Dim intRowsAffected As Integer
		Dim strSQL As String	
	
		' LastUpdated is local Now() in the culture-independent sortable format (yyyy-MM-ddTHH:mm:ss),
		' the same text format the other writes use.
		strSQL = "UPDATE tbl_IxvadorAssets SET SMSID = " & intNewSMSID.ToString & _
		", LastUpdated = '" & Format(Now(), "s") & _
		"' WHERE AssetID = " & intAssetID.ToString()
		' ExecuteNonQuery returns how many rows the UPDATE touched, which is 0 when no row has
		' this AssetID.
		intRowsAffected = SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.Text, strSQL)
		
		' The call never inserts, so a missing asset gives False instead of creating a row.
		If intRowsAffected > 0 Then
			blnStatus = True
		Else
			blnStatus = False
		End If

		Return blnStatus
		
	End Function
	
	' **********************************************************************************
	' Sub:			SetAssetDetails
	' Input:		AssetID (primary key)
	' Output:		Status (Boolean)
	' Purpose:		Update / insert (if the asset does not exist yet) an asset in the database
	' **********************************************************************************
	Public Function SetAssetDetails() As Boolean
	
		' Serves twice: first as the flag saying the row exists, set by the lookup below, and then
		' as the result of the write.
		Dim blnStatus As Boolean = False
		Dim intRowsAffected As Integer
		Dim rdrDataReader As SqlDataReader
		Dim strSQL As String	
		Dim strSQLFields As String
		Dim strSQLValues As String
		
		' Looks up the row by AssetID and fetches its stored SMSID in the same query.
		strSQL = "SELECT AssetID, SMSID FROM tbl_IxvadorAssets WHERE AssetID = " & intAssetID.ToString
		rdrDataReader = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
		
		If rdrDataReader.Read Then
			blnStatus = True
			
			' Overwrites the instance's SMSID with the stored value, so the UPDATE branch writes
			' back what is already there. A NULL becomes 0 and is then stored as 0.
			If Not IsDBNull(rdrDataReader("SMSID")) Then
				intSMSID = rdrDataReader("SMSID")
			Else
				intSMSID = 0
			End If
		End If
		
		' The reader and its connection are released before the second statement opens a
		' connection of its own.
		rdrDataReader.Close()
		rdrDataReader = Nothing
	
		' No existing row leads to an INSERT of every mapped field. An existing row leads to an
		' UPDATE of the same fields, minus the ones fixed at creation.
		If blnStatus = False Then
			
			' Values are matched to these columns by position. Adding or moving a column means
			' adding or moving its value at the same place in strSQLValues below.
			strSQLFields = "(AssetID, AssetPID, SMSID, SiteID, DateEntered, LastUpdated, AssetDisplayID, " & _
			"AssetTag, AssetTypeID, AssetManufacturerID, AssetStatusID, LocaleID, Quantity, SMSQuantity, " & _
			"SerialNumber, Model, Location, Configuration, Notes, IsComputer, ComputerName, PurchaseDate, " & _
			"PurchasePrice, PurchaseInvoice, Supplier, SupplierID, SaleDate, SalePrice, SaleInvoice, " & _
			"SoldTo, SoldToID, CurrentValue, TotalServiceCost, TotalDepreciation, " & _
			"IsUnderWarranty, WarrantyStartDate, WarrantyExpiryDate, WarrantyTypeID, " & _
			"WarrantyDetails, LeasedFrom, LeaseSchedule, LeaseStartDate, LeaseExpiryDate, CompanyID, ContactID, " & _
			"Title, FirstName, MiddleName, Surname, KnownAs, JobTitle, Company, BOrg1, BOrg2, BLocation, " & _
			"BPhone, BExtension, BFax, BMobile, BEmail, IsBeingServiced, SysReplication)"
			
			' String values are wrapped in single quotes with embedded quotes doubled, so it's is
			' sent as 'it''s'. Numbers go in bare. DateEntered and LastUpdated both get Now, so
			' the instance's own date fields are not used.
			strSQLValues = "(" & intAssetID.ToString & ", " & intAssetPID.ToString & ", " & intSMSID.ToString & ", " & _
			intSiteID.ToString & ", " & _
			"'" & Format(Now(), "s") & "', '" & _
			Format(Now(), "s") & "', '" & _
			Replace(strAssetDisplayID, "'", "''") & "', '" & _
			Replace(strAssetTag, "'", "''") & "', " & _
			intAssetTypeID.ToString & ", " & intAssetManufacturerID.ToString & ", " & _
			intAssetStatusID.ToString & ", " & intLocaleID.ToString & ", " & _
			intQuantity.ToString & ", " & intSMSQuantity.ToString & ", " & _
			"'" & Replace(strSerialNumber, "'", "''") & "', " & _
			"'" & Replace(strModel, "'", "''") & "', " & _
			"'" & Replace(strAssetLocation, "'", "''") & "', " & _
			"'" & Replace(strConfiguration, "'", "''") & "', " & _
			"'" & Replace(strNotes, "'", "''") & "', "
			' Booleans become 1 or 0 for the bit columns, in the same position as IsComputer in
			' the column list.
			If blnIsComputer = True Then
				strSQLValues = strSQLValues & "1, "
			Else
				strSQLValues = strSQLValues & "0, "
			End If
			strSQLValues = strSQLValues & "'" & Replace(strComputerName, "'", "''") & "', "
				
			' Only the date part is compared, so Date.MinValue with any time is written as NULL.
			' Every other date is written with its time as yyyy-MM-ddTHH:mm:ss.
			If Format(datPurchaseDate, "yyyy-MM-dd") = "0001-01-01" Then
				strSQLValues = strSQLValues & "NULL, "
			Else
				strSQLValues = strSQLValues & "'" & Format(datPurchaseDate, "s") & "', "
			End If
										
			' PurchasePrice, PurchaseInvoice, Supplier and SupplierID follow PurchaseDate,
			' matching the column list. The decimal and the ID go in unquoted.
			strSQLValues = strSQLValues & decPurchasePrice.ToString & ", " & _
			"'" & Replace(strPurchaseInvoice, "'", "''") & "', " & _
			"'" & Replace(strSupplier, "'", "''") & "', " & _
			intSupplierID.ToString & ", "
			
			If Format(datSaleDate, "yyyy-MM-dd") = "0001-01-01" Then
				strSQLValues = strSQLValues & "NULL, "
			Else
				strSQLValues = strSQLValues & "'" & Format(datSaleDate, "s") & "', "
			End If
			
			' The sale block and the three financial totals continue in column-list order, through
			' TotalDepreciation.
			strSQLValues = strSQLValues & decSalePrice.ToString & ", " & _
			"'" & Replace(strSaleInvoice, "'", "''") & "', " & _
			"'" & Replace(strSoldTo, "'", "''") & "', " & _
			intSoldToID.ToString & ", " & _
			decCurrentValue.ToString & ", " & _
			decTotalServiceCost.ToString & ", " & _
			decTotalDepreciation.ToString & ", "
			If blnIsUnderWarranty = True Then
				strSQLValues = strSQLValues & "1, "
			Else
				strSQLValues = strSQLValues & "0, "
			End If
										
			If Format(datWarrantyStartDate, "yyyy-MM-dd") = "0001-01-01" Then
				strSQLValues = strSQLValues & "NULL, "
			Else
				strSQLValues = strSQLValues & "'" & Format(datWarrantyStartDate, "s") & "', "
			End If
			
			If Format(datWarrantyExpiryDate, "yyyy-MM-dd") = "0001-01-01" Then
				strSQLValues = strSQLValues & "NULL, "
			Else
				strSQLValues = strSQLValues & "'" & Format(datWarrantyExpiryDate, "s") & "', "
			End If
			
			' In the INSERT, WarrantyTypeID comes after both warranty dates because that is where
			' the column list places it.
			strSQLValues = strSQLValues & intWarrantyTypeID.ToString & ", " & _
			"'" & Replace(strWarrantyDetails, "'", "''") & "', " & _
			"'" & Replace(strLeasedFrom, "'", "''") & "', " & _
			"'" & Replace(strLeaseSchedule, "'", "''") & "', "
												
			If Format(datLeaseStartDate, "yyyy-MM-dd") = "0001-01-01" Then
				strSQLValues = strSQLValues & "NULL, "
			Else
				strSQLValues = strSQLValues & "'" & Format(datLeaseStartDate, "s") & "', "
			End If
			
			If Format(datLeaseExpiryDate, "yyyy-MM-dd") = "0001-01-01" Then
				strSQLValues = strSQLValues & "NULL, "
			Else
				strSQLValues = strSQLValues & "'" & Format(datLeaseExpiryDate, "s") & "', "
			End If
			
			' Contact values follow in column order: JobTitle takes Position, then come Company,
			' BOrg1, BOrg2, and BLocation, which takes the contact Location, not AssetLocation.
			strSQLValues = strSQLValues & intCompanyID.ToString & ", " & intContactID.ToString & ", " & _
			"'" & Replace(strTitle, "'", "''") & "', " & _
			"'" & Replace(strFirstName, "'", "''") & "', " & _
			"'" & Replace(strMiddleName, "'", "''") & "', " & _
			"'" & Replace(strSurname, "'", "''") & "', " & _
			"'" & Replace(strKnownAs, "'", "''") & "', " & _
			"'" & Replace(strPosition, "'", "''") & "', " & _
			"'" & Replace(strCompany, "'", "''") & "', " & _
			"'" & Replace(strOrg1, "'", "''") & "', " & _
			"'" & Replace(strOrg2, "'", "''") & "', " & _
			"'" & Replace(strLocation, "'", "''") & "', " & _
			"'" & Replace(strPhone, "'", "''") & "', " & _
			"'" & Replace(strExtension, "'", "''") & "', " & _
			"'" & Replace(strFax, "'", "''") & "', " & _
			"'" & Replace(strMobile, "'", "''") & "', " & _
			"'" & Replace(strEmail, "'", "''") & "', "
			If blnIsBeingServiced = True Then
				strSQLValues = strSQLValues & "1, "
			Else
				strSQLValues = strSQLValues & "0, "
			End If
			' SysReplication closes the value list, matching the last column, and the ")"
			' completes the VALUES group.
			strSQLValues = strSQLValues & intSysReplication.ToString & ")"
		
			' The column list already carries its parentheses, so the two parts are joined with
			' only the keywords between them.
			strSQL = "INSERT INTO tbl_IxvadorAssets " & strSQLFields & " VALUES " & strSQLValues
		Else
			' Sets the same columns as the INSERT except AssetID, SiteID and DateEntered, which
			' keep their stored values. LastUpdated gets Now, as in the insert.
			strSQL = "UPDATE tbl_IxvadorAssets Set " & _
			"AssetPID = " & intAssetPID.ToString & ", " & _
			"SMSID = " & intSMSID.ToString & ", " & _
			"LastUpdated = '" & Format(Now(), "s") & "', " & _
			"AssetDisplayID = '" & Replace(strAssetDisplayID, "'", "''") & "', " & _
			"AssetTag = '" & Replace(strAssetTag, "'", "''") & "', " & _
			"AssetTypeID = " & intAssetTypeID.ToString & ", " & _
			"AssetManufacturerID = " & intAssetManufacturerID.ToString & ", " & _
			"AssetStatusID = " & intAssetStatusID.ToString & ", " & _
			"LocaleID = " & intLocaleID.ToString & ", " & _
			"Quantity = " & intQuantity.ToString & ", " & _
			"SMSQuantity = " & intSMSQuantity.ToString & ", " & _
			"SerialNumber = '" & Replace(strSerialNumber, "'", "''") & "', " & _
			"Model = '" & Replace(strModel, "'", "''") & "', " & _
			"Location = '" & Replace(strAssetLocation, "'", "''") & "', " & _
			"Configuration = '" & Replace(strConfiguration, "'", "''") & "', " & _
			"Notes = '" & Replace(strNotes, "'", "''") & "', "
			If blnIsComputer = True Then
				strSQL = strSQL & "IsComputer = 1, "
			Else
				strSQL = strSQL & "IsComputer = 0, "
			End If
			strSQL = strSQL & "ComputerName = '" & Replace(strComputerName, "'", "''") & "', "
				' Each nullable date becomes Column = NULL for Date.MinValue, so clearing a date
				' on the instance clears it in the table.
				If Format(datPurchaseDate, "yyyy-MM-dd") = "0001-01-01" Then
					strSQL = strSQL & "PurchaseDate = NULL, "
				Else
					strSQL = strSQL & "PurchaseDate = '" & Format(datPurchaseDate, "s") & "', "
				End If
			strSQL = strSQL & "PurchasePrice = " & decPurchasePrice.ToString & ", " & _
			"PurchaseInvoice = '" & Replace(strPurchaseInvoice, "'", "''") & "', " & _
			"Supplier = '" & Replace(strSupplier, "'", "''") & "', " & _
			"SupplierID = " & intSupplierID.ToString & ", "
				If Format(datSaleDate, "yyyy-MM-dd") = "0001-01-01" Then
					strSQL = strSQL & "SaleDate = NULL, "
				Else
					strSQL = strSQL & "SaleDate = '" & Format(datSaleDate, "s") & "', "
				End If
			strSQL = strSQL & "SalePrice = " & decSalePrice.ToString & ", " & _
			"SaleInvoice = '" & Replace(strSaleInvoice, "'", "''") & "', " & _
			"SoldTo = '" & Replace(strSoldTo, "'", "''") & "', " & _
			"SoldToID = " & intSoldToID.ToString & ", " & _
			"CurrentValue = " & decCurrentValue.ToString & ", " & _
			"TotalServiceCost = " & decTotalServiceCost.ToString & ", " & _
			"TotalDepreciation = " & decTotalDepreciation.ToString & ", "
			If blnIsUnderWarranty = True Then
				strSQL = strSQL & "IsUnderWarranty = 1, "
			Else
				strSQL = strSQL & "IsUnderWarranty = 0, "
			End If
				If Format(datWarrantyStartDate, "yyyy-MM-dd") = "0001-01-01" Then
					strSQL = strSQL & "WarrantyStartDate = NULL, "
				Else
					strSQL = strSQL & "WarrantyStartDate = '" & Format(datWarrantyStartDate, "s") & "', "
				End If
				If Format(datWarrantyExpiryDate, "yyyy-MM-dd") = "0001-01-01" Then
					strSQL = strSQL & "WarrantyExpiryDate = NULL, "
				Else
					strSQL = strSQL & "WarrantyExpiryDate = '" & Format(datWarrantyExpiryDate, "s") & "', "
				End If
				If Format(datLeaseStartDate, "yyyy-MM-dd") = "0001-01-01" Then
					strSQL = strSQL & "LeaseStartDate = NULL, "
				Else
					strSQL = strSQL & "LeaseStartDate = '" & Format(datLeaseStartDate, "s") & "', "
				End If
				If Format(datLeaseExpiryDate, "yyyy-MM-dd") = "0001-01-01" Then
					strSQL = strSQL & "LeaseExpiryDate = NULL, "
				Else
					strSQL = strSQL & "LeaseExpiryDate = '" & Format(datLeaseExpiryDate, "s") & "', "
				End If
			' Here WarrantyTypeID comes after the lease dates. Order is free in an UPDATE because
			' each value is named by its column.
			strSQL = strSQL & "WarrantyTypeID = " & intWarrantyTypeID.ToString & ", " & _
			"WarrantyDetails = '" & Replace(strWarrantyDetails, "'", "''") & "', " & _
			"LeasedFrom = '" & Replace(strLeasedFrom, "'", "''") & "', " & _
			"LeaseSchedule = '" & Replace(strLeaseSchedule, "'", "''") & "', " & _
			"CompanyID = " & intCompanyID.ToString & ", " & _
			"ContactID = " & intContactID.ToString & ", " & _
			"Title = '" & Replace(strTitle, "'", "''") & "', " & _
			"FirstName = '" & Replace(strFirstName, "'", "''") & "', " & _
			"MiddleName = '" & Replace(strMiddleName, "'", "''") & "', " & _
			"Surname = '" & Replace(strSurname, "'", "''") & "', " & _
			"KnownAs = '" & Replace(strKnownAs, "'", "''") & "', " & _
			"JobTitle = '" & Replace(strPosition, "'", "''") & "', " & _
			"Company = '" & Replace(strCompany, "'", "''") & "', " & _
			"BOrg1 = '" & Replace(strOrg1, "'", "''") & "', " & _
			"BOrg2 = '" & Replace(strOrg2, "'", "''") & "', " & _
			"BLocation = '" & Replace(strLocation, "'", "''") & "', " & _
			"BPhone = '" & Replace(strPhone, "'", "''") & "', " & _
			"BExtension = '" & Replace(strExtension, "'", "''") & "', " & _
			"BFax = '" & Replace(strFax, "'", "''") & "', " & _
			"BMobile = '" & Replace(strMobile, "'", "''") & "', " & _
			"BEmail = '" & Replace(strEmail, "'", "''") & "', "
			If blnIsBeingServiced = True Then
				strSQL = strSQL & "IsBeingServiced = 1, "
			Else
				strSQL = strSQL & "IsBeingServiced = 0, "
			End If
			' Every SET item ends with a comma and space, so the last one, SysReplication, is
			' joined directly to the WHERE clause without a trailing comma.
			strSQL = strSQL & "SysReplication = " & intSysReplication.ToString & " WHERE AssetID = " & intAssetID.ToString
		End If
		
		' Runs whichever statement was built, on a new connection.
		intRowsAffected = SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.Text, strSQL)
		
		' True when the INSERT or UPDATE changed at least one row; otherwise False.
		If intRowsAffected > 0 Then
			blnStatus = True
		Else
			blnStatus = False
		End If
		
		Return blnStatus
		
	End Function
	
	' **********************************************************************************
	' Sub:			AddAssetToCall
	' Input:		CallID, AssetID & SiteID
	' Output:		Integer (rows affected, i.e. 1 = success, 0 = fail)
	' Purpose:		Add a the AssetID to the CallID to join the two 
	' **********************************************************************************
	Public Function AddAssetToCall(ByVal intCallID As Integer, ByVal intAssetID As Integer, ByVal intSiteID As Integer) As Integer
	
		' The parameters intAssetID and intSiteID shadow the fields of the same names. The method
		' uses only its arguments, ignoring the instance's AssetID and SiteID, and takes nothing
		' from the instance but ConnectionString.
		Dim intReturnValue As Integer = 0
		Dim intRowsAffected As Integer
		Dim blnAdd As Boolean
		Dim rdrDataReader As SqlDataReader
		Dim strSQL As String	 
		
		' Assumes a new link until the lookup below finds an existing row for this CallID and
		' AssetID.
		blnAdd = True
		strSQL = "SELECT AssetID FROM tbl_CallAssets WHERE CallID = " & intCallID.ToString & _
		" AND AssetID = " & intAssetID.ToString
		rdrDataReader = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
		
		' Any matching row, removed or not, means the existing link is reused instead of a second
		' row being inserted.
		If rdrDataReader.Read Then
			blnAdd = False
		End If
		
		rdrDataReader.Close()
		rdrDataReader = Nothing
		
		Dim intCallAssetReplication As Integer
		
		' Math.Pow returns a Double that is converted to Integer on assignment: SiteID 0 gives 1
		' and SiteID 3 gives 8. Only SiteID 0 to 30 fits. At 31 the result, 2147483648, exceeds
		' Integer's range and the conversion throws.
		intCallAssetReplication = Math.Pow(2, intSiteID)
		
		' A new link is inserted with Removed = 0. An existing one has Removed reset to 0, which
		' reactivates a link that RemoveAssetFromCall flagged earlier. Both paths stamp the new
		' replication value.
		If blnAdd = True Then
			strSQL = "INSERT INTO tbl_CallAssets (CallID, SiteID, AssetID, Removed, SysReplication) " & _
			"VALUES (" & intCallID.ToString & ", " & intSiteID.ToString & ", " & intAssetID.ToString & ", 0, " & intCallAssetReplication.ToString & ")"
		Else
			strSQL = "UPDATE tbl_CallAssets SET Removed = 0, SysReplication = " & intCallAssetReplication.ToString & _
			" WHERE AssetID = " & intAssetID.ToString & " AND CallID = " & intCallID.ToString
		End If
		' Returns ExecuteNonQuery's row count: 1 for the insert, or the number of matching rows
		' the update touched.
		intReturnValue = SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.Text, strSQL)
		
		Return intReturnValue
	
	End Function		
	
	' **********************************************************************************
	' Sub:			RemoveAssetFromCall
	' Input:		CallID, AssetID & SiteID
	' Output:		Integer (rows affected, 1 = success, 0 = fail)
	' Purpose:		Remove a the AssetID from the CallID (do not delete, flag as removed)
	' **********************************************************************************
	Public Function RemoveAssetFromCall(ByVal intCallID As Integer, ByVal intAssetID As Integer, ByVal intSiteID As Integer) As Integer
		
		' Flags the link instead of deleting it, so AddAssetToCall can later reactivate the same
		' row. Like AddAssetToCall, it uses its own AssetID and SiteID arguments, not the instance
		' fields.
		Dim intRowsAffected As Integer
		Dim strSQL As String	 
		Dim intCallAssetReplication As Integer
		
		' Same power-of-two derivation as AddAssetToCall, so SiteID 2 gives 4.
		intCallAssetReplication = Math.Pow(2, intSiteID)
			
		strSQL = "UPDATE tbl_CallAssets SET Removed = 1, SysReplication = " & intCallAssetReplication.ToString & _
		" WHERE AssetID = " & intAssetID.ToString & " AND CallID = " & intCallID.ToString
		' A CallID and AssetID pair with no row gives 0, and no row is inserted.
		intRowsAffected = SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.Text, strSQL)
		Return intRowsAffected
		
	End Function
	
	' **********************************************************************************
	' Function:		GenerateAuditLogs
	' Input:		Old + new asset details, audit log object, SiteID, LoggedByID, system labels
	' Purpose:		Write an audit log entry for each group of changed asset details
	' **********************************************************************************
	Public Function GenerateAuditLogs(ByVal oIxvadorAssetDetailsOld As IxvadorAssetDetails, ByVal oIxvadorAssetDetailsNew As IxvadorAssetDetails, ByVal oIxvadorAssetAuditLog As IxvadorAsset_AuditLog, ByVal intSiteID As Integer, ByVal intLoggedByID As Integer, ByVal hshSystemLabels As Hashtable)
			
		' Compares the two instances and writes one audit entry per changed group through
		' Update_AuditLog, with a fixed number for each group: 1 to 12 and 14 to 19. Entries are
		' HTML, with <br> between lines and free text escaped by HtmlText. The ID-to-name lookups
		' use this instance's ConnectionString, so it must be set whichever instances are
		' compared.
		Dim intRowsAffected As Integer
		Dim strTemp As String
		
		'Asset details
		If oIxvadorAssetDetailsNew.AssetDisplayID <> oIxvadorAssetDetailsOld.AssetDisplayID Then
			' The entry shows the old value, then the new one, each escaped. With old A1 and new
			' A2 the text reads Asset Display ID changed from<br><br>A1<br><br>to<br><br>A2.
			strTemp = "Asset Display ID changed from<br><br>" & _
			HtmlText(oIxvadorAssetDetailsOld.AssetDisplayID) & "<br><br>" & _
			"to<br><br>" & HtmlText(oIxvadorAssetDetailsNew.AssetDisplayID)
			' The row count from the audit call is stored but not tested, so a log write that
			' affects nothing does not stop the remaining comparisons.
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 1, intLoggedByID, strTemp)
		End If
		
		If oIxvadorAssetDetailsNew.AssetTag <> oIxvadorAssetDetailsOld.AssetTag Then
			strTemp = "Asset Tag changed from<br><br>" & _
			HtmlText(oIxvadorAssetDetailsOld.AssetTag) & "<br><br>" & _
			"to<br><br>" & HtmlText(oIxvadorAssetDetailsNew.AssetTag)
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 2, intLoggedByID, strTemp)
		End If

		If oIxvadorAssetDetailsNew.AssetTypeID <> oIxvadorAssetDetailsOld.AssetTypeID Then
			' ID fields are logged by name, not number. Each side is looked up with its own query,
			' and an ID with no row, such as 0, shows as Unassigned.
			strTemp = "Asset Type changed from<br><br>" & _
			HtmlText(GetAssetType(oIxvadorAssetDetailsOld.AssetTypeID)) & "<br><br>" & _
			"to<br><br>" & HtmlText(GetAssetType(oIxvadorAssetDetailsNew.AssetTypeID))
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 3, intLoggedByID, strTemp)
		End If
		
		If oIxvadorAssetDetailsNew.AssetManufacturerID <> oIxvadorAssetDetailsOld.AssetManufacturerID Then
			strTemp = "Asset Manufacturer changed from<br><br>" & _
			HtmlText(GetAssetManufacturer(oIxvadorAssetDetailsOld.AssetManufacturerID)) & "<br><br>" & _
			"to<br><br>" & HtmlText(GetAssetManufacturer(oIxvadorAssetDetailsNew.AssetManufacturerID))
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 4, intLoggedByID, strTemp)
		End If
		
		If oIxvadorAssetDetailsNew.AssetStatusID <> oIxvadorAssetDetailsOld.AssetStatusID Then
			strTemp = "Asset Status changed from<br><br>" & _
			HtmlText(GetAssetStatus(oIxvadorAssetDetailsOld.AssetStatusID)) & "<br><br>" & _
			"to<br><br>" & HtmlText(GetAssetStatus(oIxvadorAssetDetailsNew.AssetStatusID))
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 5, intLoggedByID, strTemp)
		End If
		
		If oIxvadorAssetDetailsNew.Quantity <> oIxvadorAssetDetailsOld.Quantity Then
			' Quantities are integers, so they are written with ToString and need no escaping.
			strTemp = "Asset Quantity changed from<br><br>" & _
			oIxvadorAssetDetailsOld.Quantity.ToString & "<br><br>" & _
			"to<br><br>" & oIxvadorAssetDetailsNew.Quantity.ToString
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 6, intLoggedByID, strTemp)
		End If
		
		If oIxvadorAssetDetailsNew.SMSQuantity <> oIxvadorAssetDetailsOld.SMSQuantity Then
			strTemp = "Asset SMS Quantity changed from<br><br>" & _
			oIxvadorAssetDetailsOld.SMSQuantity.ToString & "<br><br>" & _
			"to<br><br>" & oIxvadorAssetDetailsNew.SMSQuantity.ToString
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 7, intLoggedByID, strTemp)
		End If

		If oIxvadorAssetDetailsNew.SerialNumber <> oIxvadorAssetDetailsOld.SerialNumber Then
			strTemp = "Asset Serial Number changed from<br><br>" & _
			HtmlText(oIxvadorAssetDetailsOld.SerialNumber) & "<br><br>" & _
			"to<br><br>" & HtmlText(oIxvadorAssetDetailsNew.SerialNumber)
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 8, intLoggedByID, strTemp)
		End If
		
		If oIxvadorAssetDetailsNew.Model <> oIxvadorAssetDetailsOld.Model Then
			strTemp = "Asset Model changed from<br><br>" & _
			HtmlText(oIxvadorAssetDetailsOld.Model) & "<br><br>" & _
			"to<br><br>" & HtmlText(oIxvadorAssetDetailsNew.Model)
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 9, intLoggedByID, strTemp)
		End If
		
		If oIxvadorAssetDetailsNew.AssetLocation <> oIxvadorAssetDetailsOld.AssetLocation Then
			strTemp = "Asset Location changed from<br><br>" & _
			HtmlText(oIxvadorAssetDetailsOld.AssetLocation) & "<br><br>" & _
			"to<br><br>" & HtmlText(oIxvadorAssetDetailsNew.AssetLocation)
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 10, intLoggedByID, strTemp)
		End If
		
		If oIxvadorAssetDetailsNew.Configuration <> oIxvadorAssetDetailsOld.Configuration Then
			strTemp = "Asset Configuration changed from<br><br>" & _
			HtmlText(oIxvadorAssetDetailsOld.Configuration) & "<br><br>" & _
			"to<br><br>" & HtmlText(oIxvadorAssetDetailsNew.Configuration)
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 11, intLoggedByID, strTemp)
		End If
		
		If oIxvadorAssetDetailsNew.Notes <> oIxvadorAssetDetailsOld.Notes Then
			strTemp = "Asset Notes changed from<br><br>" & _
			HtmlText(oIxvadorAssetDetailsOld.Notes) & "<br><br>" & _
			"to<br><br>" & HtmlText(oIxvadorAssetDetailsNew.Notes)
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 12, intLoggedByID, strTemp)
		End If
		
		If oIxvadorAssetDetailsNew.ComputerName <> oIxvadorAssetDetailsOld.ComputerName Then
			strTemp = "Asset Computer Name changed from<br><br>" & _
			HtmlText(oIxvadorAssetDetailsOld.ComputerName) & "<br><br>" & _
			"to<br><br>" & HtmlText(oIxvadorAssetDetailsNew.ComputerName)
			' ComputerName uses entry number 14. This method passes no entry 13.
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 14, intLoggedByID, strTemp)
		End If
		
		' A change in any of these eight purchase and sale fields writes one combined entry that
		' lists all of them, before and after, including the unchanged ones. Supplier and buyer
		' are compared through SupplierID and SoldToID only; the Supplier and SoldTo text fields
		' are not compared.
		If oIxvadorAssetDetailsNew.PurchaseDate <> oIxvadorAssetDetailsOld.PurchaseDate Or _
		oIxvadorAssetDetailsNew.PurchasePrice <> oIxvadorAssetDetailsOld.PurchasePrice Or _
		oIxvadorAssetDetailsNew.SaleDate <> oIxvadorAssetDetailsOld.SaleDate Or _
		oIxvadorAssetDetailsNew.SalePrice <> oIxvadorAssetDetailsOld.SalePrice Or _
		oIxvadorAssetDetailsNew.SupplierID <> oIxvadorAssetDetailsOld.SupplierID Or _
		oIxvadorAssetDetailsNew.PurchaseInvoice <> oIxvadorAssetDetailsOld.PurchaseInvoice Or _
		oIxvadorAssetDetailsNew.SoldToID <> oIxvadorAssetDetailsOld.SoldToID Or _
		oIxvadorAssetDetailsNew.SaleInvoice <> oIxvadorAssetDetailsOld.SaleInvoice Then
			' Purchase Date uses Date.ToString in the current culture, so Date.MinValue appears as
			' a date in year 1, not as a blank.
			strTemp = "Asset Purchase / Sale Details changed from<br><br>Purchase Date: " & _
			oIxvadorAssetDetailsOld.PurchaseDate.ToString & "<br>Purchase Price: " & _
			oIxvadorAssetDetailsOld.PurchasePrice.ToString & "<br>Supplier: " & _
			HtmlText(GetSupplier(oIxvadorAssetDetailsOld.SupplierID)) & "<br>Purchase Invoice: " & _
			HtmlText(oIxvadorAssetDetailsOld.PurchaseInvoice) & "<br>Sale Date: " & _
			oIxvadorAssetDetailsOld.SaleDate & "<br>Sale Price: " & _
			oIxvadorAssetDetailsOld.SalePrice.ToString & "<br>Sold To: " & _
			HtmlText(GetSoldTo(oIxvadorAssetDetailsOld.SoldToID)) & "<br>Invoice: " & _
			HtmlText(oIxvadorAssetDetailsOld.SaleInvoice) & "<br><br><br>to<br><br>Purchase Date: " & _
			oIxvadorAssetDetailsNew.PurchaseDate.ToString & "<br>Purchase Price: " & _
			oIxvadorAssetDetailsNew.PurchasePrice.ToString & "<br>Supplier: " & _
			HtmlText(GetSupplier(oIxvadorAssetDetailsNew.SupplierID)) & "<br>Purchase Invoice: " & _
			HtmlText(oIxvadorAssetDetailsNew.PurchaseInvoice) & "<br>Sale Date: " & _
			oIxvadorAssetDetailsNew.SaleDate & "<br>Sale Price: " & _
			oIxvadorAssetDetailsNew.SalePrice.ToString & "<br>Sold To: " & _
			HtmlText(GetSoldTo(oIxvadorAssetDetailsNew.SoldToID)) & "<br>Invoice: " & _
			HtmlText(oIxvadorAssetDetailsNew.SaleInvoice)
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 15, intLoggedByID, strTemp)
		End If
		
		' A change in any of the three financial values writes one entry with all three, before
		' and after. CStr gives each Decimal's current-culture text.
		If oIxvadorAssetDetailsNew.CurrentValue <> oIxvadorAssetDetailsOld.CurrentValue Or _
		oIxvadorAssetDetailsNew.TotalServiceCost <> oIxvadorAssetDetailsOld.TotalServiceCost Or _
		oIxvadorAssetDetailsNew.TotalDepreciation <> oIxvadorAssetDetailsOld.TotalDepreciation Then
			strTemp = "Asset Financial Details changed from<br><br>Current Value: " & _
			CStr(oIxvadorAssetDetailsOld.CurrentValue) & "<br>Total Service Cost: " & _
			CStr(oIxvadorAssetDetailsOld.TotalServiceCost) & "<br>Total Depreciation: " & _
			CStr(oIxvadorAssetDetailsOld.TotalDepreciation) & "<br><br><br>to<br><br>Current Value: " & _
			CStr(oIxvadorAssetDetailsNew.CurrentValue) & "<br>Total Service Cost: " & _
			CStr(oIxvadorAssetDetailsNew.TotalServiceCost) & "<br>Total Depreciation: " & _
			CStr(oIxvadorAssetDetailsNew.TotalDepreciation) 
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 16, intLoggedByID, strTemp)
		End If
		
		' The lease text and dates are compared together, and a change in any one logs all four.
		' CStr on a Date uses VB's conversion, which omits a midnight time of day.
		If oIxvadorAssetDetailsNew.LeasedFrom <> oIxvadorAssetDetailsOld.LeasedFrom Or _
		oIxvadorAssetDetailsNew.LeaseSchedule <> oIxvadorAssetDetailsOld.LeaseSchedule Or _
		oIxvadorAssetDetailsNew.LeaseStartDate <> oIxvadorAssetDetailsOld.LeaseStartDate Or _
		oIxvadorAssetDetailsNew.LeaseExpiryDate <> oIxvadorAssetDetailsOld.LeaseExpiryDate Then
			strTemp = "Asset Leasing Details changed from<br><br>Leased From: " & _
			HtmlText(oIxvadorAssetDetailsOld.LeasedFrom) & "<br>Schedule: " & _
			HtmlText(oIxvadorAssetDetailsOld.LeaseSchedule) & "<br>Start Date: " & _
			CStr(oIxvadorAssetDetailsOld.LeaseStartDate) & "<br>Expiry Date: " & _
			CStr(oIxvadorAssetDetailsOld.LeaseExpiryDate) & "<br><br><br>to<br><br>Leased From: " & _
			HtmlText(oIxvadorAssetDetailsNew.LeasedFrom) & "<br>Schedule: " & _
			HtmlText(oIxvadorAssetDetailsNew.LeaseSchedule) & "<br>Start Date: " & _
			CStr(oIxvadorAssetDetailsNew.LeaseStartDate) & "<br>Expiry Date: " & _
			CStr(oIxvadorAssetDetailsNew.LeaseExpiryDate) 
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 17, intLoggedByID, strTemp)
		End If
		
		' In the warranty entry, IsUnderWarranty appears as the Boolean's text, True or False, and
		' the warranty type is shown by name through GetWarrantyType.
		If oIxvadorAssetDetailsNew.WarrantyTypeID <> oIxvadorAssetDetailsOld.WarrantyTypeID Or _
		oIxvadorAssetDetailsNew.IsUnderWarranty <> oIxvadorAssetDetailsOld.IsUnderWarranty Or _
		oIxvadorAssetDetailsNew.WarrantyStartDate <> oIxvadorAssetDetailsOld.WarrantyStartDate Or _
		oIxvadorAssetDetailsNew.WarrantyExpiryDate <> oIxvadorAssetDetailsOld.WarrantyExpiryDate Or _
		oIxvadorAssetDetailsNew.WarrantyDetails <> oIxvadorAssetDetailsOld.WarrantyDetails Then
			strTemp = "Asset Warranty Details changed from<br><br>Warranty Type: " & _
			HtmlText(GetWarrantyType(oIxvadorAssetDetailsOld.WarrantyTypeID)) & "<br>Under Warranty: " & _
			CStr(oIxvadorAssetDetailsOld.IsUnderWarranty) & "<br>Start Date: " & _
			CStr(oIxvadorAssetDetailsOld.WarrantyStartDate) & "<br>Expiry Date: " & _
			CStr(oIxvadorAssetDetailsOld.WarrantyExpiryDate) & "<br>Warranty Details: " & _
			HtmlText(oIxvadorAssetDetailsOld.WarrantyDetails) & "<br><br><br>to<br><br>Warranty Type: " & _
			HtmlText(GetWarrantyType(oIxvadorAssetDetailsNew.WarrantyTypeID)) & "<br>Under Warranty: " & _
			CStr(oIxvadorAssetDetailsNew.IsUnderWarranty) & "<br>Start Date: " & _
			CStr(oIxvadorAssetDetailsNew.WarrantyStartDate) & "<br>Expiry Date: " & _
			CStr(oIxvadorAssetDetailsNew.WarrantyExpiryDate) & "<br>Warranty Details: " & _
			HtmlText(oIxvadorAssetDetailsNew.WarrantyDetails)
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 18, intLoggedByID, strTemp)
		End If
		
		' Any difference in the contact IDs or the copied contact fields logs one entry listing
		' every field. Org3, Org4 and FullName take no part in the comparison.
		If oIxvadorAssetDetailsNew.ContactID <> oIxvadorAssetDetailsOld.ContactID Or _
		oIxvadorAssetDetailsNew.CompanyID <> oIxvadorAssetDetailsOld.CompanyID Or _
		oIxvadorAssetDetailsNew.Title <> oIxvadorAssetDetailsOld.Title Or _
		oIxvadorAssetDetailsNew.FirstName <> oIxvadorAssetDetailsOld.FirstName Or _
		oIxvadorAssetDetailsNew.Surname <> oIxvadorAssetDetailsOld.Surname Or _
		oIxvadorAssetDetailsNew.MiddleName <> oIxvadorAssetDetailsOld.MiddleName Or _
		oIxvadorAssetDetailsNew.KnownAs <> oIxvadorAssetDetailsOld.KnownAs Or _
		oIxvadorAssetDetailsNew.Company <> oIxvadorAssetDetailsOld.Company Or _
		oIxvadorAssetDetailsNew.Position <> oIxvadorAssetDetailsOld.Position Or _
		oIxvadorAssetDetailsNew.Org1 <> oIxvadorAssetDetailsOld.Org1 Or _
		oIxvadorAssetDetailsNew.Org2 <> oIxvadorAssetDetailsOld.Org2 Or _
		oIxvadorAssetDetailsNew.Location <> oIxvadorAssetDetailsOld.Location Or _
		oIxvadorAssetDetailsNew.Phone <> oIxvadorAssetDetailsOld.Phone Or _
		oIxvadorAssetDetailsNew.Fax <> oIxvadorAssetDetailsOld.Fax Or _
		oIxvadorAssetDetailsNew.Mobile <> oIxvadorAssetDetailsOld.Mobile Or _
		oIxvadorAssetDetailsNew.Extension <> oIxvadorAssetDetailsOld.Extension Or _
		oIxvadorAssetDetailsNew.Email <> oIxvadorAssetDetailsOld.Email Then
			' Org1, Org2 and Location are labelled with the caller's SysLabel28, SysLabel29 and
			' SysLabel30 entries. A key missing from the Hashtable yields Nothing, which the &
			' operator turns into an empty label before the colon.
			strTemp = "Asset Assigned To changed from<br><br>Title: " & _
			HtmlText(oIxvadorAssetDetailsOld.Title) & "<br>First: " & _
			HtmlText(oIxvadorAssetDetailsOld.FirstName) & "<br>Middle: " & _
			HtmlText(oIxvadorAssetDetailsOld.MiddleName) & "<br>Last: " & _
			HtmlText(oIxvadorAssetDetailsOld.Surname) & "<br>Known As: " & _
			HtmlText(oIxvadorAssetDetailsOld.KnownAs) & "<br>Company: " & _
			HtmlText(oIxvadorAssetDetailsOld.Company) & "<br>Position: " & _
			HtmlText(oIxvadorAssetDetailsOld.Position) & "<br>" & _
			hshSystemLabels("SysLabel28") & ": " & _
			HtmlText(oIxvadorAssetDetailsOld.Org1) & "<br>" & _
			hshSystemLabels("SysLabel29") & ": " & _
			HtmlText(oIxvadorAssetDetailsOld.Org2) & "<br>" & _
			hshSystemLabels("SysLabel30") & ": " & _
			HtmlText(oIxvadorAssetDetailsOld.Location) & "<br>Phone: " & _
			HtmlText(oIxvadorAssetDetailsOld.Phone) & "<br>Extension: " & _
			HtmlText(oIxvadorAssetDetailsOld.Extension) & "<br>Fax: " & _
			HtmlText(oIxvadorAssetDetailsOld.Fax) & "<br>Mobile: " & _
			HtmlText(oIxvadorAssetDetailsOld.Mobile) & "<br>Email: " & _
			HtmlText(oIxvadorAssetDetailsOld.Email) & "<br><br><br>to<br><br>Title: " & _
			HtmlText(oIxvadorAssetDetailsNew.Title) & "<br>First: " & _
			HtmlText(oIxvadorAssetDetailsNew.FirstName) & "<br>Middle: " & _
			HtmlText(oIxvadorAssetDetailsNew.MiddleName) & "<br>Last: " & _
			HtmlText(oIxvadorAssetDetailsNew.Surname) & "<br>Known As: " & _
			HtmlText(oIxvadorAssetDetailsNew.KnownAs) & "<br>Company: " & _
			HtmlText(oIxvadorAssetDetailsNew.Company) & "<br>Position: " & _
			HtmlText(oIxvadorAssetDetailsNew.Position) & "<br>" & _
			hshSystemLabels("SysLabel28") & ": " & _
			HtmlText(oIxvadorAssetDetailsNew.Org1) & "<br>" & _
			hshSystemLabels("SysLabel29") & ": " & _
			HtmlText(oIxvadorAssetDetailsNew.Org2) & "<br>" & _
			hshSystemLabels("SysLabel30") & ": " & _
			HtmlText(oIxvadorAssetDetailsNew.Location) & "<br>Phone: " & _
			HtmlText(oIxvadorAssetDetailsNew.Phone) & "<br>Extension: " & _
			HtmlText(oIxvadorAssetDetailsNew.Extension) & "<br>Fax: " & _
			HtmlText(oIxvadorAssetDetailsNew.Fax) & "<br>Mobile: " & _
			HtmlText(oIxvadorAssetDetailsNew.Mobile) & "<br>Email: " & _
			HtmlText(oIxvadorAssetDetailsNew.Email)
			' Entry 19 covers the assigned contact and company, the last group compared.
			intRowsAffected = oIxvadorAssetAuditLog.Update_AuditLog(oIxvadorAssetDetailsNew.AssetID, intSiteID, 19, intLoggedByID, strTemp)
		End If
	End function

	' **********************************************************************************
	' Function:		HtmlText
	' Input:		Plain text value
	' Output:		Value with HTML special characters encoded
	' **********************************************************************************
	Private Function HtmlText(ByVal strValue As String) As String
		' Nothing becomes an empty string, so the Replace chain below always runs on an actual
		' string.
		If strValue Is Nothing Then Return ""
		' & must be replaced first, or the & in the entities added later would be encoded again.
		' For example, "a<b & c" becomes "a&lt;b &amp; c".
		Return strValue.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
	End Function
	' **********************************************************************************
	' Function:		GetAssetType
	' Input:		AssetTypeID
	' Output:		Asset type name ("Unassigned" if not found)
	' **********************************************************************************
	Public Function GetAssetType(ByVal intKeyID As Integer) As String
		
		Dim rdrDataReader As SqlDataReader
		Dim strSQL As String	 
		Dim strReturnValue As String
				
		' Returned when no row matches, for example for ID 0 on an asset with no type. A row whose
		' name is NULL returns an empty string instead.
		strReturnValue = "Unassigned"
		strSQL = "SELECT AssetType FROM tbl_IxvadorAssetTypes WHERE " & _
		"AssetTypeID = " & intKeyID.ToString
		' Opens a new connection for each lookup. GenerateAuditLogs calls this twice when an
		' asset's type changes, once for each side.
		rdrDataReader = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
				
		If rdrDataReader.Read Then
			strReturnValue = "" & rdrDataReader("AssetType")
		End If
		
		' Closing the reader also closes the connection SqlHelper opened for it.
		rdrDataReader.Close()
		rdrDataReader = Nothing
		
		Return strReturnValue
	
	End Function
	' **********************************************************************************
	' Function:		GetAssetManufacturer
	' Input:		AssetManufacturerID
	' Output:		Manufacturer name ("Unassigned" if not found)
	' **********************************************************************************
	Public Function GetAssetManufacturer(ByVal intKeyID As Integer) As String
		
		Dim rdrDataReader As SqlDataReader
		Dim strSQL As String	 
		Dim strReturnValue As String
		
		strReturnValue = "Unassigned"
		' Reads tbl_IxvadorAssetManufacturer by AssetManufacturerID and returns the name from the
		' first matching row.
		strSQL = "SELECT AssetManufacturer FROM tbl_IxvadorAssetManufacturer WHERE " & _
		"AssetManufacturerID = " & intKeyID.ToString
		rdrDataReader = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
				
		If rdrDataReader.Read Then
			strReturnValue = "" & rdrDataReader("AssetManufacturer")
		End If
		
		' Runs on both the found and not-found paths, so the connection is released either way.
		rdrDataReader.Close()
		rdrDataReader = Nothing
		
		Return strReturnValue
	
	End Function
	' **********************************************************************************
	' Function:		GetAssetStatus
	' Input:		AssetStatusID
	' Output:		Status name ("Unassigned" if not found)
	' **********************************************************************************
	Public Function GetAssetStatus(ByVal intKeyID As Integer) As String
		
		Dim rdrDataReader As SqlDataReader
		Dim strSQL As String	 
		Dim strReturnValue As String
		
		strReturnValue = "Unassigned"
		' Status names come from tbl_IxvadorAssetStatus. GenerateAuditLogs uses this for entry 5,
		' on both the old and the new status.
		strSQL = "SELECT AssetStatus FROM tbl_IxvadorAssetStatus WHERE " & _
		"AssetStatusID = " & intKeyID.ToString
		rdrDataReader = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
				
		If rdrDataReader.Read Then
			strReturnValue = "" & rdrDataReader("AssetStatus")
		End If
	
		' The reader is closed before returning, which also releases its connection.
		rdrDataReader.Close()
		rdrDataReader = Nothing
		
		Return strReturnValue
	
	End Function
	' **********************************************************************************
	' Function:		GetSupplier
	' Input:		SupplierID
	' Output:		Supplier name ("Unassigned" if not found)
	' **********************************************************************************
	Public Function GetSupplier(ByVal intKeyID As Integer) As String
		
		Dim rdrDataReader As SqlDataReader
		Dim strSQL As String	 
		Dim strReturnValue As String
		
		strReturnValue = "Unassigned"
		' Looks up by the numeric SupplierID. The free-text Supplier value stored on the asset is
		' not consulted.
		strSQL = "SELECT Supplier FROM tbl_IxvadorAssetSupplier WHERE " & _
		"SupplierID = " & intKeyID.ToString
		rdrDataReader = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
				
		If rdrDataReader.Read Then
			strReturnValue = "" & rdrDataReader("Supplier")
		End If
		
		' The reader is closed here whether or not a supplier row was found.
		rdrDataReader.Close()
		rdrDataReader = Nothing
		
		Return strReturnValue
	
	End Function
	' **********************************************************************************
	' Function:		GetSoldTo
	' Input:		SoldToID
	' Output:		Sold to name ("Unassigned" if not found)
	' **********************************************************************************
	Public Function GetSoldTo(ByVal intKeyID As Integer) As String
		
		Dim rdrDataReader As SqlDataReader
		Dim strSQL As String	 
		Dim strReturnValue As String
		
		strReturnValue = "Unassigned"
		' Buyer names come from tbl_IxvadorAssetSoldTo by SoldToID, independent of the SoldTo text
		' stored on the asset.
		strSQL = "SELECT SoldTo FROM tbl_IxvadorAssetSoldTo WHERE " & _
		"SoldToID = " & intKeyID.ToString
		rdrDataReader = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
				
		If rdrDataReader.Read Then
			strReturnValue = "" & rdrDataReader("SoldTo")
		End If
	
		' The reader is released here on both paths before the name or the fallback text is
		' returned.
		rdrDataReader.Close()
		rdrDataReader = Nothing
		
		Return strReturnValue
	
	End Function
	' **********************************************************************************
	' Function:		GetWarrantyType
	' Input:		WarrantyTypeID
	' Output:		Warranty type name ("Unassigned" if not found)
	' **********************************************************************************
	Public Function GetWarrantyType(ByVal intKeyID As Integer) As String
		
		Dim rdrDataReader As SqlDataReader
		Dim strSQL As String	 
		Dim strReturnValue As String
		
		strReturnValue = "Unassigned"
		' Called for both sides of the warranty entry in GenerateAuditLogs, so a warranty change
		' costs two lookups.
		strSQL = "SELECT WarrantyType FROM tbl_IxvadorAssetWarrantyTypes WHERE " & _
		"WarrantyTypeID = " & intKeyID.ToString
		rdrDataReader = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
				
		If rdrDataReader.Read Then
			strReturnValue = "" & rdrDataReader("WarrantyType")
		End If
	
		rdrDataReader.Close()
		rdrDataReader = Nothing
		
		' Returns "Unassigned" when no row matched, the stored name when one did, or an empty
		' string when that name is NULL.
		Return strReturnValue
	
	End Function

#End Region

End Class
