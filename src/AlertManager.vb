' Matches business objects against alert rules held in a shared XmlDocument, then records,
' notifies, reads and clears the resulting alerts through stored-procedure calls. Load must run
' first, because every rule lookup reads the shared document. ProcessAlert resolves a user id from
' an email address, then ProcessObjAlert walks each Object node's Conditions and Triggers.
' EvalObjCondition does the matching: it reads object properties by name through CallByName and
' compares them with literal or looked-up criteria. Matching triggers are saved as alert rows with
' recipient rows, and later calls load one recipient row, mail it, mark it read, or clear it and
' write the trigger's Actions back to the object.
Imports System.Xml
Imports System.Configuration
Public Class AlertManager
    ''' <summary>
    ''' Shared rule document for all callers; it stays Nothing until Load runs, and while it is
    ''' Nothing ProcessObjAlert matches nothing.
    ''' </summary>
    Private Shared _xml As XmlDocument

#Region "Public Methods"
    ''' <summary>
    ''' Replaces the rule document for every later call, since the field is shared.
    ''' </summary>
    Public Shared Sub Load(ByVal xml As XmlDocument)
        _xml = xml
    End Sub
    ''' <summary>
    ''' When GetUserID finds no user row, ProcessObjAlert is never called and the function returns
    ''' its default value, Nothing.
    ''' </summary>
    Public Shared Function ProcessAlert(ByVal Useremail As String, ByVal Obj As Object) As AlertInfo
        Dim UserID As String = GetUserID(Useremail)

        If UserID IsNot Nothing Then
            ProcessAlert = ProcessObjAlert(Obj, UserID)
        End If
    End Function
    ''' <summary>
    ''' Reuses one AlertInfo for every trigger that fires, so when several triggers match, the
    ''' returned object holds the last one's values. The document's alert and recipient rows are
    ''' written along the way, not by the caller.
    ''' </summary>
    Private Shared Function ProcessObjAlert(ByVal obj As Object, ByVal UserID As String) As AlertInfo
        Dim found As Boolean = False
        Dim ai As New AlertInfo
        Dim sql As New SQLHelper
        Dim nObjects, nObj As Integer
        Dim objNode As XmlNode
        Dim tranType As NCDataTypes.NC_TranType
        Dim nConditions, nCondition As Integer
        Dim condNode As XmlNode
        Dim nTriggers, nTrigger As Integer
        Dim triggerNode As XmlNode
        Dim nTrigConditions, nTrigCondition As Integer
        Dim trigCondNode As XmlNode
        Dim nRecipient As Integer

        Try
        If _xml IsNot Nothing Then
            nObjects = _xml.SelectSingleNode("Alerts").SelectNodes("Object").Count
            For nObj = 0 To nObjects - 1
                found = False
                ' The node list is selected again on each pass; only its count was taken above.
                objNode = _xml.SelectSingleNode("Alerts").SelectNodes("Object").Item(nObj)
                ' Orders supply their own transaction type through late binding; every other
                ' object is matched against the Object node whose trantype is the customer type.
                If TypeOf obj Is SalesOrder OrElse TypeOf obj Is PurchaseOrder Then
                    tranType = CInt(obj.TranType)
                Else
                    tranType = NCDataTypes.NC_TranType.NC_TranType_Customer
                End If

                ' Each Object node needs a numeric trantype attribute, or CInt throws.
                If CInt(objNode.Attributes.GetNamedItem("trantype").InnerXml) = tranType Then
                    ' Object conditions are OR'ed: the loop stops at the first true one. For
                    ' example, with conditions A false and B true, found becomes True at B and any
                    ' later condition is skipped. With no Conditions element at all, the object
                    ' always matches.
                    If objNode.SelectSingleNode("Conditions") IsNot Nothing Then
                        nConditions = objNode.SelectSingleNode("Conditions").SelectNodes("Condition").Count
                        For nCondition = 0 To nConditions - 1
                            condNode = objNode.SelectSingleNode("Conditions").SelectNodes("Condition").Item(nCondition)
                            found = EvalObjCondition(obj, condNode)
                            If found Then
                                Exit For
                            End If
                        Next
                    Else
                        found = True
                    End If

                    If found Then
                        ' Once an object matches, its node must contain a Triggers element.
                        nTriggers = objNode.SelectSingleNode("Triggers").SelectNodes("Trigger").Count
                        For nTrigger = 0 To nTriggers - 1
                            triggerNode = objNode.SelectSingleNode("Triggers").SelectNodes("Trigger").Item(nTrigger)
                            ' A trigger's own Conditions are OR'ed the same way, and a trigger
                            ' without Conditions passes this stage.
                            If triggerNode.SelectSingleNode("Conditions") IsNot Nothing Then
                                nTrigConditions = triggerNode.SelectSingleNode("Conditions").SelectNodes("Condition").Count
                                For nTrigCondition = 0 To nTrigConditions - 1
                                    trigCondNode = triggerNode.SelectSingleNode("Conditions").SelectNodes("Condition").Item(nTrigCondition)
                                    found = EvalObjCondition(obj, trigCondNode)
                                    If found Then
                                        Exit For
                                    End If
                                Next
                            Else
                                found = True
                            End If

                            If found Then
                                ' The Trigger node is itself evaluated as a condition, so it needs
                                ' the same field, datatype, operator, collection and customfield
                                ' attributes as a Condition, plus criteria or a Lookup.
                                If EvalObjCondition(obj, triggerNode) Then
                                    With ai
                                        .CreatedBy = UserID
                                        .TranType = tranType
                                        .TriggerName = triggerNode.Attributes.GetNamedItem("name").InnerXml
                                        If TypeOf obj Is SalesOrder OrElse TypeOf obj Is PurchaseOrder Then
                                            ' The alert is keyed to the order's document number,
                                            ' or to the id of any other object.
                                            .UniqueID = CLng(obj.DocNo)
                                        Else
                                            .UniqueID = CLng(obj.id)
                                        End If
                                        ' The next sequence number is asked for by type, unique id
                                        ' and trigger name. Repeated firings of one trigger on one
                                        ' object can then be told apart, and the later AlertID
                                        ' lookup uses the same key.
                                        .SeqNo = CLng(sql.ExecScalar("exec sp_GetNextAlertSeqNo " & CInt(.TranType) & "," & .UniqueID & "," & FixField(.TriggerName.ToString, NCDataTypes.NCFieldType.ncString)))
                                        If triggerNode.SelectSingleNode("Page") IsNot Nothing Then
                                            If triggerNode.SelectSingleNode("Page").Attributes.GetNamedItem("fields") IsNot Nothing Then
                                                ' The Page fields attribute is a property path,
                                                ' dotted or plain, read from the object and stored
                                                ' as QueryStringFields.
                                                .QueryStringFields = CStr(GetNodeValue(obj, triggerNode.SelectSingleNode("Page").Attributes.GetNamedItem("fields").InnerXml, ""))
                                            End If
                                        End If
                                        ' An AlertID of 0 goes to sp_SaveAlert. The real id is
                                        ' then read back by the four-part key, so SeqNo must be
                                        ' set before saving.
                                        ai.AlertID = 0
                                        SaveAlert(ai)
                                        .AlertID = CLng(sql.ExecScalar("exec sp_GetAlertID " & CInt(.TranType) & "," & .UniqueID & "," & .SeqNo & "," & FixField(.TriggerName.ToString, NCDataTypes.NCFieldType.ncString)))
                                        If triggerNode.SelectSingleNode("Recipients") IsNot Nothing Then
                                            ' One recipient row is written for each UserId
                                            ' element. Each row needs the AlertID read back just
                                            ' above.
                                            For nRecipient = 0 To triggerNode.SelectSingleNode("Recipients").SelectNodes("UserId").Count - 1
                                                AddRecipient(ai, triggerNode.SelectSingleNode("Recipients").SelectNodes("UserId").Item(nRecipient).InnerXml)
                                            Next
                                        End If
                                    End With
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If

        Finally
            ' This closes the connection used for the two scalar calls even when a step throws.
            ' SaveAlert and AddRecipient open and close their own.
            sql.CloseConnection()
        End Try
        ' Reached only without an exception, whether or not any trigger fired.
        ai.IsProcessed = True
        Return ai
    End Function
    ''' <summary>
    ''' Returns True only when the SMTPserver setting is non-empty and the trigger has a Message
    ''' element; otherwise the result stays False and nothing is sent. The body is the message text,
    ''' then linkpath, then a fixed footer, each on its own line.
    ''' </summary>
    Public Shared Function SendAlertEmails(ByVal ai As AlertInfo, ByVal linkpath As String) As Boolean
        ' Starts as Nothing so the Finally block can tell whether the helper was ever created.
        Dim sql As SQLHelper = Nothing
        Dim config As AppSettingsReader
        Dim smtpServer As String
        Dim triggerNode As XmlNode
        Dim body As String
        Dim dt As DataTable
        Dim subject As String
        Dim dr As DataRow
        Try
            sql = New SQLHelper
            triggerNode = _xml.SelectSingleNode("/Alerts/Object[@trantype='" & CInt(ai.TranType) & "']/Triggers/Trigger[@name ='" & ai.TriggerName & "']")
            config = New AppSettingsReader
            ' AppSettingsReader.GetValue throws when the key is absent, so the SMTPserver setting
            ' must exist even if it is empty.
            smtpServer = CStr(config.GetValue("SMTPserver", GetType(String)))
            If smtpServer.Length <> 0 Then
                If triggerNode.SelectSingleNode("Message") IsNot Nothing Then
                    body = triggerNode.SelectSingleNode("Message").Attributes.GetNamedItem("text").InnerXml & vbCrLf & linkpath & vbCrLf & "Alert notification system"
                    subject = "Alert: " & ai.AlertID
                    ' The subject and body are the same for every recipient; only the address
                    ' changes.
                    dt = sql.GetDataSet("exec sp_GetAlertRecipients " & ai.AlertID).Tables(0)
                    For Each dr In dt.Rows
                        ' The first column of each recipient row is used as the mail address.
                        EmailHelper.sendMail(dr(0).ToString, subject, body, "", "", False)
                    Next
                    SendAlertEmails = True
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If sql IsNot Nothing Then
                sql.CloseConnection()
            End If
        End Try
    End Function
    ''' <summary>
    ''' AlertRecID is a recipient row id, as LoadAlert expects. An alert that is already cleared
    ''' comes back unchanged except for IsProcessed. Otherwise the clearing user and time are set,
    ''' each Action of the first matching trigger is applied to the object, and the alert row is
    ''' saved.
    ''' </summary>
    Public Shared Function MarkAsCleared(ByVal AlertRecID As Integer, ByVal UserID As String, ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields) As AlertInfo
        Dim ai As AlertInfo = LoadAlert(AlertRecID)

        If ai.IsCleared = False Then
            ai.ClearedBy = UserID
            ai.IsCleared = True
            ai.DateCleared = Date.Now

            Dim objNodes As XmlNodeList = _xml.SelectNodes("/Alerts/Object[@trantype='" & ai.TranType & "']/Triggers/Trigger[@name ='" & ai.TriggerName & "']")
            If objNodes.Count > 0 Then
                Dim objNode, actionNode As XmlNode
                Dim nFields As Integer
                Dim FieldName As String
                Dim DataType As NCDataTypes.NCFieldType
                Dim Value, ObjMain As Object
                objNode = objNodes.Item(0)
                If objNode.SelectSingleNode("Actions") IsNot Nothing Then
                    ' Holds the last index, not the count; with zero Action elements it is -1 and
                    ' the inclusive loop runs no times.
                    nFields = objNode.SelectSingleNode("Actions").SelectNodes("Action").Count - 1
                    For nField = 0 To nFields
                        actionNode = objNode.SelectSingleNode("Actions").SelectNodes("Action").Item(nField)
                        FieldName = actionNode.Attributes.GetNamedItem("field").InnerXml
                        DataType = CInt(actionNode.Attributes.GetNamedItem("datatype").InnerXml)
                        ' The attribute text is converted to the action's declared type before
                        ' assignment, for example "1" with a yes/no type becomes True.
                        Value = ConvertValue(actionNode.Attributes.GetNamedItem("value").InnerXml, DataType)

                        ' Sales orders and quotes load as SalesOrder by type and id; any other
                        ' type loads as Customer by id. A fresh object is loaded and saved for
                        ' each action.
                        If ai.TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder OrElse ai.TranType = NCDataTypes.NC_TranType.NC_TranType_Quote Then
                            ObjMain = New SalesOrder(Ticket, CoPrefs, CustFlds)
                            ObjMain.load(ai.TranType, ai.UniqueID)
                        Else
                            ObjMain = New Customer(Ticket, CoPrefs, CustFlds)
                            ObjMain.load(ai.UniqueID)
                        End If
                        ' FieldName may be one dotted level deep, such as a child object's
                        ' property.
                        LetNodeValue(ObjMain, FieldName, Value)
                        ObjMain.Save()

                    Next
                End If

            End If

            ' Saves with the loaded AlertID rather than 0, carrying the cleared flag, date and
            ' user.
            SaveAlert(ai)
        End If
        ai.IsProcessed = True
        Return ai
    End Function

    ''' <summary>
    ''' Takes a recipient row id. When no row comes back, the AlertInfo keeps its defaults except
    ''' nothing is filled in, and no exception is raised.
    ''' </summary>
    Public Shared Function LoadAlert(ByVal alertRecipientID As Long) As AlertInfo
        Dim ai As New AlertInfo
        Dim sql As New SQLHelper
        Try
            With ai
                Dim dt = sql.GetDataSet("exec sp_LoadAlert " & alertRecipientID).Tables(0)
                If dt.Rows.Count > 0 Then
                    Dim dr As DataRow = dt.Rows(0)
                    .AlertRecipientID = alertRecipientID
                    .AlertID = dr("AlertID")
                    .Recipient = dr("UserId").ToString
                    .IsRead = dr("IsRead")
                    ' Nullable dates fall back to Date.MinValue through Nlz, and nullable text to
                    ' an empty string.
                    .DateRead = Nlz(dr("DateRead"), Date.MinValue)
                    .TranType = CInt(dr("TranType"))
                    .UniqueID = dr("UniqueID")
                    .SeqNo = dr("SeqNo")
                    .TriggerName = dr("TriggerName")
                    .CreatedBy = dr("CreatedBy").ToString


                    .CreateDate = CDate(dr("CreateDate"))
                    .QueryStringFields = Nlz(dr("QueryStringFields"), "")
                    .IsCleared = dr("IsCleared")
                    .DateCleared = Nlz(dr("DateCleared"), Date.MinValue)
                    ' ClearedBy is left at its default when the column is null.
                    If IsDBNull(dr("ClearedBy")) = False Then
                        .ClearedBy = dr("ClearedBy").ToString
                    End If
                    .DisplayInfo = Nlz(dr("DisplayInfo"), "")
                End If
            End With
            Return ai
        Catch ex As Exception
            Throw ex
        Finally
            sql.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Returns the named child's value and querystring attributes joined by "?", for example
    ''' "page.aspx" and "id=" give "page.aspx?id=". The result is empty when the trigger or the
    ''' child node is missing.
    ''' </summary>
    Public Shared Function GetPage(ByVal objType As NCDataTypes.NC_TranType, ByVal TriggerName As String, ByVal nodeName As String) As String
        Dim objNodes As XmlNodeList = _xml.SelectNodes("/Alerts/Object[@trantype='" & objType & "']/Triggers/Trigger[@name ='" & TriggerName & "']")
        Dim Str As String = ""
        If objNodes.Count > 0 Then
            Dim objNode As XmlNode
            objNode = objNodes.Item(0)

            If objNode.SelectSingleNode(nodeName) IsNot Nothing Then
                Str = objNode.SelectSingleNode(nodeName).Attributes.GetNamedItem("value").InnerXml & "?" & objNode.SelectSingleNode(nodeName).Attributes.GetNamedItem("querystring").InnerXml
            End If
        End If

        Return Str

    End Function

    ''' <summary>
    ''' Returns the name attribute of the first Object node with the given type, or an empty string
    ''' if there is none.
    ''' </summary>
    Public Shared Function GetObjname(ByVal objType As NCDataTypes.NC_TranType) As String
        Dim objNodes As XmlNodeList = _xml.SelectNodes("/Alerts/Object[@trantype='" & objType & "']")
        Dim Str As String = ""
        If objNodes.Count > 0 Then
            Dim objNode As XmlNode
            objNode = objNodes.Item(0)
            Str = objNode.Attributes.GetNamedItem("name").InnerXml
        End If

        Return Str
    End Function
    ''' <summary>
    ''' Returns the trigger's Message text, or an empty string when the trigger or the Message
    ''' element is missing.
    ''' </summary>
    Public Shared Function GetMessage(ByVal objType As NCDataTypes.NC_TranType, ByVal TriggerName As String) As String
        Dim objNodes As XmlNodeList = _xml.SelectNodes("/Alerts/Object[@trantype='" & objType & "']/Triggers/Trigger[@name ='" & TriggerName & "']")
        Dim Str As String = ""
        If objNodes.Count > 0 Then
            Dim objNode As XmlNode
            objNode = objNodes.Item(0)

            If objNode.SelectSingleNode("Message") IsNot Nothing Then
                Str = objNode.SelectSingleNode("Message").Attributes.GetNamedItem("text").InnerXml
            End If
        End If

        Return Str
    End Function
    ''' <summary>
    ''' Sets the read flag and time on the caller's object, then saves the recipient row. No UserID
    ''' is passed, so the existing Recipient is kept.
    ''' </summary>
    Public Shared Function MarkAsRead(ByVal ai As AlertInfo) As Boolean
        Dim sql As New SQLHelper
        Try
            With ai
                .IsRead = True
                .DateRead = Date.Now
                sql.ExecNonQuery(AlertRecipientSQL(ai))
            End With
            Return True
        Catch Ex As Exception
            Throw Ex
        Finally
            sql.CloseConnection()
        End Try

    End Function

