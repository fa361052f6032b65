' Loads the field definitions of one report from the database into a collection keyed by field
' name, then lays the report's saved filter and sort settings over those fields. The other methods
' read that collection to build SQL fragments (select list, WHERE text, ORDER BY list) and
' two-dimensional arrays for display. GetFields has to run first, because until it does the
' collection is empty. BuildFilterString and the "AllFilters" array both go through
' BuildFilterLine, which uses CreateFromString for value lists, and both sort outputs come from
' BuildSortArray. Most methods catch errors and return them as "Error..." text rather than
' throwing.
Imports log4net
Imports System.Data.SqlClient
Imports System.Globalization
Public Class aoReportFields
    Implements IEnumerable
    Private Const MODNAME As String = "aoReportFields."
    ''' <summary>
    ''' Keyed by FieldName and kept in insertion order, which GetFields makes the display order, so
    ''' every For Each over Me or colmFields follows display order.
    ''' </summary>
    Private colmFields As Collection
    ''' <summary>
    ''' Set by GetFields to the RptDataSortOrder of a mandatory sort row; the rows are read in
    ''' ascending sort order, so when several rows are mandatory the last one, with the highest
    ''' order, wins.
    ''' </summary>
    Public StartSortFrom As Int16
    ''' <summary>
    ''' Lets callers and the methods below use For Each over Me, walking the fields in collection
    ''' order.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = colmFields.GetEnumerator
    End Function

    ''' <summary>
    ''' A key that is not in the collection raises an error rather than returning Nothing, so
    ''' callers that are not sure should check Exists first.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vKey As String) As aoReportField
        Get
            Item = colmFields.Item(vKey)
        End Get
    End Property

    Public ReadOnly Property Count()
        Get
            Count = colmFields.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns "" on success, "no records" when the title matches no report data, or "Error: ..."
    ''' text; ReportTitle is passed ByRef but only read.
    ''' </summary>
    Public Function GetFields(ByRef ReportTitle As String) As String
        On Error GoTo ErrHandler
        Dim sDetails As String
        Dim oFldCol As aoReportField
        Dim oDR As DataRow
        Dim dtFields As DataTable
        Dim oSQL As New SQLHelper
        Dim iFldCtr As Int16
        Dim i As Int16
        sDetails = "SELECT refReports_Data.*, refReports.ReportText , ListFilter.ValuesSQL " & _
            " FROM (refReports INNER JOIN refReports_Data ON refReports.ReportSource = refReports_Data.ReportSource) LEFT JOIN ListFilter ON refReports_Data.RptDataIsDataField = ListFilter.ListFilterID " & _
            " WHERE ((refReports.ReportText)=       @ReportTitle) " & _
            " ORDER BY refReports_Data.RptDataDisplayOrder"
        ' The LEFT JOIN keeps fields that have no ListFilter row, so ValuesSQL can be DBNull,
        ' which is why Nlz is used below; ORDER BY display order fixes both Index and collection
        ' order.
        dtFields = oSQL.GetDataSet(sDetails, Nothing, Nothing, New SqlParameter() {New SqlParameter("@ReportTitle", If(ReportTitle, ""))}, True).Tables(0)
        If dtFields.Rows.Count = 0 Then
            Return "no records"
        Else
            iFldCtr = 0 'array array ptr
            i = 0
            ' Replaces the collection so a second call does not hit duplicate-key errors from the
            ' first call's fields.
            colmFields = Nothing
            colmFields = New Collection()
            For Each oDR In dtFields.Rows
                ' Only rows flagged for show/edit become fields, so Index counts kept rows only:
                ' with three rows where the second is hidden, the kept rows get Index 0 and 1.
                If oDR("RptDataDisplayShowEdit") = True Then
                    oFldCol = New aoReportField
                    oFldCol.ReportName = oDR("ReportText")
                    oFldCol.FieldName = oDR("RptDataFieldName")
                    ' Spaces are removed from the name to give a control name, so "Unit Price"
                    ' becomes "UnitPrice".
                    oFldCol.ControlName = Replace(oDR("RptDataFieldName"), " ", "")
                    oFldCol.DataType = "" & oDR("RptDataDataType")
                    oFldCol.DisplayOrder = oDR("RptDataDisplayOrder")
                    oFldCol.FieldFormat = oDR("RptDataFieldFormat")
                    oFldCol.DisplayNull = oDR("RptDataDisplayNull")
                    oFldCol.DisplayShowEdit = oDR("RptDataDisplayShowEdit")
                    oFldCol.DisplayFilter = oDR("rptdatadisplayfilter")
                    oFldCol.DisplaySort = oDR("rptdatadisplaySort")
                    oFldCol.FilterSQL = Nlz(oDR!ValuesSQL, "")
                    oFldCol.IsDataField = oDR("RptDataIsDataField")
                    oFldCol.Mandatory = False
                    oFldCol.FieldFormula = Nlz(oDR!RptDataFormula, "")
                    oFldCol.Index = iFldCtr
                    iFldCtr = iFldCtr + 1
                    ' The field name is the key; a repeated name in the data raises an error,
                    ' which jumps to ErrHandler.
                    colmFields.Add(oFldCol, oFldCol.FieldName)
                End If
            Next
        End If
        'now set filter values
        sDetails = "SELECT * FROM    refReports_Filters " & _
                    " WHERE   RptDataReportName = @ReportTitle"
        dtFields = oSQL.GetDataSet(sDetails, Nothing, Nothing, New SqlParameter() {New SqlParameter("@ReportTitle", If(ReportTitle, ""))}, True).Tables(0)
        ' Each filter row must name a field loaded above; an unknown name raises an error, the
        ' handler returns "Error: ..." text, and the sort step never runs.
        For Each oDR In dtFields.Rows
            Me(oDR("RptDataFieldName")).Criteria1 = "" & oDR("RptDataFilterFrom")
            Me(oDR("RptDataFieldName")).Criteria2 = "" & oDR("RptDataFilterTo")
            Me(oDR("RptDataFieldName")).Operator_Renamed = "" & oDR("RptDataFilterOperator")
            Me(oDR("RptDataFieldName")).OperatorIsNull = Nlz(oDR("RptDataFilterOpNull"), False)
            Me(oDR("RptDataFieldName")).Mandatory = Nlz(oDR("RptDataFilterMandatory"), 0)

        Next
        ' Runs after the saved filters so Mandatory is known; optional filters that are shown get
        ' consecutive FilterOrder values 0, 1, 2 in display order.
        For Each oFldCol In Me
            If oFldCol.DisplayFilter And Not oFldCol.Mandatory Then
                oFldCol.FilterOrder = i
                i = i + 1
            End If
        Next
        'now get Sorts
        sDetails = "SELECT * FROM     refReports_Sorts" & _
                    " WHERE    RptDataReportName = @ReportTitle" & _
                    " ORDER BY refReports_Sorts.RptDataSortOrder"
        dtFields = oSQL.GetDataSet(sDetails, Nothing, Nothing, New SqlParameter() {New SqlParameter("@ReportTitle", If(ReportTitle, ""))}, True).Tables(0)
        For Each oDR In dtFields.Rows
            ' A non-zero SortOrder is what BuildClause("Sort") and BuildSortArray use to decide
            ' that a field is sorted.
            Me(oDR("RptDataFieldName")).SortOrder = oDR("RptDataSortOrder")
            Me(oDR("RptDataFieldName")).SortMandatory = oDR("RptDataSortMandatory")
            If Me(oDR("RptDataFieldName")).SortMandatory = True Then
                StartSortFrom = oDR("RptDataSortOrder")
            End If
            Me(oDR("RptDataFieldName")).SortDefault = oDR("RptDataSortDefault")
        Next
        Return ""
ErrHandler:
        Return "Error: " & ErrorToString()
    End Function
    Private Sub Class_Initialize()
        colmFields = New Collection
    End Sub
    ''' <summary>
    ''' The constructor calls Class_Initialize, so the collection exists and Count and For Each work
    ''' before GetFields is called.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub
    Private Sub Class_Terminate()
        colmFields = Nothing
    End Sub


    ''' <summary>
    ''' "Filters" lists every field, "Sort" lists fields with a non-zero SortOrder in display order
    ''' (not sort order), and "Select" uses the formula aliased to the field name where one exists;
    ''' a field A plus a field B with formula X+1 gives "[A],X+1 AS [B]".
    ''' </summary>
    Public Function BuildClause(ByRef sClause As String) As String
        On Error GoTo A1
        Dim sRet As String
        Dim oFld As aoReportField
        Dim sTmp As String = ""
        Select Case sClause
            Case "Filters"
                For Each oFld In colmFields
                    sTmp = sTmp & ",[" & oFld.FieldName & "]"
                Next
            Case "Sort"
                For Each oFld In colmFields
                    If oFld.SortOrder > 0 Then sTmp = sTmp & ",[" & oFld.FieldName & "]"
                Next
            Case "Select"
                For Each oFld In colmFields
                    If oFld.FieldFormula = "" Then
                        sTmp = sTmp & ",[" & oFld.FieldName & "]"
                    Else
                        sTmp = sTmp & "," & oFld.FieldFormula & " AS [" & oFld.FieldName & "]"
                    End If
                Next
        End Select
        ' Every item is added with a leading comma, so the first character is dropped; an empty
        ' result, including from an unknown clause name, becomes " * ".
        sTmp = Mid(sTmp, 2)
        If sTmp = "" Then
            sTmp = " * "
        End If
        sRet = sTmp
A0:     oFld = Nothing
        BuildClause = sRet
        Exit Function
A1:
        sRet = "Error " & Err.Number & ": " & ErrorToString()
        GoTo A0

    End Function


    ''' <summary>
    ''' Joins the SQL condition of each field that has an operator with AND, skipping the field
    ''' named spField; locationFilter adds an equality test on location fields.
    ''' </summary>
    Public Function BuildFilterString(ByVal iFieldRow As Int16,
                                      Optional ByVal spField As String = "",
                                      Optional ByVal locationFilter As String = "") As String

        Dim result As String = String.Empty
        Dim field As aoReportField
        Dim fieldName As String

        For Each field In Me

            ' A blank operator means the field has no active filter, so it adds nothing.
            If Not (String.IsNullOrWhiteSpace(CStr(field.Operator_Renamed)) OrElse CStr(field.FieldName) = spField) Then
                With field
                    If Not String.IsNullOrWhiteSpace(.FieldFormula) Then
                        ' Formula fields are filtered on the parenthesised expression instead of a
                        ' column name, and IsFormula is passed so BuildFilterLine uses the
                        ' expression as given.
                        fieldName = String.Format("({0})", .FieldFormula)
                    Else
                        fieldName = CStr(.FieldName)
                    End If
                    result = result & If(String.IsNullOrWhiteSpace(result), String.Empty, " AND ") & BuildFilterLine(fieldName, .DataType, CStr(.Operator_Renamed), CStr(.Criteria1), CType(Nlz(.Criteria2, ""), String), True, .OperatorIsNull, .FieldFormula <> "")
                    If Not String.IsNullOrWhiteSpace(.FieldFormula) Then
                        ' Removes any square brackets placed around the parenthesised formula
                        ' anywhere in the text built so far, so the expression stays valid SQL.
                        result = Replace(result, String.Format("[{0}]", fieldName), fieldName)
                    End If
                End With
            End If
            ' This runs even for fields skipped above; single quotes are doubled, so O'Hare goes
            ' into the literal as O''Hare.
            If field.IsDataField = NCDataTypes.NC_ReportDataField.Location AndAlso Not String.IsNullOrWhiteSpace(locationFilter) Then
                result = result & String.Format(" {0} [{1}] = '{2}' ", If(String.IsNullOrWhiteSpace(result), String.Empty, " AND "), field.FieldName, Replace(locationFilter, "'", "''"))
            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Returns a 2-D array with the item index in the second dimension, because ReDim Preserve can
    ''' only resize the last dimension; on error the result is the error text instead of an array.
    ''' </summary>
    Public Function BuildClauseArray(ByRef sClause As String) As Object
        On Error GoTo A1
        Dim varRet
        Dim oFld As aoReportField
        Dim i As Integer
        Dim sRet As String
        BuildClauseArray = Nothing
        i = 0
        Select Case sClause

            Case "HideControls"
                ' Pre-sizing to one column means the result is still an array when nothing
                ' matches, with one column of Nothing values.
                varRet = New Object(1, 0) {}
                For Each oFld In colmFields
                    If oFld.HideControl Then
                        ReDim Preserve varRet(1, i)
                        varRet(0, i) = oFld.Section
                        varRet(1, i) = oFld.FieldName
                        i = i + 1
                    End If
                Next
            Case "Select"
                varRet = New Object(2, 0) {}
                For Each oFld In Me
                    ReDim Preserve varRet(2, i)
                    varRet(0, i) = oFld.Section
                    ' Each column holds section, format (empty when the format is DBNull) and
                    ' field name.
                    varRet(1, i) = IIf(IsDBNull(oFld.FieldFormat), "", oFld.FieldFormat)
                    varRet(2, i) = oFld.FieldName
                    i = i + 1
                Next

            Case "Filters"
                varRet = New Object(1, 0) {}
                For Each oFld In Me
                    If Not oFld.Mandatory And oFld.DisplayFilter Then
                        ReDim Preserve varRet(1, i)
                        varRet(0, i) = oFld.DataType
                        varRet(1, i) = oFld.FieldName
                        i = i + 1
                    End If
                Next
            ' Unlike the other cases there is no pre-sized array, so varRet stays Nothing when no
            ' optional shown filter has an operator; each column pairs FilterOrder with display
            ' text from BuildFilterLine with bForSQL False.
            Case "AllFilters"
                For Each oFld In Me
                    With oFld
                        If Not .Mandatory And .DisplayFilter Then
                            If .Operator_Renamed <> "" Then
                                If i = 0 Then
                                    ReDim varRet(1, 0)
                                Else
                                    ReDim Preserve varRet(1, i)
                                End If
                                varRet(0, i) = .FilterOrder
                                varRet(1, i) = Me.BuildFilterLine(.FieldName, .DataType, .Operator_Renamed, .Criteria1, .Criteria2, False, .OperatorIsNull, False)
                                i = i + 1
                            End If
                        End If
                    End With
                Next
            Case "Unsorted"
                varRet = New Object(1, 0) {}
                For Each oFld In Me
                    If Not oFld.SortMandatory And oFld.SortOrder = 0 And oFld.DisplaySort = True Then
                        ReDim Preserve varRet(1, i)
                        varRet(0, i) = oFld.DisplayOrder
                        varRet(1, i) = oFld.FieldName
                        i = i + 1
                    End If
                Next
            Case "Sorted"
                ' Passing True leaves mandatory sorts out, so only sorts the user can change are
                ' returned.
                varRet = Me.BuildSortArray(True)
        End Select

        BuildClauseArray = varRet
A0:     oFld = Nothing
        Exit Function
A1:
        If sRet = "" Then sRet = "Error " & Err.Number & ": " & ErrorToString()
        BuildClauseArray = sRet
        GoTo A0
    End Function
    ''' <summary>
    ''' Passing False keeps mandatory sorts too, so the ORDER BY list covers every sorted field;
    ''' SortOrder 2 on B and 1 on A gives "[A],[B]", and no sorted fields gives "".
    ''' </summary>
    Public Function BuildSortString() As String
        On Error GoTo ErrHandler
        Dim varSort As Object = Nothing
        Dim i As Int16
        Dim lth As Int16
        Dim sTmp As String = ""
        varSort = Me.BuildSortArray(False)

        If IsArray(varSort) Then
            lth = UBound(varSort, 2)
            For i = 0 To lth
                sTmp = sTmp & ",[" & varSort(1, i) & "]"
            Next
        End If
        If sTmp <> "" Then sTmp = Mid(sTmp, 2)
        Return sTmp
ErrHandler:
        Return "Error: " & ErrorToString()

    End Function
    ''' <summary>
    ''' Uses the same FieldName key as GetFields, so adding a name that is already present raises an
    ''' error.
    ''' </summary>
    Public Sub Add(ByVal cFld As aoReportField)
        colmFields.Add(cFld, cFld.FieldName)
    End Sub
    ''' <summary>
    ''' A missing key raises an error inside Item, and the handler exits with Exists still at its
    ''' default of False.
    ''' </summary>
    Public Function Exists(ByRef vKey As Object) As Boolean
        On Error GoTo A1
        If TypeName(colmFields.Item(vKey)) <> "" Then Exists = True
A0:     Exit Function
A1:     GoTo A0
    End Function

    ''' <summary>
    ''' Gathers (SortOrder, FieldName) columns, with bForGrid dropping mandatory sorts, then orders
    ''' them by SortOrder ascending; it returns Nothing when no field is sorted.
    ''' </summary>
    Private Function BuildSortArray(ByRef bForGrid As Boolean) As Object
        Dim iTmp As Int16
        Dim ret As Object = Nothing
        Dim i As Int16
        Dim j As Int16
        Dim var As Object
        For Each oFld As aoReportField In Me
            If (bForGrid And Not oFld.SortMandatory And oFld.SortOrder <> 0) Or (Not bForGrid And oFld.SortOrder <> 0) Then
                ' iTmp starts at 0, so the first match allocates the array and later matches grow
                ' it with Preserve.
                If iTmp = 0 Then
                    ReDim ret(1, 0)
                Else
                    ReDim Preserve ret(1, iTmp)
                End If
                ret(1, iTmp) = oFld.FieldName
                'now insert in order of sort 
                ret(0, iTmp) = oFld.SortOrder
                iTmp = iTmp + 1
            End If
        Next
        If IsArray(ret) Then
            iTmp = UBound(ret, 2)
            ' For each slot i, a later column with a smaller order is swapped in: orders 3,1,2
            ' become 1,3,2 at i=0, then 1,2,3 at i=1.
            For i = 0 To iTmp - 1
                For j = i To iTmp
                    If CInt(ret(0, i)) > CInt(ret(0, j)) Then
                        var = ret(0, i)
                        ret(0, i) = ret(0, j)
                        ret(0, j) = var
                        var = ret(1, i)
                        ret(1, i) = ret(1, j)
                        ret(1, j) = var
                    End If
                Next j
            Next
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Splits a "|"-separated criterion and rejoins it with commas for IN lists; strings go through
    ''' FixString, and numeric lists keep blank or invariant-culture decimal items as they are, so
    ''' "1|2.5|x" keeps 1 and 2.5 and passes only x through FixString.
    ''' </summary>
    Private Function CreateFromString(ByRef strFrom As String, Optional ByRef sType As String = "String") As String
        Dim i As Int16
        Dim vnt As Object = Split(strFrom, "|")
        Dim lth As Int16 = UBound(vnt)
        If sType = "String" Then
            For i = 0 To lth
                vnt(i) = FixString(vnt(i), 0)
            Next
        Else
            Dim dVal As Decimal
            For i = 0 To lth
                If CStr(vnt(i)).Trim() <> "" AndAlso Not Decimal.TryParse(CStr(vnt(i)), NumberStyles.Float, CultureInfo.InvariantCulture, dVal) Then
                    vnt(i) = FixString(vnt(i), 0)
                End If
            Next
        End If
        Return Join(vnt, ",")
    End Function
    ''' <summary>
    ''' Builds one condition as SQL when bForSQL is True, or as readable text such as "Price Between
    ''' 1 and 5" otherwise; it returns "" when no case matches, for example an empty first
    ''' criterion.
    ''' </summary>
    Public Function BuildFilterLine(ByRef sFld As String, ByRef sType As String, ByRef sOp As String, ByRef sC1 As String, ByRef sC2 As String, Optional ByRef bForSQL As Boolean = True, Optional ByRef bOpNull As Boolean = False, Optional IsFormula As Boolean = False) As String
        Dim sC As String = ""
        Dim sCT As String = ""
        Dim sRet As String = ""
        Dim ipos As Long = 0
        Dim sTmp As String = ""
        If IsFormula Then
            sTmp = sFld
        Else
            sTmp = FixFieldForSQL(sFld)
        End If
        ' A "|" in the first criterion marks a value list, which later allows "<>" to become NOT
        ' IN.
        ipos = InStr(sC1, "|")
        Select Case sType
            Case "String"
                If bForSQL Then
                    If sOp = "LIKE" Then
                        ' Users type * as the wildcard; it is turned into SQL % only at the start
                        ' or end, so "*son" becomes "%son".
                        If Left(sC1, 1) = "*" Then sC1 = "%" & Mid(sC1, 2)
                        If Right(sC1, 1) = "*" Then sC1 = Left(sC1, Len(sC1) - 1) & "%"
                    End If
                    sC = CreateFromString(sC1)
                Else
                    sC = sC1
                End If
                If Not IsDBNull(sC2) Then
                    If bForSQL Then
                        sCT = CreateFromString(sC2)
                    Else
                        sCT = sC2
                    End If
                End If
            Case "Date"
                If bForSQL Then
                    sC = CType(FixField(sC1, NCDataTypes.NCFieldType.ncDatetime), String)
                Else
                    sC = sC1
                End If
                If Not IsDBNull(sC2) And sC2 <> "" Then
                    ' The upper bound is moved to the end of its day so that dates later on that
                    ' day are still included.
                    If bForSQL Then sCT = CType(FixField(CType(sC2 & " 11:59:59 PM", Object), NCDataTypes.NCFieldType.ncDatetime), String) Else sCT = sC2
                Else
                    ' For "=" with no second date, the upper bound is set to the end of the first
                    ' day; with a non-empty sC1 the SQL path then takes the BETWEEN branch, so "="
                    ' matches the whole day.
                    If sOp = "=" Then

                        sCT = CType(FixField(CType(sC1 & " 11:59:59 PM ", Object), NCDataTypes.NCFieldType.ncDatetime), String)
                    End If
                End If
            Case Else  'numeric
                If bForSQL Then
                    sC = CreateFromString(sC1, "")
                Else
                    sC = sC1
                End If
                If Not IsDBNull(sC2) Then
                    If bForSQL Then
                        sCT = CreateFromString(sC2, "")
                    Else
                        sCT = sC2
                    End If
                End If
        End Select
        'filter
        Select Case sOp
            Case "Select"
                If bForSQL Then
                    sRet = sTmp & " IN (" & sC & ")"
                Else
                    sRet = sFld & "(s) " & sC
                End If
            Case "LIKE"
                If bForSQL Then
                    sRet = sTmp & " LIKE " & sC
                Else
                    sRet = sFld & "(s) " & sC
                End If
            Case Else
                If bOpNull Then
                    If bForSQL Then
                        ' With the null option, "=" tests for NULL or empty and "<>" puts NOT in
                        ' front of the same test, ignoring the criteria.
                        sRet = IIf(sOp = "<>", "NOT ", "") & " ((" & sTmp & ") IS NULL " & " OR " & " (" & sTmp & "='' ))"
                    Else
                        sRet = sFld & " is blank"
                    End If
                Else
                    ' Date "=" in display mode is forced down this single-value path, so it reads
                    ' "Field = date" even though sCT holds an end-of-day value.
                    If (sC <> "" And (sCT = "" Or IsDBNull(sCT))) Or (sType = "Date" And sOp = "=" And Not bForSQL) Then
                        If bForSQL Then 'only 1 criteria

                            If (ipos = 0) Then
                                sRet = sTmp & " " & sOp & " " & sC
                            Else
                                If sOp = "<>" Then
                                    sRet = sTmp & " NOT IN (" & sC & ")"

                                Else
                                    sRet = sTmp & " " & sOp & " " & sC
                                End If
                            End If
                        Else
                            sRet = sFld & " " & sOp & " " & sC
                        End If

                    ElseIf sC <> "" And sCT <> "" Then
                        If bForSQL Then

                            If sType = "Date" Then

                                ' Style 102 tells CONVERT to read the date strings in yyyy.mm.dd
                                ' form.
                                sRet = sTmp & " BETWEEN CONVERT(DATETIME, " & sC & ", 102) AND CONVERT(DATETIME, " & sCT & ", 102) "
                            Else
                                sRet = sTmp & " BETWEEN " & sC & " AND " & sCT
                            End If
                        Else
                            sRet = sFld & " Between " & sC & " and " & sCT
                        End If
                    End If
                End If

        End Select

        Return sRet
    End Function


End Class
