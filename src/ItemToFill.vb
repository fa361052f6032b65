Option Explicit On


''' <summary>
''' One order line. Qty is the amount ordered, and ItemLocations holds the amount allocated at each
''' location.
''' </summary>
Public Class ItemToFill
    Const MODNAME As String = "ItemToFill"
    Private mDisplayOrder As String
    Private mID As String
    Private mName As String
    Private mIsPart As Boolean
    Private mItemLocs As ItemLocationsToFill
    Private mQty As Double
    Private mQtyAllocated As Double
    Private m_ConvRate As Double
    Private mParent As ItemsToFill
    'added this since the CompanyPrefs query was expensive when 
    'ItemLocation::Allocate ran over a long set of lines
    Private bDenyMorethanOrdered As Boolean
    Friend Property Parent() As ItemsToFill
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ItemsToFill)
            mParent = Value
        End Set
    End Property
    Public ReadOnly Property ItemLocations() As ItemLocationsToFill
        Get
            ItemLocations = mItemLocs
        End Get
    End Property
    Friend Property ConversionRate() As Double
        Get
            ConversionRate = m_ConvRate
        End Get
        Set(ByVal Value As Double)
            m_ConvRate = Value
        End Set
    End Property
    Public Property IsPart() As Boolean
        Get
            IsPart = mIsPart
        End Get
        Set(ByVal Value As Boolean)
            mIsPart = Value
        End Set
    End Property
    Public Property DisplayOrder() As String
        Get
            DisplayOrder = mDisplayOrder
        End Get
        Set(ByVal Value As String)
            mDisplayOrder = Value
        End Set
    End Property
    Public Property ID() As String
        Get
            ID = mID
        End Get
        Set(ByVal Value As String)
            mID = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property
    Public Property Qty() As Double
        Get
            Qty = mQty
        End Get
        Set(ByVal Value As Double)
            mQty = Value
        End Set
    End Property
    ''' <summary>
    ''' Sum of the location quantities, e.g. 2 at one location and 3 at another gives 5.
    ''' </summary>
    Public Property Allocated() As Double
        Get
            Dim dblAmt As Double
            Dim obj As ItemLocationToFill

            For Each obj In mItemLocs
                dblAmt += obj.Qty
            Next obj
            Allocated = dblAmt

        End Get
        Set(ByVal Value As Double)
            If Value > Qty And bDenyMorethanOrdered Then
                Throw New System.Exception("Quantity shipped exceeds quantity ordered.")
            End If


            Dim LocID As Integer
            ' The location comes from the order's ShipFromID, then a nonzero filter LocationID,
            ' then 10. Allocation is not restricted to it.
            If Parent.Parent.ShipFromID = 0 Then

                If Parent.Parent.Parent.Filter_Renamed.LocationID Then
                    LocID = Parent.Parent.Parent.Filter_Renamed.LocationID
                Else
                    LocID = 10
                End If
            Else
                LocID = CInt(Parent.Parent.ShipFromID)
            End If


            Allocate(Value, LocID) 'call into locaiton priority allocator
        End Set
    End Property
    Private Sub Class_Initialize_Renamed()
        mItemLocs = New ItemLocationsToFill
        mItemLocs.Parent() = Me
        ' Read once per item, so a later preference change does not affect existing items.
        bDenyMorethanOrdered = GetCompanyPref("DenyMoreThanOrdered", "")
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        mItemLocs = Nothing
    End Sub

    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub


    Public Sub AllocateByLocation(ByRef value As Double, ByRef lLocID As Integer, Optional ByRef SplitLines As Boolean = False)
        'moved raising of the error to here, so it isn't raised repeatedly in ItemLocations::Allocate
        If value > Qty And bDenyMorethanOrdered Then
            Throw New Exception("Quantity shipped exceeds quantity ordered.")
        End If
        ' The limit is checked here once, then allocation is restricted to lLocID.
        Allocate(value, lLocID, True, SplitLines)
    End Sub


    ''' <summary>
    ''' Qty here is the amount to allocate and hides the property; Me.Qty is the amount ordered.
    ''' Because it is ByRef, the caller's variable is capped at the ordered amount when it exceeds
    ''' it.
    ''' </summary>
    Friend Sub Allocate(ByRef Qty As Double, ByRef lLocID As Integer, Optional ByRef RestrictToLocation As Boolean = False, Optional ByRef SplitLines As Boolean = False)
        Dim dblLocationRemainder As Double
        If SplitLines And lLocID <> 0 Then
            'Have to split off the amount at this docLocation.

            If Qty >= Me.Qty Then
                Qty = Me.Qty 'Allocate the full doc
                ' -1 tells ResetLocs to reset every location instead of shaving the others.
                dblLocationRemainder = -1
            Else
                If ItemLocations.Contains(CStr(lLocID)) Then
                    'If we odered 5 each then there is only one dbLine is the DB
                    'and we pass in 3 we will end up splitting of a third of this dbLine
                    'If this line has been scanned or shaved since page load the actual amount
                    'allocated might not equal 5 even though the navseq thinks it did.
                    'We handle that by seeing if the difference exceeds our specified change.  If the original allocation + amount changing
                    'exceeds what's needed then we haven't really changed enough to split the line.
                    If Me.Qty < (Me.Allocated - ItemLocations.Item(lLocID).Qty + Qty) Then
                        dblLocationRemainder = Qty - ItemLocations.Item(lLocID).Qty
                    End If
                Else
                    ' Example: ordered 5, allocated 5 elsewhere, Qty 3. Since 5 < 8, 3 - (5 - 5) =
                    ' 3 is shaved.
                    If Me.Qty < (Me.Allocated + Qty) Then
                        dblLocationRemainder = (Qty - (Me.Qty - Me.Allocated))
                    End If

                End If

            End If

        End If
        ' Nothing is done when the target quantity is already in place.
        If RestrictToLocation Then
            If ItemLocations.Contains(CStr(lLocID)) Then
                If Qty = ItemLocations.Item(CStr(lLocID)).Qty Then
                    Exit Sub
                End If
            End If
        Else
            If Qty = Me.Allocated Then Exit Sub
        End If

        ' Gives earlier allocations back to Availability before the new amount is spread.
        ResetLocs(SplitLines, dblLocationRemainder, lLocID)
        Dim QtyNeeded As Double


        QtyNeeded = Qty
        If Not IsPart Then 'It not a part do not allocate but put in the requested location
            Dim itmLL As ItemLocationToFill
            itmLL = ItemLocations.AddItem(lLocID)
            ' No stock check is made for a non-part.
            itmLL.Qty = QtyNeeded



        Else
            Dim Item As AvailableItem
            If Parent.Parent.Parent.Availability.Contains(ID) Then
                'Item was already in the order, let's add any avail locs
                Item = Parent.Parent.Parent.Availability.Item(ID)
                ' An item with no known locations gets the requested one, so the loop has
                ' somewhere to look.
                If Item.Locations.Count() = 0 Then
                    Item.Locations.AddLocation(lLocID)
                End If
                If QtyNeeded > 0 Then
                    Dim Loc As AvailableLocation
                    Dim DifOfAvailSubAllocated As Double
                    Dim ItemLoc As ItemLocationToFill
                    'ok we have qty left to alloc
                    For Each Loc In Item.Locations

                        ' With a ShipFromID only that location is used. Otherwise any location is
                        ' used, or only lLocID when restricted.
                        If (Parent.Parent.ShipFromID <> 0 And Loc.LocationID = CDbl(Parent.Parent.ShipFromID)) Or (Parent.Parent.ShipFromID = 0 And (RestrictToLocation = False Or (RestrictToLocation = True And lLocID = Loc.LocationID))) Then
                            'This location should be allocated first
                            'let see if we have any avial at this location
                            DifOfAvailSubAllocated = Loc.Qty - Loc.QtyAllocated
                            If DifOfAvailSubAllocated > 0 Then
                                'there is some stock at this location, let's allocate it
                                If ItemLocations.Contains(CStr(Loc.LocationID)) Then
                                    ItemLoc = ItemLocations.Item(CStr(Loc.LocationID))
                                Else
                                    ItemLoc = ItemLocations.AddItem(Loc.LocationID)
                                End If
                                ' Takes the smaller of need and free stock. Example: need 7, stock
                                ' 10 with 6 allocated gives 4, leaving 3.
                                If QtyNeeded > DifOfAvailSubAllocated Then
                                    ItemLoc.Qty = DifOfAvailSubAllocated
                                Else
                                    ItemLoc.Qty = QtyNeeded
                                End If
                                Loc.QtyAllocated = Loc.QtyAllocated + ItemLoc.Qty
                                QtyNeeded = QtyNeeded - ItemLoc.Qty
                                If QtyNeeded = 0 Then Exit Sub
                            End If
                        End If

                    Next
                End If

            Else
                ' The first time an item is seen it is registered at lLocID, but nothing is
                ' allocated on this call.
                Item = Parent.Parent.Parent.Availability.AddItem(ID)
                'just put the item in at the given location, our default
                'if there is none given.
                Item.Locations.AddLocation(lLocID)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Gives allocated stock back to Availability. With SplitLines and a remainder other than -1,
    ''' the other locations are shaved in collection order and the list is kept. Otherwise every
    ''' location is reset and the list is replaced.
    ''' </summary>
    Private Sub ResetLocs(Optional ByRef SplitLines As Boolean = False, Optional ByRef QtyToDeAllocated As Double = 0, Optional ByRef LocID As Integer = 0)
        Dim Item As AvailableItem
        Dim Loc As AvailableLocation
        Dim ItemLoc As ItemLocationToFill
        Dim Remove As Boolean

        If ItemLocations.Count = 0 Then Exit Sub
        If Parent.Parent.Parent.Availability.Contains(ID) Then
            Item = Parent.Parent.Parent.Availability.Item(ID)
            'go through the locations
            For Each ItemLoc In ItemLocations
                ' Locations unknown to Availability are neither reset nor shaved.
                If Item.Locations.Contains(CInt(ItemLoc.LocationID)) Then
                    Loc = Item.Locations.Location(ItemLoc.LocationID)

                    'Now, if we are in this part of allocate because of a function call to allocateByLocation
                    'we should be allowed to reach into other locations alread marked, and shave off some amount
                    If SplitLines And LocID <> ItemLoc.LocationID And QtyToDeAllocated <> -1 Then
                        'in this case we can't just reset... well actually we could but bad things happen for unallocated items
                        'so we will have to shave instead
                        If QtyToDeAllocated > 0 Then
                            ' Example: a remainder of 3 over locations holding 1 and 4 leaves the
                            ' first at 0 and the second at 2.
                            If QtyToDeAllocated > ItemLoc.Qty Then
                                'If we odered 5 each but there is a pick list with 1 each on three locations and the current 
                                'pick list is trying to scan a fourth location with no stock we need to prevent the following 
                                'from forever freeing inventory and moving it after split line
                                QtyToDeAllocated = QtyToDeAllocated - ItemLoc.Qty
                                Loc.QtyAllocated = Loc.QtyAllocated - ItemLoc.Qty
                                ItemLoc.Qty = 0
                            Else
                                Loc.QtyAllocated = Loc.QtyAllocated - QtyToDeAllocated
                                ItemLoc.Qty = ItemLoc.Qty - QtyToDeAllocated
                                QtyToDeAllocated = 0
                            End If
                        End If
                        ' Any location that reaches this branch keeps the list, even one left
                        ' unchanged after the remainder hit 0.
                        Remove = True
                    Else
                        'Reset
                        Loc.QtyAllocated = Loc.QtyAllocated - ItemLoc.Qty
                        ItemLoc.Qty = 0
                    End If


                End If
            Next

        End If

        If Not Remove Then
            'Clear
            mItemLocs = Nothing
            mItemLocs = New ItemLocationsToFill
            mItemLocs.Parent() = Me
        End If
        ItemLoc = Nothing
        Item = Nothing
        Loc = Nothing
    End Sub

End Class
