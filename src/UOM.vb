' Holds one unit-of-measure record: a name, a short code, active and fixed flags, a date-time flag
' and a last-modified value. Setting ID clears the object, then reads the matching
' tblUnitOfMeasure row through SQLHelper and copies its columns into the private fields. An ID of
' 0 or a missing row leaves the cleared state, so IsNew stays true. The Name, Short and Active
' setters go through CheckFieldLen and ChangeVal, passing the dirty flag and the fixed flag, so
' every edit takes the same path. Validate calls RaiseError with code 556 for a blank name or
' short code, or for a colon in the name.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
<Serializable, _
    System.Runtime.InteropServices.ProgId("UOM_NET.UOM")> _
Public Class UOM
    Private Const MODNAME As String = "UOM"

    Private mName As String
    Private mShort As String
    Private mID As Integer

    ''' <summary>
    ''' Stored as a Short rather than a Boolean; Clear puts -1 here, which CBool reads as True, and
    ''' a loaded row supplies UOMActive.
    ''' </summary>
    Private mActive As Short

    ''' <summary>
    ''' Any nonzero value makes ReadOnly_Renamed True; each setter hands that flag to ChangeVal.
    ''' </summary>
    Private mFixed As Short
    Private mSort As Short

    Private mIsDateTime As Integer

    ''' <summary>
    ''' Passed to ChangeVal by every setter, reported by HasChanges and reset only by Clear or the
    ''' HasChanges setter.
    ''' </summary>
    Private mIsDirty As Boolean

    ''' <summary>
    ''' Filled only when an ID is loaded; Clear does not reset it.
    ''' </summary>
    Private m_DateLastModified As Date

    Public ReadOnly Property ReadOnly_Renamed() As Boolean
        Get
            ' Implicit Short-to-Boolean conversion under Option Strict Off: 0 gives False, and any
            ' other value gives True.
            ReadOnly_Renamed = (mFixed)
        End Get
    End Property


    Public ReadOnly Property IsDateTime() As Integer
        Get
            IsDateTime = mIsDateTime
        End Get

    End Property
    Public Property Short_Renamed() As String
        Get
            Short_Renamed = mShort
        End Get
        Set(ByVal Value As String)

            ' The short code is limited to 6 characters, and the new value is applied only when
            ' CheckFieldLen returns True.
            If CheckFieldLen("Short", Value, 6, MODNAME) = True Then
                mShort = ChangeVal(True, mShort, Value, mIsDirty, ReadOnly_Renamed, MODNAME)
            End If

        End Set
    End Property

    Public Property Active() As Boolean
        Get
            Active = CBool(mActive)
        End Get
        Set(ByVal Value As Boolean)
            ' CShort(True) is -1 in VB, the same value Clear stores.
            mActive = ChangeVal(True, mActive, CShort(Value), mIsDirty, ReadOnly_Renamed, MODNAME)

        End Set
    End Property

    ''' <summary>
    ''' Sets mID directly, without the Clear and database read that the ID setter performs.
    ''' </summary>
    Friend WriteOnly Property SetID() As Integer
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property

    ' Loads the unit of measure identified by the ID from the database
    Public Property ID() As Integer
        Get
            ID = mID
        End Get
        Set(ByVal Value As Integer)

            ' Clearing first means a zero ID, a missing row or a failed query never leaves values
            ' from an earlier record.
            Call Clear()

            If Value = 0 Then Exit Property
            Dim sh As New SQLHelper
            Try
                Dim sqlQuery As String = "SELECT *  FROM tblUnitOfMeasure Where UOMID= " & Value
                Dim ds As DataSet = sh.GetDataSet(sqlQuery, Nothing, Nothing, Nothing, True)

                If ds.Tables(0).Rows.Count = 0 Then
                    Exit Property
                End If

                Dim oDal As New cDAL
                ' mID is assigned only after a row is found, so IsNew stays true when the lookup
                ' finds nothing.
                mID = Value
                ' UOMMeasure is converted with CStr directly, while each later column goes through
                ' Nlz with its own second argument.
                mName = CStr(ds.Tables(0).Rows(0).Item("UOMMeasure"))
                mShort = Nlz(ds.Tables(0).Rows(0).Item("UOMShort"), "")
                mActive = Nlz(ds.Tables(0).Rows(0).Item("UOMActive"), 1)

                mIsDateTime = Nlz(ds.Tables(0).Rows(0).Item("UOMIsDateTime"), 0)
                mFixed = Nlz(ds.Tables(0).Rows(0).Item("UOMFixed"), False)

                Me.m_DateLastModified = Nlz(ds.Tables(0).Rows(0).Item("UOMDateModified"), DateSerial(2001, 2, 24))


            Catch ex As Exception
                Throw (ex)
            Finally
                ' Finally also runs on the Exit Property inside Try, so the connection is closed
                ' on success, on an empty result and on error.
                sh.CloseConnection()
            End Try

        End Set
    End Property
    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal Value As String)
            If CheckFieldLen("Name", Value, 50, MODNAME) = True Then
                mName = ChangeVal(True, mName, Value, mIsDirty, ReadOnly_Renamed, MODNAME)
            End If
        End Set
    End Property

    Public Property HasChanges() As Boolean
        Get
            HasChanges = mIsDirty
        End Get
        Set(ByVal Value As Boolean)
            mIsDirty = Value
        End Set
    End Property

    Public ReadOnly Property IsNew() As Boolean
        Get
            If mID = 0 Then
                IsNew = True
            Else
                IsNew = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Name is assigned through the property after Clear, so the 50-character check and ChangeVal
    ''' apply, with mFixed already 0.
    ''' </summary>
    Friend Sub Load(ByRef Name As String)
        Call Clear()
        Me.Name = Name

    End Sub
    Friend Sub Clear()
        mName = ""
        mID = 0

        mShort = ""
        mActive = -1
        mIsDateTime = 0

        mIsDirty = False

        mFixed = 0

    End Sub

    Private Sub Class_Initialize_Renamed()
        Call Clear()
    End Sub

    Friend Sub New()
        MyBase.New()
        Call Class_Initialize_Renamed()
    End Sub

    Friend Function Validate() As Boolean
        ' Short is read through its property here, while the name is read from the field.
        If mName = "" Or Short_Renamed = "" Then
            RaiseError(556, "UOM:Validate_UOM", "The Name and Short cannot be blank.")
        End If

        ' InStr returns the 1-based position, so any colon gives a value above 0; for example,
        ' "kg:m" gives 3.
        If InStr(mName, ":") > 0 And Not IsDBNull(InStr(mName, ":")) Then
            RaiseError(556, "UOM:Validate_UOM", "mName cannot contain the character "":"" ")
        End If
        Return True
    End Function

End Class