#End Region
#Region "Private methods"
    Private Shared Sub ProcessCustomerAlert(ByVal Cust As Customer, ByVal UserID As String)

    End Sub
    ''' <summary>
    ''' Finds the user id whose UserName equals the email. It returns Nothing when ExecScalar yields
    ''' no row, because userid is never assigned in that case.
    ''' </summary>
    Public Shared Function GetUserID(ByVal useremail As String) As String
        Dim userid As String

        Dim mcsql As New SQLHelper

        Dim sql As String = " SELECT aspnet_Users.UserId " & _
                   " FROM aspnet_Users  " + _
                   " WHERE     aspnet_Users.UserName =" & FixField(useremail.ToString, NCDataTypes.NCFieldType.ncString)

        Try
            Dim result As Object = mcsql.ExecScalar(sql)
            If result IsNot Nothing Then
                userid = result.ToString
            End If
        Finally
            mcsql.CloseConnection()
        End Try
        Return userid
    End Function
    ''' <summary>
    ''' Splits the path at its first dot. For "Billing.City", InStr gives 8, objname becomes
    ''' "Billing" and newfield becomes "City". The child is fetched with a Get call, then its
    ''' property is set.
    ''' </summary>
    Private Shared Sub LetNodeValue(ByVal Obj As Object, ByVal field As String, ByVal value As Object)
        Dim args() As Object = Nothing
        ' CallByName with CallType.Set takes the new value as the only element of the argument
        ' array.
        ReDim args(0)
        args(0) = value

        Dim pos As Integer = InStr(field, ".")
        Dim objname As String = "", newfield As String = "", subObj As Object = Nothing
        If pos > 0 Then
            objname = field.Substring(0, pos - 1)
            newfield = field.Substring(pos)
        End If

        If pos > 0 Then
            subObj = CallByName(Obj, objname, CallType.Get)
            LetObjValue(subObj, newfield, args)
        Else
            LetObjValue(Obj, field, args)
        End If
    End Sub
    ''' <summary>
    ''' Uses the same single-dot split as LetNodeValue, then forwards customfield to GetObjValue.
    ''' </summary>
    Private Shared Function GetNodeValue(ByVal Obj As Object, ByVal field As String, ByVal customfield As String) As Object

        Dim pos As Integer = InStr(field, ".")
        Dim objname As String = "", newfield As String = "", subObj As Object = Nothing
        Dim val As Object = Nothing
        If pos > 0 Then
            objname = field.Substring(0, pos - 1)
            newfield = field.Substring(pos)
        End If

        If pos > 0 Then
            subObj = CallByName(Obj, objname, CallType.Get)
            val = GetObjValue(subObj, newfield, customfield)
        Else
            val = GetObjValue(Obj, field, customfield)
        End If

        Return val

    End Function
    ''' <summary>
    ''' Criteria come from the criteria attribute when it is non-empty. Otherwise they come from the
    ''' Lookup child's SQL run with a reference field of the object. With collection true, the
    ''' result is True when any line item matches; otherwise the object itself is compared.
    ''' </summary>
    Private Shared Function EvalObjCondition(ByVal obj As Object, ByVal node As XmlNode) As Boolean
        Dim field As String, value As Object = Nothing
        field = node.Attributes.GetNamedItem("field").InnerXml
        Dim DataType As NCDataTypes.NCFieldType
        Dim criteriaDataType As NCDataTypes.NCFieldType
        ' The attribute text converts implicitly to the enum's numeric value, so datatype and
        ' operator must be numeric strings.
        DataType = node.Attributes.GetNamedItem("datatype").InnerXml
        Dim Op As NCDataTypes.NCFilterOp = node.Attributes.GetNamedItem("operator").InnerXml
        Dim reffield As Object = Nothing
        Dim sql As String = Nothing
        ' Only used for the lookup key; integer unless the Lookup supplies refdatatype.
        criteriaDataType = NCDataTypes.NCFieldType.ncInt
        Dim criteria As Object = Nothing

        If node.Attributes.GetNamedItem("criteria") IsNot Nothing AndAlso node.Attributes.GetNamedItem("criteria").InnerXml.Length > 0 Then
            criteria = node.Attributes.GetNamedItem("criteria").InnerXml
        Else
            sql = node.SelectSingleNode("Lookup").Attributes.GetNamedItem("sql").InnerXml
            reffield = node.SelectSingleNode("Lookup").Attributes.GetNamedItem("reffield").InnerXml
            criteriaDataType = CInt(node.SelectSingleNode("Lookup").Attributes.GetNamedItem("refdatatype").InnerXml)
        End If


        ' The collection and customfield attributes must exist on every evaluated node, even when
        ' unused.
        Dim iteration As Boolean = node.Attributes.GetNamedItem("collection").InnerXml
        Dim customField As String = node.Attributes.GetNamedItem("customfield").InnerXml
        If iteration Then
            Dim lnItem As OrderLineItem
            For Each lnItem In obj.LineItems
                value = GetNodeValue(lnItem, field, customField)
                If criteria Is Nothing Then
                    ' The lookup runs against the first line item only; once criteria is set,
                    ' later items are compared with that same value.
                    criteria = GetLookupCriteria(sql, GetNodeValue(lnItem, CStr(reffield), ""), criteriaDataType)
                    ' A failed or empty lookup ends the loop, leaving the result False.
                    If criteria Is Nothing Then
                        Exit For
                    End If
                End If

                If EvalCondition(value, DataType, Op, criteria) Then
                    EvalObjCondition = True
                    Exit For
                End If
            Next
        Else
            If criteria Is Nothing Then
                criteria = GetLookupCriteria(sql, GetNodeValue(obj, CStr(reffield), ""), criteriaDataType)
                If criteria Is Nothing Then
                    ' Exits with the default False when the lookup yields nothing.
                    Exit Function
                End If
            End If
            value = GetNodeValue(obj, field, customField)
            EvalObjCondition = EvalCondition(value, DataType, Op, criteria)
        End If

    End Function
    ''' <summary>
    ''' The reference value is formatted by type and appended to the SQL text. Any exception is
    ''' swallowed and returns Nothing, which callers treat as no match.
    ''' </summary>
    Private Shared Function GetLookupCriteria(ByVal sql As String, ByVal reffield As Object, ByVal refdatatype As NCDataTypes.NCFieldType) As Object
        Dim sqlLook As New SQLHelper
        Try
            Return sqlLook.ExecScalar(sql & FixField(reffield.ToString, refdatatype))
        Catch ex As Exception
            Return Nothing
        Finally
            sqlLook.CloseConnection()
        End Try
    End Function
    ''' <summary>
    ''' All numeric types become Double. Any type not listed returns Nothing, for example "5" as an
    ''' int gives 5.0.
    ''' </summary>
    Private Shared Function ConvertValue(ByVal value As Object, ByVal datatype As NCDataTypes.NCFieldType) As Object
        Dim nval As Object = Nothing
        Select Case datatype
            Case NCDataTypes.NCFieldType.ncAmount, NCDataTypes.NCFieldType.ncQuantity, NCDataTypes.NCFieldType.ncInt, NCDataTypes.NCFieldType.ncCost, NCDataTypes.NCFieldType.ncPrice
                nval = CDbl(value)
            Case NCDataTypes.NCFieldType.ncYesNo
                nval = CBool(value)
            Case NCDataTypes.NCFieldType.ncDatetime
                nval = CDate(value)
            Case NCDataTypes.NCFieldType.ncString
                nval = CStr(value)
        End Select

        Return nval
    End Function
    ''' <summary>
    ''' Both sides are converted to the same type before comparing, so the comparison is numeric
    ''' rather than textual. For example, with an amount type, value "12" and criteria "9" become
    ''' 12.0 &gt; 9.0, which is True, whereas as strings "12" &lt; "9". An operator not listed gives
    ''' False.
    ''' </summary>
    Private Shared Function EvalCondition(ByVal value As Object, ByVal datatype As NCDataTypes.NCFieldType, ByVal op As NCDataTypes.NCFilterOp, ByVal criteria As Object) As Boolean
        Dim result As Boolean = False
        value = ConvertValue(value, datatype)
        criteria = ConvertValue(criteria, datatype)

        Select Case op
            Case NCDataTypes.NCFilterOp.ncEqualTo
                result = (value = criteria)
            Case NCDataTypes.NCFilterOp.NCGreaterThan
                result = (value > criteria)
            Case NCDataTypes.NCFilterOp.ncGreaterThanOrEqualTo
                result = (value >= criteria)
            Case NCDataTypes.NCFilterOp.ncLessThan
                result = (value < criteria)
            Case NCDataTypes.NCFilterOp.ncLessThanOrEqualTo
                result = (value <= criteria)
            Case NCDataTypes.NCFilterOp.ncNotEqualTo
                result = (value <> criteria)
        End Select

        Return result
    End Function
    Private Shared Sub LetObjValue(ByVal Obj As Object, ByVal field As String, ByVal args() As Object)
        CallByName(Obj, field, CallType.Set, args)
    End Sub
    ''' <summary>
    ''' A non-empty customfield is passed as the getter's single argument, for a parameterized
    ''' property; otherwise the property is read with no arguments.
    ''' </summary>
    Private Shared Function GetObjValue(ByVal Obj As Object, ByVal field As String, ByVal customfield As String) As Object
        Dim args() As Object = Nothing
        If customfield.Length > 0 Then
            ReDim args(0)
            args(0) = customfield
        End If

        GetObjValue = CallByName(Obj, field, CallType.Get, args)
    End Function
#End Region

#Region "Database functions"
    Friend Shared Sub SaveAlert(ByVal AI As AlertInfo)
        Dim sql As New SQLHelper
        Try

            sql.ExecNonQuery(AlertSQL(AI))
        Catch ex As Exception
            Throw ex
        Finally
            sql.CloseConnection()
        End Try

    End Sub
    ''' <summary>
    ''' Writes one recipient row with AI's AlertRecipientID and AlertID. It also overwrites
    ''' AI.Recipient with UserID as a side effect.
    ''' </summary>
    Friend Shared Sub AddRecipient(ByVal AI As AlertInfo, ByVal UserID As String)
        Dim sql As New SQLHelper
        Try

            sql.ExecNonQuery(AlertRecipientSQL(AI, UserID))
        Catch ex As Exception
            Throw ex
        Finally
            sql.CloseConnection()
        End Try

    End Sub

    ''' <summary>
    ''' The argument order must match sp_SaveAlert's parameter list. AlertID 0 is what
    ''' ProcessObjAlert passes for a new alert.
    ''' </summary>
    Private Shared Function AlertSQL(ByVal AI As AlertInfo) As String
        Dim strsql As String = ""
        With AI

            strsql = "exec sp_SaveAlert " & .AlertID & "," & _
                CInt(.TranType) & "," & _
                .UniqueID & "," & _
                .SeqNo & "," & _
                FixField(.TriggerName.ToString, NCDataTypes.NCFieldType.ncString) & "," & _
                FixField(.CreatedBy.ToString, NCDataTypes.NCFieldType.ncString) & "," & _
                FixField(.CreateDate, NCDataTypes.NCFieldType.ncDatetime) & "," & _
                FixField(.QueryStringFields.ToString, NCDataTypes.NCFieldType.ncString) & "," & _
                Math.Abs(CInt(.IsCleared)) & "," & _
                FixField(.DateCleared, NCDataTypes.NCFieldType.ncDatetime) & "," & _
                FixField(.ClearedBy.ToString, NCDataTypes.NCFieldType.ncString)
        End With
        Return strsql

    End Function
    ''' <summary>
    ''' An empty UserID keeps the Recipient already on AI; a non-empty one replaces it before the
    ''' SQL is built.
    ''' </summary>
    Private Shared Function AlertRecipientSQL(ByVal AI As AlertInfo, Optional ByVal UserID As String = "") As String
        Dim strsql As String = ""

        If UserID.Length > 0 Then
            AI.Recipient = UserID
        End If
        With AI

            strsql = "exec sp_SaveAlertRecipient " & .AlertRecipientID & "," & _
                .AlertID & "," & _
                FixField(.Recipient.ToString, NCDataTypes.NCFieldType.ncString) & "," & _
                Math.Abs(CInt(.IsRead)) & _
                "," & FixField(.DateRead, NCDataTypes.NCFieldType.ncDatetime)

        End With
        Return strsql

    End Function
    ''' <summary>
    ''' Deletes only from tblAlerts by AlertID and returns True on success; database errors are
    ''' rethrown after the connection closes.
    ''' </summary>
    Public Shared Function DeleteAlert(ByVal AlertID As Long) As Boolean
        Dim sql As New SQLHelper
        Try

            sql.ExecNonQuery("delete from tblAlerts where AlertID=" & AlertID)
            Return True
        Catch ex As Exception
            Throw ex


        Finally
            sql.CloseConnection()
        End Try

    End Function
#End Region
End Class
