' Keeps the line items of one MRO object in a 1-based VB Collection, plus a second collection of
' removed lines that had a nonzero Index. AddLine serves interactive use: it checks the parent
' MRO's customer and read-only state, then assigns values through the line's setters. Load is the
' Friend path that builds a line from stored values without those checks. Every created line gets
' this collection as its Parent, which lines use to reach the MRO. The lookup functions scan by
' position and return 1-based line numbers, or 0 when nothing matches.
Option Strict Off
Option Explicit On

Imports PriteNex.modErrorHandler

<System.Runtime.InteropServices.ProgId("MROLineItems_NET.MROLineItems")> Public Class MROLineItems
    Implements System.Collections.IEnumerable
    '---------------------------------------------------------------------------------------
    ' Module    : MROLineItems
    '
    ' Notes     : This class will maintain the line items
    '
    '---------------------------------------------------------------------------------------
    Private Const MODNAME As String = "MROLineItems"
    ''' <summary>
    ''' Positions are 1-based and shift when a line is removed or inserted with Before.
    ''' </summary>
    Private m_Items As Collection
    ''' <summary>
    ''' Lines removed by DeleteLine that had a nonzero Index; ResetDeleted empties it.
    ''' </summary>
    Private m_DeletedItems As Collection
    Private mParent As MRO
    '---------------------------------------------------------------------------------------
    ' Procedure : Parent
    ' Purpose   : Parent class - pointer to Main MRO Object
    '---------------------------------------------------------------------------------------
    '
    Public Property Parent() As MRO
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As MRO)
            mParent = Value
        End Set
    End Property

    Friend ReadOnly Property DeletedItems() As Collection
        Get
            DeletedItems = m_DeletedItems
        End Get
    End Property

    '---------------------------------------------------------------------------------------
    ' Procedure : Item
    '
    ' Notes     : Default Function - returns item at the array position
    '---------------------------------------------------------------------------------------
    Default Public ReadOnly Property Item(ByVal LineNumber As Integer) As MROLineItem
        Get
            ' LineNumber is a 1-based position, and an out-of-range value raises the Collection's
            ' error.
            Item = m_Items(LineNumber)
        End Get
    End Property

    '---------------------------------------------------------------------------------------
    ' Procedure : Count
    '
    ' Notes     : Returns count of items in collection
    '---------------------------------------------------------------------------------------
    Public ReadOnly Property Count() As Short
        Get
            ' The Collection's count is narrowed to Short.
            Count = m_Items.Count
        End Get
    End Property

    Friend Sub ResetDeleted()
        ' A fresh collection replaces the old one, so any reference obtained earlier from
        ' DeletedItems still holds the old lines.
        m_DeletedItems = Nothing
        m_DeletedItems = New Collection
    End Sub

    '---------------------------------------------------------------------------------------
    ' Notes     : Enumeration needs to be set up
    '               In VB6, Right click on this function name, Procedures Attrib in Class Builder
    '               Check the Property as Default and Hidden.
    '---------------------------------------------------------------------------------------
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates lines in position order.
        GetEnumerator = m_Items.GetEnumerator
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : DeleteLine
    '
    ' Notes     : Will remove a line from the collection
    '---------------------------------------------------------------------------------------
    Public Function DeleteLine(ByRef LineNumber As Integer) As Boolean
        Dim objRemoveItem As MROLineItem

        ' Error 527 is raised for a read-only MRO.
        If (Not Parent.ReadOnly_Renamed) Then

            ' Error 547 is raised for a line with any stored shipped quantity.
            If (Me.Item(LineNumber).QtyShippedSave <> 0) Then
                'Cannot delete lines in an invoice
                RaiseError(547, "MROLineItems:DeleteLine", "")
            Else
                objRemoveItem = Me.Item(LineNumber)
                m_Items.Remove(LineNumber)
                ' A line with Index 0 is dropped without being recorded and without marking the
                ' MRO changed.
                If (objRemoveItem.Index <> 0) Then  'It's new we don't care
                    m_DeletedItems.Add(objRemoveItem)
                    Parent.HasChanged = True
                End If
            End If
        Else
            RaiseError(527, "MROLineItems:DeleteLine", "")
        End If
    End Function

    Private Sub Class_Initialize_Renamed()
        m_Items = New Collection
        m_DeletedItems = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Terminate_Renamed()
        'destroy collection when class is terminated
        m_Items = Nothing
        m_DeletedItems = Nothing
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : AddLine
    '
    ' Notes     : Add's line item to order
    '---------------------------------------------------------------------------------------
    Public Function AddLine(Optional ByRef ItemID As Integer = 0, Optional ByRef Desc As String = "", Optional ByRef Qty As Double = 0, Optional ByRef Price As Double = 0, Optional ByRef Comment As String = "", Optional ByRef Before As Integer = 0) As MROLineItem
        Dim objLine As MROLineItem
        ' The customer check applies only to loaded records and is skipped while loading.
        If Parent.IsLoaded And Parent.Customer = 0 Then
            Throw New System.Exception("MROLineItems:AddLine - No customer!")
        End If

        objLine = New MROLineItem(Parent.CustomFields)
        ' Parent is set first because every checked setter reaches the MRO through it.
        objLine.Parent = Me
        'Must wait to set BackOrder because no ItemID yet
        If Parent.IsLoaded Then
            If Parent.ReadOnly_Renamed Then
                Throw New System.Exception("MROLineItems:AddLine - Readonly record!")
            End If

            With objLine
                ' ItemID is assigned first because on a loaded record its setter replaces the item
                ' data, which would wipe a description or price set before it. Zero and empty
                ' arguments are skipped, so defaults remain.
                If ItemID <> 0 Then .ItemID = ItemID
                If Qty <> 0 Then .QtyOrdered = Qty
                If Desc <> "" Then .Description = Desc
                If Price <> 0 Then .Price = Price
                If Comment <> "" Then .Comment = Comment
            End With
        End If
        ' Any Collection.Add failure, including an out-of-range Before, is reported as the
        ' "Duplicate!" exception.
        On Error Resume Next
        If Before <= 0 Then
            m_Items.Add(objLine)
        Else
            m_Items.Add(objLine, , Before)
        End If
        If Err.Number <> 0 Then
            On Error GoTo 0
            Throw New System.Exception("MROLineItems:AddLine - Duplicate!")
        End If
        On Error GoTo 0

        AddLine = objLine
        objLine = Nothing
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : Load
    '
    ' Notes     : This function creates the item class and adds the item
    '               to the collection. It assumes no checks have been performed such as
    '               readonly etc. This function should only be called by MRO or BOInv etc.
    '---------------------------------------------------------------------------------------
    Friend Function Load(ByRef NCItemID As Integer, ByRef SalesDesc As Object, _
                             ByRef Qty As Double, ByRef UOM As Integer, ByRef Price As Double, ByRef ConvRate As Double, ByRef Comment As Object, ByRef IsCleared As Boolean, ByRef ItemTypeID As NCDataTypes.NC_ItemType) As MROLineItem
        Dim objLine As MROLineItem

        objLine = New MROLineItem(Parent.CustomFields)
        With objLine
            .Parent = Me
            ' ConvRate is set before QtyOrdered so the quantity is scaled by it: Qty 2 with
            ' ConvRate 12 stores 24. If the MRO reports loaded, the ItemID setter replaces the
            ' item data, including this ConvRate.
            .ConversionRate = ConvRate
            .ItemID = NCItemID
            .QtyOrdered = Qty
            ' DBNull description and comment values are skipped, leaving the defaults.
            If Not IsDBNull(SalesDesc) Then .Description = SalesDesc
            .ItemType = ItemTypeID
            ' PriceSave stores the price without dividing by ConvRate.
            .PriceSave = Price
            .UOM = UOM
            If Not IsDBNull(Comment) Then .Comment = Comment
            ' Going through the IsCleared setter also updates the line's user-set flag.
            .IsCleared = IsCleared
        End With

        m_Items.Add(objLine)
        Load = objLine
        objLine = Nothing
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : Exists
    '
    ' Notes     : Returns if the item exists in the collection
    '---------------------------------------------------------------------------------------
    Public Function Exists(ByRef Row As Integer) As Boolean
        On Error GoTo SafeExit
        ' A missing position raises an error that jumps to SafeExit, so the result is False.
        If TypeName(m_Items(Row)) <> "" Then
            Exists = True
        End If
