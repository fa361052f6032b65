''' <summary>
''' Holds one item group row from tblMakeUseType in memory: name, short name, item type, account
''' numbers, price level, cost type, a primary unit of measure and optional used, purchased and sold
''' units, each with a conversion rate. Setters compare with the stored value or go through
''' ChangeVal and set mHasChanged, which HasChanges combines with the UOM objects' own flags. The
''' item type decides which fields apply: quantity types use asset and COGS accounts, other types
''' use an expense account, and the Group type reads zero for every alternate UOM and rate. Setting
''' ID to a nonzero value calls Reload, and setting it to zero calls Clear. Validate checks the
''' fields and calls RaiseError for each rule that fails.
''' </summary>
<Serializable(), System.Runtime.InteropServices.ProgId("ItemGroup_NET.ItemGroup")> _
Public Class ItemGroup
    Const MODNAME As String = "ItemGroup"

    ''' <summary>
    ''' Four UOM objects that hold the chosen unit IDs; the ItemType setter sets the used, purchased
    ''' and sold ones to Nothing for Group and Job types, so code that reads them checks for Nothing
    ''' first.
    ''' </summary>
    Private mPrimaryUOM As UOM
    Private mUsedAsUOM As UOM
    Private mPurchasedAsUOM As UOM
    Private mSoldAsUOM As UOM

    Private mName As String
    Private mShort As String
    ''' <summary>
    ''' Database key MakeUseTypeID; 0 means the group has not been saved (see IsNew).
    ''' </summary>
    Private mID_Renamed As Integer
    Private mCOGSAccount As Integer
    Private mAssetAccount As Integer
    Private mExpenseAccount As Integer
    Private mIncomeAccount As Integer
    ''' <summary>
    ''' Dirty flag for this object's own fields only; HasChanges also asks each UOM object.
    ''' </summary>
    Private mHasChanged As Boolean
    Private mPriceLevel As Integer
    ''' <summary>
    ''' Conversion factors between each alternate UOM and the primary UOM; they are cleared when the
    ''' matching Is flag is turned off.
    ''' </summary>
    Private mUsedConvRate As Double
    Private mSoldConvRate As Double
    Private mPurchConvRate As Double
    ''' <summary>
    ''' Item type object whose ID is the NC_ItemType value; HasQty, the captions and QBType are read
    ''' from it, so it must exist before any of those are used.
    ''' </summary>
    Private mItemType As ItemType
    Private mIsUsed As Boolean
    Private mIsPurchased As Boolean
    Private mIsSold As Boolean
    Public Shadows Event ActivityMessage(ByRef Message As String)
    Public Shadows Event ItemTypeChanged()
    Public Shadows Event ItemGroupChanged()

    Private mIsActive As Boolean
    Private mParent As Item
    ''' <summary>
    ''' Set only by Reload, and only when ModifiedDateTime is not null.
    ''' </summary>
    Private mDateLastModified As Date
    Private mCurrentUser As String
    Private mCostType As NCDataTypes.CostTypes
    Private mIsDefault As Boolean

    Property IsDefault() As Boolean
        Get
            Return mIsDefault
        End Get
        Set(ByVal value As Boolean)
            ' ChangeVal gets the old value, the new value and mHasChanged, and its result becomes
            ' the stored value; IsActive and CurrentUser use the same pattern.
            mIsDefault = ChangeVal(True, mIsDefault, value, mHasChanged, False, "")
        End Set
    End Property
    Property CurrentUser() As String
        Get
            Return mCurrentUser
        End Get
        Set(ByVal value As String)
            mCurrentUser = ChangeVal(True, mCurrentUser, value, mHasChanged, False, "")
        End Set
    End Property
    Property Parent() As Item
        Get
            Return mParent
        End Get
        Set(ByVal value As Item)
            ' Assigning a parent does not mark the group as changed.
            mParent = value
        End Set
    End Property
    Public Property IsActive() As Boolean
        Get
            Return mIsActive
        End Get
        Set(ByVal Value As Boolean)
            mIsActive = ChangeVal(True, mIsActive, Value, mHasChanged, False, "")
        End Set
    End Property
    Property IsUsed() As Boolean
        Get
            Return mIsUsed
        End Get
        Set(ByVal value As Boolean)
            ' Turning IsUsed off also resets the used UOM and rate through their setters, so they
            ' are marked changed only if they were not already zero.
            mIsUsed = ChangeVal(True, mIsUsed, value, mHasChanged, False, MODNAME)
            If Not IsUsed Then
                UsedAsConvRate = 0.0#
                UsedAsUOM = 0
            End If
        End Set
    End Property
    Property IsPurchased() As Boolean
        Get
            Return mIsPurchased
        End Get
        Set(ByVal value As Boolean)
            mIsPurchased = ChangeVal(True, mIsPurchased, value, mHasChanged, False, MODNAME)
            If Not IsPurchased Then
                PurchAsConvRate = 0.0#
                PurchasedAsUOM = 0
            End If
        End Set
    End Property
    Property IsSold() As Boolean
        Get
            Return mIsSold
        End Get
        Set(ByVal value As Boolean)
            mIsSold = ChangeVal(True, mIsSold, value, mHasChanged, False, MODNAME)
            If Not IsSold Then
                SoldAsConvRate = 0.0#
                SoldAsUOM = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' Each caption returns an empty string when its UOM object is Nothing, as it is after a switch
    ''' to Group or Job.
    ''' </summary>
    Public ReadOnly Property PrimaryUOMCaption() As String
        Get
            If mPrimaryUOM Is Nothing Then Return ""
            Return mPrimaryUOM.Name
        End Get
    End Property
    Public ReadOnly Property UsedAsUOMCaption() As String
        Get
            If mUsedAsUOM Is Nothing Then Return ""
            Return mUsedAsUOM.Name
        End Get
    End Property
    Public ReadOnly Property SoldAsUOMCaption() As String
        Get
            If mSoldAsUOM Is Nothing Then Return ""
            Return mSoldAsUOM.Name
        End Get
    End Property
    Public ReadOnly Property PurchasedAsUOMCaption() As String
        Get
            If mPurchasedAsUOM Is Nothing Then Return ""
            Return mPurchasedAsUOM.Name
        End Get
    End Property
    Public ReadOnly Property HasQty() As Boolean
        Get
            Return mItemType.HasQty
        End Get
    End Property
    Public ReadOnly Property TypeCaption() As String

        Get
            Return mItemType.Name
        End Get
    End Property
    Public ReadOnly Property QBTypeCaption() As String
        Get
            Return mItemType.QBName
        End Get
    End Property
    Public ReadOnly Property QBType() As String
        Get
            Return mItemType.QBType
        End Get
    End Property
    ''' <summary>
    ''' The item type controls which accounts, UOMs and cost type are valid, so the setter adjusts
    ''' them all and then raises ItemTypeChanged for listeners.
    ''' </summary>
    Public Property ItemType() As NCDataTypes.NC_ItemType
        Get
            Return mItemType.ID
        End Get
        Set(ByVal Value As NCDataTypes.NC_ItemType)
            ' Setting the same type does nothing, so the dependent fields below are not reset
            ' again.
            If mItemType.ID = Value Then Exit Property
            ' Default groups keep their type; this check runs before any field is touched.
            If IsDefault Then
                RaiseError(527, "ItemGroup:ItemType_Let", "The Item Type cannot be changed on a default Item Group.")
            End If
            Dim oldType As NCDataTypes.NC_ItemType = mItemType.ID
            ' The new ID has to be stored first because HasQty and the ItemType getter below read
            ' it.
            mItemType.ID = Value

            mHasChanged = True


            ' Accounts that do not apply to the new type are cleared: a quantity type drops the
            ' expense account, and any other type drops the asset and income accounts. COGS is
            ' left stored, but its getter returns 0 when HasQty is false.
            If HasQty Then
                mExpenseAccount = 0
            Else
                mAssetAccount = 0
                mIncomeAccount = 0
            End If

            ' Group and Job types have no alternate units, so the three UOM objects and their
            ' rates are dropped and IsSold is forced on. The flag is set on the field, so the
            ' IsSold setter's clearing logic does not run.
            If Value = NCDataTypes.NC_ItemType.NC_ItemType_Group Or _
                Value = NCDataTypes.NC_ItemType.NC_ItemType_Job Then
                mPurchasedAsUOM = Nothing
                mUsedAsUOM = Nothing
                mSoldAsUOM = Nothing
                mSoldConvRate = 0
                mUsedConvRate = 0
                mPurchConvRate = 0
                mIsSold = True
            ElseIf mPurchasedAsUOM Is Nothing Then
                mUsedAsUOM = New UOM
                mPurchasedAsUOM = New UOM
                mSoldAsUOM = New UOM
            End If

            ' Leaving BOM or Job with SUMBOM costing falls back to CostEntered; entering BOM or
            ' Job always forces SUMBOM. For example, a Job with SUMBOM changed to Group ends up
            ' with CostEntered.
            If (oldType = NCDataTypes.NC_ItemType.NC_ItemType_BOM Or oldType = NCDataTypes.NC_ItemType.NC_ItemType_Job) _
              And ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_BOM _
              And ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_Job _
              And CostType = NCDataTypes.CostTypes.SUMBOM Then
                CostType = NCDataTypes.CostTypes.CostEntered
            ElseIf mItemType.ID = NCDataTypes.NC_ItemType.NC_ItemType_BOM Or _
                mItemType.ID = NCDataTypes.NC_ItemType.NC_ItemType_Job Then
                CostType = NCDataTypes.CostTypes.SUMBOM
            End If

            RaiseEvent ItemTypeChanged()
        End Set
    End Property
    ''' <summary>
    ''' Group always reads 0. The setter compares with the getter, so writing 0 to a Group does
    ''' nothing, while any other value goes to error 548. The Purch and Used rate properties follow
    ''' the same pattern.
    ''' </summary>
    Public Property SoldAsConvRate() As Double
        Get
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then Return 0
            Return mSoldConvRate
        End Get
        Set(ByVal value As Double)
            If value = SoldAsConvRate Then Exit Property
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then
                RaiseError(548, "ItemGroup:SoldAsConvRate", "")
                Exit Property
            End If
            mSoldConvRate = value
            mHasChanged = True
        End Set
    End Property
    Public Property PurchAsConvRate() As Double
        Get
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then Return 0
            Return mPurchConvRate
        End Get
        Set(ByVal value As Double)
            If value = PurchAsConvRate Then Exit Property
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then
                RaiseError(548, "ItemGroup:PurchAsConvRate", "")
                Exit Property
            End If
            mPurchConvRate = value
            mHasChanged = True
        End Set
    End Property
    Public Property UsedAsConvRate() As Double
        Get
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then Return 0
            Return mUsedConvRate
        End Get
        Set(ByVal value As Double)
            If value = UsedAsConvRate Then Exit Property
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then
                RaiseError(548, "ItemGroup:UsedAsConvRate", "")
                Exit Property
            End If
            mUsedConvRate = value
            mHasChanged = True
        End Set
    End Property
    Public Property Short_Renamed() As String
        Get
            Return mShort
        End Get
        Set(ByVal value As String)
            If mShort = value Then Exit Property
            mShort = value
            mHasChanged = True
        End Set
    End Property
    Public Property PriceLevel() As Integer
        Get
            Return mPriceLevel
        End Get
        Set(ByVal value As Integer)
            If mPriceLevel = value Then Exit Property
            mPriceLevel = value
            mHasChanged = True
        End Set
    End Property
    ''' <summary>
    ''' Writes the ID into the existing primary UOM object, which is created in New and in Clear.
    ''' </summary>
    Public Property PrimaryUOM() As Integer
        Get
            Return mPrimaryUOM.ID
        End Get
        Set(ByVal value As Integer)
            If mPrimaryUOM.ID = value Then Exit Property
            mPrimaryUOM.ID = value
            mHasChanged = True
        End Set
    End Property
    ''' <summary>
    ''' For Group the getter returns 0 and a nonzero write goes to error 548, as with the rates.
    ''' Otherwise only the ID of the existing UOM object changes; the Sold and Purchased UOM
    ''' properties work the same way.
    ''' </summary>
    Public Property UsedAsUOM() As Integer
        Get
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then Return 0
            Return mUsedAsUOM.ID
        End Get
        Set(ByVal Value As Integer)
            If Value = UsedAsUOM Then Exit Property
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then
                RaiseError(548, "ItemGroup:UsedAsUOM", "")
                Exit Property
            End If
            mUsedAsUOM.ID = Value
            mHasChanged = True
        End Set
    End Property
    Public Property SoldAsUOM() As Integer
        Get
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then Return 0
            Return mSoldAsUOM.ID
        End Get
        Set(ByVal Value As Integer)
            If Value = SoldAsUOM Then Exit Property
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then
                RaiseError(548, "ItemGroup:SoldAsUOM", "")
                Exit Property
            End If
            mSoldAsUOM.ID = Value
            mHasChanged = True
        End Set
    End Property
    Public Property PurchasedAsUOM() As Integer
        Get
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then Return 0
            Return mPurchasedAsUOM.ID
        End Get
        Set(ByVal Value As Integer)
            If Value = PurchasedAsUOM Then Exit Property
            If ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then
                RaiseError(548, "ItemGroup:PurchasedAsUOM", "")
                Exit Property
            End If
            mPurchasedAsUOM.ID = Value
            mHasChanged = True
        End Set
    End Property

    ''' <summary>
    ''' Sets the key without the Clear or Reload side effects of ID, for use inside the assembly.
    ''' </summary>
    Friend WriteOnly Property SetID() As Integer
        Set(ByVal Value As Integer)
            mID_Renamed = Value
        End Set
    End Property
    Public Property ID() As Integer
        Get
            Return mID_Renamed
        End Get
        Set(ByVal Value As Integer)
            ' Setting the same nonzero ID again does nothing. Zero always clears, even if the ID
            ' is already 0. For example, changing 5 to 8 reloads row 8, and changing 5 to 0 resets
            ' every field and raises ItemTypeChanged.
            If mID_Renamed = Value And Value <> 0 Then Exit Property
            mID_Renamed = Value
            If mID_Renamed = 0 Then
                Clear()
                RaiseEvent ItemTypeChanged()
            Else
                Reload()
            End If
        End Set
    End Property
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            If mName = value Then Exit Property
            mName = value
            mHasChanged = True
        End Set
    End Property
    ''' <summary>
    ''' The asset account applies only to quantity types; otherwise it reads 0, and any write that
    ''' differs from the stored value goes to error 548. COGSAccount follows the same rule, and
    ''' ExpenseAccount uses the opposite condition.
    ''' </summary>
    Public Property AssetAccount() As Integer
        Get
            If Not HasQty Then Return 0
            Return mAssetAccount
        End Get
        Set(ByVal value As Integer)
            If mAssetAccount = value Then Exit Property
            If Not HasQty Then
                RaiseError(548, "ItemGroup:AssetAccount", "")
                Exit Property
            End If
            mAssetAccount = value
            mHasChanged = True
        End Set
    End Property
    Public Property ExpenseAccount() As Integer
        Get
            If HasQty Then Return 0
            Return mExpenseAccount
        End Get
        Set(ByVal value As Integer)
            If mExpenseAccount = value Then Exit Property
            If HasQty Then
                RaiseError(548, "ItemGroup:ExpenseAccount", "")
                Exit Property
            End If
            mExpenseAccount = value
            mHasChanged = True
        End Set
    End Property
    ''' <summary>
    ''' Not limited by item type, but the ItemType setter zeroes it when switching to a type without
    ''' quantity.
    ''' </summary>
    Public Property IncomeAccount() As Integer
        Get
            Return mIncomeAccount
        End Get
        Set(ByVal value As Integer)
            If mIncomeAccount = value Then Exit Property
            mIncomeAccount = value
            mHasChanged = True
        End Set
    End Property
    Public Property COGSAccount() As Integer
        Get
            If Not HasQty Then Return 0
            Return mCOGSAccount
        End Get
        Set(ByVal value As Integer)
            If mCOGSAccount = value Then Exit Property
            If Not HasQty Then
                RaiseError(548, "ItemGroup:COGSAccount", "")
                Exit Property
            End If
            mCOGSAccount = value
            mHasChanged = True
        End Set
    End Property
    ''' <summary>
    ''' True if this object's flag or any UOM object's flag is set. UOM objects that are Nothing are
    ''' skipped, and if nothing is dirty the getter returns the default False.
    ''' </summary>
    Public Property HasChanges() As Boolean
        Get
            If mHasChanged Then Return True
            If mPrimaryUOM.HasChanges Then Return True
            If Not mUsedAsUOM Is Nothing Then
                If mUsedAsUOM.HasChanges Then Return True
            End If
            If Not mSoldAsUOM Is Nothing Then
                If mSoldAsUOM.HasChanges Then Return True
            End If
            If Not mPurchasedAsUOM Is Nothing Then
                If mPurchasedAsUOM.HasChanges Then Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            mHasChanged = value
            mPrimaryUOM.HasChanges = value
            ' The three alternate UOM objects are set or dropped together, so checking the
            ' purchased one guards all three.
            If Not mPurchasedAsUOM Is Nothing Then
                mUsedAsUOM.HasChanges = value
                mSoldAsUOM.HasChanges = value
                mPurchasedAsUOM.HasChanges = value
            End If
        End Set
    End Property
    Public ReadOnly Property IsNew() As Boolean
        Get
            If mID_Renamed = 0 Then Return True
            Return False
        End Get
    End Property
    Public Property CostType() As NCDataTypes.CostTypes
        Get
            Return mCostType
        End Get
        Set(ByVal value As NCDataTypes.CostTypes)
            If mCostType = value Then Exit Property
            mCostType = value
            mHasChanged = True
        End Set
    End Property

    ''' <summary>
    ''' Clear sets mName to "", so assigning a nonblank name through the property marks a freshly
    ''' loaded group as changed.
    ''' </summary>
    Friend Sub Load(ByRef Name As String)
        Clear()

        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Resets the record to a new, unsaved state with fresh UOM and item type objects. IsActive,
    ''' IsDefault, Parent, CurrentUser and the last modified date keep their values.
    ''' </summary>
    Friend Sub Clear()
        mUsedAsUOM = New UOM
        mPrimaryUOM = New UOM
        mPurchasedAsUOM = New UOM
        mSoldAsUOM = New UOM
        mName = ""
        mShort = ""
        mID_Renamed = 0
        mCOGSAccount = 0
        mAssetAccount = 0
        mExpenseAccount = 0
        mIncomeAccount = 0
        mHasChanged = False
        mPriceLevel = 0
        mUsedConvRate = 0.0#
        mSoldConvRate = 0.0#
        mPurchConvRate = 0.0#
        mIsUsed = False
        mIsPurchased = False
        mIsSold = False
        mCostType = NCDataTypes.CostTypes.CostEntered

        mItemType = New ItemType
        mItemType.Parent = Me
    End Sub

    ''' <summary>
    ''' Loads the row whose MakeUseTypeID equals ID. If no row is found, the method returns and the
    ''' current state is left as it was.
    ''' </summary>
    Public Sub Reload()
        Dim oSQL As New SQLHelper
        Dim ds As DataSet
        Dim SQL As String

        SQL = "SELECT MakeUseTypeID, MakeUseTypeName, MakeUseTypeShort, COGSAccount, IncomeAccount, " _
            & " ExpenseAccount, AssetAccount,  PriceLevel , UnitOfMeasureID, PurchasesUOMID, PurchaseFactor, " _
            & "SaleUOMID, SaleFactor,  UseUOMID, UseFactor, ItemType, IsSold, IsPurchased, " _
            & "IsUsed, IsActive, CostType, CreatedBy, ModifiedBy, ModifiedDateTime " _
            & " FROM tblMakeUseType " _
            & "Where MakeUseTypeID=" & ID

        ds = oSQL.GetDataSet(SQL, Nothing, Nothing, Nothing, True)
        If ds.Tables(0).Rows.Count = 0 Then
            Exit Sub
        End If

        mName = ds.Tables(0).Rows(0).Item("MakeUseTypeName")
        mShort = Nlz(ds.Tables(0).Rows(0).Item("MakeUseTypeShort"), "")
        ' The item type is read before the accounts so that HasQty picks which pair to load; the
        ' accounts that do not apply are stored as 0.
        mItemType.ID = ds.Tables(0).Rows(0).Item("ItemType")
        mIsActive = ds.Tables(0).Rows(0).Item("IsActive")
        mCostType = ds.Tables(0).Rows(0).Item("CostType")
        If HasQty Then
            mCOGSAccount = Nlz(ds.Tables(0).Rows(0).Item("COGSAccount"), 0)
            mAssetAccount = Nlz(ds.Tables(0).Rows(0).Item("AssetAccount"), 0)
            mExpenseAccount = 0
        Else
            mCOGSAccount = 0
            mAssetAccount = 0
            mExpenseAccount = Nlz(ds.Tables(0).Rows(0).Item("ExpenseAccount"), 0)
        End If
        mIncomeAccount = Nlz(ds.Tables(0).Rows(0).Item("IncomeAccount"), 0)
        mPriceLevel = Nlz(ds.Tables(0).Rows(0).Item("PriceLevel"), 0)
        ' Goes through the property and so marks the group as changed; the HasChanges reset below
        ' undoes that.
        Me.PrimaryUOM = Nlz(ds.Tables(0).Rows(0).Item("UnitOfMeasureID"), 0)
        ' For types other than Group, the Is flags go straight into their fields, so the setters'
        ' clearing side effects do not wipe the UOMs loaded next. A Group reads only IsSold, with
        ' Nlz given True as its fallback.
        If Me.ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_Group Then
            mIsUsed = Nlz(ds.Tables(0).Rows(0).Item("IsUsed"), False)
            mIsPurchased = Nlz(ds.Tables(0).Rows(0).Item("IsPurchased"), False)
            mIsSold = Nlz(ds.Tables(0).Rows(0).Item("IsSold"), False)

            Me.UsedAsUOM = Nlz(ds.Tables(0).Rows(0).Item("UseUOMID"), 0)
            Me.PurchasedAsUOM = Nlz(ds.Tables(0).Rows(0).Item("PurchasesUOMID"), 0)
            Me.SoldAsUOM = Nlz(ds.Tables(0).Rows(0).Item("SaleUOMID"), 0)

            mUsedConvRate = Nlz(ds.Tables(0).Rows(0).Item("UseFactor"), 0)
            mSoldConvRate = Nlz(ds.Tables(0).Rows(0).Item("SaleFactor"), 0)
            mPurchConvRate = Nlz(ds.Tables(0).Rows(0).Item("PurchaseFactor"), 0)
        Else
            mIsSold = Nlz(ds.Tables(0).Rows(0).Item("IsSold"), True)
        End If

        If Not IsDBNull(ds.Tables(0).Rows(0).Item("ModifiedDateTime")) Then
            mDateLastModified = ds.Tables(0).Rows(0).Item("ModifiedDateTime")
        End If
        ' Listeners are notified before the dirty state is reset.
        RaiseEvent ItemTypeChanged()

        HasChanges = False 'But primary UOM is 'reloaded' setting HasChanges to true

        oSQL.CloseConnection()
    End Sub

    ''' <summary>
    ''' For types other than Group, clears the UOM and rate of each role whose Is flag is off. It
    ''' uses the setters, so only values that actually change are marked.
    ''' </summary>
    Private Sub UpdateUOMs()
        If Me.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then Exit Sub

        If Not IsUsed Then
            UsedAsUOM = 0
            UsedAsConvRate = 0
        End If
        If Not IsSold Then
            SoldAsUOM = 0
            SoldAsConvRate = 0
        End If
        If Not IsPurchased Then
            PurchasedAsUOM = 0
            PurchAsConvRate = 0
        End If
    End Sub

    ''' <summary>
    ''' Creates the owned objects so that the getters that read them can run right away; new groups
    ''' start out active.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mUsedAsUOM = New UOM
        mPrimaryUOM = New UOM
        mPurchasedAsUOM = New UOM
        mSoldAsUOM = New UOM
        mItemType = New ItemType
        mItemType.Parent = Me
        mIsActive = True
    End Sub

    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Drops the references to the UOM and item type objects.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        mUsedAsUOM = Nothing
        mPrimaryUOM = Nothing
        mPurchasedAsUOM = Nothing
        mSoldAsUOM = Nothing
        mItemType = Nothing
    End Sub

    ''' <summary>
    ''' Checks each rule in turn and calls RaiseError with 545, or 556 for a colon in the name, then
    ''' returns True. Accounts are read through their getters, so accounts that do not apply read 0
    ''' and are not required. A Group also skips the expense check.
    ''' </summary>
    Private Function Validate() As Boolean
        If Me.Name = "" Then
            RaiseError(545, "ItemGroup:Validate_ItemGroup", "Name cannot be blank.")
        End If
        If InStr(mName, ":") > 0 And Not IsDBNull(InStr(mName, ":")) Then
            RaiseError(556, "ItemGroup:Validate_ItemGroup", "Name cannot contain the character "":"" ")
        End If
        If Me.Short_Renamed = "" Then
            RaiseError(545, "ItemGroup:Validate_ItemGroup", "Short Name cannot be blank.")
        End If
        If Me.ItemType < 1 Then
            RaiseError(545, "ItemGroup:Validate_ItemGroup", "Item Type cannot be blank.")
        End If
        If Me.IncomeAccount < 1 Then
            RaiseError(545, "ItemGroup:Validate_ItemGroup", "Income Account cannot be blank.")
        End If
        If Me.HasQty Then
            If Me.COGSAccount < 1 Then
                RaiseError(545, "ItemGroup:Validate_ItemGroup", "COGS Account cannot be blank.")
            End If
            If Me.AssetAccount < 1 Then
                RaiseError(545, "ItemGroup:Validate_ItemGroup", "Asset Account cannot be blank.")
            End If
        ElseIf Me.ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_Group Then
            If Me.ExpenseAccount < 1 Then
                RaiseError(545, "ItemGroup:Validate_ItemGroup", "Expense Account cannot be blank.")
            End If
        End If
        If Me.PrimaryUOM < 1 Then
            RaiseError(545, "ItemGroup:Validate_ItemGroup", "Primary UOM cannot be blank.")
        End If

        ' The UOM and its rate must be set together. For example, UsedAsUOM 3 with rate 0 fails,
        ' and 0 with 0 passes. A Group reads 0 for both, so it always passes.
        If (Me.UsedAsUOM > 0 And Me.UsedAsConvRate <= 0) Or (Me.UsedAsUOM <= 0 And Me.UsedAsConvRate > 0) Then
            RaiseError(545, "ItemGroup:Validate_ItemGroup", "Please enter both a Used As UOM and a valid conversion rate.")
        End If
        If (Me.PurchasedAsUOM > 0 And Me.PurchAsConvRate <= 0) Or (Me.PurchasedAsUOM <= 0 And Me.PurchAsConvRate > 0) Then
            RaiseError(545, "ItemGroup:Validate_ItemGroup", "Please enter both a Purchased As UOM and a valid conversion rate.")
        End If
        If (Me.SoldAsUOM > 0 And Me.SoldAsConvRate <= 0) Or (Me.SoldAsUOM <= 0 And Me.SoldAsConvRate > 0) Then
            RaiseError(545, "ItemGroup:Validate_ItemGroup", "Please enter both a Sold As UOM and a valid conversion rate")
        End If

        ' Every type except Group and Job must have at least one of Used, Purchased or Sold turned
        ' on.
        If Not mIsUsed And Not mIsPurchased And Not mIsSold And _
           Me.ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_Group And _
           Me.ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_Job Then
            RaiseError(545, "ItemGroup:Validate_ItemGroup", "Please check Is Sold, Is Used or Is Purchased")
        End If

        Return True
    End Function

End Class
