' Keeps one vendor record in memory, guards its edits, and moves it between the Vendor and
' tblVendorAddresses tables. A vendor is filled either by AddNew, which clears it and adds one
' default billing address, or by Load, which reads the vendor row and its address rows; both
' finish by resetting the change flags. Property setters check lengths and QuickBooks-related
' rules from the company preferences, and route accepted values through ChangeVal with either
' mQBHasChanged or mHasChanged. Save runs only when HasChanged is set, calls Validate, then writes
' the vendor row, its addresses, any alert link and a sync queue entry in one transaction. It
' publishes its connection and transaction in thread-static fields so the shared RowUpdated
' handler can fetch a new identity on them.
Imports System.Data.SqlClient
Imports NCDataTypes
<Serializable()> _
Public Class Vendor
    ''' <summary>
    ''' MODNAME is passed to CheckFieldLen in every length check and is also what CustomFieldTable
    ''' returns as the custom field table name.
    ''' </summary>
    Private Const MODNAME As String = "Vendor"
    Private mID As Integer
    Private mName As String
    Private mProxyID As Integer
    Private mCompanyName As String
    Private mSalutation As String
    Private mFirstName As String
    Private mMiddleName As String
    Private mLastName As String
    Private mAddr As Address
    Private mBillAddresses As Addresses
    Private mCreditLimit As Double
    Private mTotalBalance As Double
    ''' <summary>
    ''' Load and the IsActive setter store 0 or 1, while Class_Initialize_Renamed assigns True,
    ''' which VB stores in a Short as -1; the getter treats any nonzero value as active.
    ''' </summary>
    Private mIsActive As Short
    Private mTaxID As String
    Private mType As Integer
    Private mOpenBalanceDate As Date
    Private mDateCreated As Date
    Private mDateLastModified As Date
    Private mTermsRef As Integer
    Private mAccountNum As String
    Private mNotes As String
    Private mNameOnCheck As String
    Private m1099Eligible As Boolean
    Private mCurrency As Integer
    Private mAccountPayable As Integer

    ''' <summary>
    ''' colCF holds the vendor's custom field values; it is created by Clear, which AddNew and Load
    ''' call, and is handed to mobjFlds on every CustomField get and set.
    ''' </summary>
    Private colCF As Collection 'custom fields collection
    ''' <summary>
    ''' TicketField keeps the session ticket the constructor checked against App.Sessions.
    ''' </summary>
    Friend TicketField As String
    Private mobjPrefs As CompanyPreference
    Public mobjFlds As CustomFields
    ''' <summary>
    ''' objUser comes from that session and is what Validate and AddNew ask for full purchase order
    ''' permission.
    ''' </summary>
    Private objUser As User

    ''' <summary>
    ''' Shared per thread so that the Shared OnRowUpdated handler can run @@IDENTITY on the same
    ''' connection and transaction as the insert. @@IDENTITY only sees identities from its own
    ''' session.
    ''' </summary>
    <ThreadStatic()> Private Shared saveCon As SqlConnection
    <ThreadStatic()> Private Shared saveTran As SqlTransaction

    ''' <summary>
    ''' mQB holds the QuickBooks ListID, EditSeq and Number; an empty EditSeq is what IsInQB reads
    ''' as not yet in QuickBooks.
    ''' </summary>
    Private mQB As NCDataTypes.QBRef

    ''' <summary>
    ''' mIsLoaded is set by AddNew and Load and is passed to ChangeVal by most setters; some setters
    ''' pass True instead.
    ''' </summary>
    Private mIsLoaded As Boolean
    Private mIsNew As Boolean
    ''' <summary>
    ''' ForeignCurrency and AccountPayable report their edits through mHasChanged, the other setters
    ''' through mQBHasChanged; HasChanged reads both flags, QBHasChanged only the second.
    ''' </summary>
    Private mHasChanged As Boolean
    Private mQBHasChanged As Boolean

    Public Event ActivityMessage(ByRef Message As String)
    Public ReadOnly Property ListID() As String
        Get
            ListID = mQB.ID
        End Get
    End Property
    Friend ReadOnly Property QBInfo() As QBRef
        Get
            QBInfo = mQB
        End Get
    End Property
    Public Property Salutation() As String
        Get
            Salutation = mSalutation
        End Get
        Set(ByVal Value As String)
            ' The value is stored only when CheckFieldLen accepts it for the limit given, here 15
            ' characters.
            If CheckFieldLen("Salutation", Value, 15, MODNAME) Then
                mSalutation = ChangeVal(mIsLoaded, mSalutation, Value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property FirstName() As String
        Get
            FirstName = mFirstName
        End Get
        Set(ByVal Value As String)
            If CheckFieldLen("First Name", Value, 25, MODNAME) Then
                mFirstName = ChangeVal(mIsLoaded, mFirstName, Value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property LastName() As String
        Get
            LastName = mLastName
        End Get
        Set(ByVal Value As String)
            If CheckFieldLen("Last Name", Value, 25, MODNAME) Then
                mLastName = ChangeVal(mIsLoaded, mLastName, Value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property MiddleName() As String
        Get
            MiddleName = mMiddleName
        End Get
        Set(ByVal Value As String)
            If CheckFieldLen("Middle Name", Value, 5, MODNAME) Then
                mMiddleName = ChangeVal(mIsLoaded, mMiddleName, Value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property Proxy() As Integer
        Get
            Proxy = mProxyID
        End Get
        Set(ByVal Value As Integer)
            ' Setting the current value again is a no-op, so the checks below run only on a real
            ' change.
            If mProxyID <> Value Then
                ' Once the vendor has an EditSeq the proxy can only be cleared to 0; for example,
                ' a QuickBooks vendor asked to take proxy 7 raises 548, while a vendor not yet in
                ' QuickBooks may take it.
                If IsInQB And Value <> 0 Then
                    RaiseError(548, "Vendor:Proxy_Let", "The Proxy cannot be set for an item once it is saved without a proxy.")
                ElseIf Value = ID Then
                    RaiseError(548, "Vendor:Proxy_Let", "The Proxy cannot be the same as itself.")
                Else
                    mProxyID = ChangeVal(mIsLoaded, mProxyID, Value, mQBHasChanged)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Many setters below skip their QuickBooks SDK version check when this is True.
    ''' </summary>
    Public ReadOnly Property HasProxy() As Boolean
        Get
            If Proxy = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Public ReadOnly Property ProxyName() As String
        Get
            Dim oValue As Object = ""

            ' Zero means no proxy, so no query is made.
            If Proxy = 0 Then
                Return ""
            Else
                Dim objQry As New SQLHelper
                Try
                    ' Looks up the proxy vendor's Name by NCVendorID on a helper of its own,
                    ' closed in Finally; a missing row or a NULL name both come back as "".
                    oValue = objQry.ExecScalar("Select Name From Vendor Where NCVendorID = " & Proxy)
                    If oValue = Nothing Or IsDBNull(oValue) Then
                        ProxyName = ""
                    Else
                        ProxyName = CStr(oValue)
                    End If
                    oValue = Nothing
                Catch ex As Exception
                    Throw ex
                Finally
                    objQry.CloseConnection()
                End Try
            End If
        End Get
    End Property
    Public Property ForeignCurrency() As Integer
        Get
            ForeignCurrency = mCurrency
        End Get
        Set(ByVal Value As Integer)
            ' Stored through mHasChanged, so a currency change makes HasChanged true while
            ' QBHasChanged stays false.
            mCurrency = ChangeVal(mIsLoaded, mCurrency, Value, mHasChanged)
        End Set
    End Property
    Public Property AccountPayable() As Integer
        Get
            ' With the QBVer preference at US (also its default when unset) the getter reports 0
            ' whatever is stored, and Save writes this getter's value, so under that preference 0
            ' is saved.
            If mobjPrefs("QBVer", "US") = "US" Then
                AccountPayable = 0
            Else
                AccountPayable = mAccountPayable
            End If
        End Get
        Set(ByVal Value As Integer)
            If Value <> mAccountPayable Then
                ' Under a US preference only 0 may be set; any other value raises 548.
                If Value <> 0 And mobjPrefs("QBVer", "US") = "US" Then
                    RaiseError(548, "Vendor:AccountPayable_Let", "An Account Payable can only be set for Non-US " & _
                                    "versions of QuickBooks.")
                Else
                    mAccountPayable = ChangeVal(mIsLoaded, mAccountPayable, Value, mHasChanged)
                End If
            End If
        End Set
    End Property
    Public Property AccountNumber() As String
        Get
            AccountNumber = mAccountNum
        End Get
        Set(ByVal Value As String)
            If CheckFieldLen("Account Number", Value, 99, MODNAME) Then
                mAccountNum = ChangeVal(mIsLoaded, mAccountNum, Value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property Notes() As String
        Get
            Notes = mNotes
        End Get
        Set(ByVal Value As String)
            ' Unlike the setters below, this check does not look at IsInQB: with QBSDKVer below 3
            ' and no proxy, any change to Notes raises 581, even for a vendor not yet in
            ' QuickBooks.
            If mNotes <> Value And mobjPrefs("QBSDKVer", 0) < 3 And Not HasProxy Then
                RaiseError(581, "Vendor:Notes_Let")
            Else
                mNotes = ChangeVal(mIsLoaded, mNotes, Value, mQBHasChanged)
            End If
        End Set
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            ID = mID
        End Get
    End Property
    Public ReadOnly Property IsNew() As Boolean
        Get
            IsNew = mIsNew
        End Get
    End Property
    Public ReadOnly Property IsLoaded() As Boolean
        Get
            IsLoaded = mIsLoaded
        End Get
    End Property


    Public Property IsActive() As Boolean
        Get
            If mIsActive = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Both sides go through Math.Abs because VB converts True to -1; for example, setting
            ' True on a vendor with mIsActive 1 compares 1 with 1 and raises nothing, and the
            ' value handed to ChangeVal is 1 or 0.
            If Math.Abs(mIsActive) <> Math.Abs(CInt(Value)) And _
                IsInQB And _
                mobjPrefs("QBSDKVer", 0) < 3 And Not HasProxy Then
                RaiseError(581, "Vendor:IsActive_Let")
            Else
                mIsActive = ChangeVal(True, Math.Abs(mIsActive), Math.Abs(CInt(Value)), mQBHasChanged)
            End If
        End Set
    End Property
    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal Value As String)
            If CheckFieldLen("Name", Value, 41, MODNAME) Then
                ' Name, IsActive, VendorType, CompanyName, CreditLimit, TotalBalance and
                ' OpenBalanceDate pass True to ChangeVal where the other setters pass mIsLoaded.
                mName = ChangeVal(True, mName, Value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property VendorType() As Integer
        Get
            VendorType = mType
        End Get
        Set(ByVal Value As Integer)
            ' The change is refused only when the vendor is in QuickBooks, QBSDKVer is below 3 and
            ' there is no proxy; if any one of those is false the value goes through.
            If mType <> Value And IsInQB And _
                mobjPrefs("QBSDKVer", 0) < 3 And Not HasProxy Then
                RaiseError(581, "Vendor:VendorType_Let")
            Else
                mType = ChangeVal(True, mType, Value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property CompanyName() As String
        Get
            CompanyName = mCompanyName
        End Get
        Set(ByVal Value As String)
            If CheckFieldLen("Company Name", Value, 41, MODNAME) Then
                mCompanyName = ChangeVal(True, mCompanyName, Value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property CreditLimit() As Double
        Get
            CreditLimit = mCreditLimit
        End Get
        Set(ByVal Value As Double)
            If mCreditLimit <> Value And IsInQB And _
                mobjPrefs("QBSDKVer", 0) < 3 And Not HasProxy Then
                RaiseError(581, "Vendor:CreditLimit_Let")
            Else
                mCreditLimit = ChangeVal(True, mCreditLimit, Value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property TotalBalance() As Double
        Get
            TotalBalance = mTotalBalance
        End Get
        Set(ByVal Value As Double)
            ' The balance is frozen once the vendor has an EditSeq; before that any value is
            ' accepted.
            If mTotalBalance <> Value And IsInQB Then
                RaiseError(527, "Vendor:Balance_Let", "Only the balance of a vendor not yet in QuickBooks can be edited.")
            Else
                mTotalBalance = ChangeVal(True, mTotalBalance, Value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property OpenBalanceDate() As Date
        Get
            OpenBalanceDate = mOpenBalanceDate
        End Get
        Set(ByVal Value As Date)
            If mOpenBalanceDate <> Value And IsInQB Then
                RaiseError(581, "Vendor:OpenBalanceDate_Let", "The Open Balance Date can only be set for vendors not yet in QuickBooks.")
            Else
                mOpenBalanceDate = ChangeVal(True, mOpenBalanceDate, Value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property TermsRef() As Integer
        Get
            TermsRef = mTermsRef
        End Get
        Set(ByVal Value As Integer)
            ' Any change is refused unless the vendor has a proxy, whether or not it is in
            ' QuickBooks; setting the current value again passes.
            If mTermsRef <> Value And Not HasProxy Then
                RaiseError(581, "Vendor:TermsRef_Let")
            Else
                mTermsRef = ChangeVal(mIsLoaded, mTermsRef, Value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property EligibleFor1099() As Boolean
        Get
            EligibleFor1099 = m1099Eligible
        End Get
        Set(ByVal Value As Boolean)
            If m1099Eligible <> Value And _
                IsInQB And _
                mobjPrefs("QBSDKVer", 0) < 3 And Not HasProxy Then
                RaiseError(581, "Vendor:EligibleFor1099_Let")
            Else
                m1099Eligible = ChangeVal(mIsLoaded, m1099Eligible, Value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property TaxID() As String
        Get
            TaxID = mTaxID
        End Get
        Set(ByVal Value As String)
            ' The QuickBooks guard comes before the length check, so a refused change raises 581
            ' even when the value is also longer than 15 characters.
            If mTaxID <> Value And _
                IsInQB And _
                mobjPrefs("QBSDKVer", 0) < 3 And Not HasProxy Then
                RaiseError(581, "Vendor:TaxID_Let")
            ElseIf CheckFieldLen("Tax ID", Value, 15, MODNAME) Then
                mTaxID = ChangeVal(mIsLoaded, mTaxID, Value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property NameOnCheck() As String
        Get
            NameOnCheck = mNameOnCheck
        End Get
        Set(ByVal Value As String)
            If CheckFieldLen("Name On Check", Value, 41, MODNAME) Then
                mNameOnCheck = ChangeVal(mIsLoaded, mNameOnCheck, Value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property VendorAddress() As Address
        Get
            VendorAddress = mAddr
        End Get
        Set(ByVal Value As Address)
            ' Assigned directly, with no ChangeVal, so replacing the object does not by itself
            ' mark the vendor changed; HasChanged then reads the new object's own flag.
            mAddr = Value
        End Set
    End Property
    Public ReadOnly Property BillingAddresses() As Addresses
        Get
            BillingAddresses = mBillAddresses
        End Get
    End Property
    Public ReadOnly Property IsInQB() As Boolean
        Get
            ' True once Load has read a non-empty EditSequence; Clear empties it.
            If mQB.EditSeq = "" Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Public ReadOnly Property DateCreated() As Date
        Get
            DateCreated = mDateCreated
        End Get
    End Property
    Public ReadOnly Property DateLastModified() As Date
        Get
            DateLastModified = mDateLastModified
        End Get
    End Property

    Public ReadOnly Property QBHasChanged() As Boolean
        Get
            ' Unlike HasChanged, this looks at the default billing address only, not at the
            ' collection's own flag, so a change seen only by the collection flag or by a
            ' non-default address leaves it false.
            If mQBHasChanged Or mAddr.HasChanged Then
                Return True
            Else
                Dim objAddr As Address = Nothing
                ' Takes the first address flagged IsDefault.
                For Each objItem As Address In mBillAddresses
                    If objItem.IsDefault Then
                        objAddr = objItem
                        Exit For
                    End If
                Next

                ' With no default address the getter ends without a Return and yields the Boolean
                ' default, False.
                If Not objAddr Is Nothing Then
                    If objAddr.HasChanged Then
                        Return True
                    Else
                        objAddr = Nothing
                        Return False
                    End If
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property HasChanged() As Boolean
        Get
            ' Read by Save to decide whether anything is written, and by Validate, which copies
            ' the combined result into mHasChanged.
            If mHasChanged Or
                mQBHasChanged Or
                mAddr.HasChanged Or
                mBillAddresses.HasChanged Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Default Public Property CustomField(ByVal FieldName As String) As Object
        Get
            ' A vendor can be indexed by field name; values live in colCF and are read and written
            ' through mobjFlds with CustomFieldTable as the table.
            CustomField = mobjFlds.GetValue(colCF, FieldName, CustomFieldTable)
        End Get
        Set(ByVal Value As Object)
            mobjFlds.SetValue(colCF, FieldName, CustomFieldTable, Value)
        End Set
    End Property

    Public ReadOnly Property CustomFieldTable() As String
        Get
            ' Returns MODNAME, the same table name Save and Load pass to SaveValues and
            ' LoadValues.
            CustomFieldTable = MODNAME
        End Get
    End Property

    Public ReadOnly Property TranType() As NC_TranType
        Get
            TranType = NC_TranType.NC_TranType_Vendor
        End Get
    End Property


    ''' <summary>
    ''' Puts a fresh instance into the new-record state: empty address holders, new, and active
    ''' (stored as -1 because True is assigned to a Short).
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mAddr = New Address
        mBillAddresses = New Addresses
        mIsNew = True
        mIsActive = True
    End Sub

    ''' <summary>
    ''' Requires a live session: the ticket must be in App.Sessions or Session expired is thrown.
    ''' The user is taken from that session for permission checks, and the preferences and custom
    ''' field definitions passed in are kept for the setters, Save and Load.
    ''' </summary>
    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        MyBase.New()
        If Not App.Sessions.Contains(Ticket) Then
            Throw New Exception("Session expired.")
        Else
            TicketField = Ticket
            Dim objSession As SessionObjects = CType(App.Sessions(TicketField), SessionObjects)
            objUser = objSession.objUser
            mobjPrefs = CoPrefs
            mobjFlds = CustFlds
            ' Runs last, after the session, preference and custom field references are stored.
            Class_Initialize_Renamed()
        End If
    End Sub

    Private Sub Class_Terminate_Renamed()
        mAddr = Nothing
        mBillAddresses = Nothing
        colCF = Nothing
    End Sub

    '************************************************************************************************
    'Sub:		 		    Clear
    'Description:	 	    Resets the object's variables.
    'Date Created:		    5/16/00
    '************************************************************************************************
    Private Sub Clear()
        ' Resets every field to the new-record state, including fresh Address, Addresses and
        ' custom field holders, so AddNew and Load start from nothing; mIsLoaded is left as it
        ' was.
        mID = 0
        mName = ""
        mProxyID = 0
        mCompanyName = ""
        mFirstName = ""
        mLastName = ""
        mMiddleName = ""
        mSalutation = ""
        mNotes = ""
        mType = 0
        mAddr = New Address
        mBillAddresses = New Addresses
        colCF = New Collection
        mCreditLimit = 0
        mTotalBalance = 0
        ' New vendors open their balance today and stamp both dates with the current time; Load
        ' overwrites them from the row.
        mOpenBalanceDate = Today
        mTermsRef = 0
        mIsActive = 1
        mAccountNum = ""
        mCurrency = 0
        mAccountPayable = 0
        ' An empty EditSeq makes IsInQB False, which lifts the QuickBooks-only guards in the
        ' setters.
        mQB.EditSeq = ""
        mQB.ID = ""
        mQB.Number = ""
        mQBHasChanged = False
        mIsNew = True
        mHasChanged = False
        mDateCreated = Now()
        mDateLastModified = Now()
        mTaxID = ""
        mNameOnCheck = ""
        mTaxID = ""
        m1099Eligible = False
    End Sub


    ''' <summary>
    ''' Returns True at once, with no database work, when HasChanged is false, so a vendor fresh
    ''' from AddNew with no edits is not inserted. Otherwise it validates and writes in one
    ''' transaction named SAVE_VENDOR; any exception rolls back and is rethrown.
    ''' </summary>
    Public Function Save(Optional ByVal AlertID As Integer = 0) As Boolean 'Validates, then saves the object

        Dim cn As New SQLHelper
        Dim sQry As String
        Try
            ' Published to the thread-static fields before anything else so OnRowUpdated can reach
            ' the same connection; saveTran is reset so a transaction left from an earlier save on
            ' this thread is not reused.
            saveCon = cn.Connection
            saveTran = Nothing
            Save = False
            If HasChanged Then
                If Validate() Then 'Validate record first
                    Dim ds As New DataSet
                    ' The transaction starts only after Validate, whose queries run on helpers of
                    ' their own.
                    saveTran = cn.BeginTrans("SAVE_VENDOR", saveCon)
                    ' The fill gives the table its columns; for a new vendor mID is 0 and the
                    ' blank row added below is the one written.
                    sQry = "SELECT * FROM Vendor WHERE NCVendorID = " & mID
                    Dim da As SqlDataAdapter = cn.Execute_Command_Adapter(sQry, saveCon, saveTran)
                    da.Fill(ds)
                    Dim dr As DataRow
                    If mIsNew Then
                        dr = ds.Tables(0).NewRow
                        ds.Tables(0).Rows.Add(dr)
                    End If
                    ' If an existing vendor's row is not found the table is empty, nothing is
                    ' written and Save stays False.
                    If ds.Tables(0).Rows.Count > 0 Then

                        ' cDAL.Ztn is applied to most fields; Name, Balance, IsActive and the 1099
                        ' flag are written as they are.
                        ds.Tables(0).Rows(0)("ListID") = cDAL.Ztn(mQB.ID)
                        ds.Tables(0).Rows(0)("EditSequence") = cDAL.Ztn(mQB.EditSeq)
                        ds.Tables(0).Rows(0)("Name") = mName
                        ds.Tables(0).Rows(0)("ProxyID") = cDAL.Ztn(mProxyID)
                        ds.Tables(0).Rows(0)("CompanyName") = cDAL.Ztn(mCompanyName)
                        ds.Tables(0).Rows(0)("FirstName") = cDAL.Ztn(FirstName)
                        ds.Tables(0).Rows(0)("LastName") = cDAL.Ztn(LastName)
                        ds.Tables(0).Rows(0)("MiddleName") = cDAL.Ztn((MiddleName))
                        ds.Tables(0).Rows(0)("Salutation") = cDAL.Ztn((Salutation))
                        ds.Tables(0).Rows(0)("Notes") = cDAL.Ztn(mNotes)
                        ds.Tables(0).Rows(0)("Type") = cDAL.Ztn(mType)
                        ds.Tables(0).Rows(0)("CreditLimit") = cDAL.Ztn(mCreditLimit)
                        ds.Tables(0).Rows(0)("Balance") = mTotalBalance
                        ds.Tables(0).Rows(0)("TermsRef") = cDAL.Ztn(mTermsRef)
                        ds.Tables(0).Rows(0)("IsActive") = mIsActive
                        ds.Tables(0).Rows(0)("AccountNumber") = cDAL.Ztn(mAccountNum)
                        ds.Tables(0).Rows(0)("Currency") = cDAL.Ztn(mCurrency)
                        ' Uses the property rather than the field so the US rule in the getter
                        ' applies.
                        ds.Tables(0).Rows(0)("AccountPayable") = cDAL.Ztn((AccountPayable))
                        ds.Tables(0).Rows(0)("TaxID") = cDAL.Ztn(mTaxID)
                        ds.Tables(0).Rows(0)("NameOnCheck") = cDAL.Ztn(mNameOnCheck)
                        ds.Tables(0).Rows(0)("TenNineNineEligible") = m1099Eligible
                        ' The stamp is taken after Validate compared the old one, and the same
                        ' value goes to the row and the object. Example: if we write at T1 and
                        ' another user then saves at T2, the row holds T2 > T1 and our next save
                        ' raises 546.
                        mDateLastModified = Now()
                        ds.Tables(0).Rows(0)("TimeModified") = DateLastModified
                        If IsNew Then
                            mDateCreated = Now()
                            ds.Tables(0).Rows(0)("TimeCreated") = DateCreated
                        End If

                        'Primary Billing Address:
                        Dim obj As Address = BillingAddresses.DefaultAddress
                        ' The flat address columns on the Vendor row take the default billing
                        ' address, while Load reads these same columns back into mAddr.
                        ds.Tables(0).Rows(0)("Addr1") = cDAL.Ztn(obj.Addr1)
                        ds.Tables(0).Rows(0)("Addr2") = cDAL.Ztn(obj.Addr2)
                        ds.Tables(0).Rows(0)("Addr3") = cDAL.Ztn(obj.Addr3)
                        ds.Tables(0).Rows(0)("Addr4") = cDAL.Ztn(obj.Addr4)
                        ds.Tables(0).Rows(0)("City") = cDAL.Ztn(obj.City)
                        ds.Tables(0).Rows(0)("State") = cDAL.Ztn(obj.State)
                        ds.Tables(0).Rows(0)("Zip") = cDAL.Ztn(obj.Zip)
                        ds.Tables(0).Rows(0)("Country") = cDAL.Ztn(obj.Country)
                        ds.Tables(0).Rows(0)("Contact") = cDAL.Ztn(obj.Contact)
                        ds.Tables(0).Rows(0)("Email") = cDAL.Ztn(obj.Email)
                        ds.Tables(0).Rows(0)("Fax") = cDAL.Ztn(obj.Fax)
                        ds.Tables(0).Rows(0)("Phone") = cDAL.Ztn(obj.Phone)
                        ds.Tables(0).Rows(0)("AltPhone") = cDAL.Ztn(obj.AltPhone)
                        ds.Tables(0).Rows(0)("AltContact") = cDAL.Ztn(obj.AltContact)

                        ' Custom field values go into the same DataSet before the update, so they
                        ' travel with the vendor row.
                        mobjFlds.SaveValues(ds, CustomFieldTable, Me)

                        ' Must be attached before Update_Adapter: on an insert, OnRowUpdated
                        ' writes the new identity into NCVendorID, which the next line reads.
                        AddHandler da.RowUpdated, New SqlRowUpdatedEventHandler(AddressOf OnRowUpdated)

                        cn.Update_Adapter(da, ds.Tables(0))
                        ' mID must be set here, before the alert and address steps, because they
                        ' pass mID or ID as the vendor key.
                        mID = ds.Tables(0).Rows(0)("NCVendorID")

                        ' Links an alert to this vendor by writing its ID into both UniqueID and
                        ' QueryStringFields, inside the same transaction.
                        If AlertID <> 0 Then
                            sQry = "update tblAlerts set UniqueID = " & mID & ", QueryStringFields='" & mID & "' " & _
                                            "Where AlertID=" & AlertID
                            cn.ExecNonQuery(sQry, saveCon, saveTran)
                        End If

                        'first loop through the deleted items and delete them:
                        For Each objAddr As Address In BillingAddresses.DeletedItems
                            ' Rows are matched by AddCntr, the ID each address got from Ident on
                            ' an earlier save or from Load.
                            cn.ExecNonQuery("DELETE FROM tblVendorAddresses WHERE AddCntr = " & objAddr.ID, saveCon, saveTran)
                        Next objAddr

                        ' IsNew is still true on a first save, so every address is written then;
                        ' mIsNew changes only after the commit.
                        If BillingAddresses.HasChanged Or IsNew = True Then
                            Dim obj2 As Address
                            'now loop through the items and save them
                            For Each obj2 In BillingAddresses
                                If obj2.HasChanged Or IsNew = True Then  'if a detail line has changed, update all rows
                                    ' Positional arguments whose order must match
                                    ' sp_Save_VendorAddress: 20 fixed values, @p0 the vendor ID
                                    ' through @p19 ZipID, with Booleans turned into 1 or 0 by
                                    ' Math.Abs(CInt()), since True converts to -1.
                                    Dim procArgs As New System.Collections.Generic.List(Of Object) From { _
                                        ID, obj2.SeqNum, Math.Abs(CInt(obj2.IsActive)), Math.Abs(CInt(obj2.IsDefault)), _
                                        cDAL.Ztn(obj2.Title), cDAL.Ztn(obj2.Addr1), cDAL.Ztn(obj2.Addr2), cDAL.Ztn(obj2.Addr3), _
                                        cDAL.Ztn(obj2.Addr4), cDAL.Ztn(obj2.City), cDAL.Ztn(obj2.State), cDAL.Ztn(obj2.Zip), _
                                        cDAL.Ztn(obj2.Country), cDAL.Ztn(obj2.Contact), cDAL.Ztn(obj2.AltContact), cDAL.Ztn(obj2.Email), _
                                        cDAL.Ztn(obj2.Fax), cDAL.Ztn(obj2.Phone), cDAL.Ztn(obj2.AltPhone), obj2.ZipID}

                                    ' Address custom fields follow in mobjFlds.Items order,
                                    ' filtered by the address's table name; with two such fields
                                    ' they become @p20 and @p21.
                                    For Each cf As CustomField In mobjFlds.Items
                                        If cf.TableName = obj2.CustomFieldTable Then
                                            procArgs.Add(ToParamValue(obj2(cf.name)))
                                        End If
                                    Next

                                    ' The call text holds placeholders only; every value goes
                                    ' through a parameter, with Nothing and empty strings turned
                                    ' into DBNull by ToParamValue.
                                    Dim sbProc As New System.Text.StringBuilder("exec sp_Save_VendorAddress ")
                                    Dim cmdAddr As New SqlCommand(String.Empty, saveCon, saveTran)
                                    For i As Integer = 0 To procArgs.Count - 1
                                        If i > 0 Then sbProc.Append(",")
                                        sbProc.Append("@p" & i)
                                        cmdAddr.Parameters.AddWithValue("@p" & i, ToParamValue(procArgs(i)))
                                    Next
                                    cmdAddr.CommandText = sbProc.ToString()

                                    Dim ds2 As New DataSet
                                    Dim daAddr As New SqlDataAdapter(cmdAddr)
                                    ' The procedure's first result set must carry an Ident column;
                                    ' that value becomes the address ID used by later deletes.
                                    daAddr.Fill(ds2)
                                    obj2.ID = ds2.Tables(0).Rows(0).Item("Ident") 'adds rowcntr to coll for later manipulations
                                End If
                            Next obj2
                        End If
                        ' The sync queue entry is written only for vendors without a proxy and,
                        ' being inside the transaction, is undone by a rollback.
                        If Proxy = 0 Then
                            modShared.SyncQ_Add(130, mID, "", "", saveCon, saveTran)
                        End If
                        cn.CommitTrans(saveTran)
                        Save = True
                        ' Only after the commit is the vendor marked not new and its flags
                        ' cleared, so a failure leaves the object dirty for another attempt.
                        mIsNew = False
                        ResetHasChanged()
                    End If
                End If
            Else
                Save = True
            End If
        Catch ex As Exception
            ' Rolls back on the thread-static transaction and rethrows with Throw, which keeps the
            ' original stack.
            cn.RollBack("SAVE_VENDOR", saveTran)
            Save = False
            Throw
        Finally
            cn.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Each check reports failure through RaiseError; the function's only Return gives True.
    ''' </summary>
    Friend Function Validate() As Boolean
        ' Folds the QuickBooks and address flags into mHasChanged.
        mHasChanged = HasChanged
        ' Vendor edits are gated by full access to purchase orders, and a refusal is logged before
        ' the error is raised.
        If Not objUser.HasPermission(NC_TranType.NC_TranType_PO, NCDataTypes.AccessLevel.FULL) Then
            Logging.WriteToEventLog("Vendor:Validate", "aoweb")
            RaiseError(524, "Vendor:Validate")
        End If

        If mName = String.Empty Then
            RaiseError(545, "Vendor:Validate_Vendor", "Vendor cannot be blank.")
        End If

        ' The extra parentheses pass a copy of Name, so the ByRef parameter of VendorNameIsUnique
        ' cannot write back to the property.
        If Not VendorNameIsUnique((Name)) Then 'Validate that the COMPANY NAME is unique
            RaiseError(530, "Vendor:Validate", "The vendor's name must be unique.")
        End If

        Dim cn As New SQLHelper
        ' Optimistic concurrency check: the stored TimeModified is compared with the time this
        ' object last loaded or saved, and a later stored time raises 546; when no row matches mID
        ' the check is skipped.
        Dim ds As DataSet = cn.GetDataSet("SELECT Name, TimeModified From Vendor Where NCVendorID = " & mID, , , , True)
        If DsTableHasRows(ds, 0) Then
            Dim dt As Date = CDate(ds.Tables(0).Rows(0)("TimeModified"))
            If dt > mDateLastModified Then
                cn.CloseConnection()
                RaiseError(546, "Vendor:Validate_Vendor", "The validate record has been updated at the same time by another user. This save has aborted.")
            End If
        Else
            cn.CloseConnection()
        End If
        ds = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Only inserts are handled. If @@IDENTITY yields no row, the new row's NCVendorID is set
    ''' to 0.
    ''' </summary>
    Private Shared Sub OnRowUpdated(ByVal sender As Object, ByVal args As SqlRowUpdatedEventArgs)
        Dim lID As Integer = 0
        Dim cn As SQLHelper
        ' The helper flag follows whether Save published both a connection and a transaction on
        ' this thread; without them the query runs on the helper's own connection, which is closed
        ' at the end.
        If Not IsNothing(saveCon) And Not IsNothing(saveTran) Then
            cn = New SQLHelper(False)
        Else
            cn = New SQLHelper(True)
        End If
        ' Other statement types are ignored, since an existing row already holds its NCVendorID.
        If args.StatementType = StatementType.Insert Then
            Dim ds As DataSet
            If IsNothing(saveCon) Or IsNothing(saveTran) Then
                ds = cn.GetDataSet("SELECT @@IDENTITY", , , , True)
            Else
                ds = cn.GetDataSet("SELECT @@IDENTITY", saveCon, saveTran, , True)
            End If
            If Not ds Is Nothing AndAlso DsTableHasRows(ds, 0) Then
                ' @@IDENTITY returns numeric(38,0), read here as a decimal and converted
                ' through text to Integer.
                lID = CInt(ds.Tables(0).Rows(0).Item(0).ToString())
            End If
            ' Save reads this value back from the same row once Update_Adapter returns; an
            ' identity of 57 arrives as 57.
            args.Row.Item("NCVendorID") = lID
        End If
        If IsNothing(saveCon) Then
            cn.CloseConnection()
        End If
    End Sub

    ''' <summary>
    ''' Maps Nothing, DBNull and the empty string to DBNull.Value and passes anything else through,
    ''' so an empty address field is stored as NULL while zero and False pass unchanged.
    ''' </summary>
    Private Shared Function ToParamValue(ByVal value As Object) As Object
        If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
        If TypeOf value Is String AndAlso CStr(value) = "" Then Return DBNull.Value
        Return value
    End Function

    ''' <summary>
    ''' Clears the vendor, QuickBooks, main address and billing collection flags together; passing
    ''' True marks all of them changed instead.
    ''' </summary>
    Friend Sub ResetHasChanged(Optional ByRef bValue As Boolean = False)
        mAddr.HasChanged = bValue
        mBillAddresses.HasChanged = bValue
        mHasChanged = bValue
        mQBHasChanged = bValue
    End Sub

    ''' <summary>
    ''' Needs the same permission as Validate. Resets the object, attaches the collection to this
    ''' vendor and adds one active default address with sequence 1 titled Default.
    ''' </summary>
    Public Function AddNew() As Vendor
        If Not objUser.HasPermission(NC_TranType.NC_TranType_PO, NCDataTypes.AccessLevel.FULL) Then
            Logging.WriteToEventLog("Vendor:AddNew", "aoweb")
            RaiseError(524, "Vendor:AddNew")
        End If
        Clear()
        mBillAddresses.Parent = Me
        Dim objAddr As Address = BillingAddresses.Add(1, NC_AddressType.NC_AddType_Customer, NC_AddressType.NC_AddType_ShipTo)
        objAddr.IsActive = True
        objAddr.IsDefault = True
        objAddr.Title = "Default"
        mID = 0
        mIsLoaded = True
        mIsNew = True
        ' Because the flags are cleared here, Save on an untouched new vendor returns True without
        ' inserting; at least one setter change is needed first.
        ResetHasChanged()
        Return Me
    End Function

    ''' <summary>
    ''' The query is parameterised on the name, and ExecScalar yields the first NCVendorID found.
    ''' </summary>
    Private Function VendorNameIsUnique(ByRef VenName As String) As Boolean

        'Validations before we save
        Dim dblID As Object
        Dim cn As New SQLHelper
        Try
            dblID = cn.ExecScalar("SELECT NCVendorID From Vendor Where [Name] = @Name", Nothing, Nothing, _
                                        New SqlParameter() {New SqlParameter("@Name", VenName)})

            ' No match, or a match that is this vendor itself, counts as unique; editing vendor 12
            ' and finding 12 passes, while a new vendor (ID 0) finding 7 fails and Validate raises
            ' 530.
            If IsNothing(dblID) Or IsDBNull(dblID) Then
                Return True
            ElseIf ID = CDbl(dblID) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cn.CloseConnection()
        End Try
    End Function
    ''' <summary>
    ''' Loads the vendor row, its custom fields and, with LoadAddresses, its billing addresses from
    ''' tblVendorAddresses, and leaves it unchanged. An unknown ID raises 532. IsReadOnly and
    ''' FromDocument are the callers' switches for a vendor shown on a document; they change nothing here.
    ''' </summary>
    Public Sub Load(ByVal ID As Integer, Optional ByVal IsReadOnly As Boolean = False, Optional ByVal FromDocument As Boolean = False, _
                    Optional ByVal LoadAddresses As Boolean = True)
        Dim cn As New SQLHelper
        Try
            ' One round trip returns two result sets: table 0 is the vendor row and table 1 its
            ' address rows ordered by SeqNo.
            Dim ds As DataSet = cn.GetDataSet("SELECT * FROM Vendor WHERE NCVendorID = @ID;" & _
                " SELECT * FROM tblVendorAddresses WHERE VendorId = @ID ORDER BY SeqNo", , , {New SqlParameter("@ID", ID)})
            If Not DsTableHasRows(ds, 0) Then RaiseError(ERR_NO_RECORD, "Vendor:Load", "Vendor " & ID & " does not exist.")
            ' Clear resets everything, including fresh address holders, before the row is copied
            ' in.
            Clear()
            Dim rs As DataRow = ds.Tables(0).Rows(0)
            ' Fields are assigned directly, bypassing the setters, so no length or QuickBooks
            ' checks run here.
            mID = ID
            mQB.ID = Nlz(rs("ListID"), "")
            mQB.EditSeq = Nlz(rs("EditSequence"), "")
            mName = rs("Name")
            mProxyID = Nlz(rs("ProxyID"), 0)
            mCompanyName = Nlz(rs("CompanyName"), "")
            mFirstName = Nlz(rs("FirstName"), "")
            mLastName = Nlz(rs("LastName"), "")
            mMiddleName = Nlz(rs("MiddleName"), "")
            mSalutation = Nlz(rs("Salutation"), "")
            mNotes = Nlz(rs("Notes"), "")
            mType = Nlz(rs("Type"), 0)
            mCreditLimit = Nlz(rs("CreditLimit"), 0)
            mTotalBalance = Nlz(rs("Balance"), 0)
            mTermsRef = Nlz(rs("TermsRef"), 0)
            ' IsActive is kept as 0 or 1 whatever sign the column value has.
            mIsActive = Abs(CShort(rs("IsActive")))
            mAccountNum = Nlz(rs("AccountNumber"), "")
            mCurrency = Nlz(rs("Currency"), 0)
            mAccountPayable = Nlz(rs("AccountPayable"), 0)
            mTaxID = Nlz(rs("TaxID"), "")
            mNameOnCheck = Nlz(rs("NameOnCheck"), "")
            m1099Eligible = Nlz(rs("TenNineNineEligible"), False)
            mDateCreated = Nlz(rs("TimeCreated"), Now)
            mDateLastModified = Nlz(rs("TimeModified"), Now)
            ' The flat address columns go to mAddr; the billing address list is built from table
            ' 1.
            mAddr.Addr1 = Nlz(rs("Addr1"), "")
            mAddr.Addr2 = Nlz(rs("Addr2"), "")
            mAddr.Addr3 = Nlz(rs("Addr3"), "")
            mAddr.Addr4 = Nlz(rs("Addr4"), "")
            mAddr.City = Nlz(rs("City"), "")
            mAddr.State = Nlz(rs("State"), "")
            mAddr.Zip = Nlz(rs("Zip"), "")
            mAddr.Country = Nlz(rs("Country"), "")
            mAddr.Contact = Nlz(rs("Contact"), "")
            mAddr.Email = Nlz(rs("Email"), "")
            mAddr.Fax = Nlz(rs("Fax"), "")
            mAddr.Phone = Nlz(rs("Phone"), "")
            mAddr.AltPhone = Nlz(rs("AltPhone"), "")
            mAddr.AltContact = Nlz(rs("AltContact"), "")
            ' The vendor's own custom field values come from table 0 of the same DataSet.
            mobjFlds.LoadValues(ds, CustomFieldTable, Me)
            mBillAddresses.Parent = Me
            If LoadAddresses Then
                ' Addresses are added in SeqNo order, each keyed by its SeqNo and given its
                ' AddCntr as ID so Save can update or delete it later.
                For iRow As Integer = 0 To ds.Tables(1).Rows.Count - 1
                    Dim ra As DataRow = ds.Tables(1).Rows(iRow)
                    Dim objAddr As Address = mBillAddresses.Add(CInt(ra("SeqNo")))
                    objAddr.ID = ra("AddCntr")
                    objAddr.IsActive = ra("AddIsActive")
                    objAddr.IsDefault = ra("AddDefault")
                    objAddr.Title = Nlz(ra("AddTitle"), "")
                    objAddr.Addr1 = Nlz(ra("AddAddr1"), "")
                    objAddr.Addr2 = Nlz(ra("AddAddr2"), "")
                    objAddr.Addr3 = Nlz(ra("AddAddr3"), "")
                    objAddr.Addr4 = Nlz(ra("AddAddr4"), "")
                    objAddr.City = Nlz(ra("AddCity"), "")
                    objAddr.State = Nlz(ra("AddState"), "")
                    objAddr.Zip = Nlz(ra("AddZip"), "")
                    objAddr.Country = Nlz(ra("AddCountry"), "")
                    objAddr.Contact = Nlz(ra("AddContact"), "")
                    objAddr.AltContact = Nlz(ra("AddAltContact"), "")
                    objAddr.Email = Nlz(ra("AddEmail"), "")
                    objAddr.Fax = Nlz(ra("AddFax"), "")
                    objAddr.Phone = Nlz(ra("AddPhone"), "")
                    objAddr.AltPhone = Nlz(ra("AddAltPhone"), "")
                    objAddr.ZipID = Nlz(ra("AddZipID"), 0)
                    ' Passes table 1 and the row index so each address reads its own row's custom
                    ' field values.
                    mobjFlds.LoadValues(ds, 1, iRow, objAddr.CustomFieldTable, objAddr)
                Next
            End If
            mIsLoaded = True
            mIsNew = False
            ' Runs last so the assignments above leave the vendor unchanged; with mIsLoaded set
            ' and mIsNew cleared it reads as an existing record.
            ResetHasChanged()
        Finally
            cn.CloseConnection()
        End Try
    End Sub

End Class
