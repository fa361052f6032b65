Imports PriteNex.NCDataTypes
Imports System.Data.SqlClient

''' <summary>
''' Holds one customer or vendor address in memory, tracks edits through a dirty flag, and writes
''' the address to the database through stored procedures. Most setters first check the value with
''' modDalFuncs.CheckFieldLen and then pass the old value, the new value and m_HasChanged to
''' ChangeVal. Save does nothing unless HasChanged is True. Otherwise it tests the type name of
''' Parent.Parent to choose between the customer and vendor procedures, builds one positional exec
''' string, reads the returned Ident into ID and may queue a sync entry. UpdateFromDataRow and
''' SaveToDataRow map the same fields to prefixed column names. Parent must be set before Save,
''' CustomField, CustomFieldTable or a Title change is used, because all of them go through it.
''' </summary>
<Serializable(), _
	System.Runtime.InteropServices.ProgId("Address_NET.Address")> Public Class Address

	''' <summary>
	''' Passed to every CheckFieldLen call as the source name.
	''' </summary>
	Private Const MODNAME As String = "Address"

	''' <summary>
	''' Column-name suffixes for the data-row methods, which put a caller's prefix in front: prefix
	''' "Ship" with AddCity gives the column "ShipCity".
	''' </summary>
	Private Const AddTitle As String = "AddTitle"
	Private Const AddAddr1 As String = "AddAddr1"
	Private Const AddAddr2 As String = "AddAddr2"
	Private Const AddAddr3 As String = "AddAddr3"
	Private Const AddAddr4 As String = "AddAddr4"
	Private Const AddCity As String = "AddCity"
	Private Const AddState As String = "AddState"
	Private Const AddZip As String = "AddZip"
	Private Const AddCountry As String = "AddCountry"
	Private Const AddContact As String = "AddContact"
	Private Const AddAltContact As String = "AddAltContact"
	Private Const AddEmail As String = "AddEmail"
	Private Const AddFax As String = "AddFax"
	Private Const AddPhone As String = "AddPhone"
	Private Const AddAltPhone As String = "AddAltPhone"
	Private Const AddWebsite As String = "AddWebsite"

	''' <summary>
	''' Stays 0 until Save reads back the Ident column; IsNew tests for this zero.
	''' </summary>
	Private m_ID As Integer
	Private m_SourceID As Integer
	Private m_SeqNum As Integer
	Private m_AddrRefTable As NC_AddressType
	'old attribute for mapping to Customer or Vendor
	Private m_AddrType As NC_AddressType

	Private m_Title As String = ""
	Private m_Addr1 As String = ""
	Private m_Addr2 As String = ""
	Private m_Addr3 As String = ""
	Private m_Addr4 As String = ""
	Private m_City As String = ""
	Private m_State As String = ""
	Private m_Zip As String = ""
	Private m_ZipID As Integer
	Private m_Country As String = ""
	''' <summary>
	''' Kept as Short rather than Boolean. The setters store Abs(CShort(Value)), so True (-1 in VB)
	''' is stored as 1 and False as 0, and the getters turn any non-zero value back into True.
	''' </summary>
	Private m_IsActive As Short
	Private m_IsDefault As Short
	Private m_Contact As String = ""
	Private m_Phone As String = ""
	Private m_Email As String = ""
	Private m_Fax As String = ""
	Private m_AltContact As String = ""
	Private m_AltPhone As String = ""
	''' <summary>
	''' Dirty flag read by Save. It is handed to each ChangeVal call, set to True by the CustomField
	''' setter, and can be written directly through HasChanged.
	''' </summary>
	Private m_HasChanged As Boolean

	'may be addresses to a Customer, or addresses to a Vendor
	Private m_Parent As Addresses

	''' <summary>
	''' Custom-field values for this address. They are read and written only through objCustFlds in
	''' the default CustomField property, keyed by field name and CustomFieldTable.
	''' </summary>
	Private m_colCF As New Collection
	Private objCustFlds As New CustomFields

	Private mLocID As Long 'Gets Set against tblLocations.
	'Added to support backwards linkage to Item's Tax Code
	'Instead of adding an ItemID to tblItemSalesTaxList, we add a key
	'to the Address_NET because it is already in this List table and Address
	'already has a tax code -- but don't we have to store both Sales and
	'Purchase tax codes eventually?  Also need to remove ItemID from tblAddresses
	Private mItemSalesTaxRef As Long 'ItemSalesTaxListRef (replaces SalesTaxCodeRef)

	''' <summary>
	''' Created with the instance. SalesTaxCodeRef reads and writes this object's ID, so swapping
	''' the object through SalesTaxCodeObject changes what SalesTaxCodeRef returns.
	''' </summary>
	Private mSalesTaxCodeRef As New SalesTaxCode

	Public Property LocationID() As Long
		Get
			Return mLocID
		End Get
		Set(ByVal Value As Long)
			mLocID = modDalFuncs.ChangeVal(True, mLocID, Value, Me.m_HasChanged, False, "")
		End Set
	End Property

	Public Property ItemSalesTaxRef() As Long
		Get
			Return mItemSalesTaxRef
		End Get
		Set(ByVal Value As Long)
			mItemSalesTaxRef = modDalFuncs.ChangeVal(True, mItemSalesTaxRef, Value, Me.m_HasChanged, False, "")
		End Set
	End Property

	''' <summary>
	''' Friend, so only code in the same assembly can replace the tax code object. Setting it to
	''' Nothing would make SalesTaxCodeRef throw when it reads ID.
	''' </summary>
	Friend Property SalesTaxCodeObject() As SalesTaxCode
		Get
			Return Me.mSalesTaxCodeRef
		End Get
		Set(ByVal Value As SalesTaxCode)
			Me.mSalesTaxCodeRef = Value
		End Set
	End Property

	Public Property SalesTaxCodeRef() As Long
		Get
			Return mSalesTaxCodeRef.ID
		End Get
		Set(ByVal Value As Long)
			mSalesTaxCodeRef.ID = modDalFuncs.ChangeVal(True, mSalesTaxCodeRef.ID, Value, Me.m_HasChanged, False, "")
		End Set
	End Property

	''' <summary>
	''' Writes the address only when it is marked changed. It builds a comma-separated exec string
	''' whose values are positional, so their order must match the procedure's parameters. The
	''' helper connection is closed on both success and failure.
	''' </summary>
	Public Sub Save()
		Dim sSQL As String = ""
		Dim helper As New SQLHelper

		Try
			Dim cf As CustomField
			Dim ds As DataSet

			If HasChanged Then
				' Only a grandparent whose runtime type name is exactly "Customer" takes this
				' branch; every other owner type falls through to the vendor procedure.
				If TypeName(Parent.Parent) = "Customer" Then	'---------- If attached to an CUSTOMER
					' Argument order is parent ID, SeqNum, IsActive and IsDefault as 0 or 1,
					' fifteen string fields from Title to AltPhone, each passed through FixValue,
					' and then ZipID.
					sSQL = "exec sp_Save_CustomerAddress " & _
							Parent.Parent.ID & "," & _
							SeqNum & "," & _
							System.Math.Abs(CShort(IsActive)) & "," & _
							System.Math.Abs(CShort(IsDefault)) & "," & _
							modDalFuncs.FixValue((Title), "String", 0) & "," & _
							modDalFuncs.FixValue((Addr1), "String", 0) & "," & _
							modDalFuncs.FixValue((Addr2), "String", 0) & "," & _
							modDalFuncs.FixValue((Addr3), "String", 0) & "," & _
							modDalFuncs.FixValue((Addr4), "String", 0) & "," & _
							modDalFuncs.FixValue((City), "String", 0) & "," & _
							modDalFuncs.FixValue((State), "String", 0) & "," & _
							modDalFuncs.FixValue((Zip), "String", 0) & "," & _
							modDalFuncs.FixValue((Country), "String", 0) & "," & _
							modDalFuncs.FixValue((Contact), "String", 0) & "," & _
							modDalFuncs.FixValue((AltContact), "String", 0) & "," & _
							modDalFuncs.FixValue((Email), "String", 0) & "," & _
							modDalFuncs.FixValue((Fax), "String", 0) & "," & _
							modDalFuncs.FixValue((Phone), "String", 0) & "," & _
							modDalFuncs.FixValue((AltPhone), "String", 0) & "," & _
							ZipID

					' Appends one value for each custom field of the owner whose TableName is
					' tblAddresses, in the order of Items. Each value is read through the default
					' property Me(cf.name) and formatted by FixField according to its DataType.
					For Each cf In Parent.Parent.objFlds.Items
						If cf.TableName = "tblAddresses" Then
							sSQL &= "," & FixField(Me(cf.name), cf.DataType)
						End If
					Next
					'Custom Tax Tables
					sSQL &= "," & modShared.mZTN(SalesTaxCodeRef, True, Nothing)
					'Added to support backwards linkage to Item's Tax Code
					'Instead of adding an ItemID to tblItemSalesTaxList, we add a key
					'to the Address_NET because it is already in this List table and Address
					'already has a tax code -- but don't we have to store both Sales and
					'Purchase tax codes eventually?  Also need to remove ItemID from tblAddresses
					sSQL &= "," & modShared.mZTN(ItemSalesTaxRef, True, Nothing)
					sSQL &= "," & modShared.mZTN(LocationID, True, Nothing)

				Else	'---------------- If attached to a VENDOR

					' Takes the same leading arguments as the customer call but no tax or location
					' values.
					sSQL = "exec sp_Save_VendorAddress " & _
							Parent.Parent.ID & "," & _
							SeqNum & "," & _
							System.Math.Abs(CShort(IsActive)) & "," & _
							System.Math.Abs(CShort(IsDefault)) & "," & _
							modDalFuncs.FixValue(Title, "String", 0) & "," & _
							modDalFuncs.FixValue(Addr1, "String", 0) & "," & _
							modDalFuncs.FixValue(Addr2, "String", 0) & "," & _
							modDalFuncs.FixValue(Addr3, "String", 0) & "," & _
							modDalFuncs.FixValue(Addr4, "String", 0) & "," & _
							modDalFuncs.FixValue(City, "String", 0) & "," & _
							modDalFuncs.FixValue(State, "String", 0) & "," & _
							modDalFuncs.FixValue(Zip, "String", 0) & "," & _
							modDalFuncs.FixValue(Country, "String", 0) & "," & _
							modDalFuncs.FixValue(Contact, "String", 0) & "," & _
							modDalFuncs.FixValue(AltContact, "String", 0) & "," & _
							modDalFuncs.FixValue(Email, "String", 0) & "," & _
							modDalFuncs.FixValue(Fax, "String", 0) & "," & _
							modDalFuncs.FixValue(Phone, "String", 0) & "," & _
							modDalFuncs.FixValue(AltPhone, "String", 0) & "," & _
							ZipID

					' The vendor owner exposes its field list as mobjFlds, and only fields tagged
					' tblVendorAddresses are appended.
					For Each cf In Parent.Parent.mobjFlds.Items
						If cf.TableName = "tblVendorAddresses" Then
							sSQL &= "," & FixField(Me(cf.name), cf.DataType)
						End If
					Next
				End If

				' The procedure must return a result set whose first row has an Ident column; an
				' empty result would throw here. Storing it makes IsNew False after the first
				' save.
				ds = helper.GetDataSet(sSQL, Nothing, Nothing, Nothing, True)
				Me.ID = ds.Tables(0).Rows(0)("Ident") '1/4/05 ID needed for sySyncQueue

				' Sync entries are queued only for the default address of an owner whose Proxy is
				' 0, with code 120 for a customer and 130 for a vendor.
				If Parent.Parent.Proxy = 0 And Me.IsDefault Then
					If TypeName(Parent.Parent) = "Customer" Then
						SyncQ_Add(120, Parent.Parent.ID, "", "", Nothing, Nothing)
					Else
						SyncQ_Add(130, Parent.Parent.ID, "", "", Nothing, Nothing)
					End If
				End If

			End If
		Catch ex As Exception
			' Rethrows with the original stack trace; the Finally block still closes the
			' connection.
			Throw
		Finally
			helper.CloseConnection()
		End Try
	End Sub
	''' <summary>
	''' The owning Addresses collection. Its own Parent is the customer or vendor object that Save
	''' and CustomFieldTable inspect.
	''' </summary>
	Public Property Parent() As Addresses
		Get
			Return m_Parent
		End Get
		Set(ByVal Value As Addresses)
			m_Parent = Value
		End Set
	End Property

	''' <summary>
	''' ZipID, SeqNum and Parent assign their fields directly, with no length check and no ChangeVal
	''' call.
	''' </summary>
	Public Property ZipID() As Integer
		Get
			Return m_ZipID
		End Get
		Set(ByVal Value As Integer)
			m_ZipID = Value
		End Set
	End Property

    ''' <summary>
    ''' Auto-property with no length check. In this class it is used only by the two data-row
    ''' methods.
    ''' </summary>
    Public Property Website() As String

	Public Property SeqNum() As Integer
		Get
			Return m_SeqNum
		End Get
		Set(ByVal Value As Integer)
			m_SeqNum = Value
		End Set
	End Property

	''' <summary>
	''' The setter is Friend; inside this class it is set only by Save from the returned Ident.
	''' </summary>
	Public Property ID() As Integer
		Get
			Return m_ID
		End Get
		Friend Set(ByVal Value As Integer)
			m_ID = Value
		End Set
	End Property

	Public Property IsDefault() As Boolean
		Get
			Return m_IsDefault
		End Get
		Set(ByVal Value As Boolean)
			' For example, True becomes CShort -1, then Abs gives 1, which is the value passed to
			' ChangeVal.
			m_IsDefault = modDalFuncs.ChangeVal(True, m_IsDefault, System.Math.Abs(CShort(Value)), Me.m_HasChanged, False, "")
		End Set
	End Property

	Public Property IsActive() As Boolean
		Get
			Return m_IsActive
		End Get
		Set(ByVal Value As Boolean)
			m_IsActive = modDalFuncs.ChangeVal(True, m_IsActive, System.Math.Abs(CShort(Value)), Me.m_HasChanged, False, "")
		End Set
	End Property

	Public Property Contact() As String
		Get
			Return m_Contact
		End Get
		Set(ByVal Value As String)
			' Each string setter follows this pattern: a display name and maximum length go to
			' CheckFieldLen, and the field is assigned only when that check returns True.
			' Otherwise the old value is kept.
			If modDalFuncs.CheckFieldLen("Contact", Value, 50, MODNAME) Then
				m_Contact = modDalFuncs.ChangeVal(True, m_Contact, Value, Me.m_HasChanged, False, "")
			End If
		End Set
	End Property

	Public Property Phone() As String
		Get
			Return m_Phone
		End Get
		Set(ByVal Value As String)
			If modDalFuncs.CheckFieldLen("Phone", Value, 50, MODNAME) Then
				m_Phone = modDalFuncs.ChangeVal(True, m_Phone, Value, Me.m_HasChanged, False, "")
			End If
		End Set
	End Property

	Public Property Email() As String
		Get
			Return m_Email
		End Get
		Set(ByVal Value As String)
			' Email allows up to 1023 characters, while the other fields allow 50.
			If modDalFuncs.CheckFieldLen("Email", Value, 1023, MODNAME) Then
				m_Email = modDalFuncs.ChangeVal(True, m_Email, Value, Me.m_HasChanged, False, "")
			End If
		End Set
	End Property

	Public Property AltPhone() As String
		Get
			Return m_AltPhone
		End Get
		Set(ByVal Value As String)
			If modDalFuncs.CheckFieldLen("Alt. Phone", Value, 50, MODNAME) Then
				m_AltPhone = modDalFuncs.ChangeVal(True, m_AltPhone, Value, Me.m_HasChanged, False, "")
			End If
		End Set
	End Property

	Public Property AltContact() As String
		Get
			Return m_AltContact
		End Get
		Set(ByVal Value As String)
			If modDalFuncs.CheckFieldLen("Alt. Contact", Value, 50, MODNAME) Then
				m_AltContact = modDalFuncs.ChangeVal(True, m_AltContact, Value, Me.m_HasChanged, False, "")
			End If
		End Set
	End Property

	Public Property Fax() As String
		Get
			Return m_Fax
		End Get
		Set(ByVal Value As String)
			If modDalFuncs.CheckFieldLen("Fax", Value, 50, MODNAME) Then
				m_Fax = modDalFuncs.ChangeVal(True, m_Fax, Value, Me.m_HasChanged, False, "")
			End If
		End Set
	End Property

	Public Property Title() As String
		Get
			Return m_Title
		End Get
		Set(ByVal Value As String)
			Dim lErrNum As Integer
			Dim sErrSrc As String

			' Setting the current value again skips everything, including the duplicate-name check
			' against the sibling addresses. A name the Parent already holds raises error 530 and
			' leaves the title unchanged.
			If m_Title <> Value Then
				'no need to send dbl check in
				If Parent.NameExists(Value) Then
					lErrNum = 530
					sErrSrc = "Address:Title_Let"
					RaiseError(lErrNum, sErrSrc, "That name already exists.")
				ElseIf CheckFieldLen("Title", Value, 50, MODNAME) Then
					m_Title = ChangeVal(True, m_Title, Value, m_HasChanged, False, "")
				End If
			End If
		End Set
	End Property

	Public Property Addr1() As String
		Get
			Return m_Addr1
		End Get
		Set(ByVal Value As String)
			If modDalFuncs.CheckFieldLen("Address 1", Value, 50, MODNAME) Then
				m_Addr1 = modDalFuncs.ChangeVal(True, m_Addr1, Value, Me.m_HasChanged, False, "")
			End If
		End Set
	End Property

	Public Property Addr2() As String
		Get
			Return m_Addr2
		End Get
		Set(ByVal Value As String)
			If modDalFuncs.CheckFieldLen("Address 2", Value, 50, MODNAME) Then
				m_Addr2 = modDalFuncs.ChangeVal(True, m_Addr2, Value, Me.m_HasChanged, False, "")
			End If
		End Set
	End Property

	Public Property Addr3() As String
		Get
			Return m_Addr3
		End Get
		Set(ByVal Value As String)
			If modDalFuncs.CheckFieldLen("Address 3", Value, 50, MODNAME) Then
				m_Addr3 = modDalFuncs.ChangeVal(True, m_Addr3, Value, Me.m_HasChanged, False, "")
			End If
		End Set
	End Property

	Public Property Addr4() As String
		Get
			Return m_Addr4
		End Get
		Set(ByVal Value As String)
			If modDalFuncs.CheckFieldLen("Address 4", Value, 50, MODNAME) Then
				m_Addr4 = modDalFuncs.ChangeVal(True, m_Addr4, Value, Me.m_HasChanged, False, "")
			End If
		End Set
	End Property

	Public Property City() As String
		Get
			Return m_City
		End Get
		Set(ByVal Value As String)
			If modDalFuncs.CheckFieldLen("City", Value, 50, MODNAME) Then
				m_City = modDalFuncs.ChangeVal(True, m_City, Value, Me.m_HasChanged, False, "")
			End If
		End Set
	End Property

	Public Property State() As String
		Get
			Return m_State
		End Get
		Set(ByVal Value As String)
			If modDalFuncs.CheckFieldLen("State", Value, 50, MODNAME) Then
				m_State = modDalFuncs.ChangeVal(True, m_State, Value, Me.m_HasChanged, False, "")
			End If
		End Set
	End Property

	Public Property Zip() As String
		Get
			Return m_Zip
		End Get
		Set(ByVal Value As String)
			If modDalFuncs.CheckFieldLen("Zip", Value, 50, MODNAME) Then
				m_Zip = modDalFuncs.ChangeVal(True, m_Zip, Value, Me.m_HasChanged, False, "")
			End If
		End Set
	End Property

	Public Property Country() As String
		Get
			Return m_Country
		End Get
		Set(ByVal Value As String)
			If modDalFuncs.CheckFieldLen("Country", Value, 50, MODNAME) Then
				m_Country = modDalFuncs.ChangeVal(True, m_Country, Value, Me.m_HasChanged, False, "")
			End If
		End Set
	End Property

	''' <summary>
	''' Writing True forces the next Save to send the address; writing False suppresses it.
	''' </summary>
	Public Property HasChanged() As Boolean
		Get
			Return m_HasChanged
		End Get
		Set(ByVal Value As Boolean)
			m_HasChanged = Value
		End Set
	End Property

	''' <summary>
	''' AddrType and AddrRefTable are plain storage and are not read by Save.
	''' </summary>
	Public Property AddrType() As NC_AddressType
		Get
			Return m_AddrType
		End Get
		Set(ByVal Value As NC_AddressType)
			m_AddrType = Value
		End Set
	End Property

	Public Property AddrRefTable() As NC_AddressType
		Get
			Return m_AddrRefTable
		End Get
		Set(ByVal Value As NC_AddressType)
			m_AddrRefTable = Value
		End Set
	End Property

	Friend WriteOnly Property SourceID() As Integer
		Set(ByVal Value As Integer)
			m_SourceID = Value
		End Set
	End Property

	''' <summary>
	''' Copies through the setters, so each value is length-checked and goes through ChangeVal,
	''' apart from ZipID. Title, IsActive, IsDefault, SeqNum, ID, Website, tax and location values
	''' are not copied.
	''' </summary>
	Public Sub CopyAddress(ByRef a As Address)
		Addr1 = a.Addr1
		Addr2 = a.Addr2
		Addr3 = a.Addr3
		Addr4 = a.Addr4
		City = a.City
		Contact = a.Contact
		Country = a.Country
		Email = a.Email
		Fax = a.Fax
		Phone = a.Phone
		State = a.State
		Zip = a.Zip
		ZipID = a.ZipID
		AltContact = a.AltContact
		AltPhone = a.AltPhone
	End Sub

	''' <summary>
	''' Addr1 and its line break are always emitted, even when Addr1 is empty. For Addr1 "1 Main",
	''' City "Springfield", State "IL", Zip "62701" and an empty Country, the result is "1 Main", a
	''' line break, "Springfield,IL 62701" and a final line break. There is no space after the
	''' comma.
	''' </summary>
	Public Function ToString_Renamed() As String
		Dim sTemp As String
		sTemp = Addr1 + vbNewLine
		If Addr2 <> "" Then sTemp += Addr2 + vbNewLine
		If Addr3 <> "" Then sTemp += Addr3 + vbNewLine
		If Addr4 <> "" Then sTemp += Addr4 + vbNewLine
		If City <> "" Then sTemp += City + ","
		If State <> "" Then sTemp += State + " "
		If Zip <> "" Then sTemp += Zip
		If State <> "" Or City <> "" Or Zip <> "" Then sTemp += vbNewLine
        Return sTemp + Country
	End Function

	''' <summary>
	''' Default property, so Me("Field") reads a custom field. The setter marks the address changed
	''' only when SetValue returns True.
	''' </summary>
	Default Public Property CustomField(ByVal FieldName As String) As Object
		Get
			Return objCustFlds.GetValue(m_colCF, FieldName, CustomFieldTable)
		End Get
		Set(ByVal Value As Object)
			If objCustFlds.SetValue(m_colCF, FieldName, CustomFieldTable, Value) Then m_HasChanged = True
		End Set
	End Property

	''' <summary>
	''' Uses the same type-name test as Save, so customer and vendor addresses look up custom fields
	''' in different tables.
	''' </summary>
	Public ReadOnly Property CustomFieldTable() As String
		Get
			If TypeName(Parent.Parent) = "Customer" Then
				Return "tblAddresses"
			Else
				Return "tblVendorAddresses"
			End If
		End Get
	End Property

	Public Sub New()
		MyBase.New()
	End Sub

	Public ReadOnly Property IsNew() As Boolean
		Get
			Return m_ID = 0
		End Get
	End Property

	''' <summary>
	''' Assigns through the setters, so length checks and ChangeVal apply to each column. An absent
	''' or null value falls back to "". With setTitle False the title and its duplicate-name check
	''' are left alone.
	''' </summary>
	Public Sub UpdateFromDataRow(dataRow As DataRow, prefix As String, setTitle As Boolean)
		If setTitle Then
			Me.Title = dataRow.GetStringValue(prefix + AddTitle, "")
		End If
		Me.Addr1 = dataRow.GetStringValue(prefix + AddAddr1, "")
		Me.Addr2 = dataRow.GetStringValue(prefix + AddAddr2, "")
		Me.Addr3 = dataRow.GetStringValue(prefix + AddAddr3, "")
		Me.Addr4 = dataRow.GetStringValue(prefix + AddAddr4, "")
		Me.City = dataRow.GetStringValue(prefix + AddCity, "")
		Me.State = dataRow.GetStringValue(prefix + AddState, "")
		Me.Zip = dataRow.GetStringValue(prefix + AddZip, "")
		Me.Country = dataRow.GetStringValue(prefix + AddCountry, "")
		Me.Contact = dataRow.GetStringValue(prefix + AddContact, "")
		Me.AltContact = dataRow.GetStringValue(prefix + AddAltContact, "")
		Me.Email = dataRow.GetStringValue(prefix + AddEmail, "")
		Me.Fax = dataRow.GetStringValue(prefix + AddFax, "")
		Me.Phone = dataRow.GetStringValue(prefix + AddPhone, "")
		Me.AltPhone = dataRow.GetStringValue(prefix + AddAltPhone, "")
		Me.Website = dataRow.GetStringValue(prefix + AddWebsite, "")
	End Sub

	''' <summary>
	''' Writes current values into prefixed columns. DataRow's indexer throws if the row lacks any
	''' of these columns, including the Title column when setTitle is True.
	''' </summary>
	Public Sub SaveToDataRow(drow As DataRow, prefix As String, setTitle As Boolean)
		If setTitle Then
			drow(prefix + AddTitle) = Me.Title
		End If
		drow(prefix + AddAddr1) = Me.Addr1
		drow(prefix + AddAddr2) = Me.Addr2
		drow(prefix + AddAddr3) = Me.Addr3
		drow(prefix + AddAddr4) = Me.Addr4
		drow(prefix + AddCity) = Me.City
		drow(prefix + AddState) = Me.State
		drow(prefix + AddZip) = Me.Zip
		drow(prefix + AddCountry) = Me.Country
		drow(prefix + AddContact) = Me.Contact
		drow(prefix + AddAltContact) = Me.AltContact
		drow(prefix + AddEmail) = Me.Email
		drow(prefix + AddFax) = Me.Fax
		drow(prefix + AddPhone) = Me.Phone
		drow(prefix + AddAltPhone) = Me.AltPhone
		drow(prefix + AddWebsite) = Me.Website
	End Sub
End Class