SafeExit:
        Exit Function
    End Function

    Public Function ItemIDExists(ByRef ItemID As Integer) As Integer
        Dim objQry As MROLineItem
        Dim i As Short
        Dim lRow As Integer

        ' The counter matches lRow, so the first matching position is returned, and 0 when no line
        ' has the ID; Contains below works the same way.
        For lRow = 1 To Me.Count
            objQry = Me.Item(lRow)
            i = i + 1
            If objQry.ItemID = ItemID Then
                ItemIDExists = i
                Exit Function
            End If
        Next lRow
    End Function

    Public Function Contains(ByRef ItemID As Integer) As Integer
        Dim objQry As MROLineItem
        Dim i As Integer
        Dim lRow As Integer

        For lRow = 1 To Me.Count
            objQry = Me.Item(lRow)
            i = i + 1
            If objQry.ItemID = ItemID Then
                Contains = i
                Exit Function
            End If
        Next lRow
    End Function


    Public Function HasShipped() As Boolean
        Dim objline As MROLineItem

        On Error GoTo SafeExit
        For Each objline In m_Items
            ' QtyShipped is the converted shipped quantity; any error during the scan exits with
            ' False.
            If objline.QtyShipped > 0 Then
                HasShipped = True
                Return HasShipped
            End If
        Next
SafeExit:
        Exit Function
    End Function


End Class
