Imports System.Runtime.InteropServices
Imports NCDataTypes
''' <summary>
''' This class has a ProgId but, unlike the Available classes, no Serializable attribute.
''' </summary>
<ProgId("BatchShipmentLine_NET.BatchShipmentLine")> _
Public Class BatchShipmentLine

    Const MODNAME As String = "BatchShipmentLine"
    ''' <summary>
    ''' This ID is a String, while SOID and the other IDs here are Integers.
    ''' </summary>
    Private mID As String
    Private mSOID As Integer
    Private mShipDate As Date
    Private mShipToID As Integer
    Private mShipTo As String
    Private mShipFromID As Integer
    Private mShipFrom As String
    Private mSDID As Integer
    Private mCustomer As String
    ''' <summary>
    ''' This holds the enum's zero value until it is set, and Status reads it to build its text.
    ''' </summary>
    Private mStatusCode As BatchLineStatusCode
    ''' <summary>
    ''' This stays Nothing until it is set, and nothing here clears it when StatusCode changes.
    ''' </summary>
    Private mErrorMessage As String

    Public Property Customer() As String
        Get
            Customer = mCustomer
        End Get
        Set(ByVal value As String)
            mCustomer = value
        End Set
    End Property

    Public Property ID() As String
        Get
            ID = mID
        End Get
        Set(ByVal value As String)
            mID = value
        End Set
    End Property
    ''' <summary>
    ''' The ID and the display name of the ship-from party are held in separate fields, and nothing
    ''' here keeps them in step.
    ''' </summary>
    Public Property ShipFromID() As Integer
        Get
            ShipFromID = mShipFromID
        End Get
        Set(ByVal value As Integer)
            mShipFromID = value
        End Set
    End Property

    Public Property ShipFrom() As String
        Get
            ShipFrom = mShipFrom
        End Get
        Set(ByVal value As String)
            mShipFrom = value
        End Set
    End Property

    ''' <summary>
    ''' SDID is 0 until it is set, and Save passes it through cDAL.Ztn.
    ''' </summary>
    Public Property SDID() As Integer
        Get
            SDID = mSDID
        End Get
        Set(ByVal value As Integer)
            mSDID = value
        End Set
    End Property

    Public Property SOID() As Integer
        Get
            SOID = mSOID
        End Get
        Set(ByVal value As Integer)
            mSOID = value
        End Set
    End Property

    ''' <summary>
    ''' Save writes this as its numeric value into BatchStatusID.
    ''' </summary>
    Public Property StatusCode() As BatchLineStatusCode
        Get
            StatusCode = mStatusCode
        End Get
        Set(ByVal value As BatchLineStatusCode)
            mStatusCode = value
        End Set
    End Property

    Public ReadOnly Property Status() As String
        Get
            ' Any code not listed below yields an empty string.
            Status = ""
            ' Each case maps one enum member to a fixed label. For example, SuccessBackOrder gives
            ' "Success - Back Order".
            Select Case StatusCode
                Case BatchLineStatusCode.FailureBackOrder : Status = "Failure - Back Order"
                Case BatchLineStatusCode.FailureOther : Status = "Failure - Other"
                Case BatchLineStatusCode.FailurePayment : Status = "Failure - Payment"
                Case BatchLineStatusCode.Success : Status = "Success"
                Case BatchLineStatusCode.SuccessBackOrder : Status = "Success - Back Order"
            End Select
        End Get

    End Property

    ''' <summary>
    ''' This holds Date's default value until it is set, and the class does no date checks.
    ''' </summary>
    Public Property ShipDate() As Date
        Get
            ShipDate = mShipDate
        End Get
        Set(ByVal value As Date)
            mShipDate = value
        End Set
    End Property

    ''' <summary>
    ''' The property is spelled ShiptoID but its field is mShipToID, and it pairs with ShipTo the
    ''' way ShipFromID pairs with ShipFrom.
    ''' </summary>
    Public Property ShiptoID() As Integer
        Get
            ShiptoID = mShipToID
        End Get
        Set(ByVal value As Integer)
            mShipToID = value
        End Set
    End Property

    Public Property ShipTo() As String
        Get
            ShipTo = mShipTo
        End Get
        Set(ByVal value As String)
            mShipTo = value
        End Set
    End Property


    ''' <summary>
    ''' The message is saved with the line whether the status is a success or a failure.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            ErrorMessage = mErrorMessage
        End Get
        Set(ByVal value As String)
            mErrorMessage = value
        End Set
    End Property

End Class
