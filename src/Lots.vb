' Keeps the Lot objects of one fill bin in a Collection keyed by lot/serial number, and tracks
' what has been changed or deleted. AddLot builds each Lot and fills its item lot either from
' tblItem_LotSer or from the caller's values, then stores it under its number. Remove and
' RemoveAll move lots into a deleted collection, which ResetDeleted replaces with an empty one.
' HasChanged combines the collection's own flag with each lot's flag, and setting it pushes the
' value down to every lot. ReplaceItem rekeys a lot by removing it and re-adding it through
' CloneHelper.
Option Explicit On

<Serializable(), System.Runtime.InteropServices.ProgId("Lots_NET.Lots")> _
Public Class Lots
    Implements IEnumerable
    ''' <summary>
    ''' Keyed by the lot number passed to AddLot or CloneHelper; positions are 1-based, which the
    ''' For loops below rely on.
    ''' </summary>
    Private m_colLots As Collection
    Private m_HasChanged As Boolean
    Const MODNAME As String = "Lots"

    ''' <summary>
    ''' Holds lots taken out by Remove until ResetDeleted swaps in an empty collection.
    ''' </summary>
    Private m_DeletedItems As Collection

    Private mParent As FillBin

    Public Property Parent() As FillBin
        Get
            Return mParent
        End Get
        Set(ByVal Val As FillBin)
            mParent = Val
        End Set
    End Property

    Friend ReadOnly Property DeletedItems() As Collection
        Get
            Return m_DeletedItems
        End Get
    End Property

    ''' <summary>
    ''' Collection.Item chooses by runtime type, so an Integer 2 returns the second lot while the
    ''' String "2" is looked up as a key.
    ''' </summary>
    Default Public ReadOnly Property Lot(ByVal LotNo As Object) As Lot
        Get
            Return CType(m_colLots.Item(LotNo), Lot)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_colLots.Count
        End Get
    End Property

    Public Property HasChanged() As Boolean
        Get
            ' Returns True if this collection or any lot is flagged; when none is, the getter ends
            ' without a Return and yields the default False.
            If m_HasChanged Then
                Return True
            Else
                Dim L As Lot
                Dim i As Integer
                For i = 1 To Me.Count
                    L = Me.Lot(i)
                    If L.HasChanged Then
                        Return True
                    End If
                Next i
            End If
        End Get
        Set(ByVal Val As Boolean)
            ' Setting also overwrites each lot's own flag, so assigning False clears every pending
            ' lot change as well.
            m_HasChanged = Val
            Dim i As Integer
            Dim L As Lot
            For i = 1 To Me.Count
                L = Me.Lot(i)
                L.HasChanged = Val
            Next i
        End Set
    End Property

    Public ReadOnly Property Quantity() As Double
        Get
            Dim L As Lot
            Dim Total As Double
            For Each L In Me
                Total += L.Quantity
            Next
            Return Total
        End Get
    End Property

    ''' <summary>
    ''' Linear search on LotSer that returns the 1-based position, e.g. lots A, B with LotNo "B"
    ''' gives 2; with no match the getter falls through to the Integer default 0.
    ''' </summary>
    Public ReadOnly Property Row(ByVal LotNo As String) As Integer
        Get
            Dim iTotalLots As Integer
            Dim L As Lot
            Dim i As Integer

            iTotalLots = Me.Count
            For i = 1 To iTotalLots
                L = CType(m_colLots.Item(i), Lot)
                If L.ItemLot.LotSer = LotNo Then
                    Return CType(i, Integer)
                End If
            Next
        End Get
    End Property

    Friend Sub ResetDeleted()
        m_DeletedItems = Nothing
        m_DeletedItems = New Collection
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Yields the Lot objects in insertion order, which Quantity and RemoveAll walk with For
        ' Each.
        Return m_colLots.GetEnumerator()
    End Function


    Private Sub Class_Initialize_Renamed()
        m_colLots = New Collection
        m_DeletedItems = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        m_colLots = Nothing
        m_DeletedItems = Nothing
    End Sub

#Region "methods"
    Public Function AddLot(ByRef LotNo As String, Optional ByRef Descrip As String = "", Optional ByRef Expiry As Date = Nothing, Optional ByRef Qty As Double = 0, Optional ByRef PartOf As String = "", Optional ByRef Cust1 As String = "", Optional ByRef Cust2 As String = "", Optional ByRef Cust3 As String = "", Optional ByRef Cust4 As String = "", Optional ByRef Cust5 As String = "", Optional ByRef LoadDetailsFromDB As Boolean = False, Optional ByRef CheckDups As Boolean = True, Optional ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByRef Tran As SqlClient.SqlTransaction = Nothing) As Lot
        Dim objShare As Object, sql As SQLHelper, oLot As Lot, DS As DataSet

        ' Parent.Parent.Parent must be set before AddLot is called, since the session lookup and
        ' ItemID both go through that chain.
        objShare = App.Sessions.Item(Parent.Parent.Parent.TicketField).ObjShare
        'If the fill line is readonly abort
        If modShared.FillLineIsReadOnly(objShare, Parent.Parent.Parent) And objShare.IsLoaded Then Call modErrorHandler.RaiseError(527, MODNAME & ":AddLot", "")

        sql = New SQLHelper
        oLot = New Lot

        With oLot
            .Parent = Me
            With .ItemLot
                If objShare.IsLoaded Then
                    .IsLoaded = True
                End If

                .LotSer = LotNo
                .ItemID = Parent.Parent.Parent.ItemID
                ' The first matching row supplies the description and expiry; when no row matches,
                ' expiry is today plus the DefaultExpiryDays preference (0 when absent), e.g. 30
                ' gives a date thirty days ahead.
                If LoadDetailsFromDB Then
                    DS = sql.GetDataSet("select * from tblItem_LotSer where ItemID = " & .ItemID & " and LotSer=" & modShared.FixField(.LotSer, NCDataTypes.NCFieldType.ncString), Conn, Tran, Nothing, True)
                    If DS.Tables(0).Rows.Count > 0 Then
                        .Descrip = Nlz(DS.Tables(0).Rows(0)("Description"), "")
                        .Expiry = Nlz(DS.Tables(0).Rows(0)("Expiry"), Date.Now)
                        ' In parentheses the lot's object is passed by value: no write-back through the ItemLot setter.
                        Call App.CustomFields.LoadValues(DS, .CustomFieldTable, (oLot.ItemLot))
                    Else
                        .Expiry = Date.Now.AddDays(CDbl(App.CompanyPrefs("DefaultExpiryDays", 0)))
                    End If
                    DS = Nothing
                Else
                    ' Without a database load the caller's values are used, expiry always comes
                    ' from DefaultExpiryDays, and all five custom fields are written even when
                    ' blank.
                    .Descrip = Descrip
                    .Expiry = Date.Now.AddDays(CDbl(App.CompanyPrefs("DefaultExpiryDays", 0)))

                    'from UI
                    .CustomField("LotSerCust1") = Cust1
                    .CustomField("LotSerCust2") = Cust2
                    .CustomField("LotSerCust3") = Cust3
                    .CustomField("LotSerCust4") = Cust4
                    .CustomField("LotSerCust5") = Cust5
                End If
                .IsLotEntry = True
            End With

            ' A Double in a condition is True when nonzero, so Qty 0 leaves the lot's quantity as
            ' it is while 2.5 sets it to 2.5.
            If Qty Then
                .Quantity = Qty
            End If

            ' With no Descrip argument the comment falls back to the item lot description, which a
            ' database load may have filled.
            If Descrip = "" Then
                .Comment = .ItemLot.Descrip
            Else
                .Comment = Descrip
            End If

            .PartOf = PartOf
        End With

        ' A duplicate key makes Collection.Add fail; the error is caught, the connection is closed
        ' and error 530 is raised instead.
        On Error Resume Next
        m_colLots.Add(oLot, LotNo)
        If Err.Number Then
            On Error GoTo 0
            sql.CloseConnection()
            Call modErrorHandler.RaiseError(530, MODNAME & ":AddLot", "")
        Else
            oLot.ItemLot.IsLoaded = True
            On Error GoTo 0
        End If
        sql.CloseConnection()
        AddLot = oLot
        oLot = Nothing
        ' Lots added before objShare reports loaded leave the collection's flag untouched.
        If objShare.IsLoaded Then
            m_HasChanged = True
        End If
    End Function


    Public Sub Remove(ByRef LotNo As String)
        Dim oLot As Lot
        ' The lot is fetched before removal so it can go to the deleted list; an unknown key fails
        ' at this lookup.
        oLot = Me.Lot(LotNo)
        m_colLots.Remove(LotNo)

        'If the last lot ser is deleted....force setting of SETQTY
        If Me.Count = 0 Then
            Parent.QuantitySave = 0
        End If

        m_DeletedItems.Add(oLot)

        m_HasChanged = True
    End Sub

    Public Sub RemoveAll()
        Dim L As Lot
        For Each L In Me
            With L
                Remove(.ItemLot.LotSer)
            End With
        Next L
    End Sub

    Public Function GetNextSeqNo(Optional ByRef sLotSer As String = "") As Lot
        Dim bHasTranType As Boolean
        GetNextSeqNo = Nothing
        On Error Resume Next
        ' Any error while walking the five-level parent chain is swallowed, leaving bHasTranType
        ' False.
        bHasTranType = IsReference(Parent.Parent.Parent.Parent.Parent)
        On Error GoTo 0
        If modShared.IsCheckAvailableTranType(1, Parent.Parent.Parent.Parent.Parent, bHasTranType) Then Call modErrorHandler.RaiseError(521, MODNAME & ":GetNextSeqNo", "")
        Dim sLot As String = modShared.NextSeqNo(NCDataTypes.SeqTypes.Lot, sLotSer, Parent.Parent.Parent.ItemID, 0)
        ' An empty sequence number returns Nothing; otherwise the new lot is added with quantity
        ' 1.
        If sLot <> "" Then
            GetNextSeqNo = Me.AddLot(sLot, "")
            GetNextSeqNo.Quantity = 1
        End If
    End Function

    Public Function ValidatePartOf() As Boolean
        Dim Lo As Lot, i As Integer
        ValidatePartOf = True
        ' The check is skipped when ShowLotSerPartOf is off; the preference defaults to True.
        If Not CType(App.CompanyPrefs("ShowLotSerPartOf", True), Boolean) Then Exit Function
        For i = 1 To Count
            Lo = Lot(i)
            ' Raises on the first lot with an empty PartOf, so when the function returns at all it
            ' returns True; the message is the lot number followed by resource text str542.
            If Lo.PartOf = "" Then
                Call RaiseError(542, "Lots:ValidatePartOf", Lo.ItemLot.LotSer & "-" & My.Resources.ResourceManager.GetString("str" & CStr(542)))
            End If
        Next
    End Function

#End Region

    ''' <summary>
    ''' Adds an existing lot under the given key with none of AddLot's setup or duplicate handling,
    ''' so a duplicate key surfaces as the Collection error.
    ''' </summary>
    Friend Sub CloneHelper(ByRef sIndex As String, ByRef L As Lot)
        m_colLots.Add(L, sIndex)
    End Sub

    Public Function Exists(ByRef Lot As String) As Boolean
        Exists = m_colLots.Contains(Lot)
    End Function

    Public Sub ReplaceItem(ByRef OldValue As Object, ByRef NewValue As Object)
        Dim L As Lot
        ' Equal values mean there is nothing to do; a new value already in use raises 530 before
        ' anything is removed.
        If OldValue = NewValue Then Exit Sub
        If Me.Exists(CStr(NewValue)) Then
            Call RaiseError(530, "Lots:AddLot", "")
        End If
        ' If the old key is absent, a fresh lot with quantity 1 is created instead of failing.
        If Me.Exists(CStr(OldValue)) Then
            L = Me.Lot(CStr(OldValue))
            m_colLots.Remove(CStr(OldValue))
        Else
            L = New Lot
            L.Parent = Me
            L.Quantity = 1
        End If
        L.ItemLot.LotSer = NewValue
        ' Removing and re-adding puts the renamed lot at the end, so its 1-based position changes.
        Me.CloneHelper(L.ItemLot.LotSer, L)
        L = Nothing
    End Sub
End Class
