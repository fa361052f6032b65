Option Explicit On
Option Infer Off

Imports System.Data.SqlClient
Imports System.Collections
Imports System.Runtime.InteropServices

''' <summary>
''' Collection object used to support custom components that may select items.
''' </summary>
''' <remarks>All the selections for a variable custom component as well as each
''' level in a package-choices custom component are maintained in a collection 
''' object.</remarks>
<Serializable(), ProgId("KitSelections_NET.KitSelections")> _
Public Class KitSelections
    Implements System.Collections.IEnumerable

    Const MODNAME As String = "KitSelections"

    ''' <summary>
    ''' Current selections, keyed by the ItemID as text, so one ItemID can appear only once. Removed
    ''' selections move to colDelSelections so they can be restored later.
    ''' </summary>
    Private colSelections As Collection
    Private colDelSelections As Collection

    'local variable to hold a reference to the parent 
    'custom component object to which this variable
    '(or choices level) is to be added
    Private m_Parent As KitComponent

    Public Property Parent() As KitComponent
        Get
            Parent = m_Parent
        End Get
        Set(ByVal parentObj As KitComponent)
            m_Parent = parentObj
        End Set
    End Property

    Friend ReadOnly Property SelectionsCollection() As Collection
        Get
            SelectionsCollection = colSelections
        End Get
    End Property

    ''' <summary>
    ''' Allows a caller to retrieve an individual selection in a custom compoment
    ''' </summary>
    ''' <param name="IndexKey">A value that may be used to retrieve a selection
    ''' from the collection and may be a string or integer.</param>
    ''' <remarks>When using the Item method, the caller may retrieve an item from the
    ''' collection.</remarks>
    Default Public ReadOnly Property Item(ByVal IndexKey As Object) As KitSelection
        Get
            Item = colSelections.Item(IndexKey)
        End Get
    End Property

    ''' <summary>
    ''' Returns the count of items in the collection.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Count = colSelections.Count()
        End Get
    End Property

    Friend ReadOnly Property DeletedItems() As Collection
        Get
            DeletedItems = colDelSelections
        End Get
    End Property

    'calculates the total of the price for a select
    Public ReadOnly Property Total() As Double
        Get
            ' Only the first default selection is priced, and the others are ignored. For example,
            ' Price 12.5 and QtyPerUnit 4 give 50. The total is 0 when no selection is the
            ' default.
            Dim grandTotal As Double = 0
            Dim obj As KitSelection
            For Each obj In colSelections
                If obj.IsDefault = True Then
                    grandTotal = obj.Price * obj.QtyPerUnit
                    Exit For
                End If
            Next
            Return grandTotal
        End Get
    End Property

    Private m_HasChanged As Boolean
    Public Property HasChanged() As Boolean
        Get
            ' The collection counts as changed if its own flag is set or any selection reports a
            ' change. If neither holds, the getter falls through and returns False.
            If m_HasChanged = True Then
                Return True
            Else
                For i As Integer = 1 To colSelections.Count
                    Dim obj As KitSelection = CType(colSelections.Item(i), KitSelection)
                    If obj.HasChanged = True Then
                        Return True
                    End If
                Next
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Setting the flag also pushes the same value to every selection, so setting False
            ' clears all of their flags too.
            m_HasChanged = value
            For i As Integer = 1 To colSelections.Count
                Dim obj As KitSelection = CType(colSelections.Item(i), KitSelection)
                obj.HasChanged = value
            Next
        End Set
    End Property


    Public Function GetEnumerator() As System.Collections.IEnumerator _
        Implements System.Collections.IEnumerable.GetEnumerator

        Return colSelections.GetEnumerator
    End Function

    ''' <summary>
    ''' Matches on ItemID by walking the items, not by key lookup. Returns False when nothing
    ''' matches.
    ''' </summary>
    Public Function Contains(ByRef ItemID As Integer) As Boolean

        Dim selection As KitSelection

        For Each selection In Me
            If selection.ItemID = ItemID Then
                Contains = True
                Exit For
            End If
        Next

    End Function


    ''' <summary>
    ''' Deletes an existing selection.
    ''' </summary>
    ''' <param name="IndexKey">A value to use to identify the selection that is to
    ''' be used and may be a string or integer.</param>
    ''' <remarks>This method differs from the regular Collection Remove method in that
    ''' a reference to the item removed is retained in case an undelete is required.
    ''' Additionally, the check to ensure that a Variable Identified Selection isn't 
    ''' deleted before another is set as the default is done here enforcing the rules
    ''' in the object rather than trusting the caller to handle this consistently.</remarks>
    Public Sub Remove(ByRef IndexKey As Object)
        ' The index may be a position (1-based) or the ItemID text key.
        Dim obj As KitSelection = CType(colSelections.Item(IndexKey), KitSelection)
        ' A variable component must always keep a default, so removing it raises error 521 and
        ' leaves both collections unchanged.
        If Parent.ComponentType = NCDataTypes.KitType.variable And obj.IsDefault = True Then
            Dim errNum As Integer = 521
            Dim errSource As String = "KitSelections:Remove"
            RaiseError(errNum, errSource, "The default selection on a variable component cannot be deleted.")
            Exit Sub
        End If

        'Before a selection can be removed, let's check all rules for any references to this selection
        For Each kv As KitComponent In Parent.Parent.Parent.Components
            For Each kr As KitRuleComponent In kv.RuleComponents
                If kr.PreComponentItemID = obj.ItemID Or kr.KitComponentItemID = obj.ItemID Then
                    kv.RuleComponents.DeleteAll()
                    Exit For
                End If
            Next
        Next

        ' The selection is kept in the deleted list before it is removed, so an undelete can still
        ' find it.
        colDelSelections.Add(obj)
        colSelections.Remove(IndexKey)
        m_HasChanged = True
    End Sub

    Private Sub Class_Initialize_Renamed()
        colSelections = New Collection
        colDelSelections = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        colSelections = Nothing
        colDelSelections = Nothing
    End Sub

    ''' <summary>
    ''' Returns the first selection flagged IsDefault, or Nothing when there is none.
    ''' </summary>
    Public Function DefaultSelection() As KitSelection
        Dim obj As KitSelection
        For Each obj In colSelections
            If obj.IsDefault = True Then
                Return obj
            End If
        Next obj
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the selection that was the default when added, so it can be compared with the
    ''' current default. Returns Nothing when none was.
    ''' </summary>
    Public Function OriginalDefaultSelection() As KitSelection
        For i As Integer = 1 To colSelections.Count
            Dim obj As KitSelection = CType(colSelections.Item(i), KitSelection)
            If obj.IsOriginalDefault = True Then
                Return obj
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds a new selection to a custom ocmponent selection collection.
    ''' </summary>
    ''' <param name="ItemID">The IM ItemID of the item to add as a selection.</param>
    ''' <param name="ItemName">The Description of the item to add.</param>
    ''' <param name="Price">The Price of the item to add.</param>
    ''' <param name="QtyPerUnit">The QtyPerUnit to use when adding this selection.</param>
    ''' <param name="bDefault">True or False to indicate whether this item should be the
    ''' default selection within the custom component.</param>
    ''' <param name="Before">A key or index associated with an existing selection prior to
    ''' which the new item is added.</param>
    ''' <param name="SalesDesc">Describes an optional SalesDescription for the added 
    ''' selection.</param>
    ''' <param name="IsOneTime">Describes whether or not this item should be added as 
    ''' a OneTime ESA Item.</param>
    ''' <returns>Newly added KitSelection object</returns>
    Public Function Add(ByRef ItemID As Integer, _
                        ByRef ItemName As String, _
                        Optional ByRef Price As Double = -1, _
                        Optional ByRef QtyPerUnit As Double = 1, _
                        Optional ByRef bDefault As Boolean = False, _
                        Optional ByRef Before As Short = 0, _
                        Optional ByVal SalesDesc As String = "", _
                        Optional ByVal IsOneTime As Boolean = False, _
                        Optional ByVal StdPrice As Double = 0, _
                        Optional ByVal StdCost As Double = 0 _
                        ) As KitSelection

        Dim oNewSelection As KitSelection
        Dim db As SQLHelper

        'create a new KitSelection object
        oNewSelection = New KitSelection

        'set its properties to the values passed through to the method
        oNewSelection.Parent = Me
        oNewSelection.ItemID = ItemID
        oNewSelection.ItemName = ItemName
        oNewSelection.QtyPerUnit = QtyPerUnit
        ' Original values record the state at add time for later change comparison.
        oNewSelection.OriginalQtyPerUnit = QtyPerUnit
        oNewSelection.SalesDescription = SalesDesc
        oNewSelection.IsOneTime = IsOneTime
        oNewSelection.StandardCost = StdCost
        oNewSelection.StandardPrice = StdPrice

        db = New SQLHelper

        'by default, selections don't have pricing information if they're selected
        'in the define custom form, load their price on the fly.
        If Price = -1 Then
            Dim priceParams As SqlParameter() = New SqlParameter() { _
                New SqlParameter("@ItemID", ItemID), _
                New SqlParameter("@QtyPerUnit", QtyPerUnit)}
            Dim myDataSet As DataSet = db.GetDataSet("exec sp_GetPrice @ItemID,@QtyPerUnit", Nothing, Nothing, priceParams, True)
            If myDataSet.Tables(0).Rows.Count > 0 Then
                oNewSelection.LoadPrice = CDbl(myDataSet.Tables(0).Rows(0)("Price"))
                oNewSelection.OriginalPrice = CDbl(myDataSet.Tables(0).Rows(0)("Price"))
            End If
        Else
            oNewSelection.LoadPrice = Price
            oNewSelection.OriginalPrice = Price
        End If

        ' The first selection becomes the default only when the object four Parent levels up
        ' reports IsLoaded. Otherwise the caller's bDefault is used as given.
        If Me.Count < 1 And Parent.Parent.Parent.Parent.IsLoaded Then
            'If there is no selection in the collection yet,
            'make this selection the default
            oNewSelection.IsDefault = True
            oNewSelection.IsOriginalDefault = True
        Else
            oNewSelection.IsDefault = bDefault
            oNewSelection.IsOriginalDefault = bDefault
        End If

        ' Errors are trapped here so a failed Add, such as a duplicate ItemID key, is reported as
        ' error 530.
        On Error Resume Next

        'Add this selection to the Selections collection, at the
        'position specified (if applicable)
        If Before > 0 And Before <= colSelections.Count Then
            colSelections.Add(oNewSelection, CStr(oNewSelection.ItemID), Before)
        Else
            colSelections.Add(oNewSelection, CStr(oNewSelection.ItemID))
        End If

        If Err.Number <> 0 Then
            On Error GoTo 0
            Dim errNum As Integer = 530
            Dim errSource As String = "KitSelections:Add"
            RaiseError(errNum, errSource, "")
        Else
            On Error GoTo 0
        End If

        'cleanup
        db.CloseConnection()

        ' Adding a selection always marks the collection as changed.
        m_HasChanged = True

        'return the new object
        Return oNewSelection

    End Function

    ''' <summary>
    ''' True as soon as any selection is flagged IsDefault.
    ''' </summary>
    Friend Function HasDefaultSelection() As Boolean
        For Each ks As KitSelection In Me
            If ks.IsDefault Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
