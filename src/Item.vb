' Models one row of the ItemInventory table as an editable object. Most unit-of-measure, account
' and price-level properties are read from and written to the ItemGroup in mGroup. Vendors, bill
' of materials, kit, relations, images and customers hang off the item as child objects whose
' Parent points back to it. Setters pass each new value through ChangeVal together with either
' mHasChanged or the QB-related mQBHasChanged, and HasChanged combines both flags with the
' children's own flags. A caller builds the item with the ticket/preferences constructor, then
' calls AddNew before setting the group and fields; Save runs Validate, writes the row and
' children in one SQL transaction and then clears every dirty flag.
Imports System.Data.SqlClient
Imports PriteNex.SQLHelper
Imports PriteNex.AppManager
Imports PriteNex.cDAL

<Serializable(), System.Runtime.InteropServices.ProgId("Item_NET.Item")> Partial Public Class Item

    ''' <summary>
    ''' Source name handed to CheckFieldLen and RaiseError, so messages from this class carry the
    ''' same label.
    ''' </summary>
    Private Const MODNAME As String = "Item"
    ''' <summary>
    ''' Declared WithEvents so that mGroup_ItemTypeChanged runs whenever the group reports a type
    ''' change. Because Clear replaces this object with a new ItemGroup, the handler follows
    ''' whichever group is current.
    ''' </summary>
    Private WithEvents mGroup As ItemGroup
    Private mID_Renamed As Integer
    Private mName, mFullName As String
    Private mProxyID As Integer
    Private mNotes, mSalesDesc As String
    Private mQtyOnHand As Double
    Private mAvailableQty As Double
    Private mAverageCost As Double
    Private mWeight As Double
    Private mBinID As Integer
    ''' <summary>
    ''' Stored as a Short rather than a Boolean. Clear and the initializer put -1 here, and the
    ''' IsActive getter treats any non-zero value as active. Save writes the raw number to the
    ''' IsActive column.
    ''' </summary>
    Private mIsActive As Short
    Private mSalesTaxCode As SalesTaxCode
    Private mPrice As Double
    Private mPurchDesc As String
    Private mPurchaseCost As Double
    Private mMftgPartNum As String
    Private mUPC As String
    Private mReorderPoint, mReorderAmount As Double
    Private objUser As User
    ''' <summary>
    ''' Read through its indexer with a fallback value, as in objPrefs("AllowEditGroup", True). The
    ''' group-inherited setters and Save depend on it, so the three-argument constructor must supply
    ''' it before those members are used.
    ''' </summary>
    Friend objPrefs As CompanyPreference
    ''' <summary>
    ''' Supplies GetValue, SetValue and SaveValues for the custom field values held in colCF.
    ''' </summary>
    Friend objFlds As CustomFields
    ''' <summary>
    ''' Session ticket. AddNew uses it to find the session user, and Save uses it to look up the
    ''' user ID stored in CreatedBy.
    ''' </summary>
    Friend TicketField As String
    Private mItemVendors As ItemVendors
    Private mManID As Integer

    Private mCost As Double
    Private mVolume As Double
    Private mMaxQty As Double
    Private mBOM As BillOfMaterials
    Private mKit As Kit
    Private mItemRelations As ItemRelations
    Private mItemCustomers As ItemCustomers

    Private mHasLotSer As Boolean
    Private mLinkFile As String
    ''' <summary>
    ''' Custom field values read and written through objFlds by the default CustomField property.
    ''' CopyFrom takes the source item's collection as is.
    ''' </summary>
    Private colCF As Collection
    Private mItemImages As ItemImages

    Private mDateCreated, mDateLastModified As Date
    Private mIsLoaded As Boolean
    Private mIsNew As Boolean
    ''' <summary>
    ''' Dirty flag for fields that are kept only locally. Many setters pass it to ChangeVal, and
    ''' ResetHasChanged clears it.
    ''' </summary>
    Private mHasChanged As Boolean
    ''' <summary>
    ''' Dirty flag for fields tied to the QB record: name, price, accounts, sales description, tax
    ''' code and active state. Reading Cost or PriceSave can also set it when a derived value moves.
    ''' </summary>
    Private mQBHasChanged As Boolean
    ''' <summary>
    ''' Records the group's item type at the moment of each Save.
    ''' </summary>
    Private mSavedItemType As NCDataTypes.NC_ItemType
    Private mQB As NCDataTypes.QBRef
    ''' <summary>
    ''' Selects which dirty flag Cost and PurchDesc use. It also lets ExpenseAccount change on saved
    ''' items and drops the Expense Account requirement in Validate.
    ''' </summary>
    Private mPurchaseOrSale As Boolean
    ''' <summary>
    ''' When True, the QBType and QBTypeCaption properties report the inventory type as its assembly
    ''' variant.
    ''' </summary>
    Private mIsQBAssembly As Boolean
    ''' <summary>
    ''' Starts as an empty string, and Clear resets it to empty. Its setter skips ChangeVal, so
    ''' assigning it alone never marks the item dirty.
    ''' </summary>
    Private mSFID As String = ""

    ''' <summary>
    ''' Declared for hosts to handle. Of these events, only ItemTypeChanged is raised in the code
    ''' shown here.
    ''' </summary>
    Public Event ActivityMessage(ByRef Message As String)
    Public Event ItemTypeChanged()
    Public Event ItemGroupChanged()
    Public Event OpeningAdj(ByRef DocNo As Integer)
    Public Event Reload()

    ''' <summary>
    ''' Backing value for Class_Renamed, which Save writes to the DefaultClassId column.
    ''' </summary>
    Dim m_Class As Integer
    Dim mRecInfo As NCDataTypes.RecordInfo
    ''' <summary>
    ''' Its ID and Name back ProducedAsUOM and ProducedAsUOMCaption. Both the initializer and Clear
    ''' replace it with a new UOM.
    ''' </summary>
    Dim mProducedAsUOM As UOM
    Dim mProducedConvRate As Double
    Dim mMakeLeadTime As Double
    Dim mSalesLeadTime As Double

    ''' <summary>
    ''' Leaves objPrefs, objFlds and TicketField unset. An item built this way cannot use the
    ''' preference-checked setters or Save until those fields are filled.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Property MakeLeadTime() As Double
        Get
            Return mMakeLeadTime
        End Get
        Set(ByVal Value As Double)
            ' Unlike most setters, this one passes True instead of mIsLoaded as ChangeVal's first
            ' argument. SalesLeadTime, Notes and Class_Renamed do the same.
            mMakeLeadTime = ChangeVal(True, mMakeLeadTime, Value, mHasChanged)
        End Set
    End Property
    Public Property SalesLeadTime() As Double
        Get
            Return mSalesLeadTime
        End Get
        Set(ByVal Value As Double)
            mSalesLeadTime = ChangeVal(True, mSalesLeadTime, Value, mHasChanged)
        End Set
    End Property
    Public ReadOnly Property RecordInfo() As NCDataTypes.RecordInfo
        Get
            Return mRecInfo
        End Get
    End Property

    ''' <summary>
    ''' Returns the ID part of the mQB reference. Clear sets that ID to an empty string.
    ''' </summary>
    Public ReadOnly Property ListID() As String
        Get
            Return mQB.ID
        End Get
    End Property

    Public ReadOnly Property HasQty() As Boolean
        Get
            Return Group.HasQty
        End Get
    End Property

    Public ReadOnly Property ItemType() As NCDataTypes.NC_ItemType
        Get
            Return Group.ItemType
        End Get
    End Property

    Public ReadOnly Property QBTypeCaption() As String
        Get
            ' Both parts of the test are evaluated. Example: a group caption of "Inventory Part"
            ' with mIsQBAssembly set yields "Inventory Assembly"; any other caption passes through
            ' unchanged.
            If Group.QBTypeCaption = "Inventory Part" And mIsQBAssembly Then
                Return "Inventory Assembly"
            Else
                Return Group.QBTypeCaption
            End If
        End Get
    End Property

    Public ReadOnly Property QBType() As String
        Get
            ' Same rule as QBTypeCaption, applied to the type code: "ItemInventory" becomes
            ' "ItemInventoryAssembly" only when mIsQBAssembly is True.
            If Group.QBType = "ItemInventory" And mIsQBAssembly Then
                Return "ItemInventoryAssembly"
            Else
                Return Group.QBType
            End If
        End Get
    End Property

    Public ReadOnly Property DateCreated() As Date
        Get
            Return mDateCreated
        End Get
    End Property

    Public ReadOnly Property DateLastModified() As Date
        Get
            Return mDateLastModified
        End Get
    End Property
    Public ReadOnly Property ItemImages() As ItemImages
        Get
            Return mItemImages
        End Get
    End Property

    Public ReadOnly Property ItemRelations() As ItemRelations
        Get
            Return mItemRelations
        End Get
    End Property

    Public ReadOnly Property ItemCustomers() As ItemCustomers
        Get
            Return mItemCustomers
        End Get
    End Property

    Public ReadOnly Property ItemKit() As Kit
        Get
            Return mKit
        End Get
    End Property

    Public Property ItemBOM() As BillOfMaterials
        Get
            Return mBOM
        End Get
        Set(ByVal Value As BillOfMaterials)
            mBOM = Value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return mNotes
        End Get
        Set(ByVal Value As String)
            ' Allows at most 4000 characters. When CheckFieldLen returns False, the setter leaves
            ' mNotes unchanged.
            If Not CheckFieldLen("Notes", Value, 4000, MODNAME) Then Exit Property
            mNotes = ChangeVal(True, mNotes, Value, mHasChanged)
        End Set
    End Property

    ''' <summary>
    ''' Reads mGroup directly rather than through the Group property, so it needs a group object to
    ''' exist.
    ''' </summary>
    Public ReadOnly Property CostType() As NCDataTypes.CostTypes
        Get
            Return mGroup.CostType
        End Get
    End Property

    ''' <summary>
    ''' The getter is not a plain read. For a SUMBOM cost type it takes the bill of materials'
    ''' TotalCost, or 0 when there is no BOM. If that differs from mCost, it stores the new value
    ''' and sets mQBHasChanged. Example: mCost 10 and a BOM total of 12.5 leave mCost at 12.5 and
    ''' mark the item changed. Save reads Cost, so this refresh also happens during a save.
    ''' </summary>
    Public Property Cost() As Double
        Get
            Dim iCost As Double
            If Group.CostType = NCDataTypes.CostTypes.SUMBOM Then
                If ItemBOM Is Nothing Then
                    iCost = 0
                Else
                    iCost = ItemBOM.TotalCost
                End If
            Else
                iCost = mCost
            End If

            ' Updates the cached value only when the derived cost moved, so repeated reads do not
            ' keep raising the flag.
            If iCost <> mCost Then
                mQBHasChanged = True
                mCost = iCost
            End If
            Return mCost
        End Get
        Set(ByVal Value As Double)
            ' Setting the value already held does nothing, not even the cost-type checks below.
            If mCost = Value Then Exit Property
            ' DefaultVendor and SUMBOM costs come from other objects, so a direct assignment is
            ' reported as invalid for both of them.
            If Group.CostType = NCDataTypes.CostTypes.DefaultVendor Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_VAL_FOR_PROPERTY, "Item:Cost_Let", _
                        "The cost can only be changed by updating the default vendor's cost")
            ElseIf Group.CostType = NCDataTypes.CostTypes.SUMBOM Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_VAL_FOR_PROPERTY, "Item:Cost_Let", _
                        "The cost can only be changed by updating the default Bill of Materials' total cost")
            End If
            ' The value of mPurchaseOrSale decides whether a cost edit counts as a local change or
            ' a QB change.
            If mPurchaseOrSale Then
                mCost = ChangeVal(mIsLoaded, mCost, Value, mHasChanged)
            Else
                mCost = ChangeVal(mIsLoaded, mCost, Value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property LinkFile() As String
        Get
            Return mLinkFile
        End Get
        Set(ByVal Value As String)

            ' Link paths longer than 250 characters are refused by CheckFieldLen, and the old path
            ' is kept.
            If Not CheckFieldLen("Link File", Value, 250, MODNAME) Then Exit Property

            mLinkFile = ChangeVal(mIsLoaded, mLinkFile, Value, mHasChanged)

        End Set
    End Property

    Public Property HasLotSer() As Boolean
        Get
            Return mHasLotSer
        End Get
        Set(ByVal Value As Boolean)
            mHasLotSer = ChangeVal(mIsLoaded, mHasLotSer, Value, mHasChanged)
        End Set
    End Property

    Public Property Manufacturer() As Integer
        Get
            Return mManID
        End Get
        Set(ByVal Value As Integer)
            mManID = ChangeVal(mIsLoaded, mManID, Value, mHasChanged)
        End Set
    End Property

    Public Property Weight() As Double
        Get
            Return mWeight
        End Get
        Set(ByVal Value As Double)
            mWeight = ChangeVal(mIsLoaded, mWeight, Value, mHasChanged)
        End Set
    End Property

    ''' <summary>
    ''' Unrounded price. For Group-type items whose kit has more than one component, the price is
    ''' the kit components' Total, and a difference updates mPrice and sets mQBHasChanged. Example:
    ''' kit total 45 with mPrice 40 gives 45. A kit with zero or one component keeps its own stored
    ''' price.
    ''' </summary>
    Public ReadOnly Property PriceSave() As Double
        Get
            ' AndAlso keeps ItemKit from being touched for every other item type.
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group AndAlso ItemKit.Components.Count > 1 Then
                Dim dTotal As Double = ItemKit.Components.Total
                If mPrice <> dTotal Then
                    mPrice = dTotal
                    mQBHasChanged = True
                End If
            End If
            Return mPrice
        End Get
    End Property

    Public Property Price() As Double
        Get
            ' Rounds PriceSave to the number of decimal places that GetDecimalPrice returns for
            ' these preferences. Example: with 2 places, 12.3456 becomes 12.35.
            Return Math.Round(PriceSave, GetDecimalPrice(objPrefs))
        End Get
        Set(ByVal Value As Double)

            ' Compares the string forms of the old and new values, so a value whose text matches
            ' the stored one is treated as no change.
            If CStr(mPrice) = CStr(Value) Then
                Exit Property
            End If

            ' Mirrors PriceSave: multi-component kit prices are derived from the kit, so direct
            ' edits are refused for them.
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then
                If ItemKit.Components.Count > 1 Then
                    RaiseError(ModErrorHandler.AOErrors.INVALID_VAL_FOR_PROPERTY, "Item:Price_Let", _
                        "The price for an item with a kit can only be modified by modfying the kit items.")
                End If
            End If

            'following condition is to avoid update when setting price at load
            mPrice = ChangeVal(mIsLoaded, mPrice, Value, mQBHasChanged)

        End Set
    End Property

    Public Property MaxQty() As Double
        Get
            Return mMaxQty
        End Get
        Set(ByVal Value As Double)
            mMaxQty = ChangeVal(mIsLoaded, mMaxQty, Value, mHasChanged)
        End Set
    End Property

    Public Property Volume() As Double
        Get
            Return mVolume
        End Get
        Set(ByVal Value As Double)
            mVolume = ChangeVal(mIsLoaded, mVolume, Value, mHasChanged)
        End Set
    End Property

    Public Property Bin() As Integer
        Get
            Return mBinID
        End Get
        Set(ByVal Value As Integer)
            mBinID = ChangeVal(mIsLoaded, mBinID, Value, mHasChanged)
        End Set
    End Property

    Public Property Proxy() As Integer
        Get
            Return mProxyID
        End Get
        Set(ByVal Value As Integer)
            mProxyID = ChangeVal(mIsLoaded, mProxyID, Value, mHasChanged)
        End Set
    End Property

    Public Property SalesForceID() As String
        Get
            Return mSFID
        End Get
        Set(ByVal value As String)
            mSFID = value
        End Set
    End Property
    ''' <summary>
    ''' True for any non-zero Proxy ID. Validate additionally requires that the referenced item has
    ''' no proxy of its own.
    ''' </summary>
    Public ReadOnly Property HasProxy() As Boolean
        Get
            If Proxy = 0 Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return mID_Renamed
        End Get
    End Property
    ''' <summary>
    ''' Everything before the last colon of the full name. Example: "A:B:C" gives "A:B"; a name with
    ''' no colon gives "".
    ''' </summary>
    Public Property Parent() As String
        Get
            If InStr(1, mFullName, ":") <> 0 Then
                Return Left(mFullName, InStrRev(mFullName, ":") - 1)
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            ' The parent is put before the name: parent "A" with name "B" gives "A:B".
            If Value <> Parent Then
                ' Only mFullName changes here; mName stays as it is. The QB flag is set directly
                ' without going through ChangeVal, and SubLevel follows the new number of colons.
                mFullName = If(Value = "", mName, Value & ":" & mName)
                mQBHasChanged = True
            End If
        End Set
    End Property
    Public ReadOnly Property FullName() As String
        Get
            Return mFullName
        End Get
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
            Return Group.PriceLevel
        End Get
        Set(ByVal Value As Integer)
            ' The early exit compares against the group's value, so assigning an unchanged value
            ' never reaches the preference check.
            If Group.PriceLevel = Value Then Exit Property
            ' The AllowEditGroup preference blocks edits to group-inherited values only once the
            ' item is loaded, so values set during loading always pass. SetGroupProperties and
            ' CopyFrom set the preference to 1 while they copy, then put it back. The same guard
            ' repeats in each group-backed setter below.
            If Not CBool(objPrefs("AllowEditGroup", True)) And IsLoaded Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_USE_OF_PROPERTY, MODNAME, "Properties inherited from the item's group cannot be directly edited at this time.")
            Else
                Group.PriceLevel = ChangeVal(mIsLoaded, Group.PriceLevel, Value, mHasChanged)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Derived from FullName on every read rather than stored. Save writes it to the SubLevel
    ''' column.
    ''' </summary>
    Public ReadOnly Property SubLevel() As Short
        Get
            Return modShared.GetSubLevel(FullName)
        End Get
    End Property
    Public Property IsActive() As Boolean
        Get
            Return mIsActive <> 0
        End Get
        Set(ByVal Value As Boolean)
            ' Both sides are compared in 1/0 form, because CInt(True) is -1 and the stored value
            ' may be -1. Example: Value True gives Abs(-1) = 1, so -1 and 1 both count as active
            ' and neither is a change.
            mIsActive = ChangeVal(mIsLoaded, Math.Abs(mIsActive), Math.Abs(CInt(Value)), mQBHasChanged)
        End Set
    End Property
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' Names are capped at 31 characters. When CheckFieldLen refuses a name, neither mName
            ' nor mFullName is touched.
            If Not CheckFieldLen("Name", Value, 31, MODNAME) Then Exit Property
            ' The full name keeps the parent: parent "A" with name "B" gives "A:B".
            mFullName = If(Parent = "", Value, Parent & ":" & Value)
            ' Parent was read from the old full name on the line above, so the new full name is
            ' built before mName itself changes.
            mName = ChangeVal(mIsLoaded, mName, Value, mQBHasChanged)
        End Set
    End Property

    Public Property PurchConvRate() As Double
        Get
            Return Group.PurchAsConvRate
        End Get
        Set(ByVal Value As Double)
            If Group.PurchAsConvRate = Value Then Exit Property
            If Not CBool(objPrefs("AllowEditGroup", True)) And IsLoaded Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_USE_OF_PROPERTY, MODNAME, "Properties inherited from the item's group cannot be directly edited at this time.")
            Else
                Group.PurchAsConvRate = ChangeVal(mIsLoaded, Group.PurchAsConvRate, Value, mHasChanged)
            End If
        End Set
    End Property

    Public Property SoldConvRate() As Double
        Get
            Return Group.SoldAsConvRate
        End Get
        Set(ByVal Value As Double)
            If Group.SoldAsConvRate = Value Then Exit Property
            If Not CBool(objPrefs("AllowEditGroup", True)) And IsLoaded Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_USE_OF_PROPERTY, MODNAME, "Properties inherited from the item's group cannot be directly edited at this time.")
            Else
                Group.SoldAsConvRate = ChangeVal(mIsLoaded, Group.SoldAsConvRate, Value, mHasChanged)
            End If
        End Set
    End Property

    Public Property UsedConvRate() As Double
        Get
            Return Group.UsedAsConvRate
        End Get
        Set(ByVal Value As Double)
            If Group.UsedAsConvRate = Value Then Exit Property
            If Not CBool(objPrefs("AllowEditGroup", True)) And IsLoaded Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_USE_OF_PROPERTY, MODNAME, "Properties inherited from the item's group cannot be directly edited at this time.")
            Else
                Group.UsedAsConvRate = ChangeVal(mIsLoaded, Group.UsedAsConvRate, Value, mHasChanged)
            End If
        End Set
    End Property

    Public Property IncomeAccount() As Integer
        Get
            Return Group.IncomeAccount
        End Get
        Set(ByVal Value As Integer)
            If Group.IncomeAccount = Value Then Exit Property
            ' The income account can be set only while the item is new. After the first save any
            ' change is refused, whatever the preference says.
            If Not IsNew Then
                RaiseError(ModErrorHandler.AOErrors.READ_ONLY_PROPERTY, "Item:Let_IncomeAccount", _
                    "Income Accounts cannot be changed on saved items.")
            ElseIf Not CBool(objPrefs("AllowEditGroup", True)) And IsLoaded Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_USE_OF_PROPERTY, MODNAME, "Properties inherited from the item's group cannot be directly edited at this time.")
            Else
                Group.IncomeAccount = ChangeVal(mIsLoaded, Group.IncomeAccount, Value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property ExpenseAccount() As Integer
        Get
            Return Group.ExpenseAccount
        End Get
        Set(ByVal Value As Integer)
            If Group.ExpenseAccount = Value Then Exit Property
            ' A saved item can change its expense account only when mPurchaseOrSale is True; a new
            ' item can always change it.
            If Not IsNew And Not mPurchaseOrSale Then
                RaiseError(ModErrorHandler.AOErrors.READ_ONLY_PROPERTY, "Item:Let_ExpenseAccount", _
                    "Expense Accounts cannot be changed on saved items.")
            ElseIf Not CBool(objPrefs("AllowEditGroup", True)) And IsLoaded Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_USE_OF_PROPERTY, MODNAME, "Properties inherited from the item's group cannot be directly edited at this time.")
            ElseIf mPurchaseOrSale Then
                Group.ExpenseAccount = ChangeVal(mIsLoaded, Group.ExpenseAccount, Value, mQBHasChanged)
            Else
                Group.ExpenseAccount = ChangeVal(mIsLoaded, Group.ExpenseAccount, Value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property COGSAccount() As Integer
        Get
            Return Group.COGSAccount
        End Get
        Set(ByVal Value As Integer)
            If Group.COGSAccount = Value Then Exit Property
            If Not CBool(objPrefs("AllowEditGroup", True)) And IsLoaded Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_USE_OF_PROPERTY, MODNAME, "Properties inherited from the item's group cannot be directly edited at this time.")
            Else
                Group.COGSAccount = ChangeVal(mIsLoaded, Group.COGSAccount, Value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property AssetAccount() As Integer
        Get
            Return Group.AssetAccount
        End Get
        Set(ByVal Value As Integer)
            If Group.AssetAccount = Value Then Exit Property
            If Not CBool(objPrefs("AllowEditGroup", True)) And IsLoaded Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_USE_OF_PROPERTY, MODNAME, "Properties inherited from the item's group cannot be directly edited at this time.")
            Else
                Group.AssetAccount = ChangeVal(mIsLoaded, Group.AssetAccount, Value, mQBHasChanged)
            End If
        End Set
    End Property
    Public Property SoldAsUOM() As Integer
        Get
            Return Group.SoldAsUOM
        End Get
        Set(ByVal Value As Integer)
            If Group.SoldAsUOM = Value Then Exit Property
            If Not CBool(objPrefs("AllowEditGroup", True)) And IsLoaded Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_USE_OF_PROPERTY, MODNAME, "Properties inherited from the item's group cannot be directly edited at this time.")
            Else
                ' Besides the usual arguments, ChangeVal receives whether the group is a Group or
                ' Job type, plus the module name. PurchasedAsUOM and UsedAsUOM pass the same pair.
                Group.SoldAsUOM = ChangeVal(mIsLoaded, Group.SoldAsUOM, Value, mHasChanged,
                                            Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Or Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job,
                                            MODNAME)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Group and Job types show an empty caption. This matches Validate, which requires these units
    ''' of measure to be empty for those types.
    ''' </summary>
    Public ReadOnly Property SoldAsUOMCaption() As String
        Get
            If Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Or Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job Then
                Return ""
            Else
                Return Group.SoldAsUOMCaption
            End If
        End Get
    End Property
    Public Property PurchasedAsUOM() As Integer
        Get
            Return Group.PurchasedAsUOM
        End Get
        Set(ByVal Value As Integer)
            If Group.PurchasedAsUOM = Value Then Exit Property
            If Not CBool(objPrefs("AllowEditGroup", True)) And IsLoaded Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_USE_OF_PROPERTY, MODNAME, "Properties inherited from the item's group cannot be directly edited at this time.")
            Else
                Group.PurchasedAsUOM = ChangeVal(mIsLoaded, Group.PurchasedAsUOM, Value, mHasChanged,
                                                 Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Or Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job,
                                                 MODNAME)
            End If
        End Set
    End Property

    Public ReadOnly Property PurchasedAsUOMCaption() As String
        Get
            If Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Or Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job Then
                Return ""
            Else
                Return Group.PurchasedAsUOMCaption
            End If
        End Get
    End Property

    Public Property UsedAsUOM() As Integer
        Get
            Return Group.UsedAsUOM
        End Get
        Set(ByVal Value As Integer)
            If Group.UsedAsUOM = Value Then Exit Property
            If Not CBool(objPrefs("AllowEditGroup", True)) And IsLoaded Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_USE_OF_PROPERTY, MODNAME, "Properties inherited from the item's group cannot be directly edited at this time.")
            Else
                Group.UsedAsUOM = ChangeVal(mIsLoaded, Group.UsedAsUOM, Value, mHasChanged,
                                            Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Or Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job,
                                            MODNAME)
            End If
        End Set
    End Property

    Public ReadOnly Property UsedAsUOMCaption() As String
        Get
            If Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Or Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job Then
                Return ""
            Else
                Return Group.UsedAsUOMCaption
            End If
        End Get
    End Property

    Public Property PrimaryUOM() As Integer
        'UOM ID for the item.
        Get
            Return Group.PrimaryUOM
        End Get
        Set(ByVal Value As Integer)
            If Group.PrimaryUOM = Value Then Exit Property
            If Not CBool(objPrefs("AllowEditGroup", True)) And IsLoaded Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_USE_OF_PROPERTY, MODNAME, "Properties inherited from the item's group cannot be directly edited at this time.")
            Else
                Group.PrimaryUOM = ChangeVal(mIsLoaded, Group.PrimaryUOM, Value, mHasChanged)
            End If
        End Set
    End Property

    Public ReadOnly Property PrimaryUOMCaption() As String
        Get
            Return Group.PrimaryUOMCaption
        End Get
    End Property

    ''' <summary>
    ''' The value lives on the SalesTaxCode object, so the getter and setter need that object to
    ''' exist; the initializer and Clear create it.
    ''' </summary>
    Public Property SalesTaxCode() As Integer
        Get
            Return mSalesTaxCode.ID
        End Get
        Set(ByVal Value As Integer)
            mSalesTaxCode.ID = ChangeVal(mIsLoaded, mSalesTaxCode.ID, Value, mQBHasChanged)
        End Set
    End Property
    ''' <summary>
    ''' IsSold, IsPurchased and IsUsed read mGroup directly and simply report the group's flags.
    ''' </summary>
    Public ReadOnly Property IsSold() As Boolean
        Get
            Return mGroup.IsSold
        End Get
    End Property
    Public ReadOnly Property IsPurchased() As Boolean
        Get
            Return mGroup.IsPurchased
        End Get
    End Property
    Public ReadOnly Property IsUsed() As Boolean
        Get
            Return mGroup.IsUsed
        End Get
    End Property

    ''' <summary>
    ''' Friend accessor that most inherited properties go through. It returns whatever group object
    ''' Clear last created.
    ''' </summary>
    Friend ReadOnly Property Group() As ItemGroup
        Get
            Return mGroup
        End Get
    End Property
    Public Property GroupID() As Integer
        Get
            Return mGroup.ID
        End Get
        Set(ByVal Value As Integer)
            ' Setting the group's ID loads the group, which raises ItemTypeChanged. The old ID
            ' goes to ChangeVal in a variable, as a ByRef property would be written back.
            Dim oldID As Integer = mGroup.ID
            mGroup.ID = ChangeVal(mIsLoaded, oldID, Value, mHasChanged)
        End Set
    End Property

    Public Property SalesDesc() As String
        Get
            Return mSalesDesc
        End Get
        Set(ByVal Value As String)
            'limits this to 4000 so that it can be easily synchronized with quickbooks
            If Not CheckFieldLen("Sales Description", Value, 4000, MODNAME) Then Exit Property
            ' Counts as a QB change. The 4000-character cap comes from CheckFieldLen.
            mSalesDesc = ChangeVal(mIsLoaded, mSalesDesc, Value, mQBHasChanged)
        End Set
    End Property

    Public Property PurchDesc() As String
        Get
            Return mPurchDesc
        End Get
        Set(ByVal Value As String)
            If Not CheckFieldLen("Purchase Description", Value, 4000, MODNAME) Then Exit Property
            ' Same flag rule as Cost: mPurchaseOrSale decides whether the edit counts as a local
            ' change or a QB change.
            If mPurchaseOrSale Then
                mPurchDesc = ChangeVal(mIsLoaded, mPurchDesc, Value, mHasChanged)
            Else
                mPurchDesc = ChangeVal(mIsLoaded, mPurchDesc, Value, mQBHasChanged)
            End If
        End Set
    End Property

    Public Property PurchaseCost() As Double
        Get
            Return mPurchaseCost
        End Get
        Set(ByVal Value As Double)
            mPurchaseCost = ChangeVal(mIsLoaded, mPurchaseCost, Value, mQBHasChanged)
        End Set
    End Property
    Public Property AverageCost() As Double
        Get
            Return mAverageCost
        End Get
        Set(ByVal Value As Double)
            mAverageCost = ChangeVal(mIsLoaded, mAverageCost, Value, mHasChanged)
        End Set
    End Property

    Public Property QtyOnHand() As Double
        Get
            Return mQtyOnHand
        End Get
        Set(ByVal Value As Double)
            mQtyOnHand = ChangeVal(mIsLoaded, mQtyOnHand, Value, mHasChanged)
        End Set
    End Property

    Public Property AvailableQty() As Double
        'Qty available when taking into account any quantities allocated
        Get
            Return mAvailableQty
        End Get
        Set(ByVal Value As Double)
            mAvailableQty = ChangeVal(mIsLoaded, mAvailableQty, Value, mHasChanged)
        End Set
    End Property
    Public Property ReorderAmount() As Double
        Get
            Return mReorderAmount
        End Get
        Set(ByVal Value As Double)
            mReorderAmount = ChangeVal(mIsLoaded, mReorderAmount, Value, mHasChanged)
        End Set
    End Property

    Public Property ReorderPoint() As Double
        Get
            Return mReorderPoint
        End Get
        Set(ByVal Value As Double)
            mReorderPoint = ChangeVal(mIsLoaded, mReorderPoint, Value, mQBHasChanged)
        End Set
    End Property
    Public Property UPC() As String
        Get
            Return mUPC

        End Get

        Set(ByVal Value As String)

            Dim lDefVend As Long

            ' The 50-character limit is enforced before anything is stored or copied to the
            ' vendor.
            If Not CheckFieldLen("UPC", Value, 50, MODNAME) Then Exit Property
            mUPC = ChangeVal(mIsLoaded, mUPC, Value, mHasChanged)

            ' The default vendor's UPC is updated only for a loaded item that has vendors and a
            ' non-zero DefaultVendor, and the vendor list is indexed by that value. New or
            ' unloaded items and items without a default vendor keep the UPC on the item alone.
            If IsLoaded Then
                If Vendors IsNot Nothing Then
                    lDefVend = Vendors.DefaultVendor
                    If lDefVend <> 0 Then
                        'on the item property page, we allow the UPC to be
                        'edited at the item level, but it updates the default
                        'vendor's UPC
                        Vendors(CInt(lDefVend)).VendorUPC = Value
                    End If
                End If
            End If

        End Set
    End Property
    Public Property MftgPartNum() As String
        Get
            Return mMftgPartNum
        End Get
        Set(ByVal Value As String)
            If Not CheckFieldLen("Manufacturer Part Number", Value, 50, MODNAME) Then Exit Property
            mMftgPartNum = ChangeVal(mIsLoaded, mMftgPartNum, Value, mHasChanged)
        End Set
    End Property
    ''' <summary>
    ''' An item counts as known to QB once its mQB reference carries a non-empty EditSeq. Clear
    ''' empties that value.
    ''' </summary>
    Public ReadOnly Property IsInQB() As Boolean
        Get
            If mQB.EditSeq = "" Then
                Return False
            End If
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Checks the item's two flags first, then each child that exists, stopping at the first change
    ''' found. Children set to Nothing are skipped, so an item whose type dropped its kit or BOM
    ''' ignores them here.
    ''' </summary>
    Public ReadOnly Property HasChanged() As Boolean
        Get
            If mHasChanged Or mQBHasChanged Then Return True
            If Not ItemCustomers Is Nothing AndAlso ItemCustomers.HasChanged Then Return True
            If ItemBOM IsNot Nothing AndAlso ItemBOM.HasChanged Then Return True
            If ItemKit IsNot Nothing AndAlso ItemKit.HasChanged Then Return True
            If Not ItemRelations Is Nothing AndAlso ItemRelations.HasChanged Then Return True
            If Not ItemImages Is Nothing AndAlso ItemImages.HasChanged Then Return True
            If Not Vendors Is Nothing AndAlso Vendors.HasChanged Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Default property, so item("FieldName") reads or writes a custom field. A write marks the
    ''' item changed only when objFlds.SetValue returns True.
    ''' </summary>
    Default Public Property CustomField(ByVal FieldName As String) As Object
        Get
            Return objFlds.GetValue(colCF, FieldName, CustomFieldTable)
        End Get
        Set(ByVal Value As Object)
            If objFlds.SetValue(colCF, FieldName, CustomFieldTable, Value) Then
                mHasChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Table name that the custom field helpers use to locate this item's field definitions.
    ''' </summary>
    Public ReadOnly Property CustomFieldTable() As String
        Get
            Return "ItemInventory"
        End Get
    End Property

    ''' <summary>
    ''' Exposes the raw collection so that CopyFrom on another item can take it over.
    ''' </summary>
    Friend ReadOnly Property CustomFieldCollection() As Collection
        Get
            Return colCF
        End Get
    End Property

    ''' <summary>
    ''' True when a kit selection's item also appears as a component in any process of the bill of
    ''' materials, provided that selection is the default or its kit component is not of the
    ''' variable type. Returns False when either the BOM or the kit is missing.
    ''' </summary>
    Public ReadOnly Property IsConfigurableBOM() As Boolean
        Get
            Dim fKit As KitComponent
            Dim ksk As KitSelection
            Dim pc As BOMProcess
            Dim bomcomp As BOMComponent


            ' Both conditions are evaluated. Exit Property leaves the default result, which is
            ' False.
            If ItemBOM Is Nothing Or ItemKit Is Nothing Then
                bomcomp = Nothing : fKit = Nothing : pc = Nothing : ksk = Nothing
                Exit Property
            End If
            For Each fKit In ItemKit.Components
                For Each ksk In fKit.Selections
                    For Each pc In ItemBOM.Processes
                        For Each bomcomp In pc.Components
                            ' Matches on item IDs rather than component IDs, so the same item
                            ' appearing in several processes matches at the first one found.
                            If (ksk.ItemID = bomcomp.CompItemID) And (ksk.IsDefault Or (fKit.ComponentType <> NCDataTypes.KitType.variable)) Then
                                Return True
                            End If
                        Next
                    Next
                Next
            Next
            bomcomp = Nothing : fKit = Nothing : pc = Nothing : ksk = Nothing
            Return False
        End Get
    End Property


    ''' <summary>
    ''' The item counts as configured as soon as any kit selection carries a non-zero
    ''' BOMComponentID. With no kit, or with no such selection, it returns the Boolean default of
    ''' False.
    ''' </summary>
    Public ReadOnly Property IsConfigured() As Boolean
        'To check if a item is configured, you only
        '   see if there are selections for a kit
        'It is possible for a selection to have no
        '   item.
        'An item must be configured if it is leaf-item
        Get
            Dim fKit As KitComponent
            Dim ksk As KitSelection

            If ItemKit Is Nothing Then
                Exit Property
            End If
            For Each fKit In ItemKit.Components
                For Each ksk In fKit.Selections
                    If ksk.BOMComponentID <> 0 Then
                        Return True
                    End If
                Next
            Next

        End Get
    End Property
    ''' <summary>
    ''' Only looks for unlinked selections when IsConfigured is False, and in that case every
    ''' selection already has BOMComponentID 0. So the result is True exactly when the kit has at
    ''' least one selection. Example: two selections both at 0 give False from IsConfigured, then
    ''' True here at the first selection.
    ''' </summary>
    Public ReadOnly Property IsConfiguredWithExtraKitItems() As Boolean
        Get
            If Not IsConfigured Then
                Dim fKit As KitComponent
                Dim ksk As KitSelection

                For Each fKit In ItemKit.Components
                    For Each ksk In fKit.Selections
                        If ksk.BOMComponentID = 0 Then
                            Return True
                        End If
                    Next
                Next
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property TranType() As NCDataTypes.NC_TranType
        Get
            Return NCDataTypes.NC_TranType.NC_TranType_Item
        End Get
    End Property

    ''' <summary>
    ''' Writes the cost directly, skipping the cost-type checks in the Cost setter and all dirty
    ''' flags. CopyFrom uses it to take a source item's cost.
    ''' </summary>
    Friend Sub SetCost(ByRef Value As Double)
        mCost = Value
    End Sub


    ''' <summary>
    ''' Builds the group, tax code, vendors, BOM, kit, relations, images, customers and produced-as
    ''' unit, and marks the item new and active.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mGroup = New ItemGroup
        mGroup.Parent = Me
        mSalesTaxCode = New SalesTaxCode
        mItemVendors = New ItemVendors
        mItemVendors.Parent = Me
        mBOM = New BillOfMaterials
        mBOM.Parent = Me
        mKit = New Kit
        mKit.Parent = Me
        mItemRelations = New ItemRelations
        mItemImages = New ItemImages
        mItemCustomers = New ItemCustomers
        mIsNew = True
        ' -1 is the form that CInt(True) produces, so a new item starts out active.
        mIsActive = -1

        mProducedAsUOM = New UOM
    End Sub
    ''' <summary>
    ''' Replaces every child object with a fresh one whose Parent is this item, and zeroes or
    ''' empties every scalar field. The item ends up new, not loaded and unchanged. Any group type
    ''' or child data set before this call is lost, which is why AddNew runs it first.
    ''' </summary>
    Private Sub Clear()

        mID_Renamed = Nothing
        mName = ""
        mSalesTaxCode = Nothing
        mSalesTaxCode = New SalesTaxCode
        mBOM = Nothing
        mBOM = New BillOfMaterials
        mBOM.Parent = Me
        mKit = Nothing
        mKit = New Kit
        mKit.Parent = Me
        ' The new ItemGroup is picked up by the WithEvents field, so type-change events from the
        ' old group no longer reach this item.
        mGroup = Nothing
        mGroup = New ItemGroup
        mGroup.Parent = Me
        mSFID = ""
        mItemVendors = Nothing
        mItemVendors = New ItemVendors
        mItemVendors.Parent = Me
        mItemRelations = Nothing
        mItemRelations = New ItemRelations
        mItemRelations.Parent = Me
        mItemImages = Nothing
        mItemImages = New ItemImages
        mItemImages.Parent = Me
        ' Starts with an empty custom field collection, so CustomFieldCount reads 0 after Clear.
        colCF = New Collection

        ' -1 matches what the initializer stores for a new active item.
        mIsActive = -1
        mQB.EditSeq = ""
        mQB.ID = ""
        mQB.Number = ""
        mIsQBAssembly = False

        mFullName = ""
        mProxyID = Nothing
        mQBHasChanged = False
        mProducedAsUOM = New UOM
        mProducedConvRate = Nothing
        'sales Info
        mPurchDesc = ""
        mSalesDesc = ""
        mPurchaseCost = Nothing
        mMftgPartNum = ""
        mUPC = ""
        mLinkFile = ""
        mReorderPoint = Nothing
        mReorderAmount = Nothing
        'inventory information
        mQtyOnHand = Nothing
        mAvailableQty = Nothing
        mAverageCost = Nothing
        mHasLotSer = False
        mLinkFile = ""
        'item setup information
        mWeight = Nothing
        mCost = Nothing
        mBinID = Nothing
        mPrice = Nothing
        mManID = Nothing
        mMaxQty = Nothing
        mVolume = Nothing
        mSavedItemType = Nothing


        'other info
        mNotes = ""
        ' Both dates start at the current time. Validate later compares the stored TimeModified
        ' against mDateLastModified to detect edits made by someone else.
        mDateCreated = Date.Now
        mDateLastModified = Date.Now
        mIsLoaded = False
        mHasChanged = False
        mIsNew = True
        mItemCustomers = Nothing
        mItemCustomers = New ItemCustomers
        mItemCustomers.Parent = Me

    End Sub

    ''' <summary>
    ''' Returns True at once when nothing has changed. Otherwise it validates and writes the
    ''' ItemInventory row and the child objects in a single transaction named SAVE_ITEM. It commits,
    ''' marks the item saved and clears all dirty flags; on any exception it rolls back and
    ''' rethrows.
    ''' </summary>
    Public Function Save() As Boolean
        Dim dst As DataSet = New DataSet
        Dim dap As SqlClient.SqlDataAdapter = Nothing
        Dim dcn As SqlClient.SqlConnection = Nothing
        Dim bCloseConnection As Boolean
        Dim strSQL As String
        Dim tran As SqlTransaction = Nothing
        Dim hlpr As SQLHelper = Nothing
        Dim dr As DataRow

        ' HasChanged also looks at the children, so a change made only to vendors or the kit still
        ' leads to a save.
        If Not HasChanged Then Return True
        If Not Validate() Then Return False

        Try

            hlpr = New SQLHelper
            dcn = hlpr.Connection
            ' Every command below that receives dcn and tran runs inside this transaction.
            ' bCloseConnection records that this method owns the transaction and must commit it or
            ' roll it back.
            tran = dcn.BeginTransaction("SAVE_ITEM")
            bCloseConnection = True

            ' Receives the current full name and ID before the row itself is rewritten, inside the
            ' same transaction.
            UpdateChildrenNames("ItemInventory", FullName, ID, dcn, tran)

            ' A new item has ID 0 at this point. The adapter is kept so that Update_Adapter can
            ' write back whatever row ends up in the table.
            dap = hlpr.Execute_Command_Adapter(" SELECT * FROM ItemInventory WHERE NCItemInventoryID = " & ID, dcn, tran)
            dap.Fill(dst)

            ' For a new item a blank row is added. It becomes Rows(0) when the query above
            ' returned no rows.
            If IsNew Then
                dr = dst.Tables(0).NewRow
                dst.Tables(0).Rows.Add(dr)
            End If

            ' A saved item whose row is no longer found stops here with an exception, which the
            ' Catch turns into a rollback.
            If Not DsTableHasRows(dst, 0) Then
                Throw New Exception("No Record for Item. Item:Save")
            End If
            dr = dst.Tables(0).Rows(0)

            ' The group's ID is stored as MakeUseTypeID, and the group's item type goes to
            ' NCItemTypeID a few lines below.
            dr("MakeUseTypeID") = mGroup.ID

            mSavedItemType = mGroup.ItemType
            dr("Name") = mName
            dr("FullName") = mFullName
            dr("Proxy") = Ztn(mProxyID)
            dr("NCItemTypeID") = Group.ItemType
            ' SubLevel is recomputed from FullName at save time.
            dr("SubLevel") = SubLevel
            dr("Notes") = Ztn(Notes)
            dr("SFId") = Ztn(mSFID)
            dr("COGSAccountRef") = Ztn(COGSAccount)
            dr("AssetAccountRef") = Ztn(AssetAccount)
            dr("ExpenseAccountRef") = Ztn(ExpenseAccount)
            dr("SalesAccountRef") = Ztn(IncomeAccount)
            dr("SalesTaxCodeRef") = Ztn(mSalesTaxCode.ID)
            dr("SalesDesc") = Ztn(mSalesDesc)
            dr("QuantityOnHand") = mQtyOnHand
            dr("AverageCost") = mAverageCost
            dr("Weight") = mWeight
            dr("BinID") = Ztn(mBinID)
            dr("PriceLevelID") = Ztn(PriceID)
            dr("IsActive") = mIsActive
            ' Goes through Price, so the stored value is rounded and, for multi-component kits,
            ' refreshed from the kit total.
            dr("Price") = Price
            dr("PurchaseDesc") = Ztn(mPurchDesc)
            dr("PurchaseCost") = mPurchaseCost
            dr("MftgPartNumber") = Ztn(mMftgPartNum)
            dr("UPC") = Ztn(mUPC)
            dr("ReorderPoint") = mReorderPoint
            dr("ReorderAmount") = mReorderAmount
            dr("ManID") = Ztn(mManID)
            ' Writes PurchaseCost a second time, so the column ends up holding Cost. For SUMBOM
            ' items, reading Cost may also refresh mCost and set the QB flag.
            dr("PurchaseCost") = Cost
            dr("Volume") = Volume
            dr("MaxQty") = MaxQty

            ' MakeLeadTime is stored as MakeTime and SalesLeadTime as Leadtime.
            dr("MakeTime") = MakeLeadTime
            dr("Leadtime") = SalesLeadTime
            dr("ProducedUOMId") = Ztn(ProducedAsUOM)
            dr("ProduceFactor") = Ztn(ProducedConvRate)

            dr("NCUnitOfMeasureID") = Ztn(PrimaryUOM)
            dr("UseUOMID") = Ztn(UsedAsUOM)
            dr("PurchasesUOMID") = Ztn(PurchasedAsUOM)
            dr("SaleUOMID") = Ztn(SoldAsUOM)
            dr("UseFactor") = Ztn(UsedConvRate)
            dr("SaleFactor") = Ztn(SoldConvRate)
            dr("PurchaseFactor") = Ztn(PurchConvRate)

            ' Class_Renamed reads m_Class, and its value is stored as DefaultClassId.
            dr("DefaultClassId") = Ztn(Class_Renamed)
            ' CShort(True) is -1, so Math.Abs stores 1 for True and 0 for False.
            dr("HasLotSer") = Math.Abs(CShort(mHasLotSer))
            dr("ImageFile") = Ztn(mLinkFile)

            ' The in-memory stamp is updated together with the row, so the next Validate on this
            ' object compares against the time just written.
            mDateLastModified = Now
            dr("TimeModified") = DateLastModified
            ' For new rows TimeCreated is written here and then overwritten by the second IsNew
            ' block just below.
            If IsNew() Then
                mDateCreated = Now
                dr("TimeCreated") = DateCreated
            End If
            If IsNew Then
                ' The creating user's ID comes from the user object that App returns for this
                ' ticket.
                dr("CreatedBy") = App.GetUserObject(TicketField)("NCUserID")
                dr("TimeCreated") = Now
            End If

            ' Custom field values are placed into the same DataSet before the update, so they are
            ' written together with the row.
            Call objFlds.SaveValues(dst, CustomFieldTable, Me)

            ' Sends the row's insert or update through the adapter, inside the open transaction.
            hlpr.Update_Adapter(dap, dst.Tables(0))

            ' The ID must be read back before the saves and SQL below, which build on ID and
            ' mID_Renamed. A new row's ID is the identity the insert made.
            mID_Renamed = If(IsNew, CInt(hlpr.ExecScalar("SELECT @@IDENTITY", dcn, tran)), dst.Tables(0).Rows(0)("NCItemInventoryID"))

            ' Vendors are saved on the same connection and transaction. Group and Job types have
            ' no vendor object at all, because the type-change handler sets it to Nothing.
            If Not mItemVendors Is Nothing Then
                'delete marked vendors and vendor types
                mItemVendors.Save(dcn, tran)
            End If

            'NOTE: If you turn on BOM each time then it can return inconsistant results!
            If (Me.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_BOM) Or (Me.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job) Then
                ' BOM and Job types always save their bill of materials. For other types a BOM is
                ' saved only when it is marked for deletion, which is why the type-change handler
                ' keeps a marked BOM.
                ItemBOM.Save(dcn, tran)
            Else
                ' mBOM can be Nothing here, because the type-change handler drops it for several
                ' item types.
                If Not mBOM Is Nothing Then
                    If mBOM.MarkForDeletion Then
                        mBOM.Save(dcn, tran)
                    End If
                End If
            End If

            ' These three Save calls receive neither dcn nor tran.
            Call Me.ItemRelations.Save()
            Call mItemCustomers.Save()
            Call Me.ItemImages.Save()
            ' The kit is written only when it exists and reports a change of its own.
            If mKit IsNot Nothing AndAlso mKit.HasChanged Then mKit.Save(dcn, tran)
            ' Optional stored-procedure passes, each controlled by a company preference that
            ' defaults to False.
            If objPrefs("SyncBOMDesc", False) Then
                hlpr.ExecNonQuery("exec sp_UpdateBOMDescriptions " & mID_Renamed, dcn, tran)
            End If
            If objPrefs("UpdateKitPrice", False) Then
                hlpr.ExecNonQuery("exec sp_UpdateKitPrices", dcn, tran)
            End If
            strSQL = ""
            ' Copies the item's type ID onto this item's ledger rows, joined on the item ID, so
            ' ledger rows follow a type change.
            strSQL = "UPDATE tblNCLedger " & _
                     "SET tblNCLedger.ItemTypeID=ItemInventory.NCItemTypeID " & _
                     " FROM tblNCLedger INNER JOIN " & _
                        " ItemInventory ON tblNCLedger.ItemID = ItemInventory.NCItemInventoryID " & _
                     " where ItemInventory.NCItemInventoryID=" & ID
            hlpr.ExecNonQuery(strSQL, dcn, tran)
            ' Runs sp_RecalcDep for this ID inside the same transaction, just before the commit.
            hlpr.ExecNonQuery("sp_RecalcDep " & ID, dcn, tran)
            ' Clearing bCloseConnection after the commit keeps the Catch from trying to roll back
            ' a transaction that has already committed.
            If bCloseConnection Then
                tran.Commit()
                bCloseConnection = False
            End If
            Save = True

            ' Flags are reset only after a successful commit. A failed save therefore leaves the
            ' item new and dirty, so it can be saved again.
            mIsNew = False
            Call ResetHasChanged(False)

        Catch ex As Exception
            ' Rolls back to the named transaction only while it is still open, then rethrows the
            ' original exception to the caller.
            If bCloseConnection Then tran.Rollback("SAVE_ITEM") : bCloseConnection = False
            Throw
        Finally
            dst = Nothing
            ' The helper's connection is closed whether the save succeeded or failed.
            If Not IsNothing(hlpr) Then hlpr.CloseConnection()
        End Try


    End Function
    ''' <summary>
    ''' Sets both item flags, the group's HasChanges and each existing child's flag to the same
    ''' value. Save and AddNew pass False; CopyFrom passes True so that the copied item counts as
    ''' changed.
    ''' </summary>
    Friend Sub ResetHasChanged(ByRef bValue As Boolean)
        mHasChanged = bValue
        mQBHasChanged = bValue
        mGroup.HasChanges = bValue
        If Not ItemCustomers Is Nothing Then ItemCustomers.HasChanged = bValue
        If ItemBOM IsNot Nothing Then ItemBOM.ResetHasChanged(bValue)
        If ItemKit IsNot Nothing Then ItemKit.HasChanged = bValue
        If Not ItemRelations Is Nothing Then ItemRelations.HasChanged = bValue
        If Not ItemImages Is Nothing Then ItemImages.HasChanged = bValue
    End Sub

    ''' <summary>
    ''' Builds a fresh ItemInfoList loaded for the current ID on every call; a new, unsaved item
    ''' passes 0.
    ''' </summary>
    Public Function GetItemInfoList() As ItemInfoList
        Dim objItemInfoList As ItemInfoList

        objItemInfoList = New ItemInfoList
        objItemInfoList.load(ID)
        Return objItemInfoList
    End Function

    ''' <summary>
    ''' Starts a new item. It looks up the session for TicketField and stores its user in objUser,
    ''' which Validate needs later. It checks FULL item permission, clears everything and marks the
    ''' item loaded, new and unchanged. It returns the same instance so that calls can be chained.
    ''' </summary>
    Public Function AddNew() As Item

        Dim objSessionInfo As SessionObjects
        objSessionInfo = App.Sessions(TicketField)
        objUser = objSessionInfo.objUser
        ' A caller without FULL item access gets an event-log entry and a NO_PERMISSION error.
        If Not objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_Item, NCDataTypes.AccessLevel.FULL) Then
            Logging.WriteToEventLog("Item:AddNew", "aoweb", EventLogEntryType.Error, "Application")

            RaiseError(ModErrorHandler.AOErrors.NO_PERMISSION, "Item:AddNew")
        End If

        Call Clear() 'call this before you set the type
        mID_Renamed = 0
        ' mIsLoaded must be True before the fields are set. Most setters pass it to ChangeVal, and
        ' the AllowEditGroup checks apply only to loaded items.
        mIsLoaded = True
        mIsNew = True
        ResetHasChanged(False)
        Return Me

    End Function
    ''' <summary>
    ''' Runs after the group's type changes and keeps the child objects consistent with the new
    ''' type. It drops or creates the kit, BOM and vendor objects that fit, and clears fields that
    ''' do not apply. These assignments go through the normal setters and their dirty flags. It
    ''' finishes by raising this class's own ItemTypeChanged event.
    ''' </summary>
    Private Sub mGroup_ItemTypeChanged() Handles mGroup.ItemTypeChanged
        'This is ala design decision based on the assumption
        'of whether a type of item can have sub-items.
        'If not, you must clear properties that only applied
        'for that subclass.

        Select Case Group.ItemType
            Case NCDataTypes.NC_ItemType.NC_ItemType_InventoryPart
                ' A kit or BOM that is marked for deletion is kept, so that Save can still carry
                ' out the deletion.
                If Not mKit Is Nothing Then
                    If Not mKit.MarkForDeletion Then
                        mKit = Nothing
                    End If
                End If
                If Not mBOM Is Nothing Then
                    If Not mBOM.MarkForDeletion Then
                        mBOM = Nothing
                    End If
                End If
                ' Switching back from a Group or Job type recreates the vendor list that those
                ' types set to Nothing.
                If mItemVendors Is Nothing Then
                    mItemVendors = New ItemVendors
                    mItemVendors.Parent = Me
                End If

            ' Other charges, non-inventory parts and services lose their kit and BOM outright,
            ' even when these are marked for deletion. They also lose storage, reorder, size and
            ' lead-time values.
            Case NCDataTypes.NC_ItemType.NC_ItemType_OtherCharge, NCDataTypes.NC_ItemType.NC_ItemType_NonInventoryPart, NCDataTypes.NC_ItemType.NC_ItemType_Service
                mKit = Nothing
                mBOM = Nothing
                If mItemVendors Is Nothing Then
                    mItemVendors = New ItemVendors
                    mItemVendors.Parent = Me
                End If
                ' UPC is cleared through its setter. For a loaded item with a default vendor, that
                ' vendor's UPC is cleared too.
                UPC = ""
                Bin = 0
                Weight = 0
                ReorderAmount = 0
                ReorderPoint = 0
                Volume = 0
                MaxQty = 0
                MakeLeadTime = Nothing
                SalesLeadTime = Nothing

            ' Both types keep a kit. Job types also keep or gain a bill of materials, while Group
            ' types drop it.
            Case NCDataTypes.NC_ItemType.NC_ItemType_Group, NCDataTypes.NC_ItemType.NC_ItemType_Job
                If NCDataTypes.NC_ItemType.NC_ItemType_Group = Group.ItemType Then
                    mBOM = Nothing
                Else
                    If mBOM Is Nothing Then
                        mBOM = New BillOfMaterials
                        mBOM.Parent = Me
                    End If
                End If
                If mKit Is Nothing Then
                    mKit = New Kit
                    mKit.Parent = Me
                End If
                ' Group and Job types carry no vendors, so Save and HasChanged skip the vendor
                ' step for them.
                mItemVendors = Nothing
                UPC = ""
                Bin = 0
                Weight = 0
                ReorderAmount = 0
                ReorderPoint = 0
                Manufacturer = Nothing
                ' The property is a String, so the Integer 0 is stored as the text "0".
                MftgPartNum = 0
                PurchDesc = ""
                MaxQty = 0
                Volume = 0
                MakeLeadTime = Nothing
                SalesLeadTime = Nothing

            ' BOM types need both a bill of materials and a kit. Both are created if missing, and
            ' no field values are cleared.
            Case NCDataTypes.NC_ItemType.NC_ItemType_BOM
                If mBOM Is Nothing Then
                    mBOM = New BillOfMaterials
                    mBOM.Parent = Me
                End If
                If mKit Is Nothing Then
                    mKit = New Kit
                    mKit.Parent = Me
                End If
            ' Any other type value, including 0, is reported as missing a group selection.
            Case Else
                RaiseError(ModErrorHandler.AOErrors.INVALID_USE_OF_PROPERTY, "Item:ItemTypeChanged", _
                    "A group must be selected.")
        End Select
        ' Raised for every handled type, after the children have been adjusted, so listeners see
        ' the final state.
        RaiseEvent ItemTypeChanged()
    End Sub

    ''' <summary>
    ''' Stores the session ticket, company preferences and custom-field helper that the rest of the
    ''' class reads. It does not create the group or the children; AddNew builds those through
    ''' Clear.
    ''' </summary>
    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        TicketField = Ticket
        objPrefs = CoPrefs
        objFlds = CustFlds
    End Sub

    Public ReadOnly Property Vendors() As ItemVendors
        'gets the item's vendors
        Get
            Return mItemVendors
        End Get
    End Property

    ''' <summary>
    ''' Only inventory parts and BOM types accept a produced-as conversion rate. For other types the
    ''' assignment is silently ignored.
    ''' </summary>
    Public Property ProducedConvRate() As Double
        Get
            Return mProducedConvRate
        End Get
        Set(ByVal Value As Double)
            ' Both comparisons are evaluated, and the setter exits unless the type is
            ' InventoryPart or BOM.
            If ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_InventoryPart And ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_BOM Then Exit Property
            If mProducedConvRate <> Value Then
                mProducedConvRate = ChangeVal(mIsLoaded, mProducedConvRate, Value, mHasChanged)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Declared as Long while Save passes it to the ProducedUOMId column. Like the rate, it is
    ''' ignored for types other than InventoryPart and BOM.
    ''' </summary>
    Public Property ProducedAsUOM() As Long
        Get
            Return mProducedAsUOM.ID
        End Get
        Set(ByVal Value As Long)
            If ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_InventoryPart And ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_BOM Then Exit Property
            mProducedAsUOM.ID = Value
            ' The item is marked changed on every accepted assignment, even when the same ID is
            ' set again.
            mHasChanged = True
        End Set
    End Property
    ''' <summary>
    ''' The unit name is shown only for inventory parts and BOM types; other types get an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property ProducedAsUOMCaption() As String
        Get
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_InventoryPart Or ItemType = NCDataTypes.NC_ItemType.NC_ItemType_BOM Then
                Return mProducedAsUOM.Name
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the IDs of the item's direct children, found as rows whose FullName equals this
    ''' item's FullName plus ':' plus the row's own Name. Example: for item "A", row "A:B" named "B"
    ''' matches, but "A:B:C" does not. When nothing matches, the result is Nothing rather than an
    ''' empty array.
    ''' </summary>
    Friend Function Children() As Integer()

        Dim dst As DataSet
        Dim hlpr As SQLHelper
        Dim dr As DataRow
        Dim ChildArr() As Integer = Nothing, intRowCounter As Short = 0

        hlpr = New SQLHelper

        Try

            ' The parent's full name is read from the database, not from mFullName, so unsaved
            ' renames are not taken into account.
            dst = hlpr.GetDataSet("SELECT NCItemInventoryID From ItemInventory " &
                                  "WHERE  FullName = (SELECT FullName From ItemInventory  WHERE NCItemInventoryID = " & ID & ") + ':' + Name")

            If dst.Tables.Count <> 0 Then
                For Each dr In dst.Tables(0).Rows
                    ' The array grows by one slot per row. The Short counter limits the count to
                    ' what a Short can hold.
                    ReDim Preserve ChildArr(intRowCounter)
                    ChildArr(intRowCounter) = dr.Item("NCItemInventoryID")
                    intRowCounter += 1
                Next
            End If
            Return ChildArr

        Catch ex As Exception
            Throw ex
        Finally
            ' The connection is closed in Finally, so it is released even when the query fails.
            hlpr.CloseConnection()

        End Try

    End Function


    ''' <summary>
    ''' Stored in m_Class. The setter passes True rather than mIsLoaded to ChangeVal.
    ''' </summary>
    Public Property Class_Renamed() As Integer
        Get
            Class_Renamed = m_Class
        End Get
        Set(ByVal Value As Integer)
            m_Class = ChangeVal(True, m_Class, Value, mHasChanged)
        End Set
    End Property

    ''' <summary>
    ''' Drops the references to the custom fields, the group and every child object.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        colCF = Nothing

        mGroup = Nothing
        mSalesTaxCode = Nothing
        mItemVendors = Nothing
        mBOM = Nothing
        mKit = Nothing
        mItemRelations = Nothing
        mItemImages = Nothing
        mItemCustomers = Nothing
        mProducedAsUOM = Nothing
    End Sub

    Public Sub CopyableItems()

    End Sub

    ''' <summary>
    ''' Copies another item's group settings, scalar fields, child collections and custom fields
    ''' into this item. It then marks everything changed, so the next Save writes it all. Copied
    ''' children keep their contents but have their IDs zeroed or are flagged new, and are
    ''' re-parented to this item. The AllowEditGroup preference is forced to 1 during the copy and
    ''' restored afterwards.
    ''' </summary>
    Public Sub CopyFrom(ByRef FromItem As Item)
        Dim bomComp As BOMComponent
        Dim bomProc As BOMProcess
        Dim itemCust As ItemCustomer
        Dim itemImg As ItemImage
        Dim itemRlt As ItemRelation
        Dim itemVend As ItemVendor
        Dim kitComp As KitComponent
        Dim kitSel As KitSelection
        Dim intBOMCompID As Integer
        Dim intValue As Short

        ' Items are compared only by ID. Two unsaved items both have ID 0 and are therefore
        ' refused as well.
        If FromItem.ID = ID Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_USE_OF_PROPERTY, "Item:CopyFrom", _
                    "An item cannot copy its own attributes.")
        End If

        ' Group settings go first, so the item type is already in place when the UOM and
        ' produced-as setters below check it.
        Call SetGroupProperties(FromItem.Group)

        ' Keeps the current preference, defaulting to 1, so that it can be restored after the
        ' copy.
        intValue = objPrefs("AllowEditGroup", 1)
        objPrefs.SetValue("AllowEditGroup", 1, "")

        With Me

            ' Income and expense accounts are copied only into a new item. The IncomeAccount
            ' setter refuses changes on saved items.
            If IsNew Then
                .ExpenseAccount = FromItem.ExpenseAccount
                .IncomeAccount = FromItem.IncomeAccount
            End If

            ' Assigning Parent rebuilds this item's full name from the source's parent and this
            ' item's own name.
            .Parent = FromItem.Parent
            .Proxy = FromItem.Proxy
            .Bin = FromItem.Bin
            ' The cost goes through SetCost, so the cost-type rules in the Cost setter do not
            ' block it.
            Call .SetCost(CDbl(FromItem.Cost))
            ' Written to the field directly, bypassing ChangeVal.
            mHasLotSer = FromItem.HasLotSer
            .LinkFile = FromItem.LinkFile
            .Manufacturer = FromItem.Manufacturer
            .MaxQty = FromItem.MaxQty
            .MftgPartNum = FromItem.MftgPartNum
            .Price = FromItem.Price
            .PurchaseCost = FromItem.PurchaseCost
            .PurchDesc = FromItem.PurchDesc
            .ReorderAmount = FromItem.ReorderAmount
            .ReorderPoint = FromItem.ReorderPoint
            .SalesDesc = FromItem.SalesDesc
            .SalesTaxCode = FromItem.SalesTaxCode
            .UPC = FromItem.UPC
            .Volume = FromItem.Volume
            .Weight = FromItem.Weight
            .IsActive = FromItem.IsActive
            .SalesLeadTime = FromItem.SalesLeadTime
            .MakeLeadTime = FromItem.MakeLeadTime

            ' This item now uses the source's vendor list object, re-parented to this item. Every
            ' IVCntr is then zeroed.
            mItemVendors = FromItem.Vendors
            mItemVendors.Parent = Me

            For Each itemVend In Vendors
                itemVend.IVCntr = 0
            Next

            ' Same treatment for customers: the source's collection is taken and re-parented, and
            ' each ICID is zeroed.
            mItemCustomers = FromItem.ItemCustomers
            mItemCustomers.Parent = Me
            'this command actually duplicates all the child collection
            'objects even though there are relating to the same parent.
            'This simplifies the code, so we don't have to copy the
            '   parent's attributes on addnemovee
            For Each itemCust In Me.ItemCustomers
                itemCust.ICID = 0
            Next

            'we cannot just duplicate the relatinships between items
            'because this breaks the basic business rule that for each
            '   relationship only one item is the parent.
            For Each itemRlt In Me.ItemRelations
                ' Each relation currently held is removed by the string form of its ItemID before
                ' the source's relations replace the collection.
                Me.ItemRelations.Remove(CStr(itemRlt.ItemID))
            Next
            ' Every relation taken from the source is flagged IsNew in the loop below.
            mItemRelations = FromItem.ItemRelations
            Me.ItemRelations.Parent = Me
            For Each itemRlt In Me.ItemRelations
                'this command actually duplicates all the child collection
                'objects even though there are relating to the same parent.
                'This simplifies the code, so we don't have to copy the
                '   parent's attributes on add
                itemRlt.IsNew = True
            Next
            For Each itemImg In Me.ItemImages
                ' Remove existing Images
                Me.ItemImages.Remove(itemImg.Name)
            Next
            ' Images are handled like relations: current ones are removed by Name, the source's
            ' collection is taken, and each image ID is set to 0.
            mItemImages = FromItem.ItemImages
            Me.ItemImages.Parent = Me
            For Each itemImg In Me.ItemImages
                itemImg.ID = 0
            Next

            ' The BOM and kit objects are taken over too. ForSO stays True on the kit while its
            ' components are rewritten and is set back to False afterwards.
            mBOM = FromItem.ItemBOM
            mKit = FromItem.ItemKit
            If mKit IsNot Nothing Then mKit.ForSO = True
            If ItemKit IsNot Nothing Then
                ItemKit.Parent = Me
                For Each kitComp In ItemKit.Components
                    kitComp.ComponentID = 0
                    For Each kitSel In kitComp.Selections
                        kitSel.KitSelectionID = 0
                        ' A selection linked to a BOM component loses that component ID, because
                        ' the BOM's component IDs are zeroed further down. The link is kept
                        ' instead as ProcessID & "," & CompItemID of the matching BOM component;
                        ' example: process 7 with component item 42 gives "7,42". This must happen
                        ' before the BOM loop below zeroes the IDs.
                        If kitSel.BOMComponentID <> 0 Then
                            intBOMCompID = kitSel.BOMComponentID
                            kitSel.BOMComponentID = 0
                            For Each bomProc In Me.ItemBOM.Processes
                                For Each bomComp In bomProc.Components
                                    If bomComp.ComponentID = intBOMCompID Then
                                        ' Me.ItemBOM is dereferenced here, so any kit selection
                                        ' with a BOM link needs a bill of materials to be present.
                                        kitSel.NewBOMCompInfo = bomProc.ProcessID & "," & bomComp.CompItemID
                                    End If
                                Next
                            Next
                        End If
                    Next
                Next
            End If

            If mKit IsNot Nothing Then mKit.ForSO = False

            ' The taken-over BOM is flagged new, and its own ID, process IDs and component IDs are
            ' all set to 0.
            If Not ItemBOM Is Nothing Then
                ItemBOM.IsNew = True
                ItemBOM.ID = 0
                ItemBOM.Parent = Me
                For Each bomProc In ItemBOM.Processes
                    bomProc.BOMProcessID = 0
                    For Each bomComp In bomProc.Components
                        bomComp.ComponentID = 0
                    Next
                Next
            End If

            ' Set after the group type has been copied, because these setters ignore the value
            ' unless the type is InventoryPart or BOM.
            .ProducedAsUOM = FromItem.ProducedAsUOM
            .ProducedConvRate = FromItem.ProducedConvRate
            ' Set the Custom Fields
            colCF = FromItem.CustomFieldCollection

        End With
        ' Puts back the AllowEditGroup value saved before the copy.
        objPrefs.SetValue("AllowEditGroup", intValue, "")

        ' Marks the item and every child changed, so the next Save writes them even though IDs
        ' were cleared without going through the setters.
        Call ResetHasChanged(True)

        itemVend = Nothing
        itemRlt = Nothing
        itemImg = Nothing
        kitSel = Nothing
        kitComp = Nothing
        bomProc = Nothing
        bomComp = Nothing

    End Sub

    ''' <summary>
    ''' Looks up a quantity stored under the key bin ID &amp; "|" &amp; lot/serial; example: bin 5
    ''' and "L1" give "5|L1". Double.MinValue is returned when the key is absent, so callers must
    ''' test for that value rather than for 0.
    ''' </summary>
    Private Function findallocated(ByRef bindid As Integer, ByRef LotSer As String, ByRef col As Collection) As Double
        Dim sngChildAmt As Double
        If col.Contains(bindid.ToString + "|" + LotSer) Then
            sngChildAmt = col.Item(CStr(bindid) & "|" & LotSer)
            Return sngChildAmt
        Else
            Return Double.MinValue
        End If
    End Function

    ''' <summary>
    ''' Delegates to ItemHasChildren using the in-memory FullName.
    ''' </summary>
    Public Function HasChildren() As Boolean
        Return ItemHasChildren(FullName)
    End Function

    ''' <summary>
    ''' Adds Qty to the running total held under the bin|lot/serial key, or starts a new entry when
    ''' the key is absent. A Collection item cannot be replaced in place, so the old entry is
    ''' removed and re-added. Example: an existing 3 with Qty 2 is stored back as 5.
    ''' </summary>
    Private Sub updateallocated(ByRef bindid As Integer, ByRef LotSer As String, ByRef col As Collection, ByRef Qty As Double)

        If col.Contains(bindid.ToString + "|" + LotSer) Then
            Dim sngChildAmt As Double
            sngChildAmt = col.Item(CStr(bindid) & "|" & LotSer)
            sngChildAmt = sngChildAmt + Qty
            col.Remove(CStr(bindid) & "|" & LotSer)
            col.Add(sngChildAmt, CStr(bindid) & "|" & LotSer)
        Else
            col.Add(Qty, CStr(bindid) & "|" & LotSer)
        End If

    End Sub
    ''' <summary>
    ''' Forces the price to the kit components' total without the type or component-count checks
    ''' that PriceSave applies. It needs ItemKit to exist.
    ''' </summary>
    Friend Sub UpdateKitPrice()
        Dim dTotal As Double = ItemKit.Components.Total
        If mPrice <> dTotal Then
            mPrice = dTotal
            mQBHasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Copies a group's type, units of measure, conversion rates and price level into this item
    ''' while AllowEditGroup is temporarily 1, so that none of the setters refuses the change. The
    ''' asset and COGS accounts are copied only when the CascadeAccounts preference is set, and the
    ''' income and expense accounts are never copied here.
    ''' </summary>
    Public Sub SetGroupProperties(ByRef grp As ItemGroup)

        Dim intAllowEditGroup As Short = objPrefs("AllowEditGroup", 1)
        objPrefs.SetValue("AllowEditGroup", 1, "")

        ' The type is set before the UOMs, because the UOM setters pass a Group/Job test on
        ' Group.ItemType to ChangeVal.
        Group.ItemType = grp.ItemType
        PrimaryUOM = grp.PrimaryUOM
        SoldAsUOM = grp.SoldAsUOM
        SoldConvRate = grp.SoldAsConvRate
        PurchasedAsUOM = grp.PurchasedAsUOM
        PurchConvRate = grp.PurchAsConvRate
        UsedAsUOM = grp.UsedAsUOM
        UsedConvRate = grp.UsedAsConvRate
        PriceID = grp.PriceLevel
        If objPrefs("CascadeAccounts", 1) Then
            AssetAccount = grp.AssetAccount
            COGSAccount = grp.COGSAccount
        End If
        ' Restores the preference value that was saved at the start.
        objPrefs.SetValue("AllowEditGroup", intAllowEditGroup, "")

    End Sub

    ''' <summary>
    ''' Needs colCF to exist; Clear creates it as an empty collection.
    ''' </summary>
    Public ReadOnly Property CustomFieldCount() As Integer
        Get
            Return colCF.Count
        End Get
    End Property

    ''' <summary>
    ''' Runs the business rules before a save: user permission, name, proxy, group and type,
    ''' required accounts, kit and BOM content, UOM pairs and customer part numbers. It ends with a
    ''' check that the stored row has not been modified since it was read. Each failed rule is
    ''' reported through RaiseError; the concurrency conflict throws an exception.
    ''' </summary>
    Private Function Validate() As Boolean
        Dim chkItem As Item
        Dim hlpr As SQLHelper
        Dim dst As DataSet

        ' Uses objUser, which AddNew sets from the session, so Validate depends on that user being
        ' present.
        If Not objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_Item, NCDataTypes.AccessLevel.FULL) Then
            RaiseError(ModErrorHandler.AOErrors.NO_PERMISSION, "Item:Item_Validate")
        End If

        If Name = "" Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_Item", _
                "Name cannot be blank.")
        End If

        ' A non-zero proxy is loaded as a separate Item. If that item has a proxy of its own the
        ' proxy is refused, so proxies can be only one level deep.
        If Not IsNothing(mProxyID) And mProxyID <> 0 Then
            chkItem = New Item(TicketField, objPrefs, objFlds)
            If chkItem.Load(mProxyID).Proxy <> 0 Then
                chkItem = Nothing
                RaiseError(ModErrorHandler.AOErrors.RECORD_NOT_FOUND, "Item:Validate_Item", _
                    "The Proxy must exist in QuickBooks")
            End If
        End If

        ' The group and its item type must both be at least 1. Clear leaves a fresh group, so
        ' these fail until a group is chosen.
        If Group.ID < 1 Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_Item", _
                "Item Group cannot be blank.")
        End If
        If Group.ItemType < 1 Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_Item", _
                "Item Type cannot be blank.")
        End If
        ' Only new items that carry quantities need an asset account; saved items skip this check.
        If AssetAccount < 1 And IsNew() And Group.HasQty Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_Item", _
                "Asset Account cannot be blank.")
        End If
        ' A Group-type item needs at least one selection across its kit components.
        If Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then
            If ItemKit.Components.SelectionCount < 1 Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_Item", _
                    "Kit items must have at leats one item configured in their kit.")
            End If
        End If
        If IncomeAccount < 1 And IsNew() Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_Item", _
                "Income Account cannot be blank.")
        End If
        ' Items that carry quantities always need a COGS account. Other items need an expense
        ' account unless mPurchaseOrSale is set.
        If Group.HasQty Then
            If COGSAccount < 1 Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_Item", _
                    "COGS Account cannot be blank.")
            End If
        Else
            If ExpenseAccount < 1 And Not mPurchaseOrSale Then
                RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_Item", _
                    "Expense Account cannot be blank.")
            End If
        End If
        If PrimaryUOM < 1 Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_Item", _
                "Primary UOM cannot be blank.")
        End If
        ' Group and Job types must leave every Used, Purchased and Sold unit and rate empty. Any
        ' positive value fails this check and the two that follow.
        If ((UsedConvRate > 0 Or UsedAsUOM > 0) And _
            (Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Or Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job)) Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_ItemGroup", _
                "Used As Unit of Measure/Conversion Rate should be empty.")
        End If

        If ((PurchConvRate > 0 Or PurchasedAsUOM > 0) And _
            (Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Or Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job)) Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_ItemGroup", _
                "Purchased As Unit of Measure/Conversion Rate should be empty.")
        End If

        If ((SoldConvRate > 0 Or SoldAsUOM > 0) And _
            (Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Or Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job)) Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_ItemGroup", _
                "Sold As Unit of Measure/Conversion Rate should be empty.")
        End If

        ' For all other types, a unit and its rate must be given together or left out together.
        ' Example: UsedAsUOM 3 with rate 0 fails, while both at 0 passes. The Purchased and Sold
        ' checks below follow the same pattern.
        If ((UsedAsUOM > 0 And UsedConvRate <= 0) Or (UsedAsUOM <= 0 And UsedConvRate > 0)) And Not _
               (Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Or Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job) Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_ItemGroup", _
                "Please enter both a Used As Unit of Measure and a valid conversion rate.")
        End If

        If ((PurchasedAsUOM > 0 And PurchConvRate <= 0) Or (PurchasedAsUOM <= 0 And PurchConvRate > 0)) And Not _
               (Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Or Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job) Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_ItemGroup", _
                "Please enter both a Purchased As Unit of Measure and a valid conversion rate.")
        End If

        If ((SoldAsUOM > 0 And SoldConvRate <= 0) Or (SoldAsUOM <= 0 And SoldConvRate > 0)) And Not _
               (Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Or Group.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job) Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_ItemGroup", _
                "Please enter both a Sold As Unit of Measure and a valid conversion rate")
        End If
        If ItemCustomers.HasBlankePartNos Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_ItemCustomers", _
                "Customer Part #s cannot be left blank.")
        End If
        ' BOM types need at least one process in their bill of materials.
        If (Me.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_BOM) _
                AndAlso (ItemBOM.Processes.Count() < 1) Then
            RaiseError(ModErrorHandler.AOErrors.INVALID_DATA, "Item:Validate_ItemBOM", _
                "The Bill of Materials must have at least 1 step or process.")
        End If

        'Check to see if the record changed since we started editing.

        hlpr = New SQLHelper
        ' Optimistic concurrency check on the row's TimeModified. A new item queries ID 0, and
        ' when that returns no row the check is skipped.
        dst = hlpr.GetDataSet("SELECT TimeModified From ItemInventory Where NCItemInventoryID = " & mID_Renamed)

        If DsTableHasRows(dst, 0) Then
            ' A stored time later than the one this object holds means the row was saved elsewhere
            ' after it was read, so the save is stopped with an exception.
            If (dst.Tables(0).Rows(0).Item("TimeModified") > mDateLastModified) Then
                Throw New Exception("This record is being edited by another user. Item:Validate")
            End If
        End If
        hlpr.CloseConnection()
        dst = Nothing
        hlpr = Nothing

        ' Reaching this line means every rule above passed.
        Validate = True

    End Function
End Class
