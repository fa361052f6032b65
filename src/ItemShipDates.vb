' Keeps the ship dates of one order line item in a Collection keyed by the date's string form,
' and, in ItemShipTo, the quantity held for one ship-to address under a date. Add, ReAdd,
' CloneHelper and ChangeShipDate put dates in, and DeleteLine takes them out. ReAdd and
' ChangeShipDate move a date by setting m_MovingDate before calling DeleteLine, which reads and
' clears that flag. Removed dates with a nonzero Index wait in a deleted collection until
' ResetDeleted. ItemShipTo climbs its Parent chain to the line item and the document, whose
' IsLoaded decides whether setters validate, reprice and mark changes.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
''' <summary>
''' Serializable along with its parent; m_MovingDate is the only field marked NonSerialized, so a
''' deserialized copy is never in the middle of a move.
''' </summary>
<ProgId("ItemShipDates_NET.ItemShipDates"), Serializable()> _
Public Class ItemShipDates
    Implements IEnumerable
#Region " Local Variables "
    Private Const MODNAME As String = "ItemShipDates"
    ''' <summary>
    ''' Holds ItemShipDate objects keyed by the ship date converted to a string, so a second entry
    ''' for the same date fails with error 530.
    ''' </summary>
    Private m_Dates As Collection
    ''' <summary>
    ''' Holds removed dates that had a nonzero Index, so the caller can still act on them after they
    ''' leave m_Dates.
    ''' </summary>
    Private m_DeletedItems As Collection
    ''' <summary>
    ''' True only between a move's start and the DeleteLine call it makes; DeleteLine reads it and
    ''' resets it to False.
    ''' </summary>
    <NonSerialized()> Private m_MovingDate As Boolean
    ''' <summary>
    ''' Records changes to the collection itself, such as a deletion, which no child's flag would
    ''' show.
    ''' </summary>
    Private m_HasChanged As Boolean

    Private mParent As OrderLineItem

    ''' <summary>
    ''' Session ticket; it is passed on to every ItemShipDate created here, so children use the same
    ''' session.
    ''' </summary>
    Public TicketField As String

    ' Properties that are preference based.
    Private m_objPrefs As CompanyPreference
    ' CustomField Class  
    Private m_objFlds As CustomFields
    Private objUser As User

    Private objShare As Object
