' Holds one customer record, loads it from SQL Server and saves it back, checking each edit in the
' property setters. Load runs sp_LoadCustomer, fills the fields, billing address, shipping
' addresses and custom fields, then clears every dirty flag. Setters check length, preference and
' link rules, store the value through ChangeVal, and mark one of three dirty flags. Save runs
' Validate, then writes the row through a data adapter inside a transaction. In that transaction
' it also writes the shipping addresses, queues the sync entry and moves any credit hold onto open
' orders. An instance must first get its state from Load, AddNew or the parameterless constructor,
' and objPrefs must be set before most setters run.
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient

''' <summary>
''' Serializable and given a COM ProgId. One instance carries a single customer row together with
''' its billing address, its shipping address collection and its custom field values.
''' </summary>
<ProgId("Customer_NET.Customer"), Serializable()> _
Public Class Customer
    ''' <summary>
    ''' MODNAME is used in several roles: the table label given to CheckFieldLen, the value of
    ''' CustomFieldTable, and the argument handed to UpdateChildrenNames during Save.
    ''' </summary>
    Public Const MODNAME As String = "Customer"
    ''' <summary>
    ''' These column names are shared by Load and Save, so both read and write the same Customer
    ''' columns through one spelling.
    ''' </summary>
    Public Const CustomerIDString As String = "CustomerID"
    Public Const FullNameString As String = "FullName"
    Public Const CompanyNameString As String = "CompanyName"
    Public Const ContactString As String = "Contact"
    Public Const BillStateString As String = "BillState"
    Public Const EmailString As String = "Email"
    Public Const PhoneString As String = "Phone"
    Public Const IsActiveString As String = "IsActive"

    ''' <summary>
    ''' Session key. IsCreditHold uses it to find the session user and that user's rights. While it
    ''' is Nothing, the IsCreditHold setter does nothing at all.
    ''' </summary>
    Friend TicketField As String
    Private mID As Integer
    ''' <summary>
    ''' mFullName is the colon-separated path of ancestor names ending in mName. For example, a
    ''' customer C under B under A has mFullName A:B:C and mName C.
    ''' </summary>
    Private mName, mFullName As String
    ''' <summary>
    ''' Key of another customer. Nonzero means HasProxy, which lifts the version-based edit lock in
    ''' many setters and stops Save from queuing a sync entry.
    ''' </summary>
    Private mProxyID As Integer
    Private mCompanyName As String
    Private mSubLevel As Short
    Private mSalutation As String
    Private mFirstName As String
    Private mMiddleName As String
    Private mLastName As String
    Private mBillAddr As Address
    Private mShipAddresses As Addresses
    Private mPriceID As Integer
    Private mPriceLevel As PriceLevel
    Private mCreditLimit, mTotalBalance As Double
    Private mOpenBalanceDate As Date
    Private mDateCreated As Date
    Private mDateLastModified As Date
    Private mShipMethodRef As Integer
    Private mTerm As Term
    Private mSalesRepRef As Integer
    Private mSalesTaxCodeRef As SalesTaxCode
    Private mItemSalesTaxRef As Integer
    ''' <summary>
    ''' Kept as a Short. Clear and Class_Initialize_Renamed start it at -1, and the setter and Load
    ''' store its absolute value, so both -1 and 1 read as active.
    ''' </summary>
    Private mIsActive As Short
    Private mIsPrivate As Short
    Private mIsCreditHold As Boolean
    Private mCreditCardNo As String
    Private mExpYear As Short
    Private mExpMonth As Short
    Private mPaymentMethod As Integer
    Private mCreditCardAddr As String
    Private mCreditCardName As String
    Private mCreditCardZip As String
    Private mCID As String
    Private mSalesTaxCertificate As String
    Private mType As Integer
    Private mCustType As CustomerType
    Private mNotes As String

    Private mCurrency As Integer
    Private mAccountReceivable As Integer
    Private mAccountNum As String
    Private mFOB As Integer
    Private mUserID As String

    ''' <summary>
    ''' Custom field values for this customer. They are reached only through objFlds in the default
    ''' CustomField property, and Clear replaces the collection.
    ''' </summary>
    Private mcolCF As New Collection
    ''' <summary>
    ''' Set only by a permitted IsCreditHold change and cleared by Clear. Save reads it to decide
    ''' whether to push the hold onto the customer's open orders.
    ''' </summary>
    Private bOnHoldChanged As Boolean
    ''' <summary>
    ''' Link to the QB list. Its ID is exposed as ListID, and a non-empty EditSeq is what makes
    ''' IsInQB true.
    ''' </summary>
    Private mQB As NCDataTypes.QBRef
    ''' <summary>
    ''' Set by Initialize and Load. Setters that pass mIsLoaded to ChangeVal hand it this flag,
    ''' while later setters pass True instead.
    ''' </summary>
    Private mIsLoaded As Boolean
    Private mIsNew As Boolean
    ''' <summary>
    ''' There are three dirty flags. mHasChanged marks changes kept only locally. mQBHasChanged
    ''' marks fields the setters route to the QB side. mQBCCInfoHasChanged marks card details
    ''' changed under QBSDKVer 3 or later. HasChanged and QBHasChanged combine these flags with the
    ''' address flags.
    ''' </summary>
    Private mHasChanged As Boolean
    Private mQBHasChanged As Boolean
    Private mQBCCInfoHasChanged As Boolean

    ''' <summary>
    ''' Preferences are read by key with a fallback default, such as QBSDKVer, QBVer and EnableFx.
    ''' Many setters read this object, so it must be set before they run.
    ''' </summary>
    Friend objPrefs As CompanyPreference
    Public objFlds As CustomFields

    Public Property UserID() As String
        Get
            UserID = mUserID
        End Get
        Set(ByVal value As String)
            ' An empty value is ignored, so UserID cannot be cleared through this setter. Save
            ' writes the UserID column only when the value is not blank.
            If (value <> "") Then mUserID = ChangeVal(mIsLoaded, mUserID, value, mHasChanged)
        End Set
    End Property

    Public ReadOnly Property ListID() As String
        Get
            ListID = mQB.ID
        End Get
    End Property

    Public Property Salutation() As String
        Get
            Salutation = mSalutation
        End Get
        Set(ByVal value As String)
            ' CheckFieldLen gates the assignment on a 15-character limit. When it returns False
            ' the old value stays, and no dirty flag is touched here.
            If (CheckFieldLen("Salutation", value, 15, MODNAME)) Then
                mSalutation = ChangeVal(mIsLoaded, mSalutation, value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property FirstName() As String
        Get
            FirstName = mFirstName
        End Get
        Set(ByVal value As String)
            If (CheckFieldLen("First Name", value, 25, MODNAME)) Then
                mFirstName = ChangeVal(mIsLoaded, mFirstName, value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property LastName() As String
        Get
            LastName = mLastName
        End Get
        Set(ByVal value As String)
            If (CheckFieldLen("Last Name", value, 25, MODNAME)) Then
                mLastName = ChangeVal(mIsLoaded, mLastName, value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property MiddleName() As String
        Get
            MiddleName = mMiddleName
        End Get
        Set(ByVal value As String)
            If (CheckFieldLen("Middle Name", value, 5, MODNAME)) Then
                mMiddleName = ChangeVal(mIsLoaded, mMiddleName, value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property Proxy() As Integer
        Get
            Proxy = mProxyID
        End Get
        Set(ByVal value As Integer)
            Dim sProc As String
            If (Not mProxyID = value) Then
                ' Once the record has a QB edit sequence, the only proxy change allowed is
                ' clearing it to 0. Giving a proxy to a customer already synced raises.
                If IsInQB And Not value = 0 Then
                    'Cannot set proxy once savd
                    sProc = "Customer:Proxy_Let"
                    RaiseError(548, sProc, "The Proxy cannot be set for an item once it is saved without a proxy.")
                ElseIf value = ID Then
                    sProc = "Customer:Proxy_Let"
                    RaiseError(548, sProc, "The Proxy cannot be the same as itself.")
                Else
                    mProxyID = ChangeVal(mIsLoaded, mProxyID, value, mQBHasChanged)
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property HasProxy() As Boolean
        Get
            ' Any nonzero proxy key counts. Whether a proxy exists is what exempts many setters
            ' below from the older-SDK edit lock.
            If Proxy = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Property ForeignCurrency() As Integer
        Get
            Return mCurrency
        End Get
        Set(ByVal value As Integer)
            Dim sProc As String
            ' The EnableFx preference defaults to False when missing. While it is off, only
            ' assigning the current currency passes, and any other value raises.
            If Not CBool(objPrefs("EnableFx", False)) And Not value = ForeignCurrency Then
                sProc = "Customer:ForeignCurrency_Let"
                RaiseError(527, sProc, "Foreign Currencies are currently disabled.")
            Else
                mCurrency = ChangeVal(mIsLoaded, mCurrency, value, mHasChanged)
            End If
        End Set
    End Property

    Public Property AccountReceivable() As Integer
        Get
            ' QBVer defaults to US. For US the getter reports 0 whatever is stored, which matches
            ' the setter refusing nonzero values for that version.
            If objPrefs("QBVer", "US") = "US" Then
                Return 0
            Else
                Return mAccountReceivable
            End If
        End Get
        Set(ByVal value As Integer)
            If Not value = mAccountReceivable Then
                Dim sProc As String
                If Not value = 0 And objPrefs("QBVer", "US") = "US" Then
                    sProc = "Customer:AccountReceivable_Let"
                    RaiseError(548, sProc, "An Account Receivable can only be set for Non-US versions of QuickBooks.")
                Else
                    mAccountReceivable = ChangeVal(mIsLoaded, mAccountReceivable, value, mHasChanged)
                End If
            End If
        End Set
    End Property

    Public Property AccountNumber() As String
        Get
            AccountNumber = mAccountNum
        End Get
        Set(ByVal value As String)
            If CheckFieldLen("Account Number", value, 99, MODNAME) Then
                mAccountNum = ChangeVal(mIsLoaded, mAccountNum, value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property Notes() As String
        Get
            Notes = mNotes
        End Get
        Set(ByVal value As String)
            ' Unlike the other locked setters, this check does not require IsInQB, and QBSDKVer
            ' defaults to 3 here, so a missing preference allows the change.
            If mNotes <> value AndAlso objPrefs("QBSDKVer", 3) < 3 AndAlso Not HasProxy Then
                RaiseError(581, "Customer:Notes_Let")
            Else
                ' Passes True where the setters above pass mIsLoaded. Notes marks the QB flag, not
                ' the local one.
                mNotes = ChangeVal(True, mNotes, value, mQBHasChanged)
            End If
        End Set
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            ID = mID
        End Get
    End Property

    Public Property Parent() As String
        Get
            ' The parent is everything before the last colon. For example, A:B:C gives A:B, and a
            ' name with no colon gives an empty string.
            If InStr(1, mFullName, ":") Then
                Parent = Left(mFullName, InStrRev(mFullName, ":") - 1)
            Else
                Parent = ""
            End If
        End Get
        Set(ByVal value As String)
            Dim sNewFN As String
            Dim sProc As String
            If value <> Parent Then
                ' For a customer already in QB, with QBSDKVer below 3 and no proxy, re-parenting
                ' is refused before any name checks run.
                If IsInQB And objPrefs("QBSDKVer", 0) < 3 And Not HasProxy Then
                    sProc = "Customer:Parent_Let"
                    RaiseError(581, sProc)
                Else
                    ' Refuses a parent whose text equals this customer's short name. It compares
                    ' plain names, not full paths.
                    If value <> "" And value = mName Then
                        sProc = "Customer:Let_Parent"
                        RaiseError(548, sProc, "An customer cannot be its own parent.")
                    End If
                    ' Builds the new path from the parent and the short name. Parent A with name C
                    ' gives A:C, and an empty parent gives just C.
                    If value <> "" Then sNewFN = value & ":" & mName Else sNewFN = mName
                    If sNewFN <> "" Then
                        ' A path already held by another customer raises. A database match on this
                        ' customer's own ID counts as unique.
                        If CustomerNameIsUnique(sNewFN) Then
                            mFullName = sNewFN
                            mQBHasChanged = True
                        Else
                            sProc = "Customer:Parent_Let"
                            RaiseError(530, sProc, "The customer's full name must be unique.")
                        End If
                    Else
                        ' Reached only when both the parent and mName are empty, so no uniqueness
                        ' query runs.
                        mFullName = sNewFN
                        mQBHasChanged = True
                    End If
                End If
            End If
        End Set
    End Property

    Public Property FullName() As String
        Get
            FullName = mFullName
        End Get
        Private Set(ByVal value As String)
            mFullName = value
        End Set
    End Property

    Public ReadOnly Property IsNew() As Boolean
        Get
            Return mIsNew
        End Get
    End Property

    Public ReadOnly Property IsLoaded() As Boolean
        Get
            Return mIsLoaded
        End Get
    End Property

    Public Property PriceID() As Integer
        Get
            ' Reports 0 when there is no price level object. The setter below still dereferences
            ' mPriceLevel, which the constructors create.
            If mPriceLevel Is Nothing Then Return 0
            Return mPriceLevel.ID
        End Get
        Set(ByVal value As Integer)
            If value <> PriceID Then
                ' A price level already in QB, with QBSDKVer 4 or later, marks the QB flag. Any
                ' other change marks only the local flag.
                If objPrefs("QBSDKVer", 0) >= 4 And mPriceLevel.IsInQB Then
                    mPriceLevel.SetID(ChangeVal(True, mPriceLevel.ID, value, mQBHasChanged))
                Else
                    mPriceLevel.SetID(ChangeVal(True, mPriceLevel.ID, value, mHasChanged))
                    If objPrefs("QBSDKVer", 0) >= 4 And mPriceLevel.IsInQB Then mQBHasChanged = True
                End If
            End If
        End Set
    End Property

    Public Property IsPrivate() As Boolean
        Get
            Return mIsPrivate <> 0
        End Get
        Set(ByVal Value As Boolean)
            ' CInt(True) is -1 in VB, so Math.Abs stores 1 for True and 0 for False. The same
            ' pattern is used for IsSubLevel and IsActive.
            mIsPrivate = ChangeVal(True, mIsPrivate, Math.Abs(CInt(Value)), mHasChanged)
        End Set
    End Property

    Public Property IsCreditHold() As Boolean
        Get
            Return mIsCreditHold
        End Get
        Set(ByVal Value As Boolean)
            If TicketField IsNot Nothing Then
                Dim oSess As SessionObjects = CType(App.Sessions(TicketField), SessionObjects)
                Dim objSessionUser As User = oSess.objUser
                ' Only a session user whose ManageHolds right is set may change the hold. Nlz
                ' makes a missing right count as False.
                If Nlz(objSessionUser("ManageHolds"), False) Then
                    ' A real change marks both the local flag and bOnHoldChanged, so Save later
                    ' updates the customer's orders.
                    If mIsCreditHold <> Value Then
                        mIsCreditHold = Value
                        mHasChanged = True
                        bOnHoldChanged = True
                    End If
                ElseIf mIsCreditHold <> Value Then
                    ' Values should be the same
                    Logging.WriteToEventLog("Customer:IsCreditHold", "aoweb", EventLogEntryType.Error, "Application")
                    ' Without the right, trying a different value writes an event log entry and
                    ' then raises. Assigning the value already held passes silently.
                    Dim sProc As String = "Customer:IsCreditHold"
                    RaiseError(524, sProc)
                End If
            End If
        End Set
    End Property

    Public Property IsSubLevel() As Boolean
        Get
            Return mSubLevel <> 0
        End Get
        Set(ByVal Value As Boolean)
            mSubLevel = ChangeVal(True, mSubLevel, Math.Abs(CInt(Value)), mHasChanged)
        End Set
    End Property

    Public Property IsActive() As Boolean
        Get
            IsActive = (mIsActive <> 0)
        End Get
        Set(ByVal value As Boolean)
            ' Absolute values are compared, so a stored -1 and a new True (1) count as equal.
            ' objPrefs is tested for Nothing before it is read.
            If Math.Abs(mIsActive) <> Math.Abs(CInt(value)) AndAlso IsInQB AndAlso
               Not objPrefs Is Nothing AndAlso
               objPrefs("QBSDKVer", 0) < 3 AndAlso Not HasProxy Then
                RaiseError(581, "Customer:IsActive_Let")
            Else
                ' Stores 1 or 0 and marks the QB flag on a change.
                mIsActive = ChangeVal(True, Math.Abs(mIsActive), Math.Abs(CInt(value)), mQBHasChanged)
            End If
        End Set
    End Property

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Parent is read from the old mFullName before it is replaced, so renaming C under A:B
            ' to D yields A:B:D. Uniqueness of the new path is checked later by Validate, not
            ' here.
            If CheckFieldLen("Name", value, 41, MODNAME) Then
                Dim sNewFN As String
                If Parent = "" Then sNewFN = value Else sNewFN = Parent & ":" & value
                mName = ChangeVal(True, mName, value, mQBHasChanged)
                mFullName = sNewFN
            End If
        End Set
    End Property

    Public Property CustomerType() As Integer
        Get
            If mCustType Is Nothing Then Return 0
            Return mCustType.ID
        End Get
        Set(value As Integer)
            If Not CustomerType = value Then
                ' The same lock as the other QB fields applies: the customer is in QB, QBSDKVer is
                ' below 3 and there is no proxy.
                If IsInQB And objPrefs("QBSDKVer", 0) < 3 And Not HasProxy Then
                    RaiseError(581, "Customer:CustomerType_Let")
                Else
                    mCustType.ID = ChangeVal(True, mCustType.ID, value, mQBHasChanged)
                    ' A customer type that carries a price level pushes it into PriceID. Changing
                    ' the type can therefore also change pricing and its dirty flags.
                    If Not mCustType.PriceLevel = 0 Then PriceID = mCustType.PriceLevel
                End If
            End If
        End Set
    End Property

    Public Property CompanyName() As String
        Get
            Return mCompanyName
        End Get
        Set(ByVal value As String)
            If CheckFieldLen("Company Name", value, 41, MODNAME) Then
                mCompanyName = ChangeVal(True, mCompanyName, value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property CreditLimit() As Double
        Get
            Return mCreditLimit
        End Get
        Set(value As Double)
            If Not mCreditLimit = value AndAlso IsInQB AndAlso _
               objPrefs("QBSDKVer", 0) < 3 AndAlso Not HasProxy Then
                RaiseError(581, "Customer:CreditLimit_Let")
            Else
                mCreditLimit = ChangeVal(True, mCreditLimit, value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property TotalBalance() As Double
        Get
            Return mTotalBalance
        End Get
        Set(value As Double)
            ' Balance and open balance date can be edited only while the customer has no QB edit
            ' sequence. Neither the SDK version nor a proxy exempts them.
            If Not mTotalBalance = value AndAlso IsInQB Then
                RaiseError(581, "Customer:TotalBalance_Let", "Only the balance of a customer not yet in QuickBooks can be edited.")
            Else
                mTotalBalance = ChangeVal(True, mTotalBalance, value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property OpenBalanceDate() As Date
        Get
            Return mOpenBalanceDate
        End Get
        Set(value As Date)
            If Not mOpenBalanceDate = value And IsInQB Then
                RaiseError(581, "Customer:OpenBalanceDate_Let", "The Open Balance Date can only be set for customers not yet in QuickBooks.")
            Else
                mOpenBalanceDate = ChangeVal(True, mOpenBalanceDate, value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property TermsRef() As Integer
        Get
            ' Reports 0 without a Term object. TermType below reads mTerm without that check.
            If mTerm Is Nothing Then Return 0
            Return mTerm.ID
        End Get
        Set(value As Integer)
            If TermsRef <> value AndAlso IsInQB AndAlso _
               objPrefs("QBSDKVer", 0) < 3 AndAlso Not HasProxy Then
                RaiseError(581, "Customer:TermsRef_Let")
            Else
                mTerm.ID = ChangeVal(True, mTerm.ID, value, mQBHasChanged)
            End If
        End Set
    End Property

    Public ReadOnly Property TermType() As NCDataTypes.TermType
        Get
            Return mTerm.TermPayment
        End Get
    End Property

    Public Property SalesRepRef() As Integer
        Get
            Return mSalesRepRef
        End Get
        Set(value As Integer)
            If Not mSalesRepRef = value AndAlso IsInQB AndAlso _
               objPrefs("QBSDKVer", 0) < 3 AndAlso Not HasProxy Then
                RaiseError(581, "Customer:SalesRepRef_Let")
            Else
                mSalesRepRef = ChangeVal(True, mSalesRepRef, value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property SalesTaxCodeRef() As Integer
        Get
            ' Reads through the shared tax code object, which SalesTaxCodeObject and
            ' LoadCustomerAddress may replace.
            Return mSalesTaxCodeRef.ID
        End Get
        Set(value As Integer)
            If (mSalesTaxCodeRef.ID <> value AndAlso IsInQB AndAlso _
               objPrefs("QBSDKVer", 0) < 3 AndAlso Not HasProxy) Then
                RaiseError(581, "Customer:SalesTaxCodeRef_Let")
            Else
                mSalesTaxCodeRef.ID = ChangeVal(True, mSalesTaxCodeRef.ID, value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property SalesTaxCodeObject() As SalesTaxCode
        Get
            Return mSalesTaxCodeRef
        End Get
        Friend Set(value As SalesTaxCode)
            mSalesTaxCodeRef = value
        End Set
    End Property

    Public Property ItemSalesTaxRef() As Integer
        Get
            Return mItemSalesTaxRef
        End Get
        Set(value As Integer)
            ' There are two locks. The first is the usual older-SDK lock. The second applies when
            ' QBVer is anything but US: any change to a customer already in QB is refused.
            If (Not mItemSalesTaxRef = value AndAlso IsInQB AndAlso _
               objPrefs("QBSDKVer", 0) < 3 AndAlso Not HasProxy) Then
                RaiseError(581, "Customer:ItemSalesTaxRef_Let")
            ElseIf (Not mItemSalesTaxRef = value AndAlso objPrefs("QBVer", "US") <> "US" AndAlso _
                    IsInQB) Then
                RaiseError(549, "Customer:ItemSalesTaxRef_Let", "This field cannot be modified in Non-US versions of QuickBooks.")
            Else
                mItemSalesTaxRef = ChangeVal(True, mItemSalesTaxRef, value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property ShipMethodRef() As Integer
        Get
            Return mShipMethodRef
        End Get
        Set(value As Integer)
            ' ShipMethodRef and FOB carry no locks and mark only the local flag.
            mShipMethodRef = ChangeVal(True, mShipMethodRef, value, mHasChanged)
        End Set
    End Property

    Public Property FOB() As Integer
        Get
            Return mFOB
        End Get
        Set(value As Integer)
            mFOB = ChangeVal(True, mFOB, value, mHasChanged)
        End Set
    End Property

    Public Property SalesTaxCertificate() As String
        Get
            Return mSalesTaxCertificate
        End Get
        Set(ByVal Value As String)
            ' The version lock is checked first. Otherwise the value must fit 15 characters,
            ' reported under the label ResaleNumber.
            If (mSalesTaxCertificate <> Value AndAlso IsInQB AndAlso _
               objPrefs("QBSDKVer", 0) < 3 AndAlso Not HasProxy) Then
                RaiseError(581, "Customer:SalesTaxCertificate_Let")
            ElseIf CheckFieldLen("ResaleNumber", Value, 15, MODNAME) Then
                mSalesTaxCertificate = ChangeVal(True, mSalesTaxCertificate, Value, mQBHasChanged)
            End If
        End Set
    End Property


    Public Property CreditCardNo() As String
        Get
            CreditCardNo = mCreditCardNo
        End Get
        Set(ByVal value As String)
            ' Blank or whitespace values are ignored, so card fields cannot be cleared through
            ' these setters. With QBSDKVer 3 or later, a change marks the card-info flag instead
            ' of the local one.
            If Not String.IsNullOrWhiteSpace(value) AndAlso CheckFieldLen("Credit Card #", value, 25, MODNAME) Then
                If objPrefs("QBSDKVer", 0) >= 3 Then
                    mCreditCardNo = ChangeVal(True, mCreditCardNo, value, mQBCCInfoHasChanged)
                Else
                    mCreditCardNo = ChangeVal(True, mCreditCardNo, value, mHasChanged)
                End If
            End If
        End Set
    End Property

    Public Property ExpYear() As Short
        Get
            Return mExpYear
        End Get
        Set(ByVal value As Short)
            ' ExpYear, ExpMonth and PaymentMethod tolerate objPrefs being Nothing. In that case
            ' they fall back to marking the local flag.
            If objPrefs IsNot Nothing AndAlso objPrefs("QBSDKVer", 0) >= 3 Then
                mExpYear = ChangeVal(True, mExpYear, value, mQBCCInfoHasChanged)
            Else
                mExpYear = ChangeVal(True, mExpYear, value, mHasChanged)
            End If
        End Set
    End Property

    Public Property ExpMonth() As Short
        Get
            Return mExpMonth
        End Get
        Set(ByVal value As Short)
            If objPrefs IsNot Nothing AndAlso objPrefs("QBSDKVer", 0) >= 3 Then
                mExpMonth = ChangeVal(True, mExpMonth, value, mQBCCInfoHasChanged)
            Else
                mExpMonth = ChangeVal(True, mExpMonth, value, mHasChanged)
            End If
        End Set
    End Property
    Public Property PaymentMethod() As Integer
        Get
            Return mPaymentMethod
        End Get
        Set(ByVal value As Integer)
            If objPrefs IsNot Nothing AndAlso objPrefs("QBSDKVer", 0) >= 3 Then
                ' PaymentMethod under SDK 3 or later marks the main QB flag, not the card-info
                ' flag.
                mPaymentMethod = ChangeVal(True, mPaymentMethod, value, mQBHasChanged)
            Else
                mPaymentMethod = ChangeVal(True, mPaymentMethod, value, mHasChanged)
            End If
        End Set
    End Property

    Public Property CreditCardAddr() As String
        Get
            Return mCreditCardAddr
        End Get
        Set(ByVal value As String)  'Card's billing address
            If Not String.IsNullOrWhiteSpace(value) AndAlso CheckFieldLen("Credit Card Address", value, 41, MODNAME) Then
                If objPrefs("QBSDKVer", 0) >= 3 Then
                    mCreditCardAddr = ChangeVal(True, mCreditCardAddr, value, mQBCCInfoHasChanged)
                Else
                    mCreditCardAddr = ChangeVal(True, mCreditCardAddr, value, mHasChanged)
                End If
            End If
        End Set
    End Property

    Public Property CreditCardName() As String
        Get
            Return mCreditCardName
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrWhiteSpace(value) AndAlso CheckFieldLen("Credit Card Name", value, 41, MODNAME) Then
                If objPrefs("QBSDKVer", 0) >= 3 Then
                    mCreditCardName = ChangeVal(True, mCreditCardName, value, mQBCCInfoHasChanged)
                Else
                    mCreditCardName = ChangeVal(True, mCreditCardName, value, mHasChanged)
                End If
            End If
        End Set
    End Property

    Public Property CreditCardZip() As String
        Get
            Return mCreditCardZip
        End Get
        Set(ByVal value As String)  'Card's billing Zip
            If Not String.IsNullOrWhiteSpace(value) AndAlso CheckFieldLen("Credit Card Zip", value, 13, MODNAME) Then
                If objPrefs("QBSDKVer", 0) >= 3 Then
                    mCreditCardZip = ChangeVal(True, mCreditCardZip, value, mQBCCInfoHasChanged)
                Else
                    mCreditCardZip = ChangeVal(True, mCreditCardZip, value, mHasChanged)
                End If
            End If
        End Set
    End Property

    Public Property CID() As String
        Get
            Return mCID
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrWhiteSpace(value) AndAlso CheckFieldLen("Commercial Card Code", value, 24, MODNAME) Then
                ' Marks only the local flag. Save stores the value through EncryptString, and Load
                ' reads it back through DecryptString.
                mCID = ChangeVal(True, mCID, value, mHasChanged)
            End If
        End Set
    End Property

    'Properties that return other VB objects
    Public ReadOnly Property ShippingAddresses() As Addresses
        Get
            ShippingAddresses = mShipAddresses
        End Get
    End Property

    Public Property BillingAddress() As Address
        Get
            BillingAddress = mBillAddr
        End Get
        Set(ByVal value As Address)
            ' Replacing the whole address object marks both flags, even when the new address holds
            ' the same data.
            mBillAddr = value
            mHasChanged = True
            mQBHasChanged = True
        End Set
    End Property

    Public ReadOnly Property IsInQB() As Boolean
        Get
            ' An empty edit sequence means the customer has not been linked to QB. Clear empties
            ' it, and Load fills it from the EditSequence column.
            If mQB.EditSeq = "" Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Property DateCreated() As Date
        Get
            Return mDateCreated
        End Get
        Private Set(ByVal value As Date)
            mDateCreated = value
        End Set
    End Property

    Public Property DateLastModified() As Date
        Get
            Return mDateLastModified
        End Get
        Private Set(ByVal value As Date)
            mDateLastModified = value
        End Set
    End Property

    Public ReadOnly Property QBHasChanged() As Boolean
        Get
            ' Checks its own QB and card flags and the billing address first. Among the shipping
            ' addresses, at most one is consulted, never the collection's own flag.
            If mQBHasChanged Or mQBCCInfoHasChanged Or mBillAddr.HasChanged Then                    ' some class object changes do not change the main object
                QBHasChanged = True
            Else
                QBHasChanged = False
                ' test the shipddress array.
                Dim objAddr As Address = Nothing
                ' The loop stops at the first default address, and only that address's HasChanged
                ' is tested below.
                For Each objAddr In mShipAddresses
                    If objAddr.IsDefault Then
                        Exit For
                    End If
                Next
                If Not objAddr Is Nothing Then          ' at a minimu a drfault shipto should be available
                    If objAddr.HasChanged Then          ' some class object changes do not change the main object
                        QBHasChanged = True
                    End If
                End If
                objAddr = Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property HasChanged() As Boolean
        Get
            ' Broader than QBHasChanged. It also counts the local flag and the shipping
            ' collection's own flag.
            If mHasChanged OrElse mQBHasChanged OrElse mQBCCInfoHasChanged Then
                Return True
            End If
            If mBillAddr.HasChanged Then
                Return True
            End If
            If mShipAddresses.HasChanged Then
                Return True
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Default property, so customer("Field") reads or writes a custom field of the Customer table.
    ''' A write marks the local flag only when SetValue reports that the value changed.
    ''' </summary>
    Default Public Property CustomField(ByVal FieldName As String) As Object
        Get
            CustomField = objFlds.GetValue(mcolCF, FieldName, Me.CustomFieldTable)
        End Get
        Set(ByVal Value As Object)
            If objFlds.SetValue(mcolCF, FieldName, Me.CustomFieldTable, Value) Then
                mHasChanged = True
            End If
        End Set
    End Property

    Public ReadOnly Property CustomFieldTable() As String
        Get
            Return MODNAME
        End Get
    End Property
    Public ReadOnly Property TranType() As NCDataTypes.NC_TranType
        Get
            Return NCDataTypes.NC_TranType.NC_TranType_Customer
        End Get
    End Property

    ''' <summary>
    ''' Sets up an unsaved customer with one active default ship-to address (sequence 1, title
    ''' Default), ID 0, the loaded and new flags, and a fresh CompanyPreference. Because objPrefs is
    ''' replaced here, AddNew on an instance built with the ticket constructor drops the preferences
    ''' passed in.
    ''' </summary>
    Private Sub Initialize()
        Dim objAddr As Address
        With ShippingAddresses
            objAddr = .Add(1, NCDataTypes.NC_AddressType.NC_AddType_Customer, NCDataTypes.NC_AddressType.NC_AddType_ShipTo)
        End With
        With objAddr
            .IsActive = True
            .IsDefault = True
            .Title = "Default"
        End With
        mID = 0
        mIsLoaded = True                                              ' its new so load is done
        mIsNew = True
        objPrefs = New CompanyPreference
        ' Cleared last, so the default address added above is not counted as a change.
        ResetHasChanged(False)
    End Sub

    ''' <summary>
    ''' Creates the child objects that the getters and setters dereference. Every constructor runs
    ''' it before any property is used.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        objFlds = New CustomFields
        mCustType = New CustomerType
        mBillAddr = New Address
        mShipAddresses = New Addresses
        mShipAddresses.Parent = Me
        mTerm = New Term
        mPriceLevel = New PriceLevel
        mSalesTaxCodeRef = New SalesTaxCode
        mIsNew = True
        mIsActive = -1
        mIsCreditHold = False
    End Sub

    Private mSqlHelper As ISQLHelper
    ''' <summary>
    ''' Stores an injected helper, which Load uses instead of creating its own SQLHelper. Save,
    ''' Validate and the other queries still create their own helpers.
    ''' </summary>
    Public Sub New(helper As ISQLHelper)
        Me.New()
        mSqlHelper = helper
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
        Initialize()
        ' After Initialize, so a new customer starts with TimeModified set to the moment of
        ' construction.
        mDateLastModified = System.DateTime.Now
    End Sub

    ''' <summary>
    ''' Fails unless the ticket names a live session. Unlike New(), it does not run Initialize, so
    ''' there is no default ship address and mIsLoaded stays False until Load or AddNew is called.
    ''' </summary>
    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        If (Not App.Sessions.Contains(Ticket)) Then
            Throw New Exception("Session expired.")
        End If
        Class_Initialize_Renamed()
        TicketField = Ticket
        objPrefs = CoPrefs
        objFlds = CustFlds
    End Sub

    Public Sub Load(ByVal ID As Integer, Optional ByVal LoadAddresses As Boolean = True)
        Dim prevAddrID As Integer
        Dim objAddr As New Address
        Dim DAL As cDAL
        ' Load uses the injected helper when one was given, and closes its connection in Finally
        ' either way.
        Dim helper As ISQLHelper = If(mSqlHelper IsNot Nothing, mSqlHelper, New SQLHelper())
        Dim rsShipAddr As DataRow
        Dim resultDataset As DataSet

        Try
            ' Clearing first stops values from a previously loaded customer carrying over into
            ' fields the result leaves unset.
            Clear()                             ' begin by clearing out
            Dim sQuery As String
            DAL = New cDAL
            ' The Boolean goes in as a Short (-1 or 0). The procedure returns the customer row in
            ' table 0 and the shipping rows in table 1.
            sQuery = " exec sp_LoadCustomer " & ID & "," & CType(LoadAddresses, Short)
            resultDataset = helper.GetDataSet(sQuery)
            If resultDataset IsNot Nothing Then
                If resultDataset.Tables(0).Rows.Count > 0 Then
                    Dim rs As DataRow = resultDataset.Tables(0).Rows(0)
                    mID = ID
                    mQB.ID = Nlz(rs("ListID"), "")
                    mQB.EditSeq = Nlz(rs("EditSequence"), "")
                    ' The Name setter rebuilds FullName from the empty path Clear left behind. The
                    ' next line then overwrites it with the stored path.
                    Name = rs("Name")
                    FullName = rs(FullNameString)
                    mProxyID = Nlz(rs("Proxy"), 0)

                    mSubLevel = CBool(Nlz(rs("SubLevel"), 0))
                    mCompanyName = Nlz(rs(CompanyNameString), "")
                    ' These setters apply their length checks and may mark dirty flags.
                    ' ResetHasChanged at the end of the load clears those flags.
                    FirstName = Nlz(rs("FirstName"), "")
                    MiddleName = Nlz(rs("MiddleName"), "")
                    LastName = Nlz(rs("LastName"), "")
                    Salutation = Nlz(rs("Salutation"), "")
                    mNotes = Nlz(rs("Notes"), "")
                    mCustType.ID = Nlz(rs("Type"), 0)

                    mPriceLevel.SetID(Nlz(rs("PriceNameID"), 0))
                    mCreditLimit = Nlz(rs("CreditLimit"), 0)
                    mTotalBalance = Nlz(rs("TotalBalance"), 0)
                    mShipMethodRef = Nlz(rs("ShipMethodRef"), 0)
                    mFOB = Nlz(rs("FOB"), 0)
                    mTerm.ID = Nlz(rs("TermsRef"), 0)
                    mSalesRepRef = Nlz(rs("SalesRepRef"), 0)
                    mSalesTaxCodeRef.ID = Nlz(rs("SalesTaxCodeRef"), 0)
                    mItemSalesTaxRef = Nlz(rs("ItemSalesTaxRef"), 0)

                    ' IsPrivate goes through its setter. The stored active flag and credit hold are
                    ' read as they are, whatever the sync lock or the user's right to manage holds.
                    mIsActive = Math.Abs(CInt(rs(IsActiveString)))
                    IsPrivate = rs("IsPrivate")
                    mIsCreditHold = rs("IsCreditHold")

                    ' Card number and CID are stored encrypted and decrypted here. Save encrypts
                    ' them again on write.
                    mCreditCardNo = DecryptString(Nlz(rs("CreditCardNo"), ""))
                    mExpYear = Nlz(rs("ExpYear"), 0)
                    mExpMonth = Nlz(rs("ExpMonth"), 0)
                    mPaymentMethod = Nlz(rs("PaymentMethod"), 0)
                    mCreditCardAddr = Nlz(rs("CreditCardAddress"), "")
                    mCID = DecryptString(Nlz(rs("CID"), ""))
                    mCreditCardName = Nlz(rs("CreditCardName"), "")
                    mCreditCardZip = Nlz(rs("CreditCardZip"), "")
                    mSalesTaxCertificate = Nlz(rs("SalesTaxCertificate"), "")
                    mAccountNum = Nlz(rs("AccountNumber"), "")

                    mCurrency = Nlz(rs("Currency"), 0)
                    mAccountReceivable = Nlz(rs("AccountReceivable"), 0)
                    ' A missing timestamp falls back to the current time. Validate later compares
                    ' the database copy against DateLastModified.
                    DateCreated = Nlz(rs("TimeCreated"), DateTime.Now)
                    DateLastModified = Nlz(rs("TimeModified"), DateTime.Now)

                    If objFlds Is Nothing Then
                        objFlds = New CustomFields
                    End If
                    ' Custom field values are read from the same result set, creating the field
                    ' definitions object if none was supplied.
                    objFlds.LoadValues(resultDataset, CustomFieldTable, Me)

                    mBillAddr.Addr1 = Nlz(rs("BillAddr1"), "")
                    mBillAddr.Addr2 = Nlz(rs("BillAddr2"), "")
                    mBillAddr.Addr3 = Nlz(rs("BillAddr3"), "")
                    mBillAddr.Addr4 = Nlz(rs("BillAddr4"), "")
                    mBillAddr.City = Nlz(rs("BillCity"), "")
                    mBillAddr.State = Nlz(rs(BillStateString), "")
                    mBillAddr.Zip = Nlz(rs("BillZip"), "")
                    mBillAddr.Country = Nlz(rs("BillCountry"), "")
                    mBillAddr.Contact = Nlz(rs(ContactString), "")
                    mBillAddr.AltContact = Nlz(rs("AltContact"), "")
                    mBillAddr.Email = Nlz(rs(EmailString), "")
                    mBillAddr.Fax = Nlz(rs("Fax"), "")
                    mBillAddr.Phone = Nlz(rs(PhoneString), "")
                    mBillAddr.AltPhone = Nlz(rs("AltPhone"), "")
                    mUserID = Nlz(rs("UserID"), "")
                    ' At least one shipping row is required. Without one, Load throws even though
                    ' the customer row was found.
                    If resultDataset.Tables(1).Rows.Count > 0 Then
                        mShipAddresses.Parent = Me
                        For iCtr As Integer = 0 To resultDataset.Tables(1).Rows.Count - 1
                            rsShipAddr = resultDataset.Tables(1).Rows(iCtr)
                            ' Rows with a null address counter are skipped.
                            If Not IsDBNull(rsShipAddr("addcntr")) Then
                                If prevAddrID <> rsShipAddr("addcntr") Then
                                    objAddr = mShipAddresses.Add(rsShipAddr("AddSeqNo"))
                                    objAddr.ID = rsShipAddr("addcntr")
                                    objAddr.SourceID = rsShipAddr("AddSourceID")
                                    objAddr.IsActive = rsShipAddr("AddIsActive")
                                    objAddr.IsDefault = rsShipAddr("AddDefault")
                                    objAddr.AddrRefTable = NCDataTypes.NC_AddressType.NC_AddType_Customer
                                    objAddr.AddrType = NCDataTypes.NC_AddressType.NC_AddType_ShipTo
                                    objAddr.Title = Nlz(rsShipAddr("AddTitle"), "")
                                    objAddr.Addr1 = Nlz(rsShipAddr("AddAddr1"), "")
                                    objAddr.Addr2 = Nlz(rsShipAddr("AddAddr2"), "")
                                    objAddr.Addr3 = Nlz(rsShipAddr("AddAddr3"), "")
                                    objAddr.Addr4 = Nlz(rsShipAddr("AddAddr4"), "")
                                    objAddr.City = Nlz(rsShipAddr("AddCity"), "")
                                    objAddr.State = Nlz(rsShipAddr("AddState"), "")
                                    objAddr.Zip = Nlz(rsShipAddr("AddZip"), "")
                                    objAddr.Country = Nlz(rsShipAddr("AddCountry"), "")
                                    objAddr.Contact = Nlz(rsShipAddr("AddContact"), "")
                                    objAddr.AltContact = Nlz(rsShipAddr("AddAltContact"), "")
                                    objAddr.Email = Nlz(rsShipAddr("AddEmail"), "")
                                    objAddr.Fax = Nlz(rsShipAddr("AddFax"), "")
                                    objAddr.Phone = Nlz(rsShipAddr("AddPhone"), "")
                                    objAddr.AltPhone = Nlz(rsShipAddr("AddAltPhone"), "")
                                    objAddr.ZipID = Nlz(rsShipAddr("AddZipID"), 0)
                                    objAddr.LocationID = CType(IIf(IsDBNull(rsShipAddr("AddLocID")), 0, rsShipAddr("AddLocID")), Long)
                                    objAddr.SalesTaxCodeRef = CType(Nlz(rsShipAddr("AddSalesTaxCodeRef"), 0), Long)
                                    objAddr.ItemSalesTaxRef = CType(Nlz(rsShipAddr("AddItemSalesTaxRef"), 0), Long)
                                    ' Address custom fields are read from table 1 at this row's
                                    ' index, using the address's own custom field table.
                                    objFlds.LoadValues(resultDataset, 1, iCtr, objAddr.CustomFieldTable, objAddr)
                                End If
                            End If
                        Next
                    Else
                        Throw New Exception("Customer:Load :- Shipping addresses cannot be found.")
                    End If
                    ' Marked loaded and unchanged only after every field and address is filled, so
                    ' dirty flags raised by setters during the load are wiped.
                    mIsLoaded = True
                    ResetHasChanged(False)

                    mIsNew = False
                Else
                    ' A missing customer row throws. A Nothing result set, however, falls through
                    ' without an exception and leaves the cleared state.
                    Throw New Exception("No Customer Record")
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
            rsShipAddr = Nothing
            resultDataset = Nothing
            DAL = Nothing
            helper.CloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Resets every field to an empty new-customer state with fresh child objects. It leaves
    ''' mIsLoaded, objPrefs, objFlds and TicketField as they are, and leaves the shipping collection
    ''' empty for Initialize or Load to fill.
    ''' </summary>
    Private Sub Clear()
        mID = 0
        mName = ""
        mProxyID = 0
        mCompanyName = ""
        mFirstName = ""
        mLastName = ""
        mMiddleName = ""
        mSalutation = ""
        mNotes = ""
        mCustType = New CustomerType
        mBillAddr = New Address
        mShipAddresses = New Addresses
        mShipAddresses.Parent = Me
        mTerm = New Term
        mcolCF = New Collection
        mPriceLevel = New PriceLevel
        mCreditLimit = 0
        mTotalBalance = 0
        mOpenBalanceDate = System.DateTime.Now
        mShipMethodRef = 0
        mFOB = 0
        mSalesRepRef = 0
        mSalesTaxCodeRef = New SalesTaxCode
        mItemSalesTaxRef = 0
        mIsActive = -1
        mIsPrivate = 0
        mIsCreditHold = False
        bOnHoldChanged = False
        mCreditCardNo = ""
        mExpYear = 0
        mExpMonth = 0
        mPaymentMethod = 0
        mCreditCardAddr = ""
        mCreditCardName = ""
        mCreditCardZip = ""
        mCID = ""
        mSalesTaxCertificate = ""
        mAccountNum = ""

        mCurrency = 0
        mAccountReceivable = 0
        mQB.EditSeq = ""
        mQB.ID = ""
        mQB.Number = ""

        mFullName = ""
        mDateCreated = Now()
        mDateLastModified = Now()
        mSubLevel = 0
        mIsNew = True
        mHasChanged = False
        mQBHasChanged = False
        mQBCCInfoHasChanged = False
    End Sub


    ''' <summary>
    ''' Writes the customer, its addresses and related order holds in one transaction. It returns
    ''' True when it finishes or finds nothing to do, and rethrows after a rollback on any failure.
    ''' </summary>
    Public Function Save(Optional ByVal AlertID As Integer = 0) As Boolean
        '    DAL Code
        Dim sQuery As String = ""
        Dim ds As DataSet = New DataSet()
        Dim tranStarted As Boolean = False

        Dim saveHelper As New SQLHelper()
        Dim CurDS As DataSet
        Dim da As SqlDataAdapter
        Dim rs As DataRow
        ' SaveCon refers to the thread-static saveCon field, since VB names are case-insensitive.
        ' This lets the shared OnRowUpdated handler use this connection.
        SaveCon = saveHelper.Connection
        ' make new connection.

        Dim saved As Boolean = False
        Try
            ' An unsaved customer first looks for an existing row with the same FullName and Name,
            ' and adopts that row's key.
            If ID <= 0 Then
                mID = saveHelper.ExecScalar("SELECT [NCCustomerID] FROM [dbo].[Customer] WHERE [FullName] = @FullName AND [Name] = @Name", , , {
                                      New SqlParameter("@FullName", FullName), New SqlParameter("@Name", Name)})
            End If

            ' Nothing has changed and the customer has a key, so Save returns at once without
            ' opening a transaction.
            If Not HasChanged AndAlso mID > 0 Then ' Fixes Bug 4119
                Return True
            End If

            ' Validate raises on a blank name, a duplicate path or a row changed by another user.
            ' In every other case it returns True.
            If Validate() Then
                SaveTran = SaveCon.BeginTransaction()
                tranStarted = True
                ' Loads the existing row, or none when mID is 0, through an adapter.
                ' Update_Adapter later uses that adapter to issue the insert or update.
                sQuery = "SELECT * FROM Customer WHERE NCCUstomerID = " & mID
                da = saveHelper.Execute_Command_Adapter(sQuery, SaveCon, SaveTran)
                da.Fill(ds)

                ' A new customer gets a blank row added to the table to carry the insert.
                If IsNew Then
                    rs = ds.Tables(0).NewRow
                    ds.Tables(0).Rows.Add(rs)
                End If

                ' When the customer is not new and its row no longer exists, nothing is written
                ' and Save still returns True.
                If ds.Tables(0).Rows.Count > 0 Then
                    'Following routine will update the children's full name when parent record's full name is changed.
                    UpdateChildrenNames(MODNAME, FullName, ID, SaveCon, SaveTran)
                    rs = ds.Tables(0).Rows(0)
                    rs.Item("ListID") = cDAL.Ztn(mQB.ID)
                    rs.Item("EditSequence") = cDAL.Ztn(mQB.EditSeq)
                    rs.Item("Name") = mName
                    ' A path that starts with a colon loses it before being stored, so :C becomes
                    ' C.
                    If InStr(1, mFullName, ":") = 1 Then
                        mFullName = Right(mFullName, Len(mFullName) - 1)
                    End If

                    rs.Item(FullNameString) = FullName
                    rs.Item("SubLevel") = Math.Abs(mSubLevel)
                    rs.Item("Proxy") = cDAL.Ztn(mProxyID)
                    rs.Item(CompanyNameString) = mCompanyName
                    rs.Item("FirstName") = FirstName
                    rs.Item("LastName") = LastName
                    rs.Item("MiddleName") = MiddleName
                    rs.Item("Salutation") = Salutation
                    rs.Item("Notes") = Notes
                    ' Type is written only for a positive customer type. Otherwise the column
                    ' keeps whatever the row held.
                    If Not CustomerType <= 0 Then rs.Item("Type") = CustomerType
                    rs.Item("PriceNameID") = cDAL.Ztn(PriceID)
                    rs.Item("CreditLimit") = cDAL.Ztn(mCreditLimit)
                    rs.Item("TotalBalance") = mTotalBalance
                    rs.Item("ShipMethodRef") = cDAL.Ztn(mShipMethodRef)
                    rs.Item("FOB") = cDAL.Ztn(mFOB)
                    rs.Item("TermsRef") = cDAL.Ztn(TermsRef)
                    rs.Item("SalesRepRef") = cDAL.Ztn(mSalesRepRef)
                    rs.Item("SalesTaxCodeRef") = cDAL.Ztn(SalesTaxCodeRef)
                    rs.Item("ItemSalesTaxRef") = cDAL.Ztn(mItemSalesTaxRef)
                    rs.Item(IsActiveString) = mIsActive
                    rs.Item("IsPrivate") = mIsPrivate
                    rs.Item("IsCreditHold") = mIsCreditHold
                    rs.Item("CreditCardNo") = cDAL.Ztn(EncryptString(mCreditCardNo))
                    rs.Item("ExpYear") = cDAL.Ztn(mExpYear)
                    rs.Item("ExpMonth") = cDAL.Ztn(mExpMonth)
                    rs.Item("PaymentMethod") = cDAL.Ztn(mPaymentMethod)
                    rs.Item("CreditCardAddress") = cDAL.Ztn(mCreditCardAddr)
                    rs.Item("CID") = cDAL.Ztn(EncryptString(mCID))
                    rs.Item("CreditCardName") = cDAL.Ztn(mCreditCardName)
                    rs.Item("CreditCardZip") = cDAL.Ztn(mCreditCardZip)
                    rs.Item("SalesTaxCertificate") = cDAL.Ztn(mSalesTaxCertificate)
                    rs.Item("AccountNumber") = cDAL.Ztn(mAccountNum)

                    rs.Item("Currency") = cDAL.Ztn(mCurrency)

                    If Not String.IsNullOrWhiteSpace(UserID) Then rs.Item("UserID") = UserID
                    ' TimeModified is stamped now. The next Validate compares the database value
                    ' against this stamp.
                    mDateLastModified = Now
                    rs.Item("TimeModified") = DateLastModified

                    ' TimeCreated is set only on the insert of a new customer.
                    If IsNew Then
                        mDateCreated = Now
                        rs.Item("TimeCreated") = DateCreated
                    End If

                    rs.Item("BillAddr1") = mBillAddr.Addr1
                    rs.Item("BillAddr2") = mBillAddr.Addr2
                    rs.Item("BillAddr3") = mBillAddr.Addr3
                    rs.Item("BillAddr4") = mBillAddr.Addr4
                    rs.Item("BillCity") = mBillAddr.City
                    rs.Item(BillStateString) = mBillAddr.State
                    rs.Item("BillZip") = mBillAddr.Zip
                    rs.Item("BillCountry") = mBillAddr.Country
                    rs.Item(ContactString) = mBillAddr.Contact
                    rs.Item("AltContact") = mBillAddr.AltContact
                    rs.Item(EmailString) = mBillAddr.Email
                    rs.Item("Fax") = mBillAddr.Fax
                    rs.Item(PhoneString) = mBillAddr.Phone
                    rs.Item("AltPhone") = mBillAddr.AltPhone

                    ' The default shipping address is copied into the Ship columns. With no
                    ' default, an empty Address supplies their values.
                    Dim objAddress As Address = ShippingAddresses.DefaultAddress()
                    If objAddress Is Nothing Then objAddress = New Address
                    rs.Item("ShipAddr1") = objAddress.Addr1
                    rs.Item("ShipAddr2") = objAddress.Addr2
                    rs.Item("ShipAddr3") = objAddress.Addr3
                    rs.Item("ShipAddr4") = objAddress.Addr4
                    rs.Item("ShipCity") = objAddress.City
                    rs.Item("ShipState") = objAddress.State
                    rs.Item("ShipZip") = objAddress.Zip
                    rs.Item("ShipCountry") = objAddress.Country

                    objFlds.SaveValues(ds, CustomFieldTable, Me)
                    'This event is called to get the primary key values on last saved record. When insert statement is performed.
                    AddHandler da.RowUpdated, AddressOf OnRowUpdated
                    ' The handler is attached before this first update, so an insert has its
                    ' identity written to NCCustomerID, which the next line reads back into mID.
                    saveHelper.Update_Adapter(da, ds.Tables(0))

                    mID = CType(rs.Item("NCCustomerID"), Integer)

                    ' A nonzero AlertID points that alert at this customer's key, inside the same
                    ' transaction.
                    If AlertID <> 0 Then
                        sQuery = "update tblAlerts set UniqueID = " & mID & ", QueryStringFields='" & mID & "' Where AlertID=" & AlertID
                        saveHelper.ExecNonQuery(sQuery, SaveCon, SaveTran)
                    End If

                    ' FIXED BUG 4694 - Delete deleted address from database
                    For Each objAddress In ShippingAddresses.DeletedItems()
                        ' Addresses removed from the collection are deleted inside the same
                        ' transaction.
                        saveHelper.ExecNonQuery("DELETE FROM tblAddresses WHERE AddCntr = " & objAddress.ID, SaveCon, SaveTran)
                    Next

                    ' A new customer saves every address. An existing one saves only the addresses
                    ' whose flag is set.
                    If ShippingAddresses.HasChanged Or IsNew Then
                        For iCtr As Integer = 1 To ShippingAddresses.Count
                            objAddress = ShippingAddresses(iCtr)
                            If objAddress.HasChanged Or IsNew Then
                                ' Arguments are positional: the fixed address fields first, then
                                ' one value for each custom field defined for the address table in
                                ' objFlds.Items order, then tax code, item tax and location. The
                                ' procedure's parameters must follow that order.
                                sQuery = "exec sp_Save_CustomerAddress " & ID & "," & objAddress.SeqNum & "," & Math.Abs(CInt(objAddress.IsActive)) & "," & Math.Abs(CInt(objAddress.IsDefault)) & "," & FixValue(objAddress.Title, "String", 0) & "," & FixValue(objAddress.Addr1, "String", 0) & "," & FixValue(objAddress.Addr2, "String", 0) & "," & FixValue(objAddress.Addr3, "String", 0) & "," & FixValue(objAddress.Addr4, "String", 0) & "," & FixValue(objAddress.City, "String", 0) & "," & FixValue(objAddress.State, "String", 0) & "," & FixValue(objAddress.Zip, "String", 0) & "," & FixValue(objAddress.Country, "String", 0) & "," & FixValue(objAddress.Contact, "String", 0) & "," & FixValue(objAddress.AltContact, "String", 0) & "," & FixValue(objAddress.Email, "String", 0) & "," & FixValue(objAddress.Fax, "String", 0) & "," & FixValue(objAddress.Phone, "String", 0) & "," & FixValue(objAddress.AltPhone, "String", 0) & "," & objAddress.ZipID
                                For Each fld As CustomField In objFlds.Items
                                    If fld.TableName = objAddress.CustomFieldTable Then sQuery = sQuery & "," & FixField(objAddress(fld.name), fld.DataType)
                                Next
                                sQuery = sQuery & "," & mZTN(objAddress.SalesTaxCodeRef, True) & "," & mZTN(objAddress.ItemSalesTaxRef, True) & "," & mZTN(objAddress.LocationID, True)
                                CurDS = saveHelper.GetDataSet(sQuery, SaveCon, SaveTran)
                                ' The procedure returns the address key in an Ident column, and
                                ' that key is stored back on the address.
                                objAddress.ID = CType(CurDS.Tables(0).Rows(0).Item("Ident"), Integer)
                            End If
                        Next
                    End If

                    ' A second update pushes any row changes made after the first one.
                    saveHelper.Update_Adapter(da, ds.Tables(0))
                    ' Customers without a proxy are queued through SyncQ_Add with code 120, inside
                    ' the transaction.
                    If Proxy = 0 Then SyncQ_Add(120, ID, "", "", SaveCon, SaveTran)

                    ' Runs only after a permitted IsCreditHold change. Placing a hold flags this
                    ' customer's orders of tran type 7 that still have an uncleared item. Lifting
                    ' it clears the flag on all of this customer's orders of that type.
                    If bOnHoldChanged Then
                        'check to see if orders need to me put on hold.
                        If mIsCreditHold Then
                            saveHelper.ExecNonQuery("update tblsalesorder set soiscredithold =" & CInt(mIsCreditHold).ToString & " where (select top 1 soiiscleared from tblSalesOrderItem where soiiscleared=0 and soisoid=tblsalesorder.soid and SOISOTranTypeID=tblsalesorder.SOTranTypeID) is not null and tblsalesorder.SOTranTypeID = 7 and socustomerid=" & ID, SaveCon, SaveTran)
                        Else
                            'check to see if orders need to have the hold removed.
                            saveHelper.ExecNonQuery("update tblsalesorder set soiscredithold =0  where tblsalesorder.SOTranTypeID = 7 and socustomerid=" & ID, SaveCon, SaveTran)
                        End If
                    End If
                    If tranStarted Then
                        SaveTran.Commit()
                        tranStarted = False
                    End If
                    ' The new and dirty flags are reset only after the commit, so a failed save
                    ' leaves the object still marked as changed.
                    mIsNew = False
                    ResetHasChanged(False)
                End If
            End If
            saved = True

        Catch ex As Exception
            If tranStarted Then
                ' Rollback runs only if the transaction was started and not yet committed.
                SaveTran.Rollback()
                tranStarted = False
            End If
            Throw ex
        Finally
            ds = Nothing
            rs = Nothing
            saveHelper.CloseConnection()
        End Try
        Return saved

    End Function

    ''' <summary>
    ''' Shared per thread so the Shared OnRowUpdated handler can reach the connection and transaction of the
    ''' save in progress.
    ''' </summary>
    <ThreadStatic()> Private Shared saveCon As SqlConnection
    <ThreadStatic()> Private Shared saveTran As SqlTransaction
    ''' <summary>
    ''' Handles the adapter's RowUpdated event for Save's inserts, reading the new identity so Save
    ''' can learn the customer's key.
    ''' </summary>
    Private Shared Sub OnRowUpdated(ByVal sender As Object, ByVal args As SqlRowUpdatedEventArgs)
        Dim newID As Integer = 0
        ' Only inserts need a key. Updates keep the key they already have.
        If args.StatementType = StatementType.Insert Then
            Dim sh As SQLHelper = Nothing
            Try
                Dim CurDS As DataSet
                ' When both the save connection and transaction are set, @@IDENTITY is read on the
                ' session that did the insert. Otherwise a new helper with its own connection runs
                ' the query.
                If IsNothing(saveCon) Or IsNothing(saveTran) Then
                    sh = New SQLHelper()
                    CurDS = sh.GetDataSet("SELECT @@IDENTITY")
                Else
                    sh = New SQLHelper(False)
                    CurDS = sh.GetDataSet("SELECT @@IDENTITY", saveCon, saveTran)
                End If

                ' If no identity value comes back, NCCustomerID is set to 0.
                If Not CurDS Is Nothing AndAlso CurDS.Tables.Count > 0 AndAlso _
                CurDS.Tables(0).Rows.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(CurDS.Tables(0).Rows(0).Item(0).ToString) Then
                    newID = CurDS.Tables(0).Rows(0).Item(0).ToString
                End If

                args.Row("NCCustomerID") = newID
            Catch ex As Exception
                Throw ex
            Finally
                ' Closes the helper only when it opened its own connection, so the shared save
                ' connection stays open for the rest of Save.
                If IsNothing(saveCon) Then
                    sh.CloseConnection()
                End If
            End Try
        End If
    End Sub

    Friend Function Validate() As Boolean
        ' Folds the address and card flags into mHasChanged.
        mHasChanged = HasChanged                        ' just in case object was passed byref  and caller didnt sprcify True to Mark has changed
        Dim sh As SQLHelper
        Dim sProc As String
        If mName = "" Then
            sProc = "Customer:Validate_" & MODNAME
            RaiseError(545, sProc, "Customer cannot be blank.")
        End If
        ' The path must be free, or already belong to this customer's key.
        If Not CustomerNameIsUnique(FullName) Then
            sProc = "Customer:Validate"
            RaiseError(530, sProc, "The customer's full name must be unique.")
        End If

        sh = New SQLHelper()
        Dim sQuery As String = "SELECT TimeModified From Customer Where NCCustomerID = " & mID
        Dim ds As DataSet = sh.GetDataSet(sQuery)
        If ds.Tables(0).Rows.Count > 0 Then
            ' Aborts when the stored TimeModified is at least one minute newer than this copy's. A
            ' stored 10:05:30 against 10:04:00 is 1.5 minutes and raises. A stored 10:04:40 is
            ' under a minute and passes.
            If ds.Tables(0).Rows(0).Item("TimeModified") > DateLastModified Then
                Dim ts As TimeSpan = DateTime.Parse(ds.Tables(0).Rows(0).Item("TimeModified")) - DateLastModified
                If ts.TotalMinutes >= 1 Then
                    sProc = "Customer:Validate_" & MODNAME
                    RaiseError(546, sProc, "The validate record has been updated at the same time by another user. This save has aborted.")
                End If
            End If
        End If

        sh.CloseConnection()
        ' Problems are reported through RaiseError, so whenever this method returns, it returns
        ' True.
        Return True
    End Function

    ''' <summary>
    ''' Sets the local, QB and card flags and both address flags to one value. The callers in this
    ''' class pass False after initializing, loading and committing.
    ''' </summary>
    Friend Sub ResetHasChanged(ByRef bValue As Boolean)
        mBillAddr.HasChanged = bValue
        mShipAddresses.HasChanged = bValue
        mHasChanged = bValue
        mQBHasChanged = bValue
        mQBCCInfoHasChanged = bValue

    End Sub

    ''' <summary>
    ''' Clear followed by Initialize turns this instance into a fresh unsaved customer with one
    ''' default ship address, then returns the same object.
    ''' </summary>
    Public Function AddNew() As Customer
        Clear()
        Initialize()
        Return Me
    End Function

    Public Function HasChildren(Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Tran As SqlTransaction = Nothing) As Boolean
        Dim sh As SQLHelper

        If Conn Is Nothing Then
            sh = New SQLHelper(True)
        Else
            sh = New SQLHelper(False)
        End If

        ' Finds direct children by removing each row's own Name from its FullName. For this
        ' customer A:B, child A:B:C with Name C leaves A:B:, which matches. Grandchild A:B:C:D
        ' leaves A:B:C:, which does not.
        Dim sQuery As String = "Select NCCustomerID From Customer WHERE (REPLACE(FullName,Name,'') = @ParentName) "
        Dim ds As DataSet = sh.GetDataSet(sQuery, Conn, Tran, New SqlParameter() {New SqlParameter("@ParentName", FullName & ":")})
        HasChildren = DsTableHasRows(ds, 0)
        ' Closes the connection only when this method opened it. A caller-supplied connection and
        ' transaction are left for the caller.
        If Conn Is Nothing Then sh.CloseConnection()
        ds = Nothing
    End Function

    ''' <summary>
    ''' A path counts as unique when no row has it, or the first row found is this customer. An
    ''' unsaved customer (ID 0) matching any stored row is not unique, and Nothing is searched as an
    ''' empty string.
    ''' </summary>
    Private Function CustomerNameIsUnique(ByRef FName As String) As Boolean
        Dim sQuery As String = "SELECT NCCustomerID From Customer Where FullName = @FullName"
        Dim sh = New SQLHelper
        Try

            Dim ds As DataSet = sh.GetDataSet(sQuery, Nothing, Nothing, New SqlParameter() {New SqlParameter("@FullName", If(FName, ""))})
            If ds.Tables(0).Rows.Count > 0 Then
                If ID = ds.Tables(0).Rows(0)("NCCustomerID") Then
                    CustomerNameIsUnique = True
                Else
                    CustomerNameIsUnique = False
                End If
            Else
                CustomerNameIsUnique = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            sh.CloseConnection()
        End Try
    End Function

    Public ReadOnly Property OpenCredit As Double
        Get
            ' Runs all three credit queries on every read.
            Return CType(CheckCreditLimit().CreditAvailable, Double)
        End Get
    End Property

    Public Function CheckCreditLimit(Optional ApproveOrder As Boolean = False) As NCDataTypes.CreditCheckResults
        Dim results As New NCDataTypes.CreditCheckResults
        Dim sh = New SQLHelper
        Dim rs As SqlDataReader

        Try
            ' A customer without a key cannot be checked.
            If ID = 0 Then Throw New Exception(GetErrorTextFromResource(545) & " - Customer:CheckCreditLimit")
            Dim sQuery As String = " SELECT ListID, FullName, CreditLimit, TimeModified, TotalBalance FROM CUstomer WHERE NCCustomerID = " & ID
            rs = sh.ExecReader(sQuery)
            Do While rs.Read()
                ' Reads the stored limit, modified time and balance. An empty credit limit counts
                ' as 0.
                results.CreditLimit = IIf(rs(2).ToString = "", 0.0, rs(2).ToString)
                results.LastModDate = CDate(rs(3).ToString)
                results.ARBalance = CType(rs(4).ToString, Decimal)
            Loop
            rs.Close()
            sh.CloseConnection()

            ' Open orders are the remaining quantity (ordered minus shipped) times price, summed
            ' over uncleared lines of this customer's tran type 7 orders.
            sQuery = " SELECT Sum(([SOILQuantity]-[SOILShipped])*[SOIPrice]) AS OpenAmount FROM (tblSalesOrderItemLoc       INNER JOIN tblSalesOrderItem ON                   (tblSalesOrderItemLoc.SOILSOIDisplayOrder = tblSalesOrderItem.SOIDisplayOrder) AND                  (tblSalesOrderItemLoc.SOILSOIItemID = tblSalesOrderItem.SOIItemID) AND                  (tblSalesOrderItemLoc.SOILSOTranTypeID = tblSalesOrderItem.SOISOTranTypeID) AND                  (tblSalesOrderItemLoc.SOILSOID = tblSalesOrderItem.SOISOID))       INNER JOIN tblSalesOrder ON (tblSalesOrderItem.SOISOTranTypeID = tblSalesOrder.SOTranTypeID) AND                  (tblSalesOrderItem.SOISOID = tblSalesOrder.SOID) AND tblSalesOrderItem.SOIIsCleared= 0  WHERE tblSalesOrder.SOTranTypeID = " & 7 & " GROUP BY tblSalesOrder.SOCustomerID HAVING tblSalesOrder.SOCustomerID=" & ID
            rs = sh.ExecReader(sQuery)
            Do While rs.Read
                results.OpenOrders = CDec(rs(0).ToString)
            Loop
            rs.Close()
            sh.CloseConnection()


            ' Shipped but not invoiced is quantity times price, summed over shipping documents
            ' that have no target transaction.
            sQuery = " SELECT Sum([SDIQuantity]*[SDIPrice]) AS SDNotInvoiced  FROM tblShipDoc INNER JOIN tblShipDocItem ON (tblShipDoc.SDTranType = tblShipDocItem.SDISDTranTypeID) AND (tblShipDoc.SDID = tblShipDocItem.SDISDID)  WHERE tblShipDoc.SDTargetTranID Is Null  GROUP BY tblShipDoc.SDCustomerID HAVING tblShipDoc.SDCustomerID=" & ID
            rs = sh.ExecReader(sQuery)
            Do While rs.Read
                results.SDNotInvoiced = CType(rs(0).ToString, Decimal)
            Loop
            ' For example, a limit of 5000, AR 1200, open orders 800 and uninvoiced shipments 300
            ' leave 2700. A query with no rows leaves its part as the new CreditCheckResults held
            ' it.
            results.CreditAvailable = results.CreditLimit - results.ARBalance - results.OpenOrders - results.SDNotInvoiced
            CheckCreditLimit = results
            rs.Close()
            sh.CloseConnection()
            Return CheckCreditLimit

        Catch ex As Exception
            CheckCreditLimit = New NCDataTypes.CreditCheckResults()
            Throw ex
        Finally
            rs = Nothing
            sh.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the shipping collection with a new one holding only the address with the given
    ''' sequence number. Any other addresses are dropped from this object.
    ''' </summary>
    Public Function LoadCustomerAddress(ByVal AddSeqNo As Long) As Address
        Dim objAddr As Address = Nothing
        Dim sh As SQLHelper
        Dim result As DataSet
        Dim iCtr As Integer = 0
        mShipAddresses = Nothing
        mShipAddresses = New Addresses
        mShipAddresses.Parent = Me
        sh = New SQLHelper
        Dim sQuery As String
        sQuery = "exec sp_LoadCustomerAdddress " & ID & "," & AddSeqNo
        result = sh.GetDataSet(sQuery)
        With result.Tables(0)
            Try
                ' No matching row throws. The exception is rethrown after the connection is
                ' closed.
                If .Rows.Count = 0 Then
                    Throw New Exception("Customer:LoadCustomerAddress -  Shipping addresses cannot be found.")
                End If
                mShipAddresses.Parent = Me
                For Each row As DataRow In .Rows        ' just in case db is wrong and there is more than one record
                    With row
                        objAddr = Me.mShipAddresses.Add(.Item("AddSeqNo"))
                        objAddr.ID = .Item("addcntr")
                        objAddr.SourceID = .Item("AddSourceID")
                        objAddr.IsActive = .Item("AddIsActive")
                        objAddr.IsDefault = .Item("AddDefault")
                        objAddr.AddrRefTable = NCDataTypes.NC_AddressType.NC_AddType_Customer
                        objAddr.AddrType = NCDataTypes.NC_AddressType.NC_AddType_ShipTo
                        objAddr.Title = Nlz(.Item("AddTitle"), "")
                        objAddr.Addr1 = Nlz(.Item("AddAddr1"), "")
                        objAddr.Addr2 = Nlz(.Item("AddAddr2"), "")
                        objAddr.Addr3 = Nlz(.Item("AddAddr3"), "")
                        objAddr.Addr4 = Nlz(.Item("AddAddr4"), "")
                        objAddr.City = Nlz(.Item("AddCity"), "")
                        objAddr.State = Nlz(.Item("AddState"), "")
                        objAddr.Zip = Nlz(.Item("AddZip"), "")
                        objAddr.Country = Nlz(.Item("AddCountry"), "")
                        objAddr.Contact = Nlz(.Item("AddContact"), "")
                        objAddr.AltContact = Nlz(.Item("AddAltContact"), "")
                        objAddr.Email = Nlz(.Item("AddEmail"), "")
                        objAddr.Fax = Nlz(.Item("AddFax"), "")
                        objAddr.Phone = Nlz(.Item("AddPhone"), "")
                        objAddr.AltPhone = Nlz(.Item("AddAltPhone"), "")
                        objAddr.ZipID = Nlz(.Item("AddZipID"), 0)
                        objAddr.SalesTaxCodeRef = CType(Nlz(.Item("AddSalesTaxCodeRef"), 0), Long)
                        objAddr.ItemSalesTaxRef = CType(Nlz(.Item("AddItemSalesTaxRef"), 0), Long)
                        objFlds.LoadValues(result, objAddr.CustomFieldTable, objAddr)
                        ' A nonzero tax code on the address also replaces the customer's own tax
                        ' code object.
                        If Not objAddr.SalesTaxCodeRef = 0 Then SalesTaxCodeObject = objAddr.SalesTaxCodeObject
                    End With
                    ' Only the first row is used.
                    Exit For
                Next
                Return objAddr
            Catch ex As Exception
                Throw ex
            Finally
                sh.CloseConnection()
            End Try
        End With
    End Function
End Class
