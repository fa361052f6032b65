''' <summary>
''' Holds license data: LicensedProduct records a product code with licensed and active user counts
''' and a trial flag, and LicenseKey records a key string, user count, registration date and product
''' code. Any code can read these properties, but only code in the same assembly can set them, since
''' the setters are Friend. Both classes compute ProductName on each read by passing the stored
''' product code to GetProdName. LicensedProducts indexes products by product code, and LicenseKeys
''' indexes keys by key string.
''' </summary>
Public Class LicensedProduct
    Private mProductCode As Integer
    Private mLicensedUsers As Integer
    Private mActiveUsers As Integer
    Private mIsTrial As Boolean

    Public Property ProductCode() As Integer
        Get
            ProductCode = mProductCode
        End Get
        Friend Set(ByVal value As Integer)
            mProductCode = value
        End Set
    End Property

    Public Property LicensedUsers() As Integer
        Get
            LicensedUsers = mLicensedUsers
        End Get
        Friend Set(ByVal value As Integer)
            mLicensedUsers = value
        End Set
    End Property

    Public Property ActiveUsers() As Integer
        Get
            ActiveUsers = mActiveUsers
        End Get
        Friend Set(ByVal value As Integer)
            mActiveUsers = value
        End Set
    End Property

    Public Property IsTrial() As Boolean
        Get
            IsTrial = mIsTrial
        End Get
        Friend Set(ByVal value As Boolean)
            mIsTrial = value
        End Set
    End Property

    Public ReadOnly Property ProductName() As String
        Get
            ProductName = GetProdName(mProductCode)
        End Get
    End Property
End Class

<Serializable()> _
Public Class LicensedProducts
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, LicensedProduct)

    ''' <summary>
    ''' The key is the product code as text, so code 7 is stored under "7". Adding a second product
    ''' with the same code throws. Changing ProductCode after the product is added does not move the
    ''' item to a new key.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As LicensedProduct) As String
        Return item.ProductCode.ToString
    End Function

End Class

<Serializable()> _
Public Class LicenseKey
    Private mSerial As Integer
    Private mKey As String
    Private mUsers As Integer
    Private mExpDate As Date
    Private mRegDate As Date
    Private mProductCode As Integer

    Public Property Key() As String
        Get
            Key = mKey
        End Get
        Friend Set(ByVal value As String)
            mKey = value
        End Set
    End Property

    Public Property Users() As Integer
        Get
            Users = mUsers
        End Get
        Friend Set(ByVal value As Integer)
            mUsers = value
        End Set
    End Property

    Public ReadOnly Property ExpDate() As Date
        Get
            ' Expiry is computed from RegDate on each read rather than stored. Zero users gives a
            ' 14-day period, and any other count gives twelve months, so changing Users or RegDate
            ' changes ExpDate.
            If Users = 0 Then
                Return DateAdd(DateInterval.Day, 14, mRegDate)
            Else
                Return DateAdd(DateInterval.Month, 12, mRegDate)
            End If
        End Get
    End Property

    Public Property RegDate() As Date
        Get
            RegDate = mRegDate
        End Get
        Friend Set(ByVal value As Date)
            mRegDate = value
        End Set
    End Property

    Public Property ProductCode() As Integer
        Get
            ProductCode = mProductCode
        End Get
        Friend Set(ByVal value As Integer)
            mProductCode = value
        End Set
    End Property

    Public ReadOnly Property ProductName() As String
        Get
            ProductName = GetProdName(mProductCode)
        End Get
    End Property

    Public Sub New()
    End Sub

End Class

<Serializable()> _
Public Class LicenseKeys
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, LicenseKey)

    Protected Overrides Function GetKeyForItem(ByVal item As LicenseKey) As String
        ' The default comparer matches keys as exact, case-sensitive strings, so two LicenseKey
        ' objects with the same Key text cannot both be added.
        Return item.Key
    End Function
End Class