#End Region
    ''' <summary>
    ''' Stores the session's shared object taken in the public constructor.
    ''' </summary>
    Friend WriteOnly Property CurrentObj() As Object
        Set(ByVal value As Object)
            objShare = value
        End Set
    End Property

    Public Property Parent() As OrderLineItem
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As OrderLineItem)
            mParent = Value
        End Set
    End Property

    Friend ReadOnly Property DeletedItems() As Collection
        Get
            DeletedItems = m_DeletedItems
        End Get
    End Property
    ''' <summary>
    ''' Accepts either a 1-based position or a string key, since it passes the argument straight to
    ''' Collection.Item.
    ''' </summary>
    Default Public ReadOnly Property ItemByIndex(ByVal IndexKey As Object) As ItemShipDate
        Get
            ItemByIndex = m_Dates.Item(IndexKey)
        End Get
    End Property

    ''' <summary>
    ''' Converts the date with CStr so the key matches the one Add stored; a missing date raises the
    ''' Collection's error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal ShipDate As Date) As ItemShipDate
        Get
            Item = m_Dates.Item(CStr(ShipDate))
        End Get
    End Property

    Public ReadOnly Property Count() As Short
        Get
            Count = m_Dates.Count
        End Get
    End Property

    ''' <summary>
    ''' Reports True if the collection flag is set or any child date has changed, stopping at the
    ''' first changed child.
    ''' </summary>
    Public Property HasChanged() As Boolean
        Get
            Dim I As Integer
            Dim objSD As ItemShipDate
            Dim ICount As Integer
            If m_HasChanged Then
                HasChanged = True
            Else
                ICount = Me.m_Dates.Count
                For I = 1 To ICount
                    objSD = Me.ItemByIndex(I)
                    If objSD.HasChanged Then
                        HasChanged = True
                        Exit Property
                    End If
                Next

            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim objSD As ItemShipDate
            For Each objSD In Me.m_Dates
                objSD.HasChanged = Value
            Next objSD

            '   Class wide flag
            m_HasChanged = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the 1-based position of the date, or 0 when no entry has that ShipDate.
    ''' </summary>
    Friend ReadOnly Property Row(ByVal ShipDate As Date) As Integer
        Get
            Dim I As Integer
            Dim ICount As Integer
            Dim objSD As ItemShipDate

            ICount = Me.Count
            For I = 1 To ICount
                objSD = m_Dates.Item(I)
                If objSD.ShipDate = ShipDate Then
                    Row = I
                    Exit Property
                End If
            Next I
        End Get
    End Property

    ' Initialize the Deleted Collection
    Friend Sub ResetDeleted()
        'clear the deleted item collection
        m_DeletedItems = Nothing
        m_DeletedItems = New Collection
    End Sub

    ''' <summary>
    ''' Lets callers use For Each over the ItemShipDate objects in insertion order.
    ''' </summary>
    Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = m_Dates.GetEnumerator
    End Function

    ''' <summary>
    ''' Refuses with error 547 when the date has shipped quantity and with error 527 when the
    ''' document is read-only, unless the date is a temporary one.
    ''' </summary>
    Public Function DeleteLine(ByRef ShipDate As Date) As Boolean
        Dim objSD As ItemShipDate
        ' Takes the move flag and clears it at once, so a later plain delete is never treated as a
        ' move.
        Dim bMoving As Boolean = m_MovingDate
        m_MovingDate = False
        Dim lErrNumer As Integer
        Dim strErrSource As String

        ' Check to see if the ShipDate Line Item exists and is NOT locked.
        If Not Me.Parent.Parent.Parent.ReadOnly_Renamed _
        Or Me.Item(ShipDate).IsTempShipDate Or Me.Parent Is Nothing Then

            If Me.Item(ShipDate).QtyShipped <> 0 Then
                lErrNumer = 547
                strErrSource = "ItemShipDates:DeleteLine"
                RaiseError(lErrNumer, strErrSource)
                Exit Function
            End If

            objSD = Me.Item(ShipDate)
            m_Dates.Remove(ShipDate)
            ' Dates with Index 0 were created in this session, so they are dropped outright
            ' instead of being queued for deletion.
            If objSD.Index <> 0 Then m_DeletedItems.Add(objSD)
            ' When removing this date (other than to move it) leaves the line's total below MinOrder, the first remaining
            ' date is raised to MinOrder. For example, with MinOrder 10 and 6 left, the first
            ' date's QtyOrdered becomes 10. Nothing is raised when no dates remain.
            If Not bMoving And Me.Parent.QtyOrdered < Me.Parent.SDItemInfo.MinOrder And Me.m_Dates.Count > 0 Then
                Me.m_Dates.Item(1).QtyOrdered = Me.Parent.SDItemInfo.MinOrder
            End If
            m_HasChanged = True
        Else
            lErrNumer = 527
            strErrSource = "ItemShipDates:DeleteLine"
            RaiseError(lErrNumer, strErrSource)
            Exit Function
        End If
    End Function

    Private Sub Class_Initialize_Renamed()
        m_Dates = New Collection
        m_DeletedItems = New Collection
    End Sub

    ''' <summary>
    ''' Friend constructor builds empty collections without a session, leaving ticket, preferences
    ''' and custom fields unset.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Throws when the ticket is not in App.Sessions; otherwise it takes the shared object and user
    ''' from that session before creating the collections.
    ''' </summary>
    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        MyBase.New()
        If Not App.Sessions.Contains(Ticket) Then
            Throw New Exception("Session expired.")
        Else
            TicketField = Ticket
            Dim objSessions As SessionObjects = CType(App.Sessions.Item(TicketField), SessionObjects)
            CurrentObj = objSessions.objShare
            objUser = objSessions.objUser
            m_objPrefs = CoPrefs
            m_objFlds = CustFlds
            Class_Initialize_Renamed()
        End If
    End Sub


    Private Sub Class_Terminate_Renamed()
        m_Dates = Nothing
        m_DeletedItems = Nothing
    End Sub
    ''' <summary>
    ''' Qty defaults to 1; for a kit component it is taken as the kit quantity instead of the
    ''' quantity ordered.
    ''' </summary>
    Public Function Add(ByVal ShipDate As Date, Optional ByVal Qty As Double = 1) As ItemShipDate
        Dim objSD As ItemShipDate
        Dim dKitQtyPer As Double

        objSD = New ItemShipDate(TicketField, m_objPrefs, m_objFlds)
        objSD.Parent = Me

        ' Reads KitQtyPer from the first date's first ship-to before the new date is added, so the
        ' new kit date copies the per-kit figure.
        If Parent.Parent.Parent.IsLoaded Then
            If Me.Count > 0 Then
                dKitQtyPer = Me.ItemByIndex(1).ShipToAddr.Item2(1).KitQtyPer
            End If
        End If

        ' A duplicate date key makes Collection.Add fail; the error is turned into error 530 and
        ' normal error handling is restored in both branches.
        On Error Resume Next
        m_Dates.Add(objSD, ShipDate)
        If Err.Number Then
            On Error GoTo 0
            RaiseError(530, "ItemShipDates:AddItem")
        Else
            On Error GoTo 0
        End If

        objSD.CurrentObj = Me.Parent.Parent.Parent
        ' ShipDate and quantity are set only when the document is loaded; during loading the
        ' caller fills them in from stored data.
        If Me.Parent.Parent.Parent.IsLoaded Then
            With objSD
                .ShipDate = ShipDate

                ' With KitID 0 or a configurable BOM the line is ordinary, so Qty goes to
                ' QtyOrdered; otherwise QtyOrdered is KitQtyPer times KitQty.
                If Parent.KitID = 0 Or Parent.IsConfigurableBOM Then
                    .QtyOrdered = Qty ' Set the Qty.
                Else
                    .KitQty = Qty
                    .ShipToAddr.Item2(1).KitQtyPer = dKitQtyPer
                End If
            End With
        End If
        Add = objSD


        objSD = Nothing
    End Function
    'Added oDeps to reassign the dependency dates 
    Friend Function ReAdd(ByVal NewShipDate As Date, ByRef OldShipDate As ItemShipDate, ByRef ST As ItemShipTos, Optional ByRef ResetIndex As Boolean = False, Optional ByVal oDeps As Deps = Nothing) As ItemShipDate
        Dim objSD As ItemShipDate
        Dim oDep As Dep

        objSD = New ItemShipDate(TicketField, m_objPrefs, m_objFlds)

        'This step doesn't reset index and sets hasChange to True
        m_MovingDate = True
        Me.DeleteLine(OldShipDate.ShipDate)

        objSD.Parent = Me
        objSD.HasChanged = True

        ' Keeping the old Index ties the new object to the stored record; with ResetIndex it and
        ' every ship-to get Index 0, so they count as new.
        If Not ResetIndex Then
            objSD.Index = OldShipDate.Index
        Else
            Dim objIST As ItemShipTo
            objSD.Index = 0

            For Each objIST In ST
                objIST.Index = 0
            Next objIST
        End If

        objSD.ShipDate = NewShipDate
        objSD.HasChanged = True
        objSD.ShipToAddr = ST

        'Reassign the dependencies for only change shipdate in kit line item
        If Not IsNothing(oDeps) Then
            For Each Dep As Dep In oDeps
                oDep = Nothing
                oDep = New Dep
                oDep = LoadDep(False, 0, Dep.DocNo, Dep.TranType, NewShipDate, Dep.LineNo, Dep.ItemID, _
                                        Dep.DocNo, Dep.TranType, NewShipDate, Dep.LineNo, Dep.Quantity, _
                                        Dep.IsLocked, Dep.Required, True)
                oDep.SourceDate = Dep.SourceDate
                objSD.Dependency.Add(oDep)
            Next
        End If

        On Error Resume Next
        objSD.Parent = Me
        m_Dates.Add(objSD, NewShipDate)
        If Err.Number Then
            On Error GoTo 0
            objSD = Nothing
            RaiseError(530, "ItemShipDates:ReAdd")
        Else
            On Error GoTo 0
        End If

        ReAdd = objSD

    End Function

    ''' <summary>
    ''' Inserts an already built ItemShipDate under the given date key; a duplicate date raises
    ''' error 530.
    ''' </summary>
    Friend Sub CloneHelper(ByVal ShipDate As Date, ByRef SD As ItemShipDate)
        On Error Resume Next
        ' Add Shipping Detail Object
        m_Dates.Add(SD, ShipDate)
        If Err.Number Then
            On Error GoTo 0
            RaiseError(530, "ItemShipDates:CloneHelper")
        Else
            On Error GoTo 0
        End If
    End Sub
    ''' <summary>
    ''' Raises error 534 when there are no dates; otherwise validates the ship-to collection of each
    ''' date and returns True.
    ''' </summary>
    Public Function Validate() As Boolean
        Dim lErrNum As Integer
        Dim strErrSource As String
        Dim objSD As ItemShipDate

        If Count > 0 Then
            For Each objSD In Me
                objSD.ShipToAddr.Validate()
            Next objSD
            Validate = True
        Else
            lErrNum = 534
            strErrSource = "ItemShipDates:Validate"
            RaiseError(lErrNum, strErrSource)
        End If

    End Function

    ''' <summary>
    ''' Uses the same CStr key form as Item, so it answers whether Item would find the date.
    ''' </summary>
    Public Function Exists(ByRef ShipDate As Date) As Boolean
        Exists = m_Dates.Contains(CStr(ShipDate))
    End Function
    'objSD represents a TempShipDate
    'NOTE : There is a duplication of the shipTo to the new date, 
    ' so the companion method is not required.
    'NOTE : Super fragile if the DeleteLine method changes !!
    Public Sub ChangeShipDate(ByRef objSD As ItemShipDate, ByRef NewDate As Date)
        Dim objST As ItemShipTo
        Dim oDep As Dep

        m_MovingDate = True
        Me.DeleteLine(objSD.ShipDate)

        objSD.ShipDate = NewDate
        ' Clearing each Index makes the ship-tos and dependencies count as new rows under the new
        ' date.
        For Each objST In objSD.ShipToAddr
            objST.Index = 0
        Next objST

        For Each oDep In objSD.Dependency
            oDep.Index = 0
        Next

        On Error Resume Next
        m_Dates.Add(objSD, NewDate)
        If Err.Number Then
            On Error GoTo 0
            RaiseError(530, "ItemShipDates:ChangeShipDate")
        Else
            On Error GoTo 0
        End If

        Exit Sub
    End Sub

