Imports System.Runtime.InteropServices

''' <summary>
''' Processes keyed by ProcessID as a string, so only one process per ProcessID.
''' </summary>
<Serializable(), ProgIdAttribute("BOMProcesses_NET.BOMProcesses")> Public Class BOMProcesses
  Implements System.Collections.IEnumerable

  Private Const MODNAME As String = "BOMProcesses"
  Private m_BOMProcesses As Collection
  Private m_HasChanged As Boolean
  Private m_DeletedItems As Collection

  Friend Parent As BillOfMaterials

  ''' <summary>
  ''' Unlike the other collections, the deleted list can also be replaced from outside.
  ''' </summary>
  Friend Property DeletedItems() As Collection
    Get
      Return m_DeletedItems
    End Get
    Set(ByVal Value As Collection)
      m_DeletedItems = Value
    End Set
  End Property

  'Returns the BOMProcess object identified by the object name value
  Default Public ReadOnly Property Item(ByVal Index As Object) As BOMProcess
    Get
      ' The index is passed through unchanged. An Integer reads by 1-based position, and a String
      ' reads by ProcessID key.
      Return m_BOMProcesses.Item(Index)
    End Get
  End Property

  '  Returns the number of items in this collection
  Public ReadOnly Property Count() As Short
    Get
      Return CShort(m_BOMProcesses.Count)
    End Get
  End Property

  'Must be true to save all the items
  '  in the collection.
  'Whenever an item is changed the HasChanged
  '  property of this collection should be
  '  set to True.
  Public Property HasChanged() As Boolean
    Get
      If m_HasChanged Then
        HasChanged = True
      Else
        Dim lIndex As BOMProcess
        For Each lIndex In Me
          If lIndex.HasChanged Then
            HasChanged = True
            Exit Property
          End If
        Next lIndex
      End If
    End Get
    Set(ByVal Value As Boolean)
      m_HasChanged = Value
      Dim lcount As Integer
      Dim lproc As BOMProcess
      For lcount = 1 To m_BOMProcesses.Count
        lproc = m_BOMProcesses.Item(lcount)
        lproc.HasChanged = Value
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
      For lCount = 1 To Me.Count
        ' Returns the 1-based position of the first process with this ProcessID, or 0 when none
        ' matches.
        If (CType(m_BOMProcesses.Item(lCount), BOMProcess)).ProcessID = ID Then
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

  'To enable the use of For Each...Next syntax.
  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    GetEnumerator = m_BOMProcesses.GetEnumerator
  End Function

  Public Function Delete(ByRef Index As Object) As Boolean
    ' A BOMProcessID of 0 means the process was never saved, so nothing is queued for deletion.
    If Me.Item(CStr(Index)).BOMProcessID <> 0 Then
      m_DeletedItems.Add(Me.Item(CStr(Index)))
      m_HasChanged = True
    End If
    m_BOMProcesses.Remove(CStr(Index))
    Return True
  End Function

  Private Sub Class_Initialize_Renamed()
    m_BOMProcesses = New Collection
    m_DeletedItems = New Collection
  End Sub
  Friend Sub New()
    MyBase.New()
    Class_Initialize_Renamed()
  End Sub

  Public Function Exists(ByRef ID As Integer) As Boolean
    Return m_BOMProcesses.Contains(CStr(ID))
  End Function

  Friend Function Load(ByRef BOMProcessID As Integer, ByRef ProcessID As Integer, ByRef LocID As Integer, ByRef Descrip As String,
                       ByRef ProcessName As String, ByRef Mins As Single, ByRef UOMID As Integer) As BOMProcess
    Dim lBOMProcess As BOMProcess

    lBOMProcess = New BOMProcess
    With lBOMProcess
      .ProcessID = ProcessID
      .BOMProcessID = BOMProcessID
      .Description = Descrip
      .LocationID = LocID
      .UOM = UOMID
      .ProcessName = ProcessName
      .TimeToComplete = Mins
      .Parent = Me
    End With
    ' There is no error trapping here. A duplicate ProcessID raises the Collection's
    ' ArgumentException directly.
    m_BOMProcesses.Add(lBOMProcess, CStr(ProcessID))

    Load = lBOMProcess
  End Function
  Friend Sub CloneHelper(ByRef Proc As BOMProcess)
    Dim lcomponent As BOMComponent
    Me.Load((Proc.BOMProcessID), (Proc.ProcessID), (Proc.LocationID), (Proc.Description), (Proc.ProcessName), (Proc.TimeToComplete), (Proc.UOM))
    For Each lcomponent In Proc.Components
      ' The copy just loaded is found again by its ProcessID key. Each component goes through
      ' CloneHelper so its ReadonlyDescription is kept.
      Me.Item(CStr(Proc.ProcessID)).Components.CloneHelper(lcomponent)
    Next
  End Sub
End Class
