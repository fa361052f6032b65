' BOMProcess holds one process step of a bill of materials: its IDs, name, description, location,
' time and unit, plus its own BOMComponents collection. The component collection is created and
' parented to this object at construction, so it is never Nothing here. Cost properties walk that
' collection and sum each component's TotalCost. HasChanged merges this object's flag with the
' components' flag, and setting it pushes the value down to every component.
Imports System.Runtime.InteropServices

<Serializable(), ProgIdAttribute("BOMProcess_NET.BOMProcess")> Public Class BOMProcess

  Private Const MODNAME As String = "BOMProcess"
  Private mProcess As Integer
  Private m_BOMProcessID As Integer
  Private m_BOMDescription As String
  Private mProcessName As String
  Private m_BomComp As BOMComponents
  Private m_HasChanged As Boolean
  Private mMins As Single
  Private mLocID As Integer
  Private m_UOM As Integer
  Private m_Parent As BOMProcesses

  Public Property ProcessID() As Integer
    Get
      Return mProcess
    End Get
    Set(ByVal Value As Integer)
      mProcess = Value
    End Set
  End Property
  Public Property ProcessName() As String
    Get
      Return mProcessName
    End Get
    Set(ByVal Value As String)
      mProcessName = Value
    End Set
  End Property
  Public Property Description() As String
    Get
      Return m_BOMDescription
    End Get
    Set(ByVal Value As String)
      m_BOMDescription = Value
    End Set
  End Property
  Public Property LocationID() As Integer
    Get
      Return mLocID
    End Get
    Set(ByVal Value As Integer)
      mLocID = Value
    End Set
  End Property
  Public Property TimeToComplete() As Single
    Get
      Return mMins
    End Get
    Set(ByVal Value As Single)
      ' Unlike the plain setters above, this one and UOM pass through ChangeVal along with
      ' m_HasChanged.
      mMins = ChangeVal(True, mMins, Value, m_HasChanged)
    End Set
  End Property
  Public Property UOM() As Integer
    Get
      Return m_UOM
    End Get
    Set(ByVal Value As Integer)
      m_UOM = ChangeVal(True, m_UOM, Value, m_HasChanged)
    End Set
  End Property
  ''' <summary>
  ''' The result accumulates in the property name, which starts at 0, so an empty collection gives
  ''' 0. One-time components are skipped, and HasQty splits the rest between this and NonPartsCost,
  ''' so the two add up to TotalCost. For example, components costing 10 (with qty), 4 (no qty) and
  ''' 3 (one-time) give 10, 4 and 14.
  ''' </summary>
  Public ReadOnly Property PartsCost() As Double
    Get
      Dim lComponent As BOMComponent
      For Each lComponent In Components
        If (lComponent.HasQty() = True) And (lComponent.IsOneTime = False) Then
          PartsCost = PartsCost + lComponent.TotalCost
        End If
      Next
    End Get
  End Property

  Public ReadOnly Property NonPartsCost() As Double
    Get
      Dim lComponent As BOMComponent
      For Each lComponent In Components
        If (lComponent.HasQty() = False) And (lComponent.IsOneTime = False) Then
          NonPartsCost = NonPartsCost + lComponent.TotalCost
        End If
      Next
    End Get
  End Property

  Public ReadOnly Property TotalCost() As Double
    Get
      Dim lComponent As BOMComponent
      For Each lComponent In Components
        If lComponent.IsOneTime = False Then
          TotalCost = TotalCost + lComponent.TotalCost
        End If
      Next
    End Get
  End Property

  Friend Property BOMProcessID() As Integer
    Get
      Return m_BOMProcessID
    End Get
    Set(ByVal Value As Integer)
      m_BOMProcessID = Value
    End Set
  End Property
  ''' <summary>
  ''' Returns True if either this process or any of its components is flagged.
  ''' </summary>
  Public Property HasChanged() As Boolean
    Get
      'Set/Get the property of the collection object
      '    This property always returns False once
      '    it has been saved to the data source
      Return m_HasChanged Or Components.HasChanged
    End Get
    Set(ByVal Value As Boolean)
      m_HasChanged = Value
      Components.HasChanged = Value
    End Set
  End Property
  Public ReadOnly Property Components() As BOMComponents
    Get
      Return m_BomComp
    End Get
  End Property

  Friend Property Parent() As BOMProcesses
    Get
      Return m_Parent
    End Get
    Set(ByVal Value As BOMProcesses)
      m_Parent = Value
    End Set
  End Property

  Public Sub AddComponents(ByRef value As BOMComponents)
    For Each comp As BOMComponent In value
      ' The parenthesised arguments pass copies to Load's ByRef parameters, so the source
      ' components are left untouched. ConvRate is fixed at 1.0. Load keys on CompItemID, so a
      ' duplicate raises error 530.
      Me.Components.Load((comp.ComponentID), (comp.CompItemID), (comp.CompName), (comp.QuantityPer), (comp.Description), (comp.UOM), _
                         (comp.IsCosted), 1.0, (comp.CostPer), (comp.ItemType))
    Next comp
  End Sub

  Private Sub Class_Initialize_Renamed()
    m_BomComp = New BOMComponents
    m_BomComp.Parent = Me
    ' Writing the field directly sets the default of 1 without going through ChangeVal.
    mMins = 1
  End Sub
  Friend Sub New()
    MyBase.New()
    Class_Initialize_Renamed()
  End Sub
End Class
