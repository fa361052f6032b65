' Holds the sales order's header properties, many of which check permissions, length limits or
' preferences before storing a value. Most setters pass the loaded flag, the old value, the new
' value, mHasChanged, mReadOnly and a tag to ChangeVal and store what it returns. Several setters
' raise error 583 when a user whose CanEditDefault flag is false tries to change a defaulted
' value. Setting Customer updates terms, ship method, sales rep, tax and ship-to from the chosen
' customer. Reading Amount also recalculates the discount, and ShipAmount recalculates from the
' ship method when it is flagged changed, so TotalAmount is built from fresh values.
Imports log4net
Imports System.Configuration
Imports System.Data.SqlClient

Partial Public Class SalesOrder
#Region "Member Variables"

#End Region
#Region "Public Properties"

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
			' Nlz treats a missing CanEditDefault as allowed. Assigning the current terms value
			' again always passes, even without permission.
			If Not Value = mTerms.ID And Not Nlz(objUser("CanEditDefault"), True) Then
				RaiseError(583, "SalesOrder:Terms_Let", "")
			Else
				mTerms.ID = ChangeVal(mIsLoaded, mTerms.ID, Value, mHasChanged, mReadOnly, "Terms_Let")
			End If
		End Set
	End Property

	Public Property CustomerPO() As String
		Get
			Return mCustomerPO
		End Get
		Set(ByVal Value As String)
			' An unchanged value skips all work, so assigning a PO again does not rerun the
			' uniqueness query. If CheckFieldLen rejects a value longer than 50, nothing is
			' stored.
			If Not mCustomerPO = Value Then
				Using dal As New SQLHelper
					If CheckFieldLen("CustomerPO", Value, 50, MODNAME) Then
						' Uniqueness is enforced only when the UniqueCustPO preference is on, the
						' PO is non-empty and the order is a sales order. The query is scoped to
						' the customer, so a customer must be chosen first.
						If CBool(objPrefs("UniqueCustPO", False)) And Not Value = "" And Me.TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder Then
							If Me.Customer = 0 Then RaiseError(527, "CustomerPO_Let", "The customer po is required to be unique for a given customer. Please select a customer and then enter the customer po")
							Dim rs As New DataSet
							rs = dal.GetDataSet("SELECT SOID FROM tblSalesOrder WHERE SOCustomerID = @CustomerID" & _
												" AND SOCustomerPO = @CustomerPO", Nothing, Nothing, _
												New SqlParameter() {New SqlParameter("@CustomerID", Me.Customer), New SqlParameter("@CustomerPO", Value)}, True)
							If rs.Tables(0).Rows.Count > 0 Then
								' A match on this order's own number is accepted. Only the first
								' returned row is compared: PO "A1" saved on SO 100 is accepted
								' while DocNo is 100 and rejected, naming 100, when DocNo is 101.
								If rs.Tables(0).Rows(0).Item("SOID") <> DocNo Then
									RaiseError(527, "CustomerPO_Let", "This Customer PO has already been entered for Sales Order # " & rs.Tables(0).Rows(0).Item("SOID"))
								End If
							End If
							rs = Nothing
						End If
						mCustomerPO = ChangeVal(mIsLoaded, mCustomerPO, Value, mHasChanged, mReadOnly, "CustomerPO_Let")
					End If
				End Using
			End If
		End Set
	End Property

	Public Property Customer() As Integer
		Get
			Return mCustomer.ID
		End Get
		Set(ByVal Value As Integer)
			Dim oldPriceID As Integer

			' Nothing happens unless the order is loaded and the id differs, so an assignment
			' before loading is not stored. Lines spread over several locations block any customer
			' change.
			If Not Value = mCustomer.ID And IsLoaded Then
				If LineItems.HasMultipleLocations() Then RaiseError(544, "Customer_Let", "")
				'temporarily store the current customer price level
				oldPriceID = mCustomer.PriceID

				' An id of zero replaces the customer with a blank object, and none of the
				' defaults below are applied.
				If Value = 0 Then
					mCustomer = New Customer(TicketField, mobjPrefs, mobjFlds)
				Else
					Dim newCustomer As New Customer(TicketField, mobjPrefs, mobjFlds)
					newCustomer.Load(Value, False)
					' A user linked to a sales rep may only pick customers with the same
					' SalesRepRef. The check runs after the new customer loads but before
					' mCustomer is replaced.
					If Nlz(objUser("SalesRepID"), 0) <> 0 _
						And Nlz(objUser("SalesRepID"), 0) <> newCustomer.SalesRepRef Then
						RaiseError(553, "Customer_Let", "Sales reps can only select their own customers. Please set the default Sales Rep in the Customer List.")
					End If
					mCustomer = newCustomer
					' The currency is reloaded for the new customer while FX has no parent, and
					' the parent is set again afterwards.
					mFX.Parent = Nothing 'reset
					mFX.LoadByNameID(NCDataTypes.NC_AddressType.NC_AddType_Customer, mCustomer.ID)
					mFX.Parent = Me

					Dim cf As New CustomFields
					cf.CopyCustomFields(mCustomer.CustomFieldTable, mCustomer, CustomFieldTable, Me)
					'ship method needs to be defaulted if the customer changes
					mShipMethod.ID = mCustomer.ShipMethodRef

					' These defaults are written straight to the fields, bypassing the
					' CanEditDefault checks in the Terms and ItemSalesTax setters. Item sales tax
					' is copied only for the US QBVer preference.
					mTerms.ID = mCustomer.TermsRef
					With mCustomer
						mSalesRep = .SalesRepRef
						mIsCreditHold = .IsCreditHold
						If mobjPrefs("QBVer", "US") = "US" Then ItemSalesTax = .ItemSalesTaxRef
					End With

					'always use the default address when the customer changes
					'Apparently QB resets the ship-to value to the default when the customer changes
					mShipTo = mCustomer.ShippingAddresses.DefaultAddress.SeqNum
					' The payment follows the new customer. mHasChanged is set directly because
					' none of these assignments go through ChangeVal.
					mPayment.CustomerID = Value
					mHasChanged = True
				End If
			End If

		End Set
	End Property

	Public Property CustomerObject() As Customer
		Get
			Return mCustomer
		End Get
		Set(ByVal Value As Customer)
			' Unlike Customer, this replaces the object with no defaults, checks or change flag.
			mCustomer = Value
		End Set
	End Property

	Public Property OrderDate() As Date
		Get
			Return mDocDate
		End Get
		Set(ByVal Value As Date)
			mDocDate = ChangeVal(mIsLoaded, mDocDate, Value, mHasChanged, mReadOnly, "DocDate_Let")
		End Set
	End Property

	Public Property Memo() As String
		Get
			Return mMemo
		End Get
		Set(ByVal Value As String)
			If CheckFieldLen("Memo", Value, 255, "Memo_Let") Then
				mMemo = ChangeVal(mIsLoaded, mMemo, Value, mHasChanged, mReadOnly, "Memo_Let")
			End If
		End Set
	End Property

	Public Property PreparedBy() As String
		Get
			Return mPreparedBy
		End Get
		Set(ByVal Value As String)
			If CheckFieldLen("Prepared By", Value, 30, "PreparedBy_Let") Then
				mPreparedBy = ChangeVal(mIsLoaded, mPreparedBy, Value, mHasChanged, mReadOnly, "PreparedBy_Let")
			End If
		End Set
	End Property

	Public ReadOnly Property ItemSalesTaxRate() As Double
		Get
			' ItemSalesTaxRate and TaxRate return the same rate and both raise 549 unless QBVer is
			' US.
			If objPrefs("QBVer", "US") <> "US" Then RaiseError(549, "SalesOrder:ItemSalesTaxRate_Get", "Non-US versions of QuickBooks do not have Item Sales Taxes.")
			Return mItemSalesTax.TaxRate
		End Get
	End Property

	Public Property ItemSalesTax() As Integer
		Get
			Return mItemSalesTax.ID
		End Get
		Set(ByVal Value As Integer)
			Dim usr As User
			' This setter reads the user from the session keyed by TicketField instead of using
			' objUser.
			Dim cn As SessionObjects = App.Sessions(TicketField)
			usr = cn.objUser

			If objPrefs("QBVer", "US") <> "US" Then
				RaiseError(549, "SalesOrder:ItemSalesTaxRate_Get", "Non-US versions of QuickBooks do not have Item Sales Taxes.")
			ElseIf Not Value = mItemSalesTax.ID And Not Nlz(usr("CanEditDefault"), True) Then
				RaiseError(583, "SalesOrder:ItemSalesTax_Let", "")
			Else
				mItemSalesTax.ID = ChangeVal(mIsLoaded, mItemSalesTax.ID, Value, mHasChanged, mReadOnly, MODNAME)
			End If
		End Set
	End Property

	Public ReadOnly Property TaxRate() As Double
		Get
			If objPrefs("QBVer", "US") <> "US" Then RaiseError(549, "SalesOrder:ItemSalesTaxRate_Get", "Non-US versions of QuickBooks do not have Item Sales Taxes.")
			Return mItemSalesTax.TaxRate
		End Get
	End Property

	Public Property ShipMethod() As Integer
		Get
			Return mShipMethod.ID
		End Get
		Set(ByVal Value As Integer)
			If Not mShipMethod Is Nothing Then
				If Not Value = mShipMethod.ID Then
					'set ship price to 0 then restore if FX is the same
					Dim amt As Double
					If Not Value = mShipMethod.ID AndAlso Not Nlz(objUser("CanEditDefault"), True) Then
						RaiseError(583, "SalesOrder:ShipMethod_Let", "")
					Else
						' The current amount is kept when it was overridden or differs from the
						' method's price, otherwise zero. Reading ShipAmount here may first
						' recalculate it.
						If mShipMethod.Override Or Not (ShipAmount = mShipMethod.Price) Then
							amt = mShipAmount
						Else
							amt = 0
						End If
						mShipMethod.ID = Value
						If mShipMethod.ID = 0 Then
							mShipAmount = 0
						Else
							' When the exchange rate is 1, mShipAmount is not set here. HasChanges
							' below makes the next ShipAmount read recalculate it from the new
							' method.
							If Not FX.ExchangeRate = 1 Then
								mShipMethod.Price = GetDisplayFX(mShipMethod.Price, mFX.ExchangeRate)
								mShipAmount = mShipMethod.Price
							End If
						End If
						mShipIsTaxable = False
						' Shipping is taxable only for a method with an item. SetTaxCode can then
						' adjust that for the customer.
						If mShipMethod.ID <> 0 And mShipMethod.ItemID <> 0 Then
							mShipIsTaxable = mShipMethod.SalesTaxCodeObject.IsTaxable
							mShipIsTaxable = SetTaxCode(mShipMethod.SalesTaxCodeObject, CustomerObject, mShipIsTaxable, mobjPrefs)
						End If
						mShipMethod.HasChanges = True
						If Not mShipMethod.ItemID = 0 Then
							' A kept amount is restored on the new method when it has an item.
							' Example: old price 10 typed over as 15 gives amt 15, and switching
							' to a method priced 12 leaves 15.
							If amt > 0 Then mShipAmount = amt
						End If
						mHasChanged = True
					End If
				End If
			End If
		End Set
	End Property

	Public Property Location() As Integer
		Get
			Return mLocation
		End Get
		Set(ByVal Value As Integer)
			Dim reload As Boolean

			' Only a real change on a loaded order triggers the work below.
			If Not mLocation = Value And mIsLoaded Then
				mLocation = ChangeVal(mIsLoaded, mLocation, Value, mHasChanged, mReadOnly, "Location_Let")
				reload = True
			End If

			If reload And LineItems.Count > 0 Then
				'if the FS version and the Sales Order shipfrom
				'transactions setting are to be applied to the WOLoc, make sure this item gets a WOLoc setting too
				If CBool(mobjPrefs("WOLocIsSOShipFrom", False)) And Not Value = 0 Then
					For Each item As OrderLineItem In LineItems
						If item.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_BOM Or item.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job Then
							item.WOLoc = Value
						End If
					Next
				End If
				ReloadAvailable()
			End If
		End Set
	End Property
	Public Property DocNo() As Integer
		Get
			Return mDocNo
		End Get
		Set(ByVal Value As Integer)
			' Zero on a new order (mDocNo 0) allocates the next number. Zero on an existing order,
			' or a negative value, raises 554, and a taken number raises 537.
			If Value = 0 And mDocNo = 0 Then
				mDocNo = GetNextDocNo(mTranType, Nothing, Nothing)
			ElseIf Value <= 0 Then
				RaiseError(554, "SalesOrderDocNo_Let", "")
			Else
				' Exit Property also skips the update of Nav.LastDocNo below.
				If Value = mDocNo Then Exit Property
				If mDocNo <> Value Then
					If IsUniqueDocNo(mTranType, Value, False, Nothing, Nothing) Then
						mDocNo = ChangeVal(mIsLoaded, mDocNo, Value, mHasChanged, mReadOnly, "DocNo_Let")
					Else
						RaiseError(537, "SalesOrderDocNo_Let", "")
					End If
				End If
			End If
			Me.Nav.LastDocNo = mDocNo
		End Set
	End Property
	Public Property FOB() As String
		Get
			Return mFOB
		End Get
		Set(ByVal Value As String)
			' The CanEditDefault check runs before the 50-character length check.
			If Not Value = mFOB And Not Nlz(objUser("CanEditDefault"), True) Then
				RaiseError(583, "SalesOrder:FOB_Let", "")
			Else
				If CheckFieldLen("FOB", Value, 50, "FOB_Let") Then
					mFOB = ChangeVal(mIsLoaded, mFOB, Value, mHasChanged, mReadOnly, "FOB_Let")
				End If
			End If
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
			Dim appr As Boolean
			' Approval locks the order only when SORequireApproval is on.
			If objPrefs("SORequireApproval", False) Then appr = mIsApproved
			If Not IsDBNull(objUser("NCUserID")) Then
				' mReadOnly is recomputed on every read, and the setters pass it to ChangeVal. And
				' binds tighter than Or, so the order is read-only without FULL permission, with a
				' processed non-void payment, or when approved.
				mReadOnly = (Not objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_SalesOrder, NCDataTypes.AccessLevel.FULL) _
								Or mPayment.Processed And Not mPayment.PaymentTranType = NCDataTypes.CCTranType.Void) _
						Or appr
			Else
				mReadOnly = (mPayment.Processed And Not mPayment.PaymentTranType = NCDataTypes.CCTranType.Void) Or appr
			End If
			Return mReadOnly
		End Get
	End Property

	Public Property HasChanged() As Boolean
		Get
			' Returns True if the order or any child (lines, discount, ship method, payment) has
			' changes, otherwise the default False. Setting False delegates to ResetHasChanged.
			If mHasChanged Then
				Return True
			ElseIf Not LineItems Is Nothing Then
				If LineItems.HasChanged Then Return True
			End If
			If Not mDiscount Is Nothing Then
				If mDiscount.HasChanges Then Return True
			End If
			If Not mShipMethod Is Nothing Then
				If mShipMethod.HasChanges Then Return True
			End If
			If Not mPayment Is Nothing Then
				If mPayment.HasChanged Then Return True
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Value Then
				mHasChanged = Value
			Else
				ResetHasChanged(Value)
			End If
		End Set
	End Property

	Public ReadOnly Property Amount(Optional ByVal RecalcDisc As Boolean = True) As Decimal
		Get
			Dim l As Integer
			' Sums QtyOrdered × Price over the 1-based lines, e.g. 2×10 + 1×5 = 25.
			For l = 1 To LineItems.Count
				With LineItems(l)
					Amount += .QtyOrdered * .Price
				End With
			Next l
			If RecalcDisc Then
				' The discount keeps whichever side was set last: rate 0.1 gives an amount of 2.5,
				' while a fixed amount of 5 gives a rate of 0.2. An empty order gives rate 0
				' instead of dividing by zero.
				If Not mDiscountIsByAmount Then
					mDiscountAmount = Amount * mDiscountRate
				Else
					If Amount <> 0 Then
						mDiscountRate = mDiscountAmount / Amount
					Else
						mDiscountRate = 0
					End If
				End If
			End If
			Return Format(Amount, mobjPrefs.DECIMAL_Amt)
		End Get
	End Property

	Public ReadOnly Property OpenAmount(Optional ByVal ForceBackOrder As Boolean = False) As Decimal
		Get
			For Each lnitem As OrderLineItem In LineItems
				' Uses BackOrder × PriceSave, or with ForceBackOrder ordered minus shipped, with
				' zero for cleared lines. Ordered 10, shipped 4, PriceSave 3 adds 18.
				OpenAmount += (If(ForceBackOrder, If(lnitem.IsCleared, 0, lnitem.QtyOrdered - lnitem.QtyShipped), lnitem.BackOrder) * lnitem.PriceSave)
			Next
		End Get
	End Property

	Public ReadOnly Property HasSubForms() As Boolean
		Get
			For Each lnitem As OrderLineItem In LineItems
				' True when any line has more than one ship date or any ship date has more than
				' one ship-to address.
				If lnitem.ShipDates.Count > 1 Then Return True
				For Each sdate As ItemShipDate In lnitem.ShipDates
					If sdate.ShipToAddr.Count > 1 Then Return True
				Next
			Next
		End Get
	End Property

	Public Property ShipAmount() As Double
		Get
			If mShipMethod.HasChanges Then
				' Only runs when the method is flagged changed: the flat price applies when there
				' are no price tiers or it was overridden, otherwise GetSubPrice is applied to the
				' amount after discount. Clearing the flag makes later reads reuse mShipAmount.
				If mShipMethod.Prices.Count = 0 Or mShipMethod.Override Then
					mShipAmount = mShipMethod.Price
				Else
					mShipAmount = mShipMethod.GetSubPrice(Amount - mDiscountAmount)
				End If
				mShipMethod.HasChanges = False
			End If
			Return Format(mShipAmount, mobjPrefs.DECIMAL_Amt)
		End Get
		Set(ByVal Value As Double)
			Dim currPrice As Double
			currPrice = mShipMethod.Price
			If Not Value = currPrice Then
				' A price can only be set on a ship method that has an item. A different price
				' marks the method as overridden.
				If mShipMethod.ItemID = 0 Then RaiseError(526, "SalesOrder:ShipMethod_Let", "To assign a price to a ship method, it must be associated with an item. Close the sales order, open the Ship method list and assign it to an item. ")
				mShipMethod.Price = ChangeVal(Me.IsLoaded, mShipMethod.Price, Value, mHasChanged, False, "")
				mShipMethod.Override = Not (currPrice = Value)
				mShipRate = Value / Amount
			End If
		End Set

	End Property

	Public Property ShipRate() As Double
		Get
			' Returns 0 when Amount is not positive.
			Return If(Amount > 0, ShipAmount / Amount, 0)
		End Get
		Set(ByVal Value As Double)
			mShipRate = Value
			' Amount 200 at rate 0.05 sets both the amount and the method price to 10.
			mShipAmount = Amount * Value
			mShipMethod.Price = Amount * Value
		End Set
	End Property

	Public ReadOnly Property TotalAmount() As Double
		Get
			' Amount is evaluated first, so the discount is recalculated before DiscountAmount is
			' read.
			Return Amount - DiscountAmount + ShipAmount + TaxAmount()
		End Get
	End Property

	Public Property DiscountRate() As Double
		Get
			Return mDiscountRate
		End Get
		Set(ByVal Value As Double)
			' Ignored until the order is loaded. A discount code is required first, and the rate
			' must be between 0 and 1.
			If mIsLoaded Then
				If mDiscount.ID = 0 Then
					RaiseError(526, "SalesOrder:DiscountRate_Let", "Please select a discount code first.")
				ElseIf Value < 0 Then
					RaiseError(531, "SalesOrder:DiscountRate_Let", "")
				ElseIf Value > 1 Then
					RaiseError(531, "SalesOrder:DiscountRate_Let", "The discount rate would make the total negative.")
				Else
					mHasChanged = True
					mDiscountRate = Value
					mDiscountAmount = Amount * Value
					mDiscountIsByAmount = False
				End If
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
			If Not Value = mDiscount.ID Then
				' A new code brings its own rate and taxability and switches the discount back to
				' rate mode. SetTaxCode adjusts taxability for the customer when the code is
				' nonzero.
				mDiscount.ID = Value
				mDiscountRate = mDiscount.Rate
				mDiscountAmount = Amount * mDiscountRate
				mDiscountIsByAmount = False
				mDiscountIsTaxable = mDiscount.IsTaxable
				mDiscount.HasChanges = True
				If mDiscount.ID <> 0 Then mDiscountIsTaxable = SetTaxCode(mDiscount.SalesTaxCodeObject, CustomerObject, mDiscountIsTaxable, mobjPrefs)
				mHasChanged = True
			End If
		End Set
	End Property

#End Region
End Class