End Class

<ProgId("ItemShipTo_NET.ItemShipTo"), Serializable()> _
Public Class ItemShipTo
#Region "Local Variables"
    ' Module level data
    Private Const MODNAME As String = "ItemShipTo"

    ''' <summary>
    ''' Ship-to address number, set through ChangeVal with the document's IsLoaded flag and this
    ''' object's change flag.
    ''' </summary>
    Private m_ShipTo As Integer
    Private m_Qty As Double
    Private m_QtyShip As Double
    Private m_KitQty As Integer
    Private m_KitQtyPer As Double
    Private m_HasChanged As Boolean
    ''' <summary>
    ''' Nonzero for a record that already exists in storage; zero marks one created in this session.
    ''' </summary>
    Private m_Index As Integer
    Private mParent As ItemShipTos
    ''' <summary>
    ''' When set, a change to QtyOrdered does not look up a volume price.
    ''' </summary>
    Private mDoNotUpdatePrice As Boolean

#End Region


    Friend WriteOnly Property DoNotUpdatePrice() As Boolean
        Set(ByVal Value As Boolean)
            mDoNotUpdatePrice = Value
        End Set
    End Property

    Public Property Parent() As ItemShipTos
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ItemShipTos)
            mParent = Value
        End Set
    End Property
    Friend Property Index() As Integer
        Get
            Index = m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

    Public Property ShipToAddr() As Integer
        Get
            ShipToAddr = m_ShipTo
        End Get
        Set(ByVal Value As Integer)
            ' Six Parent steps reach the document that owns the line, whose IsLoaded is passed to
            ' ChangeVal.
            m_ShipTo = modDalFuncs.ChangeVal(Parent.Parent.Parent.Parent.Parent.Parent.isloaded, m_ShipTo, Value, m_HasChanged)
        End Set
    End Property

    Public Property KitQty() As Integer
        Get
            KitQty = m_KitQty
        End Get
        Set(ByVal Value As Integer)
            Dim lErrNumer As Integer
            Dim strErrSource As String
            ' Assigning the current value does nothing; a negative value raises error 531 and
            ' keeps the old value.
            If m_KitQty = Value Then
            Else
                If Value < 0 Then
                    lErrNumer = 531
                    strErrSource = "ItemShipTo:QtyOrdered"
                    RaiseError(lErrNumer, strErrSource)
                Else
                    m_KitQty = Value
                    m_HasChanged = True
                End If
            End If
        End Set
    End Property


    Friend Property KitQtyPer() As Double
        Get
            KitQtyPer = m_KitQtyPer
        End Get
        Set(ByVal Value As Double)
            ' Passes True to ChangeVal no matter whether the document is loaded.
            m_KitQtyPer = modDalFuncs.ChangeVal(True, m_KitQtyPer, Value, m_HasChanged)
        End Set
    End Property
    Public Property QtyOrdered() As Double
        Get
            ' Four Parent steps reach the line item; for a kit component that is not a
            ' configurable BOM the quantity is derived, e.g. KitQtyPer 2.5 and KitQty 4 give 10.
            If Not Parent.Parent.Parent.Parent.KitID = 0 And Not Me.Parent.Parent.Parent.Parent.IsConfigurableBOM Then
                QtyOrdered = Me.KitQtyPer * Me.KitQty
            Else
                QtyOrdered = m_Qty
            End If

        End Get
        Set(ByVal Value As Double)
            Dim dTemp As Double '    Holder var.
            Dim lErrNumer As Integer
            Dim strErrSource As String
            Dim strTranType As String
            Dim oDS As System.Data.DataSet
            Dim oSH As SQLHelper
            Dim ex As Exception
            Dim oDR As System.Data.DataRow

            ' If we're assigning the same value return (no need to assign, no need to execute validation code)
            If m_Qty = Value Then
                Exit Property
            End If

            ' Kit component quantities come from KitQty and KitQtyPer, so assigning QtyOrdered
            ' directly raises error 531.
            If Not Parent.Parent.Parent.Parent.KitID = 0 And Not Me.Parent.Parent.Parent.Parent.IsConfigurableBOM Then
                lErrNumer = 531
                strErrSource = "ItemShipTo:QtyOrdered"

                RaiseError(lErrNumer, strErrSource, "The Qty. Ordered cannot be changed on a Line Item that is part of a kit.")

            Else
                If Value < 0 Then
                    lErrNumer = 531
                    strErrSource = "ItemShipTo:QtyOrdered"

                    RaiseError(lErrNumer, strErrSource)

                Else
                    ' When the document is not loaded the value is taken without checks or
                    ' repricing and without marking a change, as happens while loading.
                    If Parent.Parent.Parent.Parent.Parent.Parent.IsLoaded Then
                        strTranType = TypeName(Parent.Parent.Parent.Parent.Parent.Parent)
                        ' On a purchase order the new value is tried first and reverted with error
                        ' 551 if the date's total falls below its reserved dependency quantity,
                        ' unless bgDontCalc is set.
                        If strTranType = "PurchaseOrder" And Not Me.Parent Is Nothing Then
                            dTemp = m_Qty
                            m_Qty = Value

                            If Not bgDontCalc Then
                                If Parent.Parent.QtyOrdered < Parent.Parent.Dependency.Quantity Then
                                    m_Qty = dTemp
                                    ' Reserved quantity cannot be greater than quantity ordered.
                                    Call RaiseError(551, "ItemShipTo:QtyOrdered_Let", "Reserved quantity cannot be greater than quantity ordered.")
                                End If
                            End If
                        Else
                            m_Qty = Value

                            ' Only sales orders and quotes reprice, and only when the item has
                            ' volume pricing, is not a configurable BOM and DoNotUpdatePrice is
                            ' not set.
                            If (Parent.Parent.Parent.Parent.Parent.Parent.TranType = NC_TranType.NC_TranType_SalesOrder _
                            Or Parent.Parent.Parent.Parent.Parent.Parent.TranType = NC_TranType.NC_TranType_Quote) _
                            And Not Parent.Parent.Parent.Parent.IsConfigurableBOM And Not mDoNotUpdatePrice _
                            And Me.Parent.Parent.Parent.Parent.LineItemInfo.HasVolumePrice Then

                                oSH = New SQLHelper()
                                Try
                                    ' Quantity and exchange rate pass through FixFX before going
                                    ' to sp_GetPrice, which also gets the item, customer and
                                    ' currency ID.
                                    oDS = oSH.GetDataSet("exec sp_GetPrice " & Parent.Parent.Parent.Parent.ItemID & "," & FixFX(Value, NCDataTypes.NC_FX.NC_ConvertToUS) & "," & _
                                        "'" & Replace(CStr(Parent.Parent.Parent.Parent.Parent.Parent.Customer), "'", "''") & "'," & _
                                        "'" & Replace(CStr(Parent.Parent.Parent.Parent.Parent.Parent.FX.ID), "'", "''") & "'," & _
                                        FixFX(Parent.Parent.Parent.Parent.Parent.Parent.FX.ExchangeRate, NCDataTypes.NC_FX.NC_ConvertToUS))
                                    With Parent.Parent.Parent.Parent

                                        ' Takes the price from the first returned row and sets the
                                        ' line price through GetDisplayAmount with the line's
                                        ' ConversionRate.
                                        oDR = oDS.Tables(0).Rows(0)
                                        .Price = GetDisplayAmount(.ConversionRate, oDR("Price"), 1, 1)

                                    End With
                                    oDS = Nothing

                                Catch ex

                                    Throw ex
                                Finally
                                    ' Closes the connection whether the lookup worked or threw.
                                    oSH.CloseConnection()
                                End Try

                            End If

                        End If
                        ' Marks a change only in the loaded branch, including a purchase order
                        ' change later reverted by error 551.
                        m_HasChanged = True
                    Else
                        m_Qty = Value
                    End If
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stored as given with no check; DeleteLine reads a date's QtyShipped to refuse deleting
    ''' shipped dates.
    ''' </summary>
    Public Property QtyShipped() As Double
        Get
            QtyShipped = m_QtyShip
        End Get
        Set(ByVal Value As Double)
            m_QtyShip = Value
        End Set
    End Property

    Friend Property HasChanged() As Boolean
        Get
            HasChanged = m_HasChanged
        End Get
        Set(ByVal Value As Boolean)
            m_HasChanged = Value
        End Set
    End Property
    Private Sub Class_Initialize_Renamed()
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

End Class
