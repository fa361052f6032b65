' Holds the line items of one session's fill transaction in a VB Collection, with a second
' Collection of removed lines that carried a nonzero Index. The constructor binds the object to a
' live session ticket. Most members then fetch that session's shared object on each call and read
' its TranType. When FillLineTranTypeException accepts that type, lines are keyed by CStr(ItemID)
' and the Index arguments mean ItemID; otherwise they are 1-based positions. AddLine and
' DeleteLine apply read-only and preference rules and set m_HasChanged, VerifyQuantity checks
' stock through AvailableItems, and UpdatePrevQty resets the quantity baselines.
Imports System.Runtime.InteropServices
<ProgId("FillLineItems_NET.FillLineItems"), Serializable()> Public Class FillLineItems : Implements IEnumerable
    Private Const MODNAME As String = "Filllineitems"

    ''' <summary>
    ''' Lines in insertion order, 1-based. In keyed mode the key is the ItemID string, so a second
    ''' line with the same ItemID cannot be added.
    ''' </summary>
    Private m_Items As Collection
    ''' <summary>
    ''' Lines removed by DeleteLine whose Index was nonzero; ClearDeletedItems and ResetDeleted both
    ''' replace it with an empty Collection.
    ''' </summary>
    Private m_DeletedItems As Collection
    ''' <summary>
    ''' Collection-level flag set when AddLine or DeleteLine succeeds; HasChanged combines it with
    ''' each line's own flag.
    ''' </summary>
    Private m_HasChanged As Boolean
    Private m_Parent As Object
    Private m_Ticket As String
    Private mobjPrefs As CompanyPreference
    Private mobjFlds As CustomFields
    Private objUser As User
#Region " Public Properties "
    Public ReadOnly Property TicketField() As String
        Get
            Return m_ticket
        End Get
    End Property

    Public ReadOnly Property objprefs() As CompanyPreference
        Get
            Return mobjPrefs
        End Get
    End Property

    Public ReadOnly Property objflds() As CustomFields
        Get
            Return mobjFlds
        End Get
    End Property

