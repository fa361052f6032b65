Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Reflection
Imports log4net
Imports PriteNex.NCDataTypes

<Serializable(), ProgId("ShipDoc_NET.ShipDoc")> Public Class ShipDoc

    Private Const MODNAME As String = "ShipDoc"

    Public objPrefs As CompanyPreference

    Public objFlds As CustomFields


    ''' <summary>
    ''' Session ticket passed to every helper object created here; the constructor refuses a ticket
    ''' that App.Sessions does not hold, and UpdateHeaderInfo and ReloadAvailable look the session
    ''' up again through it.
    ''' </summary>
    Public TicketField As String
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' Defaults to Now in Class_Initialize and Clear. When the SDDatedWhenShipped preference is on,
    ''' marking the document shipped moves it to the current time.
    ''' </summary>
    Private mShipDate As DateTime
    ''' <summary>
    ''' Sequence number of one of the customer's shipping addresses. Save uses it to copy that
    ''' address into the SDShip columns, and Validate rejects 0.
    ''' </summary>
    Private mShipTo As Integer
    Private mSalesRep As Integer

    Private mClass As Integer
    Private mTerms As Term

    Private mCustomerPO As String
    Private mCustomer As Customer

    Private mFromSO As Boolean


    Private mDateLastModified As Date
    Private mQB As QBRef
    Private mMemo As String
    Private mPreparedBy As String
    Private mLocation As Integer
    Private mFOB As String
    ''' <summary>
    ''' Document number. Together with mTranType it keys the header row in tblShipDoc and the line
    ''' rows in tblShipDocItem.
    ''' </summary>
    Private mDocNo As Integer
    ''' <summary>
    ''' Only Shipping or CustReturn is accepted by the TranType setter, which also derives mFactor
    ''' from it.
    ''' </summary>
    Private mTranType As NC_TranType

    ''' <summary>
    ''' Line collection; the LineItems getter sets its Parent to this document on every read.
    ''' </summary>
    Private mItems As FillLineItems
    ''' <summary>
    ''' Setters test this flag to tell user edits from Load's own assignments. Clear sets it False,
    ''' and it becomes True only at the end of Load or AddNew.
    ''' </summary>
    Private mIsLoaded As Boolean
    Private mHasChanged As Boolean
    ''' <summary>
    ''' Cached result of ReadOnly_Renamed. Setters pass this field, so it is only as current as the
    ''' last read of that property.
    ''' </summary>
    Private mReadOnly As Boolean
    Private mDiscount As Discount
    Private mShipMethod As ShipMethod
    ''' <summary>
    ''' Cached shipping charge. The ShipAmount getter recomputes it only while the ship method's
    ''' HasChanges flag is set.
    ''' </summary>
    Private mShipAmount As Double

    Private mItemDiscountID As Integer
    Private mDiscountRate As Double
    ''' <summary>
    ''' Discount in money. Depending on mDiscountIsByAmount, either this or mDiscountRate is the
    ''' fixed value and Amount derives the other from the line total.
    ''' </summary>
    Private mDiscountAmount As Double
    Private mSDASNSent As Boolean
    Private mIsEDIOrder As Boolean
    Private mShipDocRef As String
    Private mShipUOM As Integer
    Private mPackages As Integer
    Private mWeight As Double
    Private mIsShipped As Boolean
#Region " Fields from BuildContainer.. "
    Public OrderDate As System.DateTime


    ''' <summary>
    ''' Kept as 0 or 1: the NCOnly setter stores Math.Abs of the value, and Load takes Abs of
    ''' SDSyncQB.
    ''' </summary>
    Private m_NCOnly As Short
