' Models one stock location record: its name, notes, active and availability flags, fixed status,
' address, bins and custom fields, with a change flag that callers can test before saving. A new
' record starts through AddNew, and a stored one comes in through Load, which reads tblLocations
' and tblBin. Both go through Clear, so neither keeps earlier state. Property setters check the
' length or the fixed rule before storing a value, and HasChanged combines the record's own flag
' with the flags of the address and the bins.
Imports System.Runtime.InteropServices

<Serializable(),  _
ProgId("Location_NET.Location")>  _
Public Class Location

#Region "Members and Properties"
    Private Const MODNAME As String = "Location"
    ''' <summary>
    ''' LocationIDString holds the same column name that Load filters on.
    ''' </summary>
    Public Const LocationIDString As String = "LocID"
    Public Const HeadQuartersString As String = "HQ"
    Private mID As Integer
    Private mName As String
    Private mIsActive As Boolean
    Private mIsAvailable As Boolean
    Private mDateCreated As Date
    Private mDateLastModified As Date
    Private mIsFixed As Boolean
    Private mNotes As String

    Private mBins As Bins
    Private mAddr As Address

    Friend objPrefs As CompanyPreference
    Friend objFlds As CustomFields
    Friend TicketField As String
    ''' <summary>
    ''' colCF holds this record's custom field values and is handed to objFlds on every read and
    ''' write of CustomField; Clear replaces it with an empty Collection.
    ''' </summary>
    Private colCF As Collection

    ''' <summary>
    ''' mIsLoaded is set by AddNew and Load and is not reset by Clear; Name and Notes pass it to
    ''' ChangeVal, while IsActive and IsAvailable pass True in its place.
    ''' </summary>
    Private mIsLoaded As Boolean
    Private mIsNew As Boolean
    Private mHasChanged As Boolean

    Public ReadOnly Property Bins() As Bins
        Get
            Bins = mBins
        End Get
    End Property

    Public Property Notes() As String
        Get
            Notes = mNotes
        End Get
        Set(ByVal Value As String)
            ' A value longer than 4000 characters fails CheckFieldLen and leaves mNotes as it was.
            If CheckFieldLen("Notes", Value, 4000, MODNAME) Then
                mNotes = ChangeVal(mIsLoaded, mNotes, Value, mHasChanged, False, "")
            End If
        End Set
    End Property
    Public ReadOnly Property IsFixed() As Boolean
        Get
            IsFixed = mIsFixed
        End Get
    End Property
    Public ReadOnly Property ID() As Integer
        Get
            ID = mID
        End Get
    End Property
    Public ReadOnly Property IsNew() As Boolean
        Get
            IsNew = mIsNew
        End Get
    End Property
    Public ReadOnly Property IsLoaded() As Boolean
        Get
            IsLoaded = mIsLoaded
        End Get
    End Property
    Public Property IsAvailable() As Boolean
        Get
            IsAvailable = mIsAvailable
        End Get
        Set(ByVal Value As Boolean)
            ' For a fixed location only a real change is refused, so assigning the current value
            ' passes; for example, a fixed location with IsAvailable True accepts True but not
            ' False.
            If Value <> mIsAvailable And IsFixed Then
                RaiseError(548, "Location:IsAvailable_Let", "The availability of fixed locations cannot be changed.")
                Exit Property
            End If
            mIsAvailable = ChangeVal(True, mIsAvailable, Value, mHasChanged, False, "")
        End Set
    End Property
    Public Property IsActive() As Boolean
        Get
            IsActive = mIsActive
        End Get
        Set(ByVal Value As Boolean)
            ' Unlike IsAvailable, only deactivation is refused here, so setting True on a fixed
            ' location is allowed.
            If Not Value And IsFixed Then
                RaiseError(548, "Location:IsActive_Let", "Fixed locations cannot be set to inactive.")
                Exit Property
            End If
            mIsActive = ChangeVal(True, mIsActive, Value, mHasChanged, False, "")
        End Set
    End Property
    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal Value As String)
            If CheckFieldLen("Name", Value, 50, MODNAME) Then
                mName = ChangeVal(mIsLoaded, mName, Value, mHasChanged, False, "")
            End If
        End Set
    End Property
    Public ReadOnly Property LocationAddress() As Address
        Get
            LocationAddress = mAddr
        End Get
    End Property
    Public ReadOnly Property DateCreated() As Date
        Get
            DateCreated = mDateCreated
        End Get
    End Property
    Public ReadOnly Property DateLastModified() As Date
        Get
            DateLastModified = mDateLastModified
        End Get
    End Property
    Public ReadOnly Property DefaultBin() As Integer
        Get
            Dim Bin As Bin
            Dim lngCount As Integer

            ' Scans the bins in collection order from 1 and returns the Index of the first bin
            ' marked default; if there is no default bin, or no bin at all, the result stays 0,
            ' which is also the Index AddNew gives its Default bin.
            For lngCount = 1 To Bins.Count
                Bin = Bins.Item(lngCount)
                If Bin.Default_Renamed Then
                    DefaultBin = Bin.Index
                    Exit For
                End If
            Next lngCount
        End Get
    End Property
    Public ReadOnly Property HasChanged() As Boolean
        Get
            ' Checks the record, then the address, then the bins; when none has changed, Exit
            ' Property leaves the Boolean default of False.
            If mHasChanged Then
                HasChanged = mHasChanged
            ElseIf mAddr.HasChanged Then
                HasChanged = True
            ElseIf mBins.HasChanged Then
                HasChanged = True
            Else
                Exit Property
            End If
        End Get
    End Property
    ''' <summary>
    ''' This is the default property, so loc("Field") reads or writes a custom field; a write marks
    ''' the record changed only when SetValue returns True.
    ''' </summary>
    Default Public Property CustomField(ByVal FieldName As String) As Object
        Get
            CustomField = objFlds.GetValue(colCF, FieldName, CustomFieldTable)
        End Get
        Set(ByVal Value As Object)
            If objFlds.SetValue(colCF, FieldName, CustomFieldTable, Value) Then
                mHasChanged = True
            End If
        End Set
    End Property
    Public ReadOnly Property CustomFieldTable() As String
        Get
            CustomFieldTable = "tblLocations"
        End Get
    End Property
    Public ReadOnly Property TranType() As NCDataTypes.NC_TranType
        Get
            TranType = NCDataTypes.NC_TranType.NC_TranType_Location
        End Get
    End Property
#End Region
#Region "Constructors and Destructors"
    ''' <summary>
    ''' The parameterless constructor skips Class_Initialize_Renamed, so such an object has no
    ''' address or bins until AddNew or Load runs Clear.
    ''' </summary>
    Public Sub New()
    End Sub
    Private Sub Class_Initialize_Renamed()

        mAddr = New Address
        mBins = New Bins
        ' Every object built this way starts with one bin named Default, marked default, with
        ' Index 0 and available.
        mBins.Add("Default", 1, 0, True)
        mIsActive = True
        mIsAvailable = True
        mIsNew = True
    End Sub
    Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        TicketField = Ticket
        objPrefs = CoPrefs
        objFlds = CustFlds
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        mAddr = Nothing
        mBins = Nothing
        colCF = Nothing
    End Sub
#End Region
#Region "Methods"

    Private Sub Clear()
        mID = 0
        mName = ""
        mAddr = New Address
        ' Clear adds no bin, so the list stays empty until AddNew adds Default or Load adds the
        ' tblBin rows.
        mBins = New Bins
        colCF = New Collection
        ' Both dates are set to the current time; Load reads no date columns, so a loaded record
        ' also shows the time it was loaded.
        mDateCreated = Date.Now
        mDateLastModified = Date.Now
        mNotes = ""
        mIsActive = True
        mIsAvailable = True
        mIsFixed = False
        mHasChanged = False
        mIsNew = True
    End Sub
    ''' <summary>
    ''' Resets the object to a blank, loaded, new record with a Default bin and returns the same
    ''' instance.
    ''' </summary>
    Public Function AddNew() As Location
        Clear()
        mBins.Add("Default", 1, 0, True)
        mID = 0
        mIsLoaded = True
        mIsNew = True
        ' This runs after the bin is added, so any flag set while the record is built is cleared
        ' and HasChanged starts as False.
        ResetHasChanged(False)
        AddNew = Me
    End Function
    ''' <summary>
    ''' Sets the change flags of the record, the address and the bins to one value; AddNew and Load
    ''' pass False once building is done.
    ''' </summary>
    Friend Sub ResetHasChanged(ByRef bValue As Boolean)
        mAddr.HasChanged = bValue
        mBins.HasChanged = bValue
        mHasChanged = bValue
    End Sub

#End Region

    ''' <summary>
    ''' Loads the location from tblLocations with its bins from tblBin (BinID as the bin's Index) and
    ''' its custom fields, and leaves it unchanged. An unknown ID raises 532. The two flags are the
    ''' callers' read-only and calendar switches; no calendars are kept here, so they change nothing.
    ''' </summary>
    Public Sub Load(ByVal ID As Integer, Optional ByVal IsReadOnly As Boolean = False, Optional ByVal LoadCalendars As Boolean = False)
        Dim sql As New SQLHelper
        Try
            ' Both queries run in one batch that shares @LocID: table 0 holds the location row and
            ' table 1 holds its bins.
            Dim ds As DataSet = sql.GetDataSet("SELECT * FROM tblLocations WHERE LocID = @LocID;" & _
                " SELECT BinID, BinName, IsAvailable, IsDefault FROM tblBin WHERE LocID = @LocID ORDER BY BinID", , , _
                {New SqlClient.SqlParameter("@LocID", ID)})
            If Not DsTableHasRows(ds, 0) Then RaiseError(ERR_NO_RECORD, "Location:Load", "Location " & ID & " does not exist.")
            ' Clear empties the bin list, so the Default bin from the constructor is dropped and
            ' only the tblBin rows remain.
            Clear()
            With ds.Tables(0).Rows(0)
                mID = ID
                mName = Nlz(.Item("LocLocation"), "")
                ' A null column falls back to the same default that Clear uses: active and
                ' available True, not fixed.
                mIsActive = Nlz(.Item("LocActive"), True)
                mIsAvailable = Nlz(.Item("LocIsAvailable"), True)
                mIsFixed = Nlz(.Item("LocIsFixed"), False)
                mNotes = Nlz(.Item("LocNotes"), "")
                mAddr.Addr1 = Nlz(.Item("LocAddr1"), "")
                mAddr.Addr2 = Nlz(.Item("LocAddr2"), "")
                mAddr.Addr3 = Nlz(.Item("LocAddr3"), "")
                mAddr.City = Nlz(.Item("LocCity"), "")
                mAddr.State = Nlz(.Item("LocState"), "")
                mAddr.Zip = Nlz(.Item("LocZip"), "")
                mAddr.Country = Nlz(.Item("LocCountry"), "")
            End With
            ' Custom fields are loaded only when a helper was supplied through the constructor.
            If objFlds IsNot Nothing Then objFlds.LoadValues(ds, CustomFieldTable, Me)
            For Each dr As DataRow In ds.Tables(1).Rows
                ' IsDefault becomes a number: CShort(True) is -1 and Abs turns it into 1, while
                ' False gives 0.
                mBins.Add(dr("BinName"), Abs(CShort(dr("IsDefault"))), dr("BinID"), dr("IsAvailable"))
            Next
            mIsLoaded = True
            mIsNew = False
            ResetHasChanged(False)
        Finally
            ' The connection is closed on every path, including when the lookup raises an error.
            sql.CloseConnection()
        End Try
    End Sub
End Class
