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
        HttpContext.Current = New HttpContext(New HttpRequest("default.aspx", "http://localhost/default.aspx", ""), New HttpResponse(New StringWriter()))
    End Sub

    ''' <summary>Puts a session for the [User] row into App.Sessions under the e-mail; returns the ticket.</summary>
    Public Function SignIn(ByVal email As String, ByVal NCUserID As Integer) As String
        Start()
        If Not App.Sessions.Contains(email) Then
            Dim user As New ValraRen
            user.Load(NCUserID)
            Dim session As New SessionObjects With {.email = email, .objUser = user}
            App.Sessions.Add(session, email)
        End If
        Return email
    End Function
End Module