#End Region
    ''' <summary>
    ''' Currency of the document. Clear creates it with rate 1, the Customer setter and Load reload
    ''' it for the customer, and every money column is converted with its ExchangeRate on save and
    ''' load.
    ''' </summary>
    Private mFX As aoCurrency
    ''' <summary>
    ''' Custom field values for the header, handed to objFlds.GetValue and SetValue. Load and AddNew
    ''' create it.
    ''' </summary>
    Private colCF As Collection

    Private mRecInfo As RecordInfo
    ''' <summary>
    ''' Whether the current location has bins, refreshed by the Location setter through LocHasBins.
    ''' </summary>
    Private mHasBins As Boolean
    Private mProcessPaymentOnSave As Boolean
    Private mReceivePaymentInQBOnSave As Boolean
    Private mItemSalesTax As ItemSalesTax
    Private mFedTaxableAmount As Double
    Private mFedTaxAmount As Double
    Private mStateTaxableAmount As Double
    Private mStateTaxAmount As Double
    Private mShipIsTaxable As Boolean
    Private mDiscountIsTaxable As Boolean
    ''' <summary>
    ''' True when the user typed a discount amount, so Amount recomputes the rate from the line
    ''' total. False when a rate was set, so Amount recomputes the amount instead.
    ''' </summary>
    Private mDiscountIsByAmount As Boolean
    Private mPayment As Payment
    Private mVerifyNCID As Boolean
    ''' <summary>
    ''' True after Clear or AddNew, and also when TranType switches from Shipping to CustReturn.
    ''' Save uses it to allocate a number and insert a header row, then sets it False.
    ''' </summary>
    Private mIsNew As Boolean
    ''' <summary>
    ''' Sign for quantities: +1 for shipping and -1 for customer returns. Save multiplies line
    ''' quantities by it and Load multiplies stored quantities by it again, so a return's positive
    ''' display quantity is stored negative.
    ''' </summary>
    Private mFactor As Short
    ''' <summary>
    ''' Navigation helper kept in step with the type and document number. Save asks it for the
    ''' stored last-modified time before overwriting an existing document.
    ''' </summary>
    Private Nav As New Scroll
    ''' <summary>
    ''' Set by Save from its QuantitiesAlreadyVerified argument; Validate runs VerifyQuantity only
    ''' when this or ForceValidateQty is True.
    ''' </summary>
    Private mVerifyQty As Boolean

    Private objUser As User
    ''' <summary>
    ''' Makes HasChanged report True and forces a strict quantity check in Validate. Validate, Save
    ''' and Clear reset it to False.
    ''' </summary>
    Public ForceValidateQty As Boolean
    ''' <summary>
    ''' When True, Validate accepts a document whose lines carry no quantity. Clear resets it.
    ''' </summary>
    Private mIgnoreZeroQuantity As Boolean
    ''' <summary>
    ''' Lets callers stop ReloadAvailable from querying availability.
    ''' </summary>
    Public SuppressAvailable As Boolean

    Public WriteOnly Property IgnoreZeroQuantity() As Boolean
        Set(ByVal value As Boolean)
            mIgnoreZeroQuantity = value
        End Set
    End Property
    ''' <summary>
    ''' The getter also reports True once the payment carries a PaymentTranID, so a processed card
    ''' payment keeps counting as one to process on save.
    ''' </summary>
    Public Property ProcessPaymentOnSave() As Boolean
        Get
            If Payment.PaymentTranID <> "" Then
                Return True
            End If

            Return mProcessPaymentOnSave

        End Get
        Set(ByVal value As Boolean)
            If value = mProcessPaymentOnSave Then Exit Property
            ' Turning the flag on or off is refused with error 593 unless the QBMSConnectionTicket
            ' preference holds a value.
            If objPrefs("QBMSConnectionTicket", "") = "" Then
                RaiseError(593, "ShipDoc:ProcessPaymentOnSave_Let", "")
            Else
                mProcessPaymentOnSave = ChangeVal(IsLoaded, mProcessPaymentOnSave, value, mHasChanged, False, "")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Validate and the flag check read the mReceivePaymentInQBOnSave field directly; this getter
    ''' reports False.
    ''' </summary>
    Public Property ReceivePaymentInQBOnSave() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = mReceivePaymentInQBOnSave Then Exit Property
            mReceivePaymentInQBOnSave = ChangeVal(IsLoaded, mReceivePaymentInQBOnSave, value, mHasChanged, False, "")
        End Set

    End Property
    Public ReadOnly Property InQB() As Boolean
        Get

            Return Not String.IsNullOrWhiteSpace(mQB.ID)
        End Get
    End Property
    Public Property NCOnly() As Short
        Get
            Return m_NCOnly
        End Get
        Set(ByVal Value As Short)
            ' Compares truthiness rather than values, so setting 1 when -1 is stored, or -1 when 1
            ' is stored, changes nothing.
            If Value <> 0 = (m_NCOnly <> 0) Then Exit Property

            ' Three guards: a document already recorded in QuickBooks cannot become NC-only; the
            ' NCOnly preference Disable forbids turning it on; and Force forbids turning it off.
            ' Anything else is stored as 0 or 1.
            If mQB.ID <> "" And Value <> 0 Then

                RaiseError(549, "ShipDoc:NCOnly", "This transaction is already recorded in QuickBooks.")
            ElseIf objPrefs("NCOnly", EnableFeature.Enable) = EnableFeature.Disable And Value <> 0 Then
                RaiseError(549, "ShipDoc:NCOnly", "The current company preference does not allow 'NC Only' transactions to be created.")
            ElseIf objPrefs("NCOnly", EnableFeature.Enable) = EnableFeature.Force And Not (Value <> 0) Then
                RaiseError(549, "ShipDoc:NCOnly", "The current company preference does not allow non 'NC Only' transactions to be created.")
            Else
                ' ReadOnly_Renamed is read here rather than the cached mReadOnly, so the read-only
                ' state is recomputed before this change.
                m_NCOnly = ChangeVal(mIsLoaded, m_NCOnly, Math.Abs(Value), mHasChanged, ReadOnly_Renamed, "NCOnly_Let")
            End If

        End Set
    End Property
    Public ReadOnly Property RecordInfo() As RecordInfo
        Get
            Return mRecInfo
        End Get
    End Property
    Public Property FX() As aoCurrency
        Get
            Return mFX
        End Get
        Set(ByVal Value As aoCurrency)
            mFX = Value
        End Set
    End Property
    Public ReadOnly Property ItemSalesTaxRate() As Double
        Get
            ' Each tax getter and setter checks the QBVer preference because mItemSalesTax exists
            ' only when it is "US"; Class_Initialize creates it only for that version.
            If objPrefs("QBVer", "US") <> "US" Then RaiseError(549, "ShipDoc:ItemSalesTaxRate_Get", "Non-US versions of QuickBooks do not have Item Sales Taxes.")
            Return mItemSalesTax.TaxRate
        End Get
    End Property
    Public Property ItemSalesTax() As Integer
        Get
            If objPrefs("QBVer", "US") <> "US" Then _
                RaiseError(549, "ShipDoc:ItemSalesTaxRate_Get", "Non-US versions of QuickBooks do not have Item Sales Taxes.")
            Return mItemSalesTax.ID

        End Get
        Set(ByVal Value As Integer)

            If objPrefs("QBVer", "US") <> "US" Then _
                RaiseError(549, "ShipDoc:ItemSalesTaxRate_Get", "Non-US versions of QuickBooks do not have Item Sales Taxes.") : Exit Property

            ' A user may change the tax item only when the CanEditDefault user setting allows it.
            ' A missing setting counts as allowed through Nlz's default of True.
            If Value <> mItemSalesTax.ID And
                Not Nlz(objUser("CanEditDefault"), True) Then
                RaiseError(583, "ShipDoc:ItemSalesTax_Let", "")
            Else
                mItemSalesTax.ID = ChangeVal(mIsLoaded, mItemSalesTax.ID, Value, mHasChanged, mReadOnly, MODNAME)
            End If

        End Set
    End Property
    Public ReadOnly Property TaxRate() As Double
        Get
            If objPrefs("QBVer", "US") <> "US" Then RaiseError(549, "ShipDoc:ItemSalesTaxRate_Get", "Non-US versions of QuickBooks do not have Item Sales Taxes.")
            Return mItemSalesTax.TaxRate

        End Get
    End Property
    Public Property Payment() As Payment
        Get
            Return mPayment
        End Get
        Set(ByVal Value As Payment)
            mPayment = Value
        End Set
    End Property
    Public Property DiscountRate() As Double
        Get
            Return mDiscountRate
        End Get
        Set(ByVal Value As Double)
            ' Before loading finishes the rate is stored as given, so Load and ReturnShipDoc can
            ' restore it without validation. After loading it must lie between 0 and 1 and needs a
            ' discount code; the amount then follows, e.g. Amount 250 at rate 0.2 gives 50.
            If mIsLoaded Then

                If mDiscount.ID = 0 Then
                    RaiseError(526, "ShipDoc:DiscountRate_Let", "Please select a discount code first.")
                ElseIf Value < 0 Then
                    RaiseError(531, "ShipDoc:DiscountRate_Let", "")
                ElseIf Value > 1 Then
                    RaiseError(531, "ShipDoc:DiscountRate_Let", "The discount rate would make the total negative.")
                Else
                    mHasChanged = True
                    mDiscountRate = Value
                    mDiscountAmount = Amount * Value
                    mDiscountIsByAmount = False
                End If
            Else
                mDiscountRate = Value
            End If

        End Set
    End Property
    Public ReadOnly Property Discount() As Discount
        Get

            Return mDiscount
        End Get
    End Property
    Public Property DiscountID() As Integer
        Get
            Return mDiscount.ID
        End Get
        Set(ByVal Value As Integer)
            ' Every assignment marks the document changed, even one that repeats the current ID.
            ' Load clears the flag afterwards with ResetHasChanged.
            mHasChanged = True
            ' A new discount while loaded takes the discount's own rate and taxability, switches
            ' to rate mode and recomputes the amount. The customer's tax code can then override
            ' taxability through SetTaxCode.
            If Value <> mDiscount.ID And mIsLoaded Then
                mDiscount.ID = Value
                mDiscountRate = mDiscount.Rate
                mDiscountAmount = Amount * mDiscountRate
                mDiscountIsByAmount = False
                mDiscountIsTaxable = mDiscount.IsTaxable
                mDiscount.HasChanges = True
                mHasChanged = True
                If mDiscount.ID <> 0 Then
                    mDiscountIsTaxable = SetTaxCode(mDiscount.SalesTaxCodeObject, CustomerObject, mDiscountIsTaxable, objPrefs)
                End If
            Else
                mDiscount.ID = Value
            End If
        End Set
    End Property
    Public Property DiscountAmount() As Double
        Get
            ' The stored amount is returned rounded to the company's amount format, so the
            ' setter's comparison works on the rounded figure.
            Return Format(mDiscountAmount, objPrefs.DECIMAL_Amt)

        End Get
        Set(ByVal Value As Double)
            ' An amount while loaded must lie between 0 and Amount and needs a discount code.
            If mIsLoaded And (DiscountAmount <> Value) Then
                If mDiscount.ID = 0 Then
                    RaiseError(526, "ShipDoc:DiscountAmount_Let", "Please select a discount code first.")
                ElseIf Value < 0 Then
                    RaiseError(531, "ShipDoc:DiscountAmount_Let", "")
                ElseIf Value > Amount Then
                    RaiseError(531, "ShipDoc:DiscountAmount_Let", "The discount would make the total negative.")
                Else
                    mHasChanged = True
                    mDiscountAmount = Value
                    ' Amount(False) skips Amount's discount recalculation, which would otherwise
                    ' overwrite the amount just stored with one derived from the old rate. With a
                    ' total of 200 and an amount of 30 the rate becomes 0.15. A zero total leaves
                    ' the rate as it was.
                    Dim TempAmt As Double = Amount(False)
                    If TempAmt <> 0 Then mDiscountRate = mDiscountAmount / TempAmt
                    mDiscountIsByAmount = True
                End If
            End If
        End Set
    End Property

    Public Property VerifyQty() As Boolean
        Get
            Return mVerifyQty
        End Get
        Set(ByVal Value As Boolean)
            mVerifyQty = Value
        End Set
    End Property
    Public ReadOnly Property LineItems() As FillLineItems
        Get


            ' Parent is reassigned on each read so the collection refers back to this instance
            ' before callers use it.
            mItems.Parent = Me
            Return mItems
        End Get
    End Property
    Public Property TranType() As NC_TranType

        Get

            Return mTranType
        End Get
        Set(ByVal Value As NC_TranType)

            Select Case Value
                Case NC_TranType.NC_TranType_CustReturn, NC_TranType.NC_TranType_Shipping
                    ' Turning a shipping document into a customer return marks it new and changed,
                    ' so the next Save allocates a return number and inserts a row rather than
                    ' updating the shipment.
                    If mTranType = NC_TranType.NC_TranType_Shipping And Value = NC_TranType.NC_TranType_CustReturn Then
                        mHasChanged = True
                        mIsNew = True
                    End If
                    mTranType = Value
                    ' The navigator and the payment follow the type, so their lookups and payment
                    ' transaction type match the document.
                    Nav.TranType = Value
                    mPayment.TranType = Value
                    If Value = NC_TranType.NC_TranType_Shipping Then
                        mFactor = 1
                    Else
                        mFactor = -1
                    End If



                Case Else
                    RaiseError(521, "ShipDoc:TranType", "")
            End Select
        End Set
    End Property
    Public Property ShipDate() As Date
        Get

            Return mShipDate
        End Get
        Set(ByVal Value As Date)

            mShipDate = ChangeVal(mIsLoaded, mShipDate, Value, mHasChanged, mReadOnly, "ShipDate_Let")
        End Set
    End Property
    Public Property ShipTo() As Integer

        Get

            Return mShipTo
        End Get
        Set(ByVal Value As Integer)

            Dim doCalc As Boolean
            ' Tax codes are recalculated on every assignment, including one that repeats the
            ' current ship-to; doCalc is only set.
            If mShipTo <> Value Then doCalc = True
            mShipTo = ChangeVal(mIsLoaded, mShipTo, Value, mHasChanged, mReadOnly, "ShipTo_Let")

            ' The address's tax item becomes the document's on US versions. Every line, the
            ' shipping charge and the discount then get their tax codes again from their item
            ' defaults, adjusted for the customer by SetTaxCode.
            Dim oAddr As Address = mCustomer.LoadCustomerAddress(Value)
            If objPrefs("QBVer", "US") = "US" Then Me.ItemSalesTax = oAddr.ItemSalesTaxRef
            UpdateItemTaxes()
            LineItems.HasChanged = True
            mShipIsTaxable = False
            mDiscountIsTaxable = False
            ' Shipping is taxable only if a ship method linked to an item is set; otherwise it
            ' stays non-taxable after the reset above.
            If mShipMethod.ID <> 0 And mShipMethod.ItemID <> 0 Then
                mShipMethod.SalesTaxCodeObject.ID = GetItemTaxCode(mShipMethod.ItemID)
                mShipIsTaxable = mShipMethod.SalesTaxCodeObject.IsTaxable
                mShipIsTaxable = SetTaxCode(mShipMethod.SalesTaxCodeObject, Me.CustomerObject, mShipIsTaxable, objPrefs)
            End If

            If mDiscount.ID <> 0 Then
                mDiscount.SalesTaxCodeObject.ID = GetItemDiscountTaxCode(mDiscount.ID)
                mDiscountIsTaxable = mDiscount.SalesTaxCodeObject.IsTaxable
                mDiscountIsTaxable = SetTaxCode(mDiscount.SalesTaxCodeObject, Me.CustomerObject, mDiscountIsTaxable, objPrefs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Does nothing while the EnableSalesTax preference is off. Otherwise each line's code is
    ''' cleared and reloaded from its item's default, and its taxable flag is recomputed for the
    ''' customer.
    ''' </summary>
    Private Sub UpdateItemTaxes()
        If objPrefs.GetBooleanValue("EnableSalesTax", True) Then
            For Each oLine As FillLineItem In LineItems
                oLine.SalesTaxCodeObject.ID = 0
                oLine.SalesTaxCodeObject.ID = GetItemTaxCode(oLine.ItemID)
                oLine.IsTaxable = oLine.SalesTaxCodeObject.IsTaxable
                oLine.IsTaxable = SetTaxCode(oLine.SalesTaxCodeObject, Me.CustomerObject, oLine.IsTaxable, objPrefs)
            Next
        End If
    End Sub

    Public Property SalesRep() As Integer
        Get

            Return mSalesRep
        End Get
        Set(ByVal Value As Integer)
            mSalesRep = ChangeVal(mIsLoaded, mSalesRep, Value, mHasChanged, mReadOnly, "SalesRep_Let")
        End Set
    End Property
    Public Property Class_Renamed() As Integer

        Get

            Return mClass
        End Get
        Set(ByVal Value As Integer)

            mClass = ChangeVal(mIsLoaded, mClass, Value, mHasChanged, mReadOnly, "Class_Let")

        End Set
    End Property
    Public Property Terms() As Integer
        Get

            Return mTerms.ID
        End Get
        Set(ByVal Value As Integer)

            ' Terms are locked once the payment is tied to a sales order through SalesOrderRef;
            ' only a differing value reaches the check.
            If Value <> Terms Then
                If Payment.SalesOrderRef <> 0 Then
                    RaiseError(527, "Terms_Let", "The Terms cannot be changed on a Ship Doc that has been shipped from a Sales Order that has payment applied to it.")
                End If
                mTerms.ID = ChangeVal(mIsLoaded, mTerms.ID, Value, mHasChanged, mReadOnly, "Terms_Let")


            End If
        End Set
    End Property
    Public ReadOnly Property TermTypeID() As TermType
        Get

            Return mTerms.TermPayment
        End Get

    End Property

    Public Property CustomerPO() As String
        Get

            Return mCustomerPO
        End Get
        Set(ByVal Value As String)
            ' CheckFieldLen limits the PO to 50 characters; the value is dropped when it reports
            ' False.
            If Not CheckFieldLen("CustomerPO", Value, 50, MODNAME) Then Exit Property

            mCustomerPO = ChangeVal(mIsLoaded, mCustomerPO, Value, mHasChanged, mReadOnly, "CustomerPO_Let")

        End Set
    End Property
    Public Property Customer() As Integer
        Get
            Return mCustomer.ID
        End Get
        Set(ByVal Value As Integer)
            ' A user change of customer is refused on a read-only document or one with lines from
            ' sales orders. Choosing 0 installs an empty Customer and leaves every other field as
            ' it was.
            If Value <> mCustomer.ID And IsLoaded Then

                If mReadOnly Then
                    RaiseError(527, "Customer_Let", "")
                End If
                If HasSalesOrders Then
                    RaiseError(556, "Customer_Let", "")
                End If

                If Value = 0 Then
                    mCustomer = New Customer(TicketField, objPrefs, objFlds)
                    Exit Property
                End If

                mCustomer.Load(Value, False)
                ' A user linked to a sales rep, i.e. with a non-zero SalesRepID, may only pick
                ' customers whose default rep is that same rep.
                If Nlz(objUser("SalesRepID"), 0) <> 0 And _
                      Nlz(objUser("SalesRepID"), 0) <> mCustomer.SalesRepRef Then
                    RaiseError(553, "Customer_Let", "Sales reps can only select their own customers. Please set the default Sales Rep in the Customer List.")
                End If


                ' Parent is detached while the customer's currency loads and is reattached
                ' afterwards.
                mFX.Parent = Nothing
                mFX.LoadByNameID(NC_AddressType.NC_AddType_Customer, mCustomer.ID)
                mFX.Parent = Me

                objFlds.CopyCustomFields(mCustomer.CustomFieldTable, mCustomer, CustomFieldTable, Me)

                ' The customer's ship method, terms and rep are applied through their setters, so
                ' each runs its own checks and recalculations, e.g. Terms fails when a sales-order
                ' payment is attached.
                With mCustomer
                    ShipMethod = .ShipMethodRef
                    Terms = .TermsRef
                    SalesRep = .SalesRepRef
                    If objPrefs("QBVer", "US") = "US" Then Me.ItemSalesTax = .ItemSalesTaxRef
                End With
                ' The default ship-to is written to the field directly, so the ShipTo setter's tax
                ' recalculation does not run here.
                mShipTo = mCustomer.ShippingAddresses.DefaultAddress.SeqNum
                mPayment.CustomerID = Value
                mHasChanged = True
            ElseIf Value <> mCustomer.ID Then
                mCustomer.Load(Value, False)
                If objPrefs("QBVer", "US") = "US" Then Me.ItemSalesTax = mCustomer.ItemSalesTaxRef
            End If
        End Set
    End Property

    Public ReadOnly Property CustomerObject() As Customer
        Get

            Return mCustomer
        End Get

    End Property
    Public Property Memo() As String
        Get

            Return mMemo
        End Get
        Set(ByVal Value As String)
            If Not CheckFieldLen("Memo", Value, 255, "Memo_Let") Then Exit Property
            mMemo = ChangeVal(mIsLoaded, mMemo, Value, mHasChanged, mReadOnly, "Memo_Let")

        End Set
    End Property
    Public Property PreparedBy() As String
        Get

            Return mPreparedBy
        End Get
        Set(ByVal Value As String)
            If Not CheckFieldLen("Prepared By", Value, 30, "PreparedBy_Let") Then Exit Property
            mPreparedBy = ChangeVal(mIsLoaded, mPreparedBy, Value, mHasChanged, mReadOnly, "PreparedBy_Let")

        End Set
    End Property
    Public Property ShipMethod() As Integer
        Get
            Return mShipMethod.ID
        End Get

        Set(ByVal Value As Integer)
            Dim SaveAmt As Double
            ' A price the user overrode, or a charge that differs from the method's price, is
            ' remembered in SaveAmt. It is reapplied through the ShipAmount setter after the
            ' switch when the new method is linked to an item. Reading ShipAmount here also
            ' refreshes the cached charge.
            If mShipMethod.ID <> Value And mIsLoaded Then
                If mShipMethod.Override Or ShipAmount <> mShipMethod.Price Then
                    SaveAmt = ShipAmount
                End If
                mShipMethod.ID = Value
                ' Clearing the method removes the charge and its taxability.
                If mShipMethod.ID = 0 Then
                    mShipAmount = 0
                    mShipIsTaxable = False
                Else
                    ' With a foreign currency, the method's price is converted for display and
                    ' used as the charge. At rate 1 the charge is left to the ShipAmount getter,
                    ' which recalculates because HasChanges is set below.
                    If FX.ExchangeRate <> 1 Then
                        mShipMethod.Price = GetDisplayFX(mShipMethod.Price, Me.FX.ExchangeRate)
                        mShipAmount = mShipMethod.Price
                    End If
                End If

                mShipIsTaxable = mShipMethod.SalesTaxCodeObject.IsTaxable
                If mShipMethod.ID <> 0 And mShipMethod.ItemID <> 0 Then
                    mShipIsTaxable = SetTaxCode(mShipMethod.SalesTaxCodeObject, Me.CustomerObject, mShipIsTaxable, objPrefs)
                End If
                mShipMethod.HasChanges = True
                If mShipMethod.ItemID <> 0 And SaveAmt > 0 Then Me.ShipAmount = SaveAmt
                mHasChanged = True
            ElseIf mShipMethod.ID <> Value Then
                mShipMethod.ID = Value
            End If
        End Set
    End Property
    Public ReadOnly Property ShipMethodObject() As ShipMethod
        Get

            Return mShipMethod
        End Get

    End Property
    Public Property Location() As Integer

        Get

            Return mLocation
        End Get
        Set(ByVal Value As Integer)

            Dim bHasBins As Boolean
            ' A location change after loading goes through ChangeVal and hands the lines to
            ' RemoveLots for the new location. Before loading the value is stored directly. Either
            ' way HasBins is refreshed.
            If mLocation <> Value And mIsLoaded Then
                mLocation = ChangeVal(mIsLoaded, mLocation, Value, mHasChanged, mReadOnly, "Location_Let")

                RemoveLots(LineItems, mLocation)
                bHasBins = True
            ElseIf mLocation <> Value Then
                mLocation = Value
                bHasBins = True

            End If
            If bHasBins Then mHasBins = LocHasBins(mLocation)
        End Set
    End Property
    Public ReadOnly Property HasBins() As Boolean
        Get

            Return mHasBins
        End Get

    End Property
    Public Property DocNo() As Integer
        Get

            Return mDocNo
        End Get
        Set(ByVal Value As Integer)

            ' Assigning 0 takes the next free number for this transaction type. Any other new
            ' number must be unique for the type; a taken number raises error 537.
            If Value = 0 Then
                mDocNo = cDAL.GetNextDocNo(mTranType, Nothing, Nothing)
            ElseIf Value <> mDocNo Then
                If IsUniqueDocNo(mTranType, Value, False, Nothing, Nothing) Then
                    mDocNo = ChangeVal(mIsLoaded, mDocNo, Value, mHasChanged, mReadOnly, "DocNo_Let")
                Else
                    RaiseError(537, "ShipDocDocNo_Let", "")
                End If
            End If
            ' The navigator is updated even when the number did not change.
            Nav.LastDocNo = mDocNo
        End Set
    End Property
    Public Property FOB() As String

        Get

            Return mFOB
        End Get
        Set(ByVal Value As String)
            If Not CheckFieldLen("FOB", Value, 50, "FOB_Let") Then Exit Property
            mFOB = ChangeVal(mIsLoaded, mFOB, Value, mHasChanged, mReadOnly, "FOB_Let")

        End Set
    End Property
    Public Property IsLoaded() As Boolean
        Get

            Return mIsLoaded
        End Get
        Set(ByVal Value As Boolean)

            mIsLoaded = Value
        End Set
    End Property

    Public ReadOnly Property ReadOnly_Renamed() As Boolean
        Get
            ' Read-only when the user lacks full shipping permission, the document is already in
            ' QuickBooks, it is shipped, or a processed payment exists that is not a void on a
            ' document that is still new.
            mReadOnly = Not objUser.HasPermission(NC_TranType.NC_TranType_Shipping, AccessLevel.FULL) Or
                (mQB.ID <> "") Or mIsShipped Or (mPayment.Processed And mPayment.PaymentTranType <> CCTranType.Void And Not mIsNew)
            Return mReadOnly
        End Get

    End Property
    Public Property HasChanged() As Boolean

        Get
            ' Any pending forced quantity check, header edit, line edit, or discount, ship-method
            ' or payment change counts. Reading ShipAmount clears the ship method's flag.
            If ForceValidateQty Then Return True
            If mHasChanged Or LineItems.HasChanged Then Return True
            If mDiscount.HasChanges Or mShipMethod.HasChanges _
                Or mPayment.HasChanged Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                mHasChanged = True
            Else
                ' Assigning False clears the flags on the lines, discount, ship method and payment
                ' too; assigning True only marks the header.
                ResetHasChanged(Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each line total is rounded to the amount format before adding. With two decimals, two lines
    ''' of 3.333 add to 6.66 rather than 6.67. When RecalcDisc is set on a loaded document the
    ''' discount is brought in line: by amount the rate becomes amount ÷ total, otherwise the amount
    ''' becomes total × rate.
    ''' </summary>
    Public ReadOnly Property Amount(Optional ByVal RecalcDisc As Boolean = True) As Double
        Get
            Dim dTotal As Decimal
            For Each oItem As FillLineItem In LineItems
                'Prices on line items are rounded per unit, so they will allow a remainder
                dTotal += System.Convert.ToDouble(Format(oItem.TotalPrice, objPrefs.DECIMAL_Amt))
            Next

            If RecalcDisc And IsLoaded Then
                If mDiscountIsByAmount Then
                    mDiscountRate = mDiscountAmount / dTotal
                Else
                    mDiscountAmount = dTotal * mDiscountRate
                End If

            End If

            Return Format(dTotal, objPrefs.DECIMAL_Amt)

        End Get
    End Property

    Public ReadOnly Property IsNewRecord() As Boolean
        Get

            Return mIsNew
        End Get
    End Property
    Public Property ShipDocRef() As String

        Get

            Return mShipDocRef
        End Get
        Set(ByVal Value As String)
            ' ShipDocRef is limited to 50 characters.
            If Not CheckFieldLen("Prepared By", Value, 50, "ShipDocRef_Let") Then Exit Property
            mShipDocRef = ChangeVal(mIsLoaded, mShipDocRef, Value, mHasChanged, mReadOnly, "ShipDocRef_Let")
        End Set
    End Property
    Public Property Weight() As Double

        Get

            Return mWeight
        End Get
        Set(ByVal Value As Double)

            mWeight = ChangeVal(mIsLoaded, mWeight, Value, mHasChanged, mReadOnly, "Weight_Let")
        End Set
    End Property
    Public Property Packages() As Integer

        Get

            Return mPackages
        End Get
        Set(ByVal Value As Integer)

            mPackages = ChangeVal(mIsLoaded, mPackages, Value, mHasChanged, mReadOnly, "Packages_Let")
        End Set
    End Property
    Public Property ShipUOM() As Integer


        Get
            Return mShipUOM
        End Get
        Set(ByVal Value As Integer)

            mShipUOM = ChangeVal(mIsLoaded, mShipUOM, Value, mHasChanged, mReadOnly, "ShipUOmLet")
        End Set
    End Property
    Public ReadOnly Property QBInfo() As QBRef
        Get
            Return mQB
        End Get
    End Property
    Public Property FromSalesOrder() As Boolean
        Get
            Return mFromSO
        End Get
        Set(ByVal Value As Boolean)
            mFromSO = Value
        End Set
    End Property
    Public ReadOnly Property HasSalesOrders() As Boolean
        Get
            Dim oLine As FillLineItem
            Dim oDep As DependencyInfo
            ' Any line carrying a sales order number counts.
            For Each oLine In LineItems
                oDep = oLine.OrderRef
                If oDep.DocNo <> 0 Then Return True
            Next
            Return False
        End Get
    End Property
    Public Property ShipAmount() As Double
        Get

            ' Only after the ship method changed is the charge recomputed. A method with no price
            ' breaks, or one marked Override, uses its flat Price; otherwise GetSubPrice is given
            ' the line total less the discount. Reading this getter clears HasChanges.
            If mShipMethod.HasChanges Then
                If mShipMethod.Prices.Count = 0 Or mShipMethod.Override Then
                    mShipAmount = mShipMethod.Price

                Else
                    mShipAmount = mShipMethod.GetSubPrice(Amount - mDiscountAmount)

                End If

            End If
            mShipMethod.HasChanges = False
            Return Format(mShipAmount, objPrefs.DECIMAL_Amt)

        End Get
        Set(ByVal Value As Double)
            ' A charge equal to the method's price changes nothing. A different one needs a method
            ' linked to an item, becomes the method's price, and sets Override so later reads keep
            ' it. NewAmount holds the price from before the change.
            Dim NewAmount As Double = mShipMethod.Price
            If Value <> NewAmount Then
                If mShipMethod.ItemID = 0 Then RaiseError(526, "ShipDoc:ShipMethod_Let", "To assign a price to a ship method, it must be associated with an item. Close the sales order, open the Ship method list and assign it to an item. ")

                mShipMethod.Price = ChangeVal(IsLoaded, mShipMethod.Price, Value, mHasChanged, False, "")


                mShipMethod.Override = NewAmount <> Value

            End If
        End Set

    End Property
    Public ReadOnly Property TotalAmount() As Double
        Get
            ' For example, lines of 100, a discount of 10, shipping of 5 and tax of 7.60 give
            ' 102.60.
            Return Amount() - DiscountAmount + ShipAmount() + TaxAmount()
        End Get
    End Property
    Public ReadOnly Property ToActive() As Boolean
        Get

            Return False
        End Get

    End Property
#Region " Custom Field Code"
    Public Overloads ReadOnly Property CustomFieldTable() As String
        Get
            Return "tblShipDoc"
        End Get

    End Property
    Public Property CustomField(ByVal FieldName As String) As Object
        Get
            Return objFlds.GetValue(colCF, FieldName, CustomFieldTable)
        End Get
        Set(ByVal Value As Object)
            ' The header is marked changed only when objFlds reports that the value was accepted.
            If objFlds.SetValue(colCF, FieldName, CustomFieldTable, Value) Then
                mHasChanged = True

            End If

        End Set
    End Property
#End Region

    Public ReadOnly Property QBTxnType() As Object
        Get
            ' Returns become credit memos. Cash or partial-cash terms on a document with no
            ' sales-order lines become sales receipts, and everything else an invoice.
            If TranType = NC_TranType.NC_TranType_CustReturn Then
                Return "CreditMemo"
            End If

            If (mTerms.TermPayment = TermType.NC_TermTypeCash Or mTerms.TermPayment = TermType.NC_TermTypePartialCash) And _
                (SalesOrderNumbers() = "" Or SalesOrderNumbers() = "0") Then
                Return "SalesReceipt"
            Else
                Return "Invoice"

            End If
        End Get
    End Property

    Private ReadOnly Property ProcPaymentOnSave() As Boolean
        Get
            ' True when a card payment is due and not yet processed, or when a void is pending.
            ' Validate uses it to insist on non-AR terms.
            Return (ProcessPaymentOnSave And Not mPayment.Processed) _
       Or (mPayment.PaymentTranType = CCTranType.Void)

        End Get
    End Property
    ''' <summary>
    ''' Builds the owned objects from TicketField, objPrefs and objFlds, so the constructor must set
    ''' those first. The tax item exists only on US versions; the currency is left to Clear.
    ''' </summary>
    Private Sub Class_Initialize()

        mItems = New FillLineItems(TicketField, objPrefs, objFlds)
        mItems.Parent = Me
        mDiscount = New Discount
        mShipMethod = New ShipMethod
        mPayment = New Payment(TicketField, objPrefs, objFlds)
        mShipDate = Now
        If objPrefs("QBVer", "US") = "US" Then mItemSalesTax = New ItemSalesTax

        mTerms = New Term
    End Sub
    Public Sub New(ByVal Ticket As String, ByRef CoPrefs As CompanyPreference, ByRef CustFlds As CustomFields)

        ' The ticket must name a live session, whose user is then used for permission checks and
        ' default names.
        If Not App.Sessions.Contains(Ticket) Then Throw New Exception("Session expired.")
        TicketField = Ticket
        objUser = App.Sessions(TicketField).objUser
        objPrefs = CoPrefs

        objFlds = CustFlds
        Class_Initialize()

    End Sub

    Friend Function Validate() As Boolean
        ' HasChanged combines the flags of the owned objects; its result is stored back so the
        ' header flag reflects them.
        mHasChanged = HasChanged
        If Customer = 0 Then RaiseError(526, "ShipDoc:Validate_ShipMethod", "Customer cannot be blank.")
        If mShipTo = 0 Then RaiseError(526, "ShipDoc:Validate_ShipMethod", "Ship To cannot be blank.")
        If mLocation = 0 Then RaiseError(526, "ShipDoc:Validate_ShipMethod", "Ship from cannot be blank.")

        If mShipMethod.ID = 0 And CBool(objPrefs("EnforceShipMethod", False)) Then RaiseError(526, "ShipDoc:Save", "A ship method must be selected.")
        ' A read-only document can still be saved when only a QuickBooks payment is being received
        ' on save.
        If Me.ReadOnly_Renamed And Not mReceivePaymentInQBOnSave Then RaiseError(527, "ShipDoc:Save", "")
        If Not objUser.HasPermission(NC_TranType.NC_TranType_Shipping, AccessLevel.FULL) Then
            Logging.WriteToEventLog("SD:Validate", "aoweb", EventLogEntryType.Error, "Application")
            RaiseError(524, "ShipDoc:Validate", "")
        End If
        ' When back orders are hidden, lines with zero quantity are removed. iIndex tracks the
        ' 1-based position and steps back after each deletion so it keeps pointing at the right
        ' line.
        If Not CBool(objPrefs("ShowBackOrder", True)) Then
            Dim iIndex As Integer
            For Each oLine As FillLineItem In LineItems
                iIndex = iIndex + 1
                If oLine.Quantity = 0 Then
                    LineItems.DeleteLine(iIndex)
                    iIndex = iIndex - 1
                End If
            Next
        End If

        If LineItems.Count < 1 Then RaiseError(534, "ShipDoc:Validate", "")
        ' Bins the line no longer uses are dropped, and every line must have an item.
        For Each line As FillLineItem In LineItems
            line.RemoveUnusedBins()
            If line.ItemID = 0 Then RaiseError(526, "ShipDoc:Validate", "One of more lines do not have an item.")
        Next
        CheckHasLots(LineItems)
        If Not mIgnoreZeroQuantity Then
            If Not LineItems.HasQuantity Then RaiseError(534, "ShipDoc:Validate", "There are no items with quantity available.")
        End If



        If mVerifyQty Or ForceValidateQty Then
            ' The sign passed is mFactor × -1: -1 checks stock leaving for a shipment, +1 stock
            ' returning. A shipped document is checked against what is available to ship,
            ' otherwise against what is available to sell. Without ForceValidateQty the check is
            ' run in its lenient mode.
            LineItems.VerifyQuantity(Location, CShort(mFactor * -1), CInt(IIf(IsShipped, NC_CheckQtyType.NC_AvailableToShip, NC_CheckQtyType.NC_AvailableToSell)), TranType = NC_TranType.NC_TranType_Shipping, Not ForceValidateQty, False, "")
        End If

        ForceValidateQty = False

        ' A card payment to process needs terms that are set and not AR. Cash-type terms also
        ' enforce the ReqTaxesOnSales preference: a tax item and a tax code on every line.
        If (Terms = 0 Or TermTypeID = TermType.NC_TermTypeAR) And ProcPaymentOnSave Then
            RaiseError(521, "ShipDoc:RecordPaymentInQB", "The correct Term for making a payment is not set.")
        ElseIf Terms <> 0 And TermTypeID <> TermType.NC_TermTypeAR Then
            Dim NewPayment As Double = TotalAmount()
            If TermTypeID = TermType.NC_TermTypePartialCash Or TermTypeID = TermType.NC_TermTypeCash Then
                If Me.Payment.SalesOrderRef <> 0 Then
                    If Math.Round(mPayment.PaymentAmount, 2) <> Math.Round(NewPayment, 2) And
                        Math.Round(mPayment.TotalPaid, 2) < Math.Round(NewPayment, 2) _
                        And TranType = NC_TranType.NC_TranType_Shipping Then
                    End If
                End If

                If objPrefs.GetBooleanValue("ReqTaxesOnSales", False) Then
                    If ItemSalesTax = 0 Then RaiseError(531, "ShipDoc:Validate", "Tax Code is required to be selected.")
                    For Each oLine As FillLineItem In LineItems
                        If oLine.SalesTaxCode = 0 Then _
                            RaiseError(531, "ShipDoc:Validate", "Every line must have a tax code assigned.")
                    Next
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Per-thread copies of Save's connection and transaction, so the shared RowUpdated handler can
    ''' read the new identity inside the same transaction. ThreadStatic keeps concurrent saves on
    ''' different threads apart.
    ''' </summary>
    <ThreadStatic()> Private Shared SaveConn As SqlConnection = Nothing

    <ThreadStatic()> Private Shared SaveTran As SqlTransaction = Nothing

    ''' <summary>
    ''' Unchanged documents return True at once. Otherwise, inside one transaction named SAVE_SD,
    ''' Save writes the header, deletes removed lines, writes each line with its bins and lots,
    ''' updates sales-order shipped counts, processes a pending card payment and posts ledger
    ''' entries. It commits, then recalculates availability outside the transaction. Any failure
    ''' before commit rolls back and rethrows.
    ''' </summary>
    Public Function Save(Optional ByRef QuantitiesAlreadyVerified As Boolean = False) As Boolean

        Dim dst As New DataSet, dstItems As New DataSet
        Dim sSQL As String, adp, adpShipDoc As SqlDataAdapter
        Dim iNewRowPos As Integer
        Dim iFound() As DataRow
        Dim bSameID, bOpenedTrans, bIsVoid As Boolean
        Dim dv As DataView
        Dim oItem As FillLineItem
        Dim NCSOList As String = ""
        Dim iLineCnt As Integer
        Dim sSOTranTypeID As NC_TranType
        Dim oBin As FillBin
        Dim itotLines As Integer
        Dim sCopy As String

        Dim cn As SqlConnection = Nothing
        Dim SQLHelper As New SQLHelper
        Dim row As DataRow

        Dim ctx As SqlTransaction = Nothing
        ' Quantities are checked in Validate unless the caller says they already were.
        mVerifyQty = Not QuantitiesAlreadyVerified
        Try
            If Not HasChanged Then Return True
            If Validate() Then
                cn = SQLHelper.Connection
                ctx = SQLHelper.BeginTrans("SAVE_SD", cn)
                SaveConn = cn
                SaveTran = ctx
                bOpenedTrans = True
                ' A new document gets its number now, inside the transaction. A zero or already
                ' used number is replaced with the next one, and the counter is advanced past it.
                If mIsNew Then
                    If mDocNo = 0 Then
                        mDocNo = cDAL.GetNextDocNo(mTranType, cn, ctx)
                    Else
                        If Not IsUniqueDocNo(mTranType, mDocNo, False, cn, ctx) Then mDocNo = cDAL.GetNextDocNo(mTranType, cn, ctx)
                    End If
                    cDAL.SetNextDocNo(mTranType, mDocNo, cn, ctx)
                Else
                    Nav.LastDocNo = mDocNo
                    ' Another user saved this document after it was loaded if the stored
                    ' last-modified time is later than ours, and the save stops with error 546.
                    If mRecInfo.ModifiedDate < Nav.LastModified(cn, ctx) Then
                        Throw New Exception(GetErrorTextFromResource(546) & " Shipdoc:SAVE")
                    End If
                End If

                sSQL = " SELECT * FROM tblShipDoc WHERE SDID = " & CStr(mDocNo) & " AND SDTranType = " & CInt(mTranType)
                adpShipDoc = SQLHelper.Execute_Command_Adapter(sSQL, cn, ctx)
                adpShipDoc.Fill(dst)
                ' For an existing document the single fetched row is used. For a new one a row is
                ' appended and its position taken.
                iNewRowPos = dst.Tables(0).Rows.Count - 1
                If mIsNew Then
                    iNewRowPos += 1
                    row = dst.Tables(0).NewRow
                    dst.Tables(0).Rows.Add(row)
                End If

                If Not DsTableHasRows(dst, 0) Then
                    Throw New Exception(GetErrorTextFromResource(532) & " Shipdoc:SAVE")
                End If

                sSQL = " SELECT * FROM tblShipDocItem WHERE SDISDID = " & CStr(mDocNo) & " AND SDISDTranTypeID = " & CInt(mTranType)
                adp = SQLHelper.Execute_Command_Adapter(sSQL, cn, ctx)
                adp.Fill(dstItems)
                If Not mIsNew Then
                    If Not DsTableHasRows(dstItems, 0) Then
                        Throw New Exception(GetErrorTextFromResource(532) & " Shipdoc:SAVE")
                    End If
                End If
                row = dst.Tables(0).Rows(iNewRowPos)

                row("SDID") = mDocNo
                row("SDTranType") = mTranType
                row("SDCustomerID") = Customer
                row("SDClassID") = cDAL.Ztn(mClass, False, Nothing)
                row("SDLocID") = mLocation
                row("SDShipTo") = mShipTo
                ' The chosen shipping address and the billing address are copied into the header
                ' row.
                CustomerObject.ShippingAddresses(CStr(ShipTo)).SaveToDataRow(row, "SDShip", True)
                CustomerObject.BillingAddress.SaveToDataRow(row, "SDBill", False)

                row("SDDate") = mShipDate
                row("SDShipDocRef") = cDAL.Ztn(mShipDocRef, False, Nothing)
                row("SDSalesRepID") = cDAL.Ztn(mSalesRep, False, Nothing)
                row("SDShipMethodID") = cDAL.Ztn(mShipMethod.ID, False, Nothing)
                row("SDFOB") = cDAL.Ztn(mFOB, False, Nothing)
                row("SDTotalWeight") = cDAL.Ztn(mWeight, False, Nothing)
                row("SDUOMID") = cDAL.Ztn(mShipUOM, False, Nothing)
                row("SDNumOfPackages") = cDAL.Ztn(mPackages, False, Nothing)
                row("SDTermID") = cDAL.Ztn(Terms, False, Nothing)

                row("SDComment") = cDAL.Ztn(mMemo, False, Nothing)
                row("SDBy") = cDAL.Ztn(mPreparedBy, False, Nothing)
                row("SDShipped") = mIsShipped
                row("SDTargetTranID") = cDAL.Ztn(mQB.Number, False, Nothing)
                row("SDTargetTranType") = cDAL.Ztn(mQB.ID, False, Nothing)
                row("SDCustomerPO") = cDAL.Ztn(mCustomerPO, False, Nothing)
                row("SDFXRate") = Me.mFX.ExchangeRate
                row("SDCurrencyID") = cDAL.Ztn(Me.mFX.ID, False, Nothing)
                row("SDCustomerPO") = cDAL.Ztn(Me.mCustomerPO, False, Nothing)

                row("SDItemDiscountID") = cDAL.Ztn(mDiscount.ID, False, Nothing)
                row("SDPaymentMethodID") = cDAL.Ztn(mPayment.PaymentMethodID, False, Nothing)
                row("SDPaymentAmount") = GetSaveFX(mPayment.PaymentAmount, FX.ExchangeRate)
                row("SDPaymentTypeID") = cDAL.Ztn(mPayment.PaymentTypeID, False, Nothing)
                row("SDQBPmtTxnID") = cDAL.Ztn(mPayment.QBTxnID, False, Nothing)
                row("SDSOIDPmtRef") = cDAL.Ztn(mPayment.SalesOrderRef, False, Nothing)
                row("PaymentTranType") = cDAL.Ztn(mPayment.PaymentTranType, False, Nothing)
                ' For card payments, unless the CCXXXX preference is "0", the reference keeps only
                ' the last four digits of the card number after a fixed mask.
                If mPayment.PaymentTypeID = NC_PaymentType.NC_PaymentTypeCC Then
                    If objPrefs("CCXXXX", "1") = "0" Then
                        row("SDPaymentRef") = mPayment.Customer.CreditCardNo
                    Else
                        row("SDPaymentRef") = "xxxxxxxxxxxx" & Right(mPayment.Customer.CreditCardNo, 4)
                    End If

                Else
                    row("SDPaymentRef") = mPayment.CheckNo

                End If
                row("SDSyncQB") = NCOnly
                row("SDSOTranType") = NC_TranType.NC_TranType_SalesOrder
                row("SDTermTypeID") = cDAL.Ztn(mTerms.TermPayment, False, Nothing)
                ' The discount is saved as rate × Amount(True), and every money column passes
                ' through GetSaveFX with the document's exchange rate.
                row("SDDiscountAmount") = GetSaveFX(Me.DiscountRate * Me.Amount(True), FX.ExchangeRate)
                row("SDShipPrice") = GetSaveFX(ShipAmount, FX.ExchangeRate)
                If objPrefs("QBVer", "US") = "US" Then
                    row("SDTaxID") = cDAL.Ztn(mItemSalesTax.ID, False, Nothing)
                    row("SDStateTaxRate") = cDAL.Ztn(mItemSalesTax.TaxRate, False, Nothing)
                End If


                row("SDStateTaxAmount") = GetSaveFX(StateTaxAmount, FX.ExchangeRate)
                row("SDStateTaxableAmount") = GetSaveFX(mStateTaxableAmount, FX.ExchangeRate)
                row("SDFedTaxAmount") = GetSaveFX(FederalTaxAmount, FX.ExchangeRate)
                row("SDFedTaxableAmount") = GetSaveFX(mFedTaxableAmount, FX.ExchangeRate)

                row("SDShipIsTaxable") = ShipIsTaxable
                row("SDShipStateTaxRate") = cDAL.Ztn(mShipMethod.SalesTaxCodeObject.StateTaxRate, False, Nothing)
                row("SDShipFedTaxRate") = cDAL.Ztn(mShipMethod.SalesTaxCodeObject.FedTaxRate, False, Nothing)
                row("SDAmount") = GetSaveFX(TotalAmount, FX.ExchangeRate)
                row("DiscountIsByAmount") = mDiscountIsByAmount
                ' The same timestamp becomes the record's modified time, and for new records its
                ' creation time.
                mRecInfo.ModifiedDate = Now()
                row("SDLastModified") = mRecInfo.ModifiedDate
                row("SDModifiedBy") = mRecInfo.ModifiedBy
                If mIsNew Then
                    mRecInfo.CreatedDate = mRecInfo.ModifiedDate
                    mRecInfo.CreatedBy = mRecInfo.ModifiedBy
                    row("SDDateCreated") = mRecInfo.CreatedDate
                    row("SDCreatedBy") = mRecInfo.CreatedBy
                End If
                objFlds.SaveValues(dst, 0, iNewRowPos, CustomFieldTable, Me)

                ' The header is written before the lines, and a failed update aborts the save.
                If Not SQLHelper.Update_Adapter(adpShipDoc, dst.Tables(0), Nothing, Nothing) Then _
                    Throw New Exception("Error saving Shipdoc/Cust.Rtn ShipDoc:Save - Doc")
                mDateLastModified = row("SDLastModified")

                ' Each deleted line is removed by its counter, and the line table is re-read so
                ' the rows matched below no longer include it.
                For Each oItem In LineItems.DeletedItems()

                    sSQL = " DELETE FROM tblShipDocItem WHERE SDISDID = " & mDocNo & " AND SDISDTranTypeID = " & CInt(mTranType) _
                       & " AND SDICntr = " & oItem.Index

                    SQLHelper.ExecNonQuery(sSQL, cn, ctx, Nothing)
                    sSQL = " SELECT * FROM tblShipDocItem WHERE SDISDID = " & CStr(mDocNo) & " AND SDISDTranTypeID = " & CInt(mTranType)
                    adp = SQLHelper.Execute_Command_Adapter(sSQL, cn, ctx)
                    dstItems = Nothing
                    dstItems = New DataSet
                    adp.Fill(dstItems)
                Next

                itotLines = LineItems.Count
                ' Lines are walked from last to first. Each one's position becomes its display
                ' order, which Load uses to group rows and the ledger uses through ItemLotRef3.
                For iLineCnt = itotLines To 1 Step -1
                    oItem = LineItems.Item(iLineCnt)
                    bSameID = False
                    dv = dstItems.Tables(0).DefaultView

                    ' A line with no counter, or one whose counter is not in the table, gets a new
                    ' row; otherwise its existing row is updated.
                    If oItem.Index = 0 Then
                        row = dv.Table.NewRow
                        bSameID = True
                    Else
                        iFound = dv.Table.Select("SDICntr=" & oItem.Index)
                        If iFound.Length = 0 Then
                            row = dv.Table.NewRow
                            bSameID = True
                        Else
                            row = iFound(0)
                        End If
                    End If

                    row("SDISDID") = mDocNo
                    row("SDISDTranTypeID") = mTranType
                    row("SDISOILSOID") = oItem.OrderRef.DocNo
                    row("SDISOILSOTranTypeID") = oItem.OrderRef.TranType
                    row("SDISOILItemID") = oItem.ItemID
                    row("SDISOILDisplayOrder") = oItem.OrderRef.LineNo
                    row("SDISOILShipDate") = If(Year(oItem.OrderRef.ShipDate) <= 1950, Date.Now(), oItem.OrderRef.ShipDate)
                    row("SDIAddSeqNo") = oItem.OrderRef.ShiptoID
                    row("SDIDisplayOrder") = iLineCnt
                    row("SDIDescription") = cDAL.Ztn(oItem.Description, False, Nothing)
                    ' Quantity is stored in base units with the transaction sign, so a return of 3
                    ' is stored as -3.
                    row("SDIQuantity") = GetSaveQty(oItem.ConversionRate, oItem.Quantity * mFactor, 1)

                    ' The line's running shipped quantity grows by what this save records.
                    oItem.ShippedPrev = oItem.ShippedPrev + oItem.Quantity
                    row("SDIPrice") = GetSaveAmount(oItem.ConversionRate, oItem.PriceSave, mFX.ExchangeRate, 1)
                    row("SDICost") = GetSaveAmount(oItem.ConversionRate, oItem.Cost, mFX.ExchangeRate, 1)
                    row("SDIUOMID") = oItem.UOM
                    row("SDIConversionRate") = oItem.ConversionRate
                    row("SDIClass") = cDAL.Ztn(oItem.Class_Renamed, False, Nothing)
                    row("SDISalesTaxCode") = cDAL.Ztn(oItem.SalesTaxCode, False, Nothing)
                    row("SDIIsTaxable") = oItem.IsTaxable
                    row("SDIStateTaxRate") = cDAL.Ztn(oItem.SalesTaxCodeObject.StateTaxRate, False, Nothing)
                    row("SDIFedTaxRate") = cDAL.Ztn(oItem.SalesTaxCodeObject.FedTaxRate, False, Nothing)

                    row("AliasPartNoID") = cDAL.Ztn(oItem.AliasPartNoID, False, Nothing)
                    row("SDIComment") = cDAL.Ztn(oItem.Comment, False, Nothing)
                    row("SDIStdPrice") = GetSaveAmount(oItem.ConversionRate, oItem.StandardPrice, mFX.ExchangeRate, 1)
                    row("SDIStdCost") = GetSaveAmount(oItem.ConversionRate, oItem.StandardCost, mFX.ExchangeRate, 1)
                    objFlds.SaveValues(row, oItem.CustomFieldTable, oItem)
                    If bSameID Then dv.Table.Rows.Add(row)

                    ' Each line is written immediately, so an inserted row's identity, filled in
                    ' by OnRowUpdatedSaveItem, can be copied back into the line's Index.
                    AddHandler adp.RowUpdated, AddressOf OnRowUpdatedSaveItem
                    If Not SQLHelper.Update_Adapter(adp, dstItems.Tables(0), Nothing, Nothing) Then
                        Throw New Exception("Error in ShipDoc/Cust.Rtn ShipDoc:Save() - Items")
                    End If

                    oItem.Index = row("SDICntr")
                    ' Distinct sales order numbers are collected as ",12,15,", and the transaction
                    ' type of the first order line is kept for the shipped update.
                    If oItem.OrderRef.DocNo <> 0 Then
                        If InStr(1, NCSOList, "," & CStr(oItem.OrderRef.DocNo) & ",") = 0 Then
                            If NCSOList = "" Then NCSOList = ","
                            NCSOList = NCSOList & CStr(oItem.OrderRef.DocNo) & ","
                        End If
                        If sSOTranTypeID = 0 Then
                            sSOTranTypeID = oItem.OrderRef.TranType
                        End If
                    End If

                    'find out the line deleted.
                    sCopy = ""
                    ' Removed bins are deleted under the item and line number they were last saved
                    ' with, from OriginalItemID and PrevLineNo, because the item or line position
                    ' may have changed since.
                    For Each oBin In oItem.FillBins.DeletedItems
                        sCopy = sCopy & ";" & "exec sp_DeleteItemLot " & mDocNo & "," & CInt(mTranType) _
                             & "," & oItem.OriginalItemID _
                             & "," & oBin.BinID & _
                             "," & oItem.OrderRef.DocNo & "," & CInt(oItem.OrderRef.TranType) _
                             & "," & oItem.PrevLineNo

                    Next

                    ' Lot rows the user removed from a bin are deleted the same way, matched by
                    ' lot number.
                    For Each oBin In oItem.FillBins
                        For Each oLot As Lot In oBin.Lots.DeletedItems
                            sCopy = sCopy & ";exec sp_DeleteItemLotNumbers " & CStr(mDocNo) & "," & CInt(mTranType) _
                                 & "," & oItem.OriginalItemID _
                                  & "," & oBin.BinID & _
                                   "," & oItem.OrderRef.DocNo & "," & CInt(oItem.OrderRef.TranType) _
                                 & "," & oItem.PrevLineNo & "," & FixField(oLot.ItemLot.LotSer, NCFieldType.ncString)
                        Next

                        'try to insert the same rows since they are deleted
                        sCopy = sCopy & ";EXEC sp_UpdateItemLot " & CStr(mDocNo) _
                            & "," & CInt(mTranType) & _
                        "," & oItem.ItemID & "," & oBin.BinID & _
                        "," & oItem.OrderRef.DocNo & " ," & CInt(oItem.OrderRef.TranType) & " ," & iLineCnt & "," _
                            & FixField(mShipDate, NCFieldType.ncDate) & ",NULL," _
                            & GetSaveQty(oItem.ConversionRate, oBin.Quantity * mFactor * -1, 1) _
                            & "," & oItem.PrevLineNo

                        ' Bin and lot indexes are set to 1 after their SQL is queued.
                        oBin.Index = 1

                        ' Changed lot records are saved first, then each lot's quantity is written
                        ' with the same outgoing sign as its bin.
                        For Each oLot As Lot In oBin.Lots
                            If oLot.ItemLot.HasChanged Then _
                                sCopy = sCopy & "; " & oLot.ItemLot.GetSaveSQL

                            sCopy = sCopy & ";EXEC sp_UpdateItemLotNumbers " & CStr(mDocNo) _
                            & "," & CInt(mTranType) & "," & oItem.ItemID & "," & oBin.BinID & "," & oItem.OrderRef.DocNo & "," & CInt(oItem.OrderRef.TranType) & "," & iLineCnt & ","
                            sCopy = sCopy & FixValue(oLot.ItemLot.LotSer, "String", 0) & ","
                            sCopy = sCopy & FixField(oLot.Comment, NCFieldType.ncString) & ","
                            sCopy = sCopy & GetSaveQty(oItem.ConversionRate, oLot.Quantity * mFactor * -1, 1) & ","
                            sCopy = sCopy & FixField(Now(), NCFieldType.ncDatetime) & "," _
                                            & FixField(Now(), NCFieldType.ncDatetime) _
                                            & "," & FixField(oLot.PartOf, NCFieldType.ncString) & "," & oItem.PrevLineNo
                            oLot.Index = 1
                        Next
                    Next
                    ' All statements for the line run as one batch. The leading semicolon is
                    ' dropped first.
                    If sCopy <> "" Then
                        sCopy = Mid(sCopy, 2)
                        SQLHelper.ExecNonQuery(sCopy, cn, ctx, Nothing)
                    End If
                    ' The item and position just written become the keys that the next save's
                    ' delete procedures use.
                    oItem.OriginalItemID = oItem.ItemID
                    oItem.PrevLineNo = iLineCnt
                Next

                ' The list's outer commas are trimmed, so ",12,15," becomes "12,15" before
                ' sp_UpdateSOShipped runs.
                If Not String.IsNullOrWhiteSpace(NCSOList) Then
                    NCSOList = Mid(NCSOList, 2, Len(NCSOList) - 2)

                    SQLHelper.ExecNonQuery("exec sp_UpdateSOShipped " & FixField(NCSOList, NCFieldType.ncString) _
                    & "," & sSOTranTypeID, cn, ctx, Nothing)
                End If


                ' The card is charged or voided inside the transaction, so a failure rolls back
                ' the whole save. After a void, processing is switched off; otherwise the
                ' payment's original type records what was run.
                If (ProcessPaymentOnSave And Not mPayment.Processed) _
                Or mPayment.PaymentTranType = CCTranType.Void Then

                    If mPayment.PaymentTranType = CCTranType.Void Then bIsVoid = True
                    Payment.ProcessCreditCard()
                    If bIsVoid Then
                        ProcessPaymentOnSave = False
                    Else
                        mPayment.OriginalPaymentType = mPayment.PaymentTranType
                    End If

                End If


                ' The stock ledger is posted here only for a document already marked shipped; the
                ' IsShipped setter posts it when the flag changes.
                If Me.IsShipped Then
                    SQLHelper.ExecNonQuery("exec sp_RecordTransaction " & mDocNo & "," & CInt(mTranType), cn, ctx, Nothing)
                End If

                If mTranType = NC_TranType.NC_TranType_Shipping Then
                    SQLHelper.ExecNonQuery("exec sp_LinkSOPaymentToShipdoc " & mDocNo, cn, ctx, Nothing)
                End If


                If Not SQLHelper.Update_Adapter(adp, dstItems.Tables(0), Nothing, Nothing) Then
                    If bOpenedTrans Then
                        SQLHelper.RollBack("SAVE_SD", ctx)
                        bOpenedTrans = False
                    End If
                    Throw New Exception("Error in ShipDoc:Save")
                End If


                If bOpenedTrans Then
                    SQLHelper.CommitTrans(ctx)
                    bOpenedTrans = False
                End If


                ' Availability is recalculated after commit on its own connection; errors are
                ' logged and do not fail the save.
                Dim adoHelper As SQLHelper = Nothing
                Try

                    adoHelper = New SQLHelper

                    sSQL = UpdateItemAvailSQL(CInt(IsShipped))

                    If sSQL <> "" Then
                        adoHelper.ExecNonQuery(sSQL)
                    End If

                Catch ex As Exception
                    Log.Error(ex)
                    Logging.WriteToEventLog(ex.Message, "aoweb", EventLogEntryType.Information, "Application")
                Finally
                    adoHelper.CloseConnection()
                    adoHelper = Nothing

                End Try
                ' After a successful save the lines take their current quantities as the previous
                ' ones, and every change flag is cleared.
                LineItems.UpdatePrevQty(False)


                mIsNew = False
                HasChanged = False
                ForceValidateQty = False
            End If


        Catch ex As Exception
            Log.Error(ex)
            If bOpenedTrans Then
                SQLHelper.RollBack("SAVE_SD", ctx)
                bOpenedTrans = False
            End If
            Throw
        Finally
            SQLHelper.CloseConnection()
        End Try
        Return True
    End Function

    Private Shared Sub OnRowUpdatedSaveItem(ByVal sender As Object, ByVal args As System.Data.SqlClient.SqlRowUpdatedEventArgs)
        Dim iID As Integer = 0
        If args.StatementType = StatementType.Insert Then
            Dim sql As New SQLHelper(False)

            Dim id As DataSet = sql.GetDataSet("SELECT @@IDENTITY", SaveConn, SaveTran, Nothing, True)
            If Not id Is Nothing And DsTableHasRows(id, 0) Then
                Try
                    iID = id.Tables(0).Rows(0)(0).ToString
                Catch ex As Exception
                    Log.Error(ex)
                    iID = 0
                End Try
            End If

            args.Row("SDICntr") = iID
        End If
    End Sub

    ''' <summary>
    ''' Loads a ship doc or customer return: the header from tblShipDoc with its customer, the lines
    ''' from tblShipDocItem in display order, and each line's bins and lots from the stock ledger
    ''' (tblItemLot, tblItemLotNumbers) that Save writes. The ship doc becomes the session's object and
    ''' is returned unchanged; an unknown number raises. IsNewObject is the callers' flag for a fresh
    ''' object and changes nothing here.
    ''' </summary>
    Public Function Load(ByVal TranType As NC_TranType, ByVal DocNo As Integer, Optional ByRef IsNewObject As Boolean = True) As ShipDoc
        Dim sh As New SQLHelper
        Dim sd As FillLineItem = Nothing
        Dim f As FillBin = Nothing
        Dim iLine, iBin As Integer
        Try
            Dim ds As DataSet = sh.GetDataSet("SELECT * FROM tblShipDoc WHERE SDID = @DocNo AND SDTranType = @TranType;" & _
                " SELECT tblShipDocItem.*, ItemInventory.FullName, ItemInventory.NCItemTypeID, ItemInventory.HasLotSer," & _
                " tblItemLot.ItemLotID, tblItemLot.ItemLotBinID, tblItemLot.ItemLotQty, tblItemLotNumbers.ILNoID, tblItemLotNumbers.ILNoNumber," & _
                " tblItemLotNumbers.ILNoComment, tblItemLotNumbers.ILNoQuantity, tblItemLotNumbers.ILNoPartOf, tblItem_LotSer.Expiry, tblItem_LotSer.Description," & _
                " tblSalesOrderItemLoc.SOILQuantity, tblSalesOrderItemLoc.SOILShipped" & _
                " FROM tblShipDocItem INNER JOIN ItemInventory ON tblShipDocItem.SDISOILItemID = ItemInventory.NCItemInventoryID" & _
                " LEFT JOIN tblSalesOrderItemLoc ON tblSalesOrderItemLoc.SOILSOID = tblShipDocItem.SDISOILSOID AND tblSalesOrderItemLoc.SOILSOTranTypeID = tblShipDocItem.SDISOILSOTranTypeID" & _
                " AND tblSalesOrderItemLoc.SOILSOIDisplayOrder = tblShipDocItem.SDISOILDisplayOrder AND tblSalesOrderItemLoc.SOILSOIItemID = tblShipDocItem.SDISOILItemID" & _
                " AND tblSalesOrderItemLoc.SOILSOIDShipDate = tblShipDocItem.SDISOILShipDate AND tblSalesOrderItemLoc.SOILAddSeqNo = tblShipDocItem.SDIAddSeqNo" & _
                " LEFT JOIN tblItemLot ON tblItemLot.ItemLotDocNo = tblShipDocItem.SDISDID AND tblItemLot.ItemLotTranType = tblShipDocItem.SDISDTranTypeID" & _
                " AND tblItemLot.ItemLotItemID = tblShipDocItem.SDISOILItemID AND tblItemLot.ItemLotRef3 = tblShipDocItem.SDIDisplayOrder" & _
                " LEFT JOIN tblItemLotNumbers ON tblItemLotNumbers.ILNoItemLotID = tblItemLot.ItemLotID" & _
                " LEFT JOIN tblItem_LotSer ON tblItem_LotSer.ItemID = tblShipDocItem.SDISOILItemID AND tblItem_LotSer.LotSer = tblItemLotNumbers.ILNoNumber" & _
                " WHERE tblShipDocItem.SDISDID = @DocNo AND tblShipDocItem.SDISDTranTypeID = @TranType" & _
                " ORDER BY tblShipDocItem.SDIDisplayOrder, tblItemLot.ItemLotID, tblItemLotNumbers.ILNoID", , , _
                {New SqlParameter("@DocNo", DocNo), New SqlParameter("@TranType", CInt(TranType))})
            If Not DsTableHasRows(ds, 0) Then Throw New Exception("ShipDoc:Load : DocNo " & DocNo & " cannot be found.")
            ' Clear resets everything and leaves mIsLoaded False, so the property setters below
            ' take their not-loaded branches and skip user checks.
            Clear()
            ' The type is set through the property so mFactor is correct before quantities are
            ' read below.
            Me.TranType = TranType
            mDocNo = DocNo
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            ' With mIsLoaded False this only loads the customer and its tax item.
            Customer = dr("SDCustomerID")
            mFX.LoadByNameID(NC_AddressType.NC_AddType_Customer, mCustomer.ID)
            mFX.ExchangeRate = Nlz(dr("SDFXRate"), 1)
            mFX.Parent = Me
            Location = dr("SDLocID")
            mShipTo = dr("SDShipTo")
            ' The saved ship-to is loaded into the customer when it is not the default address.
            If mCustomer.ShippingAddresses.DefaultAddress().SeqNum <> mShipTo Then mCustomer.LoadCustomerAddress(mShipTo)
            mShipDate = dr("SDDate")
            mClass = Nlz(dr("SDClassID"), 0)
            mShipDocRef = Nlz(dr("SDShipDocRef"), "")
            mSalesRep = Nlz(dr("SDSalesRepID"), 0)
            ShipMethod = Nlz(dr("SDShipMethodID"), 0)
            mFOB = Nlz(dr("SDFOB"), "")
            mWeight = Nlz(dr("SDTotalWeight"), 0)
            mShipUOM = Nlz(dr("SDUOMID"), 0)
            mPackages = Nlz(dr("SDNumOfPackages"), 0)
            ' Terms are set on the field, bypassing the Terms setter's sales-order check.
            mTerms.ID = Nlz(dr("SDTermID"), 0)
            mMemo = Nlz(dr("SDComment"), "")
            mPreparedBy = Nlz(dr("SDBy"), "")
            mIsShipped = Nlz(dr("SDShipped"), False)
            mQB.Number = Nlz(dr("SDTargetTranID"), "")
            mQB.ID = Nlz(dr("SDTargetTranType"), "")
            mCustomerPO = Nlz(dr("SDCustomerPO"), "")
            DiscountID = Nlz(dr("SDItemDiscountID"), 0)
            mPayment.PaymentMethodID = Nlz(dr("SDPaymentMethodID"), 0)
            mPayment.PaymentAmount = GetDisplayFX(Nlz(dr("SDPaymentAmount"), 0), mFX.ExchangeRate)
            mPayment.PaymentTypeID = Nlz(dr("SDPaymentTypeID"), 0)
            ' A stored -1 and a stored 1 both read back as 1.
            m_NCOnly = Abs(CInt(Nlz(dr("SDSyncQB"), 0)))
            mDiscountAmount = GetDisplayFX(Nlz(dr("SDDiscountAmount"), 0), mFX.ExchangeRate)
            mShipAmount = GetDisplayFX(Nlz(dr("SDShipPrice"), 0), mFX.ExchangeRate)
            If objPrefs("QBVer", "US") = "US" Then mItemSalesTax.ID = Nlz(dr("SDTaxID"), 0)
            mStateTaxAmount = GetDisplayFX(Nlz(dr("SDStateTaxAmount"), 0), mFX.ExchangeRate)
            mStateTaxableAmount = GetDisplayFX(Nlz(dr("SDStateTaxableAmount"), 0), mFX.ExchangeRate)
            mFedTaxAmount = GetDisplayFX(Nlz(dr("SDFedTaxAmount"), 0), mFX.ExchangeRate)
            mFedTaxableAmount = GetDisplayFX(Nlz(dr("SDFedTaxableAmount"), 0), mFX.ExchangeRate)
            mShipIsTaxable = Nlz(dr("SDShipIsTaxable"), False)
            mDiscountIsByAmount = Nlz(dr("DiscountIsByAmount"), False)
            mRecInfo.ModifiedDate = Nlz(dr("SDLastModified"), Now)
            mRecInfo.ModifiedBy = Nlz(dr("SDModifiedBy"), "")
            mRecInfo.CreatedDate = Nlz(dr("SDDateCreated"), Now)
            mRecInfo.CreatedBy = Nlz(dr("SDCreatedBy"), "")
            mDateLastModified = mRecInfo.ModifiedDate
            colCF = New Collection
            objFlds.LoadValues(ds, CustomFieldTable, Me)
            For iRow As Integer = 0 To ds.Tables(1).Rows.Count - 1
                dr = ds.Tables(1).Rows(iRow)
                ' The rows of one line arrive together, one per lot; a new display order starts a line.
                If iLine <> dr("SDIDisplayOrder") Then
                    iLine = dr("SDIDisplayOrder")
                    sd = LineItems.AddLine(dr("SDISOILItemID"), Nlz(dr("SDIDescription"), ""), 0, 0, 0, 0, True, Nlz(dr("AliasPartNoID"), 0))
                    sd.ItemType = dr("NCItemTypeID")
                    sd.UOM = dr("SDIUOMID")
                    sd.ConversionRate = dr("SDIConversionRate")
                    sd.Index = dr("SDICntr")
                    sd.PrevLineNo = iLine
                    sd.OrderRef = New DependencyInfo With {.DocNo = Nlz(dr("SDISOILSOID"), 0), .TranType = Nlz(dr("SDISOILSOTranTypeID"), 0),
                        .LineNo = Nlz(dr("SDISOILDisplayOrder"), 0), .ShipDate = Nlz(dr("SDISOILShipDate"), Date.MinValue),
                        .ShiptoID = Nlz(dr("SDIAddSeqNo"), 0), .ItemID = dr("SDISOILItemID")}
                    sd.OriginalItemID = sd.ItemID
                    sd.IsSerialized = dr("HasLotSer")
                    sd.NameNumber = dr("FullName")
                    sd.Price = GetDisplayAmount(sd.ConversionRate, Nlz(dr("SDIPrice"), 0), mFX.ExchangeRate)
                    sd.Cost = GetDisplayAmount(sd.ConversionRate, Nlz(dr("SDICost"), 0), mFX.ExchangeRate)
                    sd.Class_Renamed = Nlz(dr("SDIClass"), 0)
                    sd.IsTaxable = Nlz(dr("SDIIsTaxable"), False)
                    sd.Comment = Nlz(dr("SDIComment"), "")
                    sd.StandardPrice = GetDisplayAmount(sd.ConversionRate, Nlz(dr("SDIStdPrice"), 0), mFX.ExchangeRate)
                    sd.StandardCost = GetDisplayAmount(sd.ConversionRate, Nlz(dr("SDIStdCost"), 0), mFX.ExchangeRate)
                    sd.Quantity = GetDisplayQty(sd.ConversionRate, mFactor * CDbl(dr("SDIQuantity")))
                    ' What the order's ship-to holds and has shipped on its saved ship docs, as PrepareShipDoc sets them.
                    sd.QtyOrdered = GetDisplayQty(sd.ConversionRate, Nlz(dr("SOILQuantity"), 0))
                    sd.ShippedPrev = GetDisplayQty(sd.ConversionRate, Nlz(dr("SOILShipped"), 0))
                    objFlds.LoadValues(ds, 1, iRow, sd.CustomFieldTable, sd)
                    iBin = 0
                End If
                ' The ledger holds stock leaving as negative, so a ship doc's bins read back with the
                ' sign turned (mFactor -1 for customer returns).
                If Not IsDBNull(dr("ItemLotID")) AndAlso iBin <> dr("ItemLotID") Then
                    iBin = dr("ItemLotID")
                    f = sd.FillBins.Add(dr("ItemLotBinID"))
                    f.Quantity = GetDisplayQty(sd.ConversionRate, -mFactor * CDbl(dr("ItemLotQty")))
                    f.Index = iBin
                End If
                If Not IsDBNull(dr("ILNoNumber")) Then
                    Dim lo As Lot = f.Lots.AddLot(dr("ILNoNumber"), Nlz(dr("ILNoComment"), Nlz(dr("Description"), "")), Nlz(dr("Expiry"), #1/1/3000#),
                        GetDisplayQty(sd.ConversionRate, -mFactor * CDbl(dr("ILNoQuantity"))), Nlz(dr("ILNoPartOf"), ""), "", "", "", "", "", False, True)
                    lo.Index = dr("ILNoID")
                End If
            Next
            ' Previous quantities are taken from what was loaded, each line's conversion rate is
            ' reassigned, and the change flags the setters raised while loading are cleared.
            LineItems.UpdatePrevQty(False)
            ResetConvRate()
            mIsLoaded = True
            mIsNew = False
            ResetHasChanged(False)
            ' Registers this document as the session's shared object.
            UpdateHeaderInfo()
            Return Me
        Finally
            sh.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Pushes one value into the change flags of the lines, discount, ship method, payment and
    ''' header; the ByRef argument is only read.
    ''' </summary>
    Friend Sub ResetHasChanged(ByRef bValue As Boolean)

        LineItems.HasChanged = bValue
        mDiscount.HasChanges = bValue
        mShipMethod.HasChanges = bValue
        mPayment.HasChanged = bValue
        mHasChanged = bValue

    End Sub
    ''' <summary>
    ''' Reassigns each line's conversion rate to itself, running the line's ConversionRate setter
    ''' again with its current value.
    ''' </summary>
    Private Sub ResetConvRate()
        Dim oLine As FillLineItem
        Dim iCurCollectionIndex, iLineCnt As Integer
        iLineCnt = LineItems.Count

        For iCurCollectionIndex = 1 To iLineCnt
            oLine = LineItems.Item(iCurCollectionIndex)
            oLine.ConversionRate = oLine.ConversionRate
        Next
    End Sub
    ''' <summary>
    ''' Returns the object to a blank new document: fresh helper objects, currency at rate 1, zero
    ''' amounts, user names for the record info, mIsNew True and mIsLoaded False. Load and AddNew
    ''' both start here.
    ''' </summary>
    Friend Sub Clear()
        mIsEDIOrder = False
        mSDASNSent = False
        mFX = Nothing
        mFX = New aoCurrency
        mFX.ExchangeRate = 1
        ForceValidateQty = False

        m_NCOnly = 0
        mIsShipped = False
        mDocNo = 0
        mShipDate = Date.Now
        mShipTo = 0
        mClass = 0
        mSalesRep = 0
        mTerms = New Term
        mCustomerPO = ""
        mCustomer = Nothing
        mCustomer = New Customer(TicketField, objPrefs, objFlds)

        mMemo = ""
        mPreparedBy = ""
        mFOB = ""

        mIsLoaded = False
        mHasChanged = False

        mItems = Nothing
        mItems = New FillLineItems(TicketField, objPrefs, objFlds)


        mDiscount = Nothing
        mDiscount = New Discount
        mItemSalesTax = New ItemSalesTax
        mShipMethod = Nothing
        mShipMethod = New ShipMethod
        mQB.EditSeq = ""
        mQB.ID = ""
        mQB.Number = ""

        mShipDocRef = ""
        mShipUOM = 0
        mPackages = 0
        mWeight = 0

        mPayment = Nothing
        mPayment = New Payment(TicketField, objPrefs, objFlds)
        mPayment.PaymentTranType = CCTranType.auth_capture 'we only allow auth and capture from a payment.  Credits are handed separately.
        mStateTaxAmount = 0
        mStateTaxableAmount = 0
        mFedTaxAmount = 0
        mFedTaxableAmount = 0
        mDiscountAmount = 0
        mDiscountRate = 0
        mShipAmount = 0
        mDiscountIsByAmount = False
        If Not IsDBNull(objUser("UserName")) Then
            mRecInfo.ModifiedBy = Nlz(objUser("UserName"), "")
            mRecInfo.CreatedBy = mRecInfo.ModifiedBy
        End If
        mRecInfo.ModifiedDate = Now()
        mRecInfo.CreatedDate = Now()
        mIgnoreZeroQuantity = False
        mIsNew = True
        UpdateHeaderInfo()

    End Sub
    ''' <summary>
    ''' Makes this instance the session's objShare, which ReloadAvailable passes to
    ''' GetAvailForObject, and points the navigator at the current type.
    ''' </summary>
    Friend Sub UpdateHeaderInfo()
        With CType(App.Sessions(TicketField), SessionObjects)
            .objShare = Me
            Nav.TranType = mTranType

        End With

    End Sub

    ''' <summary>
    ''' Permission is checked only when the session user has an NCUserID. The document is then
    ''' cleared and given default location 10, its type and the next number before being marked
    ''' loaded, so those setters skip user checks and the new document starts with no changes.
    ''' </summary>
    Public Function AddNew(ByRef TranType As NC_TranType) As ShipDoc

        If Not IsDBNull(objUser("NCUserID")) Then
            If Not objUser.HasPermission(NC_TranType.NC_TranType_Shipping, AccessLevel.FULL) Then
                Logging.WriteToEventLog("SD:AddNew", "aoweb", EventLogEntryType.Error, "Application")
                RaiseError(524, "ShipDoc:AddNew", "")
            End If
        End If
        Clear()


        Location = 10
        Me.TranType = TranType
        DocNo = 0
        mIsLoaded = True

        mIsNew = True
        ResetConvRate()

        ' Under a Force preference new documents start as NC-only.
        If objPrefs("NCOnly", EnableFeature.Enable) = EnableFeature.Force Then NCOnly = 1
        ResetHasChanged(False)
        UpdateHeaderInfo()
        colCF = New Collection
        Return Me

    End Function
    Public Sub Activate()
        UpdateHeaderInfo()

    End Sub

    ''' <summary>
    ''' Returns the distinct non-zero sales order numbers of the lines, comma-separated. Lines from
    ''' orders 12, 15 and 12 give "12,15"; no order lines give "".
    ''' </summary>
    Public Function SalesOrderNumbers() As String
        Dim oLine As FillLineItem
        Dim sOrders As String = ""

        For Each oLine In LineItems
            If InStr(1, sOrders, "," & oLine.OrderRef.DocNo & ",") = 0 And _
                oLine.OrderRef.DocNo <> 0 Then
                If sOrders = "" Then sOrders = ","

                sOrders = sOrders & oLine.OrderRef.DocNo & ","
            End If

        Next

        If sOrders <> "" Then
            Return Mid(sOrders, 2, Len(sOrders) - 2)
        Else
            Return ""
        End If

    End Function
    Public Function HasLots() As Boolean
        Return GetHasLots(LineItems)

    End Function
    ''' <summary>
    ''' A saved, unchanged document returns the stored amount. US versions, or sales tax switched
    ''' off, give zero federal tax. Otherwise each line not exempt adds its total less the discount
    ''' times its federal rate, e.g. 100 less 10% at 5% adds 4.50. A non-exempt shipping charge is
    ''' added the same way, and the total is rounded down.
    ''' </summary>
    Public Function FederalTaxAmount() As Double
        Dim dTotal, dTaxableAmt As Decimal
        Dim dDisc As Double
        If Not IsNewRecord And Not HasChanged Then
            FederalTaxAmount = mFedTaxAmount
        Else
            Dim bQB As Boolean = objPrefs("QBVer", "US") = "US"
            If bQB Or Not CBool(objPrefs("EnableSalesTax", True)) Then
                dTotal = 0
                dTaxableAmt = 0
            Else
                If bQB Then
                    If DiscountIsTaxable Then
                        dDisc = DiscountRate
                    Else
                        dDisc = 0
                    End If
                ElseIf mDiscount.SalesTaxCodeObject.FedIsExempt Then
                    dDisc = 0
                Else
                    dDisc = DiscountRate
                End If
                For Each oLine As FillLineItem In LineItems
                    If Not oLine.SalesTaxCodeObject.FedIsExempt Then
                        dTotal = dTotal + (oLine.TotalPrice - (oLine.TotalPrice * dDisc)) * oLine.SalesTaxCodeObject.FedTaxRate
                        dTaxableAmt = dTaxableAmt + (oLine.TotalPrice - (oLine.TotalPrice * dDisc))
                    End If
                Next

                If Not mShipMethod.SalesTaxCodeObject.FedIsExempt Then
                    dTotal = dTotal + (ShipAmount * mShipMethod.SalesTaxCodeObject.FedTaxRate)
                    dTaxableAmt = dTaxableAmt + ShipAmount
                End If
            End If
            mFedTaxAmount = RoundDownAmount(dTotal, objPrefs)
            mFedTaxableAmount = CDbl(dTaxableAmt)
        End If

        Return Format(mFedTaxAmount, objPrefs.DECIMAL_Amt)

    End Function
    Public Function StateTaxAmount() As Double
        Dim TaxableTotal As Decimal
        Dim dTotal As Decimal
        Dim bIsTaxable As Boolean
        Dim dDisc As Double
        ' Saved, unchanged documents return the stored tax. On US versions taxable lines and a
        ' taxable shipping charge are summed net of discount and multiplied by the tax item's
        ' rate, so 200 at 8% gives 16.
        If Not IsNewRecord And Not HasChanged Then

            Return mStateTaxAmount
        End If

        Dim bQB As Boolean = objPrefs("QBVer", "US") = "US"
        If Not CBool(objPrefs("EnableSalesTax", True)) Then
            dTotal = 0
            TaxableTotal = 0
        Else
            If bQB Then

                If Me.DiscountIsTaxable Then
                    dDisc = Me.DiscountRate
                Else
                    dDisc = 0
                End If
            ElseIf mDiscount.SalesTaxCodeObject.StateIsExempt Then
                dDisc = 0
            Else
                dDisc = Me.DiscountRate
            End If
            For Each oLine As FillLineItem In LineItems
                If bQB Then
                    bIsTaxable = oLine.IsTaxable
                Else
                    bIsTaxable = Not oLine.SalesTaxCodeObject.StateIsExempt
                End If
                If bIsTaxable Then
                    dTotal = dTotal + ((oLine.Quantity * oLine.Price) - (oLine.Quantity * oLine.Price * dDisc))
                    If Not bQB Then
                        ' Outside the US each line's state tax is worked out line by line. A
                        ' piggyback code taxes the federal-inclusive amount, so 100 at 5% federal
                        ' and 7% state gives 100 × 1.05 × 0.07 = 7.35.
                        If oLine.SalesTaxCodeObject.IsPiggyback Then
                            TaxableTotal = TaxableTotal + _
                                ((oLine.Quantity * oLine.Price) - _
                                (oLine.Quantity * oLine.Price * dDisc)) * _
                                ((1 + oLine.SalesTaxCodeObject.FedTaxRate) * _
                                    oLine.SalesTaxCodeObject.StateTaxRate)
                        Else
                            TaxableTotal = TaxableTotal + _
                                ((oLine.Quantity * oLine.Price) - _
                                (oLine.Quantity * oLine.Price * dDisc)) * _
                                oLine.SalesTaxCodeObject.StateTaxRate
                        End If

                    End If

                End If

            Next

            If bQB Then
                bIsTaxable = ShipIsTaxable
            Else
                bIsTaxable = Not mShipMethod.SalesTaxCodeObject.StateIsExempt
            End If

            If bIsTaxable Then
                If bQB Then
                    dTotal = dTotal + ShipAmount
                Else
                    dTotal = dTotal + ShipAmount

                    If mShipMethod.SalesTaxCodeObject.IsPiggyback Then
                        TaxableTotal = TaxableTotal + ShipAmount * _
                            ((1 + mShipMethod.SalesTaxCodeObject.FedTaxRate) *
                             mShipMethod.SalesTaxCodeObject.StateTaxRate)
                    Else
                        TaxableTotal = TaxableTotal + ShipAmount * _
                            mShipMethod.SalesTaxCodeObject.StateTaxRate
                    End If

                End If

            End If
        End If
        If objPrefs("QBVer", "US") = "US" Then
            mStateTaxAmount = RoundDownAmount(dTotal * mItemSalesTax.TaxRate, objPrefs)
        Else
            mStateTaxAmount = RoundDownAmount(TaxableTotal, objPrefs)

        End If
        ' The taxable base is kept for saving, even when tax is off and it is zero.
        mStateTaxableAmount = dTotal

        Return Format(mStateTaxAmount, objPrefs.DECIMAL_Amt)
    End Function
    Public Function TaxAmount() As Double
        Return FederalTaxAmount() + StateTaxAmount()
    End Function

    ''' <summary>
    ''' Fills in a payment amount only when none is set. A return refunds its total, capped at
    ''' TotalPaid less AvailableToRefund. A shipment asks for the unpaid balance, e.g. 120 total
    ''' with 50 paid gives 70. A return with an amount already set is reset to its total, capped at
    ''' AvailableToRefund.
    ''' </summary>
    Public Sub PreparePayment()
        mPayment.TranType = TranType
        If mPayment.PaymentAmount = 0 Then

            If TranType = NC_TranType.NC_TranType_CustReturn Then
                If TotalAmount() > (Me.Payment.TotalPaid - Me.Payment.AvailableToRefund) Then
                    mPayment.PaymentAmount = Me.Payment.TotalPaid - Me.Payment.AvailableToRefund
                Else
                    mPayment.PaymentAmount = TotalAmount()
                End If
            Else
                If (TotalAmount() - Me.Payment.TotalPaid) > 0 Then
                    mPayment.PaymentAmount = (TotalAmount() - Me.Payment.TotalPaid)
                End If
            End If


            If TranType = NC_TranType.NC_TranType_Shipping Then
                mPayment.Memo = "Ship Doc # " & Me.DocNo
            Else
                mPayment.Memo = "Customer Return # " & Me.DocNo
            End If

        Else
            If TranType = NC_TranType.NC_TranType_CustReturn Then
                mPayment.PaymentAmount = TotalAmount()
                If Me.Payment.PaymentAmount > Me.Payment.AvailableToRefund Then
                    mPayment.PaymentAmount = Me.Payment.AvailableToRefund
                End If
            End If
        End If

    End Sub
    Public Property IsShipped() As Boolean

        Get
            Return mIsShipped
        End Get
        Set(ByVal Value As Boolean)
            Dim bOpenedTrans As Boolean
            Dim SQLHelper As New SQLHelper, cn As SqlConnection = Nothing, trn As SqlTransaction = Nothing
            Dim sSQL As String
            Try
                ' The flag changes only on a loaded document and only when it differs.
                If mIsShipped <> Value And IsLoaded Then

                    If Value And CBool(objPrefs("SDDatedWhenShipped", False)) Then ShipDate = Date.Now
                    ' The document is saved first, so it stays saved even if the back-order or
                    ' stock checks below stop the change. Save still sees the old flag here.
                    If Me.Save() Then


                        ' Marking a shipment shipped needs every linked order to allow back orders
                        ' when lines are short, and needs stock to cover it unless AllowNegInv is
                        ' set.
                        If mTranType = NC_TranType.NC_TranType_Shipping And Value And HasSalesOrders() Then
                            If LineItems.HasBackOrder Then
                                If Not AllowBackOrders() Then
                                    Throw New Exception(GetErrorTextFromResource(555) & " Ship Doc cannot be marked as shipped because the sales order does not allow back orders. Shipdoc:set_IsShipped ")
                                End If
                            End If
                        End If
                        If mTranType = NC_TranType.NC_TranType_Shipping And Value Then
                            If Not CBool(objPrefs("AllowNegInv", False)) Then
                                LineItems.VerifyQuantity(Location, CShort(mFactor * -1), NC_CheckQtyType.NC_AvailableToShip, True, False, False, "")
                            End If
                        End If


                        ' Posting or removing the ledger entries and updating SDShipped share one
                        ' transaction, ISSHIPPED.
                        cn = SQLHelper.Connection
                        trn = cn.BeginTransaction("ISSHIPPED")
                        bOpenedTrans = True

                        mRecInfo.ModifiedDate = Now()
                        mRecInfo.ModifiedBy = Nlz(objUser("UserName"), "")
                        sSQL = ""

                        If Value Then
                            SQLHelper.ExecNonQuery("exec sp_RecordTransaction " & DocNo & "," & CInt(TranType), cn, trn, Nothing)
                        Else
                            SQLHelper.ExecNonQuery("exec sp_DeleteTransaction " & DocNo & "," & CInt(TranType), cn, trn, Nothing)

                        End If

                        sSQL = " UPDATE tblShipDoc SET SDShipped = " & CStr(Math.Abs(CShort(Value))) _
                        & ", SDModifiedBy=" & FixString(mRecInfo.ModifiedBy, -1) _
                        & ", SDLastModified=" & FixField(mRecInfo.ModifiedDate, NCFieldType.ncDatetime) _
                        & " WHERE SDID = " & mDocNo & " AND SDTranType=" & mTranType
                        SQLHelper.ExecNonQuery(sSQL, cn, trn, Nothing)


                        If bOpenedTrans Then
                            trn.Commit()
                            bOpenedTrans = False
                        End If

                        Dim adoHelper As SQLHelper = Nothing
                        Try
                            adoHelper = New SQLHelper

                            sSQL = UpdateItemAvailSQL(CInt(Value))

                            If sSQL <> "" Then
                                adoHelper.ExecNonQuery(sSQL)
                            End If

                        Catch ex As Exception
                            Log.Error(ex)
                            Logging.WriteToEventLog(ex.Message, "aoweb", EventLogEntryType.Information, "Application")
                        Finally
                            adoHelper.CloseConnection()

                        End Try
                        ' The flag changes in memory only after both the transaction and the
                        ' availability refresh have run.
                        mIsShipped = Value

                    End If

                End If

            Catch ex As Exception
                Log.Error(ex)
                If bOpenedTrans Then
                    trn.Rollback("ISSHIPPED")
                    bOpenedTrans = False
                End If
                Throw
            Finally
                SQLHelper.CloseConnection()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' True when at least one sales order linked to this document's lines has SOAllowBackOrder set.
    ''' </summary>
    Private Function AllowBackOrders() As Boolean
        Dim dst As New DataSet
        Dim sSQL As String
        Dim SQLHelper As New SQLHelper

        Try

            sSQL = "  SELECT TOP 1 tblSalesOrder.SOAllowBackOrder   FROM  tblSalesOrder INNER JOIN   tblShipDocItem ON tblSalesOrder.SOID = tblShipDocItem.SDISOILSOID AND  " _
                     & " tblSalesOrder.SOTranTypeID = tblShipDocItem.SDISOILSOTranTypeID   Where tblSalesOrder.SOAllowBackOrder = 1 and tblShipDocItem.SDISDTranTypeID = " & CStr(CInt(TranType)) _
                     & "  And tblShipDocItem.SDISDID =" & DocNo
            dst = SQLHelper.GetDataSet(sSQL, Nothing, Nothing, Nothing, True)

            Return DsTableHasRows(dst, 0)

        Catch ex As Exception
            Log.Error(ex)
            Throw
        Finally
            SQLHelper.CloseConnection()

        End Try
    End Function

    Friend Function UpdateItemAvailSQL(ByVal iStatus As Integer) As String
        Dim sSQL As String
        sSQL = GetItemString(LineItems, True)
        If sSQL <> "" Then
            ' A list of items longer than 4000 characters falls back to sp_RecalcAvail without
            ' arguments.
            If sSQL.Length > 4000 Then
                Return "exec sp_RecalcAvail "
            Else
                Return "exec sp_RecalcAvailWithParam " & FixField(sSQL, NCFieldType.ncString)
            End If

        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Loads available-to-ship figures for the lines at the current location, only for shipments
    ''' and only when not suppressed.
    ''' </summary>
    Public Sub ReloadAvailable()
        If SuppressAvailable Then Exit Sub
        If TranType <> NC_TranType.NC_TranType_Shipping Then Exit Sub

        With CType(App.Sessions(TicketField), SessionObjects)
            Dim sSQL As String = GetItemString(LineItems, False)
            GetAvailForObject(sSQL, NC_CheckQtyType.NC_AvailableToShip _
            , .objShare, objPrefs, Me.Location, LineItems, True)

        End With

    End Sub

    ''' <summary>
    ''' Saves this shipment, then builds a new customer return from sp_GetShipDocReturnInfo: one
    ''' line per returned line, optionally limited to the item IDs in ItemsList. Each return line
    ''' refers back to this document's line. Lots go into the default bin, and quantities are
    ''' pre-filled only when AutoFillOnReturning is on.
    ''' </summary>
    Public Function ReturnShipDoc(Optional ByVal ItemsList() As Integer = Nothing) As ShipDoc

        Dim i As FillLineItem = Nothing
        Dim oLine As FillLineItem = Nothing
        Dim oSD As New ShipDoc(TicketField, objPrefs, objFlds)
        Dim oDep As DependencyInfo
        Dim iLastLine As Long
        Dim NewQty As Double
        Dim SQLHelper As SQLHelper = Nothing
        If Me.TranType = NC_TranType.NC_TranType_CustReturn Then RaiseError(521, "ShipDoc:ReturnShipDoc", "")
        Try
            If Me.Save() Then

                SQLHelper = New SQLHelper(True)
                Dim rst As DataSet
                Dim row As DataRow
                rst = SQLHelper.GetDataSet(" exec sp_GetShipDocReturnInfo " & CStr(Me.DocNo) & "," & CInt(Me.mTranType), Nothing, Nothing, Nothing, True)
                If Not DsTableHasRows(rst, 0) Then Throw New Exception("There are no items to return.")

                With oSD
                    .AddNew(NC_TranType.NC_TranType_CustReturn)
                    .Customer = Customer
                    .ShipTo = ShipTo
                    .Location = Me.Location
                    Dim lcv As Integer
                    Dim bItemFound As Boolean
                    bItemFound = False
                    For Each row In rst.Tables(0).Rows

                        ' Rows of one shipment line arrive together; a new display order starts a
                        ' return line copied from the matching shipment line.
                        If iLastLine <> row("SDIDisplayOrder") Then
                            oLine = LineItems.Item(row("SDIDisplayOrder"))
                            If ItemsList Is Nothing Then
                                i = .LineItems.AddLine(row("SDISOILItemID"), "", 0, 0, 0, 0, False, 0)
                            Else
                                bItemFound = False
                                For lcv = 0 To ItemsList.Length - 1
                                    If oLine.ItemID = ItemsList(lcv) Then
                                        i = .LineItems.AddLine(row("SDISOILItemID"), "", 0, 0, 0, 0, False, 0)
                                        bItemFound = True
                                        Exit For
                                    End If

                                Next
                                ' A line whose item is not in ItemsList is skipped together with
                                ' its remaining rows, because iLastLine is not advanced for it.
                                If Not bItemFound Then
                                    Continue For
                                End If
                            End If
                            i.Description = oLine.Description

                            i.Cost = oLine.Cost
                            i.Price = oLine.Price
                            objFlds.CloneCustomFields(i.CustomFieldTable, oLine, i)

                            oDep.DocNo = Me.DocNo
                            oDep.ItemID = oLine.ItemID
                            oDep.LineNo = row("SDIDisplayOrder")
                            oDep.TranType = Me.TranType
                            oDep.ShipDate = ShipDate
                            i.OrderRef = oDep
                            iLastLine = row("SDIDisplayOrder")
                        End If
                        If Not IsDBNull(row("ILNoNumber")) Then

                            If CBool(objPrefs("AutoFillOnReturning", True)) Then

                                NewQty = GetDisplayQty(i.ConversionRate, row("SumLot"), 1)

                            Else
                                NewQty = 0

                            End If
                            i.FillBins.Item(i.FillBins.DefaultBin).Lots.AddLot(row("ILNoNumber"), "", Date.MinValue, NewQty, "", "", "", "", "", "", True, False, Nothing, Nothing)
                        Else
                            If CBool(objPrefs("AutoFillOnReturning", True)) Then
                                NewQty = GetDisplayQty(i.ConversionRate, row("SumLine"), 1)
                            Else
                                NewQty = 0

                            End If
                            i.Quantity = NewQty

                        End If

                    Next
                    ' The rate is copied after DiscountID because assigning the ID resets the rate
                    ' to the discount's default.
                    .Terms = Me.Terms
                    .SalesRep = Me.SalesRep
                    .Class_Renamed = Me.Class_Renamed
                    .DiscountID = Me.DiscountID
                    .ItemSalesTax = Me.ItemSalesTax


                    If .DiscountID <> 0 Then
                        .DiscountRate = Me.DiscountRate
                    End If
                    ' When this shipment's card payment was processed, the return's payment is
                    ' pointed at it for refunds. Its own transaction IDs, authorization and status
                    ' are cleared.
                    If mPayment.PaymentTranID <> "" Then
                        .Payment.SalesOrderRef = Me.DocNo
                        .Payment.TotalAuthorized = Me.Payment.TotalAuthorized
                        .Payment.AvailableToRefund = Me.Payment.AvailableToRefund
                        .Payment.TranType = NC_TranType.NC_TranType_CustReturn
                        .Payment.QBTxnID = ""
                        .Payment.PaymentTranID = ""
                        .Payment.SetAuthCode("")
                        .Payment.SetStatus()
                    End If
                End With
            End If
            Return oSD
        Catch ex As Exception
            Log.Error(ex)


            Throw New Exception("Return could not be created. The following error was encountered: " _
                & ex.Message & "ShipDoc #" & Me.DocNo & " has beed releoaded.")

        Finally
            ' Clearing oSD here does not affect the document already chosen by Return.
            oSD = Nothing
            If Not SQLHelper Is Nothing Then SQLHelper.CloseConnection()
        End Try

    End Function
    Public Property ASNSent() As Boolean
        Get
            Return mSDASNSent
        End Get
        Friend Set(ByVal Value As Boolean)
            mSDASNSent = Value
        End Set
    End Property
    Public Property IsEDIOrder() As Boolean
        Get
            Return mIsEDIOrder
        End Get
        Friend Set(ByVal Value As Boolean)
            mIsEDIOrder = Value
        End Set
    End Property
    Public Property DiscountIsTaxable() As Boolean
        Get
            Return mDiscountIsTaxable
        End Get
        Set(ByVal Value As Boolean)
            mDiscountIsTaxable = Value
        End Set
    End Property
    Public Property ShipIsTaxable() As Boolean
        Get

            Return mShipIsTaxable
        End Get
        Set(ByVal Value As Boolean)

            mShipIsTaxable = Value
        End Set
    End Property
    Public Property DiscountObject() As Discount
        Get

            Return mDiscount
        End Get
        Friend Set(ByVal Value As Discount)

            mDiscount = Value
        End Set
    End Property
    Public Property ShippingSalesTaxCode() As Integer
        Get

            Return mShipMethod.SalesTaxCodeObject.ID
        End Get
        Set(ByVal Value As Integer)
            ' Sets the shipping tax code and takes its taxable flag as is, without the customer
            ' adjustment SetTaxCode applies elsewhere.
            If Value <> mShipMethod.SalesTaxCodeObject.ID Then
                mShipMethod.SalesTaxCodeObject.ID = Value
                mShipIsTaxable = mShipMethod.SalesTaxCodeObject.IsTaxable
                mHasChanged = True
            End If
        End Set
    End Property
    Public Property DiscountSalesTaxCode() As Integer
        Get

            Return mDiscount.SalesTaxCodeObject.ID
        End Get
        Set(ByVal Value As Integer)

            ' Sets the discount tax code and takes its taxable flag as is, without the customer
            ' adjustment SetTaxCode applies elsewhere.
            If Value <> mDiscount.SalesTaxCodeObject.ID Then
                mDiscount.SalesTaxCodeObject.ID = Value
                mDiscountIsTaxable = mDiscount.SalesTaxCodeObject.IsTaxable
                mHasChanged = True
            End If
        End Set
    End Property

End Class
