' Keeps an ordered set of price-level detail rows for one PriceLevel, keyed by the ItemOrInterval
' value as text. Add can insert at a given 1-based position. For item-volume price levels it keeps
' ItemOrInterval strictly increasing across positions. Delete drops a row and keeps any that were
' already stored in DeletedItems for later processing, and ResetDeleted empties that list.
' HasChanged combines the collection's own flag with each row's flag, and setting it pushes the
' value down to every row.
Imports PriteNex.NCDataTypes

<Serializable()> _
<System.Runtime.InteropServices.ProgId("PriceLevelDetails_NET.PriceLevelDetails")> _
Public Class PriceLevelDetails
    Implements System.Collections.IEnumerable
    '=========================================================
    Private Const MODNAME As String = "PriceLevelDetails"
    '=========================================================
    Private mCol As Collection
    ''' <summary>
    ''' Holds only rows that existed before deletion. Rows added and deleted in memory are never
    ''' kept here.
    ''' </summary>
    Private mDeletedItems As Collection
    Private mHasChanged As Boolean

    Private mParent As PriceLevel
    Public Property Parent() As PriceLevel
        Get
            Return mParent
        End Get
        Set(ByVal Value As PriceLevel)
            mParent = Value
        End Set
    End Property

    Public ReadOnly Property Contains(ByVal IndexKey As Object) As Boolean
        Get
            Return mCol.Contains(IndexKey)
        End Get
    End Property

    Friend ReadOnly Property DeletedItems() As Collection
        Get
            Return mDeletedItems
        End Get
    End Property


    Public Default ReadOnly Property Item(ByVal IndexKey As Object) As PriceLevelDetail
        Get
            Item = mCol.Item(IndexKey)
        End Get
    End Property

    Public ReadOnly Property Count() As Short
        Get
            Return mCol.Count
        End Get
    End Property

    Public Property HasChanged() As Boolean
        Get
            Dim dtl As PriceLevelDetail
            ' Reports a change if the collection itself changed or any row reports one. The scan
            ' stops at the first changed row.
            If mHasChanged Then
                HasChanged = True
            Else
                For Each dtl In Me
                    If dtl.HasChanged Then
                        HasChanged = True
                        Exit For
                    End If
                Next dtl
            End If
            dtl = Nothing
        End Get
        Set(ByVal Value As Boolean)
            Dim dtl As PriceLevelDetail
            Dim i, nItmCt As Integer

            ' Pushes the value to every row by 1-based index, so clearing it also clears each row.
            mHasChanged = Value
            nItmCt = Count
            For i = 1 To nItmCt
                dtl = Item(i)
                dtl.HasChanged = Value
            Next
            dtl = Nothing
        End Set
    End Property

    Friend Sub ResetDeleted()
        ' Replaces the list with a fresh empty Collection instead of removing entries one by one.
        mDeletedItems = Nothing
        mDeletedItems = New Collection
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mCol.GetEnumerator
    End Function

    Public Function Delete(ByRef IndexKey As Object) As Boolean
        Dim pld As PriceLevelDetail
        pld = Item(IndexKey)
        ' A row that was never stored needs no delete, so only rows whose IsNew is False are kept.
        If Not pld.IsNew Then
            mDeletedItems.Add(pld)
        End If
        mCol.Remove(IndexKey)
        mHasChanged = True
        Delete = True
        pld = Nothing
    End Function
    Private Sub Class_Initialize_Renamed()

        'creates the collection when this class is created
        mCol = New Collection
        mDeletedItems = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()

        'destroys collection when this class is terminated
        mCol = Nothing
        mDeletedItems = Nothing
    End Sub

    Public Function Add(ByRef ItemOrInterval As Integer, ByRef Rate_Renamed As Double, Optional ByRef Before As Short = 0) As PriceLevelDetail

        Dim objNewMember As PriceLevelDetail
        objNewMember = New PriceLevelDetail
        'check is this is item volume, whether this qty bracket
        'works with the current set of brackets

        If Parent.PriceLevelType.ID = PriceLevelTypeID.ItemVolume And Count > 0 Then
            ' Before between 1 and Count is an insert position. The new value must be below the
            ' row currently there and above the row before it. For example, with 1, 10 and 50,
            ' Add(20, rate, 3) passes (50 > 20 and 10 < 20) and gives 1, 10, 20, 50.
            If Before <= mCol.Count And Before <> 0 Then
                'check low is less than (next) high
                If (Item(Before).ItemOrInterval) <= ItemOrInterval Then
                    RaiseError(530, "PriceLevelDetails:Add", "The Qty. From must be less than the next Qty. From.")
                Else
                    'the low must be greater than the previous low
                    If Before > 1 Then
                        If Item(Before - 1).ItemOrInterval >= ItemOrInterval Then
                            RaiseError(530, "PriceLevelDetails:Add", "The Qty. From must be greater than the previous Qty. From.")
                        End If
                    End If
                End If
            Else
                'the low must be greater than the previous low
                If (Item(Count).ItemOrInterval) >= ItemOrInterval Then
                    RaiseError(530, "PriceLevelDetails:Add", "The Qty. From must be greater than the previous Qty. From.")
                End If
            End If
        End If

        objNewMember.Parent = Me
        objNewMember.Load(ItemOrInterval, Rate_Renamed, 0)

        'put the first item in even if we have to force it
        On Error Resume Next
        ' Appends when Before is 0 or past the end; otherwise inserts ahead of position Before.
        ' Both use the ItemOrInterval text as key, so a repeated value makes Collection.Add fail
        ' and leads to error 530.
        If Before > mCol.Count Or Before = 0 Then
            mCol.Add(objNewMember, CStr(ItemOrInterval))
        Else
            mCol.Add(objNewMember, CStr(ItemOrInterval), Before)
        End If
        If Err.Number Then
            RaiseError(530, "PriceLevelDetails:Add")
        End If
        On Error GoTo 0

        mHasChanged = True
        Add = objNewMember
        objNewMember = Nothing

    End Function


End Class