#End Region

    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        ' The ticket must already be in App.Sessions, because every later lookup of the shared
        ' object uses it.
        If App.Sessions.Contains(Ticket) = False Then Throw New System.Exception("Session expired.")
        m_Ticket = Ticket
        Dim ObjShare As SessionObjects
        ObjShare = App.Sessions.Item(TicketField)

        objUser = ObjShare.objUser

        mobjPrefs = CoPrefs
        mobjFlds = CustFlds
        ' Creates both collections; Add, DeleteLine and enumeration would fail on Nothing without
        ' this call.
        Class_Initialize_Renamed()

    End Sub

    Friend Function ClearDeletedItems() As Boolean

        m_DeletedItems = Nothing
        m_DeletedItems = New Collection
    End Function
    ''' <summary>
    ''' With every Index at zero, DeleteLine afterwards records none of these lines in DeletedItems.
    ''' </summary>
    Public Sub ClearIndex()
        Dim li As FillLineItem

        For Each li In Me
            li.Index = 0
        Next

    End Sub


    Public Property Parent() As Object
        Get
            Parent = m_Parent
        End Get
        Set(ByVal RHS As Object)

            m_Parent = RHS
        End Set
    End Property

    Friend ReadOnly Property DeletedItems() As Collection
        Get
            DeletedItems = m_DeletedItems
        End Get
    End Property

    Friend ReadOnly Property colItems() As Collection
        Get
            colItems = m_Items
        End Get
    End Property

    ''' <summary>
    ''' In keyed mode, Item(42) returns the line whose ItemID is 42, not the 42nd line; otherwise it
    ''' is the 1-based position. The Collection throws when the key or position is absent.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As FillLineItem
        Get
            Dim ObjShare As Object = App.Sessions.Item(TicketField).ObjShare
            With ObjShare
                'this code does'nt throw an error
                'that code bypass transactypes for orders
                If modShared.FillLineTranTypeException(.TranType) Then
                    Return CType(m_Items.Item(CStr(Index)), FillLineItem)
                Else
                    Return CType(m_Items.Item(Index), FillLineItem)
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' The Collection's Integer count is narrowed to Short.
    ''' </summary>
    Public ReadOnly Property Count() As Short
        Get
            Count = m_Items.Count
        End Get
    End Property

    Public Property HasChanged() As Boolean
        Get
            ' True if the collection's own flag or any line's flag is set; the loop stops at the
            ' first changed line.
            HasChanged = m_HasChanged
            If HasChanged Then Return True
            Dim i As FillLineItem
            For Each i In Me
                If i.HasChanged Then Return True
            Next

        End Get
        Set(ByVal RHS As Boolean)
            Dim i As FillLineItem

            ' Setting the value pushes it into every line, so setting False clears all line flags
            ' as well.
            m_HasChanged = RHS
            For Each i In Me
                i.HasChanged = RHS
            Next
        End Set
    End Property

    ''' <summary>
    ''' Always scans by position, whatever the mode, and returns the 1-based row of the first line
    ''' with that ItemID, or 0 when none matches.
    ''' </summary>
    Public ReadOnly Property Row(ByVal ItemID As Integer) As Integer
        Get
            Dim li As FillLineItem
            Dim i As Integer
            Dim BC As Integer
            BC = m_Items.Count
            For i = 1 To BC
                li = m_Items.Item(i)
                Select Case li.ItemID
                    Case ItemID
                        Row = i
                        Exit For
                End Select
            Next

        End Get
    End Property

    ''' <summary>
    ''' True when any line has a nonzero BackOrder, negative values included; False for an empty
    ''' collection.
    ''' </summary>
    Public ReadOnly Property HasBackOrder() As Boolean
        Get
            Dim li As FillLineItem
            For Each li In Me
                If li.BackOrder <> 0 Then
                    HasBackOrder = True
                    Exit For
                End If
            Next
        End Get
    End Property

    ''' <summary>
    ''' True when any line has a nonzero Quantity; False for an empty collection.
    ''' </summary>
    Public ReadOnly Property HasQuantity() As Boolean
        Get
            Dim li As FillLineItem
            For Each li In Me
                If li.Quantity <> 0 Then
                    HasQuantity = True
                    Exit For
                End If
            Next
        End Get
    End Property

    Friend Sub ResetDeleted()
        m_DeletedItems = Nothing
        m_DeletedItems = New Collection
    End Sub

    Public Function DeleteLine(ByRef Index As Integer) As Boolean
        Dim ObjShare As Object = App.Sessions.Item(TicketField).ObjShare
        Dim ps As AssignProcessTime
        Dim li As FillLineItem
        With ObjShare
            ' Refuses with error 527 only when the line is read-only and the session is loaded.
            ' Item(Index) is read before that test, so a missing index raises the Collection's
            ' error instead of 527.
            If Not (modShared.FillLineIsReadOnly(ObjShare, Item(Index)) And .IsLoaded) Then
                li = Item(Index)
                'this code does'nt throw an error
                'that code bypass transactypes for orders
                If modShared.FillLineTranTypeException(.TranType) Then
                    m_Items.Remove(CStr(Index))
                Else
                    m_Items.Remove(Index)
                End If

                ' After the removal, with CountPckgOnShip on (default True), the package count is
                ' recomputed from the session's LineItems. A transfer writes NumOfPackages and a
                ' shipment writes Packages, so remaining quantities of 3 and 2 give 5.
                If CBool(objprefs.GetValue("CountPckgOnShip", True)) And (.TranType = NCDataTypes.NC_TranType.NC_TranType_Shipping Or .TranType = NCDataTypes.NC_TranType.NC_TranType_Transfer) Then

                    If .TranType = NCDataTypes.NC_TranType.NC_TranType_Transfer Then
                        .NumOfPackages = .LineItems.TotalQuantity
                    Else : .Packages = .LineItems.TotalQuantity
                    End If
                End If

                'if it's a process then
                'wipe out the CostingItemID if it's this item
                If TypeName(m_Parent) = "WOProcess" Then
                    ' A WOProcess parent's time entries that point at the removed item have their
                    ' CostingItemID reset to 0.
                    For Each ps In m_Parent.AssignedTime.Times
                        If ps.CostingItemID = li.ItemID Then
                            ps.CostingItemID = 0
                        End If
                    Next
                End If
                ' Only lines with a nonzero Index are kept for DeletedItems; lines with Index 0
                ' are simply dropped.
                If li.Index <> 0 Then
                    m_DeletedItems.Add(li)
                    m_HasChanged = True
                End If
            Else
                Call modErrorHandler.RaiseError(527, MODNAME & ":DeleteLine", "")
            End If
        End With
    End Function

    Private Sub Class_Initialize_Renamed()
        m_Items = New Collection
        m_DeletedItems = New Collection
    End Sub

    Public Function AddLine(Optional ByRef ItemID As Integer = 0, Optional ByRef Desc As String = "", Optional ByRef Qty As Double = 0, Optional ByRef Price As Double = 0, Optional ByVal StyleMatrixID As Long = 0, Optional ByRef Before As Integer = 0, Optional ByVal IgnoreAddToOrder As Boolean = False, Optional ByVal AliasPartNoID As Long = 0) As FillLineItem
        Dim NewItem As FillLineItem
        Dim lngCustomer, lngVendor As Integer
        Dim ObjShare As Object = App.Sessions.Item(TicketField).ObjShare

        With ObjShare
            ' With a Parent set, both values are fixed at 1; otherwise customer tran types take
            ' the session's Customer, and the remaining non-exception types take its Vendor.
            If Parent IsNot Nothing Then
                lngCustomer = 1
                lngVendor = 1
            Else
                If modShared.IsCustomerTranType(.TranType) Then
                    lngCustomer = CInt(.Customer)
                    lngVendor = 1
                Else
                    'this code does'nt throw an error
                    'that code bypass transactypes for orders
                    If Not modShared.FillLineTranTypeException(.TranType) Then
                        lngCustomer = CInt(.Vendor)
                        lngVendor = 1
                    End If
                End If
            End If

            NewItem = New FillLineItem(Me)
            If Parent IsNot Nothing Then
                NewItem.Parent = Me
            End If
            With NewItem
                ' The rules are checked only for a loaded session and before any field is
                ' assigned, so a refused add leaves the collection untouched.
                If ObjShare.IsLoaded Then
                    If modShared.FillLineIsReadOnly(ObjShare, NewItem) Then
                        Call modErrorHandler.RaiseError(527, MODNAME & ":AddLine", "")
                    End If

                    ' DenyMoreThanOrdered blocks adding to a shipment once any line carries an
                    ' order reference, unless IgnoreAddToOrder is set. The bill rule applies only
                    ' when this collection is the session's main LineItems.
                    If (Not IgnoreAddToOrder And CBool(objprefs.GetValue("DenyMoreThanOrdered", False))) And ObjShare.TranType = NCDataTypes.NC_TranType.NC_TranType_Shipping And Me.ItemsHaveSalesOrders Then
                        Call modErrorHandler.RaiseError(527, MODNAME & ":AddLine", "Can only add items that were ordered")
                    ElseIf (CBool(objprefs.GetValue("DenyReceivingMoreThanOrdered", False))) And ObjShare.TranType = NCDataTypes.NC_TranType.NC_TranType_Bill And Me.ItemsHaveSalesOrders Then
                        If ObjShare.LineItems Is Me Then
                            Call modErrorHandler.RaiseError(527, MODNAME & ":AddLine", "Can only add items that were ordered")
                        End If
                    End If

                End If

                .AliasPartNoID = AliasPartNoID

                If ItemID <> 0 Then
                    ' bAddingLine is True only for the ItemID assignment and is restored right
                    ' after it.
                    bAddingLine = True
                    .ItemID = ItemID
                    bAddingLine = False
                End If

                ' Fields are assigned only for nonzero or non-empty arguments, so the line's own
                ' defaults stay in place otherwise.
                If Qty <> 0 Then
                    .Quantity = Qty
                End If

                If Desc <> "" Then
                    .Description = Desc
                End If

                If Price <> 0 Then
                    .Price = Price
                End If

                If StyleMatrixID <> 0 Then
                    .StyleMatrixID = StyleMatrixID
                    ' Runs after Price is assigned and passes the session's exchange rate along
                    ' with the tran type.
                    Call modShared.GetStyleMatrixPriceCost(NewItem, CType(ObjShare.TranType, NCDataTypes.NC_TranType), StyleMatrixID, ObjShare.FX.ExchangeRate)
                End If

            End With

            ' Errors from Collection.Add, such as a duplicate ItemID key, are caught here and
            ' raised again as error 530; m_HasChanged is set only when the add succeeds.
            On Error Resume Next
            'this code does'nt throw an error
            'that code bypass transactypes for orders
            If modShared.FillLineTranTypeException(.TranType) Then
                ' In keyed mode Before is read as the ItemID key of the line to insert ahead of;
                ' otherwise it is a 1-based position.
                If Before = 0 Then
                    Call m_Items.Add(NewItem, CStr(NewItem.ItemID))
                Else
                    Call m_Items.Add(NewItem, CStr(NewItem.ItemID), CStr(Before))
                End If
            Else
                If Before = 0 Then
                    Call m_Items.Add(NewItem)
                Else
                    Call m_Items.Add(NewItem, , Before)
                End If
            End If
            If Err.Number Then
                On Error GoTo 0
                Call modErrorHandler.RaiseError(530, MODNAME & ":AddItem", "")

            Else
                m_HasChanged = True

                On Error GoTo 0
            End If

            AddLine = NewItem

        End With
    End Function

    Public Function Exists(ByRef Index As Integer) As Boolean
        ' The ticket is read through Parent, so Parent must be set to an object exposing
        ' TicketField.
        Dim ObjShare As Object = App.Sessions.Item(Parent.TicketField).ObjShare
        With ObjShare

            'this code does'nt throw an error
            'that code bypass transactypes for orders
            If modShared.FillLineTranTypeException(.TranType) Then
                Return m_Items.Contains(CStr(Index))
            Else
                ' In positional mode an out-of-range index jumps to NOBother, and the function
                ' returns its default of False.
                On Error GoTo NOBother
                If TypeName(m_Items.Item(Index)) <> "" Then
                    Return True
                End If

