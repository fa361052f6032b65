Option Strict Off
Option Explicit On
''' <summary>
''' Holds one ship method with its price tiers and tax settings. Edits to its own fields set
''' mIsDirty, the tiers track their own changes, and HasChanges reports both.
''' </summary>
<System.Serializable(), _
     System.Runtime.InteropServices.ProgId("ShipMethod_NET.ShipMethod")> _
    Public Class ShipMethod
    Private Const MODNAME As String = "ShipMethod"

    '-- a local copy of the ShipMethod record
    Private mID_Renamed As Integer
    Private mName As String
    Private mPrice As Double
    Private mItemID As Integer
    Private mSalesTaxTypeID As NCDataTypes.SalesTaxType
    Private mIsDirty As Boolean
    Private mListID As String
    Private mEditSequence As String
    Private mOverride As Boolean 'Override false
    Private m_Accounts As NCDataTypes.DefaultAccounts
    Private m_SMP As ShipMethodPrices
    Private m_DateLastModified As Date
    ''' <summary>
    ''' Keeps the name as it was loaded; Clear empties it.
    ''' </summary>
    Private mOldName As String
    Private mIsActive As Boolean 'ship methods can be inactivated
    Private mSalesTaxCode As SalesTaxCode

    Private mParent As Object
    Friend Property Parent() As Object
        Get
            Return mParent
        End Get
        Set(ByVal value As Object)
            mParent = value
        End Set
    End Property

    '-- helper function
    Public ReadOnly Property IsTaxable() As Boolean
        Get
            IsTaxable = mSalesTaxCode.IsTaxable
        End Get
    End Property

    Public Property IsActive() As Boolean
        Get
            IsActive = mIsActive
        End Get
        Set(ByVal Value As Boolean)
            ' An unchanged value returns before the QuickBooks check, so assigning the current
            ' value never raises 581.
            If mIsActive = Value Then
                Exit Property
            End If
            ' Once a ListID is set, the active flag can no longer be changed here.
            If Me.IsInQuickBooks Then
                RaiseError(581, "ShipMethod:IsActive_Let", "")
            Else
                mIsActive = Value
                mIsDirty = True
            End If
        End Set
    End Property

    '-- chart of account information
    Public Property Accounts() As NCDataTypes.DefaultAccounts
        Get
            Accounts = m_Accounts
        End Get
        Set(ByVal Value As NCDataTypes.DefaultAccounts)
            m_Accounts = Value
        End Set
    End Property

    '-- object containing prices and increments
    Public ReadOnly Property Prices() As ShipMethodPrices
        Get
            Prices = m_SMP
        End Get
    End Property
    '-- when loading from QB we want to force just the increment 0, we do not want to delete the others from NC()
    Friend Property Override() As Boolean
        Get
            Override = mOverride
        End Get
        Set(ByVal Value As Boolean)
            mOverride = Value
        End Set
    End Property

    '-- !! should be set only internally !!
    ' this should only be set by functions called by sync
    ' and functions made available to developers by PriteNex
    Public Property ListID() As String
        Get
            ListID = mListID
        End Get
        Set(ByVal Value As String)
            If mListID = Value Then
                Exit Property
            End If

            mListID = Value
            mIsDirty = True
        End Set
    End Property

    '-- identifies the type of sales tax charged on the purchase of this merchandise
    Public Property SalesTaxTypeID() As NCDataTypes.SalesTaxType
        Get
            SalesTaxTypeID = mSalesTaxTypeID
        End Get
        Set(ByVal Value As NCDataTypes.SalesTaxType)
            mSalesTaxTypeID = Value
        End Set
    End Property

    Public ReadOnly Property IsInQuickBooks() As Boolean
        Get
            ' Any non-empty ListID counts as being in QuickBooks; Clear resets it to empty.
            IsInQuickBooks = (mListID <> "")
        End Get
    End Property
    '
    '   Loads a ShipMethod object.  Sets ID to 0 to create a new object
    '
    '   Default values:
    '       SalesTaxTypeID      NC_SalesTaxType_None
    '       Price               0
    '       mItemID              0
    '
    Public Property ID() As Integer
        Get
            ID = mID_Renamed
        End Get
        Set(ByVal ID_Id As Integer)
            Dim adOHG As SQLHelper
            adOHG = New SQLHelper

            Dim sql As String
            Try
                ' Assigning the current ID does not reload. Assigning 0 only clears, which is how
                ' a new record starts.
                If mID_Renamed = ID_Id Then
                    Exit Property
                Else
                    If ID_Id = 0 Then
                        Clear()
                        Exit Property
                    End If

                    ' Clearing first means an ID with no matching row leaves the object empty,
                    ' with ID 0.
                    Clear()

                    ' The outer joins give one row per price tier, or a single row with a null
                    ' Increment when there are no tiers. The ship method fields come from the
                    ' first row only, and ORDER BY adds the tiers in ascending increment.
                    sql = " SELECT ShipMethod.Name, ShipMethod.Price, ShipMethod.ItemID, SalesTaxCode.SalesTaxTypeID , SalesTaxCode.IsTaxable, " & _
                    " ShipMethodPrice.Increment, ShipMethodPrice.Price AS SubPrice, " & _
                    " ItemInventory.SalesAccountRef AS ShipIncomeAccount, ItemInventory.ExpenseAccountRef AS ShipExpAccount " & _
                    " ,ShipMethod.ListID, ShipMethod.TimeModified, ShipMethod.IsActive, NCSalesTaxCodeID " & _
                    " FROM ShipMethodPrice RIGHT OUTER JOIN " & _
                    " ShipMethod ON ShipMethodPrice.NCShipMethodID = ShipMethod.NCShipMethodID LEFT OUTER JOIN " & _
                    " SalesTaxCode RIGHT OUTER JOIN " & _
                    " ItemInventory ON SalesTaxCode.NCSalesTaxCodeID = ItemInventory.SalesTaxCodeRef ON " & _
                    " ShipMethod.ItemID = ItemInventory.NCItemInventoryID " & _
                    " WHERE ShipMethod.NCShipMethodID = " & CStr(ID_Id) & _
                    " ORDER BY ShipMethodPrice.Increment"

                    Dim ds As DataSet = adOHG.GetDataSet(sql, Nothing, Nothing, Nothing, True)
                    If ds.Tables(0).Rows.Count = 0 Then
                        Exit Property
                    End If

                    mID_Renamed = ID_Id
                    ' Row values are assigned without casts, which relies on Option Strict Off in
                    ' this file.
                    mName = ds.Tables(0).Rows(Index:=0).Item("Name")
                    mOldName = mName
                    mPrice = Nlz(ds.Tables(0).Rows(Index:=0).Item("Price"), 0)
                    mItemID = Nlz(ds.Tables(0).Rows(Index:=0).Item("ItemID"), 0)
                    mListID = Nlz(ds.Tables(0).Rows(Index:=0).Item("ListID"), "")
                    mIsActive = ds.Tables(0).Rows(Index:=0).Item("IsActive")
                    If Not IsDBNull(ds.Tables(0).Rows(Index:=0).Item("TimeModified")) Then
                        m_DateLastModified =
                            ds.Tables(0).Rows(Index:=0).Item("TimeModified")
                    End If

                    mOverride = False

                    m_Accounts.IncomeAccount =
                        Nlz(ds.Tables(0).Rows(Index:=0).Item(
                            "ShipIncomeAccount"), 0)
                    m_Accounts.ExpenseAccount =
                        Nlz(ds.Tables(0).Rows(Index:=0).Item(
                            "ShipExpAccount"), 0)

                    If IsDBNull(ds.Tables(0).Rows(Index:=0).Item("SalesTaxTypeID")) Then
                        mSalesTaxTypeID = NCDataTypes.SalesTaxType.none
                    Else
                        mSalesTaxTypeID =
                            CType(ds.Tables(0).Rows(Index:=0).Item(
                                "SalesTaxTypeID"), NCDataTypes.SalesTaxType)
                    End If

                    mSalesTaxCode.ID =
                        Nlz(ds.Tables(0).Rows(Index:=0).Item(
                            "NCSalesTaxCodeID"), 0)

                    '-- read the many price increments
                    If Not IsDBNull(ds.Tables(0).Rows(Index:=0).Item("Increment")) Then
                        ' Clear replaced the tier collection, so a repeated increment in the rows
                        ' makes Add raise 530.
                        For I As Integer = 0 To ds.Tables(0).Rows.Count - 1
                            Prices.Add(
                                ds.Tables(0).Rows(Index:=I).Item(
                                    "Increment"), ds.Tables(0).Rows(Index:=I).Item("SubPrice"))
                        Next
                    End If

                    mIsDirty = True '-- just loaded new values...these have to be saved 
                End If


            Catch ex As Exception
                Throw ex
            Finally
                adOHG.CloseConnection()
            End Try

        End Set
    End Property
    '
    '-- the stock item record to use for this ship method
    '
    Public Property ItemID() As Integer

        Get
            ItemID = mItemID
        End Get

        Set(ByVal itemID_Id As Integer)
            If mItemID = itemID_Id Then
                Exit Property
            End If
            mItemID = itemID_Id
            mIsDirty = True
        End Set
    End Property
    '
    '-- defines the charge for shipping a purchase to the buyer
    Public Property Name() As String

        Get
            Name = mName
        End Get

        Set(ByVal Name_Id As String)
            If mName = Name_Id Then
                Exit Property
            End If

            ' A rename is refused with 581 once the method has a ListID; assigning the same name
            ' is accepted without error.
            If Me.IsInQuickBooks Then
                RaiseError(581, "ShipMethod:Name_Let", "")
            Else
                mName = Name_Id
                mIsDirty = True
            End If
        End Set
    End Property
    '
    '-- the price for this ship method
    '-- this is the first increment, NC only supports a price ramp
    '
    Public Property Price() As Double

        Get
            Price = mPrice
        End Get

        Set(ByVal Price_Id As Double)
            If mPrice = Price_Id Then
                Exit Property
            End If
            mPrice = Price_Id
            mIsDirty = True
        End Set
    End Property
    '
    '   Returns details of the sales tax code for this ship method
    '
    Friend Property SalesTaxCodeObject() As SalesTaxCode
        Get
            SalesTaxCodeObject = mSalesTaxCode
        End Get
        Set(ByVal varValue As SalesTaxCode)
            mSalesTaxCode = varValue
        End Set
    End Property

    '   Returns HasChanges flag, if any sub objects have changed, or
    '   if any ShipMethod objects have changed, then object returns changed (True)
    '
    Public Property HasChanges() As Boolean
        Get
            ' True if the method's own fields, the tier collection, or any single tier has
            ' changed.
            HasChanges = mIsDirty Or m_SMP.HasChanged
        End Get
        Set(ByVal Value As Boolean)
            ' This clears only the collection-level flag on the tiers. A tier whose own HasChanged
            ' is still set keeps HasChanges returning True.
            mIsDirty = Value
            m_SMP.HasChanged = False
        End Set
    End Property
    '
    '   Returns True if ShipMethod not saved to database
    '
    Public ReadOnly Property IsNew() As Boolean
        Get
            If mID_Renamed = 0 Then
                IsNew = True
            Else
                IsNew = False
            End If
        End Get
    End Property
    '
    '   Ready to add a new record
    '
    '   Default values:
    '       SalesTaxTypeID          NC_SalesTaxType_None
    '       Price                   0
    '       mItemID                  0
    '
    Public Function AddNew() As ShipMethod
        Clear()
        Return Me
    End Function

    '
    Private Sub Class_Initialize_Renamed()
        m_SMP = New ShipMethodPrices
        mSalesTaxCode = New SalesTaxCode
        mIsActive = True
    End Sub
    ''' <summary>
    ''' Friend, so instances are created only inside this library. The tier collection and tax code
    ''' are created here, before any property is read.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Terminate_Renamed()
        m_SMP = Nothing
        mSalesTaxCode = Nothing
    End Sub

    '
    '-- look at the mSMPs collection
    '-- you need the one with the higher increment
    Public Function GetSubPrice(ByRef dblAmount As Double) As Decimal
        ' Tiers must be in ascending increment order, as Reorder leaves them. The last tier whose
        ' increment is strictly below the amount wins; if there is none, the first tier wins.
        ' Example: tiers 0 at 5.00, 10 at 4.00 and 50 at 3.00 give 5.00 for 10, 4.00 for 10.5 and
        ' 3.00 for 60.
        Dim curTemp As Decimal
        Dim J As Integer
        Dim Cnt As Integer
        Cnt = Prices.Count

        ' Index 1 is positional, so an empty tier list fails here.
        curTemp = Prices.Item(1).Price

        For J = 1 To Cnt
            If Prices.Item(J).Increment < dblAmount Then
                curTemp = Prices.Item(J).Price
            Else
                Exit For
            End If
        Next J

        GetSubPrice = curTemp

    End Function

    '
    ' This should validate that ShipMethod record
    ' For use by internal library only --- not QB!
    '
    Friend Function Validate() As Boolean
        ' The checks run in this order, and each failed rule has its own error text.
        If mName = "" Then
            RaiseError(545, "ShipMethod:Validate_ShipMethod",
                "cannot have a blank name.")
        End If
        If InStr(mName, ":") > 0 And Not IsDBNull(InStr(mName, ":")) Then   '-- quickbooks does not allow custom list item names
            RaiseError(556, "ShipMethod:Validate_ShipMethod",
                "mName cannot contain the character "":"" ")
        End If
        If Not IsNumeric(mPrice) Then
            RaiseError(548, "ShipMethod:Validate_ShipMethod",
                "cannot have a nonnumeric price.")
        End If
        If mPrice < 0 Then
            RaiseError(531, "ShipMethod:Validate_ShipMethod",
                "cannot have a nonpositive price.")
        End If
        ' A price of 0 is valid without an item, but any positive price needs ItemID. Error 531
        ' covers both price rules.
        If mPrice > 0 And mItemID = 0 Then
            RaiseError(531, "ShipMethod:Validate_ShipMethod",
            "another charge must be selected for a ship method with a price.")
        End If

        Validate = True
    End Function

    '
    '-- this method reinitializes the object to the value when created
    '
    Friend Sub Clear()
        ' Resets the record fields and creates a new, empty tier collection. The tax code, active
        ' flag and modification date are left as they are.
        mID_Renamed = 0
        mName = ""
        mPrice = 0
        mItemID = 0
        mSalesTaxTypeID = NCDataTypes.SalesTaxType.none
        mIsDirty = False
        mListID = ""
        mEditSequence = ""
        mOldName = ""
        mOverride = False
        m_Accounts.AssetAccount = 0
        m_Accounts.COGSAccount = 0
        m_Accounts.ExpenseAccount = 0
        m_Accounts.IncomeAccount = 0
        m_SMP = Nothing
        m_SMP = New ShipMethodPrices
    End Sub

    Friend Sub LoadName(ByRef Name As String)
        ' Clearing first empties ListID, so the Name setter below cannot raise 581.
        Clear()
        Me.Name = Name
    End Sub


    Public Event ActivityMessage(ByRef Message As String)

End Class
