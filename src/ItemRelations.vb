' Holds the related-item links of one Item and writes them to the ItemRelation table.
' ItemRelations is the collection; each ItemRelation is one link, keyed in it by its ItemID. Load
' fills the collection from a DataTable and clears all flags. Add and Remove then edit it in
' memory, with Remove moving links into a deleted list. Save replays deletes, inserts and updates
' in one transaction. An ItemRelation reads its owning Item through Parent.Parent, so each link
' must be attached to a collection whose Parent is set before IsNew is read.
Imports PriteNex.NCDataTypes

<Serializable()> _
<System.Runtime.InteropServices.ProgId("ItemRelation_NET.ItemRelation")> _
Public Class ItemRelation
    '=========================================================
    Private Const MODNAME As String = "ItemRelation"

    Private mIsNew As Boolean
    Private mItemID As Integer
    Private mItemName As String
    Private mItemRelationTypeID As ItemRelationTypes
    Private mDesc As String

    ''' <summary>
    ''' The ItemID as last read from or written to the database. Save puts it in the WHERE clause of
    ''' UPDATE and DELETE, so changing ItemID re-points the stored row instead of orphaning it.
    ''' </summary>
    Private mOrigItemID As Integer
    Private mHasChanged As Boolean

    Private mParent As ItemRelations

    ''' <summary>
    ''' One-shot request for Save to also write the reverse Backward_Replacement row. Save clears it
    ''' after writing.
    ''' </summary>
    Private mCascadeRelated As Boolean

    Public Property CascadeRelated() As Boolean
        Get
            Return mCascadeRelated
        End Get
        Set(ByVal Value As Boolean)
            mCascadeRelated = Value
        End Set
    End Property

    Public Property OrigItemID() As Integer
        Get
            Return mOrigItemID
        End Get
        Set(ByVal Value As Integer)
            mOrigItemID = Value
        End Set
    End Property

    Public Property Parent() As ItemRelations
        Get
            Return mParent
        End Get
        Set(ByVal Value As ItemRelations)
            mParent = Value
        End Set
    End Property

    Public Property ItemID() As Integer
        Get
            Return mItemID
        End Get
        Set(ByVal Value As Integer)
            ' ChangeVal receives the old value, the new value and mHasChanged, so the change flag
            ' is handled in the same call as the assignment.
            mItemID = ChangeVal(True, mItemID, Value, mHasChanged, False, "")
        End Set
    End Property

    Public Property ItemName() As String
        Get
            Return mItemName
        End Get
        Set(ByVal Value As String)
            mItemName = ChangeVal(True, mItemName, Value, mHasChanged, False, "")
        End Set
    End Property


    Public Property ItemRelationTypeID() As ItemRelationTypes
        Get
            Return mItemRelationTypeID
        End Get
        Set(ByVal Value As ItemRelationTypes)
            mItemRelationTypeID = ChangeVal(True, mItemRelationTypeID, Value, mHasChanged, False, "")
        End Set
    End Property

    Public Property IsNew() As Boolean
        Get
            ' A link also counts as new while its owning Item is new, so Save inserts every link
            ' of an unsaved Item even after Load set mIsNew False. This needs Parent and
            ' Parent.Parent to be non-null.
            Return mIsNew Or Parent.Parent.IsNew
        End Get
        Set(ByVal Value As Boolean)
            mIsNew = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return mDesc
        End Get
        Set(ByVal Value As String)
            ' The value is stored only when CheckFieldLen accepts it against 255. Otherwise mDesc
            ' keeps its previous value.
            If CheckFieldLen("Description", Value, 255, MODNAME) Then
                mDesc = ChangeVal(True, mDesc, Value, mHasChanged, False, "")
            End If
        End Set
    End Property

    Public Property HasChanged() As Boolean
        Get
            HasChanged = mHasChanged
        End Get
        Set(ByVal Value As Boolean)
            mHasChanged = Value
        End Set
    End Property


End Class

