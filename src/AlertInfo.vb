' Holds one alert record and its delivery to a single recipient: identifiers, trigger details,
' creation, clearing and read state. Every property can be read publicly but set only through a
' Friend setter, so only code in the same assembly can fill in or change an instance. Each
' property wraps its own field, except DisplayInfo, which builds its text from the transaction
' type. No setter updates a related field, so setting IsCleared leaves DateCleared and ClearedBy
' as they were, and IsRead works the same way with DateRead.
Imports System.Net.Mail
Imports DataDynamics.ActiveReports
Imports DataDynamics.ActiveReports.Export.Pdf
Imports DataDynamics.ActiveReports.Document

Public Class AlertInfo

    Private _alertID As Long                       'read only
    ''' <summary>
    ''' Decides which branch DisplayInfo takes, so change it together with _uniqueID or
    ''' _DisplayInfo.
    ''' </summary>
    Private _trantype As NCDataTypes.NC_TranType
    Private _uniqueID As Long                        'read only
    Private _seqNo As Long
    Private _createdBy As String                     'read only
    ''' <summary>
    ''' Set when the object is constructed, so an instance that is never given a value through
    ''' CreateDate reports its own creation time.
    ''' </summary>
    Private _createDate As Date = Date.Now           'read only
    Private _triggerName As String = ""
    Private _queryStringFields As String = ""
    Private _isCleared As Boolean
    ''' <summary>
    ''' Stays at Date.MinValue until a value is assigned through DateCleared, whatever IsCleared
    ''' holds.
    ''' </summary>
    Private _dateCleared As Date = Date.MinValue
    Private _clearedBy As String = ""
    Private _alertRecipientID As Long
    Private _recipient As String = ""
    Private _isRead As Boolean
    Private _dateRead As Date = Date.MinValue
    ''' <summary>
    ''' Stored for every transaction type but returned only for customer alerts.
    ''' </summary>
    Private _DisplayInfo As String = ""
    Private _isProcessed As Boolean

#Region "Properties"

    Public Property IsProcessed() As Boolean
        Get
            Return _isProcessed
        End Get
        Friend Set(ByVal value As Boolean)
            _isProcessed = value
        End Set
    End Property

    Public Property UniqueID() As Long
        Get
            Return _uniqueID
        End Get
        Friend Set(ByVal Value As Long)
            _uniqueID = Value
        End Set
    End Property


    ''' <summary>
    ''' A customer alert returns the stored text. A sales order with unique ID 1042 returns "Sales
    ''' Order no:1042". Every other type falls to the quote label, so "Quote no:1042" also covers
    ''' values that are not quotes.
    ''' </summary>
    Public Property DisplayInfo() As String
        Get
            If _trantype = NCDataTypes.NC_TranType.NC_TranType_Customer Then
                Return _DisplayInfo
            ElseIf _trantype = NCDataTypes.NC_TranType.NC_TranType_SalesOrder Then
                ' The Long is joined straight onto the label, with no space after the colon.
                Return "Sales Order no:" & _uniqueID
            Else
                Return "Quote no:" & _uniqueID
            End If
        End Get
        Friend Set(ByVal Value As String)
            _DisplayInfo = Value
        End Set
    End Property
    Public Property AlertID() As Long
        Get
            Return _alertID

        End Get
        Friend Set(ByVal Value As Long)
            _alertID = Value
        End Set
    End Property


    Public Property TranType() As NCDataTypes.NC_TranType
        Get
            Return _trantype
        End Get
        Friend Set(ByVal Value As NCDataTypes.NC_TranType)
            _trantype = Value
        End Set
    End Property
    Public Property SeqNo() As Long
        Get
            Return _seqNo
        End Get
        Friend Set(ByVal Value As Long)
            _seqNo = Value
        End Set
    End Property


    Public Property CreatedBy() As String
        Get
            Return _createdBy
        End Get
        Friend Set(ByVal Value As String)
            _createdBy = Value
        End Set
    End Property

    Public Property CreateDate() As Date
        Get
            Return _createDate
        End Get
        Friend Set(ByVal Value As Date)
            _createDate = Value
        End Set
    End Property
    Public Property DateCleared() As Date
        Get
            Return _dateCleared
        End Get
        Friend Set(ByVal Value As Date)
            _dateCleared = Value
        End Set
    End Property
    Public Property TriggerName() As String
        Get
            Return _triggerName
        End Get
        Friend Set(ByVal Value As String)
            _triggerName = Value
        End Set
    End Property
    Public Property QueryStringFields() As String
        Get
            Return _queryStringFields
        End Get
        Friend Set(ByVal Value As String)
            _queryStringFields = Value
        End Set
    End Property

    ''' <summary>
    ''' The clear flag is independent of the clear date and cleared-by user, so a caller that marks
    ''' an alert cleared must set those fields itself.
    ''' </summary>
    Public Property IsCleared() As Boolean
        Get
            Return _isCleared
        End Get
        Friend Set(ByVal Value As Boolean)
            _isCleared = Value
        End Set

    End Property
    Public Property ClearedBy() As String
        Get
            Return _clearedBy
        End Get
        Friend Set(ByVal Value As String)
            _clearedBy = Value
        End Set
    End Property
    Public Property AlertRecipientID() As Long
        Get
            Return _alertRecipientID
        End Get
        Friend Set(ByVal Value As Long)
            _alertRecipientID = Value

        End Set
    End Property
    Public Property Recipient() As String
        Get
            Return _recipient
        End Get
        Friend Set(ByVal Value As String)
            _recipient = Value
        End Set
    End Property
    ''' <summary>
    ''' As with clearing, setting the read flag does not record DateRead.
    ''' </summary>
    Public Property IsRead() As Boolean
        Get
            Return _isRead
        End Get
        Friend Set(ByVal Value As Boolean)
            _isRead = Value
        End Set

    End Property
    ''' <summary>
    ''' Returns Date.MinValue until a read date has been assigned.
    ''' </summary>
    Public Property DateRead() As Date
        Get
            Return _dateRead
        End Get
        Friend Set(ByVal Value As Date)
            _dateRead = Value
        End Set
    End Property
#End Region

End Class
