' Holds one sales rep: setting ID clears the object and then fills it from the matching SalesRep
' row. Name, Initial and Parent edit only the in-memory copy. A rep is new while its ID is 0, and
' linked while ListID is non-empty.
Imports System.Runtime.InteropServices

<Serializable(), ProgId("SalesRep_NET.SalesRep")> Public Class SalesRep
	Private Const MODNAME As String = "SalesRep"
	Public Const SalesRepIDString As String = "SalesRepID"
	Private mID_Renamed As Integer
	Private mName As String
	Private mInitial As String
	Private mListID As String
	Private mEditSequence As String
	Private mIsActive As Boolean
	Private mHasChanged As Boolean

	Public Event ActivityMessage(ByRef Message As String)


    Public ReadOnly Property IsActive() As Boolean
        Get
            IsActive = mIsActive
        End Get
    End Property
    Public ReadOnly Property IsInActive() As Boolean
        Get
            IsInActive = Not mIsActive
        End Get
    End Property

    Friend Property ListID() As String
		Get
			ListID = mListID
		End Get
		Set(ByVal Value As String)
			If mListID <> Value Then
				mListID = Value
				mHasChanged = True
			End If
		End Set
	End Property

	Friend ReadOnly Property EditSequence() As String
		Get
			EditSequence = mEditSequence
		End Get
	End Property

	Public ReadOnly Property IsInQuickBooks() As Boolean
		Get
			If mListID = vbNullString Then
				Return False
			Else
				Return True
			End If
		End Get
	End Property

	Public Property ID() As Integer
		Get
			ID = mID_Renamed
		End Get
		Set(ByVal Value As Integer)
			' Setting 0 clears the rep; another ID loads its row, and no row leaves the rep new.
			Clear()
			If Value = 0 Then Exit Property
			Dim db As New SQLHelper()
			Try
				' The ID goes in as a SQL parameter; Initial, ListID and EditSequence pass through
				' Nlz, while Name and IsActive are assigned directly.
				Dim rows = db.GetDataSet("SELECT Name, Initial, ListID, EditSequence, IsActive FROM SalesRep WHERE NCSalesRepID = @ID", Nothing, Nothing, New SqlClient.SqlParameter() {New SqlClient.SqlParameter("@ID", Value)}).Tables(0).Rows
				If rows.Count > 0 Then
					mID_Renamed = Value
					mName = rows(0).Item("Name")
					mInitial = Nlz(rows(0).Item("Initial"), "")
					mListID = Nlz(rows(0).Item("ListID"), "")
					mEditSequence = Nlz(rows(0).Item("EditSequence"), "")
					mIsActive = rows(0).Item("IsActive")
					mHasChanged = False
				End If
			Finally
				db.CloseConnection()
			End Try
		End Set
	End Property

	Public Property Name() As String
		Get
			Name = mName
		End Get
		Set(ByVal Value As String)
			mName = Value
		End Set
	End Property

	Public Property Initial() As String
		Get
			Initial = mInitial
		End Get
		Set(ByVal Value As String)
			mInitial = Value
		End Set
	End Property

	Public Property HasChanges() As Boolean
		Get
			HasChanges = mHasChanged
		End Get
		Set(ByVal Value As Boolean)
			mHasChanged = Value
		End Set
	End Property

    Public ReadOnly Property IsNew() As Boolean
        Get
            ' The Integer ID is tested as a Boolean, so any nonzero ID means not new.
            If mID_Renamed Then
                Return False
            End If
            Return True
        End Get
    End Property

	''' <summary>
	''' Resets to a new, active rep marked changed, so an ID with no row leaves HasChanges True.
	''' </summary>
	Private Sub Clear()
		mID_Renamed = 0
		mName = ""
		mInitial = ""
        mListID = ""
        mEditSequence = ""
		mIsActive = True
		mHasChanged = True
	End Sub

	Public Property Parent() As String
		Get
			' Everything before the last colon: "East:North:Smith" gives "East:North", and a name
			' without a colon gives "".
			If InStr(1, mName, ":") <> 0 Then
				Return Left(mName, InStrRev(mName, ":") - 1)
			Else
				Return ""
			End If
		End Get
		Set(ByVal Value As String)
			If Value <> Parent Then
				' Only a new rep may take a parent, prefixed with a colon: "Smith" with parent
				' "East" becomes "East:Smith"; an existing rep raises error 527.
				If IsNew Then
					If Value <> "" Then mName = Value & ":" & mName
					mHasChanged = True
				Else
					Call RaiseError(527, "SalesRep:Save", "SalesRep names cannot be modified outside of QuickBooks.")
				End If
			End If
		End Set
	End Property

End Class
