' Defines the shared codes and records used across the program, along with a keyed set of report
' or list field descriptions. NCDataTypes is a container of nested enums and structures:
' transaction types, item types, filter operators, statuses, plus plain records such as ItemInfo
' and HeaderInfo. NCField holds one column's data and display settings, where visibility is
' governed by CanShow. NCFields keeps NCField objects in a Collection keyed by Name and is bound
' to a session ticket. Its Add method reads the session user's ViewCostPrices setting to decide
' whether cost and price columns may be shown, so the ticket-taking constructor must run before
' Add.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Math
Imports System.Xml
Imports System.Xml.Linq
Imports log4net
Imports System.Web 

''' <summary>
''' Holds no state of its own, only nested types. The ProgId gives it a COM-visible name, and the
''' Serializable attribute lets values of these types be serialized.
''' </summary>
<Serializable(), ProgId("NCDataTypes_NET.NCDataTypes")> Public Class NCDataTypes
    ''' <summary>
    ''' No member has an explicit value, so the members take 0 through 4 in declaration order.
    ''' Reordering them changes the numbers any caller stores or passes.
    ''' </summary>
    <Serializable()> Public Enum ncOutputMode
        ncOutArray
        ncOutString
        ncOutList
        ncOutRecordset
        ncOutProperties
    End Enum
    <Serializable()> Public Enum DesktopOptions
        SaveOnClose
        SaveCurrent
        DoNotSave
    End Enum
    ''' <summary>
    ''' Numbering starts at 1, so a variable of this type left at its default of 0 matches no named
    ''' member.
    ''' </summary>
    Public Enum TermPayType
        NC_TermTypeAccountsRec = 1
        NC_TermTypePaidInFullUponOrdering = 2
        NC_TermTypeManualPayments = 3
        NC_TermTypePaidInFullUponShipping = 4
        NC_TermTypePartialPaymentUponOrderingPaidInFullUponShipping = 5
    End Enum

    ''' <summary>
    ''' A value type whose fields start as False, 0 and Date.MinValue until set. Assigning it to
    ''' another variable copies all the fields.
    ''' </summary>
    <Serializable()> Public Structure BatchShipFilter
        Dim FilterShipDate As Boolean
        Dim FilterOrderDate As Boolean
        Dim ShipDateFrom As Date
        Dim ShipDateTo As Date
        Dim OrderDateFrom As Date
        Dim OrderDateTo As Date
        Dim CustomerID As Integer
        Dim LocationID As Integer
        Dim DocNo As Integer
    End Structure
    ''' <summary>
    ''' Assigning this structure copies each field. However, Prices is declared As Object, so both
    ''' copies still refer to the same underlying object.
    ''' </summary>
    <Serializable()> Public Structure ItemInfo
        Dim ItemID As Integer 'Item ID 
        Dim NameNumber As String 'Item Name or Number 
        Dim SalesDesc As String  'Item SalesDescription
        Dim Desc As String 'Item Description 
        Dim DftAccounts As DefaultAccounts 'Default Accounts 
        Dim UOMID As Integer 'Unit of Measure
        Dim Price As Double 'Sales Price 
        Dim Cost As Double  'Cost per Unit, Could be different based on Preference
        Dim ConvRate As Double 'Supports conversion factor ex: Redos Conversation rate supports as when item enters at Qty 4 and conversion rate as 1 Qty will change to 16 
        ''' <summary>
        ''' Holds NC_ItemType codes, whose numbers are not contiguous; see that enum below.
        ''' </summary>
        Dim ItemType_Renamed As NC_ItemType 'NC_ItemType_InventoryPart, NC_ItemType_Service, NC_ItemType_NonInventoryPart, NC_ItemType_OtherCharge
        Dim MakeUseType As NC_MakeUseType 'Finished Good, Raw matrial, etc.. 
        Dim Available As Double 'Available Quantity
        Dim HasLotSer As Boolean 'Lot Serial Itmes Or not?
        Dim PriceLevelID As PriceLevelTypeID 'Item Level Type
        Dim StandardPrice As Double
        Dim StandardCost As Double
        Dim SalesTaxTypeID As SalesTaxType 'Sales Tax Item
        Dim MinOrder As Double 'Minimum Order --Not available in Smartphone
        Dim OrderIncrement As Double 'Increment 
        Dim Weight As Double 'Weight
        Dim DefaultBin As Integer 'Default Bin in Workorder 
        Dim IsCosted As Boolean 'Maintain cost or not --Not available in Smartphone
        Dim IsTaxable As Boolean 'Sales taxable or not 
        Dim SalesTaxCodeID As Integer  'Sales Taxcode Id 
        ''' <summary>
        ''' Declared As Object, so any member access on it is late-bound and is checked only at run
        ''' time.
        ''' </summary>
        Dim Prices As Object ' Object -- type AOList
        Dim IsConfigurableBOM As Boolean
        Dim BOMCompID As Integer
        Dim QBName As String 'Quick Books Name
        Dim HasVolumePrice As Boolean 'Volume  Price or not 
        Dim QBQty As Double 'Qty for this Item?
        Dim WOLoc As Long 'Work Order location
        Dim Volume As Double
        Dim ClassId As Long
        Dim OnSo As Double
        Dim AliasPartNoID As Long
        Dim VendorPartNo As String
        Dim CustomerPartNo As String
        Dim IsActive As Boolean
    End Structure
     
    ''' <summary>
    ''' Values step by 10 from 10 to 90, so a stored 50 reads back as ItemCost.
    ''' </summary>
    <Serializable()> Public Enum PriceLevelTypeID
        CompanyWide = 10 'NC_PriceLevelType_CompanyWide
        CustomerPrice = 20 'NC_PriceLevelType_CustomerPrice
        CustomerCost = 30 'NC_PriceLevelType_CustomerCost
        CustomerItem = 40 'NC_PriceLevelType_CustomerItem
        ItemCost = 50 'NC_PriceLevelType_ItemCost
        ItemVolume = 60 'NC_PriceLevelType_ItemVolume
        AddOn = 70 'NC_PriceLevelType_AddOn
        CustomerItemGroup = 80 'NC_PriceLevelType_ItemGroup
        ForeignPrice = 90 'NC_PriceLevelType_ForeignPrice
    End Enum

    ''' <summary>
    ''' The member meaning no sales tax is 40, not 0, so a default-initialised value of 0 is not the
    ''' same as none.
    ''' </summary>
    <Serializable()> Public Enum SalesTaxType
        StateAndFed = 10 'NC_SalesTaxType_StateAndFed,
        FedOnly = 20 'NC_SalesTaxType_FedOnly,
        StateOnly = 30  'CC_SalesTaxType_StateOnly
        none = 40
    End Enum

    <Serializable()> Public Structure QBRef
        Public ID As String
        Public Number As String
        Public EditSeq As String
        Public StatusMsg As String
        Public StatusCode As String
        Public XML As String
    End Structure

    <Serializable()> Public Enum KitType
        fixed = 1
        variable = 2
        YesNo = 3
    End Enum

    ''' <summary>
    ''' Implicit values run 0 to 3, so RO_NOROUNDING is also what an unset variable of this type
    ''' holds.
    ''' </summary>
    <Serializable()> Public Enum ROUNDINGOPTIONS
        RO_NOROUNDING
        RO_ROUNDINGUP
        RO_ROUNDINGDOWN
        RO_ROUNDINGNEAREST
    End Enum

    <Serializable()> Public Enum NUMBERSTRINGVERBS
        VERB_PREFIX = 1
        VERB_INCREMENT = 2
        VERB_EXECEPTION = 3
    End Enum

    ''' <summary>
    ''' Values 1 to 10. NCFields.Add treats only ncCost (4) and ncPrice (8) as cost/price columns;
    ''' ncAmount (9) is not included.
    ''' </summary>
    <Serializable()> Public Enum NCFieldType
        ncString = 1
        ncDate = 2
        ncInt = 3
        ncCost = 4
        ncYesNo = 5
        ncQuantity = 6
        ncSelect = 7
        ncPrice = 8
        ncAmount = 9
        ncDatetime = 10
    End Enum

    <Serializable()> Public Enum NCFilterConnector
        ncAnd = 1
        ncOr = 2
    End Enum

    ''' <summary>
    ''' Operators are numbered 1 to 17 with no gaps, so 0 matches no member.
    ''' </summary>
    <Serializable()> Public Enum NCFilterOp
        ncEqualTo = 1
        ncGreaterThan = 2
        ncLessThan = 3
        ncGreaterThanOrEqualTo = 4
        ncLessThanOrEqualTo = 5
        ncNotEqualTo = 6
        ncBetween = 7
        ncIn = 8
        ncNotIn = 9
        ncIsNull = 10
        ncNotIsNull = 11
        ncLike = 12
        ncAsOfWithPeriod = 13
        ncAsOf = 14
        ncMonthToDate = 15
        ncYesterdayTo = 16
        ncToday = 17
    End Enum

    <Serializable()> Public Enum ncQtyMode
        ncqtyAll
        ncQtyStock
        ncQtyCustomer
    End Enum

    <Serializable()> Public Enum ncListCache
        ncCacheNone
        ncCache
        ncCacheRefresh
    End Enum

    ''' <summary>
    ''' Per-document header state. Factor and LotFactor are Short, so they hold only -32768 to
    ''' 32767.
    ''' </summary>
    <Serializable()> Public Structure HeaderInfo
        Dim DocNo As Integer 'Document Number / Work Order Number 
        Dim TranType As NCDataTypes.NC_TranType
        Dim ReadOnly_Renamed As Boolean
        Dim PriceLevel_Renamed As Short
        Dim IsLoaded As Boolean
        Dim ShipDate As DateTime
        Dim ShipTo As Integer
        Dim NameID As Integer
        Dim Factor As Short
        Dim LotFactor As Short
        Dim HasChanged As Boolean
        Dim IsNewRecord As Boolean
        Dim Location_Renamed As Integer
        Dim LocationTo As Integer 'Only used in Transfer
        Dim RecalcTaxes As Boolean
        Dim HasKit As Boolean
        Dim AssignLocationTo As Boolean 'For Transfer 
    End Structure

    ''' <summary>
    ''' Three integer references grouped as one value; copying the structure copies all three.
    ''' </summary>
    <Serializable()> Public Structure LotRef
        Dim Ref1 As Integer
        Dim Ref2 As Integer
        Dim Ref3 As Integer
    End Structure

    <Serializable()> Public Enum SeqTypes
        Item = 1
        Lot = 2
    End Enum

    <Serializable()> Public Enum NC_SQLType
        sqlSELECT = 0
        sqlINSERT = 1
        sqlUpdate = 2
        sqlDELETE = 3
        sqlINSERTINTO = 4
    End Enum
    <Serializable()> Public Structure DefaultAccounts
        Dim AssetAccount As Integer
        Dim IncomeAccount As Integer
        Dim COGSAccount As Integer
        Dim ExpenseAccount As Integer
    End Structure
    <Serializable()> Public Enum ItemRelationTypes
        Replacement = 1
        UpSell = 2
        Backward_Replacement = 3
    End Enum
    <Serializable()> Public Enum NC_CheckQtyType
        NC_AvailableToSell
        NC_AvailableToShip
        NC_Owned
        NC_OnHand
        NC_SumBinLot
    End Enum
    <Serializable()> Public Structure CheckQuantities
        Dim QtyToCheck As Double
        Dim QtyOriginal As Double
        Dim QtyAvail As Double
        Dim IsDone As Boolean
    End Structure
    <Serializable()> Public Enum CompareOption
        GreaterEq = 1
        Eq = 2
        LesserEq = 3
        Greater = 4
        Lesser = 5
    End Enum
    ''' <summary>
    ''' NC_Status_Unreleased and NC_Status_Proc_NotProduce share the value 0, so code comparing
    ''' values cannot tell them apart. Converting 0 back to a name yields only one of the two.
    ''' </summary>
    <Serializable()> Public Enum NC_Status
        NC_Status_Unreleased = 0
        NC_Status_Proc_NotProduce = 0
        NC_Status_OutOfStock = 1
        NC_Status_OnOrder = 2
        NC_Status_InStock = 3
        NC_Status_Waiting = 4
        NC_Status_Ready = 5
        NC_Status_InProduction = 6
        NC_Status_Finished = 7
        NC_Status_History = 8
        NC_Status_Incomplete = 9
        NC_Status_Complete = 10
        NC_Status_NA = 999
    End Enum
    ''' <summary>
    ''' With no explicit values, All is 0, Partial_Renamed is 1 and none is 2.
    ''' </summary>
    <Serializable()> Public Enum NC_ShipStatus
        All
        Partial_Renamed
        none
    End Enum
    <Serializable()> Public Enum BatchShipAllocation
        OrderNum
        ShipDate
        OrderDate
    End Enum
    ''' <summary>
    ''' Numbers are not in declaration order: Component = 11 falls between InventoryPart = 10 and
    ''' Service = 20, and Job = 25 is declared second. Range tests on these codes therefore do not
    ''' follow the listed order.
    ''' </summary>
    <Serializable()> Public Enum NC_ItemType
        NC_ItemType_InventoryPart = 10
        NC_ItemType_Job = 25
        NC_ItemType_Service = 20
        NC_ItemType_NonInventoryPart = 30
        NC_ItemType_OtherCharge = 40
        NC_ItemType_BOM = 45
        NC_ItemType_Discount = 50
        NC_ItemType_Payment = 60
        NC_ItemType_Group = 70
        NC_ItemType_SalesTaxGroup = 80
        NC_ItemType_SalesTaxItem = 85
        NC_ItemType_SubTotal = 90
        NC_ItemType_Component = 11
        NC_ItemType_NonStockLotted = 31
        NC_ItemType_NonStockSerialized = 32
        NC_ItemType_Rental = 35
    End Enum

    ''' <summary>
    ''' Three integer counts held side by side, one each for quantity, cost and price.
    ''' </summary>
    <Serializable()> Public Structure NC_DecimalFormat
        Dim ncQty As Integer
        Dim ncCost As Integer
        Dim ncPrice As Integer
    End Structure

    <Serializable()> Public Enum CostTypes
        CostEntered = 0
        DefaultVendor = 1
        SUMBOM = 2
    End Enum

    <Serializable()> Public Enum NC_POCost
        NC_PurchaseCost = 0
        NC_LastCost = 1
    End Enum
    <Serializable()> Public Enum NC_WOCost
        NC_AverageCostSum = 0
        NC_AverageCost = 1
        NC_WOPurchaseCost = 2
    End Enum
    <Serializable()> Public Enum NC_IncomeEntryType
        NC_IET_ItemSales = 0
        NC_IET_ItemCOGS = 1
        NC_IET_ItemAsset = 2
    End Enum
    <Serializable()> Public Enum NC_AddressType
        NC_AddType_All = 10
        NC_AddType_Customer = 20
        NC_AddType_Vendor = 30
        NC_AddType_Internal = 40
        NC_AddType_BillTo = 50
        NC_AddType_ShipTo = 60
    End Enum
    ''' <summary>
    ''' Reuses NC_AddressType numbers, so a table code equals its address type when compared as
    ''' integers. For example, NC_Table_Vendor and NC_AddType_Vendor are both 30.
    ''' </summary>
    <Serializable()> Public Enum NC_TableName
        NC_Table_Customer = NC_AddressType.NC_AddType_Customer
        NC_Table_Vendor = NC_AddressType.NC_AddType_Vendor
        NC_Table_Internal = NC_AddressType.NC_AddType_Internal
    End Enum
    <Serializable()> Public Enum NC_PaymentType
        NC_PaymentTypeCC = 1
        NC_PaymentTypeCash = 2
    End Enum
    <Serializable()> Public Structure RecordInfo
        Dim CreatedBy As String
        Dim ModifiedBy As String
        Dim CreatedDate As DateTime
        Dim ModifiedDate As DateTime
    End Structure
    ''' <summary>
    ''' NC_True is -1 because VB converts True to -1 as an integer (CInt(True) = -1). This keeps the
    ''' enum aligned with Boolean conversions.
    ''' </summary>
    <Serializable()> Public Enum NC_TrueFalse
        NC_True = -1
        NC_False = 0
    End Enum
    <Serializable()> Public Enum NC_Defaults
        NC_ForStock = 1
        NC_DftLocation = 10
    End Enum
    <Serializable()> Public Enum NC_FX
        NC_ConvertToUS = 0
        NC_ConvertToFX = 1
    End Enum
    <Serializable()> Public Enum NC_UOM
        NC_UOM_Yards = 1
        NC_UOM_Feet = 2
        NC_UOM_Inches = 3
        NC_UOM_Pieces = 4
        NC_UOM_Each = 5
    End Enum
    <Serializable()> Public Enum NC_OrderReorder
        NC_Reorder_Amount = 0
        NC_Required_Amount = 1
        NC_Defiency_Amount = 2
    End Enum
    <Serializable()> Public Enum NC_ValuationMethod
        NC_FIFO = 0
        NC_WeightedAvg = 1
        NC_LIFO = 2
    End Enum
    <Serializable()> Public Enum NC_FieldToAdjust
        NC_QuantityOnHand = 0
        NC_OnPO = 1
    End Enum
    ''' <summary>
    ''' record info type with status
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> Public Enum NC_ActiveStatus
        InActive
        Active
        Both
    End Enum
    <Serializable()> Public Enum NC_Direction
        NC_Increment = 0
        NC_Decrement = 1
    End Enum
    ''' <summary>
    ''' Holds a single member, AppDebug, whose value is -1.
    ''' </summary>
    <Serializable()> Public Enum NC_Errors
        AppDebug = -1
    End Enum
    <Serializable()> Public Enum NC_SOShipForm
        NC_SOShipForm_Always = 0
        NC_SOShipForm_Ask = 1
        NC_SOShipForm_Never = 2
    End Enum
    ''' <summary>
    ''' Sequential layout keeps the fields in declaration order when the structure is marshalled
    ''' across interop boundaries.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential), Serializable()> Public Structure AOError
        Dim Number As Integer
        Dim Description As String
        Dim Source As String
    End Structure
    <Serializable()> Public Enum NC_ReorderAmountType
        NC_ReorderAmount
        NC_RequiredAmount
        NC_DeficiencyAmount
        NC_DeficiencyPlusReorderAmount
    End Enum
    <Serializable()> Public Enum NC_ReorderAnalysisMultiShipDatePref
        NC_CreateOnePerShipDate = 0
        NC_CreateOneForAllShipDate = 1
        NC_CreateOneWithMultiShipDate = 2
    End Enum
    <Serializable()> Public Enum NC_ReorderType
        NC_ReorderPoint = 0
        NC_ReorderPointPlusRequired = 1
        NC_Required = 2
        NC_Deficiency = 3
    End Enum
    <Serializable()> Public Enum NC_ReconType
        NC_NoRecon = 0
        NC_ReconToAO = 1
        NC_ReconToQB = 2
    End Enum
    <Serializable()> Public Enum NC_ReportDataField
        Location = 265
    End Enum
    ''' <summary>
    ''' Values run 1 to 7. Member names keep their mixed casing, so any text produced by ToString
    ''' carries that exact casing.
    ''' </summary>
    <Serializable()> Public Enum CCTranType
        auth_capture = 1
        Auth_only = 2
        Capture_only = 3
        Void = 4
        credit = 5
        PRIOR_AUTH_CAPTURE = 6
        voice_auth = 7
    End Enum
    <Serializable()> Public Structure DependencyInfo
        Dim TranType As NC_TranType
        Dim DocNo As Integer
        Dim LineNo As Short
        Dim ShipDate As Date
        Dim ShiptoID As Integer
        Dim ItemID As Integer
        Dim IsClrd As Boolean
    End Structure

    <Serializable()> Public Structure TranHeaderData
        Dim TableName As String
        Dim DocField As String
        Dim TranTypeField As String
        Dim DateModifiedField As String
        Dim SalesRepIDField As String
        Dim LocationIDField As String
        Dim ProcessIDField As String
    End Structure

    <Serializable()> Public Structure CreditCheckResults
        Dim CreditLimit As Decimal
        Dim ARBalance As Decimal
        Dim OpenOrders As Decimal
        Dim SDNotInvoiced As Decimal
        Dim CreditAvailable As Decimal
        Dim LastModDate As Date
    End Structure
    ''' <summary>
    ''' Only the first two members have explicit values. The rest continue from 2, so
    ''' FailureBackOrder is 3, FailurePayment is 4 and FailureOther is 5.
    ''' </summary>
    <Serializable()> Public Enum BatchLineStatusCode
        Success = 1
        SuccessBackOrder = 2
        FailureBackOrder
        FailurePayment
        FailureOther
    End Enum
    <Serializable()> Public Enum TermType
        NC_TermTypeAR = 1
        NC_TermTypeCash = 2
        NC_TermTypePartialAR = 3
        NC_TermTypePartialCash = 4
    End Enum
#Region "Analysis"
#End Region
    ''' <summary>
    ''' Document transactions occupy 1 to 22 and Internal is 97. Record kinds start at 100 and then
    ''' run from 120 upward in steps of 10, ending at 470 for User.
    ''' </summary>
    <Serializable()> Public Enum NC_TranType
        NC_TranType_Adjustment = 1
        NC_TranType_Bill = 2
        NC_TranType_WO = 3
        NC_TranType_Shipping = 4
        NC_TranType_Transfer = 5
        NC_TranType_PO = 6
        NC_TranType_SalesOrder = 7
        NC_TranType_CreditMemo = 8
        NC_TranType_Disassembly = 9
        NC_TranType_CustReturn = 10
        NC_TranType_WOComponent = 11
        NC_TranType_RFP = 12
        NC_TranType_Quote = 13
        NC_TranType_LotEntry = 14
        NC_TranType_DisComponent = 15
        NC_TranType_WOInvoice = 16
        NC_TranType_RMA = 17
        NC_TranType_MRO = 18
        NC_TranType_MRS = 19
        NC_TranType_BatchShip = 20
        NC_TranType_ValAdj = 21
        NC_TranType_Count = 22
        NC_TranType_Internal = 97
        NC_TranType_Item = 100
        NC_TranType_Customer = 120
        NC_TranType_Vendor = 130
        NC_TranType_BOM = 140
        NC_TranType_Location = 150
        NC_TranType_UOM = 160
        NC_TranType_Currency = 170
        NC_TranType_ItemGroup = 180
        NC_TranType_Term = 190
        NC_TranType_PaymentMethod = 200
        NC_TranType_Kit = 210
        NC_TranType_Manufacturer = 220
        NC_TranType_ItemRelation = 230
        NC_TranType_Process = 240
        NC_TranType_ShipMethod = 250
        NC_TranType_FOB = 260
        NC_TranType_ItemDiscount = 270
        NC_TranType_PriceLevel = 280
        NC_TranType_VendorType = 290
        NC_TranType_CustomerType = 300
        NC_TranType_itemvendor = 310
        NC_TranType_SalesTaxCode = 320
        NC_TranType_ItemCustomer = 330
        NC_TranType_ItemShipTo = 340
        NC_TranType_Account = 350
        NC_TranType_ProfileList = 360
        NC_TranType_SalesRep = 370
        NC_TranType_Class = 380
        NC_TranType_ItemSalesTax = 390
        NC_TranType_ProductionCenter = 400
        NC_TranType_RFQItems = 410
        NC_TranType_CustomMessage = 420
        NC_TranType_Attributes = 430
        NC_TranType_Style = 440
        NC_TranType_Employee = 450
        NC_TranType_Consignment = 460
        NC_TranType_User = 470
    End Enum
    <Serializable()> Public Enum NC_MakeUseType
        NC_MakeUseType_FG = 1
        NC_MakeUseType_Component = 2
        NC_MakeUseType_Both = 3
    End Enum
    <Serializable()> Public Enum NC_UOMType
        NC_Unit = 0
        NC_Sale = 1
        NC_Use = 2
        NC_Purchase = 3
    End Enum
    <Serializable()> Public Enum NC_StyleType
        SingleItem = 1
        MultipleItem = 2
    End Enum
    <Serializable()> Public Enum EnableFeature
        Enable
        Disable
        Force
    End Enum
    ''' <summary>
    ''' Only none has an explicit value. View and FULL continue from 0, taking 1 and 2, so the
    ''' numbers rise with the level of access.
    ''' </summary>
    <Serializable()> Public Enum AccessLevel
        none = 0
        View
        FULL
    End Enum
    ''' <summary>
    ''' Values run 0 to 5 in declaration order.
    ''' </summary>
    <Serializable()> Public Enum TabStyles
        Net1 = 0
        Net2
        Office1
        Office2
        OneNote
        Whidbey
    End Enum
