' Keeps a fill line item's bins in a Collection keyed by bin ID as a string, along with the bins
' removed since the last reset and a default bin ID. Add creates a bin, links it back to this
' collection, sets its ID and stores it under that key. Delete removes a bin by key and queues
' bins with a nonzero Index in the deleted list. Both raise error 527 when the session's shared
' object is loaded and the parent line is read-only. Change state rolls up from the bins, and
' ReplaceItem swaps one bin ID for another by adding first and then deleting.
Option Explicit On

Imports System.Runtime.InteropServices

<Serializable(), ProgIdAttribute("FillBins_NET.FillBins")> _
Public Class FillBins
	Implements IEnumerable
    Private Const MODNAME As String = "FillBins"

	Private m_Items As Collection
	Private m_DefaultBin As Integer
	Private m_DeletedItems As Collection
    Private mParent As FillLineItem
	Private m_HasChanged As Boolean
	
    Public Property Parent() As FillLineItem
        Get
            Parent = mParent
        End Get
        Set(ByVal value As FillLineItem)
            mParent = value
        End Set
    End Property

	Friend ReadOnly Property DeletedItems() As Collection
		Get
			DeletedItems = m_DeletedItems
		End Get
	End Property
	
	Public ReadOnly Property Count() As Short
		Get
			Count = m_Items.Count
		End Get
	End Property
	
	Friend ReadOnly Property colItems() As Collection
		Get
			colItems = m_Items
		End Get
	End Property
	
	Default Public ReadOnly Property Item(ByVal Index As Object) As FillBin
		Get
			' The string key is tried first, so Item(5) returns the bin with ID 5 when one exists;
			' otherwise Index is used as a 1-based position.
			If m_Items.Contains(Index.ToString) Then
				Item = m_Items.Item(Index.ToString)
			Else
				Item = CType(m_Items.Item(Index), PriteNex.FillBin)
			End If
		End Get
	End Property
	
    Public Property HasChanged() As Boolean
        Get

            If m_HasChanged = True Then
                HasChanged = True
            Else
                Dim itm As FillBin

                Dim lCount As Integer
                ' Any changed bin makes the collection report a change; the loop does not stop
                ' early.
                For lCount = 1 To Count
                    itm = CType(m_Items.Item(lCount), PriteNex.FillBin)
                    If itm.HasChanged = True Then
                        HasChanged = True
                    End If
                Next
            End If
        End Get
        Set(ByVal Value As Boolean)
            m_HasChanged = Value

            Dim itm As FillBin

            Dim lCount As Integer
            ' Passes the flag down to every bin and, through each bin, to its lots.
            For lCount = 1 To Count
                itm = CType(m_Items.Item(lCount), PriteNex.FillBin)
                itm.HasChanged = Value
            Next
        End Set
    End Property
	
    Public ReadOnly Property Row(ByVal BinID As Integer) As Integer
        Get
            Dim ItmCount As Integer = Me.Count

            Dim Itm As FillBin
            Dim r As Integer
            ' Returns the 1-based position of the first bin with a matching ID, or 0 when none
            ' matches.
            For r = 1 To ItmCount
                Itm = CType(m_Items.Item(r), PriteNex.FillBin)
                If Itm.BinID = BinID Then
                    Row = r
                    Exit For
                End If
            Next

        End Get
    End Property

	Friend ReadOnly Property FinBinsCol() As Collection
		Get
			FinBinsCol = m_Items
		End Get
	End Property
	
	Public Property DefaultBin() As Integer
        Get
            DefaultBin = m_DefaultBin
        End Get
        Set(ByVal value As Integer)
            m_DefaultBin = value
        End Set
	End Property
	
	Friend Sub ResetDeleted()
		' Replaces the deleted list, so bins removed earlier are no longer reported.
		m_DeletedItems = Nothing
		m_DeletedItems = New Collection
	End Sub
	
	Public Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
		GetEnumerator = m_Items.GetEnumerator
	End Function
	
    Public Function Delete(ByRef Bin As Integer) As Boolean
		Dim Itm As FillBin
		If Not (FillLineIsReadOnly(App.Sessions.Item(Parent.TicketField).ObjShare, Parent) And App.Sessions.Item(Parent.TicketField).ObjShare.IsLoaded) Then
			Itm = Me.Item(CStr(Bin))
			
			m_Items.Remove(CStr(Bin))
			' Only bins with a nonzero Index are queued as deleted; a bin whose Index is 0 is
			' removed without being recorded.
			If Itm.Index <> 0 Then
				m_DeletedItems.Add(Itm)
				m_HasChanged = True
			End If
		Else
            RaiseError(527, "FillBins:Delete")
		End If
        
    End Function
	
	Friend Function DeleteAll() As Boolean
        Dim itmCount As Integer = Me.Count
		
		Dim Itm As FillBin
		Dim r As Integer
        ' Walks backwards, because each Delete shifts the positions of later bins.
        For r = itmCount To 1 Step -1
            Itm = Me.Item(r)
            Delete((Itm.BinID))

        Next r

		DeleteAll = True
	End Function
	
	Private Sub Class_Initialize_Renamed()
		m_Items = New Collection
		m_DeletedItems = New Collection
	End Sub
	Friend Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
	
	Private Sub Class_Terminate_Renamed()
		m_Items = Nothing
		m_DeletedItems = Nothing
	End Sub
	
	Public Function Add(ByRef BinID As Integer) As FillBin
		
		Dim TmpFillBin As FillBin
		TmpFillBin = New FillBin
		With TmpFillBin
			' Parent is set before BinID, because the BinID setter looks up the session through
			' Parent.Parent.
			.Parent = Me
			If FillLineIsReadOnly(App.Sessions.Item(Parent.TicketField).ObjShare, Parent) And App.Sessions.Item(Parent.TicketField).ObjShare.IsLoaded Then
                RaiseError(527, "FillBins:Add")
			End If
			.BinID = BinID
        End With

        ' A duplicate key makes Collection.Add fail; that error is caught and raised again as
        ' error 530.
        On Error Resume Next
        m_Items.Add(TmpFillBin, CType(BinID, String))
        If Err.Number <> 0 Then
            On Error GoTo 0
            RaiseError(530, "FillBins:AddItem")
        Else
            On Error GoTo 0
        End If
        Add = TmpFillBin
        TmpFillBin = Nothing
    End Function
	
	Public Function Exists(ByRef Bin As Integer) As Boolean
		Exists = m_Items.Contains(Bin.ToString)
	End Function
	
	Public Function ContainsLots() As Boolean
        Dim Itm As FillBin
		
		ContainsLots = False
		
        Dim ItmCount As Integer = Me.Count
		
		Dim r As Integer
        ' Stops at the first bin that holds any lot.
        For r = 1 To ItmCount
            Itm = CType(m_Items.Item(r), PriteNex.FillBin)
            If Itm.Lots.Count > 0 Then
                ContainsLots = True
                Exit For
            End If

        Next r
    End Function
	
	Friend Sub CloneHelper(ByRef sIndex As String, ByRef L As FillBin)
        ' Inserts an existing bin under the given key, with no read-only check, no parent linking
        ' and no error translation.
        m_Items.Add(L, sIndex)
    End Sub
	
	Public Function ReplaceItem(ByRef OldValue As Object, ByRef NewValue As Object) As Boolean
        ' Equal values return False and change nothing.
        If OldValue = NewValue Then Exit Function

		' The new bin is added only if it is missing, and the old one is deleted afterwards, so
		' replacing with an ID that already exists just removes the old bin.
		If Not Exists(CType(NewValue, Integer)) Then
			Add(CType(NewValue, Integer))
		End If

        Delete(CType(OldValue, Integer))

        ReplaceItem = True
    End Function
	
	Public Function ClearDeletedItems() As Boolean
		' Has the same effect as ResetDeleted.
		m_DeletedItems = Nothing
		m_DeletedItems = New Collection
	End Function
End Class
