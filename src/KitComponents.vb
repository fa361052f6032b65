' Holds the ordered components of a kit, keyed by display order, and keeps the kit's rule-driven
' selections consistent. Components enter through Add and leave through Delete. Removed components
' are kept in a separate collection, and Delete also strips rules that point at the removed
' component. SetRuleSelection cascades default selections through dependent variable components,
' while SetRuleIncludes recomputes the visibility and inclusion of dependent selections from their
' precomponent. Total and SelectionCount walk every selection of every component, and HasChanged
' combines a local flag, each component's flag and display-order drift.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports log4net
<Serializable(), _
ProgId("KitComponents_NET.KitComponents")> Public Class KitComponents
    Implements System.Collections.IEnumerable
    Const MODNAME As String = "KitComponents"
    ''' <summary>
    ''' Live components, keyed by the CStr of the display order given to Add, and also reachable by
    ''' 1-based position.
    ''' </summary>
    Private colComponents As Collection

    ''' <summary>
    ''' Components removed by Delete, kept so callers can read them through DeletedItems.
    ''' </summary>
    Private colDelComponents As Collection
    Private m_HasChanged As Boolean
    Private m_Parent As Kit
    ''' <summary>
    ''' True while SetRuleSelection is cascading defaults; exposed read-only through
    ''' ChangingSOSelections.
    ''' </summary>
    Private mChangingSOSelections As Boolean
    ''' <summary>
    ''' Linear search by ComponentID. An ID of 0 means an unsaved component and raises error 521,
    ''' and an ID that is not present returns Nothing.
    ''' </summary>
    Public Function GetKitComponent(ByVal KitCompID As Long) As KitComponent
        Dim MyComp As KitComponent = Nothing
        If KitCompID = 0 Then
            ' You must save the item before assigning rules.
            RaiseError(521, "KitComponents.GetKitComponent", "You must save the item before assigning rules.")
        Else
            For Each MyComp In colComponents
                If MyComp.ComponentID = KitCompID Then Return MyComp
            Next
            ' For Each leaves the last element in MyComp, so it is cleared to report no match.
            MyComp = Nothing
        End If
        Return MyComp
    End Function
    Friend ReadOnly Property ChangingSOSelections() As Boolean
        Get
            Return mChangingSOSelections
        End Get
    End Property
    ''' <summary>
    ''' In each variable component that depends on CompID, marks as default the first selection a
    ''' rule pairs with ItemID. It then recurses with that component and selection, so the choice
    ''' cascades down the rule chain.
    ''' </summary>
    Friend Function SetRuleSelection(ByVal CompID As Long, ByVal ItemID As Long) As Boolean
        Dim vComp As KitComponent
        Dim Selection As KitSelection
        mChangingSOSelections = True
        For Each vComp In colComponents
            If vComp.ComponentType = NCDataTypes.KitType.variable Then
                If vComp.RuleComponents.PreCompExists(CompID) Then
                    For Each Selection In vComp.Selections
                        If vComp.RuleComponents.Exists(ItemID, Selection.ItemID) Then
                            Selection.IsDefault = True
                            SetRuleSelection(vComp.ComponentID, Selection.ItemID)
                            ' The recursive call clears the flag on exit, so it is raised again
                            ' for the rest of this loop.
                            mChangingSOSelections = True
                            Exit For
                        End If
                    Next
                End If
            End If
        Next
        mChangingSOSelections = False
        vComp = Nothing
        Selection = Nothing
    End Function
    ''' <summary>
    ''' Recomputes IsVisible and IsIncluded for the selections of components that carry rules of
    ''' their own. Only the first rule's precomponent drives this, since the inner loop exits after
    ''' one pass.
    ''' </summary>
    Friend Function SetRuleIncludes() As Boolean
        Dim vComp As KitComponent
        Dim PreComp As KitComponent
        Dim RuleComp As KitRuleComponent
        Dim Selection As KitSelection
        Dim PreSel As KitSelection
        For Each vComp In colComponents
            If vComp.RuleComponents.CompExists(vComp.ComponentID) Then
                For Each RuleComp In vComp.RuleComponents
                    PreComp = GetKitComponent(RuleComp.PreComponentID)
                    If PreComp.ComponentType = NCDataTypes.KitType.variable Then
                        PreSel = PreComp.Selections.DefaultSelection
                        ' A variable precomponent drives only YesNo components. A selection shows
                        ' when a rule pairs it with the precomponent's default item, and it then
                        ' regains its original inclusion; otherwise it is hidden and excluded.
                        If vComp.ComponentType = NCDataTypes.KitType.YesNo Then
                            For Each Selection In vComp.Selections
                                If vComp.RuleComponents.Exists(PreSel.ItemID, Selection.ItemID) Then
                                    Selection.IsVisible = True
                                    Selection.IsIncluded = Selection.OriginalIsIncluded
                                Else
                                    Selection.IsVisible = False
                                    Selection.IsIncluded = False
                                End If
                            Next
                        End If
                    ElseIf PreComp.ComponentType = NCDataTypes.KitType.YesNo Then
                        ' With a YesNo precomponent, every selection is hidden first. Each
                        ' rule-matched selection then copies the visibility of the matching
                        ' precomponent selection, with later precomponent selections overwriting
                        ' earlier ones.
                        For Each Selection In vComp.Selections
                            Selection.IsVisible = False
                            Selection.IsIncluded = False
                        Next
                        For Each PreSel In PreComp.Selections
                            For Each Selection In vComp.Selections
                                If vComp.RuleComponents.Exists(PreSel.ItemID, Selection.ItemID) Then
                                    Selection.IsVisible = PreSel.IsVisible
                                    If Selection.IsVisible Then
                                        Selection.IsIncluded = Selection.OriginalIsIncluded
                                    Else
                                        Selection.IsIncluded = False
                                    End If
                                End If
                            Next
                        Next
                    End If
                    Exit For
                Next
            End If
        Next
        vComp = Nothing
        Selection = Nothing
        PreComp = Nothing
        RuleComp = Nothing
        PreSel = Nothing
    End Function
    Public Property Parent() As Kit
        Get
            Parent = m_Parent
        End Get
        Set(ByVal Value As Kit)
            m_Parent = Value
        End Set
    End Property
    Friend Property DeletedItems() As Collection
        Get
            DeletedItems = colDelComponents
        End Get
        Set(ByVal Value As Collection)
            colDelComponents = Value
        End Set
    End Property
    Default Public ReadOnly Property Item(ByVal IndexKey As Object) As KitComponent
        Get
            Item = colComponents.Item(IndexKey)
        End Get
    End Property
    ''' <summary>
    ''' Per-unit price of the included selections. Recurring ones add QtyPerUnit*Price. One-time
    ''' ones are spread over Qty, e.g. QtyPerUnit 1, Price 30 and Qty 10 add 3. With Qty 0, one-time
    ''' selections are left out instead of being divided by zero.
    ''' </summary>
    Public ReadOnly Property Total(Optional ByVal Qty As Double = 0) As Double
        Get
            Dim vComp As KitComponent
            Dim Selection As KitSelection
            Dim i As Integer
            Dim j As Integer
            Dim dblTotal As Double

            dblTotal = 0
            For i = 1 To colComponents.Count
                vComp = colComponents.Item(i)
                For j = 1 To vComp.Selections.Count
                    Selection = vComp.Selections.Item(j)
                    If Selection.IsIncluded Then
                        If Not Selection.IsOneTime Then
                            dblTotal = dblTotal + (Selection.QtyPerUnit * Selection.Price)
                        ElseIf Qty <> 0 Then
                            dblTotal = dblTotal + ((Selection.QtyPerUnit / Qty) * Selection.Price)
                        End If

                    End If
                Next j
            Next i
            Total = dblTotal
            vComp = Nothing
            Selection = Nothing
        End Get
    End Property
    ''' <summary>
    ''' Reports a change if the local flag is set, if any component reports one, or if a component's
    ''' DisplayOrder differs from its 0-based position in enumeration order, e.g. orders 0, 1, 3
    ''' flag the third.
    ''' </summary>
    Public Property HasChanged() As Boolean
        Get
            Dim comp As KitComponent
            Dim i As Integer
            i = 0
            If m_HasChanged Then
                HasChanged = True
                Exit Property
            End If
            For Each comp In Me
                If comp.HasChanged Or comp.DisplayOrder <> i Then
                    HasChanged = True
                    Exit For
                End If
                i = i + 1
            Next
        End Get
        Set(ByVal Value As Boolean)
            Dim comp As KitComponent
            Dim i As Integer
            ' Setting propagates the same value to every component.
            m_HasChanged = Value
            For i = 1 To colComponents.Count
                comp = colComponents.Item(i)
                comp.HasChanged = Value
            Next
        End Set
    End Property
    Public ReadOnly Property Count() As Short
        Get
            Count = colComponents.Count()
        End Get
    End Property
    ''' <summary>
    ''' Counts every selection across all components; the Short counter overflows past 32767.
    ''' </summary>
    Public ReadOnly Property SelectionCount() As Short
        Get
            Dim Selection As KitSelection
            Dim vcomp As KitComponent
            Dim I As Short = 0
            For Each vcomp In Me
                For Each Selection In vcomp.Selections
                    I += 1
                Next
            Next
            Return I
        End Get
    End Property
    Private Sub Class_Initialize_Renamed()
        colComponents = New Collection
        colDelComponents = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        colComponents = Nothing
        colDelComponents = Nothing
    End Sub
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = colComponents.GetEnumerator
    End Function
    ''' <summary>
    ''' Linear scan by ComponentID; an empty collection gives False.
    ''' </summary>
    Public Function Contains(ByRef ComponentID As Integer) As Boolean
        Dim Comp As KitComponent
        For Each Comp In Me
            If Comp.ComponentID = ComponentID Then
                Contains = True
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Raises error 548 when the owning item is itself a kit selection. The component is keyed by
    ''' CStr(DispOrd), so a display order already in use makes Collection.Add fail.
    ''' </summary>
    Public Function Add(ByRef DispOrd As Short, Optional ByRef CompName As String = "", Optional ByRef Description As String = "", Optional ByRef CompType As NCDataTypes.KitType = NCDataTypes.KitType.fixed, Optional ByRef ComponentID As Integer = 0) As KitComponent
        Dim comp As KitComponent

        If IsKitSelection() Then
            RaiseError(548, "KitComponents:Add", "Items that are a selection in a kit cannot themselves have a kit.")
        End If

        comp = New KitComponent
        comp.Name = CompName
        comp.Parent = Me
        comp.ComponentID = ComponentID
        comp.Description = Description
        comp.ComponentType = CompType
        comp.DisplayOrder = DispOrd
        comp.Parent = Me
        colComponents.Add(comp, CStr(DispOrd))
        m_HasChanged = True
        Add = comp
    End Function

    ''' <summary>
    ''' IndexKey may be a 1-based position or a display-order key. The component's own rules are
    ''' cleared, and any component in the parent kit whose rules use it as a precomponent loses all
    ''' its rules. The component then moves to the deleted collection.
    ''' </summary>
    Public Sub Delete(ByRef IndexKey As Object)
        Dim vComp As KitComponent
        Dim lngCompID As Long

        vComp = colComponents.Item(IndexKey)
        vComp.RuleComponents.DeleteAll()
        lngCompID = vComp.ComponentID
        For Each PComp As KitComponent In Parent.Components
            If PComp.RuleComponents.PreCompExists(lngCompID) Then PComp.RuleComponents.DeleteAll()
        Next
        colDelComponents.Add(vComp)
        colComponents.Remove(IndexKey)
        m_HasChanged = True
    End Sub
    ''' <summary>
    ''' Looks up the owning item's ID in the KitSelection table. If the item is not loaded, nothing
    ''' is queried and False is returned.
    ''' </summary>
    Private Function IsKitSelection() As Boolean
        Dim ds As DataSet
        If Parent.Parent.IsLoaded Then
            Dim sql As New SQLHelper
            Try
                ds = sql.GetDataSet("SELECT KitSelectionItemID From KitSelection Where KitSelectionItemID =" & Parent.Parent.ID, Nothing, Nothing, Nothing, True)
                Return DsTableHasRows(ds, 0)
            Catch ex As Exception
                Throw ex
            Finally
                ' Closes the connection whether the query succeeds or fails.
                sql.CloseConnection()
            End Try
        End If
    End Function


End Class
