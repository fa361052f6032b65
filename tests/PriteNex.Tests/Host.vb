Imports System.IO
Imports System.Web

''' <summary>
''' Does the web host's part before the library is called: the AppDomain data of a hosted site,
''' its web.config beside the assembly, and a current request. Also signs users in behind the
''' licence check, as App.GetTicket does once the check has passed; no key is made.
''' </summary>
Friend Module Host
    Private ReadOnly Lock As New Object
    Private mStarted As Boolean

    Public Sub Start()
        SyncLock Lock
            If Not mStarted Then
                Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
                With AppDomain.CurrentDomain
                    .SetData(".appPath", dir)
                    .SetData(".appVPath", "/")
                    .SetData(".appDomain", "*")
                    .SetData(".appId", "PriteNexTests")
                    .SetData(".hostingVirtualPath", "/")
                    .SetData(".hostingInstallDir", Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory())
                    ' Mono's own web hosts set this; its configuration system then reads web.config.
                    .SetData(".:!MonoAspNetHostedApp!:.", "yes")
                End With
                mStarted = True
            End If
        End SyncLock
        HttpContext.Current = New HttpContext(New SiteRequest())
    End Sub

    ''' <summary>Runs one statement through the library's SQLHelper; returns the first value.</summary>
    Public Function Scalar(ByVal sql As String) As Object
        Using db As New SQLHelper
            Return db.ExecScalar(sql)
        End Using
    End Function

    ''' <summary>Puts a session for the [User] row into App.Sessions under the e-mail; returns the ticket.</summary>
    Public Function SignIn(ByVal email As String, ByVal NCUserID As Integer) As String
        Start()
        If Not App.Sessions.Contains(email) Then
            Dim user As New User
            user.Load(NCUserID)
            Dim session As New SessionObjects With {.email = email, .objUser = user}
            App.Sessions.Add(session, email)
        End If
        Return email
    End Function

    ''' <summary>The ticket of the seeded Admin user.</summary>
    Public Function Admin() As String
        Return SignIn("admin@example.com", 1)
    End Function

    ''' <summary>A new customer with one default address, 'Main'; returns its id.</summary>
    Public Function CustomerWithAddress(ByVal name As String) As Integer
        Dim id As Integer = CInt(Scalar("INSERT INTO Customer (Name, FullName) VALUES ('" & name & "', '" & name & "'); SELECT @@IDENTITY"))
        Scalar("INSERT INTO tblAddresses (AddSourceID, AddSeqNo, AddDefault, AddTitle) VALUES (" & id & ", 1, 1, 'Main')")
        Return id
    End Function

    ''' <summary>A new vendor with its billing address, saved.</summary>
    Public Function NewVendor(ByVal name As String) As Vendor
        Dim v As New Vendor(Admin(), App.CompanyPrefs, App.CustomFields)
        v.AddNew()
        v.Name = name
        v.BillingAddresses(1).Addr1 = "4 Mill Lane"
        Assert.True(v.Save())
        Return v
    End Function

    ''' <summary>Adjusts the quantity of an item into its default bin at location 10.</summary>
    Public Sub StockIn(ByVal item As Integer, ByVal quantity As Double)
        Dim adj As New Adjustment(Admin(), App.CompanyPrefs, App.CustomFields)
        adj.AddNew()
        adj.Account = 5
        adj.LineItems.AddLine(item).FillBins(1).Quantity = quantity
        adj.Save()
    End Sub
End Module

''' <summary>A request for the site's default page; virtual paths map under the test assembly's folder, the site's root.</summary>
Friend Class SiteRequest
    Inherits Hosting.SimpleWorkerRequest

    Public Sub New()
        MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, "default.aspx", "", New StringWriter())
    End Sub

    Public Overrides Function MapPath(ByVal virtualPath As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, virtualPath.TrimStart("/"c))
    End Function
End Class
