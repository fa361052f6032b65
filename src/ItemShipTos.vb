' Holds the ship-to entries of one ItemShipDate in a VB Collection keyed by the ship-to address as
' a string, and keeps removed entries aside in a second collection so later code can act on them.
' Add, CloneHelper and ReAdd put entries in and set each entry's Parent back to this object.
' DeleteLine and ReAdd move entries into the deleted list. The change flag is combined with each
' entry's own flag when read, and pushed down to every entry when written. DeleteLine reads
' ReadOnly_Renamed late-bound from the object given through CurrentObj, so that property must be
' set before DeleteLine is called.
Option Explicit On

<Serializable(), System.Runtime.InteropServices.ProgId("ItemShipTos_NET.ItemShipTos")> Public Class ItemShipTos
    Implements System.Collections.IEnumerable
    Const MODNAME As String = "ItemShipTos"
    Private m_Tos As Collection
    Private m_DeletedItems As Collection
    Private mParent As ItemShipDate
    Private m_HasChanged As Boolean
    Dim objShare As Object
    Friend WriteOnly Property CurrentObj() As Object
        Set(ByVal Value As Object)
            objShare = Value
        End Set
    End Property
    Public Property Parent() As ItemShipDate
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ItemShipDate)
            mParent = Value
        End Set
    End Property

    Friend ReadOnly Property DeletedItems() As Collection
        Get
            DeletedItems = m_DeletedItems
        End Get
    End Property
    ''' <summary>
    ''' Looks up by key: the argument is converted with CStr, so passing 12 finds the entry added
    ''' for ship-to 12, not the twelfth entry; use Item2 for a 1-based position.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal ShiptoID As Object) As ItemShipTo
        Get
            Item = CType(m_Tos.Item(CStr(ShiptoID)), ItemShipTo)
        End Get
    End Property
    Public ReadOnly Property Item2(ByVal Index As Integer) As ItemShipTo
        Get
            Item2 = CType(m_Tos.Item(Index), ItemShipTo)
        End Get
    End Property

    Public ReadOnly Property Count() As Short
        Get
            Count = CShort(m_Tos.Count)
        End Get
    End Property

    ''' <summary>
    ''' Scans the entries in collection order and returns the 1-based position of the first one
    ''' whose ShipToAddr matches, or 0 when none does.
    ''' </summary>
    Public ReadOnly Property Row(ByVal ShipTo As Integer) As Integer
        Get
            Dim lctr As Integer
            Dim ST As ItemShipTo
            For lctr = 1 To Count
                ST = CType(m_Tos.Item(lctr), ItemShipTo)
                If ST.ShipToAddr = ShipTo Then
                    Row = lctr
                    Exit Property
                End If
            Next
        End Get
    End Property

    ''' <summary>
    ''' Reads True if this collection itself was marked changed or if any single entry reports a
    ''' change. Setting it writes the same value into every entry, so setting False also clears
    ''' every entry's flag.
    ''' </summary>
    Friend Property HasChanged() As Boolean
        Get
            Dim ST As ItemShipTo
            Dim ctr As Integer
            If m_HasChanged Then
                HasChanged = True
            Else
                For ctr = 1 To m_Tos.Count
                    ST = CType(m_Tos.Item(ctr), ItemShipTo)
                    If ST.HasChanged Then
                        HasChanged = True
                        Exit For
                    End If
                Next
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim ST As ItemShipTo
            m_HasChanged = Value
            For Each ST In m_Tos
                ST.HasChanged = Value
            Next
        End Set
    End Property
    Public ReadOnly Property TranType() As NCDataTypes.NC_TranType
        Get
            TranType = NCDataTypes.NC_TranType.NC_TranType_ItemShipTo
        End Get
    End Property
    ''' <summary>
    ''' Replaces the deleted list with an empty one, so entries recorded by DeleteLine or ReAdd are
    ''' no longer held.
    ''' </summary>
    Friend Sub ResetDeleted()
        m_DeletedItems = Nothing
        m_DeletedItems = New Collection
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = m_Tos.GetEnumerator()
    End Function
    Public Function DeleteLine(ByRef ShiptoID As Integer) As Boolean
        Dim ST As ItemShipTo
        If Not objShare.ReadOnly_Renamed Then
            ST = Item(ShiptoID)
            m_Tos.Remove(CStr(ShiptoID))
            ' Entries whose Index is 0 are dropped without being recorded as deleted.
            If Not ST.Index = 0 Then m_DeletedItems.Add(ST)
            m_HasChanged = True
        End If
    End Function
    Private Sub Class_Initialize_Renamed()
        m_Tos = New Collection
        m_DeletedItems = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        m_Tos = Nothing
        m_DeletedItems = Nothing
    End Sub

    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Keys the new entry by ShipTo as a string; a duplicate address fails in Collection.Add and is
    ''' reported as error 530.
    ''' </summary>
    Public Function Add(ByRef ShipTo As Integer, Optional ByRef Qty As Double = 0) As ItemShipTo


        Dim ST As New ItemShipTo
        ST.Parent() = Me
        Dim KitQtyPer As Double
        ' When the object five levels up the parent chain reports IsLoaded, the KitQtyPer of the
        ' current first entry is read before the new entry is added, so the new entry inherits
        ' that value.
        If Parent.Parent.Parent.Parent.Parent.IsLoaded Then
            If Me.Count > 0 Then
                KitQtyPer = Item2(1).KitQtyPer
            End If
        End If

        On Error Resume Next
        m_Tos.Add(ST, CStr(ShipTo))
        If Err.Number Then
            On Error GoTo 0
            RaiseError(530, MODNAME & ":Add", "")
        Else
            On Error GoTo 0
        End If

        If Parent.Parent.Parent.Parent.Parent.IsLoaded Then
            With ST
                .ShipToAddr = ShipTo
                ' Qty goes to QtyOrdered when the item four levels up has KitID 0 or is a
                ' configurable BOM. Otherwise it becomes KitQty after CInt rounding, so 2.5
                ' becomes 2 under banker's rounding, and the copied KitQtyPer is applied.
                If ((ST.Parent.Parent.Parent.Parent.KitID = 0) Or (ST.Parent.Parent.Parent.Parent.IsConfigurableBOM)) Then
                    'With KitID=0 we wouldn't be in ShipTos collection so this is excessively redundant.  
                    .QtyOrdered = Qty

                Else
                    .KitQty = CInt(Qty)
                    .KitQtyPer = KitQtyPer
                End If
            End With
        Else
            ST.ShipToAddr = CInt(ShipTo)
        End If
        Add = ST
        ST = Nothing

    End Function
    ''' <summary>
    ''' Returns True when at least one ship-to exists; an empty collection raises error 534 instead.
    ''' </summary>
    Public Function Validate() As Boolean
        If Me.Count > 0 Then
            Validate = True
        Else
            RaiseError(534, MODNAME & ":Validate", "")
        End If
    End Function
    Public Function Exists(ByRef ShipTo As Integer) As Boolean
        Exists = m_Tos.Contains(ShipTo.ToString())
    End Function
    ''' <summary>
    ''' Swaps OldST for ST: the old entry is removed by its address and recorded as deleted, then ST
    ''' is added under its own address. Errors are suppressed until all four steps have run, and any
    ''' of them then surfaces as error 530.
    ''' </summary>
    Friend Sub ReAdd(ByRef ST As ItemShipTo, ByRef OldST As ItemShipTo)
        On Error Resume Next
        m_Tos.Remove(CStr(OldST.ShipToAddr))
        m_DeletedItems.Add(OldST)
        m_Tos.Add(ST, CStr(ST.ShipToAddr))
        ST.Parent = Me
        If Err.Number Then
            On Error GoTo 0
            RaiseError(530, MODNAME & ":ReAdd", "")
        Else
            On Error GoTo 0
        End If
    End Sub

    ''' <summary>
    ''' Puts ST in under ShipTo. Any existing entry with that key is first removed through
    ''' DeleteLine, so the replaced entry is tracked like a user deletion.
    ''' </summary>
    Friend Sub CloneHelper(ByVal ShipTo As Integer, ByRef ST As ItemShipTo)
        If m_Tos.Contains(ShipTo.ToString()) Then Me.DeleteLine(ShipTo)
        ST.Parent = Me
        m_Tos.Add(ST, CStr(ShipTo))
    End Sub


End Class