NOBother:
            End If
        End With
    End Function
    Friend Overloads Sub Add(ByRef i As FillLineItem, Optional ByRef sKey As String = "", Optional ByVal sBefore As String = "", Optional ByVal bRemoveParent As Boolean = True)
        ' Like Exists, this needs Parent to supply TicketField.
        With App.Sessions.Item(CType(Parent, Object).TicketField).ObjShare
            'this code does'nt throw an error
            'that code bypass transactypes for orders
            If modShared.FillLineTranTypeException(.TranType) Then
                If sBefore = "" Then
                    Call m_Items.Add(i, CStr(i.ItemID))
                Else
                    Call m_Items.Add(i, CStr(i.ItemID), sBefore)
                End If
            Else
                If sKey <> "" Then
                    Call m_Items.Add(i, sKey)
                Else
                    Call m_Items.Add(i)
                End If
            End If

            ' By default the line's Parent is cleared after it is stored.
            If bRemoveParent Then i.Parent = Nothing

        End With
    End Sub

    ''' <summary>
    ''' True when any line has a nonzero OrderRef.DocNo; AddLine uses it to decide whether the
    ''' order-only preferences apply.
    ''' </summary>
    Private Function ItemsHaveSalesOrders() As Boolean

        Dim LI As FillLineItem
        For Each LI In Me
            If LI.OrderRef.DocNo <> 0 Then
                Return True
            End If
        Next

    End Function
    ''' <summary>
    ''' Checks every line against the stock at LocationID measured as CheckWhat, each line's change
    ''' since load signed by LineFactor (FillLineItem.VerifyQuantity). The messages of all lines come
    ''' back in ErrorText when ReturnError is set; otherwise they raise error 551.
    ''' </summary>
    Public Sub VerifyQuantity(ByVal LocationID As Integer, ByVal LineFactor As Short, ByVal CheckWhat As NCDataTypes.NC_CheckQtyType,
                              ByVal CheckLocOrBinIsAvailable As Boolean, ByVal CheckHasChanged As Boolean,
                              Optional ByVal ReturnError As Boolean = False, Optional ByRef ErrorText As String = "")
        Dim Loc As New Location(TicketField, objprefs, objflds)
        Loc.Load(LocationID)
        Dim AIs As New AvailableItems(TicketField, objflds, objprefs)
        ' Availability for all lines is loaded at once, as of the session's transaction date.
        ' FillsOrders is True when any line references a sales order.
        AIs.Load_CheckQty(GetItemString(Me), CStr(LocationID), CheckWhat, GetTranSensitiveDate(App.Sessions.Item(TicketField).ObjShare, objprefs), False, 1,
                          FillsOrders:=Me.Cast(Of FillLineItem).Any(Function(l) l.OrderRef.TranType = NC_TranType.NC_TranType_SalesOrder))
        Dim sMsg As String = ""
        For Each li As FillLineItem In Me
            ' Items the load left out get an entry, and the location is added when missing, so
            ' every line is still checked.
            If Not AIs.Contains(CStr(li.ItemID)) Then AIs.AddItem(CStr(li.ItemID))
            With AIs.Item(li.ItemID).Locations
                Dim AL As AvailableLocation = If(.Contains(LocationID), .Location(LocationID), .AddLocation(LocationID))
                sMsg &= li.VerifyQuantity(AL, Loc, LineFactor, CheckWhat, CheckLocOrBinIsAvailable, CheckHasChanged)
            End With
        Next
        ' Messages from all lines are concatenated, so a single call reports every shortage.
        If sMsg = "" Then Exit Sub
        If ReturnError Then
            ErrorText = sMsg
        Else
            RaiseError(ERR_QTY_NOT_ENOUGH, "FillLineItems:VerifyQuantity", sMsg)
        End If
    End Sub

    Friend Sub Load(ByRef i As FillLineItem)
        ' Goes through Add with its defaults, so a loaded line's Parent is cleared.
        Me.Add(i)
    End Sub
    Public Function GetLineItemByOrder(ByRef OD As NCDataTypes.DependencyInfo) As FillLineItem
        Dim LI As FillLineItem
        For Each LI In Me
            ' All five fields must match; the first matching line is returned, or Nothing when
            ' none does.
            If LI.OrderRef.DocNo = OD.DocNo And LI.ItemID = OD.ItemID And LI.OrderRef.LineNo = OD.LineNo And LI.OrderRef.ShiptoID = OD.ShiptoID And LI.OrderRef.TranType = OD.TranType Then
                Return LI
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Copies each current quantity into OriginalQty at the lot, bin and line levels, so later
    ''' changes are measured from this point. With updatecost set, each line's Cost is also copied
    ''' into QuantityPer.
    ''' </summary>
    Public Sub UpdatePrevQty(Optional ByVal updatecost As Boolean = False)
        Dim i As Integer
        Dim f As Integer
        Dim FillBin As FillBin

        For i = 1 To m_Items.Count
            With CType(m_Items.Item(i), FillLineItem)
                For f = 1 To .FillBins.Count
                    FillBin = .FillBins(f)
                    Dim l As Integer
                    For l = 1 To FillBin.Lots.Count
                        With FillBin.Lots(l)
                            .OriginalQty = .Quantity
                        End With
                    Next
                    FillBin.OriginalQty = FillBin.Quantity
                Next

                .OriginalQty = .Quantity
                If updatecost = True Then
                    .QuantityPer = .Cost
                End If
            End With
        Next

    End Sub

    Public Function TotalQuantity() As Double
        Dim obj As FillLineItem

        For Each obj In Me
            ' Sums raw line quantities with no unit conversion; 0 for an empty collection.
            TotalQuantity = TotalQuantity + obj.Quantity
        Next obj

    End Function

    ''' <summary>
    ''' Stops at the first line whose QtyHasChanged is set.
    ''' </summary>
    Private Function QtyHasChanged() As Boolean
        Dim obj As FillLineItem

        For Each obj In Me
            If obj.QtyHasChanged Then
                QtyHasChanged = True
                Exit For
            End If
        Next obj
        obj = Nothing
    End Function

    Public Function TotalWeight() As Double
        Dim obj As FillLineItem

        For Each obj In Me
            ' Each line adds weight × quantity × conversion rate, so weight 2, quantity 3 and rate
            ' 12 contribute 72.
            TotalWeight = TotalWeight + (obj.SOItemInfo.Weight * obj.Quantity * obj.ConversionRate)

        Next obj

    End Function

    Public Function ItemIDExists(ByRef ItemID As Integer, Optional ByVal AliasID As Long = 0) As Integer
        Dim Obj As FillLineItem
        Dim ct As Short
        ' Returns the 1-based position, in enumeration order, of the first line with a matching
        ' ItemID, or 0 when none matches. An AliasID of 0 matches any alias; ct is a Short.
        For Each Obj In Me
            ct = ct + 1
            If (Obj.ItemID = ItemID) AndAlso (AliasID = 0 OrElse Obj.AliasPartNoID = AliasID) Then
                ItemIDExists = ct
                Exit For
            End If
        Next

    End Function

    Public Function FindDep(ByVal ItemID As Long, ByVal PONO As Long) As FillLineItem
        Dim li As FillLineItem = Nothing
        For Each li In Me
            ' Returns the first line that matches both ItemID and the order document number, or
            ' Nothing when none does.
            If li.ItemID = ItemID And li.OrderRef.DocNo = PONO Then Return li
        Next
        Return Nothing
    End Function
#Region " IEnumerable "
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates the inner Collection directly, so For Each yields lines in the same order as
        ' positional Item access.
        Return m_Items.GetEnumerator

    End Function

#End Region

End Class
