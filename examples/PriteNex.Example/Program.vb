' The library has no start of its own: a web site calls it. This program does the web host's part
' (the AppDomain data of a hosted site, web.config beside it and a current request), signs in, and runs
' jobs that need no session: the customer list, a customer created, saved and loaded back, and the
' company preferences.
Imports System.IO
Imports System.Web

Module Program
    ' A request for the site's default page; virtual paths map under this program's folder.
    Private Class SiteRequest
        Inherits Hosting.SimpleWorkerRequest
        Public Sub New()
            MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, "default.aspx", "", New StringWriter())
        End Sub
        Public Overrides Function MapPath(ByVal virtualPath As String) As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, virtualPath.TrimStart("/"c))
        End Function
    End Class

    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: mono PriteNex.Example.exe <e-mail> <customer name>")
            Return 2
        End If
        For Each entry In {".appPath", AppDomain.CurrentDomain.BaseDirectory, ".appVPath", "/", ".appDomain", "*", ".appId", "Example",
                           ".hostingVirtualPath", "/", ".hostingInstallDir", Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory(),
                           ".:!MonoAspNetHostedApp!:.", "yes"}.Select(Function(v, i) New With {v, i}).GroupBy(Function(x) x.i \ 2)
            AppDomain.CurrentDomain.SetData(entry.First().v, entry.Last().v)
        Next
        HttpContext.Current = New HttpContext(New SiteRequest())

        Dim ticket As String = App.GetTicket(args(0))
        Console.WriteLine(If(ticket = "", "Sign-in of " & args(0) & " refused: the licence check found no key.", "Signed in as " & ticket))

        ' The list comes back as Nothing when there are no customers yet.
        Dim customers As DataTable = ComboListManager.GetCustomers()
        Console.WriteLine("Customers: " & If(customers Is Nothing, "(none)", String.Join(", ", customers.Rows.Cast(Of DataRow).Select(Function(r) r("FullName")))))

        Dim cust As New Customer()
        cust.Name = args(1)
        cust.CreditLimit = 2500
        cust.BillingAddress.Addr1 = "1 Example Street"
        cust.BillingAddress.City = "Springfield"
        cust.Save()
        Dim again As New Customer()
        again.Load(cust.ID)
        Console.WriteLine("Customer saved as " & again.ID & ": " & again.Name & ", " & again.BillingAddress.Addr1 & ", " &
                          again.BillingAddress.City & ", credit limit " & again.CreditLimit & ", ship-tos " & again.ShippingAddresses.Count)

        Dim prefs As CompanyPreference = App.CompanyPrefs
        Console.WriteLine("Preferences: QtyDecimal " & prefs("QtyDecimal") & ", CostDecimal " & prefs("CostDecimal") & ", PriceDecimal " &
                          prefs("PriceDecimal") & ", QBVer " & prefs("QBVer") & "; quantity format " & prefs.DECIMAL_Qty & ", cost format " & prefs.DECIMAL_Cost)
        Return 0
    End Function
End Module
