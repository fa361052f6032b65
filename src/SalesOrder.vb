' Holds the header of a quote, sales order or RMA (ship date, ship-to, rep, approval, credit hold,
' payment and line items) and gates edits to it. Most setters pass the loaded flag, old value, new
' value and the shared mHasChanged dirty flag to ChangeVal and store its result. Permission-gated
' setters read fields of the assigned User and raise numbered errors through RaiseError. The
' ShipDate and ShipTo setters push header changes down into each line item's ship dates and
' ship-to entries, and roll back when an item already has several. TranType, ProcessPaymentOnSave
' and Locked touch mPayment, so Payment must be assigned before they are used.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient

<Serializable()> <System.Runtime.InteropServices.ProgId("SalesOrder_NET.SalesOrder")>
Partial Public Class SalesOrder
	''' <summary>
	''' Prefixes the location strings passed to RaiseError, for example "SalesOrder:IsApproved".
	''' </summary>
	Public Const MODNAME As String = "SalesOrder"
	Public Const DocumentNumber As String = "DocNo"

    Private mShipDate As Date
    Private mShipTo As Integer
    Private mSalesRep As Integer
    Private mClass As Integer
    Private mCustomerPO As String
    Private mDocDate As Date
    Private mMemo As String
    Private mPreparedBy As String
    Private mLocation As Integer
    Private mFOB As String
    Private mDocNo As Integer
    ''' <summary>
    ''' Passed to ChangeVal and gates the multiple-date and multiple-address checks in ShipDate and
    ''' ShipTo, so those checks run only once the order is loaded.
    ''' </summary>
    Private mIsLoaded As Boolean
    ''' <summary>
    ''' Dirty flag set directly by AllowBackOrder and IsCreditHold and handed to ChangeVal by the
    ''' other setters; ShipDate and ShipTo restore its earlier value when they reject a change.
    ''' </summary>
    Private mHasChanged As Boolean
    Private mReadOnly As Boolean
    ''' <summary>
    ''' Sign chosen by the TranType setter: -1 for RMA, 1 for quote and sales order.
    ''' </summary>
    Private mFactor As Short
    ''' <summary>
    ''' Cleared whenever a credit hold is placed, so a held order has to be approved again.
    ''' </summary>
    Private mIsApproved As Boolean
    Private mIsCreditHold As Boolean
    Private mShipAmount As Double
    Private mShipRate As Double
    Private mItemDiscountID As Integer
    Private mDiscountAmount As Double
    Private mDiscountRate As Double
    Private mAllowBackOrder As Boolean
    Private mProcessTried As Boolean
    Private mVerifyNCID As Boolean
    Private mIsNew As Boolean
    Private mHasMultipleLocations As Boolean
    Private mDiscount As Discount
    Private mTerms As Term
    Private mCustomer As Customer
	Private mPayment As Payment
    Private mRecInfo As RecordInfo
    Private mFX As aoCurrency
    Private mTranType As NCDataTypes.NC_TranType
    Private mItems As OrderLineItems
    Private mShipMethod As ShipMethod
    Private mobjPrefs As CompanyPreference
    Private mobjFlds As CustomFields
	Private mProcessPaymentOnSave As Boolean
	Private mReceivePaymentInQBOnSave As Boolean
	Private colCF As Collection
	Private mSourceRef As DependencyInfo
	''' <summary>
	''' Kept on the same transaction type as the order by the TranType setter.
	''' </summary>
	Private Nav As New Scroll
	Private mOneLoc As Boolean
	Private mDiscountIsByAmount As Boolean
    Private mItemSalesTax As ItemSalesTax
    Private mFedTaxableAmount As Double
	Private mFedTaxAmount As Double
	Private mStateTaxableAmount As Double
	Private mStateTaxAmount As Double
	Private mShipIsTaxable As Boolean
	Private mDiscountIsTaxable As Boolean
    Private objUser As User
    Public TicketField As String
    Private iTry As Short
    Public SuppressAvailable As Boolean
    Private mIsEDIOrder As Boolean
    ''' <summary>
    ''' Shared per thread, so every instance saving on a thread uses the same connection and transaction.
    ''' </summary>
    <ThreadStatic()> Private Shared SaveConn As SqlConnection
    ''' <summary>
    ''' Paired with SaveConn; as a ThreadStatic field it starts as Nothing on every thread that has
    ''' not set it.
    ''' </summary>
    <ThreadStatic()> Private Shared SaveTran As SqlTransaction

    ''' <summary>
    ''' Returns an empty string when no terms are set (ID below 1); otherwise it defers to
    ''' CheckPaymentIsValid with the term payment type, transaction type, order total and amount
    ''' paid, so mTerms and mPayment must both be set.
    ''' </summary>
    Friend Function PaymentIsValid() As String
        If mTerms.ID < 1 Then Return ""
        Return CheckPaymentIsValid(mTerms.TermPayment, TranType, TotalAmount, mPayment.TotalPaid)
    End Function

    Public Property User() As User
        Get
            Return Me.objUser
        End Get
        Set(ByVal value As User)
            Me.objUser = value
        End Set
    End Property

    Public ReadOnly Property objPrefs() As CompanyPreference
        Get
            Return mobjPrefs
        End Get
    End Property

    Public ReadOnly Property objFlds() As CustomFields
        Get
            Return mobjFlds
        End Get
    End Property

	''' <summary>
	''' ShippedStatus 1 keeps shipped documents, 0 keeps unshipped ones, and any other value, such
	''' as 2, leaves iWhere empty and returns all of them. The GROUP BY folds the item rows into one
	''' row per ship document.
	''' </summary>
	Public Function GetRelatedShipDocs(ByVal ShippedStatus As Byte, Optional ByVal db As ISQLHelper = Nothing) As DataTable
        Dim Sql As String
        Dim iWhere As String
		Dim bDispose As Boolean

		Try

			' Records whether this call owns the helper before db is replaced, so Finally disposes
			' only a helper created here, even when the query throws.
			bDispose = db Is Nothing
			iWhere = String.Empty
			If bDispose Then db = New SQLHelper
			If ShippedStatus = 1 Then
				iWhere = " And tblShipDoc.SDShipped <> 0 "
			ElseIf ShippedStatus = 0 Then
				iWhere = " And tblShipDoc.SDShipped = 0 "
			End If
			' DocNo and the numeric transaction type are formatted straight into the SQL text as
			' integers.
			Sql = String.Format("SELECT tblShipDoc.SDID, tblShipDoc.SDDate, " & _
			"tblShipDoc.SDShipDocRef, tblShipDoc.SDAmount, " & _
			"tblShipDoc.SDTargetTranID FROM  tblShipDocItem  " & _
			"INNER JOIN tblShipDoc  " & _
			"ON tblShipDocItem.SDISDID = tblShipDoc.SDID AND " & _
			"tblShipDocItem.SDISDTranTypeID = tblShipDoc.SDTranType " & _
			"WHERE tblShipDocItem.SDISOILSOID = {0} And tblShipDocItem.SDISOILSOTranTypeID = {1} {2} " & _
			" GROUP BY tblShipDoc.SDID, tblShipDoc.SDDate, tblShipDoc.SDShipDocRef, " & _
			"tblShipDoc.SDPaymentTypeID, tblShipDoc.SDAmount, tblShipDoc.SDTargetTranID, " & _
			" tblShipDoc.SDTargetTranType order by SDID", DocNo, Convert.ToInt32(TranType), iWhere)
			Return db.GetDataSet(Sql, Nothing, Nothing, Nothing, True).Tables(0)

		Finally
			If bDispose Then
				db.Dispose()
			End If
		End Try
	End Function
	''' <summary>
	''' Reports True whenever the payment already has a transaction ID, whatever the stored flag;
	''' the setter stores the flag unconditionally. Reading it needs a non-null Payment.
	''' </summary>
	Public Property ProcessPaymentOnSave() As Boolean
        Get
            If Payment.PaymentTranID <> "" Then
                Return True
            Else
                Return mProcessPaymentOnSave
            End If
        End Get
        Set(ByVal Value As Boolean)
            mProcessPaymentOnSave = Value
        End Set
    End Property
    ''' <summary>
    ''' Reports True whenever the payment is already InQB; otherwise it returns the stored flag.
    ''' </summary>
    Public Property ReceivePaymentInQBOnSave() As Boolean
        Get
            If Payment.InQB Then
                Return True
            Else
                Return mReceivePaymentInQBOnSave
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' The comparison uses the getter, so setting True while Payment.InQB is already true
            ' stores nothing; changes go through ChangeVal with the read-only argument False.
            If Value <> ReceivePaymentInQBOnSave Then
                mReceivePaymentInQBOnSave = ChangeVal(Me.IsLoaded, mReceivePaymentInQBOnSave, Value, mHasChanged, False, "")
            End If
        End Set
    End Property


    ''' <summary>
    ''' LinkedDocNo and LinkedDocTranType both read mSourceRef, which must be set before either is
    ''' used.
    ''' </summary>
    Public ReadOnly Property LinkedDocNo() As Integer
        Get
            Return mSourceRef.DocNo
        End Get
    End Property
    Public ReadOnly Property LinkedDocTranType() As NC_TranType
        Get
            Return mSourceRef.TranType
        End Get
    End Property
	Public ReadOnly Property RecordInfo() As RecordInfo
		Get
			Return mRecInfo
		End Get
	End Property

	Public ReadOnly Property TermPaymentType() As TermType
		Get
			Return mTerms.TermPayment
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

	Public ReadOnly Property ProcessTried() As Boolean
		Get
			Return mProcessTried
		End Get
	End Property

	''' <summary>
	''' Valid only for quotes; other types raise error 521. The getter returns True as soon as any
	''' line item is not cleared; if all are cleared, or there are none, it yields Boolean's default
	''' False.
	''' </summary>
	Public Property QuoteIsActive() As Boolean
		Get
			Dim n As Integer
			Dim Obj As OrderLineItem
			If mTranType <> NC_TranType.NC_TranType_Quote Then
				RaiseError(521, "SalesOrder:QuoteIsActive_Let", "")
			Else
				For n = 1 To LineItems.Count
					Obj = LineItems.Item(n)
					If Not Obj.IsCleared Then Return True
				Next
			End If
        End Get
        Set(ByVal value As Boolean)
            Dim Obj As OrderLineItem
            Dim str As String
            Dim iRet As Integer
            If mTranType <> NC_TranType.NC_TranType_Quote Then
                RaiseError(521, "SalesOrder:QuoteIsActive_Let", "")
            Else
                ' A non-empty result is the number of the sales order the quote became, which goes
                ' into the error message; in that case no item is changed.
                str = QuoteHasSalesOrder()
                If str <> "" Then
                    RaiseError(527, "SalesOrder:QuoteIsActive_Let", "Quote has already been converted to Sales Order# " & str)
                Else
                    For iRet = 1 To LineItems.Count
                        Obj = LineItems.Item(iRet)
                        ' Activating a quote un-clears every line and deactivating it clears every
                        ' line.
                        Obj.IsCleared = Not value
                    Next
                End If
            End If
        End Set
    End Property

    Public Property AllowBackOrder() As Boolean
        Get
            Return mAllowBackOrder
        End Get
        Set(ByVal Value As Boolean)
            ' Marks the order changed only on a real change, so assigning the current value leaves
            ' it clean.
            If mAllowBackOrder <> Value Then
                mAllowBackOrder = Value
                mHasChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirrors Payment.Processed and reads False when no payment is attached.
    ''' </summary>
    Public Property Locked() As Boolean
        Get
            If mPayment Is Nothing Then
                Return False
            Else
                Return mPayment.Processed
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Without a user or a payment the assignment is ignored silently.
            If Me.objUser Is Nothing Then Exit Property
            If mPayment Is Nothing Then Exit Property

            ' Locking is open to anyone; unlocking (Value False) needs both Admin and
            ' SOCanApprove, otherwise it is logged and error 524 is raised.
            If (Not Nlz(objUser("Admin"), False) OrElse Not Nlz(objUser("SOCanApprove"), 0)) AndAlso Not Value Then
                Logging.WriteToEventLog("SO:Locked", "aoweb", EventLogEntryType.Error, "Application")
                RaiseError(524, MODNAME & ":LetLocked", "Only Admins can unlock a transaction.")
            Else
                mPayment.Processed = Value
            End If
        End Set
    End Property

    Public Property Payment() As Payment
        Get
            Return mPayment
        End Get
		Set(ByVal Value As Payment)
			mPayment = Value
		End Set
	End Property

	''' <summary>
	''' Rebuilt by GetItemShipTosSummary on each read rather than cached; OrderShipDates below works
	''' the same way.
	''' </summary>
	Public ReadOnly Property SalesOrderShipTos() As ItemShipTos
		Get
			Return GetItemShipTosSummary(Me, TicketField, mobjPrefs, mobjFlds)
		End Get
	End Property

	Public ReadOnly Property OrderShipDates() As ItemShipDates
		Get
			Return GetItemShipDatesSummary(Me, TicketField, mobjPrefs, mobjFlds)
		End Get
	End Property

	''' <summary>
	''' True when any item ship date differs from the header ShipDate, or any of its ship-to entries
	''' differs from the header ShipTo.
	''' </summary>
	Private ReadOnly Property HasDifferingDatesTos() As Boolean
		Get
			Dim odate As New ItemShipDate(TicketField, mobjPrefs, mobjFlds)
			Dim oto As ItemShipTo
			For Each oItem As OrderLineItem In LineItems
				For Each odate In oItem.ShipDates
					If odate.ShipDate <> Me.ShipDate Then Return True
					For Each oto In odate.ShipToAddr
						If oto.ShipToAddr <> Me.ShipTo Then Return True
					Next
				Next
			Next
		End Get
	End Property

	Public ReadOnly Property HasOrderShipDates() As Boolean
		Get
			Return GetHasOrderShipDates(Me)
		End Get
	End Property

	Public ReadOnly Property HasOrderShipTos() As Boolean
		Get
			Return GetHasOrderShipTos(Me, TicketField, mobjPrefs, mobjFlds)
		End Get
	End Property

	''' <summary>
	''' The getter returns the stored flag; all the rules are in the setter.
	''' </summary>
	Public Property IsApproved() As Boolean
		Get
			Return mIsApproved
		End Get
		Set(ByVal Value As Boolean)
			Dim db As New SQLHelper
			Dim SQL As String
			Try
                ' When approval is not required the order is forced to approved, whatever Value
                ' is; Finally still closes the helper.
                If Not CBool(mobjPrefs("SORequireApproval", False)) Then
                    mIsApproved = True
                    Exit Property
                End If

                If Nlz(objUser("SOCanApprove"), False) Then
                    If mIsApproved <> Value Then
                        ' Saves pending edits first, and writes the approval only if that save
                        ' succeeds.
                        If Save() Then
                            mRecInfo.ModifiedDate = Now
                            mRecInfo.ModifiedBy = Nlz(objUser("UserName"), "")

                            ' CInt(True) is -1 in VB, so Math.Abs turns True into 1 and False into
                            ' 0 for SOApproved.
                            SQL = "UPDATE tblSalesOrder SET SOApproved = " & Math.Abs(CInt(Value)) & ", SOUserLastModified="
                            SQL = SQL & FixField(mRecInfo.ModifiedBy, NCFieldType.ncString) & ", SOLastModified="
                            SQL = SQL & FixField(mRecInfo.ModifiedDate, NCFieldType.ncDatetime) & _
                                    " WHERE SOID = " & mDocNo & " AND SOTranTypeID=" & mTranType
                            db.ExecNonQuery(SQL)
                            mIsApproved = Value
                        End If
                    End If
                Else
                    ' A user without SOCanApprove may assign the current value; only an actual
                    ' change is logged and raises 524.
                    If mIsApproved <> Value Then
                        Logging.WriteToEventLog("SO:IsApproved", "aoweb", EventLogEntryType.Error, "Application")
                        RaiseError(524, MODNAME & ":IsApproved", "")
                    End If
                End If
            Catch ex As Exception
                Throw
            Finally
                db.CloseConnection()
            End Try
        End Set
    End Property

    Public Property IsCreditHold() As Boolean
        Get
            Return mIsCreditHold
        End Get
        Set(ByVal Value As Boolean)
            ' Assigning the current value returns at once, before any permission check; a change
            ' needs ManageHolds.
            If mIsCreditHold = Value Then Exit Property
            If Nlz(objUser("ManageHolds"), False) Then
                mHasChanged = True
                If Value Then mIsApproved = False
                mIsCreditHold = Value
            Else
                If mIsCreditHold <> Value Then
                    Logging.WriteToEventLog("SO:IsCreditHold", "aoweb", EventLogEntryType.Error, "Application")
                    RaiseError(524, MODNAME & ":IsCreditHold", "")

                End If
            End If
        End Set
    End Property

    Public ReadOnly Property IsNewRecord() As Boolean
        Get
            Return mIsNew
        End Get
    End Property
    Public Property LineItems() As OrderLineItems
        Get
            Return mItems
        End Get
        Set(ByVal value As OrderLineItems)
            mItems = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts only quote, sales order and RMA; any other type raises 521 and leaves the order
    ''' unchanged. mPayment must be non-null here.
    ''' </summary>
    Public Property TranType() As NC_TranType
        Get
            Return mTranType
        End Get
        Set(ByVal Value As NC_TranType)
            Select Case Value
                Case NC_TranType.NC_TranType_Quote,
                  NC_TranType.NC_TranType_SalesOrder,
                  NC_TranType.NC_TranType_RMA
                    mTranType = Value
                    Nav.TranType = Value
                    mPayment.TranType = Value
                    If Value = NC_TranType.NC_TranType_RMA Then
                        mFactor = -1
                    Else
                        mFactor = 1
                    End If
                Case Else
                    RaiseError(521, MODNAME & ":TranType", "")
            End Select
        End Set
    End Property

    Public Property ShipDate() As Date
        Get
            Return mShipDate
        End Get
        Set(ByVal Value As Date)
            ' The old date and dirty flag are kept so a rejected change can be rolled back
            ' completely.
            Dim dt As Date = mShipDate
            Dim oldChg As Boolean = mHasChanged
            ' FormatDateTime with ShortDate drops the time part before the value is stored.
            mShipDate = ChangeVal(mIsLoaded, mShipDate, FormatDateTime(Value, DateFormat.ShortDate), mHasChanged, mReadOnly, "ShipDate_Let")
            Dim blockFlag As Boolean
            ' Once loaded, a changed date is refused when any item has more than one ship date,
            ' because those dates must be edited one by one.
            If mIsLoaded And (Value <> dt) Then
                For Each oItem As OrderLineItem In mItems
                    If oItem.ShipDates.Count > 1 Then
                        blockFlag = True
                        Exit For
                    End If
                Next
            End If
            If blockFlag Then
                mShipDate = dt
                mHasChanged = oldChg
                RaiseError(544, MODNAME & ":ShipDate_Let", "One or more items have multiple ship dates which must be edited individually.")
            Else
                If Value <> dt AndAlso mItems IsNot Nothing Then
                    For Each oItem As OrderLineItem In mItems
                        For Each odate As ItemShipDate In oItem.ShipDates
                            ' Only item dates equal to the old header date move. If the header
                            ' goes from day A to day B, an item dated A moves to B with its
                            ' ship-to entries, while an item dated C stays.
                            If odate.ShipDate = dt Then
                                oItem.ShipDates.ReAdd(mShipDate, odate, odate.ShipToAddr, True, Nothing)
                            End If
                        Next
                    Next
                End If
            End If

        End Set
    End Property

    Public Property ShipTo() As Integer
        Get
            Return mShipTo
        End Get
        Set(ByVal Value As Integer)
            Dim oti As ItemShipTo
            Dim nti As ItemShipTo
            Dim oItem As OrderLineItem
            Dim odate As ItemShipDate
            Dim dt As Integer = mShipTo
            ' Kept with the old ShipTo so a rejected change can be rolled back.
            Dim oldChg As Boolean = mHasChanged
            mShipTo = ChangeVal(mIsLoaded, mShipTo, Value, mHasChanged, mReadOnly, "ShipTo_Let")
            Dim blockFlag As Boolean
            If mIsLoaded And (Value <> dt) Then
                ' Exit For leaves only the inner loop, hence the second blockFlag check after it.
                For nItem As Integer = 1 To mItems.Count
                    oItem = mItems(nItem)
                    For nDate As Integer = 1 To oItem.ShipDates.Count
                        odate = oItem.ShipDates(nDate)
                        If odate.ShipToAddr.Count > 1 Then
                            blockFlag = True
                            Exit For
                        End If
                    Next
                    If blockFlag Then Exit For
                Next
            End If
            If blockFlag Then
                mShipTo = dt
                mHasChanged = oldChg
                RaiseError(544, MODNAME & ":ShipTo_Let", "One or more items have multiple ship-to addresses which must be edited individually.")
            Else
                If Value <> dt Then
                    For nItem As Integer = 1 To mItems.Count
                        oItem = mItems(nItem)
                        For nDate As Integer = 1 To oItem.ShipDates.Count
                            odate = oItem.ShipDates(nDate)
                            ' Each ship date is known here to have at most one ship-to entry, so
                            ' only the first is compared and replaced.
                            oti = odate.ShipToAddr.Item2(1)
                            If oti.ShipToAddr <> Value Then
                                nti = New ItemShipTo
                                nti.Parent = oti.Parent
                                With nti
                                    .HasChanged = True
                                    ' Plain items and configurable BOMs copy QtyOrdered; other kit
                                    ' lines copy KitQty and KitQtyPer instead. QtyShipped is
                                    ' carried over in both cases.
                                    If oItem.KitID = 0 Or oItem.IsConfigurableBOM Then
                                        .QtyOrdered = oti.QtyOrdered
                                    Else
                                        .KitQty = oti.KitQty
                                        .KitQtyPer = oti.KitQtyPer
                                    End If
                                    .QtyShipped = oti.QtyShipped
                                    .ShipToAddr = Value
                                End With
                                odate.ShipToAddr.ReAdd(nti, oti)
                            End If
                        Next
                    Next

                    '''''added to update taxes for Shipping Address''''
                    If Customer > 0 Then

                        ' Reloading taxes, location and custom fields needs mCustomer loaded with
                        ' the new address.
                        Dim addr As Address = mCustomer.LoadCustomerAddress(Value)
                        ' The address supplies the tax code only when the QBVer preference is
                        ' "US", which is also its default.
                        If mobjPrefs("QBVer", "US") = "US" Then ItemSalesTax = CInt(addr.ItemSalesTaxRef)
                        ' Both taxable flags are reset here and worked out again below from the
                        ' ship method and discount tax codes.
                        mShipIsTaxable = False
                        mDiscountIsTaxable = False
                        'Fix for bug 2883 
                        UpdateItemTaxes()
                        LineItems.HasChanged = True

                        ' A zero LocationID keeps the current location.
                        If addr.LocationID <> 0 Then
                            Location = CInt(addr.LocationID)
                        End If

                        If LineItems.Count > 0 Then
                            LineItems(1).HasChanged = True
                        End If

                        If mShipMethod.ID <> 0 And mShipMethod.ItemID <> 0 Then
                            mShipMethod.SalesTaxCodeObject.ID = GetItemTaxCode(mShipMethod.ItemID)
                            mShipIsTaxable = mShipMethod.SalesTaxCodeObject.IsTaxable
                            mShipIsTaxable = SetTaxCode(mShipMethod.SalesTaxCodeObject, CustomerObject, mShipIsTaxable, mobjPrefs)
                        End If
                        If mDiscount.ID <> 0 Then
                            mDiscountIsTaxable = SetTaxCode(mDiscount.SalesTaxCodeObject, CustomerObject, mDiscountIsTaxable, mobjPrefs)
                        End If

                        objFlds.CopyCustomFields(addr.CustomFieldTable, addr, CustomFieldTable, Me)

                    End If
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Matches on Title; every match assigns ShipTo, so if several titles match, the last one wins.
    ''' </summary>
    Public Sub SetShipTo(ByVal address As Address)
        For Each ad As Address In CustomerObject.ShippingAddresses
            If ad.Title = address.Title Then
                Me.ShipTo = ad.ID
            End If
        Next

        ' The address is added to the customer only when nothing matched and ShipTo is still 0; an
        ' order with an existing non-zero ShipTo and no match keeps it unchanged.
        If Me.ShipTo = 0 Then  'Save the new shipping address to the customer
            Me.ShipTo = CustomerObject.ShippingAddresses.Add(address).SeqNum
        End If

    End Sub
    ''' <summary>
    ''' Does nothing when the EnableSalesTax preference is false (default True). Each item's tax
    ''' code is reset, reloaded from the item's default code, and then adjusted for the customer by
    ''' SetTaxCode.
    ''' </summary>
    Private Sub UpdateItemTaxes()
        Dim oItem As OrderLineItem
        If mobjPrefs.GetBooleanValue("EnableSalesTax", True) Then
            For Each oItem In LineItems
                oItem.SalesTaxCodeObject.ID = 0
                oItem.SalesTaxCodeObject.ID = 0
                oItem.SalesTaxCodeObject.ID = GetItemTaxCode(oItem.ItemID)
                oItem.IsTaxable = oItem.SalesTaxCodeObject.IsTaxable
                oItem.IsTaxable = SetTaxCode(oItem.SalesTaxCodeObject, CustomerObject, oItem.IsTaxable, mobjPrefs)
            Next
        End If
    End Sub

    Public Property SalesRep() As Integer
        Get
            Return mSalesRep
        End Get
        Set(ByVal Value As Integer)
            ' The And is evaluated in full, so objUser must be set even when the rep does not
            ' change. A change needs CanEditDefault, which counts as True when it is missing;
            ' without it, error 583 is raised.
            If Not Value = mSalesRep And Not Nlz(objUser("CanEditDefault"), True) Then
                RaiseError(583, MODNAME & ":SalesRep_Let", "")
            Else
                mSalesRep = ChangeVal(mIsLoaded, mSalesRep, Value, mHasChanged, mReadOnly, "SalesRep_Let")
            End If
        End Set
    End Property

End Class
