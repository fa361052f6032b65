' Part of the SalesOrder class that loads order lines from database rows, writes existing lines
' back in an order that respects their saved display positions, and resets the order to a blank
' new document. LoadSalesOrderItem appends a line to LineItems and fills it, plus its item
' defaults, tax code and dependency, from one joined row. Clear and AddNew rebuild every header
' field and child object, then UpdateHeaderInfo publishes the order as the shared object of the
' session keyed by TicketField. ResetHasChanged sets the change flags on the header and child
' objects to one value.
Imports System.Data.SqlClient
Imports AOSecurity
Imports System.Math
Imports NCDataTypes
Imports log4net


Partial Public Class SalesOrder

    ''' <summary>
    ''' Appends an empty line through LineItems.AddLine and fills it from one joined row, so the
    ''' returned item is already part of the collection. Columns cast directly without Nlz (for
    ''' example SOIConversionRate, SOIUOMID, AverageCost, HasLotSer) must not be DBNull, or the cast
    ''' throws.
    ''' </summary>
    Private Function LoadSalesOrderItem(ByVal drows As DataRow) As OrderLineItem
        Dim objDep As DependencyInfo
        Dim objSDItemInfo As ItemInfo
        Dim objItem As OrderLineItem
        objDep = New DependencyInfo
        objItem = LineItems.AddLine(0, "", 0, 0, "", 0, 0, 0)
        objItem.ItemType = CType(drows.Item("NCItemTypeID"), NC_ItemType)
        objItem.Comment = Nlz(drows("SOIComment"), "")
        objItem.Description = Nlz(drows("SOIDescription"), "")

        objItem.ConversionRate = CType(drows("SOIConversionRate"), Double)
        ' ConversionRate is assigned just above because Price and Cost are both converted with it
        ' and the order's current exchange rate.
        objItem.Price = GetDisplayAmount(objItem.ConversionRate, CType(drows("SOIPrice"), Double), mFX.ExchangeRate)
        objItem.StyleMatrixID = CType(Nlz(drows("SOIMatrixID"), 0), Integer)
        objItem.UOM = CType(drows.Item("SOIUOMID"), Integer)

        objItem.SalesTaxCodeObject.ID = CType(Nlz(drows("SOISalesTaxCode"), 0), Integer)
        objItem.SalesTaxCodeObject.HasChanges = True

        objItem.SalesTaxCodeObject.IsTaxable = CType(Nlz(drows("SOIIsTaxable"), False), Boolean)
        objItem.SalesTaxCodeObject.StateTaxRate = CType(Nlz(drows("SOIStateTaxRate"), 0), Double)
        objItem.SalesTaxCodeObject.FedTaxRate = CType(Nlz(drows("SOIFedTaxRate"), 0), Double)

        objItem.Cost = GetDisplayAmount(objItem.ConversionRate, CType(drows.Item("AverageCost"), Double), mFX.ExchangeRate)
        objItem.IsCleared = CType(drows.Item("SOIIsCleared"), Boolean)
        objItem.Index = CType(drows.Item("SOICntr"), Integer)
        objItem.IsSerialized = CType(drows.Item("HasLotSer"), Boolean)

        ' The target transaction columns become the line's dependency, with each part 0 when the
        ' line has no target.
        objDep.DocNo = CInt(Nlz(drows("SOITargetTranID"), 0))
        objDep.TranType = CType(Nlz(drows("SOITargetTranType"), 0), NC_TranType)
        objDep.LineNo = CType(Nlz(drows("SOITargetTranSeqNo"), 0), Int16)

        objItem.Depedency = objDep

        objItem.Class_Renamed = CType(Nlz(drows("SOIClassId"), 0), Integer)
        objItem.ItemID = CType(drows.Item("SOIItemID"), Integer)
        objItem.NameNumber = CStr(drows.Item("FullName"))
        objItem.PrevLineNo = CType(drows.Item("SOIDisplayOrder"), Integer)

        ' Only BOM and Job lines get a work order location. If the WOLocIsSOShipFrom preference is
        ' on and the order has a nonzero Location, the order's location wins; otherwise the row's
        ' WOLoc is used, with 0 when it is empty.
        If objItem.ItemType = NC_ItemType.NC_ItemType_BOM Or objItem.ItemType = NC_ItemType.NC_ItemType_Job Then
            If CType(mobjPrefs.GetValue("WOLocIsSOShipFrom", False), Boolean) = True And Not Me.Location = 0 Then
                objItem.WOLoc = Me.Location
            Else
                objItem.WOLoc = CInt(Nlz(drows("WOLoc"), 0))
            End If
        End If

        'Load item info from db
        objSDItemInfo = objItem.SDItemInfo
        ' The line's own tax flag comes from SOIIsTaxable, while the item default set further down
        ' comes from the sales tax code's SalesTaxCodeIsTaxable.
        objItem.IsTaxable = CType(Nlz(drows("SOIIsTaxable"), False), Boolean)
        objSDItemInfo.DftAccounts.AssetAccount = CType(Nlz(drows("AssetAccountRef"), 0), Integer)
        objSDItemInfo.DftAccounts.COGSAccount = CType(Nlz(drows("COGSAccountRef"), 0), Integer)
        objSDItemInfo.DftAccounts.IncomeAccount = CType(Nlz(drows("SalesAccountRef"), 0), Integer)
        objSDItemInfo.DftAccounts.ExpenseAccount = CType(Nlz(drows("ExpenseAccountRef"), 0), Integer)

        objSDItemInfo.Weight = CType(drows.Item("Weight"), Double)
        objSDItemInfo.DefaultBin = CInt(CType(Nlz(drows("BinID"), 0), Integer))
        ' Any nonzero PriceLevelID marks the item as having volume pricing; 0 or an empty value
        ' means none.
        objSDItemInfo.HasVolumePrice = IIf(CType(Nlz(drows("PriceLevelID"), 0), Integer) = 0, False, True)

        objSDItemInfo.IsTaxable = CType(Nlz(drows("SalesTaxCodeIsTaxable"), False), Boolean)
        objSDItemInfo.SalesTaxCodeID = CType(Nlz(drows("SalesTaxCodeRef"), 0), Integer)
        objSDItemInfo.StandardPrice = GetDisplayAmount(CType(objItem.ConversionRate, Double), CType(Nlz(drows("SOIStdPrice"), 0), Double), CType(mFX.ExchangeRate, Double))
        objSDItemInfo.StandardCost = GetDisplayAmount(CType(objItem.ConversionRate, Double), CType(Nlz(drows("SOIStdCost"), 0), Double), CType(mFX.ExchangeRate, Double))
        objSDItemInfo.AliasPartNoID = CType(Nlz(drows("AliasPartNoID"), 0), Integer)
        objSDItemInfo.CustomerPartNo = CStr(Nlz(drows("SOICustomerNum"), ""))
        objItem.SDItemInfo = objSDItemInfo

        ' Kit fields are read only for lines in a kit group. KitItemID and KitGroupID are then
        ' cast directly and must be present.
        If Nlz(drows("KitGroupID"), 0) <> 0 Then
            objItem.KitID = CInt(drows("KitItemID"))
            objItem.KitGroupID = CInt(drows("KitGroupID"))
            objItem.KitComponentID = CInt(Nlz(drows("KitComponentID"), 0))
            objItem.KitSelectionID = CInt(Nlz(drows("KitSelectionID"), 0))

            ' A BOM or Job component with KitSelectionID 0 is flagged as a configurable BOM. For
            ' example, KitGroupID 4 with KitSelectionID 0 sets the flag, but KitSelectionID 7 does
            ' not.
            If (objItem.ItemType = NC_ItemType.NC_ItemType_BOM Or objItem.ItemType = NC_ItemType.NC_ItemType_Job) _
                And objItem.KitSelectionID = 0 Then

                objItem.IsConfigurableBOM = True
            End If
        End If

        ' Custom field values are taken from the same row into the line's CustomFieldTable.
        objFlds.LoadValues(drows, objItem.CustomFieldTable, objItem)
        Return objItem
    End Function
    ''' <summary>
    ''' Walks the 1-based lines from currLine to the end and saves each one loaded from the
    ''' database; lines with Index 0 have no SOICntr yet and are skipped.
    ''' </summary>
    Private Sub SaveCurrentItems(ByRef currLine As Integer, ByRef dsItems As DataSet, Optional ByRef adpSOI As SqlDataAdapter = Nothing, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Tran As SqlTransaction = Nothing)
        Dim i As Integer
        Dim objItem As OrderLineItem

        For i = currLine To Me.LineItems.Count
            objItem = Me.LineItems.Item(i)

            If objItem.Index = 0 Then
                'this is a new item
            Else
                If objItem.PrevLineNo < i And Me.LineItems.Count > i Then
                    SaveCurrentItems(i + 1, dsItems, adpSOI, Conn, Tran)
                End If

                SaveItem(adpSOI, dsItems, objItem, i, Conn, Tran)
            End If
        Next

    End Sub

