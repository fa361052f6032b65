Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' A collection of <see cref="ItemCustomer">itemcustomers</see>.
''' </summary>
''' <remarks></remarks>
<Serializable(), _
 ProgId("ItemCustomers_NET.ItemCustomers")> _
Public Class ItemCustomers
    Implements System.Collections.IEnumerable

    Const MODNAME As String = "ItemCustomers"

#Region " Private local variables to hold property values "
    Private mItemCustomers As Collection
    ''' <summary>
    ''' Save deletes each entry in this collection by its ICID. Only ResetDeleted or the
    ''' DeletedItems setter replaces the collection.
    ''' </summary>
    Private mDeletedItems As Collection
    Private mParent As Item
    Private m_HasChanged As Boolean

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Gets or sets the Item object that this collection of <see cref="ItemCustomer">itemcustomers</see> belong to.
    ''' </summary>
    ''' <value>An <see cref="Item"/> object.</value>
    ''' <remarks>Required for Add.</remarks>
    Public Property Parent() As Item
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As Item)
            mParent = Value
        End Set
    End Property
    ''' <summary>
    ''' Gets the Item ID that this collection of item customers belong to.
    ''' </summary>
    ''' <value>An <see cref="System.Int32"/> value.</value>
    ''' <remarks>Required for Add.</remarks>
    Public ReadOnly Property ItemID() As Integer
        Get
            ' Parent must be set first. If it is Nothing, this throws a NullReferenceException,
            ' and so do Add and Save paths that use ItemID.
            ItemID = Parent.ID
        End Get
    End Property
    ''' <summary>
    ''' Returns the collection of deleted <see cref="ItemCustomer">item customers</see>.
    ''' </summary>
    ''' <value>A <see cref="Collection">collection</see> of item customers.</value>
    ''' <remarks></remarks>
    Friend Property DeletedItems() As Collection
        Get
            DeletedItems = mDeletedItems
        End Get
        Set(ByVal Value As Collection)
            mDeletedItems = Value
        End Set
    End Property
    ''' <param name="CustomerID">The Customer ID of the Item Customer to retrieve from the collection.</param>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(ByVal CustomerID As Integer) As ItemCustomer
        Get
            ' Looks up by customer key, not by position. A customer that is not present raises an
            ' error.
            Item = mItemCustomers.Item(CStr(CustomerID))
        End Get
    End Property
    Public ReadOnly Property Item2(ByVal Index As Integer) As ItemCustomer
        Get
            ' Index is 1-based, as in every VB Collection.
            Item2 = mItemCustomers.Item(Index)
        End Get
    End Property
    ''' <summary>
    ''' Returns the number of <see cref="ItemCustomer">item customers</see> stored in the collection.
    ''' </summary>
    ''' <value>A <see cref="System.Int16"/> value</value>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Short
        Get
            Count = mItemCustomers.Count
        End Get
    End Property
    ''' <param name="Customer"></param>
    ''' <remarks></remarks>
    Public ReadOnly Property Row(ByVal Customer As Integer) As Integer
        Get
            Dim el As Integer
            ' Returns the 1-based position of the customer's entry, or -1 when there is none.
            For el = 1 To Me.Count
                If CType(mItemCustomers(el), ItemCustomer).Customer = Customer Then
                    Return el
                End If
            Next
            Return -1
        End Get
    End Property
    ''' <summary>
    ''' Gets or sets if any of the collection of <see cref="ItemCustomer">item customers</see> has been changed or not since the last save.
    ''' </summary>
    ''' <value>A <see cref="System.Boolean"/> value.</value>
    Public Property HasChanged() As Boolean
        Get
            ' True if the collection flag or any single entry is flagged.
            If m_HasChanged = True Then Return True
            For Each ic As ItemCustomer In Me
                If ic.HasChanged = True Then Return True
            Next
            Return False
        End Get
        Set(ByVal value As Boolean)
            m_HasChanged = value
            ' Pushes the value to every entry, so setting False clears all pending changes.
            For i As Integer = 1 To Me.Count
                Item2(i).HasChanged = value
            Next
        End Set
    End Property
    ''' <summary>
    ''' Returns a <see cref="NCDataTypes.NC_TranType">transaction type</see>.
    ''' </summary>
    ''' <remarks>This property always returns NC_TranType_ItemCustomer</remarks>
    Public ReadOnly Property TranType() As NCDataTypes.NC_TranType
        Get
            Return NCDataTypes.NC_TranType.NC_TranType_ItemCustomer
        End Get
    End Property

    ''' <summary>
    ''' Checks all the item customers to see if they have a part number set. If any of them does not, this method will return true.
    ''' </summary>
    Public ReadOnly Property HasBlankePartNos() As Boolean
        Get
            ' Nothing, empty and whitespace-only part numbers count as blank. An empty collection
            ' returns False.
            For Each obj As ItemCustomer In Me
                If String.IsNullOrWhiteSpace(obj.PartNo) Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property
#End Region

#Region "Internal Methods"
    ''' <summary>
    ''' Initializes (or resets) the <see cref="DeletedItems">deleted item</see> collection.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ResetDeleted()
        mDeletedItems = Nothing
        mDeletedItems = New Collection
    End Sub
#End Region

#Region "Public Methods"
    Public Function GetEnumerator() As System.Collections.IEnumerator _
            Implements System.Collections.IEnumerable.GetEnumerator
        Return mItemCustomers.GetEnumerator()
    End Function
#End Region

#Region "Class Event Procedures"
    Private Sub Class_Initialize_Renamed()
        'Called when an instance of this class is created
        mItemCustomers = New Collection
        mDeletedItems = New Collection
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        mItemCustomers = Nothing
        mDeletedItems = Nothing
    End Sub
#End Region

#Region "Standard Data Collections Methods"
    ''' <summary>
    ''' Adds an <see cref="ItemCustomer">item customer</see> to the collection of <see cref="ItemCustomers"/>.
    ''' </summary>
    ''' <param name="Customer">Reference: A given item customer's customer value.</param>
    ''' <param name="PartNo">Optional Reference: A given item customer's part number value.</param>
    ''' <param name="ICID">Optional Reference: A given item customer's IC ID value.</param>
    ''' <returns>An <see cref="ItemCustomer">item Customer</see> object.</returns>
    ''' <remarks>The resulting object is also returned.</remarks>
    Public Function Add(ByRef Customer As Integer, Optional ByRef PartNo As String = "", _
        Optional ByRef ICID As Integer = 0) As ItemCustomer
        Dim objNewMember As ItemCustomer
        objNewMember = New ItemCustomer
        With objNewMember
            ' Properties are assigned before the duplicate check. On a duplicate, the new object
            ' is discarded.
            .ICID = ICID
            .Customer = Customer
            .PartNo = PartNo
        End With
        ' Duplicates are rejected with error 530 before the collection is touched.
        If Exists(Customer) Then modErrorHandler.RaiseError(530, "ItemCustomers:Add", _
                String.Format("Duplicate key exception. This exception happened while trying to add customer {0}, part number {1} and ICID {2} to the Item Customer collection.", Customer, PartNo, ICID))
        ' Collection.Add throws its own error on a duplicate key. This step maps that error to the
        ' same error 530.
        On Error Resume Next
        mItemCustomers.Add(objNewMember, CStr(Customer))
        If Err.Number Then
            On Error GoTo 0
            RaiseError(530, "ItemCustomers:Add", "")
        Else
            On Error GoTo 0
        End If

        'return the object
        Add = objNewMember
        objNewMember = Nothing
    End Function

    ''' <summary>
    ''' Checks to see if the given <see cref="ItemCustomer">item customer</see> exists in the collection of <see cref="ItemCustomers"/>.
    ''' </summary>
    ''' <param name="Customer">Reference: A given item customer's customer value.</param>
    ''' <returns>True if the object exists, false otherwise.</returns>
    ''' <remarks></remarks>
    Public Function Exists(ByRef Customer As Integer) As Boolean
        Return mItemCustomers.Contains(Customer.ToString)
    End Function

#End Region

#Region "DB Data Sources functions"
    ''' <summary>
    ''' Replaces all current entries but keeps the deleted list. The table needs CustomerID,
    ''' CustomerNo and ICID columns, and a repeated CustomerID raises error 530.
    ''' </summary>
    Public Sub Load(ByRef objItem As Item, ByRef dsTable As DataTable)
        mItemCustomers = Nothing
        mItemCustomers = New Collection
        Me.Parent = objItem
        Dim obj As ItemCustomer
        For Each dtRow As DataRow In dsTable.Rows
            With dtRow
                obj = Add(.Item("CustomerID"), If(IsDBNull(.Item("CustomerNo")), Nothing, CStr(.Item("CustomerNo"))), .Item("ICID"))
            End With
        Next
        ' Loaded entries start unchanged, whatever flags the property setters left.
        HasChanged = False
    End Sub

    ''' <summary>Save the item customers.</summary>
    ''' <remarks></remarks>
    Public Sub Save(Optional ByVal Conn As SqlClient.SqlConnection = Nothing, Optional ByVal Tran As SqlClient.SqlTransaction = Nothing)
        Dim dbHelper As SQLHelper = Nothing
        Try
            ' With no connection passed in, the helper uses its own connection, which Finally
            ' closes. A passed connection belongs to the caller and stays open.
            If Conn Is Nothing Then
                dbHelper = New SQLHelper()
            Else
                dbHelper = New SQLHelper(False)
            End If
            Dim SQL As String
            Dim obj As ItemCustomer
            ' Deletes run first. A customer removed and then re-added this way gets a new row, and
            ' the later ICID lookup by item and customer then finds only that one row.
            For Each obj In mDeletedItems
                SQL = "DELETE FROM ItemCustomer WHERE ICID = " & obj.ICID
                dbHelper.ExecNonQuery(SQL, Conn, Tran, Nothing)
            Next
            For Each obj In Me
                SQL = ""
                ' ICID 0 means the entry has never been saved. When the parent item is new, every
                ' entry is inserted.
                If (obj.ICID = 0) Or Parent.IsNew Then
                    SQL = " Insert into ItemCustomer (ItemID, CustomerID,CustomerNo) " & _
                        "VALUES (" & ItemID & "," & obj.Customer & ",@CustomerNo)"
                    dbHelper.ExecNonQuery(SQL, Conn, Tran, New SqlClient.SqlParameter() { _
                        New SqlClient.SqlParameter("@CustomerNo", If(obj.PartNo Is Nothing, CObj(DBNull.Value), obj.PartNo))})
                    ' The new ICID is read back by ItemID and CustomerID, which assumes one row
                    ' per item and customer.
                    SQL = " SELECT ICID from ItemCustomer WHERE ItemID = " & ItemID & " AND CustomerID=" & obj.Customer
                    obj.ICID = dbHelper.ExecScalar(SQL, Conn, Tran, Nothing)
                Else
                    ' Existing rows are updated only when flagged, and they are matched by ItemID
                    ' and CustomerID, not by ICID.
                    If obj.HasChanged Then
                        SQL = " UPDATE ItemCustomer " & _
                        "set CustomerNo = @CustomerNo" & _
                        " WHERE ItemID = " & ItemID & " and CustomerID=" & obj.Customer
                        dbHelper.ExecNonQuery(SQL, Conn, Tran, New SqlClient.SqlParameter() { _
                            New SqlClient.SqlParameter("@CustomerNo", If(obj.PartNo Is Nothing, CObj(DBNull.Value), obj.PartNo))})
                    End If
                End If
            Next
            ' Flags are cleared only after every statement succeeds. If any statement fails, the
            ' changes stay pending.
            HasChanged = False
        Catch ex As Exception
            Throw ex
        Finally
            If IsNothing(Conn) AndAlso (Not IsNothing(dbHelper)) Then
                dbHelper.CloseConnection()
            End If
        End Try
    End Sub

#End Region

End Class
