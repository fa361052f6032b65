Imports System.IO
Imports System.Web.Security

''' <summary>
''' Alert rules raised on a saved customer, their e-mails, and reading, clearing and deleting alerts.
''' </summary>
<Collection("Database")>
Public Class AlertTests
    ''' <summary>
    ''' Sent mail is expected to appear as files in this folder; the mail tests empty it first so
    ''' that Single() finds exactly the one message they send.
    ''' </summary>
    Private Const MailDir As String = "/tmp/pritenex-mail"

    ''' <summary>
    ''' Host.Start sets up the hosted-site data once, and gives each test a fresh HttpContext before
    ''' any library call.
    ''' </summary>
    Public Sub New()
        Host.Start()
    End Sub

    ''' <summary>Rules for customers: one trigger for each operator, data type and kind of criteria.</summary>
    Private Shared Function Rules(ByVal recipient As String) As Xml.XmlDocument
        ' One Customer object, trantype 120, with one IsActive condition and six triggers; only
        ' CreditOver and AtLeastOwn carry recipients and a message, so only those two lead to
        ' mail.
        Dim doc As New Xml.XmlDocument
        ' The recipient is joined into both UserId elements as it is. CreditOver's Action sets
        ' CreditLimit to 500 when its alert is cleared. AtLeastOwn has no criteria attribute; its
        ' value comes from the Lookup, which reads the customer's own CreditLimit keyed by
        ' reffield ID.
        doc.LoadXml(
            "<Alerts><Object trantype='120' name='Customer'>" &
            "<Conditions><Condition field='IsActive' datatype='5' operator='1' criteria='True' collection='False' customfield='' /></Conditions><Triggers>" &
            "<Trigger name='CreditOver' field='CreditLimit' datatype='9' operator='2' criteria='1000' collection='False' customfield=''>" &
            "<Page value='customer.aspx' querystring='id=' fields='ID' /><Recipients><UserId>" & recipient & "</UserId></Recipients>" &
            "<Message text='Credit limit over 1000' /><Actions><Action field='CreditLimit' datatype='9' value='500' /></Actions></Trigger>" &
            "<Trigger name='NameIs' field='Name' datatype='1' operator='1' criteria='Alerted' collection='False' customfield='' />" &
            "<Trigger name='RegionNot' field='CustomField' datatype='1' operator='6' criteria='North' collection='False' customfield='CustomerRegion' />" &
            "<Trigger name='Older' field='DateCreated' datatype='10' operator='3' criteria='2100-01-01' collection='False' customfield='' />" &
            "<Trigger name='NotAbove' field='CreditLimit' datatype='9' operator='5' criteria='10' collection='False' customfield='' />" &
            "<Trigger name='AtLeastOwn' field='CreditLimit' datatype='9' operator='4' collection='False' customfield=''>" &
            "<Lookup sql='SELECT CreditLimit FROM Customer WHERE NCCustomerID = ' reffield='ID' refdatatype='3' />" &
            "<Recipients><UserId>" & recipient & "</UserId></Recipients><Message text='Limit at its own value' /></Trigger>" &
            "</Triggers></Object></Alerts>")
        Return doc
    End Function

    <Fact>
    Public Sub Alerts_AreRaisedMailedReadClearedAndDeleted()
        ' The user is created only when missing, so a second run against the same database does
        ' not fail on a duplicate.
        If Membership.GetUser("watcher@example.com") Is Nothing Then Membership.CreateUser("watcher@example.com", "secret", "watcher@example.com")
        ' The provider key is what Rules puts under UserId, and it is passed again when clearing.
        Dim watcher As String = Membership.GetUser("watcher@example.com").ProviderUserKey.ToString()
        ' SignIn returns the e-mail itself as the ticket, with a session for user 1.
        Dim ticket As String = Host.SignIn("admin@example.com", 1)
        ' Name 'Alerted', CreditLimit 2500 and region 'South' are the values the triggers'
        ' criteria are matched against.
        Dim custID As Integer = CInt(Scalar("INSERT INTO Customer (Name, FullName, CreditLimit, CustomerRegion) VALUES ('Alerted', 'Alerted', 2500, 'South'); SELECT @@IDENTITY"))
        Scalar("INSERT INTO tblAddresses (AddSourceID, AddSeqNo, AddDefault) VALUES (" & custID & ", 1, 1)")
        Dim cust As New Customer(ticket, App.CompanyPrefs, App.CustomFields)
        cust.Load(custID)
        ' From here on, ProcessAlert works from this rule set.
        AlertManager.Load(Rules(watcher))

        ' The returned info is expected to be AtLeastOwn's, the last trigger listed.
        Dim ai As AlertInfo = AlertManager.ProcessAlert("watcher@example.com", cust)
        Assert.Equal("AtLeastOwn", ai.TriggerName)
        ' Five of the six triggers write a tblAlerts row for this customer; the next line expects
        ' NotAbove to be the one that does not.
        Assert.Equal(5, CInt(Scalar("SELECT COUNT(*) FROM tblAlerts WHERE TranType = 120 AND UniqueID = " & custID)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblAlerts WHERE TriggerName = 'NotAbove'")))
        Assert.True(App.UserHasAlerts("watcher@example.com"))

        If Directory.Exists(MailDir) Then Directory.Delete(MailDir, True)
        Directory.CreateDirectory(MailDir)
        ' The URL given here is the link to the customer that goes with the alert.
        Assert.True(AlertManager.SendAlertEmails(ai, "http://localhost/customer.aspx?id=" & custID))
        Dim mail As String = File.ReadAllText(Directory.GetFiles(MailDir).Single())
        Assert.Contains("watcher@example.com", mail)
        ' The body names the alert by its id, so this message belongs to the alert that
        ' ProcessAlert returned.
        Assert.Contains("Alert: " & ai.AlertID, mail)
        Assert.Contains("Limit at its own value", mail)

        ' The join finds the watcher's recipient row for CreditOver, the trigger whose Action
        ' clearing will run.
        Dim recID As Integer = CInt(Scalar("SELECT r.AlertRecipientID FROM tblAlertRecipients r JOIN tblAlerts a ON a.AlertID = r.AlertID WHERE a.TriggerName = 'CreditOver' AND a.UniqueID = " & custID))
        ' LoadAlert takes a recipient id, not an alert id.
        Dim loaded As AlertInfo = AlertManager.LoadAlert(recID)
        ' DisplayInfo holds the customer's name, and QueryStringFields holds the value of the
        ' Page's fields='ID', here the customer id as text.
        Assert.Equal("Alerted", loaded.DisplayInfo)
        Assert.Equal(CStr(custID), loaded.QueryStringFields)
        AlertManager.MarkAsRead(loaded)
        ' The read flag is kept per recipient, on tblAlertRecipients.
        Assert.Equal(True, Scalar("SELECT IsRead FROM tblAlertRecipients WHERE AlertRecipientID = " & recID))
        ' Clearing runs the trigger's action on the customer and saves it.
        Assert.True(AlertManager.MarkAsCleared(recID, watcher, ticket, App.CompanyPrefs, App.CustomFields).IsCleared)
        ' 2500 became 500, the value of CreditOver's Action.
        Assert.Equal(500D, CDec(Scalar("SELECT CreditLimit FROM Customer WHERE NCCustomerID = " & custID)))
        ' The cleared flag is kept on the alert row itself, not per recipient.
        Assert.Equal(True, Scalar("SELECT IsCleared FROM tblAlerts WHERE AlertID = " & loaded.AlertID))

        ' The Page value and its querystring are joined with '?': 'customer.aspx' and 'id=' give
        ' 'customer.aspx?id='.
        Assert.Equal("customer.aspx?id=", AlertManager.GetPage(NCDataTypes.NC_TranType.NC_TranType_Customer, "CreditOver", "Page"))
        Assert.Equal("Customer", AlertManager.GetObjname(NCDataTypes.NC_TranType.NC_TranType_Customer))
        Assert.Equal("Credit limit over 1000", AlertManager.GetMessage(NCDataTypes.NC_TranType.NC_TranType_Customer, "CreditOver"))
        AlertManager.DeleteAlert(loaded.AlertID)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblAlerts WHERE AlertID = " & loaded.AlertID)))
    End Sub

    <Fact>
    Public Sub SendMail_WritesTheMessageWithItsAttachment()
        If Directory.Exists(MailDir) Then Directory.Delete(MailDir, True)
        Directory.CreateDirectory(MailDir)
        Dim attachment As String = Path.Combine(Path.GetTempPath(), "invoice-17.txt")
        File.WriteAllText(attachment, "Invoice 17")
        ' Two addresses separated by ';', an empty fourth argument, and an attachment path.
        Assert.True(EmailHelper.sendMail("a@example.com;b@example.com", "Invoice 17", "Please find it attached.", "", attachment))
        Dim mail As String = File.ReadAllText(Directory.GetFiles(MailDir).Single())
        ' The second address must reach the written message too.
        Assert.Contains("b@example.com", mail)
        Assert.Contains("Subject: Invoice 17", mail)
        ' The attachment's file name shows in the written message.
        Assert.Contains("invoice-17.txt", mail)
    End Sub
End Class
