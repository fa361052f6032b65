Imports System
Imports System.Math
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Collection
Imports System.Text.ASCIIEncoding ''******* add to global.asa for UI process
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports DataDynamics.ActiveReports
Imports System.IO
Imports System.Xml
Imports System.Web
Imports log4net
Imports DataDynamics.ActiveReports.Export.Pdf
Imports DataDynamics.ActiveReports.Export.Html
Imports DataDynamics.ActiveReports.Export.Text

''' <summary>
''' Loads one report definition from refReports by its title and keeps its field list and the number
''' formats taken from the company preferences. It turns them into a SQL query and into
''' ActiveReports section scripts. The usual order is New, then GetReport (which fills Fields and
''' calls SetPrefs), then BuildQueryString or SetReportScripts. GetReportPath runs that whole
''' sequence and exports the result to a file under the site's docs folder. Several routines report
''' failure by returning text that starts with "Error" rather than by throwing.
''' </summary>
Public Class aoReport
    ''' <summary>
    ''' Prefix for the titles of the message boxes the script builders show when they fail, so each
    ''' box names the routine that failed.
    ''' </summary>
    Const MODNAME As String = "aoReport."
    Const QT As String = """"
    'Collection object used to save the prefrences from comany preferences.
    Private colPrefs As New Collection
    'Collection object used for caching string numbers set i.e One,Two............
    Private colNumbStrings As Collection
    ''' <summary>
    ''' Shared logger; GetReportPath writes any exception here before rethrowing it.
    ''' </summary>
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' Starts as an empty aoReportFields from the constructor. GetReport replaces it only when the
    ''' field list loads without error, so a failed load leaves the previous list in place.
    ''' </summary>
    Public Fields As aoReportFields
    ''' <summary>
    ''' Key into App.Sessions used to fetch the User for each subreport that BuildNonLabelScripts
    ''' loads. It has to be set before SetReportScripts runs on a layout whose labels carry
    ''' subreport tags.
    ''' </summary>
    Friend TicketField As String
    ''' <summary>
    ''' Loaded from ReportLblRepeat by GetReport.
    ''' </summary>
    Public StartRepeating As Boolean
    ''' <summary>
    ''' The user given to the constructor; BuildQueryString reads its LocationID and NCUserID, and
    ''' its SalesRepID becomes SalesRepFilter.
    ''' </summary>
    Private objUser As User
    ''' <summary>
    ''' Company preferences used by SetPrefs, ProcessNumber and the company address block;
    ''' subreports created in BuildNonLabelScripts receive this same object.
    ''' </summary>
    Private mobjPrefs As CompanyPreference
    Public ColumnDirection As Int16
    ''' <summary>
    ''' Path of the RPX layout, opened with XmlReader.Create in GetReportPath; it is empty when the
    ''' ReportTextReportRPX column is null.
    ''' </summary>
    Private mRPXFile As String
    ''' <summary>
    ''' Filled from ReportPrinter, or empty when that column is null, and exposed only through the
    ''' ReportPrinter property.
    ''' </summary>
    Private m_Printer As String 'Added 3/1/12 AME-35 allow user to choose printer by report
    Private smTitle As String
    Private imActive As Short
    Private smSource As String
    Private imDisplayOrder As Short
    ''' <summary>
    ''' Holds ReportGroupName as loaded. BuildSubReportScript splits it on "|" and treats the first
    ''' part as a section name of the parent layout and each later part as a control name in that
    ''' section.
    ''' </summary>
    Private vmGroupName As Object
    Private smlabelName As String
    Private vmLabelName As Object
    Private smGroup As String
    Private imIsDefault As Short
    Private smOriginal As String
    Private smType As String
    Private bmIsOriginal As Boolean
    Private vmXML As String
    Private vmAuthor As Object
    Private vmDescription As Object
    ''' <summary>
    ''' These hold number format strings built by SetPrefs from the company preferences. They stay
    ''' Nothing until GetReport has loaded a report and SetPrefs has run with preferences present.
    ''' </summary>
    Private smQtyDecimal As String
    Private smCostDecimal As String
    Private smPriceDecimal As String
    Private smPercent As String
    Private smTotal As String
    ''' <summary>
    ''' A non-empty value makes CanRepeat true and makes BuildNonLabelScripts append the date range
    ''' to the ReportTitle caption. It is also the recordset column read by the FetchData label
    ''' script.
    ''' </summary>
    Public DateFilterField As String
    Private bmIncludeCompanyName As Boolean
    Private bmNewPageForItems As Boolean
    Private bmIncludeEmail As Boolean
    Private bmIncludeFax As Boolean
    Private bmIncludePhone As Boolean
    Private smFont As String
    Private bmFontBold As Boolean
    Private bmFontItalic As Boolean
    Private imFontSize As Short
    ''' <summary>
    ''' Set once in the constructor from the user's SalesRepID. Any non-zero value limits
    ''' BuildQueryString to that rep when the report has a SalesRepID field.
    ''' </summary>
    Public readonly SalesRepFilter As Int32
    Public readonly LocationFilter As String
    ''' <summary>
    ''' When True, BuildQueryString adds TOP 20 to the SELECT, so design previews fetch at most 20
    ''' rows.
    ''' </summary>
    Public bmDesignMode As Boolean
    ''' <summary>
    ''' Set by SetPrefs from UseDecimalFormatting. When True, BuildNonLabelScripts sets OutputFormat
    ''' on each field control whose report field names a format preference.
    ''' </summary>
    Public UseFormating As Boolean

#Region "Public Functions"
    ''' <summary>
    ''' Returns an empty string on success or a message on failure. It does not throw, because On
    ''' Error sends every runtime error to L2, where Err is turned into text. Callers must check the
    ''' result before relying on Fields and the preference values.
    ''' </summary>
    Public Function GetReport(ByVal ReportTitle As String) As String
        On Error GoTo L2

        Dim fld As aoReportFields
        Dim ohelper As SQLHelper
        Dim SQL As String
        Dim oData As DataTable
        Dim LastError As String = ""
        ohelper = New SQLHelper()
        'get report and fields
        SQL = "SELECT * FROM refReports WHERE ReportText=" & FixString(ReportTitle, 0)
        oData = ohelper.GetDataSet(SQL).Tables(0)
        ' The jump to L2 happens with Err.Number still 0, so this message is kept instead of being
        ' replaced by error text.
        If oData.Rows.Count = 0 Then
            LastError = "No report called " & ReportTitle & " exists."
            GoTo L2
        End If
        With oData.Rows(0)
            smTitle = CType(.Item("ReportText"), String)
            imActive = CType(.Item("ReportActive"), Short)
            smSource = CType(.Item("ReportSource"), String)
            'Added 3/1/12 AME-35 allow user to choose printer by report. This is not implemented yet.
            m_Printer = Nlz(.Item("ReportPrinter"), "")
            imDisplayOrder = CType(.Item("ReportDisplayOrder"), Short)
            ' Both branches store ReportGroupName in vmGroupName. Label reports, recognised by
            ' "Label" anywhere in ReportType, also keep it as text in smlabelName. InStr is
            ' case-sensitive here under the default binary comparison.
            If InStr(1, CType(.Item("ReportType"), String), "Label") > 0 Then
                smlabelName = CType(.Item("ReportGroupName"), String)
                vmGroupName = .Item("ReportGroupName")
            Else
                vmGroupName = .Item("ReportGroupName")
            End If
            ' A null RPX column becomes an empty path, which RPXFile then returns.
            mRPXFile = Nlz(.Item("ReportTextReportRPX"), "")
            smGroup = CType(.Item("ReportGroup"), String)
            imIsDefault = CType(.Item("ReportIsDefault"), Short)
            smOriginal = CType(.Item("ReportOriginal"), String)
            smType = CType(.Item("ReportType"), String)
            ' Compares the two columns as stored at load time; the IsOriginal property instead
            ' compares Text and Original each time it is read.
            bmIsOriginal = .Item("ReportText") = .Item("ReportOriginal")
            vmXML = CType(.Item("ReportXML"), String)
            ' This point is reached only when a row was found, so LastError is still empty and the
            ' rest of the row is read.
            If LastError = "" Then 'did we pick up a non error
                vmAuthor = .Item("ReportAuthor")
                vmDescription = .Item("ReportDescription")
                DateFilterField = Nlz(.Item("DateFilterField"), "")
                StartRepeating = CBool(Nlz(CBool(.Item("ReportLblRepeat")), 0))
                RptTranType = .Item("ReportTranType")
                bmReportSp = Nlz(.Item("ReportSP"), "")
                bmReportSpField = Nlz(.Item("ReportSPFilterField"), "")
                ' A null ReportSPFieldOP falls back to ncEqualTo, which CheckSPFilter and GetDays
                ' then treat as a plain equality filter.
                bmReportSpOp = Nlz(.Item("ReportSPFieldOP"), NCDataTypes.NCFilterOp.ncEqualTo)
                fld = New aoReportFields
                ' GetFields returns an empty string on success, and only then are Fields swapped
                ' and the formats rebuilt. A field-load failure therefore leaves the formats from
                ' any earlier load.
                LastError = fld.GetFields(CStr(.Item("ReportText")))
                If LastError = "" Then
                    Fields = fld
                    SetPrefs()
                End If
            End If
        End With
L2:
        ' Any runtime error, including one raised inside GetFields, replaces the message with its
        ' number and text.
        If Err.Number <> 0 Then
            LastError = "Error " & Err.Number & ": " & ErrorToString()
        End If
        ' This runs on success, on the missing-report path and after errors, so the connection
        ' opened at the top is released in each case.
        ohelper.CloseConnection()

        GetReport = LastError

    End Function
    ''' <summary>
    ''' The only place SalesRepFilter can be assigned, since it is ReadOnly. Fields starts empty, so
    ''' DiplayNullField and the query builders see no fields until GetReport succeeds.
    ''' </summary>
    Public Sub New(ByVal user As User, ByVal CoPrefs As CompanyPreference)
        objUser = user
        mobjPrefs = CoPrefs
        Fields = New aoReportFields
        SalesRepFilter = User.SalesRepID
    End Sub
    Public ReadOnly Property objPrefs() As CompanyPreference
        Get
            Return mobjPrefs
        End Get
    End Property
    Public ReadOnly Property Text()
        Get
            Text = smTitle
        End Get
    End Property
    Public ReadOnly Property Active()
        Get
            Active = imActive
        End Get
    End Property
    Public ReadOnly Property Source() As String
        Get
            Source = smSource
        End Get
    End Property
    Public ReadOnly Property DisplayOrder()
        Get
            DisplayOrder = imDisplayOrder
        End Get
    End Property
    Public ReadOnly Property GroupName()
        Get
            GroupName = vmGroupName
        End Get
    End Property
    Public ReadOnly Property Group()
        Get
            Group = smGroup
        End Get
    End Property
    ''' <summary>
    ''' Setting this changes only the in-memory value; nothing in this class writes it back to
    ''' refReports.
    ''' </summary>
    Public Property IsDefault()
        Get
            IsDefault = imIsDefault
        End Get
        Set(ByVal Value)
            imIsDefault = Value
        End Set
    End Property
    Public ReadOnly Property Original()
        Get
            Original = smOriginal
        End Get
    End Property
    Public ReadOnly Property RptType()
        Get
            RptType = smType
        End Get
    End Property
    ''' <summary>
    ''' Evaluated on every read from the current Text and Original values, rather than from the
    ''' value captured during GetReport.
    ''' </summary>
    Public ReadOnly Property IsOriginal()
        Get
            IsOriginal = Text = Original
        End Get
    End Property
    Public ReadOnly Property RptXML()
        Get
            RptXML = vmXML
        End Get
    End Property
    ''' <summary>
    ''' Encodes vmXML as ASCII, so any character outside ASCII becomes a question mark, and a
    ''' Nothing vmXML makes GetBytes throw ArgumentNullException. The unmanaged buffer gets four
    ''' bytes per character, because Marshal.SizeOf of an Integer is 4; a 10-character XML gets 40
    ''' bytes. After LibWrap.RefArrayOfBytes runs on the buffer, the first ByteArrayLength bytes are
    ''' copied into a new managed array and the buffer is freed. A length of zero returns Nothing.
    ''' </summary>
    Public ReadOnly Property ByteArray() As Byte()
        Get
            Dim ASCII As New System.Text.ASCIIEncoding()
            Dim ByteArrayLength As Integer
            Dim HandlePointer As IntPtr
            Dim iRet As Integer
            Dim xmlBytes() As Byte = ASCII.GetBytes(vmXML)
            ByteArrayLength = xmlBytes.Length
            HandlePointer = Marshal.AllocCoTaskMem(Marshal.SizeOf(ByteArrayLength) * xmlBytes.Length)
            Marshal.Copy(xmlBytes, 0, HandlePointer, xmlBytes.Length)
            iRet = LibWrap.RefArrayOfBytes(HandlePointer, ByteArrayLength)
            If ByteArrayLength > 0 Then
                Dim RetArray(ByteArrayLength - 1) As Byte
                Marshal.Copy(HandlePointer, RetArray, 0, ByteArrayLength)
                Marshal.FreeCoTaskMem(HandlePointer)
                ByteArray = RetArray
            Else
                ByteArray = Nothing
            End If
        End Get
    End Property
    Public Property Author() As Object
        Get
            Author = vmAuthor
        End Get
        Set(ByVal Value As Object)
            vmAuthor = Value
        End Set
    End Property
    Public Property Description() As Object
        Get
            Description = vmDescription
        End Get
        Set(ByVal Value As Object)
            vmDescription = Value
        End Set
    End Property
    ''' <summary>
    ''' Write-only; the same flag can also be set through the public bmDesignMode field.
    ''' </summary>
    Public WriteOnly Property DesignMode As Boolean
        Set(value As Boolean)
            bmDesignMode = value
        End Set
    End Property

    ''' <summary>
    ''' These getters return the strings built by SetPrefs, for example "#,##0.00" when the quantity
    ''' decimal preference is 2.
    ''' </summary>
    Public ReadOnly Property QtyDecimal() As Object
        Get
            QtyDecimal = smQtyDecimal
        End Get
    End Property
    Public ReadOnly Property CostDecimal() As Object
        Get
            CostDecimal = smCostDecimal
        End Get
    End Property
    Public ReadOnly Property PriceDecimal() As Object
        Get
            PriceDecimal = smPriceDecimal
        End Get
    End Property
    Public ReadOnly Property Total() As Object
        Get
            Total = smTotal
        End Get
    End Property
    ''' <summary>
    ''' These flags come from the company preferences in SetPrefs, except NewPageForItems, which
    ''' SetPrefs always sets to False.
    ''' </summary>
    Public ReadOnly Property IncludeCompanyName() As Object
        Get
            IncludeCompanyName = bmIncludeCompanyName
        End Get
    End Property
    Public ReadOnly Property NewPageForItems() As Object
        Get
            NewPageForItems = bmNewPageForItems
        End Get
    End Property
    Public ReadOnly Property IncludeEmail() As Object
        Get
            IncludeEmail = bmIncludeEmail
        End Get
    End Property
    Public ReadOnly Property IncludeFax() As Object
        Get
            IncludeFax = bmIncludeFax
        End Get
    End Property
    Public ReadOnly Property IncludePhone() As Object
        Get
            IncludePhone = bmIncludePhone
        End Get
    End Property
    ''' <summary>
    ''' SetPrefs fixes the font settings at Arial, 8 point, not bold and not italic, instead of
    ''' reading them from preferences.
    ''' </summary>
    Public ReadOnly Property Font() As Object
        Get
            Font = smFont
        End Get
    End Property
    Public ReadOnly Property FontBold() As Object
        Get
            FontBold = bmFontBold
        End Get
    End Property
    Public ReadOnly Property FontItalic() As Object
        Get
            FontItalic = bmFontItalic
        End Get
    End Property
    Public ReadOnly Property FontSize() As Object
        Get
            FontSize = imFontSize
        End Get
    End Property
    '---------------------------------------------------------------------------------
    ' Proc : Pref
    ' DateTime : 4/12/2005 09:27
    ' Purpose : Return a pref value by key
    '---------------------------------------------------------------------------------
    '
    Default Public ReadOnly Property GetPref(ByVal vKey) As Object
        Get
            On Error GoTo L0

            GetPref = colPrefs(Trim$(vKey))
            If Left$(GetPref, 5) = "Error" Then
                GoTo L0
            End If

            Exit Property
L0:
            ' GetPref is still empty only when the lookup itself failed, so a value found by a
            ' successful lookup is never overwritten here.
            If GetPref = "" Then
                GetPref = "Error " & Err.Number & ": " & ErrorToString()
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the FieldName of the first field flagged DisplayNull, or an empty string when none
    ''' is flagged. BuildNonLabelScripts uses a non-empty result to hide Detail rows where that
    ''' column is Null.
    ''' </summary>
    Public ReadOnly Property DiplayNullField() As String
        Get
            Dim objFld As aoReportField
            Dim strFld As String = ""
            For Each objFld In Fields
                If objFld.DisplayNull Then
                    strFld = objFld.FieldName
                    Exit For
                End If
            Next
            Return strFld
        End Get
    End Property
    ''' <summary>
    ''' True exactly when a date filter field was loaded.
    ''' </summary>
    Public ReadOnly Property CanRepeat() As Boolean
        Get
            CanRepeat = Not DateFilterField = ""
        End Get
    End Property
    Public ReadOnly Property RPXFile() As String
        Get
            Return mRPXFile
        End Get
    End Property
    Public ReadOnly Property ReportPrinter() As String
        Get
            Return m_Printer
        End Get
    End Property

#End Region
#Region " Private Functions"
    ''' <summary>
    ''' Rebuilds the format strings and flags from the company preferences and stores them in
    ''' colPrefs under the keys GetPref uses. Each decimal format is "#,##0." followed by one zero
    ''' per configured decimal place. A QtyDecimal of 3 gives "#,##0.000"; a value of 0 leaves a
    ''' trailing point, which is then dropped to give "#,##0". Returns an empty string on success or
    ''' error text, for example when a preference is negative and New String rejects the count.
    ''' </summary>
    Private Function SetPrefs() As String

        On Error GoTo L1
        ' Without a CompanyPreference, the format fields keep their earlier values (Nothing on a
        ' first load) and are still added to colPrefs below.
        If Not mobjPrefs Is Nothing Then
            With mobjPrefs
                smPercent = "0.00%"
                smTotal = "#,##0.00"
                smQtyDecimal = "#,##0." & New String("0", CType(mobjPrefs.GetValue("QtyDecimal", 2), Integer))
                smCostDecimal = "#,##0." & New String("0", CType(mobjPrefs.GetValue("CostDecimal", 2), Integer))
                smPriceDecimal = "#,##0." & New String("0", CType(mobjPrefs.GetValue("PriceDecimal", 2), Integer))
                If smQtyDecimal = "#,##0." Then smQtyDecimal = "#,##0"
                If smCostDecimal = "#,##0." Then smCostDecimal = "#,##0"
                If smPriceDecimal = "#,##0." Then smPriceDecimal = "#,##0"

                ' The currency format follows the price decimal count, so a PriceDecimal of 2
                ' gives "$#,##0.00".
                strCurrency = "$#,##0." & New String("0", CType(mobjPrefs.GetValue("PriceDecimal", 2), Integer))
                strLongDate = "dddd mmmm dd, yyyy"

                ' Each flag has its own default when the preference is absent: IncludeCompanyName
                ' defaults to True, and the contact flags default to 0, which converts to False.
                bmIncludeCompanyName = CType(.GetValue("IncludeCompanyName", True), Boolean)
                bmNewPageForItems = False
                UseFormating = CBool(.GetValue("UseDecimalFormatting", False))
                bmIncludeEmail = CType(.GetValue("IncludeEmail", 0), Boolean)
                bmIncludeFax = CType(.GetValue("IncludeFax", 0), Boolean)
                bmIncludePhone = CType(.GetValue("IncludePhone", 0), Boolean)
                smFont = "Arial"
                bmFontBold = False
                bmFontItalic = False
                imFontSize = 8
            End With
        End If

        ' The collection is replaced rather than added to, because Collection.Add raises an error
        ' on a duplicate key and SetPrefs runs again on every successful GetReport.
        If Not colPrefs Is Nothing Then
            colPrefs = Nothing
            colPrefs = New Collection
        End If

        ' These keys are the names callers pass to GetPref. A field's FieldFormat must match one
        ' of them for BuildNonLabelScripts to apply an output format.
        With colPrefs
            .Add(smQtyDecimal, "QtyDecimal")
            .Add(smCostDecimal, "CostDecimal")
            .Add(smPriceDecimal, "PriceDecimal")
            .Add(smTotal, "Total")
            .Add(smPercent, "Percent")
            .Add(bmIncludeCompanyName, "IncludeCompanyName")
            .Add(bmNewPageForItems, "NewPageForItems")
            .Add(bmIncludeEmail, "IncludeEmail")
            .Add(bmIncludeFax, "IncludeFax")
            .Add(bmIncludePhone, "IncludePhone")
            .Add(smFont, "Font")
            .Add(bmFontBold, "FontBold")
            .Add(bmFontItalic, "FontItalic")
            .Add(imFontSize, "FontSize")
            .Add(strLongDate, "Long Date")
            .Add(strCurrency, "Currency")
        End With

        Exit Function
L1:
        If SetPrefs = "" Then
            SetPrefs = "Error " & Err.Number & ": " & ErrorToString()
        End If
    End Function
    ''' <summary>
    ''' Builds a string one character per byte with Chr, stopping one element before the upper
    ''' bound, so the final byte is left out. A three-byte array yields two characters. An empty
    ''' array, whose upper bound is -1, yields an empty string. Any error comes back as "Error n:
    ''' ..." text.
    ''' </summary>
    Private Function BukldStringFromByteArray(ByRef byteThis() As Byte) As String

        On Error GoTo L0
        Dim lLen As Integer
        Dim lLoop As Integer
        Dim str1 As String = ""
        Dim s1 As String = ""

        lLen = UBound(byteThis) - 1

        For lLoop = 0 To lLen
            str1 = str1 & Chr(byteThis(lLoop))
        Next
        BukldStringFromByteArray = str1
        Exit Function
L0:
        BukldStringFromByteArray = "Error " & Err.Number & ": " & ErrorToString()
    End Function
    ''' <summary>
    ''' Produces the SELECT text for the loaded report. The field list comes from Fields, the WHERE
    ''' clause from the field filters plus the location and sales-rep limits, and ORDER BY from the
    ''' sort settings. When the report is backed by a stored procedure, the procedure is executed
    ''' here, before the text is returned, and the query reads from a table named after the
    ''' procedure and the user.
    ''' </summary>
    Public Function BuildQueryString(ByVal bSelectAll As Boolean) As String
        Dim locColl As String = String.Empty

        Dim ohelper As New SQLHelper()

        ' Whatever the caller passes, the column list always comes from Fields.BuildClause.
        bSelectAll = False ' here to disable so that all fields are selcted.

        'check to see if we have a report sp. The SP and the SP Field must be the first filter.
        If Not CheckSPFilter() Then
            RaiseError(532, "BuildQueryString", "You must set a filter for " & bmReportSpField)
        End If
        ' A positive LocationID is resolved to the location's name with a parameterized lookup,
        ' and that name is handed to BuildFilterString; otherwise an empty string is passed.
        If objUser.LocationID > 0 Then
            Dim query As String = String.Format("select top 1 loclocation from tbllocations where {0} = @{0}", "LocID")
            locColl = CType(ohelper.ExecScalar(query, New Dictionary(Of String, Object) From {{"LocID", objUser.LocationID}}), String)
        End If

        Dim Select_fields As String
        Dim where As String
        Dim order_by As String
        With Fields

            If bSelectAll Then
                Select_fields = " * "
            Else
                Select_fields = .BuildClause("Select")
            End If
            where = .BuildFilterString(0, bmReportSpField, locColl)
            If Left$(where, 5) = "Error" Then
                BuildQueryString = where
            Else

                ' For example, with SalesRepFilter 7 and a filter of "Qty > 0", this becomes "Qty
                ' > 0 AND SalesRepID = 7 ". With no filter it is just " SalesRepID = 7 ".
                If SalesRepFilter <> 0 And Fields.Exists("SalesRepID") Then
                    If where = "" Then
                        where = " SalesRepID = " & SalesRepFilter & " "
                    Else
                        where = where & " AND SalesRepID = " & SalesRepFilter & " "
                    End If
                End If
            End If

            order_by = .BuildSortString()
            If Left$(order_by, 5) = "Error" Then
                BuildQueryString = order_by
            End If
        End With

        ' The keywords are added only around non-blank text, so a report with no filter or no sort
        ' gets no empty WHERE or ORDER BY.
        If Not String.IsNullOrWhiteSpace(where) Then
            where = " WHERE " & where & " "
        End If

        If Not String.IsNullOrWhiteSpace(order_by) Then
            order_by = " ORDER BY " & order_by
        End If

        If bmReportSp <> "" Then
            Dim fld As aoReportField
            fld = Fields.Item(bmReportSpField)

            ' Builds the filter for the procedure's own field through Fields.BuildFilterLine and
            ' formats it with FixField as the ncString type before it becomes the procedure's
            ' first argument.
            Dim sFilterLine As String = CStr(FixField(Fields.BuildFilterLine(bmReportSpField, CStr(fld.DataType), CStr(fld.Operator_Renamed), CStr(fld.Criteria1), CStr(fld.Criteria2), True, False, False), NCDataTypes.NCFieldType.ncString))
            Dim sExec As String = " exec " & bmReportSp & " "
            ' An empty operator sends SQL NULL as the first argument instead of a filter.
            sExec = sExec & If(fld.Operator_Renamed = "" OrElse IsDBNull(fld.Operator_Renamed), "NULL", sFilterLine) & ","
            ' For a procedure named spStock and NCUserID 12 this is spStock_12. The same name is
            ' both the second argument to the procedure and the table that the returned SELECT
            ' reads.
            Dim sUserID As Object = bmReportSp & "_" & objUser("NCUserID")
            Dim sSQL As String = sExec & FixValue(sUserID, "String", 0) & "," & GetDays()
            ohelper.ExecNonQuery(sSQL)
            ' Both branches share the TOP 20 rule for design mode; only the FROM source differs.
            BuildQueryString = "SELECT " & If(bmDesignMode, " TOP 20 ", " ") & Select_fields & " FROM " & bmReportSp & "_" & objUser("NCUserID") & " " & where & order_by
        Else
            BuildQueryString = "SELECT " & If(bmDesignMode, " TOP 20 ", " ") & Select_fields & " FROM " & Source & where & order_by
        End If

        ohelper.CloseConnection()

    End Function
#End Region
#Region "Functions to work with Dates and Number to words"
#Region " Functions to for Date"
    ''' <summary>
    ''' Name of the stored procedure from ReportSP; an empty value makes BuildQueryString read
    ''' directly from Source.
    ''' </summary>
    Dim bmReportSp As String
    'May be needed in the future, just comment for now so it does not come up when typing
    Dim bmReportSpField As String
    Dim bmReportSpType As NCDataTypes.NCFieldType
    ''' <summary>
    ''' Operator loaded from ReportSPFieldOP. This operator, not the field's own one, picks the
    ''' branch in CheckSPFilter and GetDays.
    ''' </summary>
    Dim bmReportSpOp As NCDataTypes.NCFilterOp
    '------------------------------------------------------------------
    Public RptTranType
    ''' <summary>
    ''' Set by SetPrefs and stored in colPrefs under the keys "Long Date" and "Currency".
    ''' </summary>
    Public strLongDate, strCurrency As String
    '---------------------------------------------------------------------------------
    Public Function FormatReportTitle(ByRef sTitle As String, ByRef sField As String, ByRef sOp As String,
                                        ByRef sC1 As String, ByRef sC2 As String) As String
        '---------------------------------------------------------------------------------
        ' Proc : FormatReportTitle
        ' DateTime : 5/11/2006 15:48
        ' Purpose : Adds the daterange to the title if there is one
        '---------------------------------------------------------------------------------
        Dim sRangeText As String
        ' Only the operator and the two criteria shape the text. Each criterion goes through CDate
        ' and is shown as MM/dd/yyyy, so a criterion that is not a date raises an error to the
        ' caller. "From" uses both criteria; any operator not listed leaves the title unchanged.
        Select Case sOp
            Case "="
                sRangeText = " on " & Format(CDate(sC1), "MM/dd/yyyy")
            Case "<="
                sRangeText = " on or before " & Format(CDate(sC1), "MM/dd/yyyy")
            Case "<"
                sRangeText = " before " & Format(CDate(sC1), "MM/dd/yyyy")
            Case ">"
                sRangeText = " after " & Format(CDate(sC1), "MM/dd/yyyy")
            Case ">="
                sRangeText = " on or after " & Format(CDate(sC1), "MM/dd/yyyy")
            Case "<>"
                sRangeText = " not on " & Format(CDate(sC1), "MM/dd/yyyy")
            Case "From"
                sRangeText = " from " & Format(CDate(sC1), "MM/dd/yyyy") & " to " & Format(CDate(sC2), "MM/dd/yyyy")
            Case Else
                sRangeText = ""
        End Select
        FormatReportTitle = sTitle & sRangeText
    End Function
    '-----------------------------------------------------------------------------------------------------
    Private Function CheckSPFilter() As Boolean
        '-----------------------------------------------------------------------------------------------------
        If bmReportSpField = "" Then
            CheckSPFilter = True
            Exit Function
        End If

        ' Normalises the stored-procedure field so the procedure receives a concrete range or
        ' date; an empty field name skips all of it. Every branch returns True.
        Select Case bmReportSpOp
            ' Month-to-date and yesterday-to ranges become a From range. A missing start defaults
            ' to the first day of the current month. A missing end copies the start when the old
            ' operator was "=", "<" or "<=", and is today otherwise. The end is settled before the
            ' operator is overwritten, because it depends on the old operator.
            Case NCDataTypes.NCFilterOp.ncMonthToDate, NCDataTypes.NCFilterOp.ncYesterdayTo
                If Fields(bmReportSpField).Criteria1 = "" Then
                    Fields(bmReportSpField).Criteria1 = CStr(DateSerial(Year(Today), Month(Today), 1))
                End If
                If Fields(bmReportSpField).Criteria2 = "" Then
                    If Fields(bmReportSpField).Operator_Renamed = "=" OrElse
                        Fields(bmReportSpField).Operator_Renamed = "<" OrElse
                        Fields(bmReportSpField).Operator_Renamed = "<=" Then
                        Fields(bmReportSpField).Criteria2 = Fields(bmReportSpField).Criteria1
                    Else
                        Fields(bmReportSpField).Criteria2 = CStr(Today)
                    End If
                End If
                Fields(bmReportSpField).Operator_Renamed = "From"
                CheckSPFilter = True

            ' A "today" filter keeps one date: a supplied end date forces the start to today, an
            ' empty start also becomes today, and the end is then cleared.
            Case NCDataTypes.NCFilterOp.ncToday
                If Fields(bmReportSpField).Criteria2 <> "" Then
                    Fields(bmReportSpField).Criteria1 = CStr(Today)
                End If
                If Fields(bmReportSpField).Criteria1 = "" Then
                    Fields(bmReportSpField).Criteria1 = CStr(Today)
                End If
                Fields(bmReportSpField).Criteria2 = ""
                Fields(bmReportSpField).Operator_Renamed = "="
                CheckSPFilter = True
            Case NCDataTypes.NCFilterOp.ncEqualTo
                Fields(bmReportSpField).Operator_Renamed = "="
                CheckSPFilter = True
            Case Else
                CheckSPFilter = True
        End Select
    End Function
    Private Function GetDays() As String
        ' Supplies the last procedure argument, chosen by the stored-procedure operator after
        ' CheckSPFilter has filled in the criteria.
        Select Case bmReportSpOp
            ' The range length in days, from OLE date values; a start on the 1st and an end on the
            ' 15th of a month give "14", and times of day would add a fraction.
            Case NCDataTypes.NCFilterOp.ncMonthToDate ' get the days to filter on.
                Return CStr(CDate(Fields(bmReportSpField).Criteria2).ToOADate() - CDate(Fields(bmReportSpField).Criteria1).ToOADate())
            Case NCDataTypes.NCFilterOp.ncYesterdayTo
                ' Yesterday-to passes the day before the start date. The final character of
                ' FixField's date text is dropped, and " 11:59:00 PM" plus a closing quote is
                ' added in its place, so the argument carries 11:59 PM on that day.
                Dim dt As String = FixField(DateTime.FromOADate(CDate(Fields(bmReportSpField).Criteria1).ToOADate() - 1), NCDataTypes.NCFieldType.ncDate)
                Return Left(dt, Len(dt) - 1) & " 11:59:00 PM'"
            ' Builds the same 11:59 PM text for the start date itself.
            Case NCDataTypes.NCFilterOp.ncToday
                Dim dtEquals As String = FixField(CDate(Fields(bmReportSpField).Criteria1), NCDataTypes.NCFieldType.ncDate)
                Return Left(dtEquals, Len(dtEquals) - 1) & " 11:59:00 PM'"
            ' Equality passes the start criterion through FixValue using the field's data type, or
            ' SQL NULL when it is empty; all other operators pass NULL.
            Case NCDataTypes.NCFilterOp.ncEqualTo
                If Fields(bmReportSpField).Criteria1 = "" Then
                    Return "NULL"
                Else
                    With Fields(bmReportSpField)
                        Return FixValue(.Criteria1, Fields(bmReportSpField).DataType, 0)
                    End With
                End If
            Case Else
                Return "NULL"
        End Select
    End Function
#End Region
#Region "Number to Words"
    ''' <summary>
    ''' Spells a number in words, upper-cased, as the whole part followed by the cent prefix, the
    ''' cents and the cent trailer. The whole part uses Fix, so fractions are cut rather than
    ''' rounded, while the cents come from the value formatted to two decimals. The words come from
    ''' refNumberStrings through Hundred, Thousand and Million.
    ''' </summary>
    Public Function ProcessNumber(ByRef dblNo As Double) As String
        'Convert a number to a string
        Dim strNumb As String
        Dim strCents As String
        Dim lNumber As Double
        Dim lLen As Integer
        Dim strTmpDollar As String
        Dim strTmpCent As String
        Dim strCentPrefix As String
        Dim strCentTrailer As String
        Dim strTemp As String
        Dim strTemp1 As String
        Dim strTemp2 As String
        Dim strTemp3 As String
        Dim aTemp(4) As String
        Dim bContinue As Boolean

        ' With CentAsString at 1, the default, the cents are spelled and "00" gives ZERO. Any
        ' other setting keeps the two digits, so 12.05 gives "05".
        If mobjPrefs.GetValue("CentAsString", 1) = 1 Then
            ' The two-digit text is compared with 0 numerically, so "00" matches.
            bContinue = Right(Format(dblNo, "0.00"), 2) = 0
            If bContinue Then
                strCents = "ZERO"
            Else
                ' Cents are padded to three digits so Hundred can read them like any other group;
                ' 56 becomes "056".
                strCents = Hundred(Format(CInt(Right(Format(dblNo, "0.00"), 2)), "000"))
            End If
        Else
            strCents = Right(Format(dblNo, "0.00"), 2)
        End If
        strCentPrefix = mobjPrefs.GetValue("CentPrefix", " AND ")
        strCentTrailer = mobjPrefs.GetValue("CentTrailer", " Cents")
        lNumber = Fix(dblNo)
        strNumb = CStr(lNumber)
        lLen = Len(strNumb)

        ' The whole part is split into three-digit groups by padding. 1234 has four digits, is
        ' formatted as "001234", and becomes Thousand("001"), a space and Hundred("234"). Seven or
        ' more digits are padded to nine and split into millions, thousands and hundreds.
        If lLen < 4 Then
            strTmpDollar = Hundred(Format(lNumber, "000"))
        ElseIf lLen < 7 Then
            strNumb = Format(lNumber, "000000")
            strTmpDollar = Thousand(Left$(strNumb, 3)) & " " & Hundred(Right$(strNumb, 3))
        Else
            strNumb = Format(lNumber, "000000000")
            aTemp(0) = Million(Left$(strNumb, 3))
            aTemp(1) = " "
            aTemp(2) = Thousand(Mid$(strNumb, 4, 3))
            aTemp(3) = " "
            aTemp(4) = Hundred(Right$(strNumb, 3))
            ' Joining can leave two spaces when the thousands group is zero. For example, 5000007
            ' gives Million("005"), a space, an empty string, a space and Hundred("007"); the
            ' Replace collapses the two spaces into one.
            strTmpDollar = Replace(Join(aTemp, ""), "  ", " ")
        End If
        ' A zero whole part, as in 0.25, produces no words and is shown as ZERO.
        If strTmpDollar = "" Then strTmpDollar = "ZERO"
        ' Trims the single space left when an end group is empty; 2000 ends with Thousand("002")
        ' and a space before an empty Hundred("000").
        If Left$(strTmpDollar, 1) = " " Then strTmpDollar = Mid$(strTmpDollar, 2)
        If Right$(strTmpDollar, 1) = " " Then strTmpDollar = Left$(strTmpDollar, Len(strTmpDollar) - 1)
        ProcessNumber = UCase(strTmpDollar & strCentPrefix & strCents & strCentTrailer)
    End Function
    '---------------------------------------------------------------------------------
    Private Function Hundred(ByRef strNo As String) As String
        ' Reads a three-character digit string. A non-zero first digit adds that digit's word and
        ' the word for 100. The last two digits are then looked up whole when under 20; otherwise
        ' a tens word (verb id 2) is followed by a units word when the units digit is not zero.
        ' "305" uses the words for 3, 100 and 5, "342" uses 3, 100, 40 and 2, and "000" returns an
        ' empty string.
        Dim lBigDigits As Integer
        Dim lSmallDigits As Integer
        Dim lDigit2 As Integer
        Dim sHundred As String = ""
        Dim icurDigit As Integer

        lBigDigits = CInt(Mid$(strNo, 1, 1))
        If lBigDigits <> 0 Then sHundred = GetStringNumber(lBigDigits, sLanguage, 1) & " " & GetStringNumber(100, sLanguage, 2)
        lSmallDigits = CInt(Mid$(strNo, 2, 2))
        lBigDigits = CInt(Mid$(strNo, 2, 1))
        lDigit2 = CInt(Mid$(strNo, 3, 1))
        If lSmallDigits = 0 Then
            Hundred = sHundred
            Exit Function
        End If
        If lSmallDigits < 20 Then
            sHundred = sHundred & " " & GetStringNumber(lSmallDigits, sLanguage, 1)
        Else
            If lBigDigits = 0 Then
                If lDigit2 <> 0 Then sHundred = sHundred & " " & GetStringNumber(lDigit2, sLanguage, 1)
            Else
                sHundred = sHundred & " " & GetStringNumber(lBigDigits * 10, sLanguage, 2)
                If lDigit2 <> 0 Then sHundred = sHundred & " " & GetStringNumber(lDigit2, sLanguage, 1)
            End If
        End If
        ' Removes the leading space left when there is no hundreds word, as in "042".
        If Left$(sHundred, 1) = " " Then sHundred = Mid$(sHundred, 2)
        Hundred = sHundred
    End Function
    '---------------------------------------------------------------------------------
    Private Function Thousand(ByRef strNo As String) As String
        ' An all-zero group gives an empty string so the caller's spacing logic can drop it. IIf
        ' evaluates both arguments, so Hundred and its lookups still run for a zero group, and
        ' their result is simply discarded.
        Thousand = IIf(CInt(strNo) = 0, "", Hundred(strNo) & " " & GetStringNumber(1000, sLanguage, 2))
    End Function
    '---------------------------------------------------------------------------------
    Private Function Million(ByRef strNo As String) As String
        ' Follows the same rule as Thousand, using the word for one million.
        Million = IIf(CInt(strNo) = 0, "", Hundred(strNo) & " " & GetStringNumber(1000000, sLanguage, 2))
    End Function
    '---------------------------------------------------------------------------------
    Private Function GetStringNumber(ByRef lNumber As Integer, ByRef sLang As String, ByRef lVerbID As Integer)
        ' lVerbid 1 = cardinal, 2 = ordinal
        '---------------------------------------------------------------------------------
        ' Proc : GetStringNumber
        ' DateTime : 7/28/2006 24:19
        ' Purpose : Retrieves the value from the ref table
        '---------------------------------------------------------------------------------
        Dim oData As DataTable
        ' Every call reloads the whole refNumberStrings table into a fresh colNumbStrings keyed
        ' "number-verb-language", so each looked-up word costs one query. The key for forty with
        ' verb id 2 in English is "40-2-EN". A missing key raises an error from Collection.Item,
        ' and duplicate keys in the table would make Add fail.
        Dim SQL As String
        Dim oRow As DataRow
        Dim ohelper As SQLHelper

        colNumbStrings = Nothing
        colNumbStrings = New Collection
        SQL = "SELECT * FROM refNumberStrings "
        ohelper = New SQLHelper()
        oData = ohelper.GetDataSet(SQL).Tables(0)
        For Each oRow In oData.Rows
            colNumbStrings.Add(oRow.Item("NSString"), oRow.Item("NSNumber") & "-" & oRow.Item("NSVerbID") & "-" & oRow.Item("NSLangID"))
        Next
        ohelper.CloseConnection()

        GetStringNumber = colNumbStrings.Item(lNumber & "-" & lVerbID & "-" & sLang)
    End Function
#End Region

#End Region

#Region "ActiveReport"

    ''' <summary>
    ''' Entry point for attaching scripts to a loaded layout; all the work is done by
    ''' BuildNonLabelScripts, with cRPT supplying titles, filters and formats.
    ''' </summary>
    Public Sub SetReportScripts(ByRef rpt As ActiveReport, ByRef cRPT As aoReport)
        BuildNonLabelScripts(rpt, cRPT)
    End Sub
    ''' <summary>
    ''' Returns script text for a named section role; unmatched names, including OnDataInitialize,
    ''' give an empty string. The label scripts use counters on RO.MyLabel. While LabelStart is
    ''' above zero, each detail format sets LayoutAction 2 and counts LabelStart down. The repeat
    ''' variant then sets LayoutAction 3 while LabelRepeat is above 1, counting it down. FetchData
    ''' loads LabelRepeat from the DateFilterField column of each fetched record. On error a message
    ''' box is shown and the function returns Nothing.
    ''' </summary>
    Private Function AddSpecialScripts(ByRef sSection As String, ByVal rpt As ActiveReport, ByVal cRPT As aoReport) As String
        '---------------------------------------------------------------------------------
        ' Proc : AddSpecialScripts
        ' DateTime : 8/8/2006 21:53
        '---------------------------------------------------------------------------------
        Dim sScript As String = ""
        Dim sError As String
        On Error GoTo L1

        Select Case sSection
            Case "OnDataInitialize"
            Case "SetNextLabel_Detail"
                sScript = vbCrLf & "Sub OnFormat() " &
                            vbCrLf & "    If RO.MyLabel.LabelStart > 0 Then " &
                            vbCrLf & "        rpt.LayoutAction = 2 " &
                            vbCrLf & "        RO.MyLabel.LabelStart = RO.MyLabel.LabelStart - 1 " &
                            vbCrLf & "    End If" &
                            vbCrLf & "End Sub "

            Case "FetchData"
                Dim sFilterDate As String = cRPT.DateFilterField
                sScript = vbCrLf & "Sub OnFetchData(eof) " &
                            vbCrLf & "    If Not eof  Then " &
                            vbCrLf & "        RO.MyLabel.LabelRepeat = rpt.sections(""Detail"").controls(""DataCtl"").Recordset.fields(""" & sFilterDate & """).Value" &
                            vbCrLf & "    End If" &
                            vbCrLf & "End Sub"

            Case "RepeatLabel_Detail"
                sScript = vbCrLf & "Sub OnFormat() " &
                            vbCrLf & "    If RO.MyLabel.LabelStart > 0 Then  " &
                            vbCrLf & "        rpt.LayoutAction = 2           " &
                            vbCrLf & "        RO.MyLabel.LabelStart = RO.MyLabel.LabelStart - 1 " &
                            vbCrLf & "    ElseIf RO.MyLabel.LabelRepeat > 1 Then                " &
                            vbCrLf & "        rpt.LayoutAction = 3                              " &
                            vbCrLf & "        RO.MyLabel.LabelRepeat = RO.MyLabel.LabelRepeat - 1 " &
                            vbCrLf & "    End If" &
                            vbCrLf & "End Sub"

        End Select

        AddSpecialScripts = sScript
        Exit Function

L0:
        Exit Function
L1:
        If sError = "" Then
            sError = "Error " & Err.Number & ": " & Err.Description
        End If
        MsgBox(sError, MsgBoxStyle.Information, MODNAME & "AddSpecialScripts")
        GoTo L0

    End Function
    ''' <summary>
    ''' Walks every section and control of the layout once, fixing captions and formats in place and
    ''' collecting control names, then replaces each section's Script with the scripts built for it.
    ''' The per-section collections are reset at the top of each loop so image and number-string
    ''' names never carry into another section, and sSumControl is cleared at the end for the same
    ''' reason. Company text and subreports use this instance's preferences.
    ''' </summary>
    Private Sub BuildNonLabelScripts(ByVal rpt As ActiveReport, ByVal cRPT As aoReport)
        Dim nIncludePhone As Integer
        Dim nIncludeFax As Integer
        Dim nIncludeEmail As Integer
        Dim nIncludeCompanyName As Integer
        Dim sSection As String = ""
        Dim colBuildImage As New Collection
        Dim sCtrlType As String
        Dim oSection
        Dim ocont
        Dim sTextFormat As String
        Dim sImageField As String
        Dim colNumbString As New Collection
        Dim sComponentControl As String = ""
        Dim sQtyPerControl As String = ""
        Dim sSumControl As String = ""
        Dim sRPtAuthor As String = ""
        Dim sRptDescription As String = ""
        Dim sFieldFormatSetting As String
        ' The default property returns stored Booleans. Converting True to Integer gives -1, which
        ' still counts as True when passed back as a Boolean flag below.
        nIncludePhone = cRPT("IncludePhone")
        nIncludeFax = cRPT("IncludeFax")
        nIncludeEmail = cRPT("IncludeEmail")
        nIncludeCompanyName = cRPT("IncludeCompanyName")
        sRPtAuthor = Nlz(cRPT.Author, "")
        sRptDescription = Nlz(cRPT.Description, "")
        Dim newRpt As New ActiveReport
        Dim oSubReport As aoReport = Nothing
        Dim oButton

        With rpt
            Dim bHasSubReport As Boolean
            For Each oSection In .Sections
                bHasSubReport = False
                colBuildImage = Nothing
                colBuildImage = New Collection
                colNumbString = Nothing
                colNumbString = New Collection
                ' Clearing the script first means each run replaces any script the layout carried
                ' for this section.
                oSection.Script = ""
                For Each ocont In oSection.Controls
                    sFieldFormatSetting = ""
                    Select Case ocont.Name
                        Case "ReportTitle"
                            If cRPT.DateFilterField <> "" Then
                                ocont.Caption = cRPT.FormatReportTitle(cRPT.Text, cRPT.DateFilterField, cRPT.Fields.Item(cRPT.DateFilterField).Operator_Renamed, cRPT.Fields.Item(cRPT.DateFilterField).Criteria1, cRPT.Fields.Item(cRPT.DateFilterField).Criteria2)
                            Else
                                ocont.Caption = cRPT.Text
                            End If
                        Case "CompanyName"
                            ' The company name and address block are cached under fixed keys; once
                            ' an entry exists it is reused instead of being queried again.
                            Dim sComapnyName As String = CacheHelper.Cache("CompanyName")
                            If sComapnyName Is Nothing Then
                                sComapnyName = GetCompanyName()
                                CacheHelper.Cache("CompanyName") = sComapnyName
                            End If
                            ocont.Caption = sComapnyName
                        Case "CompanyInfo"
                            Dim sComapnyInfo As String = CacheHelper.Cache("CompanyInfo")
                            If sComapnyInfo Is Nothing Then
                                ' UseAddrForCompAddr switches the block from the Company table to
                                ' a location address, with the location id taken from the UseAddr
                                ' preference. There, nIncludeCompanyName becomes the Location
                                ' flag, so it decides whether the location name is the first line.
                                If Not CBool(mobjPrefs.GetValue("UseAddrForCompAddr", False)) Then
                                    ocont.Text = GetCompanyNameAddress(nIncludeCompanyName, True, True, True, True, True, True, nIncludePhone, nIncludeFax, nIncludeEmail)
                                Else
                                    ocont.Text = GetShipToAddress(mobjPrefs.GetValue("UseAddr", NCDataTypes.NC_Defaults.NC_DftLocation), nIncludeCompanyName)
                                End If
                                CacheHelper.Cache("CompanyInfo") = ocont.Text
                            Else
                                ocont.Text = sComapnyInfo
                            End If
                        Case Else
                            sCtrlType = TypeName(ocont)
                            If sCtrlType = "Field" Then
                                ' With formatting on, a field's FieldFormat names a preference key
                                ' such as QtyDecimal, and the format string stored there, for
                                ' example "#,##0.000", becomes the control's OutputFormat.
                                If cRPT.UseFormating Then
                                    If cRPT.Fields.Exists(Replace(ocont.DataField, "=", "")) Then
                                        sFieldFormatSetting = Nlz(cRPT.Fields(ocont.DataField()).FieldFormat, "")
                                        If (Not IsDBNull(sFieldFormatSetting)) And (sFieldFormatSetting <> "") Then
                                            sTextFormat = CStr(cRPT(sFieldFormatSetting))
                                            ocont.OutputFormat = sTextFormat
                                        End If
                                    End If
                                End If
                                ' The Detail controls bound to QtyPer and Component are remembered
                                ' for the indented BOM script.
                                If oSection.Name = "Detail" Then
                                    If ocont.DataField = "QtyPer" Then
                                        sQtyPerControl = ocont.Name
                                    ElseIf ocont.DataField = "Component" Then
                                        sComponentControl = ocont.Name
                                    End If
                                End If
                                ' The Author and Description values are used here as a section
                                ' name and a data field name. A field control matching both
                                ' becomes the sum control checked by the zero-hide script.
                                If oSection.Name = sRPtAuthor And ocont.DataField = sRptDescription Then
                                    sSumControl = ocont.Name
                                End If
                            ElseIf sCtrlType = "Image" Then
                                colBuildImage.Add(ocont.Name)
                            ElseIf sCtrlType = "Label" Then
                                ' A label's Tag names another report. When that report loads, a
                                ' Subreport control is added at the label's left, top and width,
                                ' and the section is marked for a subreport script. The user for
                                ' the subreport comes from App.Sessions via TicketField.
                                If ocont.Tag <> "" Then
                                    oSubReport = New aoReport(CType(App.Sessions(TicketField), User), mobjPrefs)
                                    If oSubReport.GetReport(ocont.Tag) = "" Then
                                        bHasSubReport = True
                                        ' Each Subreport added in this call gets the newRpt
                                        ' instance as its Object. oSubReport holds the most
                                        ' recently loaded subreport, and that is the one
                                        ' BuildSubReportScript receives for the section.
                                        oButton = oSection.Controls.Add("DDActiveReports2.Subreport")
                                        With oButton
                                            .Name = ocont.Tag
                                            .ReportName = ocont.Tag
                                            .CanGrow = True
                                            .Left = ocont.Left
                                            .Top = ocont.Top
                                            .Width = ocont.Width
                                            .Object = newRpt
                                        End With
                                    End If
                                End If
                            End If
                            ' Labels named XX followed by a control name are recorded without the
                            ' prefix; BuildNumberStringScript later fills each such label with the
                            ' spelled-out value of the control it names.
                            If Left$(ocont.Name, 2) = "XX" And sCtrlType = "Label" Then
                                colNumbString.Add(Mid$(ocont.Name, 3))
                            End If
                    End Select
                Next
                ' Detail gets the indented BOM script when the report's Original is "Indented
                ' BOM", or otherwise the null-hide script when a field is flagged DisplayNull. The
                ' scripts that follow are appended to whichever was set.
                If oSection.Name = "Detail" Then
                    If cRPT.Original = "Indented BOM" Then
                        oSection.Script = BuildIndentedBOMScript(rpt, sComponentControl, sQtyPerControl, colBuildImage)
                    Else
                        Dim sHideNull As String = cRPT.DiplayNullField
                        If Not sHideNull = "" Then oSection.Script = BuildNullHideScript(rpt, sHideNull, colBuildImage)
                    End If
                End If
                'add script to hide detail if sum = 0
                If (Not (sSumControl = "")) And (oSection.Name = sRPtAuthor) Then
                    ' The zero-hide script is added only when the Description field's filter uses
                    ' "<>" with a first criterion of "0".
                    If cRPT.Fields.Item(sRptDescription).Operator_Renamed = "<>" And cRPT.Fields.Item(sRptDescription).Criteria1 = "0" Then
                        oSection.Script = oSection.Script & vbCrLf & BuildSumZeroHideScript(rpt, sSumControl, sRPtAuthor, colBuildImage)
                    End If
                End If

                ' Image, number-string and subreport scripts are appended in that order after any
                ' Detail script.
                If colBuildImage.Count > 0 Then oSection.Script = oSection.Script & vbCrLf & BuildImageScript(rpt, oSection.Name, colBuildImage)
                If colNumbString.Count > 0 Then oSection.Script = oSection.Script & vbCrLf & BuildNumberStringScript(rpt, oSection.Name, colNumbString)
                If bHasSubReport Then
                    oSection.Script = oSection.Script & vbCrLf & BuildSubReportScript(rpt, oSection.Name, oSubReport)
                End If
                sSumControl = ""
            Next

        End With
    End Sub
#Region " Functions to access Company Address"

    ''' <summary>
    ''' Returns the CompanyName value ExecScalar reads from the Company table, or "Error n: ..."
    ''' text if the query fails.
    ''' </summary>
    Public Function GetCompanyName() As String
        On Error GoTo L1

        Dim ohelper As New SQLHelper
        GetCompanyName = ohelper.ExecScalar("SELECT CompanyName FROM Company")

L0:
        Exit Function
L1:
        GetCompanyName = "Error " & Err.Number & ": " & Err.Description
    End Function
    ''' <summary>
    ''' Builds a multi-line block from the Company table, joined with CRLF, in this order: name,
    ''' three address lines, a combined city line, phone, fax and email. Each line is skipped when
    ''' its flag is False or its column is DBNull, and the first line written has no leading break.
    ''' Errors come back as "Error n: ..." text.
    ''' </summary>
    Public Function GetCompanyNameAddress(Optional ByVal CompanyName As Boolean = true, Optional ByVal Add1 As Boolean = true, Optional ByVal Add2 As Boolean = true, Optional ByVal Add3 As Boolean = true, Optional ByVal City As Boolean = true, Optional ByVal State As Boolean = true, Optional ByVal Zip As Boolean = true, Optional ByVal Phone As Boolean = false, Optional ByVal Fax As Boolean = false, Optional ByVal Email As Boolean = false) As String
        '---------------------------------------------------------------------------------
        ' Proc : GetCompanyNameAddress
        '---------------------------------------------------------------------------------
        Dim ohelper As New SQLHelper
        Dim rs As DataTable
        Dim sAddress As String = ""
        Dim sCity As String = ""
        Dim SQL As String = ""
        Dim oRow As DataRow


        On Error GoTo L1
        'You could just join this with the Comapny table
        SQL = "SELECT * FROM Company "
        rs = ohelper.GetDataSet(SQL).Tables(0)

        ' SQL is reused from here on as the text being built, not as a query.
        SQL = ""
        For Each oRow In rs.Rows
            If CompanyName Then SQL = oRow.Item("CompanyName")
            If Not IsDBNull(oRow.Item("Addr1")) And Add1 Then
                If SQL = "" Then
                    SQL = oRow.Item("Addr1")
                Else
                    SQL = SQL & vbCrLf & oRow.Item("Addr1")
                End If
            End If
            If Not IsDBNull(oRow.Item("Addr2")) And Add2 Then
                If SQL = "" Then
                    SQL = oRow.Item("Addr2")
                Else
                    SQL = SQL & vbCrLf & oRow.Item("Addr2")
                End If
            End If
            If Not IsDBNull(oRow.Item("Addr3")) And Add3 Then
                If SQL = "" Then
                    SQL = oRow.Item("Addr3")
                Else
                    SQL = SQL & vbCrLf & oRow.Item("Addr3")
                End If
            End If
            ' City, state and postal code are combined into one line first; all three present give
            ' "City, State PostalCode", and with no city the state or postal code starts the line.
            If Not IsDBNull(oRow.Item("City")) And City Then sCity = oRow.Item("City")
            If Not IsDBNull(oRow.Item("State")) And State Then
                If sCity = "" Then
                    sCity = oRow.Item("State")
                Else
                    sCity = sCity & ", " & oRow.Item("State")
                End If
            End If
            If Not IsDBNull(oRow.Item("PostalCode")) And Zip Then
                If sCity = "" Then
                    sCity = oRow.Item("PostalCode")
                Else
                    sCity = sCity & " " & oRow.Item("PostalCode")
                End If
            End If
            If Not sCity = "" Then
                If SQL = "" Then
                    SQL = sCity
                Else
                    SQL = SQL & vbCrLf & sCity
                End If
            End If

            If Not IsDBNull(oRow.Item("Phone")) And Phone Then
                If SQL = "" Then
                    SQL = oRow.Item("Phone")
                Else
                    SQL = SQL & vbCrLf & oRow.Item("Phone")
                End If
            End If
            If Not IsDBNull(oRow.Item("Fax")) And Fax Then
                If SQL = "" Then
                    SQL = oRow.Item("Fax")
                Else
                    SQL = SQL & vbCrLf & oRow.Item("Fax")
                End If
            End If
            If Not IsDBNull(oRow.Item("Email")) And Email Then
                If SQL = "" Then
                    SQL = oRow.Item("Email")
                Else
                    SQL = SQL & vbCrLf & oRow.Item("Email")
                End If
            End If

        Next
        sAddress = SQL


L0:
        ohelper.CloseConnection()
        GetCompanyNameAddress = sAddress
        Exit Function
L1:
        sAddress = "Error " & Err.Number & ": " & Err.Description
        GoTo L0
    End Function

#End Region
    ''' <summary>
    ''' Uses the same layout as GetCompanyNameAddress, read from the tblLocations row whose LocID
    ''' matches, with LocLocation as the optional first line. bLocation stays True until something
    ''' has been written, so the first line never starts with a break.
    ''' </summary>
    Public Function GetShipToAddress(ByVal LocID As String, Optional ByVal Location As Boolean = TRUE, Optional ByVal Add1 As Boolean = True, Optional ByVal Add2 As Boolean = True, Optional ByVal Add3 As Boolean = True, Optional ByVal City As Boolean = True, Optional ByVal State As Boolean = True, Optional ByVal Zip As Boolean = True, Optional ByVal Country As Boolean = False) As String

        '---------------------------------------------------------------------------------
        ' Proc : GetShipToAddress
        '---------------------------------------------------------------------------------
        Dim rs As DataTable
        Dim sAddress As String = ""
        Dim sCity As String = ""
        Dim SQL As String = ""
        Dim oRow As DataRow
        Dim bLocation As Boolean = True
        Dim ohelper As New SQLHelper


        On Error GoTo L1
        SQL = "SELECT * FROM tblLocations WHERE LocID=@LocID"
        ' LocID is sent as a parameter rather than joined into the SQL text.
        rs = ohelper.GetDataSet(SQL, Nothing, Nothing, New SqlClient.SqlParameter() {New SqlClient.SqlParameter("@LocID", LocID)}).Tables(0)

        SQL = ""
        For Each oRow In rs.Rows
            If Location Then
                SQL = oRow.Item("LocLocation")
                bLocation = False
            End If
            If Not IsDBNull(oRow.Item("LocAddr1")) And Add1 Then
                If bLocation Then
                    SQL = SQL & oRow.Item("LocAddr1")
                Else
                    SQL = SQL & vbCrLf & oRow.Item("LocAddr1")
                End If
                bLocation = False
            End If
            If Not IsDBNull(oRow.Item("LocAddr2")) And Add2 Then
                If bLocation Then
                    SQL = SQL & oRow.Item("LocAddr2")
                Else
                    SQL = SQL & vbCrLf & oRow.Item("LocAddr2")
                End If
                bLocation = False
            End If
            If Not IsDBNull(oRow.Item("LocAddr3")) And Add3 Then
                If bLocation Then
                    SQL = SQL & oRow.Item("LocAddr3")
                Else
                    SQL = SQL & vbCrLf & oRow.Item("LocAddr3")
                End If
                bLocation = False
            End If
            If Not IsDBNull(oRow.Item("LocCity")) And City Then sCity = oRow.Item("LocCity")
            If Not IsDBNull(oRow.Item("LocState")) And State Then
                If sCity = "" Then
                    sCity = oRow.Item("LocState")
                Else
                    sCity = sCity & ", " & oRow.Item("LocState")
                End If
            End If
            If Not IsDBNull(oRow.Item("LocZip")) And Zip Then
                If sCity = "" Then
                    sCity = oRow.Item("LocZip")
                Else
                    sCity = sCity & " " & oRow.Item("LocZip")
                End If
            End If
            If Not sCity = "" Then
                If bLocation Then
                    SQL = SQL & sCity
                Else
                    SQL = SQL & vbCrLf & sCity
                End If
                bLocation = False
            End If
            sAddress = SQL
        Next

L0:
        ohelper.CloseConnection()
        GetShipToAddress = sAddress
        Exit Function
L1:
        sAddress = "Error " & Err.Number & ": " & Err.Description
        GoTo L0
    End Function

#End Region

#Region "Script Builders"
    ''' <summary>
    ''' Builds a Detail OnFormat script. It moves the component control right by the row's Indent
    ''' value times 240, so Indent 2 adds 480 to its Left. Rows whose Has BOM column is true get a
    ''' bold QtyPer with alignment 0; other rows get alignment 1, not bold. Image handling is
    ''' inlined before End Sub. On error a message box appears and Nothing is returned.
    ''' </summary>
    Private Function BuildIndentedBOMScript(ByVal rpt As ActiveReport, ByVal sCompCtl As String, ByVal sQtyPerCtl As String, ByVal colImages As Collection) As String
        '---------------------------------------------------------------------------------
        ' Proc : BuildIndentedBOMScript
        ' DateTime : 4/9/2006 10:36
        ' Purpose : used by the indented bom
        '---------------------------------------------------------------------------------
        On Error GoTo L1
        Dim bOK As Boolean
        Dim sScript As String

        sScript = "option explicit " & vbCrLf &
        "Sub OnFormat()  " & vbCrLf &
        "   Dim iIndent     " & vbCrLf &
        "   Dim bVisible    " & vbCrLf &
        "       iIndent = rpt.sections(""Detail"").Controls(""DataCtl"").RecordSet.Fields(""Indent"") * 240 " & vbCrLf &
        "       bVisible= not rpt.sections(""Detail"").Controls(""DataCtl"").RecordSet.Fields(""Has BOM"")" & vbCrLf &
        "       rpt.sections(""Detail"").Controls(""" & sCompCtl & """).Left = iIndent + rpt.sections(""Detail"").Controls(""" & sCompCtl & """).Left " & vbCrLf &
        "       If bVisible = True Then " & vbCrLf &
        "             rpt.sections(""Detail"").Controls(""" & sQtyPerCtl & """).Alignment = 1 " & vbCrLf &
        "             rpt.sections(""Detail"").Controls(""" & sQtyPerCtl & """).Font.Bold = False " & vbCrLf &
        "       else " & vbCrLf &
        "             rpt.sections(""Detail"").Controls(""" & sQtyPerCtl & """).Alignment = 0 " & vbCrLf &
        "             rpt.sections(""Detail"").Controls(""" & sQtyPerCtl & """).Font.Bold = True " & vbCrLf &
        "       End If " & vbCrLf

        If colImages.Count > 0 Then
            sScript = sScript & BuildImageScript(rpt, "Detail", colImages, False) & vbCrLf & "End Sub"
        Else
            sScript = sScript & "End Sub"
        End If

L0:
        BuildIndentedBOMScript = sScript
        Exit Function
L1:
        MsgBox("Error " & Err.Number & ": " & Err.Description, MsgBoxStyle.Information, MODNAME & "BuildIndentedBOMScript")

    End Function
    ''' <summary>
    ''' For each image control X, emits script that loads X's picture from the file path held in a
    ''' companion control named X followed by D. X is shown only if LoadPicture succeeds, and the D
    ''' control is always hidden; an empty or Null path hides both. With bAlone True the text gets
    ''' its own OnFormat, while False lets a caller splice it into a Sub it has already opened. An
    ''' empty list returns an empty string.
    ''' </summary>
    Private Function BuildImageScript(ByVal rpt As ActiveReport, ByVal sSection As String, ByVal colImages As Collection, Optional ByVal bAlone As Boolean = True) As String
        Dim sScript As String
        Dim i As Integer
        Dim lCount As Integer
        '---------------------------------------------------------------------------------
        ' Proc : BuildImageScript
        ' DateTime : 1/28/2006 16:22
        '---------------------------------------------------------------------------------
        On Error GoTo L1
        lCount = colImages.Count

        If lCount = 0 Then
            BuildImageScript = ""
            Exit Function
        End If

        sScript = "dim sFile  " & vbCrLf

        For i = 1 To lCount

            ' Resume Next replaces the L1 handler for the rest of the routine, so a missing D
            ' control does not stop the loop. The Err.Number test lets only images with a readable
            ' companion produce script, and Err.Clear resets it for the next image.
            On Error Resume Next
            If rpt.Sections(sSection).Controls.Item(colImages(i) & "D").DataField <> "" Then
                If Err.Number = 0 Then
                    ' set the image file name
                    sScript = sScript & "sFile = """"" & vbCrLf
                    sScript = sScript & "sFile = rpt.Sections(""" & sSection & """).Controls(""" & colImages(i) & "D" & """).DataValue " & vbCrLf
                    ' see if the file exists. dont display data or image if no image is found (per request)
                    sScript = sScript & "if not isnull(sFile) and sfile <>"""" then " & vbCrLf
                    sScript = sScript & " on error resume next" & vbCrLf
                    sScript = sScript & "       rpt.Sections(""" & sSection & """).Controls(""" & colImages(i) & """).Picture = LoadPicture(sfile)" & vbCrLf
                    sScript = sScript & "       IF ERR.NUMBER = 0 THEN  " & vbCrLf
                    sScript = sScript & "       rpt.Sections(""" & sSection & """).Controls(""" & colImages(i) & """).visible = true" & vbCrLf
                    sScript = sScript & "       ELSE " & vbCrLf
                    sScript = sScript & "       rpt.Sections(""" & sSection & """).Controls(""" & colImages(i) & """).visible = FALSE" & vbCrLf
                    sScript = sScript & "       END IF " & vbCrLf
                    sScript = sScript & "       rpt.Sections(""" & sSection & """).Controls(""" & colImages(i) & "D" & """).visible = false" & vbCrLf
                    sScript = sScript & " on error goto 0" & vbCrLf
                    sScript = sScript & " else  " & vbCrLf
                    'Set image and text visibility to false if file not found
                    sScript = sScript & "       rpt.Sections(""" & sSection & """).Controls(""" & colImages(i) & """).visible = false" & vbCrLf
                    sScript = sScript & "       rpt.Sections(""" & sSection & """).Controls(""" & colImages(i) & "D" & """).visible = false" & vbCrLf
                    sScript = sScript & "End If " & vbCrLf
                End If
            End If
            Err.Clear()
        Next

        If bAlone Then sScript = "option explicit " & vbCrLf & "Sub OnFormat()  " & vbCrLf & sScript & "End Sub"
        BuildImageScript = sScript

L0:
        Exit Function
L1:
        MsgBox("Error " & Err.Number & ": " & Err.Description, MsgBoxStyle.Information, MODNAME & "BuildImageScript")
    End Function
    '---------------------------------------------------------------------------------
    Private Function BuildNullHideScript(ByVal rpt As ActiveReport, ByVal sField As String, ByVal colImages As Collection) As String
        ' Hides the Detail section when the named recordset field is Null and shows it otherwise.
        ' Only IsNull is tested, so an empty string keeps the row visible. Image script for the
        ' same section is inlined before End Sub.
        Dim sScript As String
        Dim i As Integer
        Dim lCount As Integer
        '---------------------------------------------------------------------------------
        ' Proc : BuildNullHideScript
        ' DateTime : 4/24/2006 13:31
        ' Purpose : hides the detail section if the designated field is "" or null
        '---------------------------------------------------------------------------------
        On Error GoTo L1

        sScript = "option explicit " & vbCrLf &
            "Sub OnFormat()  " & vbCrLf &
            "      If IsNull(rpt.sections(""Detail"").Controls(""DataCtl"").RecordSet.Fields(""" & sField & """)) Then" & vbCrLf &
            "        rpt.sections(""Detail"").visible=false   " & vbCrLf &
            "  Else  " & vbCrLf &
            "        rpt.sections(""Detail"").visible=true   " & vbCrLf &
            "  End if " & vbCrLf

        If colImages.Count > 0 Then
            sScript = sScript & BuildImageScript(rpt, "Detail", colImages, False) & vbCrLf & "End Sub"
        Else
            sScript = sScript & "End Sub"
        End If
L0:
        BuildNullHideScript = sScript
        Exit Function
L1:
        MsgBox("Error " & Err.Number & ": " & Err.Description, MsgBoxStyle.Information, MODNAME & "BuildNullHideScript")

    End Function

    '-----------------------------------------------------------------------------------
    Private Function BuildNumberStringScript(ByVal rpt As ActiveReport, ByVal sSection As String, ByVal Col As Collection) As String
        '---------------------------------------------------------------------------------
        ' Proc : BuildNumberStringScript
        ' DateTime : 8/2/2006 17:38
        '---------------------------------------------------------------------------------
        Dim sScript As String = ""
        ' For each name N collected from XX labels, emits a check that N's DataValue is numeric
        ' and, if it is, sets the caption of label XXN to RO.ProcessNumber of that value. Names
        ' whose control is missing or unbound produce nothing, because the lookup error is cleared
        ' under Resume Next.
        Dim i As Integer
        Dim lCount As Integer
        Dim sCheck As String = ""
        On Error GoTo L1

        lCount = Col.Count
        If lCount = 0 Then
            BuildNumberStringScript = ""
            Exit Function
        End If
        For i = 1 To lCount
            On Error Resume Next
            If rpt.Sections(sSection).Controls.Item(Col(i)).DataField <> "" Then
                If Err.Number = 0 Then
                    sScript = sScript & " if isnumeric(rpt.Sections(""" & sSection & """).Controls(""" & Col(i) & """).DataValue) Then" & vbCrLf
                    sScript = sScript & "rpt.Sections(""" & sSection & """).Controls(""" & "XX" & Col(i) & """).Caption = RO.ProcessNumber(rpt.Sections(""" & sSection & """).Controls(""" & Col(i) & """).DataValue) " & vbCrLf
                    sScript = sScript & "End If " & vbCrLf
                End If
            End If
            Err.Clear()
        Next

        BuildNumberStringScript = sScript

L0:
        Exit Function
L1:
        MsgBox("Error " & Err.Number & ": " & Err.Description, MsgBoxStyle.Information, MODNAME & "BuildNumberStringScript")
    End Function
    '-----------------------------------------------------------------------------------
    Public Function BuildSubReportScript(ByVal ThisRpt As ActiveReport, ByVal sSection As String, ByVal MyRpt As aoReport) As String
        ' Builds an OnFormat script that points the subreport's DataCtl Source at the subreport's
        ' own query, narrowed by group values. A GroupName of "GroupHeader1|txtCust" names the
        ' section GroupHeader1 and its control txtCust. If txtCust is bound to CustID, the
        ' condition [CustID] = followed by that control's Text at run time is inserted before the
        ' query's ORDER BY, without quotes around the value.
        Dim sScript As String
        Dim i As Integer
        Dim lCount As Integer
        Dim sCheck As String = ""
        Dim GrpField As String
        Dim GrpName As Object

        GrpName = Split(MyRpt.GroupName, "|")
        lCount = UBound(GrpName)
        On Error GoTo L1

        sScript = "rpt.sections(""" & sSection & """).Controls(""" & MyRpt.Text & """).Object.Sections(""Detail"").Controls(""DataCtl"").Source="
        ' The group conditions go before the query's ORDER BY, joined to its WHERE when it has one.
        Dim sQuery As String = MyRpt.BuildQueryString(True)
        Dim iOrder As Integer = InStr(sQuery, " ORDER BY ")
        ' With no ORDER BY, the split point is past the end, so the conditions go last and nothing
        ' follows them.
        If iOrder = 0 Then iOrder = Len(sQuery) + 1
        sScript = sScript & """" & Left(sQuery, iOrder - 1)
        For i = 1 To lCount
            GrpField = ThisRpt.Sections(CStr(GrpName(0))).Controls(CStr(GrpName(i))).DataField
            ' The first condition starts a WHERE clause only when the query has none; otherwise
            ' every condition is joined with "and".
            sScript = sScript & IIf(i = 1 And InStr(sQuery, " WHERE ") = 0, " Where ", " and ")
            sScript = sScript & "[" & GrpField & "] = """ & " & "
            sScript = sScript & " rpt.sections(""" & CStr(GrpName(0)) & """).Controls(""" & CStr(GrpName(i)) & """).Text & """

        Next
        sScript = sScript & Mid(sQuery, iOrder) & """" & vbCrLf
        sScript = "option explicit " & vbCrLf & "Sub OnFormat()  " & vbCrLf & sScript & "End Sub"
        BuildSubReportScript = sScript

L0:
        Exit Function
L1:
        MsgBox("Error " & Err.Number & ": " & Err.Description, MsgBoxStyle.Information, MODNAME & "BuildSubReportScript")
    End Function

    ''' <summary>
    ''' Builds an OnFormat script for the named section that reads its sum control's text. A numeric
    ''' value of zero hides the section and any other number shows it; non-numeric text leaves
    ''' visibility as it was.
    ''' </summary>
    Private Function BuildSumZeroHideScript(ByVal rpt As ActiveReport, ByVal sSumCtl As String, ByVal sSection As String, ByVal colImages As Collection) As String
        '---------------------------------------------------------------------------------
        ' Proc : BuildSumZeroHideScript
        ' DateTime : 5/8/2006 17:08
        ' Purpose : hides the Author section if the selected sum is zero
        ' sSumCtl must be qty because it is the first sum column on the page.
        '---------------------------------------------------------------------------------
        On Error GoTo L1

        Dim sScript As String

        sScript = "option explicit " & vbCrLf &
        "Sub OnFormat()  " & vbCrLf &
        "      dim sTotal  " & vbCrLf &
        "      sTotal =  rpt.sections(""" & sSection & """).Controls(""" & sSumCtl & """).text  " & vbCrLf &
        "      If IsNumeric(sTotal) Then " & vbCrLf &
        "           If cdbl(sTotal) = 0 Then " & vbCrLf &
        "           rpt.sections(""" & sSection & """).visible=false   " & vbCrLf &
        "       Else  " & vbCrLf &
        "           rpt.sections(""" & sSection & """).visible=true   " & vbCrLf &
        "       End if " & vbCrLf &
        "   End if " & vbCrLf

        If colImages.Count > 0 Then
            sScript = sScript & BuildImageScript(rpt, sSection, colImages, False) & vbCrLf & "End Sub"
        Else
            sScript = sScript & "End Sub"
        End If

L0:
        BuildSumZeroHideScript = sScript
        Exit Function
L1:
        MsgBox("Error " & Err.Number & ": " & Err.Description, MsgBoxStyle.Information, MODNAME & "BuildSumZeroHideScript")

    End Function
    '----------------------------------------------------------------------------------------------------
    Private Const sLanguage As String = "EN"
#End Region

#Region "DataDynamics functions"
    ''' <summary>
    ''' Loads the named report, overlays the caller's criteria, runs the RPX layout against the
    ''' query result and exports it under the web application's docs folder. It returns the virtual
    ''' path or the mapped physical one; report "Sales By Item" with title "42" and PDF output gives
    ''' "/docs/SalesByItem_42.pdf". Any exception is logged and rethrown, and the helper connection
    ''' is closed in Finally.
    ''' </summary>
    Public Function GetReportPath(ByVal sReportName As String, ByVal sReportTitle As String, ByVal objFlds As aoReportFields, Optional ByVal OutputType As ReportOutputType = ReportOutputType.HTM, Optional ByVal PathReturnType As ReportReturnFile = ReportReturnFile.Virtual) As String

        Dim rpt As New ActiveReport
        Dim o As aoReport = Me
        Dim sExt As String = ""
        Dim oHelper As New SQLHelper
        Dim sReportFilePath As String
        Dim sReportVirtFilePath As String = ""
        Try
            o.GetReport(sReportName)
            ' Loop through the criteria fields. Each fld name is used as the key and assumes one or two params.

            For Each key As aoReportField In If(objFlds Is Nothing, New aoReportFields(), objFlds)
                ' Each incoming field is matched by FieldName in the loaded list, so a name the
                ' report lacks makes Fields.Item fail and the whole export throws. Criteria text
                ' YES becomes operator "<>" with criterion 0. NO sets criterion 0 and keeps the
                ' incoming operator. Anything else is copied as given. A Nothing objFlds loops
                ' over an empty list.
                o.Fields.Item(CStr(key.FieldName)).Operator_Renamed = key.Operator_Renamed
                Dim r As aoReportField = key
                Dim tmpStr = UCase(r.Criteria1)
                If tmpStr = "YES" Then
                    o.Fields.Item(CStr(key.FieldName)).Operator_Renamed = "<>"
                    o.Fields.Item(CStr(key.FieldName)).Criteria1 = 0
                ElseIf tmpStr = "NO" Then
                    o.Fields.Item(CStr(key.FieldName)).Criteria1 = 0
                Else
                    o.Fields.Item(CStr(key.FieldName)).Criteria1 = key.Criteria1
                End If
                o.Fields.Item(CStr(key.FieldName)).Criteria2 = key.Criteria2
                o.Fields.Item(CStr(key.FieldName)).OperatorIsNull = key.OperatorIsNull
            Next


            ' The layout comes from the RPX path stored with the report, so GetReport must have
            ' filled RPXFile before this point.
            Using objXmlReader As XmlReader = XmlReader.Create(o.RPXFile)

                rpt.LoadLayout(objXmlReader)

                ' This Prevent The Dialog And Forces The Selection Of The RPX File From The Path Specified
                rpt.Document.Printer.PrinterName = ""

                ' Set the papper kind to custom, this way Active reports will use the papper size specified in the RPX file
                rpt.Document.Printer.PaperKind = System.Drawing.Printing.PaperKind.Custom
                rpt.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Custom

                ' Set the rpt data source using a filter
                Dim d As DataTable = oHelper.GetDataSet(o.BuildQueryString(True)).Tables(0)
                ' The data is queried once, up front, with BuildQueryString, and the DataTable
                ' becomes the data source, so any stored procedure has run before Run starts.
                rpt.DataSource = d

                rpt.Run(False)

                ' 1. Pdf
                ' 2. Csv
                ' 3. Htm (Default)
                Dim oExport As Object
                ' HTM is the default output. Anything other than PDF or HTM goes to the text
                ' exporter with a .csv extension.
                If OutputType = ReportOutputType.PDF Then
                    oExport = New PdfExport()
                    sExt = ".pdf"
                ElseIf OutputType = ReportOutputType.HTM Then
                    ' Export To Html
                    oExport = New HtmlExport()
                    sExt = ".htm"
                Else
                    oExport = New TextExport()
                    sExt = ".csv"
                End If
                ' Spaces are removed from the report name but not from the title; "Stock List"
                ' with title "A" and text output gives /docs/StockList_A.csv.
                sReportVirtFilePath = "/docs/" & Replace(sReportName, " ", "") & "_" & sReportTitle & sExt
                sReportFilePath = Path.Combine(HttpContext.Current.Server.MapPath("~") & sReportVirtFilePath)
                Dim sDocsFolder As String = Path.GetFullPath(HttpContext.Current.Server.MapPath("~") & "/docs/")
                ' Resolving the full path collapses any ".." segments in the title, and the
                ' StartsWith check then refuses any file that would land outside the docs folder.
                sReportFilePath = Path.GetFullPath(sReportFilePath)
                If Not sReportFilePath.StartsWith(sDocsFolder, StringComparison.OrdinalIgnoreCase) Then
                    Throw New ArgumentException("The report file name is not valid.")
                End If
                If Not Directory.Exists(Path.GetDirectoryName(sReportFilePath)) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(sReportFilePath))
                End If
                oExport.Export(rpt.Document, sReportFilePath)
            End Using
        Catch ex As Exception
            Log.[Error](ex)
            Throw
        Finally
            oHelper.CloseConnection()
        End Try

        ' return the report
        If PathReturnType = ReportReturnFile.Virtual Then
            ' The physical path is mapped again from the virtual one rather than reusing
            ' sReportFilePath.
            Return sReportVirtFilePath
        Else
            Return HttpContext.Current.Server.MapPath("~" & sReportVirtFilePath)
        End If


    End Function

    ''' <summary>
    ''' Through a self-join on refReports, finds the report marked default among those sharing this
    ''' report's ReportOriginal and returns its ReportText. When none is marked, or the value is
    ''' empty, the requested name itself comes back. With several defaults, the first value
    ''' ExecScalar returns is used.
    ''' </summary>
    Public Function GetDefaultReport(ByVal sReport As String) As String

        Dim SQL As String
        Dim objHelper As SQLHelper = Nothing
        Try
            objHelper = New SQLHelper()
            SQL = "SELECT refReports_1.ReportText AS DefaultReport FROM refReports INNER JOIN refReports AS refReports_1 ON refReports.ReportOriginal = refReports_1.ReportOriginal WHERE refReports.ReportText=@ReportText AND refReports_1.ReportIsDefault<>0"
            GetDefaultReport = CType(objHelper.ExecScalar(SQL, New Dictionary(Of String, Object) From {{"ReportText", sReport}}), String)
            If GetDefaultReport Is Nothing OrElse GetDefaultReport.ToString.Length = 0 Then
                GetDefaultReport = sReport
            End If

        Catch ex As Exception
            Throw ex
        Finally
            'close connection
            If Not objHelper Is Nothing Then
                objHelper.CloseConnection()
            End If
        End Try

    End Function


#End Region

End Class
