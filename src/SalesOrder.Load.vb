' Loads one sales document of a given transaction type from the database into the SalesOrder
' object, rebuilding its header, payment, taxes, line items, ship dates, per-address quantities,
' BOM configurations, work-order status and dependencies. Load calls sp_loadsalesorder once and
' reads its result tables in a fixed order, then calls sp_LoadDep for dependency rows that attach
' to ship dates already built. The first result table is flattened: header columns repeat on every
' row, and the loop groups rows into line items and ship dates by watching for changes in display
' order and ship date. Once every table is read, change flags are cleared and the discount rate is
' recomputed from the loaded totals.
Imports System.Data.SqlClient
Imports System.Xml


Partial Public Class SalesOrder

    ''' <summary>
    ''' Clear runs before any data is read, so the object's fields come only from this document;
    ''' errors are rethrown to the caller and the connection is closed in Finally on every path.
    ''' </summary>
    Public Sub Load(ByVal TranType As NCDataTypes.NC_TranType, ByVal DocNo As Integer, Optional ByRef IsNewObject As Boolean = True)
        Dim HeaderLoaded As Boolean
        Dim lineItem As OrderLineItem = Nothing
        Dim shipDate As ItemShipDate = Nothing
        Dim shipTo As ItemShipTo = Nothing
        Dim ctr As New SQLHelper
        Dim LastOrderLineIDisplayOrder As Integer
        Dim LastShipDate As Date
        Dim ds As DataSet
        Dim sSQL As String
        Dim xmlPayInfo As System.Xml.XmlDocument
        Dim dep As Dep
        Try
            ' Get the SO
            Clear()
            ' The procedure must return at least four tables: 0 holds header and line rows, 1 BOM
            ' configuration, 2 authorization or source data and 3 work-order data; tables 2 and 3
            ' are indexed without first checking that they exist.
            sSQL = " exec sp_loadsalesorder " & DocNo & "," & CInt(TranType)
            ds = ctr.GetDataSet(sSQL, Nothing, Nothing, Nothing, True)

            xmlPayInfo = New System.Xml.XmlDocument
            ' With no resolver, LoadXml below does not fetch external DTDs or entities referenced
            ' by the payment XML.
            xmlPayInfo.XmlResolver = Nothing

            ' Initialize custom fields (if any)
            colCF = Nothing
            colCF = New Collection

            ' An unknown document number raises here; the Catch rethrows it and Finally still
            ' closes the connection.
            If ds.Tables(0).Rows.Count = 0 Then
                Throw New Exception("DocNo " & DocNo & " cannot be found.")
            End If
            Dim DRCount As Integer = 0
            For Each dr As DataRow In ds.Tables(0).Rows
                ' Header columns repeat on every row, so only the first row is read for them;
                ' HeaderLoaded then stays True for the rest of the loop.
                If Not HeaderLoaded Then
                    ' Load the Header infomation
                    ' Sales Order object is created with one Payment object always
                    Me.TranType = TranType
                    mDocNo = DocNo
                    ' The customer must be loaded before the ship-to and billing addresses below,
                    ' since both are reached through CustomerObject.
                    mCustomer.Load(CInt(dr.Item("SOCustomerID")), False)
                    mClass = Nlz(dr.Item("SOClassID"), 0)
                    mFOB = Nlz(dr.Item("SOFOB"), "")
                    mLocation = Nlz(dr.Item("SOShipFromID"), 0)
                    mShipTo = CType(dr.Item("SOShipToID"), Integer)
                    Dim addr As Address = CustomerObject.LoadCustomerAddress(Me.ShipTo)
                    addr.UpdateFromDataRow(dr, "SOShip", True)
                    ' Clearing HasChanged marks the overlaid address values as loaded rather than
                    ' edited.
                    addr.HasChanged = False

                    'load bill addr
                    CustomerObject.BillingAddress.UpdateFromDataRow(dr, "SOBill", False)
                    CustomerObject.BillingAddress.HasChanged = False

                    mCustomerPO = Nlz(dr.Item("SOCustomerPO"), "")
                    mDocDate = CType(dr.Item("SOOrderDate"), Date)
                    mShipDate = CType(dr.Item("SODueDate"), Date)
                    mTerms.ID = Nlz(dr.Item("SOTermID"), 0)

                    mSalesRep = Nlz(dr.Item("SOSalesRepID"), 0)
                    mShipMethod.ID = Nlz(dr.Item("SOShipMethodID"), 0)
                    mMemo = Nlz(dr.Item("SODescription"), "")
                    mPreparedBy = Nlz(dr.Item("SOCreatedBy"), "")

                    mRecInfo.ModifiedDate = Nlz(dr.Item("SOLastModified"), Now())
                    mRecInfo.CreatedDate = Nlz(dr.Item("SODateCreated"), Now())
                    mRecInfo.ModifiedBy = Nlz(dr.Item("SOUserLastModified"), "N/A")
                    mRecInfo.CreatedBy = Nlz(dr.Item("SOUserCreated"), "N/A")

                    If Not IsDBNull(dr.Item("SOCurrencyID")) Then
                        ' The exchange rate must be in mFX before the GetDisplayFX calls for
                        ' discount, shipping, payment and tax amounts below; when SOCurrencyID is
                        ' null, mFX keeps whatever state Clear left.
                        mFX.LoadByValues(CType(dr.Item("SOCurrencyID"), Integer), CType(dr.Item("RateName"), String), CType(dr.Item("SOFXRate"), Double), Nlz(dr.Item("Symbol"), ""), Nlz(dr.Item("Code"), ""))
                    End If
                    mFX.Parent = Me
                    Me.mIsApproved = CType(dr.Item("SOApproved"), Boolean)

                    mIsCreditHold = CBool(dr("SOIsCreditHold"))

                    mDiscount.SetID = Nlz(dr.Item("SOItemDiscountID"), 0)
                    Me.mIsEDIOrder = Nlz(dr.Item("SOIsEDIOrder"), 0)
                    Me.mAllowBackOrder = Nlz(dr.Item("SOAllowBackOrder"), True)
                    mSourceRef.DocNo = Nlz(dr.Item("SOSourceID"), 0)
                    mSourceRef.TranType = CType(Nlz(dr.Item("SOSourceTranTypeID"), 0), NCDataTypes.NC_TranType)
                    mDiscountAmount = GetDisplayFX(Nlz(dr.Item("SODiscountAmount"), 0), mFX.ExchangeRate)
                    mShipAmount = GetDisplayFX(Nlz(dr.Item("SOShipPrice"), 0), mFX.ExchangeRate)
                    mProcessTried = Nlz(dr.Item("SOProcessTried"), 0)
                    Me.mDiscountIsByAmount = Nlz(dr.Item("DiscountIsByAmount"), False)

                    ' initialize payment object
                    mPayment.CurrentObj = Me
                    mPayment.CustomerID = mCustomer.ID
                    ' A null payment type falls back to credit card, which also decides which
                    ' reference field fills CheckNo below.
                    If IsDBNull(dr("SOPaymentTypeID")) Then
                        mPayment.PaymentTypeID = NCDataTypes.NC_PaymentType.NC_PaymentTypeCC
                    Else
                        mPayment.PaymentTypeID = CType(dr("SOPaymentTypeID"), NCDataTypes.NC_PaymentType)
                    End If

                    mPayment.PaymentMethodID = Nlz(dr.Item("SOPaymentMethodID"), 0)
                    mPayment.QBTxnID = Nlz(dr.Item("SOQBPmtTxnID"), "")
                    mPayment.PaymentAmount = GetDisplayFX(Nlz(dr.Item("SOPaymentAmount"), 0), mFX.ExchangeRate)
                    ' OriginalAmount snapshots the amount as loaded, after exchange-rate
                    ' conversion.
                    mPayment.OriginalAmount = mPayment.PaymentAmount
                    If mPayment.PaymentTypeID = NCDataTypes.NC_PaymentType.NC_PaymentTypeCash Then
                        ' For cash the reference comes from the SOPaymentRef column; for credit
                        ' card it is set from RefNumber in the payment XML instead.
                        mPayment.CheckNo = Nlz(dr.Item("SOPaymentRef"), "")
                    End If

                    ' Missing XML elements read as the defaults passed to FixNode, an empty string
                    ' or 0.
                    If Not IsDBNull(dr.Item("SOPaymentInfo")) Then
                        xmlPayInfo.LoadXml(Nlz(dr.Item("SOPaymentInfo"), ""))
                        mCustomer.CreditCardAddr = CType(FixNode("PaymentInfo/CreditCardAddress", xmlPayInfo, ""), String)
                        mCustomer.CreditCardName = CType(FixNode("PaymentInfo/CreditCardName", xmlPayInfo, ""), String)
                        mCustomer.CreditCardNo = Mid(DecryptString(CType(FixNode("PaymentInfo/CreditCardNo", xmlPayInfo, ""), String)), 1, 25)   'isolate first 25 chars for upgrade purpose.
                        mCustomer.CreditCardZip = CType(FixNode("PaymentInfo/CreditCardZip", xmlPayInfo, ""), String)
                        mCustomer.CID = DecryptString(CType(FixNode("PaymentInfo/CID", xmlPayInfo, ""), String))
                        mCustomer.ExpMonth = CType(FixNode("PaymentInfo/ExpMonth", xmlPayInfo, 0), Short)
                        mCustomer.ExpYear = CType(FixNode("PaymentInfo/ExpYear", xmlPayInfo, 0), Short)
                        mPayment.Memo = CType(FixNode("PaymentInfo/Memo", xmlPayInfo, ""), String)
                        If mPayment.PaymentTypeID = NCDataTypes.NC_PaymentType.NC_PaymentTypeCC Then
                            mPayment.CheckNo = CType(FixNode("PaymentInfo/RefNumber", xmlPayInfo, ""), String)
                        End If
                        Dim tmp As String = CType(FixNode("PaymentInfo/AuthCode", xmlPayInfo, ""), String)
                        mPayment.SetAuthCode(tmp)
                        mPayment.PaymentTranID = CType(FixNode("PaymentInfo/TransID", xmlPayInfo, ""), String)
                        mPayment.ClientTransID = CType(FixNode("PaymentInfo/ClientTransID", xmlPayInfo, ""), String)
                        ' PaymentTranType keeps its current value when the column is null, and
                        ' OriginalPaymentType then snapshots it.
                        mPayment.PaymentTranType = CType(Nlz(dr.Item("PaymentTranType"), mPayment.PaymentTranType), NCDataTypes.CCTranType)
                        mPayment.OriginalPaymentType = mPayment.PaymentTranType
                        mPayment.ReconBatchID = CType(FixNode("PaymentInfo/ReconBatchID", xmlPayInfo, ""), String)
                        mPayment.MerchantAccountNumber = CType(FixNode("PaymentInfo/MerchantAccountNumber", xmlPayInfo, ""), String)
                        mPayment.AVSStreet = CType(FixNode("PaymentInfo/AVSStreet", xmlPayInfo, ""), String)
                        mPayment.AVSZip = CType(FixNode("PaymentInfo/AVSZip", xmlPayInfo, ""), String)
                        mPayment.CardSecurityCodeMatch = CType(FixNode("PaymentInfo/CardSecurityCodeMatch", xmlPayInfo, ""), String)
                        mPayment.PaymentGroupingCode = CType(FixNode("PaymentInfo/PaymentGroupingCode", xmlPayInfo, ""), String)
                        mPayment.PaymentStatus = CType(FixNode("PaymentInfo/PaymentStatus", xmlPayInfo, ""), String)
                        mPayment.TxnAuthorizationTime = CType(FixNode("PaymentInfo/TxnAuthorizationTime", xmlPayInfo, ""), String)
                        mPayment.TxnAuthorizationStamp = CType(FixNode("PaymentInfo/TxnAuthorizationStamp", xmlPayInfo, ""), String)

                        xmlPayInfo = Nothing
                    End If
                    mPayment.TranType = mTranType
                    ' SetStatus runs after all payment fields and TranType are set, so it sees the
                    ' loaded values.
                    mPayment.SetStatus()

                    mPayment.SalesOrderRef = mDocNo

                    If objPrefs("QBVer", "US") = "US" Then
                        mItemSalesTax.ID = Nlz(dr.Item("SOTaxID"), 0)
                        ' Rounds the stored rate to four decimals, e.g. 0.0825499 becomes "0.0825"
                        ' and then 0.0825; tax code and rate are read only when the QBVer
                        ' preference is "US", which is also its default.
                        mItemSalesTax.TaxRate = CType(Format(Nlz(dr.Item("SOStateTaxRate"), 0), "###0.0000"), Double)
                    End If

                    Me.mStateTaxAmount = GetDisplayFX(Nlz(dr.Item("SOStateTaxAmount"), 0), FX.ExchangeRate)

                    Me.mStateTaxableAmount = GetDisplayFX(Nlz(dr.Item("SOStateTaxableAmount"), 0), FX.ExchangeRate)

                    Me.mFedTaxAmount = GetDisplayFX(Nlz(dr.Item("SOFedTaxAmount"), 0), FX.ExchangeRate)

                    Me.mFedTaxableAmount = GetDisplayFX(Nlz(dr.Item("SOFedTaxableAmount"), 0), FX.ExchangeRate)

                    ' Only a positive code is assigned; otherwise the ship method's tax-code ID is
                    ' left as it was, while the rate and exemption flags below are always
                    ' overwritten.
                    If Nlz(dr.Item("SOShipSalesTaxCode"), 0) > 0 Then
                        mShipMethod.SalesTaxCodeObject.setID(Nlz(dr.Item("SOShipSalesTaxCode"), 0))
                    End If
                    mShipMethod.SalesTaxCodeObject.IsTaxable = GetBooleanValue(dr, "SOShipIsTaxable", False)
                    mShipMethod.SalesTaxCodeObject.StateTaxRate = GetDoubleValue(dr, "SOShipStateTaxRate", 0.0#)
                    mShipMethod.SalesTaxCodeObject.FedTaxRate = GetDoubleValue(dr, "SOShipFedTaxRate", 0.0#)
                    mShipMethod.SalesTaxCodeObject.StateIsExempt = GetBooleanValue(dr, "SOShipStateIsExempt", False)
                    mShipMethod.SalesTaxCodeObject.FedIsExempt = GetBooleanValue(dr, "SOShipFedTaxIsExempt", False)
                    mShipMethod.SalesTaxCodeObject.IsPiggyback = GetBooleanValue(dr, "SOShipTaxIsPiggybackRate", False)
                    ' mShipIsTaxable mirrors the flag just loaded so the header and the tax-code
                    ' object agree.
                    Me.mShipIsTaxable = mShipMethod.SalesTaxCodeObject.IsTaxable

                    If Nlz(dr.Item("SODiscountSalesTaxCode"), 0) > 0 Then
                        mDiscount.SalesTaxCodeObject.setID(Nlz(dr.Item("SODiscountSalesTaxCode"), 0))
                    End If
                    mDiscount.SalesTaxCodeObject.IsTaxable = GetBooleanValue(dr, "SODiscountIsTaxable", False)
                    mDiscount.SalesTaxCodeObject.StateTaxRate = GetDoubleValue(dr, "SODiscountStateTaxRate", 0.0#)
                    mDiscount.SalesTaxCodeObject.FedTaxRate = GetDoubleValue(dr, "SODiscountFedTaxRate", 0.0#)
                    mDiscount.SalesTaxCodeObject.StateIsExempt = GetBooleanValue(dr, "SODiscountStateIsExempt", False)
                    mDiscount.SalesTaxCodeObject.FedIsExempt = GetBooleanValue(dr, "SODiscountFedTaxIsExempt", False)
                    mDiscount.SalesTaxCodeObject.IsPiggyback = GetBooleanValue(dr, "SODiscountTaxIsPiggybackRate", False)
                    Me.mDiscountIsTaxable = mDiscount.SalesTaxCodeObject.IsTaxable

                    ' DRCount is 0 here because the header is read from the first row, so custom
                    ' fields come from row 0 of table 0.
                    objFlds.LoadValues(ds, 0, DRCount, Me.CustomFieldTable, Me)

                    HeaderLoaded = True

                    ' Called only after every header field above has been set.
                    Me.UpdateHeaderInfo()
                End If

                ' Rows must arrive ordered by display order; a change starts a new line item. The
                ' tracker starts at 0, so the first row starts a line item only when its display
                ' order is nonzero.
                If LastOrderLineIDisplayOrder <> dr.Item("SOIDisplayOrder") Then
                    ' Resetting to the OLE date zero forces the first ship date of each new line
                    ' to be added, even if it equals the previous line's last date.
                    LastShipDate = Date.FromOADate(0)
                    lineItem = LoadSalesOrderItem(dr)
                    LastOrderLineIDisplayOrder = CInt(dr.Item("SOIDisplayOrder"))
                End If

                If LastShipDate <> dr.Item("SOIDShipDate") Then
                    ' Rows of one line must be grouped by ship date; each new date adds one
                    ' ShipDates entry, and later rows for that date reuse shipDate.
                    shipDate = lineItem.ShipDates.Add(CType(dr.Item("SOIDShipDate"), Date), 1)
                    shipDate.ShipDate = CType(dr.Item("SOIDShipDate"), Date)
                    shipDate.Index = CType(dr.Item("SOIDCntr"), Integer)
                    LastShipDate = CType(dr.Item("SOIDShipDate"), Date)
                End If

                ' Every row adds one ship-to entry under the current ship date, keyed by
                ' SOILAddSeqNo.
                shipTo = shipDate.ShipToAddr.Add(CType(dr.Item("SOILAddSeqNo"), Integer), 0.0#)

                ' Plain lines and configurable BOM lines store the converted quantity directly;
                ' other kit lines store a kit count and a quantity per kit.
                If lineItem.KitGroupID = 0 Or lineItem.IsConfigurableBOM Then
                    ' Need Decimals here
                    shipTo.QtyOrdered = GetDisplayQty(lineItem.ConversionRate, (CType(dr.Item("SOILQuantity"), Double) * mFactor), 1)
                Else
                    shipTo.KitQty = Nlz(dr.Item("SOILKitQuantity"), 0)
                    If Nlz(dr.Item("SOILKitQuantity"), 0) > 0 Then
                        ' Example: a converted quantity of 12 with SOILKitQuantity 3 gives
                        ' KitQtyPer 4.
                        shipTo.KitQtyPer = GetDisplayQty(lineItem.ConversionRate, (CType(dr.Item("SOILQuantity"), Double) * mFactor), 1) / CType(dr.Item("SOILKitQuantity"), Double)
                    Else
                        ' With no kit count stored, KitQty takes the converted total quantity;
                        ' CInt rounds halves to even, so 2.5 becomes 2.
                        shipTo.KitQty = CInt(GetDisplayQty(lineItem.ConversionRate, (dr.Item("SOILQuantity") * mFactor), 1))
                    End If
                End If

                ' Need Decimals here
                shipTo.QtyShipped = GetDisplayQty(lineItem.ConversionRate, (CType(dr.Item("SOILShipped"), Double) * mFactor), 1)
                shipTo.Index = CType(dr.Item("SOILCntr"), Integer)
                DRCount += 1
            Next

            ' Each row of table 1 belongs to the line item with the matching display order, which
            ' must already exist from table 0; the row also marks that line as a configurable BOM.
            For Each dr As DataRow In ds.Tables(1).Rows
                Dim bomcfg As New OrderLineItemBomConfig
                bomcfg.BOMCompID = dr("BOMCompID")
                bomcfg.ItemID = dr("ItemID")
                bomcfg.KitCompID = dr("KitCompID")
                bomcfg.Price = GetDisplayFX(dr("Price"), mFX.ExchangeRate)
                bomcfg.StandardCost = GetDisplayFX(dr("SOIStdCost"), mFX.ExchangeRate)
                bomcfg.StandardPrice = GetDisplayFX(dr("SOIStdPrice"), mFX.ExchangeRate)
                ' The stored quantity becomes a per-unit amount of the parent line, e.g. Qty 10 on
                ' a line ordering 5 gives 2; a line ordering 0 divides by 1 instead.
                bomcfg.Quantity = dr("Qty") / IIf(LineItems.Item(CType(dr("SOIDisplayOrder"), Integer)).QtyOrdered = 0, 1, LineItems.Item(CType(dr("SOIDisplayOrder"), Integer)).QtyOrdered)
                LineItems.Item(CType(dr("SOIDisplayOrder"), Integer)).IsConfigurableBOM = True
                LineItems.Item(CType(dr("SOIDisplayOrder"), Integer)).AddBOMConfig(bomcfg)
            Next

            ' Retrieve Authorized total
            If Me.TranType = NCDataTypes.NC_TranType.NC_TranType_Quote Then
                If ds.Tables(2).Rows.Count > 0 Then
                    ' For quotes, the first row of table 2 supplies SOID and SOTranTypeID, which
                    ' replace the source reference read from the header.
                    mSourceRef.DocNo = CInt(ds.Tables(2).Rows(0).Item("SOID"))
                    mSourceRef.TranType = CType(ds.Tables(2).Rows(0).Item("SOTranTypeID"), NCDataTypes.NC_TranType)
                End If
            Else
                If ds.Tables(2).Rows.Count > 0 Then
                    ' TotalAuthorized is taken only for auth-only or voice-auth payments while the
                    ' QBMSConnectionTicket preference is empty; every other case sets it to 0.
                    If (Me.Payment.PaymentTranType = NCDataTypes.CCTranType.Auth_only Or Me.Payment.PaymentTranType = NCDataTypes.CCTranType.voice_auth) And objPrefs("QBMSConnectionTicket", "") = "" Then
                        Me.Payment.TotalAuthorized = CType(Nlz(ds.Tables(2).Rows(0).Item("TotalAuthorized"), 0), Double)
                    Else
                        Me.Payment.TotalAuthorized = 0
                    End If
                Else
                    Me.Payment.TotalAuthorized = 0
                End If
            End If

            For Each dr As DataRow In ds.Tables(3).Rows
                ' Work-order rows also address line items by display order, so each must match a
                ' loaded line.
                lineItem = LineItems.Item(CType(dr.Item("SOIDisplayOrder"), Integer))
                lineItem.WOLoc = CType(dr.Item("WOLoc"), Integer)
                lineItem.WOStatus = CType(CInt(dr.Item("WOStatus")), NCDataTypes.NC_Status)
            Next

            ' Reuses the same SQLHelper; the first DataSet is no longer needed once its four
            ' tables have been read.
            ds = ctr.GetDataSet(" exec sp_LoadDep " & DocNo & "," & CInt(TranType) & ",0", Nothing, Nothing, Nothing, True)

            ' This query pulls back ALL the Dependency data
            For Each dr As DataRow In ds.Tables(0).Rows
                ' Dependencies whose target line is not on this order are skipped.
                If LineItems.Exists(CType(dr.Item("TargetLineNo"), Integer)) Then
                    dep = LoadDep(False, _
                                        CType(dr("DepID"), Integer), _
                                        CType(dr("SourceID"), Integer), _
                                        CType(dr("SourceTranType"), NCDataTypes.NC_TranType), _
                                        CType(dr("SourceDate"), Date), _
                                        CType(dr("SourceLineNo"), Short), _
                                        CType(dr("DepItemID"), Integer), _
                                        CType(dr("TargetID"), Integer), _
                                        CType(dr("TargetTranType"), NCDataTypes.NC_TranType), _
                                        CType(dr("TargetDate"), Date), _
                                        CType(dr("TargetLineNo"), Short), _
                                        GetDisplayQty(LineItems(CType(dr("TargetLineNo"), Integer)).ConversionRate, CType(dr("Quantity"), Double), 1), _
                                        CType(dr("Locked"), Boolean), 0.0, True, Nothing)
                    dep.SourceDate = dr("SourceDate")
                    ' A dependency is attached only when its target date matches an existing ship
                    ' date of that line; otherwise it is dropped.
                    If LineItems(CType(dr("TargetLineNo"), Integer)).ShipDates.Exists(CType(dr("TargetDate"), Date)) Then
                        LineItems(CType(dr("TargetLineNo"), Integer)).ShipDates.Item(CType(dr("TargetDate"), Date)).Dependency.Add(dep)
                    End If
                End If
            Next
            mIsLoaded = True
            ResetConvRate()
            ' Change flags are reset and mIsNew cleared after everything is loaded, so the freshly
            ' read values do not count as edits.
            Me.ResetHasChanged(False)
            mIsNew = False
            Dim dTotal As Double = CType(Me.Amount(False), Double)
            ' Example: a discount of 10 on an Amount of 200 gives mDiscountRate 0.05; a zero total
            ' skips the division and leaves the rate unchanged.
            If dTotal <> 0 Then
                'Set original rate make sure order has some balance
                mDiscountRate = mDiscountAmount / dTotal
            End If
            Me.ReloadAvailable()
        Catch ex As Exception
            ' Throw without an argument rethrows the same exception with its original stack trace.
            Throw
        Finally
            lineItem = Nothing
            shipTo = Nothing
            shipDate = Nothing
            ds = Nothing
            ' Runs on success and on failure, including the not-found case.
            ctr.CloseConnection()
        End Try
    End Sub

End Class
