' Wraps a Visual Basic Collection of SalesTax items and exposes it for For Each, through the
' default Item property and as the raw Collection. HasChanges reads True if any item is dirty;
' when set, it pushes the value to every item. HasMultipleZips and TempZips report on a second
' collection.
Option Explicit On
Imports CDBNETSQL.CDBNETSQL

<Serializable, _
System.Runtime.InteropServices.ProgId("SalesTaxes_NET.SalesTaxes")> _
Public Class SalesTaxes
    Implements System.Collections.IEnumerable

    Private mTaxes As Collection
    Private mTempZips As Collection

    Private cust As Integer
    Private ShipTo As Integer

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mTaxes.GetEnumerator
    End Function

    ''' <summary>
    ''' Index is untyped, so it can be a 1-based position or a string key, as Collection.Item
    ''' accepts.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index) As SalesTax
        Get
            Return mTaxes.Item(Index)
        End Get
    End Property

    Public ReadOnly Property Items() As Collection
        Get
            Return mTaxes
        End Get
    End Property


    Public ReadOnly Property Count() As Short
        Get
            Return mTaxes.Count
        End Get
    End Property

    Public Property HasChanges() As Boolean
        Get
            Dim i As Short

            ' Collection positions start at 1; the loop stops at the first dirty item.
            For i = 1 To mTaxes.Count
                If Me.Item(i).HasChanges Then
                    Return True
                End If
            Next i
            Return False

        End Get
        Set(ByVal Value As Boolean)
            Dim i As Short

            For i = 1 To mTaxes.Count
                Me.Item(i).HasChanges = Value
            Next i
        End Set
    End Property

    Public ReadOnly Property HasMultipleZips() As Boolean
        Get
            ' True whenever the collection exists, even if it is empty.
            Return IIf(mTempZips Is Nothing, False, True)
        End Get
    End Property

    Public ReadOnly Property TempZips() As Collection
        Get
            Return mTempZips
        End Get
    End Property

    ''' <summary>
    ''' Called from the constructor so that mTaxes is never Nothing, and an empty set enumerates and
    ''' counts as zero.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mTaxes = Nothing
        mTaxes = New Collection
    End Sub

    Friend Sub New()

        Class_Initialize_Renamed()
    End Sub
End Class
