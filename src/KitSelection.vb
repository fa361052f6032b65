' Represents one item option inside a kit component. It holds the item, price, quantity per unit,
' default and included flags and a link to a bill-of-materials component, plus original-value
' snapshots. Most setters validate against ancestor objects reached through the Parent chain and
' raise the changed flag. The ItemID and QtyPerUnit setters query the database through SQLHelper.
' Changing the default selection or a BOM link updates sibling selections across every component,
' so Parent must be assigned before those setters run. In sales-order mode, a shared object passed
' in through CurrentObj lets quantity changes re-price the selection by stored procedure.
Imports System.Data.SqlClient

<Serializable()> _
<System.Runtime.InteropServices.ProgId("KitSelection_NET.KitSelection")> _
Public Class KitSelection

    Private Const MODNAME As String = "KitSelection"

    Private mItemID As Integer
    Private mItemName As String
    Private mPrice As Double
    Private mKitSelectionID As Integer
    Private mIsDefault As Boolean
    Private mQtyPerUnit As Double
    Private mBOMCompID As Integer
    Private mHasChanged As Boolean
    Private mParent As KitSelections
    ''' <summary>
    ''' Starts as True, but the IsIncluded getter reads it only for Yes/No components; other types
    ''' derive inclusion instead.
    ''' </summary>
    Private mIsIncluded As Boolean = True
    Private mIsShippedCleared As Boolean
    ''' <summary>
    ''' The four Original* fields are plain snapshots written and read only through their own
    ''' properties; nothing in this class compares against them.
    ''' </summary>
    Private mIsOriginalDefault As Boolean
    Private mOriginalQtyPerUnit As Double
    Private mOriginalPrice As Double
    ''' <summary>
    ''' Holds "process,component" as two comma-separated integers that locate a BOM component which
    ''' has not been saved yet and so has no ComponentID.
    ''' </summary>
    Private mNewBomCompInfo As String
    Private mSalesDescription As String
    Private mOriginalIsIncluded As Boolean
    Private mIsVisible As Boolean = True
    Private mIsOneTime As Boolean
    Private mStdCost As Double
    Private mStdPrice As Double

    ''' <summary>
    ''' A late-bound object the QtyPerUnit setter reads IsLoaded, Customer, FX.ID and
    ''' FX.ExchangeRate from; while it is Nothing, quantity changes never trigger re-pricing.
    ''' </summary>
    Private objShare As Object

    Friend WriteOnly Property CurrentObj() As Object
        Set(ByVal value As Object)
            objShare = value
        End Set
    End Property

    ''' <summary>
    ''' Loads a price directly, without the value comparison or the UpdateKitPrice preference check
    ''' that the Price setter applies, and always marks the selection changed.
    ''' </summary>
    Public WriteOnly Property LoadPrice() As Double
        Set(ByVal Value As Double)
            mHasChanged = True
            mPrice = Value
        End Set
    End Property

    ''' <summary>
    ''' StandardCost, StandardPrice, IsVisible, SalesDescription, the Original* properties and
    ''' IsShippedOrCleared store values without touching mHasChanged.
    ''' </summary>
    Public Property StandardCost() As Double

        Get
            Return mStdCost
        End Get
        Set(ByVal value As Double)
            mStdCost = value
        End Set
    End Property

    Public Property StandardPrice() As Double

        Get
            Return mStdPrice
        End Get
        Set(ByVal value As Double)
            mStdPrice = value
        End Set
    End Property

    Public Property IsOneTime() As Boolean
        Get
            Return mIsOneTime
        End Get
        Set(ByVal Value As Boolean)
            ' Goes through ChangeVal with mHasChanged, so change tracking is left to that helper
            ' rather than set here.
            mIsOneTime = ChangeVal(True, mIsOneTime, Value, mHasChanged)
        End Set
    End Property

    Public Property IsVisible() As Boolean
        Get
            Return mIsVisible
        End Get
        Set(ByVal Value As Boolean)
            mIsVisible = Value
        End Set
    End Property

    Public Property SalesDescription() As String
        Get
            Return mSalesDescription
        End Get
        Set(ByVal Value As String)
            mSalesDescription = Value
        End Set
    End Property

    Public Property OriginalPrice() As Double
        Get
            Return mOriginalPrice
        End Get
        Set(ByVal Value As Double)
            mOriginalPrice = Value
        End Set
    End Property

    Public Property OriginalQtyPerUnit() As Double
        Get
            Return mOriginalQtyPerUnit
        End Get
        Set(ByVal Value As Double)
            mOriginalQtyPerUnit = Value
        End Set
    End Property

    Public Property IsOriginalDefault() As Boolean
        Get
            Return mIsOriginalDefault
        End Get
        Set(ByVal Value As Boolean)
            mIsOriginalDefault = Value
        End Set
    End Property

    Public Property IsShippedOrCleared() As Boolean
        Get
            Return mIsShippedCleared
        End Get
        Set(ByVal Value As Boolean)
            mIsShippedCleared = Value
        End Set
    End Property

    Public Property IsIncluded() As Boolean
        Get
            ' Inclusion depends on the owning component's kit type. Fixed is always included,
            ' variable follows IsDefault, and Yes/No uses the stored flag. Any other type yields
            ' False; for example, a non-default selection of a variable component reports False.
            Select Case Parent.Parent.ComponentType
                Case NCDataTypes.KitType.fixed
                    Return True
                Case NCDataTypes.KitType.variable
                    Return IsDefault
                Case NCDataTypes.KitType.YesNo
                    Return mIsIncluded
                Case Else
                    Return False
            End Select
        End Get
        Set(ByVal Value As Boolean)
            ' Only Yes/No components keep an independent included flag, so other types raise error
            ' 548 here.
            If Parent.Parent.ComponentType <> NCDataTypes.KitType.YesNo Then
                RaiseError(548, "KitSelection:IsIncluded_let", _
                    "Only selection for components of the type 'Yes/No' can have their included state changed.")
            End If
            mIsIncluded = ChangeVal(True, mIsIncluded, Value, mHasChanged)
        End Set
    End Property

    Public Property OriginalIsIncluded() As Boolean
        Get
            Return mOriginalIsIncluded
        End Get
        Set(ByVal Value As Boolean)
            mOriginalIsIncluded = Value
        End Set
    End Property

    Public Property BOMComponentID() As Integer
        Get
            'BOMComponentID can be either the BOM Component ID or it the selection is a new selection that
            'is being linked to a BOM Component whose Selection has not yet been saved, the ID of the BOMComponent
            'defined by the new selection's NewBOMComponentInfo property.
            If mBOMCompID <> 0 Or NewBOMCompInfo = "" Then
                ' A saved link, or no pending link, returns the stored ID, which is 0 when
                ' unlinked.
                Return mBOMCompID
            Else
                ' For a pending link such as "2,5", the first field picks the process and the
                ' second picks the component within it in the top-level item's BOM, and that
                ' component's ID is returned.
                Return Parent.Parent.Parent.Parent.Parent.ItemBOM.Processes( _
                    Split(NewBOMCompInfo, ",")(0)).Components( _
                    Split(NewBOMCompInfo, ",")(1)).ComponentID
            End If
        End Get
        Set(ByVal Value As Integer)
            Dim kc As KitComponent
            Dim ks As KitSelection
            Dim lngKC As Integer
            Dim lngKS As Integer

            ' Compares against the property, not the field, so a value equal to the ID derived
            ' from a pending link is also treated as unchanged.
            If BOMComponentID = Value Then Exit Property 'No need to set value if it is not changing

            ' Outside sales-order mode, the BOM component's item must match this selection's item.
            ' GetComponentItemID returns 0 when the ID is not found, and a Value of 0 (unlinking)
            ' skips this check.
            If GetComponentItemID(Value) <> ItemID And Value <> 0 And Parent.Parent.Parent.Parent.ForSO = False Then
                RaiseError(548, "KitSelection:Let_BOMComponentID", _
                    "The linked Kit Item and BOM Item must be the same item.")
            ElseIf Parent.Parent.ComponentType = NCDataTypes.KitType.variable And IsDefault = False And Parent.Parent.Parent.Parent.ForSO = False Then
                RaiseError(548, "KitSelection:Let_BOMComponentID", _
                    "Only the default Kit Selection for a 'variable' component can be linked/configured with a BOM Item.")
            Else
                ' Keeps each BOM component linked to at most one selection by unlinking every
                ' other selection in every component that holds the same ID. Those inner
                ' assignments pass 0, so they skip this loop and do not recurse further.
                If Value <> 0 Then
                    For lngKC = 1 To Parent.Parent.Parent.Count
                        kc = Parent.Parent.Parent(lngKC)
                        For lngKS = 1 To kc.Selections.Count
                            ks = kc.Selections(lngKS)
                            If ks.BOMComponentID = Value Then
                                ks.BOMComponentID = 0
                            End If
                        Next lngKS
                    Next lngKC
                End If
                mBOMCompID = Value
                mHasChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The ancestor chain is used by depth. Parent.Parent supplies ComponentType, ComponentID and
    ''' RuleComponents; the third level is the indexable component collection; the fourth supplies
    ''' ForSO and Components; the fifth supplies ItemBOM, objPrefs, IsLoaded, ItemType and
    ''' UpdateKitPrice.
    ''' </summary>
    Public Property Parent() As KitSelections
        Get
            Return mParent
        End Get
        Set(ByVal Value As KitSelections)
            mParent = Value
        End Set
    End Property

    Public Property ItemID() As Integer
        Get
            Return mItemID
        End Get
        Set(ByVal Value As Integer)
            Dim SQL As String
            Dim SQLHelper As SQLHelper
            Dim ds As DataSet

            ' Re-assigning the current item skips the database round trip entirely.
            If Value <> mItemID Then
                SQLHelper = New SQLHelper
                Try
                    ' Any row in KitComponent with this KitItemID means the item owns a kit
                    ' itself, and nesting a kit inside a kit is refused.
                    SQL = "Select KitItemID From KitComponent Where KitItemID = " & CStr(Value)
                    ds = SQLHelper.GetDataSet(SQL, Nothing, Nothing, Nothing, True)

                    If ds.Tables(0).Rows.Count = 0 Then
                        mHasChanged = True
                        mItemID = Value
                    Else
                        Throw New Exception("Items that have kits cannot be added as a kit selection to another kit.")
                    End If
                Catch ex As Exception
                    Throw ex
                Finally
                    ' The connection is closed on success, on rejection and on query failure
                    ' alike.
                    SQLHelper.CloseConnection()
                End Try
            End If

        End Set
    End Property

    Public Property ItemName() As String
        Get
            Return mItemName
        End Get
        Set(ByVal Value As String)
            ' VB string inequality treats Nothing and "" as equal, so switching between them does
            ' not mark a change.
            If Value <> mItemName Then mHasChanged = True
            mItemName = Value
        End Set
    End Property

    Public Property Price() As Double
        Get
            Return mPrice
        End Get
        Set(ByVal Value As Double)
            If Value <> mPrice Then
                ' While the UpdateKitPrice preference is on and the top-level item is loaded,
                ' manual price edits raise error 527. Before loading finishes, values are
                ' accepted, and LoadPrice bypasses this check entirely.
                If CBool(Parent.Parent.Parent.Parent.Parent.objPrefs.GetValue("UpdateKitPrice", False)) And Parent.Parent.Parent.Parent.Parent.IsLoaded Then
                    RaiseError(527, "KitSelection:Price_let", _
                        "To edit a Kit Selections Price you must shut off the preference that requires Kit Selections to have the same price as its item's.")
                Else
                    mHasChanged = True
                    mPrice = Value
                End If
            End If
        End Set
    End Property

    Public Property QtyPerUnit() As Double
        Get
            Return mQtyPerUnit
        End Get
        Set(ByVal Value As Double)
            Dim dsTmp As DataSet
            Dim SQLHelper As New SQLHelper
            Dim strSQLstmt As String
            Dim Params() As SqlParameter

            If Value <> mQtyPerUnit Then
                mHasChanged = True
                ' The old quantity is kept so it can be restored if pricing fails.
                Dim dblOldQty As Double = mQtyPerUnit
                ' Assigned before the price lookup because the @QtyPerUnit parameter below reads
                ' the property, which must already return the new quantity.
                mQtyPerUnit = Value
                If Parent.Parent.Parent.Parent.ForSO Then
                    If objShare IsNot Nothing Then
                        ' Re-pricing happens only when the KitPricing preference is on and the
                        ' shared object reports it is loaded.
                        If CBool(Parent.Parent.Parent.Parent.Parent.objPrefs.GetValue("KitPricing", False)) And objShare.IsLoaded Then
                            ' kit is a pricing group so we need to get a price for the item based on the qty
                            strSQLstmt = "exec sp_GetPrice @ItemID,@QtyPerUnit,@Customer,@FXID,@ExchangeRate,NULL,@KitSelectionID"
                            Params = New SqlParameter() { _
                                New SqlParameter("@ItemID", ItemID), _
                                New SqlParameter("@QtyPerUnit", QtyPerUnit), _
                                New SqlParameter("@Customer", CStr(objShare.Customer)), _
                                New SqlParameter("@FXID", objShare.FX.ID), _
                                New SqlParameter("@ExchangeRate", objShare.FX.ExchangeRate), _
                                New SqlParameter("@KitSelectionID", KitSelectionID)}

                            Try
                                dsTmp = SQLHelper.GetDataSet(strSQLstmt, Nothing, Nothing, Params)
                                ' Takes Price from the first returned row and assigns it through
                                ' the Price setter, so the UpdateKitPrice preference check still
                                ' applies. For example, changing the quantity from 1 to 3 asks
                                ' sp_GetPrice for the price at 3.
                                Price = dsTmp.Tables(0).Rows(0).Item("Price")
                            Catch
                                ' On any failure the quantity reverts, for example from 3 back to
                                ' 1, before the exception is rethrown.
                                mQtyPerUnit = dblOldQty
                                Throw
                            Finally
                                SQLHelper.CloseConnection()
                            End Try
                            dsTmp = Nothing
                        End If
                    Else
                        'can not get to share object at this point
                    End If
                End If
                dsTmp = Nothing
            End If
        End Set
    End Property

    Public Property KitSelectionID() As Integer
        Get
            Return mKitSelectionID
        End Get
        Set(ByVal Value As Integer)
            If Value <> mKitSelectionID Then mHasChanged = True
            mKitSelectionID = Value
        End Set
    End Property

    Public Property IsDefault() As Boolean
        Get
            Return mIsDefault
        End Get
        Set(ByVal Value As Boolean)
            If mIsDefault <> Value Then
                ' The validation and side effects below apply only once the top-level item is
                ' loaded; during loading, only the final flag update and rule refresh run.
                If Parent.Parent.Parent.Parent.Parent.IsLoaded Then
                    If Not Value Then
                        ' Defaults can only move to another selection, so clearing the flag on the
                        ' current default is rejected with error 530.
                        RaiseError(530, "KitSelection:IsDefault", "A selection cannot be set to not default. Pick another selection to be default.")
                    End If
                    If Parent.Parent.ComponentType = NCDataTypes.KitType.variable And Parent.DefaultSelection Is Nothing = False Then
                        If Parent.DefaultSelection.BOMComponentID <> 0 Then
                            'This is the case where a new selection is being set to default. The normal order of operations is  
                            '1.  Set the old selection to default
                            '2.  Set the new selection to default.
                            'Thus, in normal  cases, this code would not be encountered when changing the Item's kit.
                            'The only way that it would be encountered is if we are going into a previously saved Quote before
                            'the spec was changed to allow kit configuration.  In this case, we just take the existing selection's
                            'BOMCompID and give it to our newly defaulted selection
                            'Will only use in situations where we are changing the default Kit on the Quote.
                            If Parent.Parent.Parent.Parent.ForSO Then
                                ' The BOMComponentID setter already unlinks every other holder of
                                ' that ID, including the old default, so the next line meets an
                                ' unchanged value. The setter's item-match and variable-default
                                ' checks do not apply here because ForSO is true.
                                BOMComponentID = Parent.DefaultSelection.BOMComponentID
                                Parent.DefaultSelection.BOMComponentID = 0
                            Else
                                RaiseError(530, "KitSelection:IsDefault", "The currently default item is linked/configured with a BOM Item. This linkage must be removed before setting a new item as default.")
                            End If
                        Else
                            'Deleting the pre-conditions for the Kit Component only needs to be done for the ERP (Sales Order).
                            'This is not done for the Quote Entry Software because the Kit Rule tab can be entered and accessed independently
                            'from setting the Kit Item for a given component.  When switching Kit Items here on the Quote Entry Software,
                            'pre-condtion rule selection lines are not automatically deleted.  You need to access the Kit Rule tab and delete
                            'them before switching out a Kit Item.
                            If Parent.Parent.Parent.Parent.ForSO = False Then
                                ' Outside sales-order mode, switching the default removes this
                                ' component's rule lines and those of any component whose rules
                                ' have this component as a precondition.
                                Parent.Parent.RuleComponents.DeleteAll()
                                For Each kc As KitComponent In Parent.Parent.Parent.Parent.Components
                                    If kc.RuleComponents.PreCompExists(Parent.Parent.ComponentID) Then
                                        kc.RuleComponents.DeleteAll()
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' At this point DefaultSelection is still the previous default. SetNotDefault
                    ' clears it without re-entering this setter, which would otherwise raise the
                    ' "cannot be set to not default" error.
                    If Parent.Count > 0 AndAlso Parent.DefaultSelection IsNot Nothing Then Parent.DefaultSelection.SetNotDefault(False)
                    If Parent.Parent.Parent.Parent.Parent.IsLoaded And Parent.Parent.Parent.Parent.Parent.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group And IsIncluded Then
                        If Parent.Parent.Parent.Parent.ForSO = False Then
                            ' Only group-type items, and only when this selection counts as
                            ' included, recompute the kit price outside sales-order mode.
                            Parent.Parent.Parent.Parent.Parent.UpdateKitPrice()
                        End If
                    End If
                    ' In sales-order mode, variable components push the chosen item into the rule
                    ' selections unless the collection is already changing selections itself,
                    ' which avoids re-entry.
                    If Parent.Parent.Parent.ChangingSOSelections = False And _
                        Parent.Parent.ComponentType = NCDataTypes.KitType.variable And _
                        Parent.Parent.Parent.Parent.ForSO Then
                        If Parent.HasDefaultSelection = False Then mIsDefault = ChangeVal(True, mIsDefault, True, mHasChanged)
                        'Setting the selection as default implicitely sets all the other selections as not default.
                        'Thus, no need to set explicitely
                        Parent.Parent.Parent.SetRuleSelection(Parent.Parent.ComponentID, ItemID)
                    End If
                End If
                ' Passes True rather than Value, then refreshes rule includes for the whole
                ' component collection.
                mIsDefault = ChangeVal(True, mIsDefault, True, mHasChanged)
                Parent.Parent.Parent.SetRuleIncludes()
            End If
        End Set
    End Property

    Public Property HasChanged() As Boolean
        Get
            Return mHasChanged
        End Get
        Set(ByVal value As Boolean)
            mHasChanged = value
        End Set
    End Property

    Public Property NewBOMCompInfo() As String
        Get
            Return mNewBomCompInfo
        End Get
        Set(ByVal Value As String)
            Dim kc As KitComponent
            Dim ks As KitSelection
            Dim intBOMCompID As Integer
            Dim intkcItemID As Integer

            ' An empty value clears the pending link; otherwise both comma-separated fields are
            ' converted with CInt, which throws on non-numeric text.
            If mNewBomCompInfo <> Value Then
                If Value = "" Then
                    mNewBomCompInfo = Value
                    mHasChanged = True
                Else
                    intBOMCompID = CInt(Split(Value, ",")(0))
                    intkcItemID = CInt(Split(Value, ",")(1))
                    If Parent.Parent.Parent.Parent.Parent.ItemBOM.Processes(intBOMCompID).Components(intkcItemID).CompItemID <> ItemID And CDbl(Value) <> 0 And Parent.Parent.Parent.Parent.ForSO = False Then
                        RaiseError(548, "KitSelection:Let_BOMComponentID", _
                            "The linked Kit Item and BOM Item must be the same item.")
                    ElseIf Parent.Parent.ComponentType = NCDataTypes.KitType.variable And IsDefault = False And Parent.Parent.Parent.Parent.ForSO = False Then
                        RaiseError(548, "KitSelection:Let_BOMComponentID", _
                            "Only the default Kit Selection for a 'variable' component can be linked/configured with a BOM Item.")
                    ElseIf Parent.Parent.Parent.Parent.Parent.ItemBOM.Processes(intBOMCompID).Components(intkcItemID).ComponentID <> 0 And Parent.Parent.Parent.Parent.ForSO = False Then
                        RaiseError(548, "KitSelection:Let_BOMComponentID", _
                            "Use the BOMComponentID property for BOM Components that have already been saved.")
                    Else
                        ' Clears the same pending link from every other selection, so only one
                        ' selection holds it. Those inner assignments pass "", which takes the
                        ' simple clearing branch.
                        For Each kc In Parent.Parent.Parent
                            For Each ks In kc.Selections
                                If ks.NewBOMCompInfo = Value Then
                                    ks.NewBOMCompInfo = ""
                                End If
                            Next
                        Next
                        mNewBomCompInfo = Value
                        mHasChanged = True
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Scans every process and component of the top-level item's BOM and returns the first match's
    ''' item ID; with no match, the function's default result of 0 is returned. CompID is only read,
    ''' never modified.
    ''' </summary>
    Private Function GetComponentItemID(ByRef CompID As Integer) As Integer
        Dim lngProcess As Integer
        Dim lngIndex As Integer
        Dim objComponent As BOMComponent
        Dim objProcess As BOMProcess

        For lngProcess = 1 To Parent.Parent.Parent.Parent.Parent.ItemBOM.Processes.Count
            objProcess = Parent.Parent.Parent.Parent.Parent.ItemBOM.Processes(lngProcess)
            For lngIndex = 1 To objProcess.Components.Count
                objComponent = objProcess.Components.Item2(lngIndex)
                If objComponent.ComponentID = CompID Then
                    GetComponentItemID = objComponent.CompItemID
                    Exit Function
                End If
            Next
        Next
    End Function

    ''' <summary>
    ''' Leaves Parent unset, and most setters dereference the Parent chain, so it must be assigned
    ''' before they are used.
    ''' </summary>
    Public Sub New() 'Constructor Function
    End Sub

    'This is the only snippet of code that sets these 2 variables and it is just to make sure that they are not set to 2 default
    'Selections.  It is needed and is used during the validate code.  This workaround was put in place because this is the only,
    'pure setting call to the isdefault property.  This carries risk if the isdefault code is ever rewritten.  But, if careful,
    'this should still work.
    Friend Sub SetNotDefault(Optional ByVal Value As Boolean = False)
        ' Defaults to False and skips all of IsDefault's validation, rule and pricing side
        ' effects, changing only the flag and, through ChangeVal, the changed state.
        mIsDefault = ChangeVal(True, mIsDefault, Value, mHasChanged)
    End Sub

    Friend Sub SetIncluded(Optional ByVal Value As Boolean = False)
        ' Sets the included flag without the Yes/No type check that the IsIncluded setter
        ' enforces; the getter reads this flag only for Yes/No components.
        mIsIncluded = ChangeVal(True, mIsIncluded, Value, mHasChanged)
    End Sub

End Class