<Serializable()> _
<System.Runtime.InteropServices.ProgId("ItemRelations_NET.ItemRelations")> _
Public Class ItemRelations
    Implements System.Collections.IEnumerable

    '==========================================================================
    Private Const MODNAME As String = "ItemRelations"

    Private colRelatedItems As Collection
    Private colDelRelatedItems As Collection

    ''' <summary>
    ''' The Item owning these links. Add compares against its ID, and Save uses it as PrimaryItemID.
    ''' </summary>
    Private m_Parent As Item

    Private m_HasChanged As Boolean
    '======================================================================
    Public Property Parent() As Item
        Get
            Return m_Parent
        End Get
        Set(ByVal Value As Item)
            m_Parent = Value
        End Set
    End Property


    Public Default ReadOnly Property Item(ByVal IndexKey As Object) As ItemRelation
        Get
            Item = colRelatedItems.Item(IndexKey)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return colRelatedItems.Count
        End Get
    End Property

    Friend Property DeletedItems() As Collection
        Get
            DeletedItems = colDelRelatedItems
        End Get
        Set(ByVal Value As Collection)
            colDelRelatedItems = Value
        End Set
    End Property

    Public Property HasChanged() As Boolean
        Get
            ' The parent flag is checked first, then each child until one reports a change. If
            ' neither is set, the unassigned result stays False.
            Dim ir As ItemRelation
            If m_HasChanged Then
                HasChanged = True
            Else
                For Each ir In Me
                    If ir.HasChanged Then
                        HasChanged = True
                        Exit For
                    End If
                Next ir
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim ir As ItemRelation
            Dim i As Integer
            Dim nItmCt As Integer

            ' Setting the flag cascades to every child by 1-based Collection index. This is how
            ' Load and Save clear all pending changes at once.
            m_HasChanged = Value
            nItmCt = Count
            For i = 1 To nItmCt
                ir = Item(i)
                ir.HasChanged = Value
            Next
        End Set
    End Property

    Public ReadOnly Property TranType() As NC_TranType
        Get
            Return NC_TranType.NC_TranType_ItemRelation
        End Get
    End Property
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return colRelatedItems.GetEnumerator
    End Function

    Public Function Add(ByRef ItemID As Integer, ByRef ItemName As String, _
        Optional ByRef ItemRelationTypeID As ItemRelationTypes = ItemRelationTypes.Replacement, _
        Optional ByRef Description As String = "") As ItemRelation

        Dim ir As ItemRelation

        ' Self-links are rejected before any object is built, with error 530.
        If ItemID = Parent.ID Then
            RaiseError(530, "ItemRelations:Add", "An item cannot be related to itself.")
        End If
        ir = New ItemRelation
        ir.Parent = Me
        ir.ItemID = ItemID
        ir.ItemName = ItemName
        ir.ItemRelationTypeID = ItemRelationTypeID
        ir.Description = Description
        ' IsNew is set last so the flag is in place before the link enters the collection.
        ir.IsNew = True

        On Error Resume Next
        ' The key is the ItemID as text, so a second link to the same item makes Collection.Add
        ' fail. That failure is turned into error 530 after normal error handling is restored.
        colRelatedItems.Add(ir, CStr(ir.ItemID))
        If Err.Number Then
            On Error GoTo 0
            RaiseError(530, "ItemRelations:Add")
        End If
        On Error GoTo 0

        m_HasChanged = True
        Add = ir
    End Function

    Public Sub Remove(ByRef IndexKey As Object)
        Dim ir As ItemRelation

        ir = colRelatedItems.Item(IndexKey)
        ' The link goes to the deleted list whether or not it was ever saved. Save then issues a
        ' DELETE for it using its OrigItemID.
        colDelRelatedItems.Add(ir)
        colRelatedItems.Remove(IndexKey)
        m_HasChanged = True

    End Sub
    Private Sub Class_Initialize_Renamed()
        colRelatedItems = New Collection
        colDelRelatedItems = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Terminate_Renamed()
        colRelatedItems = Nothing
        colDelRelatedItems = Nothing
    End Sub


    Public Function Load(ByRef objItem As Item, ByRef dsTable As DataTable) As Boolean
        Dim olditem As ItemRelation
        Dim i As Integer

        m_Parent = objItem
        Dim adl As New cDAL

        For i = 0 To (dsTable.Rows.Count - 1)
            With Me
                ' Each row becomes a link through Add, so the self-link and duplicate checks also
                ' apply to loaded data.
                olditem = .Add(dsTable.Rows(i)("RelatedItemID"), dsTable.Rows(i)("FullName"), dsTable.Rows(i)("RelatedItemTypeID"), _
                Nlz(dsTable.Rows(i)("Description"), ""))
            End With
            ' Loaded links are marked as persisted: OrigItemID matches the stored RelatedItemID
            ' and mIsNew is cleared.
            olditem.OrigItemID = olditem.ItemID
            olditem.IsNew = False
        Next i

        ' Clears the collection flag and every child flag that the Add calls and setters raised
        ' during loading.
        HasChanged = False
        Return True
    End Function

    Public Function Save(Optional ByVal Conn As SqlClient.SqlConnection = Nothing, _
                                Optional ByVal Tran As SqlClient.SqlTransaction = Nothing) As Boolean
        Dim ir As ItemRelation
        Dim i As Integer
        Dim IsOuter As Boolean
        Dim OwnsConn As Boolean
        Dim sqlText As String
        Dim args() As String
        Dim cn As SQLHelper = Nothing
        Try
            ' Nothing is written when no link changed, unless the parent Item is new, because then
            ' every link must be inserted.
            If Not (HasChanged) And Not (Parent.IsNew) Then Return True

            ' Without a caller connection, this method opens its own and starts the named
            ' transaction, and it alone commits or rolls back. With one, it runs inside the
            ' caller's Conn and Tran and leaves the outcome to the caller.
            If Conn Is Nothing Then
                cn = New SQLHelper
                OwnsConn = True
                Conn = cn.Connection
                Tran = Conn.BeginTransaction("SAVE_ItemRelations")
                IsOuter = True
            Else
                cn = New SQLHelper(False)
            End If

            'remove the deleted ones:
            For i = DeletedItems.Count To 1 Step -1
                ' Walking from Count down to 1 means removing index i never shifts an index still
                ' to be visited. For example, with 3 entries it removes 3, then 2, then 1.
                ir = DeletedItems.Item(i)
                ' Matches on OrigItemID so the row as stored is deleted, even if ItemID was edited
                ' after loading.
                sqlText = "DELETE FROM ItemRelation " & "WHERE PrimaryItemID = " & Parent.ID & " AND RelatedItemID = " & ir.OrigItemID
                cn.ExecNonQuery(sqlText, Conn, Tran)
                DeletedItems.Remove(i)
            Next i

            For Each ir In Me
                ' Insert takes priority over update. A new link that was also edited is inserted
                ' once with its current values.
                If ir.IsNew Then
                    sqlText = "INSERT INTO ItemRelation (PrimaryItemID, RelatedItemID, RelatedItemTypeID, Description) "
                    args = New String() {sqlText, "VALUES (", Parent.ID, ", ", ir.ItemID, ", ", ir.ItemRelationTypeID, ", ", FixString(ir.Description), ")"}
                    sqlText = String.Join([String].Empty, args)
                    cn.ExecNonQuery(sqlText, Conn, Tran)

                    'fix flags
                    ir.OrigItemID = ir.ItemID
                    ' After insert the link is treated as stored, so a later Save updates it
                    ' rather than inserting it again.
                    ir.IsNew = False
                ElseIf ir.HasChanged Then
                    ' The UPDATE sets RelatedItemID to the current ItemID, and the WHERE clause
                    ' matches on OrigItemID. This lets a link be moved to another item in place.
                    args = New String() {"UPDATE ItemRelation ", " SET Description = ", FixString(ir.Description), ", RelatedItemID = ", ir.ItemID, ", RelatedItemTypeID = ", ir.ItemRelationTypeID}
                    sqlText = String.Join([String].Empty, args)
                    args = New String() {sqlText, " WHERE PrimaryItemID = ", Parent.ID, " AND RelatedItemID = ", ir.OrigItemID}
                    sqlText = String.Join([String].Empty, args)
                    cn.ExecNonQuery(sqlText, Conn, Tran)
                    'fix flag
                    ir.OrigItemID = ir.ItemID
                End If
                ' Runs independently of the insert or update above. A replacement link flagged for
                ' cascade also writes the reverse row, with the related item as primary and this
                ' Item as related.
                If ir.CascadeRelated And ir.ItemRelationTypeID = ItemRelationTypes.Replacement Then
                    'insert ancestor into descendant with relationship of replacement
                    '(backward ancestor(replacement))
                    sqlText = " INSERT INTO ItemRelation (PrimaryItemID, RelatedItemID, RelatedItemTypeID, Description) " & _
                              " VALUES (" & ir.ItemID & "," & Parent.ID & "," & CInt(ItemRelationTypes.Backward_Replacement) & "," & FixString(ir.Description) & ")"
                    cn.ExecNonQuery(sqlText, Conn, Tran)
                    ir.CascadeRelated = False 'reset flag
                End If
            Next ir 'items

            If OwnsConn Then
                If IsOuter Then
                    Tran.Commit()
                    IsOuter = False
                End If
            Else
                'owner will take care of transaction
            End If

            Save = True
            ' Clears all flags only after every statement succeeded. On failure the flags stay
            ' set, so a later Save retries the same work.
            HasChanged = False

        Catch ex As Exception
            ' Only an owned transaction is rolled back here; a caller's transaction is left to the
            ' caller. The exception is rethrown either way.
            If OwnsConn Then
                If IsOuter Then
                    Tran.Rollback("SAVE_ItemRelations")
                    IsOuter = False
                End If
            Else
                'owner will take care of transaction
            End If
            Save = False
            Throw ex
        Finally
            ' Only a connection this method opened is closed.
            If OwnsConn And Not IsNothing(cn) Then
                cn.CloseConnection()
            End If
        End Try


    End Function

End Class
