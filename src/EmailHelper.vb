' Sends e-mail through System.Net.Mail, using SMTP settings read once from the application
' settings into shared fields. The shared constructor fills those fields before the first call to
' sendMail. sendMail builds an SmtpClient from them, adds each parsable recipient to a MailMessage
' and sends it. Problems with single addresses, or with sending, are logged through log4net rather
' than thrown.
Imports System.Configuration
Imports System.Reflection
Imports log4net

Public Class EmailHelper
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod.DeclaringType)
    Private Shared _SMTPserver As String = ""
    Private Shared _SMTPusername As String = ""
    Private Shared _SMTPpassword As String = ""
    Private Shared _From As String = ""
    Private Shared _DeliveryMethod As Integer = -1 '-1 means no got from the web.config
    Private Shared _EnableSsl As Boolean = False
    Private Shared _PickupDirectoryLocation As String = ""
    Private Shared _EmailPort As Integer = 25
    ''' <summary>
    ''' Each GetValue throws when its key is absent, and a failing shared constructor makes every
    ''' later use of the class throw TypeInitializationException. So all eight keys must exist, and
    ''' the port, delivery-method and SSL values must parse.
    ''' </summary>
    Shared Sub New()
        Dim _Settings As New System.Configuration.AppSettingsReader()
        _SMTPserver = _Settings.GetValue("SMTPserver", GetType(System.String)).ToString()
        _SMTPusername = _Settings.GetValue("SMTPusername", GetType(System.String)).ToString()
        _SMTPpassword = _Settings.GetValue("SMTPpassword", GetType(System.String)).ToString()
        _From = _Settings.GetValue("fromEmail", GetType(System.String)).ToString()
        _DeliveryMethod = Integer.Parse(_Settings.GetValue("SMTPDeliveryMethod", GetType(System.Int32)).ToString())
        _EnableSsl = Boolean.Parse(_Settings.GetValue("SMTPEnableSsl", GetType(System.Boolean)).ToString())
        _PickupDirectoryLocation = _Settings.GetValue("SMTPPickupDirectoryLocation", GetType(System.String)).ToString()
        _EmailPort = Integer.Parse(_Settings.GetValue("SMTPPort", GetType(System.Int32)).ToString())
    End Sub
    Public Shared Function sendMail(ByVal mailTo As String, ByVal mailSubject As String, ByVal mailBody As String, Optional ByVal mailFrom As String = "", Optional ByVal FileAttachment As String = "", Optional ByVal htmlFormat As Boolean = False) As Boolean
        Log.DebugFormat("About to send an email to {0} from {1} with subject {2} and attachment {3}", mailTo, mailFrom, mailSubject, FileAttachment)
        ' An empty or whitespace server means nothing is attempted and False is returned; this is
        ' the only path that returns False.
        If String.IsNullOrWhiteSpace(_SMTPserver) Then
            Log.WarnFormat("The e-mail could not be sent, because there is no smtp server specified.")
            Return False
        End If
        Using client As New System.Net.Mail.SmtpClient(_SMTPserver, _EmailPort)
            ' The password is used only when a username is configured.
            If Not String.IsNullOrWhiteSpace(_SMTPusername) Then
                client.UseDefaultCredentials = False
                client.Credentials = New System.Net.NetworkCredential(_SMTPusername, _SMTPpassword)
            Else
                client.UseDefaultCredentials = True
            End If
            ' -1 keeps the SmtpClient default delivery method; any other number is converted to
            ' SmtpDeliveryMethod.
            If _DeliveryMethod <> -1 Then
                client.DeliveryMethod = _DeliveryMethod
            End If
            client.EnableSsl = _EnableSsl
            If Not String.IsNullOrWhiteSpace(_PickupDirectoryLocation) Then
                client.PickupDirectoryLocation = _PickupDirectoryLocation
            End If

            Using msg As New System.Net.Mail.MailMessage()
                msg.IsBodyHtml = htmlFormat
                msg.From = New System.Net.Mail.MailAddress(If(String.IsNullOrWhiteSpace(mailFrom), _From, mailFrom))
                For Each s As String In mailTo.Split(",;:".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                    Try
                        msg.To.Add(New System.Net.Mail.MailAddress(s))

                    Catch ex As FormatException
                        Log.Error(ex)
                    Catch ex As ArgumentException
                        Log.Error(ex)
                    End Try
                Next

                msg.Subject = mailSubject
                msg.Body = mailBody
                If Not String.IsNullOrWhiteSpace(FileAttachment) Then
                    Dim attachment As New System.Net.Mail.Attachment(FileAttachment)
                    msg.Attachments.Add(attachment)
                End If

                ' If no address parsed, To is empty and Send throws; that and any other send error
                ' are logged here together with the client settings and the message.
                Try
                    client.Send(msg)
                Catch ex As Exception
                    Log.Error(ex)
                    Log.ErrorFormat("The settings used for the smtp client are: smtp address-[{0}] port-[{1}] to-[{2}] from-[{3}] subject-[{4}] body-[{5}]", client.Host, client.Port, msg.To, msg.From, msg.Subject, msg.Body)
                End Try
            End Using
        End Using
        ' True means a send was attempted, not that it succeeded.
        Return True
    End Function
End Class
