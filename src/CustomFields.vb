' Holds the custom field definitions read from the reference tables and moves their values between
' data rows, data sets and objects that expose a CustomField indexer. Load runs one joined query,
' groups consecutive rows by field name into CustomField objects, and attaches each selection row
' to the field it belongs to. The fields live in a keyed Collection that almost every other member
' scans, filtering by table name. LoadValues, SaveValues, CloneCustomFields and CopyCustomFields
' copy values for one table's fields, while GetSaveSQL and GetSaveValuesOrFields build SQL text
' from the same fields. The collection starts empty, so the scans find nothing until Load or Add
' has filled it.
Imports System.Data.SqlClient

<Serializable()> _
Public Class CustomFields
  Private Const MODNAME As String = "CustomFields"

  ''' <summary>
  ''' Keyed by field name and indexed from 1. Every field added through Add gets this object as its
  ''' Parent.
  ''' </summary>
  Private m_Col As Collection
  Private m_IsLoaded As Boolean
  ''' <summary>
  ''' Holds the query result only while Load runs; Load sets it back to Nothing at the end.
  ''' </summary>
  Private ds As DataSet

  Friend Property IsLoaded() As Boolean
    Get
      Return m_IsLoaded
    End Get
    Set(ByVal value As Boolean)
      m_IsLoaded = value
    End Set
  End Property

  Public ReadOnly Property Items() As Collection
    Get
      Return m_Col
    End Get
  End Property
  ''' <summary>
  ''' NameIndex can be a field name key or a 1-based position, since Collection.Item accepts either.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal NameIndex As Object) As CustomField
    Get
      Item = m_Col.Item(NameIndex)
    End Get
  End Property
  Public ReadOnly Property Count() As Integer
    Get

      Count = m_Col.Count()
    End Get
  End Property
  ''' <summary>
  ''' Reading returns True at the first changed field. Setting pushes the same flag onto every
  ''' field, which Load uses to clear all flags after building them.
  ''' </summary>
  Public Property HasChanged() As Boolean
    Get
      For I As Integer = 1 To m_Col.Count
        Dim cf As CustomField = CType(Me.m_Col.Item(I), CustomField)
        If cf.HasChanged Then Return True
      Next
      Return False
    End Get
    Set(ByVal Value As Boolean)
      For I As Integer = 1 To m_Col.Count
        Dim cf As CustomField = CType(Me.m_Col.Item(I), CustomField)
        cf.HasChanged = Value
      Next
    End Set
  End Property
  Public ReadOnly Property QBHasChanged() As Boolean
    Get
      For Each cf As CustomField In m_Col
        Dim B As Boolean = cf.QBMappingUpdated
        If B Then Return True
      Next

      Return False
    End Get
  End Property

  ''' <summary>
  ''' Get returns the value from the first field of the table, or "" when no field matches. Set
  ''' writes to every field of that table, so after a set they all hold the same value.
  ''' </summary>
  Public Property FillFromTable(ByVal TableName As String) As String
    Get
      For Each cf As CustomField In m_Col
        If cf.TableName = TableName Then
          Return cf.FillFromTable
        End If
      Next
      Return ""
    End Get
    Set(ByVal Value As String)
      For Each cf As CustomField In m_Col
        If cf.TableName = TableName Then
          cf.FillFromTable = Value
        End If
      Next
    End Set
  End Property

  ''' <summary>
  ''' Reports the flag of the first field found for the table; Load copies these per-table values
  ''' onto each field from the joined table-definition columns.
  ''' </summary>
  Public ReadOnly Property IsSourceTable(ByVal TableName As String) As Boolean
    Get
      For Each cf As CustomField In m_Col
        If cf.TableName = TableName Then
          Return cf.IsSourceTable
        End If
      Next
    End Get
  End Property

  Public ReadOnly Property CopyFromType(ByVal TableName As String) As CustomField.CFCopyFromType
    Get
      For Each cf As CustomField In m_Col
        If cf.TableName = TableName Then
          Return cf.CopyFromType
        End If
      Next
    End Get
  End Property

  ''' <summary>
  ''' An empty TableName loads every table's fields, otherwise only that table's fields. The
  ''' parameter is always passed, but only the WHERE clause refers to it.
  ''' </summary>
  Public Sub Load(Optional ByVal TableName As String = "")

    Dim s As String
    Dim FieldName As String = ""
    Dim dal As New SQLHelper

    Dim cf As CustomField = Nothing
    Dim cfSelection As CustomFieldSelection

    ' Cleared first, so IsLoaded stays False if the query or a row conversion throws partway
    ' through.
    m_IsLoaded = False
    ' The LEFT OUTER JOIN yields one row per selection of a field, or a single row with null
    ' selection columns when the field has none.
    s = " SELECT  refCustomFieldTables.*, refCustomFields.*, refCustomFieldSelection.*, refNCFieldType.SQLType " & _
        " FROM         refCustomFields INNER JOIN " & _
              " refCustomFieldTables ON refCustomFields.NCTable = refCustomFieldTables.TableName INNER JOIN " & _
              " refNCFieldType ON refCustomFields.NCFieldTypeID = refNCFieldType.TypeID LEFT OUTER JOIN " & _
              " refCustomFieldSelection ON refCustomFields.NCField = refCustomFieldSelection.FieldName "
    If TableName <> "" Then
      s += "  WHERE NCTable = @TableName"
    End If
    ' Ordering by table and then TableId keeps each field's rows adjacent, which the grouping loop
    ' depends on.
    s += " ORDER BY refCustomFields.NCTable , "
    s += " refCustomFields.TableId"


    ds = dal.GetDataSet(s, Nothing, Nothing, New SqlParameter() {New SqlParameter("@TableName", TableName)}, True)

    If ds.Tables(0).Rows.Count > 0 Then
      ' Rows for fields a, a, b: row 0 creates a, row 1 only adds a second selection to a, and row
      ' 2 creates b.
      For I As Integer = 0 To ds.Tables(0).Rows.Count - 1
        'If the field isn't there and we are not on the same field name 
        'as the last select, we are dealing with a new field.  
        'otherwise, we are on the next selection for a particular field.
        If FieldName <> ds.Tables(0).Rows(I).Item("NCField") Then
          cf = New CustomField
          With cf
            .Parent = Me
            .ID = ds.Tables(0).Rows(I).Item("TableId")
            .name = ds.Tables(0).Rows(I).Item("NCField")
            .TableName = ds.Tables(0).Rows(I).Item("NCTable")
            .Caption = Nlz(ds.Tables(0).Rows(I)("QBField"), "")
            .DataType = CType(Nlz(ds.Tables(0).Rows(I)("NCFieldTypeID"), NCDataTypes.NCFieldType.ncString), NCDataTypes.NCFieldType)
            .IsSourceTable = CBool(Nlz(ds.Tables(0).Rows(I)("CanCopyFrom"), 0))
            .CopyFromType = CType(Nlz(ds.Tables(0).Rows(I)("FillType"), CustomField.CFCopyFromType.CF_Item), CustomField.CFCopyFromType)
            .FillFromTable = Nlz(ds.Tables(0).Rows(I)("AutoFillFrom"), "")
            ' These three columns are converted without a null fallback, so every row must hold
            ' values for them.
            .QBMappable = CBool(ds.Tables(0).Rows(I)("CanBeQBMapped"))
            .IsQBMapped = CBool(ds.Tables(0).Rows(I)("IsQBMapped"))
            .FieldSize = CInt(ds.Tables(0).Rows(I)("FieldSize"))
            .IsRequired = CBool(Nlz(ds.Tables(0).Rows(I)("IsRequired"), False))
          End With
          FieldName = ds.Tables(0).Rows(I).Item("NCField")
          ' The field name is the collection key, so a name that is already present makes
          ' Collection.Add raise an error.
          Add(cf)
        End If
        ' cf is the field created on this row or on an earlier row with the same name.
        If Not IsDBNull(ds.Tables(0).Rows(I).Item("SelectionName")) Then
          cfSelection = cf.Selections.Add(ds.Tables(0).Rows(I).Item("SelectionName"))
          With cfSelection
            .IsDefault = CBool(Nlz(ds.Tables(0).Rows(I)("IsDefault"), 0))
            .ID = CLng(Nlz(ds.Tables(0).Rows(I)("CFSID"), 0))
          End With
        End If
      Next I
    End If
    dal.CloseConnection()
    ' Gives a freshly loaded set no pending changes, so HasChanged reads False until a field is
    ' edited.
    Me.HasChanged = False
    m_IsLoaded = True


    ds = Nothing
    cf = Nothing

  End Sub

  ''' <summary>
  ''' Also sets Parent, so fields built elsewhere are tied to this collection.
  ''' </summary>
  Friend Sub Add(ByRef cf As CustomField)
    cf.Parent = Me
    m_Col.Add(cf, cf.name)
  End Sub
  Friend Sub Remove(ByRef name As String)
    m_Col.Remove(name)
  End Sub
  Private Sub Class_Initialize()
    m_Col = New Collection
  End Sub
  Public Sub New()
    Class_Initialize()
  End Sub
  ''' <summary>
  ''' Collection.Item throws for a missing key. The handler swallows the error and the function
  ''' returns its default False.
  ''' </summary>
  Public Function Exists(ByRef name As Object) As Boolean
    On Error GoTo ErrHandler
    Exists = (TypeName(m_Col.Item(name)) <> "")
