Imports PriteNex.NCDataTypes
Imports System.Runtime.InteropServices

''' <summary>
''' Components of one process, keyed by CompItemID as a string, so an item can appear only once per
''' process.
''' </summary>
<Serializable(), ProgIdAttribute("BOMComponents_NET.BOMComponents")> Public Class BOMComponents
  Implements System.Collections.IEnumerable

  Private Const MODNAME As String = "BOMComponents"
  Private m_BOMComponents As Collection
  Private m_HasChanged As Boolean
  Private m_DeletedItems As Collection
  Private m_Parent As BOMProcess

  Friend Property Parent() As BOMProcess
    Get
      Return m_Parent
    End Get
    Set(ByVal Value As BOMProcess)
      m_Parent = Value
    End Set
  End Property

  Friend ReadOnly Property DeletedItems() As Collection
    Get
      Return m_DeletedItems
    End Get
  End Property

  'Returns the BOMComponent object identified by the object name value
  Default Public ReadOnly Property Item(ByVal Index As Object) As BOMComponent
    Get
      ' The index is always turned into a string key, so an Integer here is a CompItemID and not a
      ' position. Item2 gives position access.
      Return m_BOMComponents.Item(CStr(Index))
    End Get
  End Property

  'Returns the BOMComponent object identified by the collection index
  Public ReadOnly Property Item2(ByVal Index As Integer) As BOMComponent
    Get
      ' 1-based position in insertion order.
      Return m_BOMComponents.Item(Index)
    End Get
  End Property

  '  Returns the number of items in this collection
  Public ReadOnly Property Count() As Short
    Get
      Return CShort(m_BOMComponents.Count)
    End Get
  End Property

  'Must be true to save all the items
  '  in the collection.
  'Whenever an item is changed the HasChanged
  '  property of this collection should be
  '  set to True.
  Public Property HasChanged() As Boolean
    Get
      ' Returns False when neither the flag nor any component is set.
      If m_HasChanged Then
        HasChanged = True
      Else
        Dim lComp As BOMComponent
        For Each lComp In Me
          If lComp.HasChanged Then
            HasChanged = True
            Exit Property
          End If
        Next lComp
      End If
    End Get
    Set(ByVal Value As Boolean)
      m_HasChanged = Value
      Dim lcount As Integer
      Dim lComp As BOMComponent
      For lcount = 1 To m_BOMComponents.Count
        lComp = m_BOMComponents.Item(lcount)
        lComp.HasChanged = Value
      Next lcount
    End Set
  End Property

  'This property re-shuffles the collection and
  '    returns the item associated with the row
  '    passed in.  This property is used when
  '    the collection is assigned to a grid.
  Public ReadOnly Property Row(ByVal ID As Integer) As Integer
    Get
      Dim lCount As Integer
      For lCount = 1 To m_BOMComponents.Count
        ' Returns the 1-based position of the first component with this CompItemID, or 0 when none
        ' matches.
        If (CType(m_BOMComponents.Item(lCount), BOMComponent)).CompItemID = ID Then
          Row = lCount
          Exit Property
        End If
      Next lCount
    End Get
  End Property

  Friend Sub ResetDeleted()
    'must become a new collection when items are saved
    '  because had to use keys and once a key is assigned
    '  they cannot be reset.
    m_DeletedItems = Nothing
    m_DeletedItems = New Collection
  End Sub

  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    GetEnumerator = m_BOMComponents.GetEnumerator
  End Function

  Public Function Delete(ByRef Index As Object) As Boolean
    ' A ComponentID of 0 means the component was never saved. It is only removed and not queued
    ' for deletion.
    If Me.Item(Index).ComponentID <> 0 Then
      m_DeletedItems.Add(Item(CStr(Index)))
      m_HasChanged = True
    End If
    m_BOMComponents.Remove(CStr(Index))
    Return True
  End Function

  Private Sub Class_Initialize_Renamed()
    m_BOMComponents = New Collection
    m_DeletedItems = New Collection
  End Sub
  Friend Sub New()
    MyBase.New()
    Class_Initialize_Renamed()
  End Sub

  Public Function Exists(ByRef ID As Integer) As Boolean
    Return m_BOMComponents.Contains(CStr(ID))
  End Function

  Friend Function Load(ByRef ID As Integer, ByRef CompItemID As Integer, ByRef CompName As String, ByRef QtyPerSave As Double,
                       ByRef Descrip As String, ByRef UOM As Integer, ByRef IsCosted As Short, ByRef ConvRate As Double,
                       ByRef CostSave As Double, ByRef ItemTypeID As NC_ItemType, Optional ByRef objToAdd As BOMComponent = Nothing,
                       Optional ByRef Before As Integer = 0, Optional ByVal IsOneTime As Boolean = False,
                       Optional ByVal ProducedConvRate As Double = 1, Optional ByVal ProducedUOM As Long = Nothing) As BOMComponent
    Dim lBOMComponent As BOMComponent

    lBOMComponent = New BOMComponent
    ' When objToAdd is given, that object is filled in and added, and the new one is discarded.
    If Not objToAdd Is Nothing Then
      lBOMComponent = objToAdd
    End If
    With lBOMComponent
      .ComponentID = ID
      .CompItemID = CompItemID
      .CompName = CompName
      .Parent = Me
      .Description = Descrip
      ' CloneHelper overwrites this afterwards with the source's ReadonlyDescription.
      .ReadonlyDescription = .Description
      ' Cost and quantity arrive in saved units and are converted to display units using ConvRate
      ' and ProducedConvRate.
      .CostPer = GetDisplayAmount(ConvRate, CostSave, , ProducedConvRate)
      .ConvRate = ConvRate
      .IsCosted = IsCosted
      .ItemType = CInt(ItemTypeID)
      .UOM = UOM
      .QuantityPer = GetDisplayQty(ConvRate, QtyPerSave, ProducedConvRate)
      .ProducedUOM = ProducedUOM
      .ProducedConvRate = ProducedConvRate
      .IsOneTime = IsOneTime
    End With

    On Error Resume Next
    ' A Before value outside 1..Count, including the default 0, appends at the end. Otherwise the
    ' component is inserted before that position.
    If Before < 1 Or Before > m_BOMComponents.Count Then
      m_BOMComponents.Add(lBOMComponent, CStr(CompItemID))
    Else
      m_BOMComponents.Add(lBOMComponent, CStr(CompItemID), Before)
    End If
    ' A duplicate CompItemID makes Add fail and is reported as error 530. By then the component
    ' has already been filled in with Parent set to this collection.
    If Err.Number Then
      'An error occured
      On Error GoTo 0
      Call RaiseError(530, "BOMComponents:Add")
    Else
      On Error GoTo 0
    End If
    Load = lBOMComponent

    lBOMComponent = Nothing

  End Function

  Friend Sub CloneHelper(ByRef comp As BOMComponent)
    'so can put back the readonly description correctly
    With Me.Load(comp.ComponentID, comp.CompItemID, comp.CompName, GetSaveQty(comp.ConvRate, comp.QuantityPer, comp.ProducedConvRate), comp.Description,
               comp.UOM, comp.IsCosted, comp.ConvRate, GetSaveAmount(comp.ConvRate, comp.CostPer, , comp.ProducedConvRate), comp.ItemType, , ,
               comp.IsOneTime, comp.ProducedConvRate, comp.ProducedUOM)
      .ReadonlyDescription = comp.ReadonlyDescription
    End With
  End Sub
End Class
