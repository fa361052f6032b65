Option Strict On
Option Explicit On
<System.Serializable(), _
 System.Runtime.InteropServices.ProgId("ShipMethodPrices_NET.ShipMethodPrices")> _
Public Class ShipMethodPrices
    Implements System.Collections.IEnumerable

    Private Const MODNAME As String = "ShipMethodPrices"
    ''' <summary>
    ''' Keyed by CStr(Increment), so each increment appears once. An Integer index reads by 1-based
    ''' position and a String reads by key, which is why callers pass CStr to look up an increment.
    ''' </summary>
    Private m_SMP As Collection
    Private m_IsLoaded As Boolean
    '
    '   Returns true if the object has been loaded from the database
    '
    Public ReadOnly Property IsLoaded() As Boolean
        Get
            IsLoaded = m_IsLoaded
        End Get
    End Property
    '
    '-- get method to access a copy of the m_SMP object
    '
    Default Public ReadOnly Property Item(ByVal Index As Object) As ShipMethodPrice
        Get
            Item = CType(m_SMP.Item(Index), ShipMethodPrice)
        End Get
    End Property
    '   
    '-- returns the number of items currently in the collection
    '
    Public ReadOnly Property Count() As Short
        Get
            ' Narrowed to Short, so more than 32767 tiers would overflow.
            Count = CType(m_SMP.Count, Short)
        End Get
    End Property

    Private m_HasChanged As Boolean
    Public Property HasChanged() As Boolean
        Get
            If m_HasChanged Then
                HasChanged = m_HasChanged
            Else
                Dim SMP As ShipMethodPrice
                For Each SMP In m_SMP
                    If SMP.HasChanged Then
                        HasChanged = True
                        Exit Property
                    End If
                Next
            End If

        End Get
        Set(ByVal Value As Boolean)
            m_HasChanged = Value
        End Set
    End Property
    '-- handles the looping (see Item(),Count to see implementation)
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_SMP.GetEnumerator
    End Function

    Private Sub Class_Initialize_Renamed()
        m_SMP = New Collection
    End Sub


    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Terminate_Renamed()
        m_SMP = Nothing
    End Sub
    '
    '   Adds an increment
    '
    '   Throws an error if an increment already exists.
    '
    '   Returns an NC_SMP object for easy modification of Price, To
    '
    Public Function Add(ByRef Increment As Integer, ByRef Price As Decimal) As ShipMethodPrice
        Dim tmpSMP As New ShipMethodPrice
        Dim SMP As ShipMethodPrice

        tmpSMP.Load(Increment, Price)
        ' Collection.Add throws on a duplicate key. That error becomes 530, and the collection is
        ' left unchanged.
        On Error Resume Next
        m_SMP.Add(tmpSMP, CStr(Increment))
        If Err.Number <> 0 Then
            On Error GoTo 0
            RaiseError(530, "ShipMethodPrices:Add")
        Else
            On Error GoTo 0
        End If
        SMP = tmpSMP
        m_HasChanged = True
        tmpSMP = Nothing
        Return SMP
    End Function

    '
    '   Clears all elements of the collection.
    '
    '   (Not a Public Sub)
    '
    Private Sub RemoveAll()
        Dim SMP As ShipMethodPrice
        Dim I As Integer
        ' Removes from the end so the remaining positions stay valid.
        For I = m_SMP.Count To 1 Step -1
            SMP = CType(m_SMP.Item(I), ShipMethodPrice)
            SMP = Nothing
            m_SMP.Remove(I)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the collection so that insertion order matches ascending increment, which the
    ''' positional reads in RecalcTo and GetSubPrice depend on. Tier 0 always goes first, priced at
    ''' DefaultPrice if it was missing, so any negative increment ends up after it. Each pass takes
    ''' the smallest remaining increment.
    ''' </summary>
    Public Sub Reorder(ByRef DefaultPrice As Decimal)
        Dim i As Integer
        Dim SMPOld As ShipMethodPrices = Nothing
        Dim SMP As ShipMethodPrice = Nothing

        If Me.Count = 0 Then Exit Sub

        '-- create a copy of the collection
        SMPOld = Me.Clone(Me)
        '-- remove all elements
        Me.RemoveAll()
        With SMPOld
            If .Exists(0) Then
                Me.Add(0, .Item(CStr(0)).Price)
                .DeleteLine(0)
            Else
                Me.Add(0, DefaultPrice)
            End If
            Do While .Count <> 0
                i = .Item(1).Increment
                For Each SMP In SMPOld
                    If SMP.Increment < i Then
                        i = SMP.Increment
                    End If
                Next
                Me.Add(.Item(CStr(i)).Increment, .Item(CStr(i)).Price)
                .DeleteLine(i)
            Loop
        End With
    End Sub
    '
    '   Deletes an increment from the list.
    '
    Public Sub DeleteLine(ByRef Increment As Integer)
        ' A missing increment makes Collection.Remove throw.
        m_SMP.Remove(CStr(Increment))
        m_HasChanged = True
    End Sub
    '
    '   Returns a copy of the object and its contents
    '
    Private Function Clone(ByRef OldObj As ShipMethodPrices) _
        As ShipMethodPrices
        ' Copies only increment and price. IDs and IncrementTo come back empty, so call RecalcTo
        ' after Reorder.
        Dim SMP As ShipMethodPrice
        Dim NewObj As New ShipMethodPrices
        For Each SMP In OldObj
            NewObj.Add(SMP.Increment, SMP.Price)
        Next
        Return NewObj
    End Function
    '
    '   For each row except the last, it sets the To equal to the next increment minus 1.
    '   For the last line, it puts in And Over
    '
    Public Sub RecalcTo()
        Dim J As Integer
        Dim Cnt As Integer

        Cnt = Count
        ' Example: increments 0, 10 and 50 give To values of 9, 49 and "And Over". Assumes the
        ' tiers are already in ascending order.
        For J = 1 To Cnt
            If J = Cnt Then
                Me.Item(J).IncrementTo = "And Over"
            Else
                Me.Item(J).IncrementTo = _
                Me.Item(J + 1).Increment - 1
            End If
        Next J
    End Sub
    '
    '   Returns true if the given increment exists
    '   Otherwise, returns false
    '
    Public Function Exists(ByRef Increment As Integer) As Boolean
        Exists = m_SMP.Contains(CStr(Increment))
    End Function
    '
    '   This function is really help for the UI.
    '   If the user wants to change the increment of a ship method price, this
    '   function will update thier changes in the collection.
    '
    Public Sub ReplaceItem(ByRef OldIncrement As Integer, ByRef NewIncrement As Integer)
        If OldIncrement = NewIncrement Then Exit Sub

        ' Adding before deleting means an existing NewIncrement raises 530 while the old tier is
        ' still present. The replacement goes to the end with the old price but not its ID, so
        ' Reorder is needed to restore the order.
        Add(NewIncrement, Item(CStr(OldIncrement)).Price)
        DeleteLine(OldIncrement)

    End Sub
End Class
