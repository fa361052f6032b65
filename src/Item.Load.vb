Imports System.Data.SqlClient

Partial Public Class Item

    ''' <summary>
    ''' Loads the item from ItemInventory (its group first, then the item's own units, rates and
    ''' accounts over the group's), its custom fields, vendors, customer part numbers, relations,
    ''' images and kit, and leaves it unchanged. Returns the item itself; an unknown ID raises RECORD_NOT_FOUND.
    ''' IsReadOnly and FromDocument are the callers' switches for an item shown on a document; they
    ''' change nothing here.
    ''' </summary>
    Public Function Load(ByVal ID As Integer, Optional ByVal IsReadOnly As Boolean = False, Optional ByVal FromDocument As Boolean = False) As Item
        Dim hlpr As New SQLHelper
        Try
            ' The batch returns seven result sets that are read below by position: 0 is the item
            ' row, 1 the vendors, 2 the customer part numbers, 3 the relations, 4 the images, 5
            ' the kit components with their selections, and 6 the kit rules. Reordering these
            ' SELECT statements would hand the wrong table to each loader. In the rule query,
            ' DisplayOrder is the number of earlier components of the same kit, so components
            ' ordered 10, 20 and 30 become 0, 1 and 2.
            Dim ds As DataSet = hlpr.GetDataSet("SELECT * FROM ItemInventory WHERE NCItemInventoryID = @ID;" & _
                " SELECT ItemVendor.*, Vendor.Name AS VendorName FROM ItemVendor INNER JOIN Vendor ON ItemVendor.NCVendorID = Vendor.NCVendorID WHERE ItemVendor.NCItemInventoryID = @ID ORDER BY IVCntr;" & _
                " SELECT CustomerID, CustomerNo, ICID FROM ItemCustomer WHERE ItemID = @ID ORDER BY ICID;" & _
                " SELECT ItemRelation.RelatedItemID, ItemInventory.FullName, ItemRelation.RelatedItemTypeID, ItemRelation.Description FROM ItemRelation INNER JOIN ItemInventory ON ItemRelation.RelatedItemID = ItemInventory.NCItemInventoryID WHERE ItemRelation.PrimaryItemID = @ID;" & _
                " SELECT PicName, PicPath, IsDefault, 1 AS InDB, ItemImageID AS IdentID FROM tblItemImages WHERE ItemID = @ID ORDER BY ItemImageID;" & _
                " SELECT c.KitComponentID, c.DisplayOrder, c.ComponentName, c.Description, c.ComponentType, c.IsActive, c.IsPrintable, s.KitSelectionID, s.KitSelectionItemID, i.FullName, i.SalesDesc, s.Price, s.QtyPerUnit, s.IsDefault, s.BOMCompID, s.IsOptional" & _
                " FROM KitComponent c INNER JOIN KitSelection s ON s.KitComponentID = c.KitComponentID INNER JOIN ItemInventory i ON i.NCItemInventoryID = s.KitSelectionItemID WHERE c.KitItemID = @ID ORDER BY c.DisplayOrder, s.KitSelectionID;" & _
                " SELECT (SELECT COUNT(*) FROM KitComponent o WHERE o.KitItemID = r.KitItemID AND o.DisplayOrder < c.DisplayOrder) AS DisplayOrder, r.CntrID, r.KitComponentID, c.ComponentName AS KitComponentName, r.KitComponentItemID, i.FullName AS KitItemName," & _
                " r.PreComponentID, p.ComponentName AS PreComponentName, r.PreComponentItemID, pi.FullName AS PreItemName FROM KitRule r INNER JOIN KitComponent c ON c.KitComponentID = r.KitComponentID INNER JOIN KitComponent p ON p.KitComponentID = r.PreComponentID" & _
                " INNER JOIN ItemInventory i ON i.NCItemInventoryID = r.KitComponentItemID INNER JOIN ItemInventory pi ON pi.NCItemInventoryID = r.PreComponentItemID WHERE r.KitItemID = @ID ORDER BY r.CntrID", _
                , , {New SqlParameter("@ID", ID)})
            ' This check runs before Clear, so an unknown ID raises before any of the item's
            ' current values are wiped.
            If Not DsTableHasRows(ds, 0) Then
                RaiseError(ModErrorHandler.AOErrors.RECORD_NOT_FOUND, "Item:Load", "Item " & ID & " does not exist.")
            End If
            Clear()
            ' objUser is replaced only when the ticket has a session; otherwise the existing user
            ' stays.
            If App.Sessions.Contains(TicketField) Then objUser = CType(App.Sessions(TicketField), SessionObjects).objUser
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            ' LoadBOM reads the ID property later, so the ID has to be set here before the BOM is
            ' loaded.
            mID_Renamed = ID
            mGroup.ID = Nlz(dr("MakeUseTypeID"), 0)
            ' mSavedItemType is read from the group right after the group ID is assigned, before
            ' the overrides below write onto mGroup.
            mSavedItemType = mGroup.ItemType
            mName = Nlz(dr("Name"), "")
            mFullName = Nlz(dr("FullName"), "")
            mProxyID = Nlz(dr("Proxy"), 0)
            mNotes = Nlz(dr("Notes"), "")
            mSFID = Nlz(dr("SFId"), "")
            mSalesTaxCode.ID = Nlz(dr("SalesTaxCodeRef"), 0)
            mSalesDesc = Nlz(dr("SalesDesc"), "")
            mQtyOnHand = Nlz(dr("QuantityOnHand"), 0)
            mAverageCost = Nlz(dr("AverageCost"), 0)
            mWeight = Nlz(dr("Weight"), 0)
            mBinID = Nlz(dr("BinID"), 0)
            ' IsActive is stored as a number. CInt(True) is -1, and Abs turns it into 1, while
            ' False gives 0. A NULL counts as True, so it also yields 1.
            mIsActive = Abs(CInt(Nlz(dr("IsActive"), True)))
            mPrice = Nlz(dr("Price"), 0)
            mPurchDesc = Nlz(dr("PurchaseDesc"), "")
            mPurchaseCost = Nlz(dr("PurchaseCost"), 0)
            ' The working cost starts out equal to the stored purchase cost.
            mCost = mPurchaseCost
            mMftgPartNum = Nlz(dr("MftgPartNumber"), "")
            mUPC = Nlz(dr("UPC"), "")
            mReorderPoint = Nlz(dr("ReorderPoint"), 0)
            mReorderAmount = Nlz(dr("ReorderAmount"), 0)
            mManID = Nlz(dr("ManID"), 0)
            mVolume = Nlz(dr("Volume"), 0)
            mMaxQty = Nlz(dr("MaxQty"), 0)
            mMakeLeadTime = Nlz(dr("MakeTime"), 0)
            mSalesLeadTime = Nlz(dr("Leadtime"), 0)
            mProducedAsUOM.ID = Nlz(dr("ProducedUOMId"), 0)
            mProducedConvRate = Nlz(dr("ProduceFactor"), 0)
            m_Class = Nlz(dr("DefaultClassId"), 0)
            mHasLotSer = Nlz(dr("HasLotSer"), False)
            mLinkFile = Nlz(dr("ImageFile"), "")
            mQB.ID = Nlz(dr("ListID"), "")
            mQB.EditSeq = Nlz(dr("EditSequence"), "")
            ' A NULL timestamp falls back to the current time, and the record info copies both
            ' values.
            mDateCreated = Nlz(dr("TimeCreated"), Now)
            mDateLastModified = Nlz(dr("TimeModified"), Now)
            mRecInfo.CreatedDate = mDateCreated
            mRecInfo.ModifiedDate = mDateLastModified
            ' The item's own units, rates and accounts override the group's; a NULL keeps the group's.
            With mGroup
                ' Zero also means "not set" here, so a stored 0 keeps the group's value just as
                ' NULL does. For example, a PriceLevelID of NULL or 0 leaves the group's price
                ' level, while 5 sets it to 5.
                If Nlz(dr("PriceLevelID"), 0) <> 0 Then .PriceLevel = dr("PriceLevelID")
                If Nlz(dr("NCUnitOfMeasureID"), 0) <> 0 Then .PrimaryUOM = dr("NCUnitOfMeasureID")
                If Nlz(dr("UseUOMID"), 0) <> 0 Then .UsedAsUOM = dr("UseUOMID")
                If Nlz(dr("PurchasesUOMID"), 0) <> 0 Then .PurchasedAsUOM = dr("PurchasesUOMID")
                If Nlz(dr("SaleUOMID"), 0) <> 0 Then .SoldAsUOM = dr("SaleUOMID")
                If Nlz(dr("UseFactor"), 0) <> 0 Then .UsedAsConvRate = dr("UseFactor")
                If Nlz(dr("SaleFactor"), 0) <> 0 Then .SoldAsConvRate = dr("SaleFactor")
                If Nlz(dr("PurchaseFactor"), 0) <> 0 Then .PurchAsConvRate = dr("PurchaseFactor")
                If Nlz(dr("SalesAccountRef"), 0) <> 0 Then .IncomeAccount = dr("SalesAccountRef")
                If Nlz(dr("AssetAccountRef"), 0) <> 0 Then .AssetAccount = dr("AssetAccountRef")
                If Nlz(dr("COGSAccountRef"), 0) <> 0 Then .COGSAccount = dr("COGSAccountRef")
                If Nlz(dr("ExpenseAccountRef"), 0) <> 0 Then .ExpenseAccount = dr("ExpenseAccountRef")
            End With
            ' Custom fields, vendors, BOM and kit load only when their objects exist on this item.
            ' Customer part numbers, relations and images always load.
            If objFlds IsNot Nothing Then objFlds.LoadValues(ds, CustomFieldTable, Me)
            If mItemVendors IsNot Nothing Then mItemVendors.Load(Me, ds.Tables(1))
            mItemCustomers.Load(Me, ds.Tables(2))
            mItemRelations.Load(Me, ds.Tables(3))
            mItemImages.Load(Me, ds.Tables(4))
            ' The BOM comes first: a kit selection linked to a BOM component checks that component's item.
            If mBOM IsNot Nothing Then LoadBOM(hlpr)
            If mKit IsNot Nothing Then
                ' Kit rules load after the components, from table 6, while the components come
                ' from table 5.
                mKit.load(Me, ds.Tables(5))
                mKit.LoadKitRules(ds.Tables(6))
            End If
            ' The state flags are set only after every part has loaded. ResetHasChanged comes
            ' last, so the assignments above do not count as pending edits.
            mIsLoaded = True
            mIsNew = False
            ResetHasChanged(False)
            Return Me
        Finally
            ' The connection closes here even when RaiseError or a loader throws. It is the same
            ' helper that LoadBOM used.
            hlpr.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Fills the item's bill of materials (header, steps and their components) from sp_LoadBOM; an item
    ''' without one keeps its new, empty BOM.
    ''' </summary>
    Private Sub LoadBOM(ByVal hlpr As SQLHelper)
        ' proc holds the step being filled. Each change of BOMProcessID from the previous row
        ' calls Processes.Load again, so one step's rows need to come together.
        Dim proc As BOMProcess = Nothing
        ' The item's ID is concatenated into the exec text as a number.
        For Each dr As DataRow In hlpr.GetDataSet("exec sp_LoadBOM " & ID & ",NULL,1,1", Nothing, Nothing, Nothing, True).Tables(0).Rows
            ' The header is filled from the first row only; a BOM ID still at 0 means the header
            ' is not set yet. With no rows at all, the BOM keeps its new, empty state.
            If mBOM.ID = 0 Then
                mBOM.ID = dr("BOMID")
                mBOM.Version = dr("BOMVer")
                mBOM.Instructions = Nlz(dr("BOMInstructions"), "")
                mBOM.IsPhantom = dr("BOMIsPhantom")
                mBOM.CreatedBy = Nlz(dr("BOMCreatedBy"), "")
                mBOM.CreatedDate = Nlz(dr("BOMCreatedDate"), Now)
                mBOM.IsNew = False
            End If
            ' A row with a NULL ProcessID adds no step and no component. It can still have
            ' supplied the header above.
            If IsDBNull(dr("ProcessID")) Then Continue For
            If proc Is Nothing OrElse proc.BOMProcessID <> dr("BOMProcessID") Then
                proc = mBOM.Processes.Load(dr("BOMProcessID"), dr("ProcessID"), dr("LocationID"), Nlz(dr("ProcessDescription"), ""), dr("ProcessName"), dr("TimeToComplete"), Nlz(dr("TimeUOMID"), 0))
            End If
            ' A step row with a NULL BOMComponentID creates or keeps the step without adding a
            ' component.
            If Not IsDBNull(dr("BOMComponentID")) Then
                proc.Components.Load(dr("BOMComponentID"), dr("CompItemID"), dr("CompName"), dr("QuantityPer"), Nlz(dr("CompDescription"), ""), GetUOM(dr("CompDefaultUOMID"), dr("UseUOMID")), _
                    dr("IsCosted"), GetConvRate(dr("UseFactor")), dr("CostPer"), dr("NCItemTypeID"), , , dr("IsOneTime"))
            End If
        Next
        ' The BOM is marked loaded and unchanged even when sp_LoadBOM returned no rows.
        mBOM.IsLoaded = True
        mBOM.ResetHasChanged(False)
    End Sub

End Class