End Class

''' <summary>
''' A property bag describing one column. The only rule the class enforces itself is that Hidden can
''' be read or set meaningfully only while CanShow is True.
''' </summary>
<Serializable(), ProgId("NCField_NET.NCField")> Public Class NCField
    Private Const MODNAME As String = "NCField"
    ' all the properties for an NCField
    Private m_strName As String
    Private m_Type As NCDataTypes.NCFieldType
    Private m_iCol As Short
    Private m_iLen As Short
    ' all the properties for a report field
    Private m_strCaption As String
    Private m_strFieldName As String
    Private m_bHidden As Boolean
    ''' <summary>
    ''' Gates Hidden. It must be set before Hidden, or the Hidden setter raises an error.
    ''' </summary>
    Private m_bCanShow As Boolean
    Private m_iColLen As Short
    Private m_IsID As Boolean
    Private m_IsFilter As Boolean
    Private m_IsDefaultFilter As Boolean
    Private m_ValueSQL As String
    Private m_IsLocation As Boolean
    Private m_IsSalesRep As Boolean
    Public Property IsSalesRep() As Boolean
        Get
            Return m_IsSalesRep
        End Get
        Set(ByVal value As Boolean)
            m_IsSalesRep = value
        End Set
    End Property
    Public Property IsLocation() As Boolean
        Get
            Return m_IsLocation
        End Get
        Set(ByVal value As Boolean)
            m_IsLocation = value
        End Set
    End Property
    Public Property ValueSQL() As String
        Get
            Return m_ValueSQL
        End Get
        Set(ByVal value As String)
            m_ValueSQL = value
        End Set
    End Property
    ' NCField.Name 
    '
    ' Get_Let Name
    Public Property Name() As String
        Get
            Name = m_strName
        End Get
        Set(Value As String)
            m_strName = Value
        End Set
    End Property

    ' NCField.DataType 
    '
    ' Get_Let DataType
    Public Property DataType() As NCDataTypes.NCFieldType
        Get
            DataType = m_Type
        End Get
        Set(Value As NCDataTypes.NCFieldType)
            m_Type = Value
        End Set
    End Property

    ' NCField.Col 
    '
    ' Get_Let Col
    Public Property col() As Short
        Get
            col = m_iCol
        End Get
        Set(Value As Short)
            m_iCol = Value
        End Set
    End Property

    ' NCField.FieldLength 
    '
    ' Get_Let FieldLength
    Public Property FieldLength() As Short
        Get
            FieldLength = m_iLen
        End Get
        Set(Value As Short)
            m_iLen = Value
        End Set
    End Property

    ' NCField.Caption 
    '
    ' Get_Let Caption
    Public Property Caption() As String
        Get
            Caption = m_strCaption
        End Get
        Set(Value As String)
            m_strCaption = Value
        End Set
    End Property

    ' NCField.FieldName 
    '
    ' Get_Let FieldName
    Public Property FieldName() As String
        Get
            FieldName = m_strFieldName
        End Get
        Set(Value As String)
            m_strFieldName = Value
        End Set
    End Property

    ' NCField.Hidden 
    '
    ' Get_Let Hidden
    Public Property Hidden() As Boolean
        Get
            ' When the field cannot be shown, the getter reports False whatever was stored.
            ' Callers must therefore check CanShow, not Hidden alone, to know whether the column
            ' appears.
            If m_bCanShow Then
                Hidden = m_bHidden
            Else
                Hidden = False
            End If
        End Get
        Set(Value As Boolean)
            ' Setting Hidden on a field whose CanShow is False raises error 543 instead of storing
            ' the value. NCFields.Add avoids this by setting CanShow first and assigning Hidden
            ' only when CanShow is True.
            If m_bCanShow Then
                m_bHidden = Value
            Else
                RaiseError(543, "NCField:Hidden_Let", "")
            End If
        End Set
    End Property

    ' NCField.CanShow
    '
    ' Get_Let CanShow
    Public Property CanShow() As Boolean
        Get
            CanShow = m_bCanShow
        End Get
        Set(Value As Boolean)
            m_bCanShow = Value
        End Set
    End Property

    ' NCField.IsDataField 
    '
    ' Get_ IsDataField
    Public ReadOnly Property IsDataField() As Boolean
        Get
            ' VB string comparison treats Nothing as equal to "", so an unset FieldName and an
            ' empty one both make this False.
            IsDataField = m_strFieldName <> ""
        End Get
    End Property

    ' NCField.IsFilter
    '
    ' Get_Let IsFilter
    Public Property IsFilter() As Boolean
        Get
            IsFilter = m_IsFilter
        End Get
        Set(Value As Boolean)
            m_IsFilter = Value
        End Set
    End Property

    ' NCField.IsID 
    '
    ' Get_Let IsID
    Public Property IsID() As Boolean
        Get
            IsID = m_IsID
        End Get
        Set(Value As Boolean)
            m_IsID = Value
        End Set
    End Property

    ' NCField.IsDefaultFilter 
    '
    ' Get_Let IsDefaultFilter
    Public Property IsDefaultFilter() As Boolean
        Get
            IsDefaultFilter = m_IsDefaultFilter
        End Get
        Set(Value As Boolean)
            m_IsDefaultFilter = Value
        End Set
    End Property

    ' NCField.ColLen 
    '
    ' Get_Let ColLen
    Public Property ColLen() As Short
        Get
            ColLen = m_iColLen
        End Get
        Set(Value As Short)
            m_iColLen = Value
        End Set
    End Property
End Class

''' <summary>
''' An ordered collection of NCField objects keyed by Name, tied to one session through the ticket
''' given at construction.
''' </summary>
<Serializable(), ProgId("NCFields_NET.NCFields")> Public Class NCFields
    ''' <summary>
    ''' The session ticket, set only by the constructor that takes a ticket. Add uses it to look up
    ''' the current user.
    ''' </summary>
    Private TicketField As String
    ' private member
    Private m_Col As Collection
    Private m_IsLoaded As Boolean

    ' NCFields.Items 
    '
    ' Get_Let Items
    Friend Property Items() As Collection
        Get
            Items = m_Col
        End Get
        Set(Value As Collection)
            m_Col = Value
        End Set
    End Property

    ' NCFields.IsLoaded 
    '
    ' Get_Let IsLoaded
    Friend Property IsLoaded() As Boolean
        Get
            IsLoaded = m_IsLoaded
        End Get
        Set(Value As Boolean)
            m_IsLoaded = Value
        End Set
    End Property

    ' NCFields.Item 
    '
    ' Get item
    Default Public ReadOnly Property Item(Name As String) As NCField
        Get
            ' Looks the field up by key. A name that is not present raises an error rather than
            ' returning Nothing; use Exists to test first.
            Item = m_Col(Name)
        End Get
    End Property

    ' NCFields.Count 
    '
    ' Get Count
    Public ReadOnly Property Count() As Integer
        Get
            Count = m_Col.Count
        End Get
    End Property

    ' NCFields.IDField 
    '
    ' Get IDField
    Public ReadOnly Property IDField() As String
        Get
            ' Walks the fields in insertion order and returns the Name of the first one flagged
            ' IsID. If no field is flagged, the result stays Nothing.
            Dim fld As NCField
            For Each fld In m_Col
                If fld.IsID Then
                    IDField = fld.Name
                    Exit Property
                End If
            Next
        End Get
    End Property

    ' NCFields.DefaultFilter 
    '
    ' Get DefaultFilter
    Public ReadOnly Property DefaultFilter() As NCField
        Get
            ' Returns the first field flagged IsDefaultFilter in insertion order, or Nothing if
            ' there is none. Any later flagged fields are ignored.
            Dim fld As NCField
            For Each fld In m_Col
                If fld.IsDefaultFilter Then
                    DefaultFilter = fld
                    Exit Property
                End If
            Next
        End Get
    End Property

    ' NCFields.LocationField 
    '
    ' Get LocationField
    Public ReadOnly Property LocationField() As NCField
        Get
            ' Same first-match scan as DefaultFilter, using the IsLocation flag. Returns Nothing
            ' when no field carries it.
            Dim fld As NCField
            For Each fld In m_Col
                If fld.IsLocation Then
                    LocationField = fld
                    Exit Property
                End If
            Next
        End Get
    End Property

    ' NCFields.SalesRepField 
    '
    ' Get SalesRepField
    Public ReadOnly Property SalesRepField() As NCField
        Get
            ' Same first-match scan, using the IsSalesRep flag.
            Dim fld As NCField
            For Each fld In m_Col
                If fld.IsSalesRep Then
                    SalesRepField = fld
                    Exit Property
                End If
            Next
        End Get
    End Property

    ''Adds the NCField object to the collection and returns the new NCField object
    Public Function Add(Name As String, _
    Optional DataType As NCDataTypes.NCFieldType = 0, _
    Optional Col As Short = 0, _
    Optional FieldLength As Short = 0, _
    Optional Caption As String = "", _
    Optional FieldName As String = "", _
    Optional Hidden As Boolean = False, _
    Optional ColLen As Short = 0, _
    Optional IsID As Boolean = False, _
    Optional IsFilter As Boolean = False, _
    Optional IsDefaultFilter As Boolean = False, _
    Optional CanShow As Boolean = True, _
    Optional ValueSQL As String = "", _
    Optional IsLocation As Boolean = False, _
    Optional IsSalesRep As Boolean = False) As NCField
        ' Builds and stores a field in one call. Because the optional arguments default to 0, ""
        ' and False, a bare Add(Name) creates a visible, non-ID, non-filter field with DataType 0,
        ' which is not a member of NCFieldType.
        Dim newField As NCField
        Dim CostPriceFields As Boolean
        Dim usr As User
        ' Reads the user object from the session stored under TicketField. This is the dependency
        ' that requires the ticket constructor.
        usr = App.Sessions(TicketField).objUser
        newField = New NCField
        With newField
            .Name = Name
            .DataType = DataType
            .col = Col
            .FieldLength = FieldLength
            .Caption = Caption
            .FieldName = FieldName
            ' True only for ncCost (4) or ncPrice (8). For example, DataType = 9 (ncAmount) gives
            ' False, so amount columns are never restricted by the user setting.
            CostPriceFields = DataType = NCDataTypes.NCFieldType.ncCost Or DataType = NCDataTypes.NCFieldType.ncPrice
            ' A cost or price field is forced to CanShow = False when the user's ViewCostPrices
            ' value converts to False, ignoring the caller's CanShow argument. For example,
            ' DataType ncPrice with CanShow True and ViewCostPrices False ends with CanShow False.
            If CostPriceFields And Not CBool(Nlz(usr("ViewCostPrices"), False)) Then
                .CanShow = False
            Else
                .CanShow = CanShow
            End If
            ' Assigns Hidden only when the field is showable, because the Hidden setter raises
            ' error 543 otherwise. A suppressed field keeps m_bHidden at False.
            If .CanShow Then .Hidden = Hidden
            .ColLen = ColLen
            .IsID = IsID
            .IsFilter = IsFilter
            .IsDefaultFilter = IsDefaultFilter
            .ValueSQL = ValueSQL
            .IsLocation = IsLocation
            .IsSalesRep = IsSalesRep
        End With
        ' Stores the field under its Name. A name already present, compared without regard to
        ' case, raises an error and the field is not added.
        m_Col.Add(newField, Name)
        Add = newField
        ' Clears only the local variable; the caller still receives the same NCField through Add.
        newField = Nothing
    End Function

    ' Remove
    '
    ' Removes an NCField from the collection. 
    Public Sub Remove(ByRef Name As String)
        ' Removes by key. A name not present raises an error.
        m_Col.Remove(Name)
    End Sub

    ''' <summary>
    ''' Creates the empty collection. Both constructors call this before anything else touches
    ''' m_Col.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        m_Col = New Collection
    End Sub

    ''' <summary>
    ''' Visible only inside the assembly. It skips the ticket check and leaves TicketField unset.
    ''' </summary>
    Friend Sub New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Checks that App.Sessions contains the ticket and throws "Session expired." if it does not.
    ''' The collection has already been created by then, but the ticket is stored only after the
    ''' check passes.
    ''' </summary>
    Public Sub New(ByVal Ticket As String)
        Class_Initialize_Renamed()

        With App.Sessions
            If Not .Contains(Ticket) Then
                Throw New Exception("Session expired.")
            End If
        End With
        TicketField = Ticket
    End Sub
    Private Sub Class_Terminate_Renamed()
        m_Col = Nothing
    End Sub

    ' NCFields.Exists 
    '
    ' returns boolean whether the named field exists
    Public Function Exists(ByRef Name As Object) As Boolean
        ' Relies on the error handler: a missing key raises an error inside the lookup, control
        ' jumps to ErrH, and the function returns its default of False. A found item has a
        ' non-empty TypeName such as "NCField", so the result is True.
        Dim fld As Object
        On Error GoTo ErrH
        fld = m_Col(Name)
        Exists = (TypeName(m_Col(Name)) <> "")
        Exit Function
ErrH:
    End Function

End Class