#Region " Properties "


    ''' <summary>
    ''' Marks each contained class internally as though it were loaded from the
    ''' database, and sets HasChanged to the value provided
    ''' </summary>
    ''' <remarks>This is used to flag objects as changed (or not) so only the changes are updated</remarks>
    Friend Sub ResetHasChanged(ByRef bValue As Boolean)
        ' Setting False on the header, discount, ship method, payment and line collection lets
        ' later saves treat the current state as the loaded baseline.
        mHasChanged = bValue
        mDiscount.HasChanges = bValue
        mShipMethod.HasChanges = bValue
        mPayment.HasChanged = bValue
        LineItems.HasChanged = bValue

    End Sub
    ''' <summary>
    ''' Reassigns each line item's conversion rate to itself
    ''' </summary>
    Private Sub ResetConvRate()
        Dim i As Integer
        Dim objLine As OrderLineItem
        For i = 1 To Me.LineItems.Count Step 1
            objLine = Me.LineItems.Item(i)
            ' The self-assignment makes the ConversionRate setter run again for each line with its
            ' current value.
            objLine.ConversionRate = objLine.ConversionRate
        Next
    End Sub
    ''' <summary>
    ''' Returns every header field and child object to new-order defaults and marks the order new.
    ''' </summary>
    Public Sub Clear()
        mDiscountIsByAmount = False
        mIsEDIOrder = False
        mFX = Nothing
        ' A fresh currency object with rate 1 means amounts are not converted until a currency is
        ' set.
        mFX = New aoCurrency
        mFX.ExchangeRate = 1
        iTry = 0
        mAllowBackOrder = True
        mSourceRef.DocNo = 0
        mSourceRef.TranType = 0
        mDocNo = 0
        mShipDate = FormatDateTime(System.DateTime.Now, DateFormat.ShortDate)
        mDocDate = FormatDateTime(System.DateTime.Now, DateFormat.ShortDate)
        mShipTo = 0
        mLocation = 0
        mClass = 0
        mSalesRep = 0
        mTerms = New Term
        mCustomerPO = ""
        mCustomer = New Customer
        mCustomer = New Customer(TicketField, objPrefs, objFlds)
        mMemo = ""
        mPreparedBy = ""
        ' Location is first zeroed, then replaced: 10 in single-location mode, otherwise the
        ' DefaultShipFrom preference.
        If mOneLoc Then
            mLocation = 10
        Else
            mLocation = CInt(objPrefs("DefaultShipFrom", CType(0, Long)))
        End If
        ' When the SORequireApproval preference is on, a cleared order starts unapproved.
        mIsApproved = Not CType(objPrefs("SORequireApproval", False), Boolean)
        mIsCreditHold = False
        mFOB = ""
        mFactor = 1
        mIsLoaded = False
        mHasChanged = False

        ' The line collection gets this order as its Parent.
        mItems = New OrderLineItems(TicketField, mobjPrefs, mobjFlds)
        mItems.Parent = Me
        mDiscount = New Discount
        mItemSalesTax = New ItemSalesTax
        mShipMethod = Nothing
        mShipMethod = New ShipMethod
        mShipAmount = 0
        mPayment = Nothing
        mPayment = New Payment(TicketField, mobjPrefs, mobjFlds)
        mProcessPaymentOnSave = False
        mReceivePaymentInQBOnSave = False
        mStateTaxAmount = 0
        mStateTaxableAmount = 0
        mFedTaxAmount = 0
        mFedTaxableAmount = 0
        mDiscountAmount = 0
        mDiscountRate = 0
        ' Created and modified dates are both set to now, and the creator is copied from the last
        ' modifier.
        mRecInfo.CreatedBy = mRecInfo.ModifiedBy
        mRecInfo.ModifiedDate = Now
        mRecInfo.CreatedDate = Now
        mIsNew = True
        Me.UpdateHeaderInfo()
    End Sub
    Public Sub Activate()
        Me.UpdateHeaderInfo()
    End Sub
    ''' <summary>
    ''' Requires a session registered under TicketField. It makes this order that session's shared
    ''' object and copies the transaction type to Nav.
    ''' </summary>
    Friend Sub UpdateHeaderInfo()
        Dim objSess As SessionObjects

        objSess = CType(App.Sessions.Item(TicketField), SessionObjects)
        objSess.objShare = Me

        Me.Nav.TranType = mTranType
    End Sub

    ''' <summary>
    ''' Clears the order, then applies the requested transaction type. It returns the same instance
    ''' so calls can be chained.
    ''' </summary>
    Public Function AddNew(ByVal TranType As NC_TranType) As SalesOrder

        Clear()
        Me.TranType = TranType
        DocNo = 0 'resetting parent object will not affect lineitems
        mIsLoaded = True
        ResetConvRate()
        ' Change flags are reset after the defaults are applied, so a fresh order begins with no
        ' pending changes.
        ResetHasChanged(False)
        ' Called again after TranType is set, because the call inside Clear ran with the previous
        ' type.
        Me.UpdateHeaderInfo()

        colCF = New Collection

        Return Me

    End Function

#End Region

End Class
