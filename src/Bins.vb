Imports log4net
Imports System.Runtime.InteropServices

''' <summary>
''' Bins keyed by name. Removed bins that already have an Index are kept in DeletedItems until
''' ResetDeleted runs.
''' </summary>
<Serializable(), ProgIdAttribute("Bins_NET.Bins")> Public Class Bins
  Implements System.Collections.IEnumerable

  Private Const MODNAME As String = "Bins"
  Private mBins As Collection
  Private mDeletedItems As Collection
  Private mHasChanged As Boolean

  Friend ReadOnly Property DeletedItems() As Collection
    Get
      Return mDeletedItems
    End Get
  End Property

  'Returns the Bin object identified by the object name value
  Default Public ReadOnly Property Item(ByVal Value_Renamed As Object) As Bin
    Get
      Item = CType(mBins.Item(Value_Renamed), Bin)
    End Get
  End Property

  'Returns the Bin object identified by the collection index
  Public ReadOnly Property ItemByRow(ByVal Index As Integer) As Bin
    Get
      ItemByRow = CType(mBins.Item(Index), Bin)
    End Get
  End Property

  '  Returns the number of items in this collection
  Public ReadOnly Property Count() As Short
    Get
      Return CShort(mBins.Count)
    End Get
  End Property

  'Must be true to save all the items
  '  in the collection.
  'Whenever an item is changed the HasChanged
  '  property of this collection should be
  '  set to True.
  Public Property HasChanged() As Boolean
    Get
      Dim lIndex As Bin

      ' True if this collection's flag is set or if any bin reports a change. An empty collection
      ' with the flag clear gives False.
      If mHasChanged Then
        Return True
      Else
        For Each lIndex In Me
          If lIndex.HasChanged Then
            Return True
          End If
        Next lIndex
        Return False
      End If
    End Get
    Set(ByVal Value As Boolean)
      Dim lIndex As Integer
      Dim lIBin As Bin

      ' The value is pushed down to every bin, so setting False also clears each bin's own flag.
      mHasChanged = Value

      For lIndex = 1 To Count
        ' An Integer passed to Item reads the Collection by 1-based position, not by key.
        lIBin = Item(lIndex)
        lIBin.HasChanged = Value
      Next lIndex
    End Set
  End Property

  Friend Sub ResetDeleted()
    'now reset the deleted items collection
    If mDeletedItems.Count > 0 Then
      mHasChanged = True
    End If
    mDeletedItems = Nothing
    mDeletedItems = New Collection
  End Sub

  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    GetEnumerator = mBins.GetEnumerator
  End Function

  Public Function Delete(ByRef value As String) As Boolean
    Dim lBin As Bin
    lBin = Item(value)
    ' The default bin may not be removed. Error 569 is raised for it.
    If lBin.Default_Renamed Then
      Call RaiseError(569, "Bins:Delete")
    End If
    ' A bin with Index 0 was never stored, so it is only dropped from the list and not queued for
    ' deletion.
    If lBin.Index <> 0 Then
      mDeletedItems.Add(lBin)
    End If
    mBins.Remove(value)
    lBin = Nothing
    Delete = True
    mHasChanged = True
  End Function

  Private Sub Class_Initialize_Renamed()
    mBins = New Collection
    mDeletedItems = New Collection
  End Sub
  Friend Sub New()
    MyBase.New()
    Class_Initialize_Renamed()
  End Sub

  Public Function Add(ByRef Name As String, ByRef Default_Renamed As Short, Optional ByRef Index As Integer = 0, Optional ByRef IsAvailable As Boolean = True) As Bin

    Dim lBin As Bin
    lBin = New Bin

    With lBin
      'Set the properties passed into the method
      .Index = Index
      .Name = Name
      .Default_Renamed = Default_Renamed
      .IsAvailable = IsAvailable
    End With

    'Add the item to the collection
    '   the Add method of the VB collection
    '   object takes two arguments: the object
    '   being added and a unique string that can
    '   be used to retrieve the object from the
    '   collection
    On Error Resume Next
    ' Name is the key. A duplicate name makes Add fail, and that is reported as error 530. Keys in
    ' a Visual Basic Collection are not case sensitive.
    mBins.Add(lBin, Name)
    If Err.Number Then
      'An error occured
      On Error GoTo 0
      Call RaiseError(530, "Bins:Add")
    Else
      On Error GoTo 0
    End If

    Add = lBin
    lBin = Nothing
    mHasChanged = True

  End Function

  Public Function BinByID(ByRef ID As Integer) As Bin
    Dim lBin As Bin
    For Each lBin In Me
      ' Linear scan that returns the first bin whose Index matches, or Nothing.
      If lBin.Index = ID Then
        Return lBin
      End If
    Next
    Return Nothing
  End Function

  Public Function IsDefault(ByRef value As String) As Boolean
    Dim objBin As Bin
    For Each objBin In Me
      ' CInt(True) is -1, so Abs gives 1 for the matching name and 0 for every other bin. With no
      ' match, all bins become 0. Every bin is marked changed, and True is always returned.
      objBin.Default_Renamed = CShort(Math.Abs(CInt(objBin.Name = value)))
      objBin.HasChanged = True
    Next
    Return True
  End Function

  'This method is used to change to key of the
  '    collection item without having to remove and
  '    re-add the item. (The hasChanged property is
  '    also set to True.
  Public Sub ReplaceItem(ByRef OldValue As Object, ByRef NewValue As Object)
    If OldValue = NewValue Then
      Exit Sub
    End If
    Dim lBin As Bin
    lBin = Item(OldValue)
    Dim lOldName As String = lBin.Name
    lBin.Name = CStr(NewValue)
    ' A Collection key cannot be changed in place. The bin is removed and added again, which moves
    ' it to the end of the order.
    mBins.Remove(CStr(OldValue))
    Try
      mBins.Add(lBin, lBin.Name)
    Catch
      lBin.Name = lOldName
      mBins.Add(lBin, CStr(OldValue))
      Throw
    End Try
    mHasChanged = True
    lBin = Nothing

  End Sub

  'This method will return True if an Object exists
  '   with the specified IndexKey value.
  Public Function Exists(ByRef IndexKey As Object) As Boolean
    Exists = mBins.Contains(CStr(IndexKey))
  End Function

End Class
