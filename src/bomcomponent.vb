Imports System.EventArgs
Imports PriteNex.NCDataTypes
Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' One component line of a process. QuantityPer and CostPer hold display units. Load converts them
''' from saved units.
''' </summary>
<Serializable(), ProgIdAttribute("BOMComponent_NET.BOMComponent")> Public Class BOMComponent

  Private Const MODNAME As String = "BOMComponent"

  ''' <summary>
  ''' m_ComponentID and m_CompItemID are plain integers with no validation, and both stay 0 until a
  ''' caller sets them.
  ''' </summary>
  Private m_ComponentID As Integer
  Private m_CompItemID As Integer
  ''' <summary>
  ''' This object is created with the instance so that ItemType and HasQty can use it from the
  ''' start. After Class_Terminate_Renamed sets it to Nothing, both would throw
  ''' NullReferenceException.
  ''' </summary>
  Private m_ComponentTypeID As New ItemType
  Private m_Description As String
  Private m_QuantityPer As Double
  Private m_CostPer As Double
  ''' <summary>
  ''' This is a Short rather than a Boolean, so IsCosted accepts and returns any Short value, not
  ''' just 0 and 1.
  ''' </summary>
  Private m_IsCosted As Short
  Private m_UOM As Integer
  Private m_CompName As String
  Private m_HasChanged As Boolean
  Private m_ConvRate As Double
  Private m_DefaultBin As Integer
  Private m_IsSerialized As Boolean
  ''' <summary>
  ''' The class is marked Serializable, so this back reference is serialized along with the other
  ''' fields. Friend access keeps it from code outside the assembly.
  ''' </summary>
  Private m_Parent As BOMComponents
  Private mIsOneTime As Boolean
  Private m_ReadonlyDescription As String
  ''' <summary>
  ''' This is the scaling factor for CalcQty, and 1 means QuantityPer is used as is. No code here
  ''' assigns it, so it is 0 until a caller sets ProducedConvRate.
  ''' </summary>
  Private m_ProdConvRate As Double
  Private m_ProdUOM As Long

  Public Property CompName() As String
    Get
      Return m_CompName
    End Get
    Set(ByVal Value As String)
      m_CompName = Value
    End Set
  End Property

  ''' <summary>
  ''' Not change tracked. Load fills it from Description.
  ''' </summary>
  Public Property ReadonlyDescription() As String
    Get
      Return m_ReadonlyDescription
    End Get
    Set(ByVal value As String)
      m_ReadonlyDescription = value
    End Set
  End Property

  Public Property Description() As String
    Get
      Return m_Description
    End Get
    Set(ByVal Value As String)
      ' Description, QuantityPer, IsOneTime and IsCosted pass m_HasChanged to ChangeVal. The other
      ' setters in this class leave it untouched.
      m_Description = ChangeVal(True, m_Description, Value, m_HasChanged)
    End Set
  End Property

  Public Property QuantityPer() As Double
    Get
      Return m_QuantityPer
    End Get
    Set(ByVal Value As Double)
      m_QuantityPer = ChangeVal(True, m_QuantityPer, Value, m_HasChanged)
    End Set
  End Property

  Public ReadOnly Property CalcQty() As Double
    Get
      ' When ProducedConvRate is not 1, QuantityPer is scaled by ProducedConvRate / 100. For
      ' example, 50 * 0.01 * 4 = 2. A component made with New and never given ProducedConvRate has
      ' 0 here, so CalcQty and TotalCost come out 0.
      CalcQty = QuantityPer
      ' The exact comparison with 1 matters because the formula would otherwise shrink the
      ' quantity at rate 1. For example, 50 would become 50 * 0.01 * 1 = 0.5 instead of 50.
      If ProducedConvRate <> 1 Then
        CalcQty = CalcQty * 0.01 * ProducedConvRate
      End If
    End Get
  End Property

  Public Property UOM() As Integer
    Get
      Return m_UOM
    End Get
    Set(ByVal Value As Integer)
      m_UOM = Value
    End Set
  End Property

  Public Property CostPer() As Double
    Get
      Return m_CostPer
    End Get
    Set(ByVal Value As Double)
      m_CostPer = Value
    End Set
  End Property

  Public ReadOnly Property TotalCost() As Double
    Get
      ' CalcQty returns QuantityPer when ProducedConvRate is 1, so both branches give the same
      ' product. For example, CostPer 3 and QuantityPer 5 at rate 1 give 15. IIf evaluates both
      ' arguments, so the product is computed even for one-time components, and its Object result
      ' needs CDbl.
      If ProducedConvRate <> 1 Then
        ' One-time components cost 0. Otherwise cost is CostPer times the scaled quantity, for
        ' example 3 * 2 = 6.
        Return CDbl(IIf(IsOneTime = False, Me.CostPer * Me.CalcQty, 0))
      Else
        Return CDbl(IIf(IsOneTime = False, Me.CostPer * Me.QuantityPer, 0))
      End If
    End Get
  End Property

  Public Property IsOneTime() As Boolean
    Get
      Return mIsOneTime
    End Get
    Set(ByVal value As Boolean)
      mIsOneTime = ChangeVal(True, mIsOneTime, value, m_HasChanged)
    End Set
  End Property

  Public Property IsCosted() As Short
    Get
      Return m_IsCosted
    End Get
    Set(ByVal Value As Short)
      m_IsCosted = ChangeVal(True, m_IsCosted, Value, m_HasChanged)
    End Set
  End Property

  Public Property DefaultBin() As Integer
    Get
      Return m_DefaultBin
    End Get
    Set(ByVal Value As Integer)
      m_DefaultBin = Value
    End Set
  End Property

  Public Property IsSerialized() As Boolean
    Get
      Return m_IsSerialized
    End Get
    Set(ByVal Value As Boolean)
      m_IsSerialized = Value
    End Set
  End Property

  ''' <summary>
  ''' CType converts the Long to NC_ItemType without a range check. An undefined number is stored as
  ''' is and comes back unchanged through CLng.
  ''' </summary>
  Public Property ItemType() As Long
    Get
      Return CLng(m_ComponentTypeID.ID)
    End Get
    Set(ByVal Value As Long)
      m_ComponentTypeID.ID = CType(Value, NC_ItemType)
    End Set
  End Property

  Public Property ComponentID() As Integer
    Get
      Return m_ComponentID
    End Get
    Set(ByVal Value As Integer)
      m_ComponentID = Value
    End Set
  End Property

  Public Property CompItemID() As Integer
    Get
      Return m_CompItemID
    End Get
    Set(ByVal Value As Integer)
      m_CompItemID = Value
    End Set
  End Property

  ''' <summary>
  ''' The flag is written directly, so callers can clear or force it regardless of what the tracked
  ''' setters did.
  ''' </summary>
  Public Property HasChanged() As Boolean
    Get
      Return m_HasChanged
    End Get
    Set(ByVal Value As Boolean)
      m_HasChanged = Value
    End Set
  End Property

  Friend Property Parent() As BOMComponents
    Get
      Return m_Parent
    End Get
    Set(ByVal Value As BOMComponents)
      m_Parent = Value
    End Set
  End Property

  ''' <summary>
  ''' ConvRate is only stored here. CalcQty and TotalCost use ProducedConvRate instead.
  ''' </summary>
  Public Property ConvRate() As Double
    Get
      Return m_ConvRate
    End Get
    Set(ByVal Value As Double)
      m_ConvRate = Value
    End Set
  End Property

  Public ReadOnly Property HasQty() As Boolean
    Get
      ' BOMProcess uses this to split costs into PartsCost and NonPartsCost.
      Return m_ComponentTypeID.HasQty()
    End Get
  End Property

  ''' <summary>
  ''' This is held as a Long while UOM is an Integer, and neither enters CalcQty or TotalCost.
  ''' </summary>
  Public Property ProducedUOM() As Long
    Get
      Return m_ProdUOM
    End Get
    Set(ByVal Value As Long)
      m_ProdUOM = Value
    End Set
  End Property

  Public Property ProducedConvRate() As Double
    Get
      Return m_ProdConvRate
    End Get
    Set(ByVal Value As Double)
      m_ProdConvRate = Value
    End Set
  End Property

  ''' <summary>
  ''' Friend limits construction to the assembly. Nothing beyond m_ComponentTypeID is initialised,
  ''' so numbers start at 0, Booleans at False and strings and Parent at Nothing.
  ''' </summary>
  Friend Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' Only the item type holder is released here. The other fields keep their values.
  ''' </summary>
  Private Sub Class_Terminate_Renamed()
    m_ComponentTypeID = Nothing
  End Sub

End Class
