' CountItems is the collection of CountItem lines for one Count, bound to a session ticket. The
' constructor rejects a ticket missing from App.Sessions and caches that session's objShare, whose
' IsLoaded flag the child setters read. AddLine checks the item against ItemInventory when the
' parent Count is loaded, then stores the line under an "ItemID-BinID-LotSer" key. DeleteLine and
' DeleteAll move removed lines with a nonzero Index into a second collection. HasChanged combines
' this object's own flag with every line's flag, and Parent must be set before AddLine is called.
Imports System.Data.SqlClient

Public Class CountItems
    Implements System.Collections.IEnumerable
    Const MODNAME As String = "CountItems"
    Private m_Parent As Count
    Private m_HasChanged As Boolean
    Private m_Items As Collection
    ''' <summary>
    ''' Receives removed lines whose Index is nonzero, so a caller can act on them separately from
    ''' the live lines.
    ''' </summary>
    Private m_DeletedItems As Collection
    Private mTicket As String
    Private mObjShare As Object
    Public ReadOnly Property objShare() As Object
        Get
            Return Me.mObjShare
        End Get
    End Property

    Public ReadOnly Property TicketField() As String
        Get
            Return Me.mTicket
        End Get
    End Property

    Private Sub Class_Initialize_Renamed()
        m_Items = New Collection
        m_DeletedItems = New Collection
    End Sub
    Public Sub New(ByVal Ticket As String)
        ' The session check runs before any state is set, so a failed construction leaves no
        ' collections built.
        If Not App.Sessions.Contains(Ticket) Then Throw New Exception("Session expired.")
        Me.mTicket = Ticket
        Dim m As SessionObjects = App.Sessions.Item(TicketField)
        Me.mObjShare = m.objShare
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        m_Items = Nothing
        m_DeletedItems = Nothing
    End Sub
    Public Property HasChanged() As Boolean

        Get
            Dim oItem As CountItem
            ' True if this collection or any line is dirty, otherwise it falls through to the
            ' default False, and setting it affects only this object's flag, never the lines' own
            ' flags.
            If Me.m_HasChanged = True Then
                HasChanged = True
                Exit Property
            End If

            For Each oItem In Me
                If oItem.HasChanged Then
                    HasChanged = True
                    Exit Property
                End If
            Next oItem

        End Get
        Set(ByVal blnHasChanged As Boolean)
            m_HasChanged = blnHasChanged
        End Set
    End Property
    Default Public ReadOnly Property Item(ByVal IndexKey) As CountItem
        Get
            ' CStr forces a key lookup, so Item(1) looks for the key "1" rather than the first
            ' position.
            Item = m_Items.Item(CStr(IndexKey))
        End Get
    End Property
    Public ReadOnly Property Contains(ByVal IndexKey) As Boolean
        Get
            Contains = m_Items.Contains(IndexKey)
        End Get
    End Property
    Public ReadOnly Property Count() As Short
        Get
            Count = m_Items.Count
        End Get
    End Property

    Public Property Parent() As Count
        Get
            Return m_Parent
        End Get
        Set(ByVal value As Count)
            m_Parent = value
        End Set
    End Property
    Friend ReadOnly Property colItems() As Collection
        Get
            Return m_Items
        End Get
    End Property
    Friend ReadOnly Property DeletedItems() As Collection
        Get
            Return m_DeletedItems
        End Get
    End Property
    ''' <summary>
    ''' Discards the tracked deletions by replacing them with a new empty collection.
    ''' </summary>
    Friend Sub ResetDeleted()
        m_DeletedItems = Nothing
        m_DeletedItems = New Collection
    End Sub
    ''' <summary>
    ''' Goes through Add, which stores the line without a key, so loaded lines are not found by key
    ''' lookups and do not mark the collection changed.
    ''' </summary>
    Friend Sub Load(ByRef i As CountItem)
        Me.Add(i)
    End Sub

    Public Function AddLine(ByRef ItemID, ByRef BinID, ByRef LotSer) As CountItem
        Dim ObjSql As New SQLHelper
        Dim strSQL As String
        Dim dr As DataRow
        Dim ds As DataSet
        Dim cItem As CountItem
        Try
            cItem = New CountItem(Me)
            ' Validation and item details come from the database only when the Count is loaded,
            ' otherwise just the identifying fields are assigned.
            If Me.Parent.IsLoaded Then
                'Get item info
                strSQL = " SELECT HasLotSer, FullName, NCUnitOfMeasureID, SalesDesc " & _
                    " FROM ItemInventory WHERE NCItemInventoryID = @ItemID"
                ds = ObjSql.GetDataSet(strSQL, Nothing, Nothing, New SqlParameter() {New SqlParameter("@ItemID", ItemID)}, True)
                If DsTableHasRows(ds, 0) Then
                    dr = ds.Tables(0).Rows(0)
                    cItem.IsSerialized = Nlz(dr.Item(0), 0)
                    ' A serialized item needs a non-empty lot/serial and a non-serialized item
                    ' must have an empty one, each case throwing before the line is added.
                    If cItem.IsSerialized And LotSer = "" Then
                        ObjSql.CloseConnection()
                        Throw New Exception("This item requires a lot serial #. - " & _
                        "CountItems:AddLine")
                    ElseIf Not cItem.IsSerialized And LotSer <> "" Then
                        ObjSql.CloseConnection()
                        Throw New Exception("This item doesn't require a lot serial #. - " & _
                        "CountItems:AddLine")
                    Else
                        cItem.NameNumber = Nlz(dr.Item("FullName"), "")
                        cItem.UOM = dr.Item("NCUnitOfMeasureID")
                        cItem.Description = Nlz(dr.Item("SalesDesc"), "")
                        Me.m_HasChanged = True
                    End If
                Else
                    ObjSql.CloseConnection()
                    Throw New Exception("Invalid item id. - " & _
                    "CountItems:AddLine")
                End If
            End If
            ' These go through ChangeVal, so the line's dirty flag follows the shared IsLoaded
            ' state.
            cItem.ItemID = ItemID
            cItem.LotSer = LotSer
            cItem.BinID = BinID
            ' Collection.Add raises an error on a duplicate key, and the Catch passes that error
            ' on, so a repeated item-bin-lot combination never produces a second line.
            m_Items.Add(cItem, ItemID & "-" & BinID & "-" & LotSer)
            If Err.Number <> 0 Then Throw New Exception("The Item, Bin and Lot/Ser combination aleady" & _
            " exists. - CountItems:AddLine")
            Return cItem
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on every path, including after the explicit closes made before throwing.
            ObjSql.CloseConnection()
            cItem = Nothing
            ds = Nothing
        End Try
    End Function
    Public Function DeleteLine(ByRef IndexKey) As Boolean
        Dim oItem As CountItem
        oItem = Item(IndexKey)
        m_Items.Remove(IndexKey)
        ' Index is used as a Boolean, so a line with Index 0 is dropped without being tracked as
        ' deleted.
        If oItem.Index Then m_DeletedItems.Add(oItem)
        m_HasChanged = True
        Return True
    End Function

    Public Function DeleteAll() As Boolean
        Dim cItem As CountItem
        Do While m_Items.Count > 0
            ' Always takes position 1 and removes it, repeating until the collection is empty.
            cItem = m_Items.Item(1)
            m_Items.Remove(1)
            If cItem.Index Then m_DeletedItems.Add(cItem)
            m_HasChanged = True
        Loop
        Return True
    End Function
    Public Function Add(ByRef i As CountItem)
        m_Items.Add(i)
        Return i
    End Function
    Public Function Exists(ByRef KeyString As String) As Boolean
        Return Me.m_Items.Contains(KeyString)
    End Function

    Public Function IndexOf(ByRef IndexKey) As Object
        Dim intCnt As Short
        For intCnt = 1 To m_Items.Count
            ' Returns the 1-based position of the first matching ItemID, and when none match the
            ' loop ends at Count + 1, for example 4 for three lines.
            If m_Items.Item(intCnt).ItemID = IndexKey Then Exit For
        Next intCnt
        Return intCnt
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator
    End Function
    ''' <summary>
    ''' Counts positions from 1 while enumerating and returns the first match on ItemID, or 0 when
    ''' no line has that ItemID.
    ''' </summary>
    Public Function ItemIDExists(ByRef ItemID) As Integer

        Dim i As CountItem, Index As Short
        Dim iRet As Integer


        'Lookup itemidex in child require collection
        For Each i In Me
            Index = Index + 1
            If i.ItemID = ItemID Then
                iRet = Index
                Exit For
            End If
        Next i
        Return iRet
    End Function
End Class