ErrHandler:
  End Function
  'IDEA:  We may want to cast this from objects to Entity, and create a version for DataRow
  Public Sub LoadValues(ByRef ds As DataSet, ByRef TableName As String, ByRef obj As Object)  'need to handle multiple tables
    ' Reads only the first row of the first table. A null column leaves the object's value
    ' untouched.
    For I As Integer = 1 To m_Col.Count
      Dim cf As CustomField = CType(m_Col.Item(I), CustomField)
      If cf.TableName = TableName Then
        If RsFieldExists(ds, cf.name, 0, 0) Then
          If Not IsDBNull(ds.Tables(0).Rows(0)(cf.name)) Then
            obj.CustomField(cf.name) = Nlz(ds.Tables(0).Rows(0)(cf.name), "")
          End If
        End If
      End If
    Next
  End Sub
  ''' <summary>
  ''' Unlike the DataSet version, null columns are not skipped here; the value goes through Nlz with
  ''' "" as the fallback.
  ''' </summary>
  Public Sub LoadValues(ByRef dr As DataRow, ByRef TableName As String, ByRef obj As Object)  'need to handle multiple tables
    For I As Integer = 1 To m_Col.Count
      Dim cf As CustomField = CType(m_Col.Item(I), CustomField)
      If cf.TableName = TableName Then
        If RsFieldExists(dr, cf.name, 0, 0) Then
          obj.CustomField(cf.name) = Nlz(dr(cf.name), "")
        End If
      End If
    Next
  End Sub
  ''' <summary>
  ''' The caller chooses the table and row, which suits data sets with several result tables or
  ''' rows.
  ''' </summary>
  Public Sub LoadValues(ByRef ds As DataSet, ByVal TableIndex As Integer, ByVal RowIndex As Integer, ByRef TableName As String, ByRef obj As Object)
    Dim cf As New CustomField
    Dim dal As New cDAL
    For I As Integer = 1 To m_Col.Count
      cf = CType(m_Col.Item(I), CustomField)
      If cf.TableName = TableName Then
        If RsFieldExists(ds, cf.name, TableIndex, RowIndex) Then
          obj.CustomField(cf.name) = Nlz(ds.Tables(TableIndex).Rows(RowIndex)(cf.name), "")
        End If
      End If
    Next
  End Sub
  ''' <summary>
  ''' Matches by field name, so the source and target objects must both belong to TableName.
  ''' </summary>
  Public Sub CloneCustomFields(ByRef TableName As String, ByRef SourceObj As Object, ByRef TargetObj As Object)
    For Each cf As CustomField In m_Col
      If cf.TableName = TableName Then
        TargetObj.CustomField(cf.name) = SourceObj.CustomField(cf.name)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Matches fields across the two tables by Caption: a source field captioned Color fills the
  ''' target field captioned Color. Blank captions never match. SourceObj may be a DataRow, read by
  ''' column name, or an object with a CustomField indexer.
  ''' </summary>
  Public Sub CopyCustomFields(ByVal SourceTableName As String, ByRef SourceObj As Object, ByVal TargetTableName As String, ByRef TargetObj As Object)
    'naming convention is important in this routine

    Dim colSource As New Collection
    For Each cfSource As CustomField In m_Col
      If cfSource.TableName = SourceTableName Then
        colSource.Add(cfSource)
      End If
    Next
    For Each cfSource As CustomField In colSource
      For Each cfTarget As CustomField In m_Col
        If cfTarget.TableName = TargetTableName Then
          If cfSource.Caption <> "" AndAlso cfTarget.Caption = cfSource.Caption Then
            If TypeName(SourceObj) = "DataRow" Then
              If RsFieldExists(SourceObj, cfSource.name, 0, 0) Then
                TargetObj.CustomField(cfTarget.name) = Nlz(SourceObj(cfSource.name), "")
              End If
            Else
              TargetObj.CustomField(cfTarget.name) = SourceObj.CustomField(cfSource.name)
            End If
          End If
        End If
      Next
    Next

  End Sub


  ''' <summary>
  ''' Nothing and empty values are skipped, so the row keeps its existing column values instead of
  ''' being cleared.
  ''' </summary>
  Public Sub SaveValues(ByRef ds As DataSet, ByRef TableName As String, ByRef obj As Object)
    For Each cf As CustomField In m_Col
      If cf.TableName = TableName Then
        If obj.CustomField(cf.name) IsNot Nothing Then
          If obj.CustomField(cf.name).ToString <> "" Then
            ds.Tables(0).Rows(0).Item(cf.name) = obj.CustomField(cf.name)
          End If
        End If
      End If
    Next
  End Sub
  Public Sub SaveValues(ByRef ds As DataSet, ByVal TableIndex As Integer, ByVal RowIndex As Integer, ByRef TableName As String, ByRef obj As Object)
    For I As Integer = 1 To m_Col.Count
      Dim cf As CustomField = Me.m_Col.Item(I)

      If cf.TableName = TableName Then
        If obj.CustomField(cf.name) IsNot Nothing Then  'otherwise we shouldn't be setting the value
          If obj.CustomField(cf.name).ToString <> "" Then
            ds.Tables(TableIndex).Rows(RowIndex).Item(cf.name) = _
                      obj.CustomField(cf.name)
          End If
        End If
      End If
    Next
  End Sub
  Public Sub SaveValues(ByRef dRow As DataRow, ByRef TableName As String, ByRef obj As Object)
    For I As Integer = 1 To m_Col.Count
      Dim cf As CustomField = Me.m_Col.Item(I)
      If cf.TableName = TableName Then
        If obj.CustomField(cf.name) IsNot Nothing Then
          If obj.CustomField(cf.name).ToString <> "" Then
            dRow.Item(cf.name) = obj.CustomField(cf.name)
          End If
        End If
      End If
    Next
  End Sub
  ''' <summary>
  ''' With bFieldOnly it returns only the name=value pairs, padded with spaces. Otherwise it returns
  ''' a full UPDATE whose WHERE clause pairs IDFields(i) with EntityIDs(i) for each index, joined by
  ''' AND, so both arrays need the same bounds.
  ''' </summary>
  Friend Function GetSaveSQL(ByRef TableName As String, ByRef obj As Object, _
              Optional ByRef IDFields As Object = Nothing, Optional ByRef EntityIDs As Object = Nothing, _
              Optional ByRef bFieldOnly As Boolean = False) As String
    Dim ret As String = ""
    Dim l As Short
    If Not bFieldOnly Then ret = "UPDATE " & TableName & " SET "
    For Each cf As CustomField In m_Col
      If cf.TableName = TableName Then
        ret &= cf.name & "=" & FixField(obj.CustomField(cf.name), NCDataTypes.NCFieldType.ncString) & ","

      End If
    Next
    If bFieldOnly Then
      ' Left trims the trailing comma left by the loop.
      Return "  " & Left(ret, Len(ret) - 1) & "  "
    Else
      ret = Left(ret, Len(ret) - 1) & " WHERE "

      'this is where we will handle the multiple ID fields
      For l = 0 To UBound(IDFields)
        If l <> 0 Then ret &= " AND "
        ret &= IDFields(l) & "=" & EntityIDs(l)
      Next
      Return ret & ";"
    End If
  End Function
  ''' <summary>
  ''' bValues True gives the values, formatted by each field's DataType; False gives the column
  ''' names. Both use the same field order, so the two lists line up position by position.
  ''' </summary>
  Friend Function GetSaveValuesOrFields(ByRef TableName As String, ByRef obj As Object, _
                        Optional ByRef bValues As Boolean = True) As String
    'Notes - returns a string of field values or field names
    Dim s As String = ""
    For I As Integer = 1 To Me.Count()
      Dim cf As CustomField = Me.m_Col.Item(I)
      If cf.TableName = TableName Then
        If bValues Then
          s &= "," & FixField(obj.CustomField(cf.name), cf.DataType)
        Else
          s &= "," & cf.name
        End If
      End If
    Next
    ' Mid from position 2 drops the leading comma; an empty string stays "".
    Return Mid(s, 2)   ' chop leading comma
  End Function
  ''' <summary>
  ''' TableName is not used. Returns Nothing when colValues is Nothing or lacks the key.
  ''' </summary>
  Public Function GetValue(ByRef colValues As Collection, _
                           ByRef FieldName As String, _
                           ByRef TableName As String) As Object
    If Not colValues Is Nothing AndAlso colValues.Contains(FieldName) Then
      Return colValues(FieldName)
    End If
  End Function
  ''' <summary>
  ''' A Collection item can't be replaced in place, so an existing key is removed and re-added,
  ''' which moves that value to the end of the collection.
  ''' </summary>
  Public Function SetValue(ByRef colValues As Collection, _
                           ByRef FieldName As String, _
                           ByRef TableName As String, _
                           ByRef value As Object) As Boolean
    If colValues.Count > 0 AndAlso colValues.Contains(FieldName) Then
      colValues.Remove(FieldName)
    End If
    colValues.Add(value, FieldName)
    Return True
    '   At the moment we are just doing remove/add to update value.
  End Function

  ''' <summary>
  ''' Only fields with a non-blank caption count as defined, the same test
  ''' GetUsedCustomFieldsForTable applies.
  ''' </summary>
  Public Function TableHasCustomFieldsDefined(ByRef TableName As String) As Boolean
    For Each cf As CustomField In m_Col
      If cf.TableName = TableName And cf.Caption <> "" Then
        Return True   'breaks out of loop
      End If
    Next
    Return False
  End Function

  ''' <summary>
  ''' Returns a new unkeyed collection in load order; fields with blank captions are left out.
  ''' </summary>
  Public Function GetUsedCustomFieldsForTable(ByVal TableName As String) As Collection
    'return all customfields for table who's caption is not blank
    Dim col As New Collection
    For Each cf As CustomField In m_Col
      If cf.TableName = TableName And cf.Caption <> "" Then
        col.Add(cf)
      End If
    Next
    Return col

  End Function

End Class
