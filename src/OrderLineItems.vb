Option Explicit On

Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

''' <summary>
''' Holds the lines of one document in a 1-based Collection, and the line numbers used throughout
''' are positions in it. Lines removed after loading are queued in DeletedItems for the next save.
''' Kit lines share a KitGroupID and are removed only through DeleteKit or UpdateKit, which clear
''' that ID first.
''' </summary>
<ProgId("OrderLineItems_NET.OrderLineItems"), Serializable()> _
Public Class OrderLineItems
    Implements IEnumerable
    Private Const MODNAME As String = "OrderLineItems"
    Public m_Items As Collection
    Private m_DeletedItems As Collection
    Private m_HasChanged As Boolean
    Private m_Parent As Object
    Public m_AddingConfigBOM As Boolean

    Public myli As OrderLineItem
    Friend TicketField As String
    Private mobjPrefs As CompanyPreference
    Private mobjFlds As CustomFields
    Private objUser As User

    ''' <summary>
    ''' Removing first shifts later lines up by one, so inserting at LineNo + 1 puts the line after
    ''' its old neighbour: moving A down in A, B, C gives B, A, C. The move goes through DeleteLine,
    ''' so shipped lines and kit lines are refused there.
    ''' </summary>
    Public Sub MoveLine(ByVal MoveUp As Boolean, ByVal LineNo As Integer)
        Dim li As OrderLineItem

        'get the line to be moved
        li = m_Items.Item(LineNo)

        'and remove it from the collection
        DeleteLine(LineNo)

        'increment or decrement the lineno to add the item to
        'depending on whether moving up or down
        If MoveUp Then
            LineNo = LineNo - 1
        Else
            LineNo = LineNo + 1
        End If

        li.Parent = Me
        li.PrevLineNo = 0
        'mark that is has changed so it will be updated on the update
        '  implemented for kit maintenance updating
        li.HasChanged = True

        If LineNo < 1 Then LineNo = 1
        If LineNo > m_Items.Count Then
            m_Items.Add(li)
        Else
            m_Items.Add(li, , LineNo)
        End If
    End Sub

    Friend ReadOnly Property AddingConfigBOM() As Boolean
        Get
            AddingConfigBOM = m_AddingConfigBOM
        End Get
    End Property

    Public Property Parent() As Object
        Get
            Parent = m_Parent
        End Get
        Set(ByVal Value As Object)
            m_Parent = Value
        End Set
    End Property

    Friend ReadOnly Property DeletedItems() As Collection
        Get
            DeletedItems = m_DeletedItems
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal LineNumber As Integer) As OrderLineItem
        Get
            Item = m_Items.Item(LineNumber)
        End Get
    End Property

    Public ReadOnly Property Count() As Short
        Get
            'return the number of items in the collection
            Count = m_Items.Count
        End Get
    End Property

    ''' <summary>
    ''' True as soon as the collection's own flag is set; otherwise True when any line has changed,
    ''' and False for an empty collection.
    ''' </summary>
    Public Property HasChanged() As Boolean
        Get
            'sets hasChanged Flag to pass to the business object
            'flag is already true, no need to check the rest
            If m_HasChanged Then
                HasChanged = True
                Exit Property
            End If

            'loop to all the items and check for changes on the lines
            Dim i As Integer
            Dim li As OrderLineItem

            For i = 1 To m_Items.Count
                li = m_Items.Item(i)
                'if the item has changed, return true to determine function
                If li.HasChanged Then HasChanged = True
            Next
        End Get
        Set(ByVal Value As Boolean)
            ' Setting the flag also sets it on every line, so clearing it clears the lines too.
            m_HasChanged = Value

            'set all the items to the same hasChanged flag
            Dim i As Integer
            Dim li As OrderLineItem
            For i = 1 To m_Items.Count
                li = m_Items.Item(i)
                li.HasChanged = Value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Builds the kit for screen use. With a nonzero KitGroupID the selections are rebuilt from
    ''' this group's lines. Quantities and prices come from the lines, yes/no selections are cleared
    ''' and then included only where a line exists, and only components matched by a line stay
    ''' active.
    ''' </summary>
    Public ReadOnly Property Kit(ByVal KitGroupID As Integer, ByVal KitID As Integer) As Kit
        Get
            Dim sqlH As New SQLHelper
            Try
                'send a kit object to the screen like it was on a price reset
                Dim ks As KitSelection
                Dim oli As OrderLineItem
                Dim bomLine As OrderLineItemBomConfig
                Dim dsTmp As DataSet
                Dim i As Integer, j As Short, k As Integer
                Dim m As Integer, n As Integer, p As Integer, q As Integer

                Dim itm As New Item(CType(Parent, Object).TicketField, CType(Parent, Object).objPrefs, CType(Parent, Object).objFlds)
                itm.Load(KitID, False, False)
                Dim KitObject As Kit = itm.ItemKit
                KitObject.ForSO = True

                'only execute for lines to default the yes/no's.  This
                'lines will be the ones that we are adding from another tran
                If KitGroupID Then
                    'reset all the yes/no's
                    For i = 1 To KitObject.Components.Count
                        If KitObject.Components.Item(i).ComponentType = NCDataTypes.KitType.YesNo Then
                            For q = 1 To KitObject.Components.Item(i).Selections.Count
                                KitObject.Components.Item(i).Selections.Item(q).IsIncluded = False
                            Next
                        End If
                    Next

                    For i = 1 To Me.Count
                        oli = Me.Item(i)
                        ' A configurable BOM line carries its choices as BOM entries matched to
                        ' components by KitCompID; any other kit line matches one component.
                        If oli.IsConfigurableBOM And oli.ItemID = KitObject.ItemID And oli.KitGroupID = KitGroupID Then
                            For j = 1 To oli.BOMConfigCount
                                bomLine = oli.BOMConfig(j)
                                For k = 1 To KitObject.Components.Count
                                    If bomLine.KitCompID = KitObject.Components.Item(k).ComponentID Then
                                        ' Selections are looked up by item ID as a string key.
                                        ks = KitObject.Components.Item(k).Selections.Item(CStr(bomLine.ItemID))
                                        ks.QtyPerUnit = bomLine.Quantity
                                        ks.Price = bomLine.Price
                                        ks.IsShippedOrCleared = oli.IsCleared Or oli.QtyShipped > 0
                                        If KitObject.Components.Item(k).ComponentType = NCDataTypes.KitType.YesNo Then
                                            ks.IsIncluded = True
                                        ElseIf KitObject.Components.Item(k).ComponentType = NCDataTypes.KitType.variable Then
                                            ks.IsDefault = True
                                        End If
                                        KitObject.Components.Item(k).IsActive = True
                                    End If
                                Next
                            Next
                        Else
                            For m = 1 To KitObject.Components.Count
                                If oli.KitID = KitObject.ItemID And oli.KitComponentID = KitObject.Components.Item(m).ComponentID And oli.KitGroupID = KitGroupID Then
                                    ks = KitObject.Components.Item(m).Selections.Item(CStr(oli.ItemID))
                                    ' The kit qty per is read from the first ship-to of the first
                                    ' ship date, where AddKit and UpdateKit keep it.
                                    ks.QtyPerUnit = oli.ShipDates.ItemByIndex(1).ShipToAddr.Item2(1).KitQtyPer
                                    ks.Price = oli.Price
                                    ks.IsShippedOrCleared = oli.IsCleared Or oli.QtyShipped > 0
                                    If KitObject.Components.Item(m).ComponentType = NCDataTypes.KitType.YesNo Then
                                        ks.IsIncluded = True
                                    ElseIf KitObject.Components.Item(m).ComponentType = NCDataTypes.KitType.variable Then
                                        ks.IsDefault = True
                                    End If
                                    KitObject.Components.Item(m).IsActive = True
                                End If
                            Next
                        End If
                    Next

                    ' Kit pricing applies only when the KitPricing preference is on, the document
                    ' is a sales order or quote, and the parent is loaded.
                    If CBool(mobjPrefs("KitPricing", False)) And (Me.Parent.TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder Or Me.Parent.TranType = NCDataTypes.NC_TranType.NC_TranType_Quote) And Parent.IsLoaded Then
                        For Each kc As KitComponent In KitObject.Components
                            ' Only selections without a line are repriced; included ones keep the
                            ' price from the order.
                            For Each ks In kc.Selections
                                If Not ks.IsIncluded Then
                                    'get the price to use for this item
                                    dsTmp = sqlH.GetDataSet("exec sp_GetPrice " & ks.ItemID & "," & FixFX(ks.QtyPerUnit, NCDataTypes.NC_FX.NC_ConvertToUS) & "," & Parent.Customer & "," & Parent.FX.ID & "," & FixFX(Parent.FX.ExchangeRate, NCDataTypes.NC_FX.NC_ConvertToUS) & ",NULL," & ks.KitSelectionID)

                                    'at least some records exists, return the first one
                                    If DsTableHasRows(dsTmp, 0) Then
                                        ks.Price = dsTmp.Tables(0).Rows(0).Item("Price")
                                    End If
                                    ks.OriginalPrice = ks.Price

                                    dsTmp = Nothing
                                End If
                            Next
                        Next
                    End If
                Else
                    ' Without a kit group, every selection is repriced under the same conditions.
                    If CBool(Parent.objPrefs.GetValue("KitPricing", False)) And (Parent.TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder Or Parent.TranType = NCDataTypes.NC_TranType.NC_TranType_Quote) And Parent.IsLoaded Then
                        For n = 1 To KitObject.Components.Count
                            For p = 1 To KitObject.Components.Item(n).Selections.Count
                                ks = KitObject.Components.Item(n).Selections.Item(p)
                                'get the price to use for this item
                                dsTmp = sqlH.GetDataSet("exec sp_GetPrice " & ks.ItemID & "," & FixFX(ks.QtyPerUnit, NCDataTypes.NC_FX.NC_ConvertToUS) & "," & Parent.Customer & "," & Parent.FX.ID & "," & FixFX(Parent.FX.ExchangeRate, NCDataTypes.NC_FX.NC_ConvertToUS) & ",NULL," & ks.KitSelectionID)

                                'at least some records exists, return the first one
                                If DsTableHasRows(dsTmp, 0) Then
                                    ks.Price = dsTmp.Tables(0).Rows(0).Item("Price")
                                End If
                                ks.OriginalPrice = ks.Price

                                dsTmp = Nothing
                            Next
                        Next
                    End If
                End If

                'remove inactive components (no lines in ol)
                For j = KitObject.Components.Count To 1 Step -1
                    If Not KitObject.Components.Item(j).IsActive Then
                        KitObject.Components.Delete(j)
                    End If
                Next

                Kit = KitObject
                itm = Nothing
            Catch ex As Exception
                Throw ex
            Finally
                'cleanup
                sqlH.CloseConnection()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Discards the queued deletions; lines removed before this call are no longer listed in
    ''' DeletedItems.
    ''' </summary>
    Friend Sub ResetDeleted()
        m_DeletedItems = Nothing
        m_DeletedItems = New Collection
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        'allows the use of 'For Each' for this collect in a VB Project
        Return m_Items.GetEnumerator
    End Function

    ''' <summary>
    ''' Lines with a shipped quantity raise error 547 and kit lines raise error 527, which is why
    ''' kit code clears KitGroupID before calling this. Lines with a nonzero Index are queued in
    ''' DeletedItems so the next save can remove them; new lines are just dropped.
    ''' </summary>
    Public Function DeleteLine(ByRef LineNumber As Integer) As Boolean
        Dim li As OrderLineItem
        'delete the line from the collection

        'README THIS IS VERY IMPORTANT PLEASE SEE BOTTOM REMARK
        If Item(LineNumber).QtyShipped <> 0 Then
            Call modErrorHandler.RaiseError(547, "OrderLineItems:DeleteLine", "")
        Else
            'need to remember the Index if from the DB was inserted to the colleciton so it can
            '    be deleted from the DB on the next save
            li = Item(LineNumber)

            If li.KitGroupID <> 0 Then
                Call modErrorHandler.RaiseError(527, "OrderLineItems:DeleteLine", "A kit line can only be delete through the 'DeleteKit' method")
            Else
                m_Items.Remove(LineNumber)
                If li.Index <> 0 Then
                    m_DeletedItems.Add(li)
                    m_HasChanged = True
                End If
            End If
        End If

        'mark that the keyset has changed upon removal of a line
        m_HasChanged = True

        'REMARK: changed this object to a collection or removed the header
        '   The issue to research.  I think the collection object needs to separated
        '   where there is a parent/child concept.  Collection object with a header
        '   is a parent itself.  When it's a default child it can be used as a collection
        '   but when it has a header, it needs to be only seen as the header and when it
        '   comes to working with the children must use that collection
        '   This is left only when only one part of really a child collection.  Because
        '   it is a child to a class it should not be taking to not be maybe used
        '   as a collection

        'set the top level has kits property to ensure it is correct
        HasKit()

    End Function

    ''' <summary>
    ''' Removes every line of the kit group. The loop runs once per line counted at the start, and i
    ''' steps back after each delete because the following line moves into its place.
    ''' </summary>
    Public Sub DeleteKit(ByRef KitGroupID As Integer)
        Dim i As Short
        Dim li As OrderLineItem
        Dim cnt As Integer

        For cnt = 1 To m_Items.Count
            'move to the next item
            i = i + 1
            li = m_Items.Item(i)
            'if the group ids match, delete the kit
            If li.KitGroupID = KitGroupID Then
                'set the group id to 0 so the line will get deleted from
                '  the db upon save
                li.KitGroupID = 0
                Me.DeleteLine(i)
                'subtract 1 as the item has moved up
                i = i - 1
            End If
        Next

    End Sub

    Private Sub Class_Initialize_Renamed()
        'initiaizes the collection object
        m_Items = New Collection
        m_DeletedItems = New Collection
    End Sub

    Public Sub New()
        MyBase.New()
        Call Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Items are added in the order given, and their Parent is not set here.
    ''' </summary>
    Public Sub New(ByVal items As IEnumerable(Of OrderLineItem))
        MyClass.New()

        items.ToList() _
            .ForEach(Sub(x) Me.m_Items.Add(x))
    End Sub


    Friend Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        MyBase.New()

        ' The ticket must be in App.Sessions; otherwise the constructor throws before any field is
        ' set.
        If Not App.Sessions.Contains(Ticket) Then
            Throw New Exception("Session expired.")
        End If

        TicketField = Ticket
        Dim objSessions As SessionObjects
        objSessions = App.Sessions(TicketField)
        objUser = objSessions.objUser
        mobjPrefs = CoPrefs
        mobjFlds = CustFlds

        Call Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Terminate_Renamed()
        'destory objects
        m_Items = Nothing
        m_DeletedItems = Nothing
    End Sub

    Public Sub AddConfigurableBOM(ByRef ItemID As Integer, ByRef pKit As Kit, Optional ByRef Desc As String = "", Optional ByRef Qty As Double = 0, Optional ByRef Price As Double = 0, Optional ByRef Comment As String = "", Optional ByRef Before As Integer = 0)
        'wraps and does the logic for the configurable bom item type
        Dim sqlH As New SQLHelper
        Try

            ' Set while the BOM header and its entries are built and read back through
            ' AddingConfigBOM; it is lowered before AddKit runs.
            m_AddingConfigBOM = True
            Dim dsTmp As DataSet, KitComp As KitComponent, KitSel As KitSelection, oline As OrderLineItem
            Dim CompHasBOM As Boolean, Conv As Double, KitPriceToUse As Double
            Dim KitCostToUse As Double, KitStdPriceToUse As Double, KitLine As OrderLineItemBomConfig
            Dim DoPriceReset As Boolean = CBool(mobjPrefs("KitPricing", False)) And (Me.Parent.TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder Or Me.Parent.TranType = NCDataTypes.NC_TranType.NC_TranType_Quote) And Parent.IsLoaded

            'add the bom item
            oline = Me.AddLine(0, "", 0, 0, "", , Before)
            oline.ItemID = ItemID
            If Desc <> "" Then oline.Description = Desc
            oline.QtyOrdered = Qty
            If Comment <> "" Then oline.Comment = Comment

            If oline.KitGroupID = 0 Then
                oline.KitGroupID = NextKitGroupID()
                oline.KitID = pKit.ItemID
            End If
            For Each KitComp In pKit.Components
                If KitComp.IsActive Then
                    If KitComp.ComponentType = NCDataTypes.KitType.variable Then
                        CompHasBOM = KitComp.Selections.DefaultSelection.BOMComponentID <> 0
                    Else
                        CompHasBOM = False
                    End If

                    'if the kit is a yes no kit, pricebreak pricing does not correctly work. so set the 
                    '   price to the std price
                    If KitComp.ComponentType = NCDataTypes.KitType.variable Then
                        ' The baseline for a variable component is its original default selection.
                        ' It is repriced through sp_GetPrice when kit pricing applies, otherwise
                        ' its stored original price is used. Conv is the original qty per unit
                        ' that multiplies that baseline.
                        If DoPriceReset Then
                            'gets the original price to be used with calculating price variance for kits
                            KitSel = KitComp.Selections.OriginalDefaultSelection
                            'same query as ndoelineprice reset
                            dsTmp = sqlH.GetDataSet("exec sp_GetPrice " & KitSel.ItemID & "," & FixFX(KitSel.QtyPerUnit, NCDataTypes.NC_FX.NC_ConvertToUS) & "," & Parent.Customer & "," & Parent.FX.ID & "," & FixFX(Parent.FX.ExchangeRate, NCDataTypes.NC_FX.NC_ConvertToUS) & ",NULL," & KitSel.KitSelectionID)

                            'at least some records exists, return the first one
                            If DsTableHasRows(dsTmp, 0) Then KitPriceToUse = dsTmp.Tables(0).Rows(0).Item("Price")
                            dsTmp = Nothing
                        Else
                            'no pricereset go with actual original price
                            KitPriceToUse = KitComp.Selections.OriginalDefaultSelection.OriginalPrice
                        End If
                        'for state purpose, use the one time vs. ongoing qty per unit                        
                        Conv = KitComp.Selections.OriginalDefaultSelection.OriginalQtyPerUnit
                        KitStdPriceToUse = KitComp.Selections.OriginalDefaultSelection.StandardPrice
                        KitCostToUse = KitComp.Selections.OriginalDefaultSelection.StandardCost
                    End If

                    For Each KitSel In KitComp.Selections
                        If KitSel.BOMComponentID <> 0 Or CompHasBOM Then
                            If KitSel.IsIncluded Then
                                KitLine = New OrderLineItemBomConfig
                                KitLine.KitCompID = KitSel.Parent.Parent.ComponentID
                                KitLine.BOMCompID = KitSel.BOMComponentID
                                KitLine.ItemID = KitSel.ItemID
                                KitLine.Price = KitSel.Price
                                KitLine.StandardCost = KitSel.StandardCost
                                KitLine.StandardPrice = KitSel.StandardPrice
                                KitLine.Quantity = KitSel.QtyPerUnit
                                oline.AddBOMConfig(KitLine)
                                If KitComp.ComponentType = NCDataTypes.KitType.YesNo Then
                                    oline.Price += (KitSel.Price * KitSel.QtyPerUnit)
                                    oline.StandardPrice += (KitSel.StandardPrice * KitSel.QtyPerUnit)
                                    oline.StandardCost += (KitSel.StandardCost * KitSel.QtyPerUnit)
                                ElseIf KitComp.ComponentType = NCDataTypes.KitType.variable And Not KitSel.IsOriginalDefault Then
                                    ' For a variable component's non-default choice, take out the
                                    ' default's contribution (KitPriceToUse times Conv) and add
                                    ' the chosen one. A line price of 100, a default of 10 × 2 and
                                    ' a choice of 12 × 3 give 100 - 20 + 36 = 116.
                                    oline.Price = (oline.Price - (KitPriceToUse * Conv)) + (KitSel.Price * KitSel.QtyPerUnit)
                                    oline.StandardPrice = (oline.StandardPrice - (KitStdPriceToUse * Conv)) + (KitSel.StandardPrice * KitSel.QtyPerUnit)
                                    oline.StandardCost = (oline.StandardCost - (KitCostToUse * Conv)) + (KitSel.StandardCost * KitSel.QtyPerUnit)
                                Else
                                    ' For any other included selection, back out its original
                                    ' price times its original qty per unit and add its current
                                    ' price times qty per unit, so an unchanged selection nets to
                                    ' zero.
                                    oline.Price = (oline.Price - (KitSel.OriginalPrice * KitSel.OriginalQtyPerUnit)) + (KitSel.Price * KitSel.QtyPerUnit)
                                    oline.StandardPrice = (oline.StandardPrice - (KitSel.StandardPrice * KitSel.OriginalQtyPerUnit)) + (KitSel.StandardPrice * KitSel.QtyPerUnit)
                                    oline.StandardCost = (oline.StandardCost - (KitSel.StandardCost * KitSel.OriginalQtyPerUnit)) + (KitSel.StandardCost * KitSel.QtyPerUnit)
                                End If
                            Else
                                'not included bug fix add support for yes/no bom parent non included stdcost adjust 
                                If KitComp.ComponentType = NCDataTypes.KitType.YesNo And Not KitSel.BOMComponentID = 0 Then
                                    oline.StandardCost = (oline.StandardCost - (KitSel.StandardCost * KitSel.QtyPerUnit))
                                End If
                            End If

                            ' reset selected component for reloading if need further below
                            KitComp.Selections.SelectionsCollection.Remove(CStr(KitSel.ItemID))

                        End If

                    Next
                End If
            Next
            m_AddingConfigBOM = False
            ' CInt rounds the quantity with banker's rounding, so 2.5 reaches AddKit as 2. The BOM
            ' line's group ID is passed in so the kit lines join the same group.
            Me.AddKit(pKit, CInt(Qty), If(Before > 0, Before + 1, 0), oline.KitGroupID)
            myli = oline
        Catch ex As Exception
            Throw ex
        Finally
            'cleanup
            sqlH.CloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Reprices the configurable BOM entries of a kit group against pKit, then hands the remaining
    ''' selections to UpdateKit. Raises error 527 when no line has this KitGroupID.
    ''' </summary>
    Public Sub UpdateConfigureableBOM(ByRef pKit As Kit, ByRef KitGroupID As Integer, ByRef Qty As Integer)
        'updates header quantty, and updates the quantitys for children
        'this function encapsulates the update kit, due to special circumstances
        Dim hasSel As Boolean
        Dim KitComp As KitComponent = Nothing, KitSel As KitSelection = Nothing, Line As OrderLineItem = Nothing, KLine As OrderLineItemBomConfig = Nothing, UpdConfigBOM As Boolean

        For Each Line In Me
            If Line.KitGroupID = KitGroupID Then
                'might want to carry a flag through
                hasSel = True
                Exit For
            End If
        Next

        If Not hasSel Then
            Call modErrorHandler.RaiseError(527, "OrderLineItems:UpdateKit", "No kit with this Kit Group ID exists. Please use the 'AddKit' method")
            Exit Sub
        End If

        'set the quantites for all the parent line items
        Line.QtyOrdered = Qty

        'this code same as in add kit, except for getting price, get the price
        'to use for a bom component
        For Each KitComp In pKit.Components
            UpdConfigBOM = (KitComp.ComponentType = NCDataTypes.KitType.variable AndAlso KitComp.Selections.DefaultSelection.BOMComponentID <> 0)
            For Each KitSel In KitComp.Selections
                If KitSel.BOMComponentID <> 0 Or UpdConfigBOM Then
                    'if the kit selection is a configurable bom
                    Dim updts As Boolean = False
                    For Each Line In Me
                        'need to determine that it is com
                        If Line.IsConfigurableBOM And (Line.BOMConfigCount > 0 Or KitComp.ComponentType = NCDataTypes.KitType.variable) And Line.KitGroupID = KitGroupID And Line.KitID = pKit.ItemID Then
                            'update the bom items for this kit selection
                            For X As Short = 1 To Line.BOMConfigCount
                                KLine = Line.BomConfig(X)
                                If KLine.BOMCompID = KitSel.BOMComponentID Then
                                    ' The same item is still included, so back out the entry's old
                                    ' contribution, copy the selection's price, quantity and
                                    ' costs, then add the new contribution.
                                    If KitSel.IsIncluded And KitSel.ItemID = KLine.ItemID Then
                                        'is what the kit selection already set?
                                        'if so set prices, otherwise delete the line and move on
                                        Line.Price -= (KLine.Price * KLine.Quantity)
                                        Line.StandardPrice -= (KLine.StandardPrice * KLine.Quantity)
                                        Line.StandardCost -= (KLine.StandardCost * KLine.Quantity)
                                        KLine.Price = KitSel.Price
                                        KLine.Quantity = KitSel.QtyPerUnit
                                        KLine.StandardCost = KitSel.StandardCost
                                        KLine.StandardPrice = KitSel.StandardPrice
                                        Line.Price += (KLine.Price * KLine.Quantity)
                                        Line.StandardPrice += (KLine.StandardPrice * KLine.Quantity)
                                        Line.StandardCost += (KLine.StandardCost * KLine.Quantity)
                                        updts = True
                                    Else
                                        ' The entry no longer matches, so back out its
                                        ' contribution and drop it. updts stays False when the
                                        ' selection is still included, so a changed item is added
                                        ' again as a new entry below.
                                        Line.Price -= (KLine.Price * KLine.Quantity)
                                        Line.StandardPrice -= (KLine.StandardPrice * KLine.Quantity)
                                        Line.StandardCost -= (KLine.StandardCost * KLine.Quantity)

                                        ' Exit For right after the delete keeps the loop from
                                        ' reading an index that has shifted.
                                        Line.DeleteBOMConfig(X)
                                        If Not KitSel.IsIncluded Then updts = True
                                    End If
                                    Exit For
                                ElseIf KLine.ItemID = KitSel.ItemID And KLine.KitCompID = KitComp.ComponentID And KitSel.BOMComponentID = 0 And KitComp.ComponentType = NCDataTypes.KitType.variable Then
                                    Line.Price -= (KLine.Price * KLine.Quantity)
                                    Line.StandardPrice -= (KLine.StandardPrice * KLine.Quantity)
                                    Line.StandardCost -= (KLine.StandardCost * KLine.Quantity)
                                    Line.DeleteBOMConfig(X)
                                    updts = True
                                    Exit For
                                End If
                            Next
                            If updts Then
                                Exit For
                            ElseIf KitSel.IsIncluded Then
                                'add the new line to the config bom
                                KLine = New OrderLineItemBomConfig
                                KLine.KitCompID = KitSel.Parent.Parent.ComponentID
                                KLine.BOMCompID = KitSel.BOMComponentID
                                KLine.ItemID = KitSel.ItemID
                                KLine.Price = KitSel.Price
                                KLine.StandardCost = KitSel.StandardCost
                                KLine.StandardPrice = KitSel.StandardPrice
                                KLine.Quantity = KitSel.QtyPerUnit
                                Line.AddBOMConfig(KLine)

                                'reset the line group id based on bom line being added
                                If Line.KitGroupID = 0 Then
                                    Line.KitGroupID = NextKitGroupID()
                                    Line.KitID = pKit.ItemID
                                End If
                                Line.Price += (KitSel.Price * KitSel.QtyPerUnit)
                                Line.StandardPrice += (KitSel.StandardPrice * KitSel.QtyPerUnit)
                                Line.StandardCost += (KitSel.StandardCost * KitSel.QtyPerUnit)
                            End If

                            ' A line price is never left below zero after contributions are backed
                            ' out.
                            If Line.Price < 0 Then Line.Price = 0
                        End If
                    Next
                    'reset selected component for reloading if need further below
                    KitComp.Selections.SelectionsCollection.Remove(CStr(KitSel.ItemID))
                End If
            Next
        Next

        UpdateKit(pKit, KitGroupID, Qty)
    End Sub
    ''' <summary>
    ''' KitGroupID is ByRef; when it is 0 it is replaced by a new group ID and the caller sees that
    ''' value. Only active components and included selections get lines.
    ''' </summary>
    Public Sub AddKit(ByRef pKit As Kit, ByRef Qty As Integer, Optional ByRef Before As Integer = 0, Optional ByRef KitGroupID As Integer = 0)
        Dim i As Short, KitComp As KitComponent, KitSel As KitSelection, oline As OrderLineItem

        'add a kit to the order. only include the parent component and the
        '   components set to default include. if KitGroupID sent it the 
        '   line is being added from another transaction

        'get the next kit group incase would need it
        If KitGroupID = 0 Then
            KitGroupID = NextKitGroupID
        End If

        'add the parent
        'FUTURE CODE NOTE - parent item is not needed here as it is created automatically

        'add the components
        For Each KitComp In pKit.Components
            'only components that are active, for when updating
            If KitComp.IsActive Then
                For Each KitSel In KitComp.Selections
                    'must be set to IsIncluded or be a bomselection
                    If KitSel.IsIncluded Then
                        ' With Before > 0 the lines go in one after another at Before, Before + 1
                        ' and so on. With Before = 0, i stays 0 and every line is appended.
                        oline = Me.AddLine(KitSel.ItemID, , , , , , Before + i)
                        oline.Price = KitSel.Price
                        oline.KitGroupID = KitGroupID
                        oline.KitID = pKit.ItemID
                        oline.KitComponentID = KitComp.ComponentID
                        oline.KitSelectionID = KitSel.KitSelectionID
                        ' Kit quantity and qty per are kept on the first ship-to of the first ship
                        ' date.
                        oline.ShipDates(1).ShipToAddr.Item2(1).KitQty = Qty
                        oline.ShipDates(1).ShipToAddr.Item2(1).KitQtyPer = KitSel.QtyPerUnit
                        If Before > 0 Then i = i + 1
                    End If
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Brings the lines of an existing kit group in line with pKit. It adds lines for newly
    ''' included selections, updates qty per, price and kit quantity on existing ones, and deletes
    ''' lines whose selection is no longer included. Raises error 527 when the group has no lines.
    ''' </summary>
    Public Sub UpdateKit(ByRef pKit As Kit, ByRef KitGroupID As Integer, ByRef Qty As Integer)
        Dim hasSel As Boolean, oline As OrderLineItem

        For Each oline In Me
            If oline.KitGroupID = KitGroupID Then
                hasSel = True
                Exit For
            End If
        Next

        'if hasSel is false, then no line with the KitGroupID
        If Not hasSel Then
            Call modErrorHandler.RaiseError(527, "OrderLineItems:UpdateKit", "No kit with this Kit Group ID exists. Please use the 'AddKit' method")
            Exit Sub
        End If

        'for each component set the new quantity, add or delete a line as needed
        Dim KitSel As KitSelection, KitComp As KitComponent

        'for each component, if included add the a line with the qty or if
        '   already exists update the quantity and price
        '   if not include make sure it is not in the collection
        For Each KitComp In pKit.Components
            For Each KitSel In KitComp.Selections
                'gets the line corresponding to the kit line
                oline = Me.GetKitLine(KitGroupID, pKit.ItemID, KitComp.ComponentID, KitSel.KitSelectionID)
                If KitSel.IsIncluded Then
                    'add the line if it doesn't exist and set the quantity and price
                    If oline Is Nothing Then
                        'need to get the display order correct to all the components to go
                        '   to the Kit line group they belong to
                        oline = Me.AddLine(KitSel.ItemID, , , , , , Me.GetNewKitLineDisplayOrder(pKit, KitGroupID, pKit.ItemID, KitComp.ComponentID, KitSel.KitSelectionID))
                        oline.Price = KitSel.Price
                        oline.KitGroupID = KitGroupID
                        oline.KitID = pKit.ItemID
                        oline.KitComponentID = KitComp.ComponentID
                        oline.KitSelectionID = KitSel.KitSelectionID
                        oline.ShipDates(1).ShipToAddr.Item2(1).KitQty = Qty
                        ' One-time selections store their quantity per kit divided by the kit
                        ' quantity, so the total stays fixed: a one-time quantity of 5 on a kit of
                        ' 10 gives 0.5 per kit.
                        oline.ShipDates(1).ShipToAddr.Item2(1).KitQtyPer = KitSel.QtyPerUnit / IIf(KitSel.IsOneTime, Qty, 1)
                    Else
                        ' A quantity change cannot be spread here once a line has more than one
                        ' ship date or ship-to; that case raises error 527.
                        If (oline.ShipDates.Count > 1 Or oline.ShipDates(1).ShipToAddr.Count > 1) And Qty <> oline.KitQuantity Then
                            Call modErrorHandler.RaiseError(527, "OrderLineItems:UpdateKit", "The quantity for lines with multiple ship dates/ship to locations must be edited through the ship dates ot ship to locations forms.")
                        Else
                            'set the kit qty per on the line level equal to the selection level
                            ' item level has been removed
                            oline.ShipDates(1).ShipToAddr.Item2(1).KitQtyPer = KitSel.QtyPerUnit / IIf(KitSel.IsOneTime, Qty, 1)
                            oline.Price = KitSel.Price
                            'update qty
                            If Qty <> oline.KitQuantity Then
                                oline.ShipDates(1).ShipToAddr.Item2(1).KitQty = Qty
                            End If
                        End If
                    End If
                Else
                    'remove the line if it exists
                    If Not oline Is Nothing Then
                        'set the KItGroup ID to 0 so update deletes the item
                        oline.KitGroupID = 0
                        ' GetKitLine refreshed DisplayOrder just before, so it matches the line's
                        ' current position.
                        Me.DeleteLine(oline.DisplayOrder)
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Returns the 1-based insert position for a new kit component line. It counts the lines ahead
    ''' of the kit group, plus the configurable BOM header when that header opens the group, plus
    ''' the included selections before this one in kit order, plus one. For example, 3 lines before
    ''' the group, a BOM header and 2 earlier included selections give 3 + 1 + 2 + 1 = 7. A result
    ''' past the end becomes 0, which AddLine treats as append, so an unknown group is appended.
    ''' </summary>
    Private Function GetNewKitLineDisplayOrder(ByRef pKit As Kit, ByRef KitGroupdID As Integer, ByRef KitID As Integer, ByRef KitComponentID As Integer, ByRef KitSelectionID As Integer) As Integer
        Dim i As Integer, GotLocation As Boolean, oline As OrderLineItem, KitComp As KitComponent, KitSelTmp As KitSelection, j As Integer, k As Integer
        'get the display order based on the lines ahead of the kit group
        For i = 1 To Me.Count
            oline = Me.Item(i)
            If oline.KitGroupID = KitGroupdID Then
                If oline.IsConfigurableBOM Then
                    j = j + 1
                End If
                Exit For
            Else
                j = j + 1
            End If
        Next

        'get the position in the kit group based on the order to the kit selections included
        For i = 1 To pKit.Components.Count
            KitComp = pKit.Components.Item(i)
            For k = 1 To KitComp.Selections.Count
                KitSelTmp = KitComp.Selections.Item(k)
                If KitSelTmp.KitSelectionID = KitSelectionID Then
                    GotLocation = True
                    Exit For
                End If
                If KitSelTmp.IsIncluded Then
                    j = j + 1
                End If
            Next
            If GotLocation Then Exit For
        Next

        'add 1 for the next i being added.  Also don't get confused by i having the offset
        j = j + 1

        If j > m_Items.Count Then
            j = 0
        End If

        GetNewKitLineDisplayOrder = j
    End Function

    ''' <summary>
    ''' Scans every line, so with duplicates the last match is returned; Nothing when none match.
    ''' The matched line's DisplayOrder is reset to its 1-based position.
    ''' </summary>
    Private Function GetKitLine(ByRef KitGroupID As Integer, ByRef KitID As Integer, ByRef KitComponentID As Integer, ByRef KitSelectionID As Integer) As Object
        Dim oline As OrderLineItem, i As Integer, dispO As Short
        GetKitLine = Nothing
        For i = 1 To Count
            oline = Item(i)
            dispO = dispO + 1
            If oline.KitGroupID = KitGroupID And oline.KitComponentID = KitComponentID And oline.KitID = KitID And oline.KitSelectionID = KitSelectionID Then
                'this ensures the line number is correct, just in case
                oline.DisplayOrder = dispO
                GetKitLine = oline
            End If
        Next
    End Function

    ''' <summary>
    ''' One more than the highest KitGroupID in use, and 1 for an empty collection. Groups 1 and 3
    ''' give 4; gaps are not reused.
    ''' </summary>
    Private Function NextKitGroupID() As Integer
        Dim i As Integer, oline As OrderLineItem
        For i = 1 To m_Items.Count
            oline = m_Items.Item(i)
            If oline.KitGroupID > NextKitGroupID Then
                NextKitGroupID = oline.KitGroupID
            End If
        Next
        NextKitGroupID = NextKitGroupID + 1
    End Function

    ''' <summary>
    ''' Raises error 545 and returns Nothing when the parent is loaded but has no customer (customer
    ''' transaction types) or no vendor (others). A Before of 0 or out of range appends. Line
    ''' properties are applied only when the parent is loaded, and zero or empty arguments leave the
    ''' defaults in place.
    ''' </summary>
    Public Function AddLine( _
      Optional ByVal ItemID As Integer = 0, _
      Optional ByVal Desc As String = "", _
      Optional ByVal Qty As Double = 0, _
      Optional ByVal Price As Double = 0, _
      Optional ByVal Comment As String = "", _
      Optional ByVal StyleMatrixID As Long = 0, _
      Optional ByVal Before As Integer = 0, _
      Optional ByVal AliasPartNoID As Long = 0 _
    ) As OrderLineItem

        'add a new item to the collection
        'key = itemcode

        'first, add the item to the collection
        'then, set the item's property according to
        'the passed-in values
        Dim oNewItm As OrderLineItem
        Dim CustVendID As Integer

        'determine the vendor customer
        If IsCustomerTranType(Me.Parent.TranType) Then
            CustVendID = Me.Parent.Customer
        Else
            CustVendID = Me.Parent.Vendor
        End If

        'make sure the caller is not trying to add to higher collection
        If Me.Parent.IsLoaded And CustVendID = 0 Then
            Call modErrorHandler.RaiseError(545, "OrderLineItems:AddLine", "")
            AddLine = Nothing
        Else
            'create the object
            oNewItm = New OrderLineItem(TicketField, mobjPrefs, mobjFlds)
            oNewItm.Parent = Me

            ' An error from Collection.Add is caught and reported as error 530.
            On Error Resume Next
            'add OrderLineItem to collection
            If Before <= 0 Or Before > m_Items.Count Then
                m_Items.Add(oNewItm)
            Else
                m_Items.Add(oNewItm, , Before)
            End If

            'if an error occured while adding, it is logical
            'that the programmer attempted to add a duplicate
            'item. Prevent, notify and get outta here
            If Err.Number Then
                On Error GoTo 0
                Call modErrorHandler.RaiseError(530, "OrderLineItems:AddItem", "")
            Else
                'no error, clear as normal
                On Error GoTo 0
            End If


            'init properties
            If Me.Parent.IsLoaded Then
                With oNewItm

                    .AliasPartNoID = AliasPartNoID

                    If ItemID Then
                        .ItemID = ItemID
                    End If     ' NOTE: THIS WILL ALWAYS CAUSE A STYLE
                    ' MATRIX PRICE TO BE REAPPLIED, AS DOES
                    ' CHANGING THE DESCRIPTION ("***")
                    If Qty Then .QtyOrdered = Qty
                    If Desc <> "" Then .Description = Desc
                    If Price Then
                        .Price = Price
                        ' For non-customer transaction types the given price also becomes the
                        ' cost.
                        If Not IsCustomerTranType(Parent.TranType) Then
                            .Cost = Price
                        End If
                    End If
                    If Comment <> "" Then .Comment = Comment
                    If StyleMatrixID Then
                        .StyleMatrixID = StyleMatrixID
                        'get price based on style matrix id
                        GetStyleMatrixPriceCost(oNewItm, Parent.TranType, StyleMatrixID, Parent.FX.ExchangeRate)
                    End If

                End With
            End If

            'return the object
            AddLine = oNewItm
        End If

        oNewItm = Nothing
        HasKit()

    End Function

    ''' <summary>
    ''' Adds a line read from the database straight to the collection, without the customer/vendor
    ''' check or Parent assignment that AddLine does. A DBNull description or comment leaves the
    ''' default.
    ''' </summary>
    Friend Function Load( _
                ByRef NCItemID As Integer, _
                ByRef SalesDesc As Object, _
                ByRef Qty As Double, _
                ByRef UOM As Integer, _
                ByRef Price As Double, _
                ByRef ConvRate As Double, _
                ByRef Comment As Object, _
                ByRef IsCleared As Boolean, _
                ByRef ItemTypeID As NCDataTypes.NC_ItemType _
  ) As OrderLineItem
        Dim oli As New OrderLineItem(TicketField, mobjPrefs, mobjFlds)

        With oli
            .ConversionRate = ConvRate
            .ItemID = NCItemID
            .QtyOrdered = Qty
            If Not IsDBNull(SalesDesc) Then
                .Description = SalesDesc
            End If
            .ItemType = ItemTypeID
            .Price = Price
            .UOM = UOM
            If Not IsDBNull(Comment) Then
                .Comment = Comment
            End If
            .IsCleared = IsCleared
        End With
        m_Items.Add(oli)
        Load = oli

        oli = Nothing
    End Function

    ''' <summary>
    ''' Any error, such as a row out of range, makes this return False.
    ''' </summary>
    Public Function Exists(ByRef Row As Integer) As Boolean
        On Error GoTo E_Handle

        If TypeName(m_Items.Item(Row)) <> "" Then Exists = True

E_Handle:
        Exit Function
    End Function

    ''' <summary>
    ''' Any error makes this return False.
    ''' </summary>
    Public Function HasShipped() As Boolean
        On Error GoTo E_Handle
        HasShipped = False
        Dim i As Integer, oline As OrderLineItem
        For i = 1 To m_Items.Count
            oline = m_Items.Item(i)
            If oline.QtyShipped > 0 Then
                HasShipped = True
                Exit Function
            End If
        Next

