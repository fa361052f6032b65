' Keeps an item's vendor entries in a VB Collection keyed by vendor number, plus a separate
' collection of removed entries that already had a database row. Load rebuilds the list from a
' DataTable through Add and then clears every change flag. Callers then edit entries or call Add,
' DeleteLine and IsDefault, and Save issues DELETE, INSERT and UPDATE statements before clearing
' the flags again. Save also records the default vendor, so QBVendorChanged can tell whether the
' default moved since that save. Enumeration and Item2 follow the collection's 1-based order,
' while the default Item property looks entries up by vendor number.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient


<System.Runtime.InteropServices.ProgId("ItemVendors_NET.ItemVendors")> Public Class ItemVendors
    Implements System.Collections.IEnumerable

    Private Const MODNAME As String = "ItemVendors"
    Private mItemVendors As Collection
    Private mDeletedItems As Collection
    Private mParent As Item
    Private mQBVendor As Integer

    Property Parent() As Item
        Get
            Parent = mParent
        End Get
        Set(ByVal RHS As Item)
            mParent = RHS
        End Set
    End Property
    ReadOnly Property ItemID() As Integer
        Get
            ItemID = Parent.ID

        End Get
    End Property
    Friend Property DeletedItems() As Collection
        Get
            DeletedItems = mDeletedItems

        End Get
        Set(value As Collection)
            mDeletedItems = value
        End Set
    End Property
    ''' <summary>
    ''' Looks up by key: the vendor number becomes the same string key Add used, so Item(7) finds
    ''' vendor 7, not the seventh entry.
    ''' </summary>
    Default ReadOnly Property Item(ByVal VendorID As Integer) As ItemVendor
        Get
            Item = mItemVendors.Item(CStr(VendorID))
        End Get
    End Property
    ''' <summary>
    ''' Positional lookup from 1 to Count, used by index loops such as the default-flag reset in
    ''' ItemVendor.
    ''' </summary>
    ReadOnly Property Item2(ByVal Index As Integer) As ItemVendor
        Get
            Item2 = mItemVendors.Item(Index)
        End Get
    End Property
    ReadOnly Property Count() As Short
        Get
            Count = mItemVendors.Count
        End Get
    End Property
    ''' <summary>
    ''' Returns the 1-based position of the first entry with this vendor, or 0 when none matches,
    ''' because Row is then never assigned.
    ''' </summary>
    ReadOnly Property Row(ByVal Vendor As Integer) As Integer
        Get

            Dim i As Integer
            Dim iv As ItemVendor
            For i = 1 To Me.Count
                iv = DirectCast(mItemVendors.Item(i), ItemVendor)
                If iv.Vendor = Vendor Then
                    Row = i
                    Exit For
                End If
            Next

        End Get
    End Property
    ''' <summary>
    ''' Reads True as soon as any current or deleted entry is flagged; setting it pushes the same
    ''' value onto every entry in both collections.
    ''' </summary>
    Property HasChanged() As Boolean
        Get

            Dim objVendor As ItemVendor
            HasChanged = False

            For Each objVendor In Me
                If objVendor.HasChanged Then
                    HasChanged = True
                    Exit Property
                End If
            Next
            For Each objVendor In mDeletedItems
                If objVendor.HasChanged Then
                    HasChanged = True
                    Exit For
                End If
            Next
        End Get
        Set(ByVal RHS As Boolean)
            Dim i As Integer, iv As ItemVendor
            For i = 1 To mItemVendors.Count
                iv = DirectCast(mItemVendors.Item(i), ItemVendor)
                iv.HasChanged = RHS
            Next
            For i = 1 To mDeletedItems.Count
                iv = DirectCast(mDeletedItems.Item(i), ItemVendor)
                iv.HasChanged = RHS
            Next
        End Set
    End Property
    ''' <summary>
    ''' Vendor number of the first entry flagged as default, or 0 when no entry is flagged.
    ''' </summary>
    ReadOnly Property DefaultVendor() As Integer
        Get
            Dim xv As ItemVendor
            For Each xv In Me
                If xv.Default_Renamed Then
                    DefaultVendor = xv.Vendor
                    Exit For
                End If
            Next

        End Get
    End Property
    ReadOnly Property TranType() As NCDataTypes.NC_TranType
        Get
            TranType = NCDataTypes.NC_TranType.NC_TranType_itemvendor
        End Get
    End Property

    ''' <summary>
    ''' Save does not empty the deleted list itself, so until this runs each later Save sends the
    ''' same DELETE statements again.
    ''' </summary>
    Friend Sub ResetDeleted()
        mDeletedItems = Nothing
        mDeletedItems = New Collection
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mItemVendors.GetEnumerator

    End Function

    Public Function DeleteLine(ByRef VendorID As Integer) As Boolean

        Dim Vendor As ItemVendor


        ' The default entry can be removed only when it is the sole entry; in that case the check
        ' passes and the list becomes empty.
        If Me(VendorID).Default_Renamed And Count() > 1 Then RaiseError(526, "ItemVendors:DeleteLine", "You cannot delete the default vendor, please set another vendor as the default.")

        Vendor = New ItemVendor
        Vendor = Me(VendorID)

        mItemVendors.Remove(CStr(VendorID))
        ' An entry with IVCntr 0 never reached the database, so it is simply dropped; a saved one
        ' is flagged and kept for the DELETE in Save.
        If Vendor.IVCntr <> 0 Then
            Vendor.HasChanged = True
            mDeletedItems.Add(Vendor)
        End If

        DeleteLine = True
    End Function
    Private Sub Class_Initialize_Renamed()

        mItemVendors = New Collection
        mDeletedItems = New Collection

    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()

        mItemVendors = Nothing
        mDeletedItems = Nothing

    End Sub
    ''' <summary>
    ''' Leadtime arrives as a Double and is narrowed to the Integer property with banker's rounding,
    ''' so 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Public Function Add(ByRef Vendor As Integer, Optional ByRef PartNo As String = "", Optional ByRef Cost As Double = 0, Optional ByRef MinOrder As Double = 1, Optional ByRef OrderInc As Double = 1, Optional ByRef Leadtime As Double = 0, Optional ByRef IsDefault As Boolean = False, Optional ByRef IVCntr As Integer = 0, Optional ByRef Name As String = "") As ItemVendor

        Dim n As New ItemVendor
        ' A vendor number already in the list is reported as error 530.
        If Exists(Vendor) Then RaiseError(530, "ItemVendors:Add", "")
        With n
            .Parent = Me
            .IVCntr = IVCntr
            .Vendor = Vendor
            .PartNo = PartNo
            ' Parent is set first because assigning True here clears the flag on the entries
            ' already listed; the new entry is not listed yet, so it keeps its own flag.
            .Default_Renamed = IsDefault
            .MinOrder = MinOrder
            .OrderIncrement = OrderInc
            .Cost = Cost
            .Leadtime = Leadtime
            .Name = Name
            ' The first entry becomes the default whatever IsDefault says, so a non-empty list
            ' starts with one default.
            If Me.Count = 0 Then .Default_Renamed = True
        End With

        ' A failing collection Add, such as a duplicate key, is caught and re-reported as error
        ' 530 instead of surfacing as the collection's own exception.
        On Error Resume Next


        mItemVendors.Add(n, CStr(Vendor))

        If Err.Number Then
            On Error GoTo 0
            RaiseError(530, "ItemVendors:Add", "")

        Else
            On Error GoTo 0
        End If


        Add = n
        n = Nothing
    End Function

    Public Function Exists(ByRef Vendor As Integer) As Boolean

        Exists = mItemVendors.Contains(Vendor.ToString)

    End Function

    Public Sub Load(ByRef objItem As Item, ByRef dsTable As DataTable)


        ' Only the current list is rebuilt; the deleted list is left as it was.
        mItemVendors = Nothing
        mItemVendors = New Collection

        mParent = objItem


        For Each objRow As DataRow In dsTable.Rows
            With Me.Add(objRow("NCVendorID"), Nlz(objRow("VendorPartNO"), ""), objRow("Cost"), objRow("MinOrder"), objRow("OrderIncrement"), objRow("Leadtime"), objRow("IsDefault"), objRow("IVCntr"), objRow("VendorName"))


            End With
        Next
        ' Clears any change flags raised while Add filled the entries, so freshly loaded data
        ' counts as unchanged.
        HasChanged = False

    End Sub

    Public Sub Save(Optional Conn As SqlConnection = Nothing, Optional Tran As SqlTransaction = Nothing)


        Dim helper As SQLHelper = Nothing

        Try

            ' CloseConnection is called in Finally only when no connection was passed in, so a
            ' caller's connection and transaction stay open.
            If Conn Is Nothing Then
                helper = New SQLHelper()
            Else
                helper = New SQLHelper(False)
            End If

            ' Deletes run before inserts and updates, one statement per removed entry, keyed by
            ' its row counter.
            For Each iv As ItemVendor In mDeletedItems

                Dim sSQL As String = " DELETE FROM ItemVendor WHERE IVCntr = " & CStr(iv.IVCntr)

                helper.ExecNonQuery(sSQL, Conn, Tran, Nothing)

            Next

            For Each iv As ItemVendor In Me
                Dim sSQL As String = ""
                ' New entries, or every entry when the parent item is new, are inserted; the row
                ' counter is then read back by item and vendor so later saves update that row.
                If iv.IVCntr = 0 Or Me.Parent.IsNew Then

                    ' Booleans are written as 1 or 0: CInt(True) is -1 in VB, and Math.Abs turns
                    ' it into 1.
                    sSQL = " Insert into ItemVendor (NCItemInventoryID, NCVendorID,VendorPartNO, Cost, MinOrder, OrderIncrement, Leadtime, IsDefault)  VALUES (" & ItemID & "," & CStr(iv.Vendor) & "," & FixValue((iv.PartNo), "String", 0) & "," & FixFX((iv.Cost), NCDataTypes.NC_FX.NC_ConvertToUS) & "," & FixFX((iv.MinOrder), NCDataTypes.NC_FX.NC_ConvertToUS) & "," & FixFX((iv.OrderIncrement), NCDataTypes.NC_FX.NC_ConvertToUS) & "," & iv.Leadtime & "," & Math.Abs(CInt(iv.Default_Renamed)) & ")"
                    helper.ExecNonQuery(sSQL, Conn, Tran, Nothing)

                    sSQL = " select IVCntr from ItemVendor  where NCItemInventoryID = " & ItemID & " and NCVendorID=" & iv.Vendor
                    Dim objResult As Object = helper.ExecScalar(sSQL, Conn, Tran, Nothing)
                    ' IVCntr keeps its old value when the lookup returns nothing.
                    If Not IsNothing(objResult) Then iv.IVCntr = CInt(objResult)

                Else
                    If iv.HasChanged Then
                        ' The update matches on IVCntr, so a changed vendor is written too.
                        sSQL = " Update ItemVendor  Set NCVendorID = " & CStr(iv.Vendor) & ", VendorPartNO = " & FixValue((iv.PartNo), "String", 0) & ", Cost = " & FixFX((iv.Cost), NCDataTypes.NC_FX.NC_ConvertToUS) & ", MinOrder = " & FixFX((iv.MinOrder), NCDataTypes.NC_FX.NC_ConvertToUS) & ", OrderIncrement = " & FixFX((iv.OrderIncrement), NCDataTypes.NC_FX.NC_ConvertToUS) & ", LeadTime = " & iv.Leadtime & ", IsDefault = " & Math.Abs(CInt(iv.Default_Renamed)) & " Where IVCntr = " & CStr(iv.IVCntr)
                        helper.ExecNonQuery(sSQL, Conn, Tran, Nothing)

                    End If

                End If
            Next

            ' This snapshot is what QBVendorChanged compares the current default against.
            mQBVendor = Me.DefaultVendor

            ' Marks all current and deleted entries unchanged once every statement has run.
            HasChanged = False

        Catch x As Exception
            Throw x
        Finally


            If Conn Is Nothing AndAlso Not IsNothing(helper) Then helper.CloseConnection()
        End Try

    End Sub
    ''' <summary>
    ''' Sets each entry's flag to whether it matches VendorID; the True assignment also clears the
    ''' others through ItemVendor. Always returns True, and leaves no default when the vendor is
    ''' absent.
    ''' </summary>
    Public Function IsDefault(ByRef VendorID As Integer) As Boolean
        For Each iv As ItemVendor In Me
            iv.Default_Renamed = (iv.Vendor = VendorID)
        Next
        Return True
    End Function

    Public Function QBVendorChanged() As Boolean
        Return Me.DefaultVendor <> mQBVendor
    End Function
End Class
