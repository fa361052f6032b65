' Keeps the ItemToFill lines of one OrderToFill in a VB Collection keyed by each line's
' DisplayOrder string. Each new line's Parent is set to this collection, so lines can reach the
' order through it.
Option Explicit On

<System.Runtime.InteropServices.ProgId("ItemsToFill_NET.ItemsToFill")> Public Class ItemsToFill
    Implements System.Collections.IEnumerable
    Const MODNAME As String = "ItemsToFill"
    Private mItems As Collection
    Private mParent As OrderToFill
    Friend TicketField As String
    Private mobjPrefs As CompanyPreference
    Private mobjFlds As CustomFields
    Friend Property Parent() As OrderToFill
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As OrderToFill)
            mParent = Value
        End Set
    End Property
    Public ReadOnly Property Count() As Short
        Get
            Count = CShort(mItems.Count)
        End Get
    End Property
    Public Function AddItem(ByRef DisplayOrd As String) As ItemToFill
        'Get a temporary item object
        Dim objItem As New ItemToFill
        'Set the values for the user-defined key
        objItem.DisplayOrder = DisplayOrd
        objItem.Parent = Me
        ' A DisplayOrder that is already present makes Collection.Add throw, so each display order
        ' can appear only once.
        mItems.Add(objItem, CStr(objItem.DisplayOrder))
        AddItem = objItem
    End Function
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mItems.GetEnumerator()
    End Function
    Public Function Item(ByRef Index As Object) As ItemToFill
        ' A string argument is looked up as a key, and a numeric one as a 1-based position.
        Item = CType(mItems.Item(Index), ItemToFill)
    End Function
    Private Sub Class_Initialize_Renamed()
        mItems = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        mItems = Nothing
    End Sub

    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    Public Function Contains(ByRef Index As Object) As Boolean
        ' Converts the argument to a string, so it only ever matches keys, never positions.
        Contains = mItems.Contains(CStr(Index))
    End Function
    Public Function ConatinsDocLineNumber(ByRef obj As FillLineItem) As Boolean
        ' Tests the line's Index against the DisplayOrder keys, so it matches only where the two
        ' values agree.
        ConatinsDocLineNumber = mItems.Contains(CStr(obj.Index))
    End Function

    Public Function Delete(ByRef Disp As String) As Boolean
        ' Returns True whenever it returns; a missing key throws from Collection.Remove.
        mItems.Remove(Disp)
        Delete = True
    End Function

End Class