E_Handle:
        Exit Function
    End Function

    ''' <summary>
    ''' True only when one ship date has more than one ship-to. A line with several ship dates, each
    ''' going to one ship-to, does not count.
    ''' </summary>
    Public Function HasMultipleLocations() As Boolean
        'this function determines if the collection has any line items
        'with more that one ship date
        Dim oline As OrderLineItem
        Dim shipdt As ItemShipDate
        Dim shipto As ItemShipTo

        HasMultipleLocations = False

        For Each oline In m_Items
            'this loop checks to see if any line has more that one ship to
            For Each shipdt In oline.ShipDates
                If shipdt.ShipToAddr.Count > 1 Then
                    HasMultipleLocations = True
                    'redefine the objects to nothing
                    oline = Nothing
                    shipdt = Nothing
                    shipto = Nothing
                    Exit Function
                End If
            Next
        Next

        'redefine the objects to nothing
        oline = Nothing
        shipdt = Nothing
        shipto = Nothing

    End Function

    ''' <summary>
    ''' ItemID 0 asks whether any line belongs to a kit; otherwise it asks whether a line's KitID
    ''' equals ItemID.
    ''' </summary>
    Public Function HasKit(Optional ByVal ItemID As Integer = 0) As Boolean
        Dim i As Integer, oline As OrderLineItem

        'This function serves two purposes, It can tell if there is only
        'kits all together or if a single ItemID is sent back is the kit
        'is one of the lines
        For i = 1 To m_Items.Count
            oline = m_Items.Item(i)
            If (ItemID = 0 And oline.KitID <> 0) Or (ItemID <> 0 And oline.KitID = ItemID) Then
                HasKit = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the first line with this item, or 0 when none.
    ''' </summary>
    Public Function Contains(ByRef ItemID As Integer) As Integer
        Dim i As Integer, oline As OrderLineItem, lineCnt As Integer

        For i = 1 To Me.Count
            oline = Me.Item(i)
            lineCnt += 1
            If oline.ItemID = ItemID Then
                'if it matches, stop
                Contains = lineCnt
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Price of one kit is each line's unit price times its qty per, summed. Lines at 10 × 2 and 5
    ''' × 1 give 25.
    ''' </summary>
    Public ReadOnly Property KitPrice(ByVal KitGroupID As Long) As Double
        Get
            Dim oline As OrderLineItem

            For Each oline In Me
                If oline.KitGroupID = KitGroupID Then
                    KitPrice += (oline.Price * oline.ShipDates.ItemByIndex(1).ShipToAddr.Item2(1).KitQtyPer)
                End If
            Next
        End Get
    End Property
    Public Sub SetKitPrice(ByVal KitGroupID As Long, ByVal NewPrice As Double)
        Dim kp As Double
        Dim oline As OrderLineItem

        'get the current price
        kp = Me.KitPrice(KitGroupID)

        'determine change
        If kp = 0 Then Exit Sub

        'reset the unit price per 1 item for each line
        For Each oline In Me
            If oline.KitGroupID = KitGroupID Then
                ' Each price is scaled by NewPrice / kp, so the ratio between lines holds. With kp
                ' 25 and NewPrice 50, 10 becomes 20 and 5 becomes 10, for 20 × 2 + 10 × 1 = 50.
                ' Rounding to 4 places can leave the total slightly off.
                oline.Price = modErrorHandler.Round(oline.Price / kp * NewPrice, 4, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps the kit's ship dates onto every line of the group. Lines with KitSelectionID 0 take
    ''' NewShipDates as given. Selection lines keep their own ship dates and ship-tos where the date
    ''' and address still appear in NewShipDates, drop the rest, and gain the missing ones.
    ''' </summary>
    Public Sub SetKitShipDates( _
                    ByRef KitGroupID As Integer, _
                    ByRef NewShipDates As ItemShipDates _
           )
        'assigns shipdtaes to a kit line.  Try to keep the shipto's and shipdates that already exist on the records
        Dim ship As Integer, oline As OrderLineItem = Nothing, shipdt As ItemShipDate = Nothing, shipdtTmp As ItemShipDate = Nothing, shipto As ItemShipTo = Nothing
        Dim dids As Short, kitqtyper As Double, shipfound As Boolean, shiptoaddr As Integer, shptotmp As ItemShipTo = Nothing, matchFound As Boolean, isConfigBom As Boolean
        For ship = 1 To Me.Count
            oline = Me.Item(ship)
            'for this entry to change lines with the same kit as it wont map to two different kit locations, should never happen, but would be fine
            If oline.KitGroupID = KitGroupID Then
                If oline.KitSelectionID = 0 Then
                    'this non kit lines that are being set to theparents kit's ship dates
                    oline.ShipDates = NewShipDates
                    ' isConfigBom is set only on a KitSelectionID 0 line, so selection lines ahead
                    ' of that line in the collection use the earlier value. For a configurable BOM
                    ' the kit quantity comes from the ship-to's QtyOrdered, otherwise from its
                    ' KitQty.
                    isConfigBom = oline.IsConfigurableBOM
                Else
                    'go backwards to delete fine
                    For dids = oline.ShipDates.Count To 1 Step -1
                        shipdt = oline.ShipDates.ItemByIndex(dids)
                        ' The first ship-to's qty per is kept for the ship-tos and ship dates
                        ' added below.
                        kitqtyper = shipdt.ShipToAddr.Item2(1).KitQtyPer
                        shipfound = False

                        For Each shipdtTmp In NewShipDates
                            If shipdtTmp.ShipDate = shipdt.ShipDate Then
                                'if the ship date matches, then start looking at the ship to

                                'go backwards to deal with deleting
                                For shiptoaddr = shipdt.ShipToAddr.Count To 1 Step -1
                                    shptotmp = shipdt.ShipToAddr.Item2(shiptoaddr)
                                    matchFound = False
                                    For Each shipto In shipdtTmp.ShipToAddr
                                        If shipto.ShipToAddr = shptotmp.ShipToAddr Then
                                            If isConfigBom Then
                                                shptotmp.KitQty = shipto.QtyOrdered
                                            Else
                                                shptotmp.KitQty = shipto.KitQty
                                            End If
                                            matchFound = True
                                        End If
                                    Next
                                    If Not matchFound Then shipdt.ShipToAddr.DeleteLine(shptotmp.ShipToAddr)
                                Next
                                shipfound = True
                                Exit For
                            End If
                        Next

                        If Not shipfound Then
                            'if a quantity went to zero, should be removed here
                            oline.ShipDates.DeleteLine(shipdt.ShipDate)
                        Else
                            'if the item is not hanging the ship date will already have one ship to
                            'if more have ben added, and they are not matched to the existing ship dates kit items
                            'add the ship tos on that ship date
                            If shipdt.ShipToAddr.Count < shipdtTmp.ShipToAddr.Count Then
                                For Each shipto In shipdtTmp.ShipToAddr
                                    If Not shipdt.ShipToAddr.Exists(shipto.ShipToAddr) Then
                                        'add the new kit loc in associted ship date
                                        shptotmp = shipdt.ShipToAddr.Add(shipto.ShipToAddr, 0)
                                        If isConfigBom Then
                                            shptotmp.KitQty = shipto.QtyOrdered
                                        Else
                                            shptotmp.KitQty = shipto.KitQty
                                        End If
                                        shptotmp.KitQtyPer = kitqtyper
                                    End If
                                Next
                            End If
                        End If
                    Next

                    'for the kit group go trhough each entered ship date and see if exists. if the
                    'scenario comes up that the kit ois original going to date 2009-9-3 without ship
                    ' then changes to 2009-5-2
                    If oline.ShipDates.Count < NewShipDates.Count Then
                        For Each shipdtTmp In NewShipDates
                            If Not oline.ShipDates.Exists(shipdtTmp.ShipDate) Then
                                'add the ship date and its ship tos
                                shipdt = oline.ShipDates.Add(shipdtTmp.ShipDate, 1)

                                For Each shipto In shipdtTmp.ShipToAddr
                                    'add the kit ship to
                                    If Not shipdt.ShipToAddr.Exists(shipto.ShipToAddr) Then
                                        shptotmp = shipdt.ShipToAddr.Add(shipto.ShipToAddr, 0)
                                    Else
                                        shptotmp = shipdt.ShipToAddr(shipto.ShipToAddr)
                                    End If
                                    If isConfigBom Then
                                        shptotmp.KitQty = shipto.QtyOrdered
                                    Else
                                        shptotmp.KitQty = shipto.KitQty
                                    End If
                                    shptotmp.KitQtyPer = kitqtyper
                                Next
                            End If
                        Next
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns False as soon as any line has several ship dates, since CascadeShipDate refuses
    ''' those. Otherwise it returns True when a line's date differs from both the new date and the
    ''' header's date, or when lines differ from the first remembered date.
    ''' </summary>
    Friend Function WarnCascadeShipDate(ByRef NewDate As Date) As Boolean
        Dim oline As OrderLineItem, date1 As String = "", DoWarn As Boolean

        For Each oline In Me
            'if not one date then it would cascade into multiple dates
            If oline.ShipDates.Count > 1 Then
                Exit Function
            ElseIf oline.ShipDates.ItemByIndex(1).ShipDate <> NewDate And oline.ShipDates.ItemByIndex(1).ShipDate <> Parent.ShipDate Then
                'make sure if the first line is a different date
                DoWarn = True
            ElseIf date1 = "" Then
                'remembers first date
                date1 = oline.ShipDates.ItemByIndex(1).ShipDate
            ElseIf oline.ShipDates.ItemByIndex(1).ShipDate <> CDate(date1) Then
                'make sure rest or lines have the ame ship date as first line
                DoWarn = True
            End If
        Next

        If DoWarn Then WarnCascadeShipDate = True
    End Function

    Friend Sub CascadeShipDate(ByRef NewShipDate As Object)
        Dim oi As OrderLineItem, shipto As ItemShipTos

        ' All lines are checked before anything changes, so error 544 comes before the header or
        ' any line is touched.
        For Each oi In Me
            If oi.ShipDates.Count > 1 Then Call modErrorHandler.RaiseError(544, "OrderLineItems:ShipDate_Let", "One or more items have multiple ship dates which must be edited individually.")
        Next

        'set orderheader first line's ship date it is the real one
        Parent.ShipDate = NewShipDate

        'the order line items ship date gets changed
        'for multiple attached purchase order panel. if come back
        'to the screen the purchase orders panel want to make sure
        'the per line per vendor information is still correct

        For Each oi In Me
            shipto = oi.ShipDates.ItemByIndex(1).ShipToAddr
            ' The first ship date is replaced by the new date, and its existing ship-tos are
            ' passed along.
            oi.ShipDates.ReAdd(NewShipDate, oi.ShipDates.ItemByIndex(1), shipto, True, Nothing)
        Next

    End Sub

    ''' <summary>
    ''' Same as Contains, but a nonzero AliasID must also match the line's alias part number.
    ''' </summary>
    Public Function ItemIDExists(ByRef ItemID As Integer, Optional ByVal AliasID As Long = 0) As Integer
        'based on the item id of an item it returns the matching line number
        ' if large grids are used changed the item id code, prevent callers from
        ' re-entering the grid or dropdown box

        Dim i As Integer, oline As OrderLineItem, lineCnt As Short

        For i = 1 To Me.Count
            oline = Me.Item(i)
            lineCnt = lineCnt + 1
            'support for large grid edittting
            If oline.ItemID = ItemID AndAlso (AliasID = 0 OrElse oline.AliasPartNoID = AliasID) Then
                'if it matches, stop
                ItemIDExists = lineCnt
                Exit For
            End If
        Next
    End Function

    Private Function HasKits() As Boolean
        'returns true if the collection has a line with a kit
        Dim oline As OrderLineItem

        For Each oline In Me
            If oline.KitID Then
                HasKits = True
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Refuses read-only documents and documents with kit lines with error 527. Each line is taken
    ''' out through DeleteLine, so a shipped line raises error 547 and lines with a nonzero Index
    ''' are queued in DeletedItems.
    ''' </summary>
    Public Sub SortAlpa()
        Dim OrderLineArray As Object, i As Integer, j As Integer, Ioline As OrderLineItem

        If Parent.ReadOnly_Renamed Then
            Call modErrorHandler.RaiseError(527, "OrderLineItems:SortAlpa", "")
        ElseIf HasKits() Then
            Call modErrorHandler.RaiseError(527, "OrderLineItems:SortAlpa", "Orders with kits or configurable boms cannot be re-sorted")
        End If

        'first put all the lines into an array then remove them from the collection
        ReDim OrderLineArray(0 To m_Items.Count - 1)
        ' Filled from the end so each DeleteLine(i) removes the last line and leaves lower indexes
        ' unchanged.
        For i = m_Items.Count To 1 Step -1
            OrderLineArray(i - 1) = m_Items.Item(i)
            'delete line that delete the order
            Me.DeleteLine(i)
        Next

        For i = 0 To UBound(OrderLineArray)
            For j = 0 To UBound(OrderLineArray) - 1
                'need to figure out how to refer to a  generic sort field on the business
                'object class
                If OrderLineArray(i).NameNumber < OrderLineArray(j).NameNumber Then
                    Ioline = OrderLineArray(i)
                    OrderLineArray(i) = OrderLineArray(j)
                    OrderLineArray(j) = Ioline
                End If
            Next
        Next

        'add back the order lines in sorted order
        For i = 0 To UBound(OrderLineArray)
            Me.AddLineObject(OrderLineArray(i))
        Next


    End Sub

    ''' <summary>
    ''' Appends without the checks AddLine makes and without recomputing anything.
    ''' </summary>
    Public Sub AddLineObject(ByVal i As OrderLineItem)
        'adds the order object directy to the collection from the AddItem object
        'used for resorting a collection only
        i.Parent = Me
        m_Items.Add(i)
    End Sub

    ' november 6 2008 nonsql transaction with failure
    Friend Sub ResetDeps(ByRef IsTargetTranType As Boolean, _
  Optional ByRef Conn As SqlConnection = Nothing, _
  Optional ByRef Tran As SqlTransaction = Nothing)

        ' Deletes every tblDependency row where this document is the target (IsTargetTranType) or
        ' the source, matched on DocNo and TranType. The caller's connection and transaction are
        ' used only when both are given. Afterwards every dependency on every line has Index set
        ' to 0. If the delete fails, the Index values stay as they were and the error goes to the
        ' caller.
        Dim SQL As String, oline As OrderLineItem, ShipDt As ItemShipDate, Dep As Dep
        Dim oSQL As SQLHelper = Nothing
        Try
            SQL = " Delete From tblDependency Where "
            If IsTargetTranType Then
                SQL = SQL & " TargetID = @DocNo AND TargetTranType = @TranType"
            Else
                SQL = SQL & " SourceID = @DocNo AND SourceTranType = @TranType"
            End If
            Dim params() As SqlParameter = {New SqlParameter("@DocNo", Parent.DocNo), New SqlParameter("@TranType", CInt(Parent.TranType))}

            If Not IsNothing(Conn) And Not IsNothing(Tran) Then
                oSQL = New SQLHelper(False)
                oSQL.ExecNonQuery(SQL, Conn, Tran, params)
            Else
                oSQL = New SQLHelper
                oSQL.ExecNonQuery(SQL, Nothing, Nothing, params)
            End If

            For Each oline In Me
                For Each ShipDt In oline.ShipDates
                    For Each Dep In ShipDt.Dependency
                        Dep.Index = 0
                    Next
                Next
            Next
        Catch ex As Exception
            Throw
        Finally
            ' A connection supplied by the caller is left open.
            If Conn Is Nothing AndAlso oSQL IsNot Nothing Then
                oSQL.CloseConnection()
            End If

        End Try
    End Sub

End Class
