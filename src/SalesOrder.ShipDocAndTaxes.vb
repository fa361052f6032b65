' Extends the sales order with shipping, quote conversion, tax and payment logic. PrepareShipDoc
' saves the order, then either reloads an existing shipping document found by a stored procedure
' or builds a new one from the order header. It then adds a fill line for each outstanding order
' quantity that matches one ship date, ship-to and location. ConvertQuoteToSalesOrder turns a
' quote into an unsaved new sales order in place. FederalTaxAmount and StateTaxAmount return
' cached amounts for saved, unchanged records, and otherwise recompute the amounts and store them
' again; TaxAmount adds the two.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Web.HttpContext
Imports System.Data.SqlClient

Partial Public Class SalesOrder

    ''' <summary>
    ''' Throws if the order is unapproved or on credit hold, and returns Nothing if Save fails, so
    ''' callers must handle both outcomes. The result is a document whose new lines carry an
    ''' OrderRef that ties each one back to this order's line, ship date and ship-to.
    ''' </summary>
    Public Function PrepareShipDoc(ByRef ForShipDate As Date, ByRef ForShipTo As Integer, ByRef ForLocation As Integer) As ShipDoc

        Dim objShpDoc As ShipDoc
        Dim i As Integer
        Dim lngItem As Long
        Dim objOrderLineItem As OrderLineItem
        Dim objFillLine As FillLineItem
        Dim objItemShipDate As ItemShipDate
        Dim objShipTo As ItemShipTo
        Dim strExistingDocNo As String
        Dim mysqlConnection As SQLHelper
        Dim obj As Object
        Dim mydataTable As DataTable
        Dim I1 As Integer
        Dim I2 As Integer
        Dim blnFoundDoc As Boolean
        Dim objFillLineItem As FillLineItem
        Dim UseLots As Boolean
        Dim ForBinID As Integer
        Dim objItemLocation As String
        Dim objDependencyInfo As NCDataTypes.DependencyInfo
        Dim TicketID As String = TicketField

        ' Built before the checks and the lookup below; when an existing document is found, this
        ' instance is replaced by the result of Load.
        objShpDoc = New ShipDoc(TicketID, objPrefs, objFlds)
        With Me

            If Not mIsApproved Then
                Throw New Exception("Salesorder is not approved")
            End If

            If mIsCreditHold Then
                Throw New Exception("Salesorder is on hold")
            End If

            If Not Save() Then
                Return Nothing
            End If

            'The caller passes in the 'current' location from the selected lot
            objItemLocation = ""
            ' Fills UseLots, ForBinID and objItemLocation by reference from the location; ForBinID
            ' becomes the default bin for lines whose item has no bin of its own.
            GetLocInfo(ForLocation, UseLots, ForBinID, objItemLocation)

            ' Stays False while the document is assembled and is set back to True only on the
            ' normal return path, together with the CanEditDefault restore below.
            .IsLoaded = False

            'Sales Order page needs to be able to default location in new mode, so can only
            'set location not editable for existing orders.
            obj = objUser.Value("CanEditDefault")

            ' The user's previous CanEditDefault value is held in obj and written back just before
            ' the return.
            objUser.Value("CanEditDefault") = 1

            ' The preference defaults to "1", which always creates a new document. For example,
            ' with "2", ship-to 3, customer 10, location 2 and order 55, the query is " exec
            ' sp_GetExistingShipDocNoForBatch 7,3,10,2,55". Any other value leaves off the order
            ' number.
            If mobjPrefs("DontAddToExistingShipDocs", "1") = "1" Then 'do not add to an existing document
                strExistingDocNo = ""
            ElseIf mobjPrefs("DontAddToExistingShipDocs", "1") = "2" Then 'Find first document with today's date and user order flag
                strExistingDocNo = " exec sp_GetExistingShipDocNoForBatch " & 7 & "," & ForShipTo & "," & .Customer & "," & ForLocation & "," & .DocNo
            Else 'Find any document with today's date.
                strExistingDocNo = " exec sp_GetExistingShipDocNoForBatch " & 7 & "," & ForShipTo & "," & .Customer & "," & ForLocation
            End If

            mysqlConnection = New SQLHelper

            lngItem = 0

            If strExistingDocNo = "" Then
                lngItem = 0
            Else
                ' Only the first column of the first row is read; an empty result leaves lngItem
                ' at 0, so a new document is created.
                mydataTable = mysqlConnection.GetDataSet(strExistingDocNo, Nothing, Nothing, Nothing, True).Tables(0)
                If mydataTable.Rows.Count > 0 Then
                    lngItem = CLng(mydataTable.Rows(0).Item(0))
                End If
                mydataTable = Nothing
                mysqlConnection.CloseConnection()
                mysqlConnection = Nothing
            End If
            If lngItem <> 0 Then
                ' An existing document keeps its own header, payment and discount; only missing
                ' lines are added to it below.
                objShpDoc = objShpDoc.Load(NCDataTypes.NC_TranType.NC_TranType_Shipping, lngItem, True)
            Else 'Create a new ship doc
                objShpDoc.AddNew(NCDataTypes.NC_TranType.NC_TranType_Shipping)
                objShpDoc.IsLoaded = False
                ' EDI orders start with ASNSent False; all other orders start with it True.
                objShpDoc.ASNSent = Not Me.IsEDIOrder
                objShpDoc.IsEDIOrder = Me.IsEDIOrder
                objShpDoc.Terms = mTerms.ID

                ' A payment taken on the order carries over as a prior payment. For example, an
                ' order payment of 100 that was only authorized gives a ship document payment of 0
                ' with PriorPayments 100, TotalAuthorized 100 and type PRIOR_AUTH_CAPTURE. An
                ' auth_capture payment gives Capture_only instead. Without a payment, only the
                ' customer is set.
                If .Payment.PaymentAmount > 0 Then
                    objShpDoc.Payment.SetPaymentAmount(0)
                    objShpDoc.Payment.OriginalAmount = 0
                    objShpDoc.Payment.PriorPayments = .Payment.PaymentAmount
                    objShpDoc.Payment.TotalAuthorized = .Payment.PaymentAmount
                    objShpDoc.Payment.QBTxnID = ""
                    objShpDoc.Payment.SalesOrderRef = .DocNo
                    objShpDoc.Payment.TranType = objShpDoc.TranType
                    objShpDoc.Payment.PriorTranID = .Payment.PaymentTranID
                    objShpDoc.Payment.PaymentTranID = ""
                    objShpDoc.Payment.SetAuthCode("")
                    objShpDoc.Payment.SetStatus()
                    If .Payment.PaymentTranType <> NCDataTypes.CCTranType.auth_capture Then
                        objShpDoc.Payment.PaymentTranType = NCDataTypes.CCTranType.PRIOR_AUTH_CAPTURE
                    Else
                        objShpDoc.Payment.PaymentTranType = NCDataTypes.CCTranType.Capture_only
                    End If
                Else
                    objShpDoc.Payment.CustomerID = .Customer
                End If

                objShpDoc.OrderDate = mDocDate
                objShpDoc.Customer = mCustomer.ID
                objShpDoc.ShipTo = ForShipTo
                ' Loads the requested address onto the customer object when it is not the
                ' customer's default address.
                If objShpDoc.CustomerObject.ShippingAddresses.DefaultAddress().SeqNum <> ForShipTo Then
                    objShpDoc.CustomerObject.LoadCustomerAddress(ForShipTo)
                End If

                objShpDoc.ShipMethod = .ShipMethod
                objShpDoc.ShipAmount = .ShipAmount
                ' The shipping method's tax code is copied field by field, and HasChanges is
                ' forced so the copied values count as changed.
                objShpDoc.ShipMethodObject.SalesTaxCodeObject.SetID(mShipMethod.SalesTaxCodeObject.ID)
                objShpDoc.ShipMethodObject.SalesTaxCodeObject.SalesTaxTypeID = mShipMethod.SalesTaxCodeObject.SalesTaxTypeID
                objShpDoc.ShipIsTaxable = mShipIsTaxable
                objShpDoc.ShipMethodObject.SalesTaxCodeObject.IsTaxable = mShipMethod.SalesTaxCodeObject.IsTaxable
                objShpDoc.ShipMethodObject.SalesTaxCodeObject.StateTaxRate = mShipMethod.SalesTaxCodeObject.StateTaxRate
                objShpDoc.ShipMethodObject.SalesTaxCodeObject.FedTaxRate = mShipMethod.SalesTaxCodeObject.FedTaxRate
                objShpDoc.ShipMethodObject.SalesTaxCodeObject.StateIsExempt = mShipMethod.SalesTaxCodeObject.StateIsExempt
                objShpDoc.ShipMethodObject.SalesTaxCodeObject.FedIsExempt = mShipMethod.SalesTaxCodeObject.FedIsExempt
                objShpDoc.ShipMethodObject.SalesTaxCodeObject.IsPiggyback = mShipMethod.SalesTaxCodeObject.IsPiggyback
                objShpDoc.ShipMethodObject.HasChanges = True

                ' Item sales tax is copied only when QBVer is "US", which is also the default.
                If objPrefs("QBVer", "US") = "US" Then
                    objShpDoc.ItemSalesTax = .ItemSalesTax
                End If

                ' A nonzero FX ID is copied as an ID only; with ID 0 the order's whole FX value is
                ' assigned.
                If mFX.ID <> 0 Then
                    objShpDoc.FX.ID = mFX.ID
                Else
                    objShpDoc.FX = mFX
                End If

                objShpDoc.Memo = .Memo
                ' The document date is the current time, not ForShipDate.
                objShpDoc.ShipDate = Date.Now
                objShpDoc.Location = ForLocation
                objShpDoc.CustomerPO = mCustomerPO
                objShpDoc.FOB = mFOB
                objShpDoc.SalesRep = mSalesRep
                objShpDoc.Class_Renamed = mClass

                objFlds.CopyCustomFields(CustomFieldTable, Me, objShpDoc.CustomFieldTable, objShpDoc)
                objShpDoc.FromSalesOrder = True

            End If

            ' Walks order lines that are not cleared, then ship dates exactly equal to ForShipDate
            ' (time included), then ship-to entries equal to ForShipTo. A line is added only when
            ' QtyOrdered exceeds QtyShipped. All three collections are indexed from 1.
            For i = 1 To .LineItems.Count
                objOrderLineItem = .LineItems(i)
                If Not objOrderLineItem.IsCleared Then
                    For I1 = 1 To objOrderLineItem.ShipDates.Count
                        objItemShipDate = objOrderLineItem.ShipDates(I1)
                        If objItemShipDate.ShipDate = ForShipDate Then
                            For I2 = 1 To objItemShipDate.ShipToAddr.Count
                                objShipTo = objItemShipDate.ShipToAddr.Item2(I2)
                                If objShipTo.ShipToAddr = ForShipTo Then
                                    If objShipTo.QtyOrdered > objShipTo.QtyShipped Then
                                        blnFoundDoc = False
                                        ' Matches on item and all five OrderRef keys, so preparing
                                        ' the same date and ship-to again against a reloaded
                                        ' document does not duplicate a line. LineNo is the order
                                        ' line's 1-based position i.
                                        For Each objFillLineItem In objShpDoc.LineItems
                                            If objFillLineItem.ItemID = objOrderLineItem.ItemID _
                                            And objFillLineItem.OrderRef.DocNo = mDocNo _
                                            And objFillLineItem.OrderRef.LineNo = i _
                                            And objFillLineItem.OrderRef.ShipDate = objItemShipDate.ShipDate _
                                            And objFillLineItem.OrderRef.TranType = mTranType _
                                            And objFillLineItem.OrderRef.ShiptoID = objShipTo.ShipToAddr Then
                                                blnFoundDoc = True
                                                Exit For
                                            End If
                                        Next objFillLineItem
                                        If Not blnFoundDoc Then
                                            ' The line is added with zero and empty values; every
                                            ' field that matters is assigned afterwards.
                                            objFillLine = objShpDoc.LineItems.AddLine(0, "", 0, 0, 0, 0, False, 0)
                                            'assign the actual bin our item resides in
                                            If objOrderLineItem.SDItemInfo.DefaultBin = 0 Then
                                                objFillLine.FillBins.DefaultBin = ForBinID
                                            Else
                                                objFillLine.FillBins.DefaultBin = objOrderLineItem.SDItemInfo.DefaultBin
                                            End If
                                            objFillLine.SOItemInfo = objOrderLineItem.SDItemInfo
                                            objFillLine.Class_Renamed = objOrderLineItem.Class_Renamed
                                            objFillLine.ItemID = objOrderLineItem.ItemID
                                            objFillLine.Description = objOrderLineItem.Description
                                            ' The saved price is used, so the fill line is priced
                                            ' the same as the order line.
                                            objFillLine.Price = objOrderLineItem.PriceSave
                                            objFillLine.IsSerialized = objOrderLineItem.IsSerialized
                                            objFillLine.Cost = objOrderLineItem.Cost
                                            objFillLine.SalesTaxCodeObject.SetID((objOrderLineItem.SalesTaxCode))
                                            objFillLine.IsTaxable = objOrderLineItem.IsTaxable
                                            objFillLine.SalesTaxCodeObject.StateTaxRate = objOrderLineItem.SalesTaxCodeObject.StateTaxRate
                                            objFillLine.SalesTaxCodeObject.FedTaxRate = objOrderLineItem.SalesTaxCodeObject.FedTaxRate
                                            objFillLine.SalesTaxCodeObject.StateIsExempt = objOrderLineItem.SalesTaxCodeObject.StateIsExempt
                                            objFillLine.SalesTaxCodeObject.FedIsExempt = objOrderLineItem.SalesTaxCodeObject.FedIsExempt
                                            ' Any dependency on this ship date marks the fill line
                                            ' as having dependencies.
                                            objFillLine.HasDeps = (objItemShipDate.Dependency.Count > 0)
                                            objFillLine.StyleMatrixID = objOrderLineItem.StyleMatrixID

                                            ' The preference defaults to True and is converted to
                                            ' Boolean implicitly.
                                            If mobjPrefs("CopySOComment", True) Then
                                                objFillLine.Comment = objOrderLineItem.Comment
                                            End If

                                            objFlds.CopyCustomFields(objOrderLineItem.CustomFieldTable, objOrderLineItem, objFillLine.CustomFieldTable, objFillLine)

                                            ' ShippedPrev records the quantity already shipped
                                            ' against this ship-to, so the outstanding quantity is
                                            ' QtyOrdered minus ShippedPrev.
                                            objFillLine.QtyOrdered = objShipTo.QtyOrdered
                                            objFillLine.ShippedPrev = objShipTo.QtyShipped
                                            ' The same variable is reused for every added line,
                                            ' and all six fields are overwritten each time, so no
                                            ' value carries over from the previous line.
                                            With objDependencyInfo
                                                .DocNo = mDocNo
                                                .LineNo = CShort(i)
                                                .ShipDate = objItemShipDate.ShipDate
                                                .TranType = Me.mTranType
                                                .ShiptoID = objShipTo.ShipToAddr
                                                .IsClrd = objOrderLineItem.IsCleared
                                            End With
                                            objFillLine.OrderRef = objDependencyInfo
                                        End If

                                    End If

                                End If
                            Next
                        End If
                    Next
                End If
            Next i

            ' Discount settings are copied only onto a newly created document; a reloaded one
            ' keeps its own.
            If objShpDoc.IsNewRecord Then
                objShpDoc.DiscountID = mDiscount.ID
                objShpDoc.DiscountRate = .DiscountRate
                objShpDoc.DiscountObject.SalesTaxCodeObject.SetID(mDiscount.SalesTaxCodeObject.ID)
                objShpDoc.DiscountObject.SalesTaxCodeObject.SalesTaxTypeID = mDiscount.SalesTaxCodeObject.SalesTaxTypeID
                objShpDoc.DiscountIsTaxable = mDiscountIsTaxable
                objShpDoc.DiscountObject.SalesTaxCodeObject.IsTaxable = mDiscount.SalesTaxCodeObject.IsTaxable
                objShpDoc.DiscountObject.SalesTaxCodeObject.StateTaxRate = mDiscount.SalesTaxCodeObject.StateTaxRate
                objShpDoc.DiscountObject.SalesTaxCodeObject.FedTaxRate = mDiscount.SalesTaxCodeObject.FedTaxRate
                objShpDoc.DiscountObject.SalesTaxCodeObject.StateIsExempt = mDiscount.SalesTaxCodeObject.StateIsExempt
                objShpDoc.DiscountObject.SalesTaxCodeObject.FedIsExempt = mDiscount.SalesTaxCodeObject.FedIsExempt
                objShpDoc.DiscountObject.SalesTaxCodeObject.IsPiggyback = mDiscount.SalesTaxCodeObject.IsPiggyback
                objShpDoc.DiscountObject.HasChanges = True
            End If

            .mProcessTried = True
            objShpDoc.IsLoaded = True
            .IsLoaded = True
            objShpDoc.HasChanged = True

            ' Called after both IsLoaded flags are True and HasChanged is set.
            objShpDoc.Activate()

            'Sales Order page needs to be able to default location in new mode, so can only
            'set location not editable for existing orders.
            objUser.Value("CanEditDefault") = obj

            Return objShpDoc

        End With
    End Function

    ''' <summary>
    ''' Only a quote may be converted; anything else raises error 521. When a user ID is present,
    ''' full sales order permission is required, and a missing permission is logged and raises 524.
    ''' Without a user ID, a quote whose LinkedDocNo is nonzero raises 521 as already converted.
    ''' </summary>
    Public Sub ConvertQuoteToSalesOrder(Optional ByVal bSaveQuote As Boolean = True)
        'copies a quote into a sales order

        If TranType <> NCDataTypes.NC_TranType.NC_TranType_Quote Then
            modErrorHandler.RaiseError(521, "SalesOrder:ConvertQuoteToSalesOrder", "")
        Else
            If Not IsDBNull(objUser.Value("NCUserID")) Then
                If Not objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_SalesOrder, NCDataTypes.AccessLevel.FULL) Then
                    Logging.WriteToEventLog("SO:ConvertQuoteToSalesOrder", "aoweb", EventLogEntryType.Error, "Application")
                    modErrorHandler.RaiseError(524, "SalesOrder:ConvertQuoteToSalesOrder", "")
                End If
            Else
                If Me.LinkedDocNo Then
                    modErrorHandler.RaiseError(521, "SalesOrder:ConvertQuoteToSalesOrder", _
                            "This quote has already been converted into a Sales Order.")
                End If
            End If
        End If

        If bSaveQuote Then
            ' With the default True, conversion goes ahead only if the quote saves.
            bSaveQuote = Save()
        Else
            ' False becomes True, so conversion goes ahead without saving the quote.
            bSaveQuote = Not bSaveQuote
        End If
        If bSaveQuote Then
            ' Records the quote as the source unless it is still new. Because Option Strict is
            ' off, TranType is combined with the Boolean by a bitwise And, so a nonzero TranType
            ' counts as True.
            If Not IsNewRecord And TranType Then
                mSourceRef.DocNo = DocNo
                mSourceRef.TranType = TranType
            End If
            TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder

            ' Zeroing the number, together with mIsNew below, makes the next save produce a new
            ' sales order rather than overwrite the quote.
            mDocNo = 0
            DocNo = 0

            mDocDate = Now

            mRecInfo.ModifiedBy = Nlz(objUser.Value("UserName"), "")
            mRecInfo.CreatedBy = mRecInfo.ModifiedBy
            mRecInfo.ModifiedDate = Now
            mRecInfo.CreatedDate = Now

            ' With SORequireApproval set, the new order starts unapproved, and PrepareShipDoc will
            ' throw until it is approved.
            mIsApproved = Not CBool(objPrefs("SORequireApproval", False))

            'reset the index values of all lines, ship dates and ship-to addresses
            For Each objLineItem As OrderLineItem In LineItems
                ' Zeroing the indexes, like zeroing DocNo, detaches every line, ship date and
                ' ship-to from the quote's record numbers.
                objLineItem.Index = 0
                For Each objItemShipDate As ItemShipDate In objLineItem.ShipDates
                    objItemShipDate.Index = 0
                    For Each objShipTo As ItemShipTo In objItemShipDate.ShipToAddr
                        objShipTo.Index = 0
                    Next
                Next
            Next

            mIsNew = True
            mIsLoaded = True
            mHasChanged = True

            Me.UpdateHeaderInfo()
        End If

    End Sub

    ''' <summary>
    ''' A saved, unchanged record returns the stored mFedTaxAmount. Otherwise federal tax is
    ''' recomputed, and it is 0 whenever QBVer is "US" or sales tax is disabled. Outside the US,
    ''' each line that is not federally exempt adds qty × price × (1 − discount rate) × federal
    ''' rate. For example, 2 × 50 with a 0.1 discount and a 0.05 rate gives 90 × 0.05 = 4.5.
    ''' Shipping adds ShipAmount × rate with no discount.
    ''' </summary>
    Public Function FederalTaxAmount() As Double
        Dim dblTaxable As Decimal
        Dim dblTax As Decimal
        Dim blnCalcTax As Boolean = (Not IsNewRecord And Not HasChanged)
        If blnCalcTax Then
            FederalTaxAmount = mFedTaxAmount
        Else
            Dim us As Boolean = (objPrefs("QBVer", "US") = "US")
            Dim dblDiscountRate As Double
            Dim obLI As OrderLineItem
            Dim i As Integer

            If us Or Not CBool(objPrefs("EnableSalesTax", True)) Then
                dblTaxable = 0
                dblTax = 0
            Else

                If us Then
                    If DiscountIsTaxable Then
                        dblDiscountRate = DiscountRate
                    Else
                        dblDiscountRate = 0
                    End If
                Else
                    ' Outside the US, the discount is left out of the taxable base when the
                    ' discount's tax code is federally exempt.
                    If mDiscount.SalesTaxCodeObject.FedIsExempt Then
                        dblDiscountRate = 0
                    Else
                        dblDiscountRate = DiscountRate
                    End If
                End If

                For i = 1 To LineItems.Count
                    obLI = LineItems.Item(i)
                    If Not obLI.SalesTaxCodeObject.FedIsExempt Then
                        dblTax += (obLI.QtyOrdered * obLI.PriceSave - obLI.QtyOrdered * obLI.PriceSave * dblDiscountRate) * obLI.SalesTaxCodeObject.FedTaxRate
                        dblTaxable = dblTaxable + obLI.QtyOrdered * obLI.PriceSave - obLI.QtyOrdered * obLI.PriceSave * dblDiscountRate
                    End If
                Next i

                If Not mShipMethod.SalesTaxCodeObject.FedIsExempt Then
                    dblTax += (ShipAmount * mShipMethod.SalesTaxCodeObject.FedTaxRate)
                    dblTaxable += ShipAmount
                End If

            End If

            ' Stores the rounded tax and the unrounded taxable base, then returns the tax
            ' formatted to the amount precision and converted back to Double.
            mFedTaxAmount = RoundDownAmount(dblTax, mobjPrefs)
            mFedTaxableAmount = dblTaxable
            FederalTaxAmount = Format(mFedTaxAmount, mobjPrefs.DECIMAL_Amt)
        End If

    End Function

    Public Property DiscountIsTaxable() As Boolean
        Get
            Return mDiscountIsTaxable
        End Get
        Set(ByVal value As Boolean)
            mDiscountIsTaxable = value
        End Set
    End Property

    Public Property ShipIsTaxable() As Boolean
        Get
            Return mShipIsTaxable
        End Get
        Set(ByVal value As Boolean)
            mShipIsTaxable = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same caching rule as FederalTaxAmount. In US mode, lines flagged IsTaxable and
    ''' shipping flagged ShipIsTaxable add to the taxable base, and the tax is that base ×
    ''' mItemSalesTax.TaxRate. Outside the US, lines that are not state exempt add base × state
    ''' rate. For a piggyback code the rate is applied to the base plus federal tax: 90 × 1.05 ×
    ''' 0.07 = 6.615.
    ''' </summary>
    Public Function StateTaxAmount() As Double
        Dim dblTaxable As Decimal
        Dim dblTax As Decimal
        Dim blnCalcTax As Boolean = (Not IsNewRecord And Not HasChanged)
        If blnCalcTax Then
            StateTaxAmount = mStateTaxAmount
        Else
            Dim us As Boolean = (objPrefs("QBVer", "US") = "US")
            Dim dblDiscountRate As Double
            Dim obLI As OrderLineItem
            Dim blnLineTaxable As Boolean
            Dim i As Integer

            If Not CBool(objPrefs("EnableSalesTax", True)) Then
                dblTaxable = 0
                dblTax = 0
            Else
                ' The discount rate lowers the taxable base only when the discount is taxable (US)
                ' or not state exempt (other versions).
                If us Then
                    If DiscountIsTaxable Then
                        dblDiscountRate = DiscountRate
                    Else
                        dblDiscountRate = 0
                    End If
                Else
                    If mDiscount.SalesTaxCodeObject.StateIsExempt Then
                        dblDiscountRate = 0
                    Else
                        dblDiscountRate = DiscountRate
                    End If
                End If

                For i = 1 To LineItems.Count
                    obLI = LineItems.Item(i)
                    If us Then
                        blnLineTaxable = obLI.IsTaxable
                    Else
                        blnLineTaxable = Not CBool(obLI.SalesTaxCodeObject.StateIsExempt)
                    End If

                    If blnLineTaxable Then

                        dblTaxable += obLI.QtyOrdered * obLI.PriceSave - obLI.QtyOrdered * obLI.PriceSave * dblDiscountRate

                        ' In US mode no per-line tax is accumulated here; only the taxable base
                        ' matters, and the rate is applied once at the end.
                        If Not us Then
                            If obLI.SalesTaxCodeObject.IsPiggyback Then
                                dblTax += (obLI.QtyOrdered * obLI.PriceSave - obLI.QtyOrdered * obLI.PriceSave * dblDiscountRate) * ((1 + obLI.SalesTaxCodeObject.FedTaxRate) * obLI.SalesTaxCodeObject.StateTaxRate)
                            Else
                                dblTax += (obLI.QtyOrdered * obLI.PriceSave - obLI.QtyOrdered * obLI.PriceSave * dblDiscountRate) * obLI.SalesTaxCodeObject.StateTaxRate
                            End If
                        End If

                    End If

                Next i

                If us Then
                    blnLineTaxable = ShipIsTaxable
                Else
                    blnLineTaxable = Not CBool(mShipMethod.SalesTaxCodeObject.StateIsExempt)
                End If

                ' Shipping is never discounted. For example, in US mode a 90 line base plus 100
                ' shipping at a 0.08 rate gives 190 × 0.08 = 15.2 before rounding.
                If blnLineTaxable Then
                    If us Then
                        dblTaxable += ShipAmount
                    Else
                        dblTaxable += ShipAmount
                        If mShipMethod.SalesTaxCodeObject.IsPiggyback Then
                            dblTax += ShipAmount * ((1 + mShipMethod.SalesTaxCodeObject.FedTaxRate) * mShipMethod.SalesTaxCodeObject.StateTaxRate)
                        Else
                            dblTax += ShipAmount * mShipMethod.SalesTaxCodeObject.StateTaxRate
                        End If
                    End If
                End If

            End If

            ' With sales tax disabled the taxable base is 0, so the US formula also yields 0.
            If objPrefs("QBVer", "US") = "US" Then
                mStateTaxAmount = RoundDownAmount(dblTaxable * mItemSalesTax.TaxRate, mobjPrefs)
            Else
                mStateTaxAmount = RoundDownAmount(dblTax, mobjPrefs)
            End If

            mStateTaxableAmount = dblTaxable
            StateTaxAmount = Format(mStateTaxAmount, mobjPrefs.DECIMAL_Amt)
        End If

    End Function
    ''' <summary>
    ''' Each call may recompute and store both cached tax amounts; the result is the sum of the two
    ''' rounded, formatted values.
    ''' </summary>
    Public Function TaxAmount() As Double

        TaxAmount = FederalTaxAmount() + StateTaxAmount()

    End Function

    ''' <summary>
    ''' Links the payment to this order. Only an unset amount (0) is filled in, with the positive
    ''' balance: for example, a total of 250 with 100 paid gives 150. The memo is written whenever
    ''' the amount was 0, even when there is no balance to fill.
    ''' </summary>
    Public Sub PreparePayment()

        mPayment.SalesOrderRef = mDocNo
        mPayment.TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder
        If mPayment.PaymentAmount = 0 Then
            If TotalAmount - Payment.TotalPaid > 0 Then
                mPayment.PaymentAmount = TotalAmount - mPayment.TotalPaid
            End If
            mPayment.Memo = "Sales Order # " & DocNo
        End If
    End Sub
    ''' <summary>
    ''' Delegates to the line item collection and returns its answer for the proposed new date.
    ''' </summary>
    Public Function WarnCascadeShipDate(ByRef NewDate As Date) As Boolean
        Return LineItems.WarnCascadeShipDate(NewDate)
    End Function

End Class
