Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.HttpServerUtility
Imports ActiveReports.Document
Imports System.Reflection


''' <summary>
''' Maps database rows onto object properties and object properties back into SQL text by
''' reflection, matching property names to column names. On the read side,
''' PopulateObjectFromDataReader picks the writable public properties that have a matching reader
''' column and fills each one through GetPropertyValueFromDataReader, which uses FixDBNullValue to
''' substitute a default for each type when the value is null. On the write side, SaveObject chooses
''' insert or update by whether the id property is 0 and builds the statement with
''' BuildInsertStatement or BuildUpdateStatement. Both builders render each value as a SQL literal
''' through GetFixedValue. SaveObject, DeleteObject and IsUnique finish with HandleCloseConnection,
''' which leaves the connection open while the helper reports a transaction. GetSQLforSubLevel
''' separately builds a recursive query that lists a parent/child table as a tree.
''' </summary>
Public Module modSharedDBFunctions

    ''' <summary>
    ''' adds values from a datareader to a objects properties
    ''' </summary>
    Public Function PopulateObjectFromDataReader(ByVal obj As Object, ByVal dr As IDataReader)
        Dim props() As PropertyInfo = Nothing
        ' GetFlags(True) limits the match to public instance properties, including inherited ones.
        props = obj.GetType().GetProperties(GetFlags(True))

        ' The column names come from the reader's schema table, so matching follows whatever the
        ' query selected. The query is deferred, so the schema rows are scanned again for each
        ' property.
        Dim cols = From x In dr.GetSchemaTable().Rows.Cast(Of DataRow)() Select ColumnName = x("ColumnName").ToString()
        For Each prop As PropertyInfo In props

            ' Names match case-insensitively. A property with no matching column, or with no
            ' setter, keeps its current value.
            If (cols.Contains(prop.Name, StringComparer.CurrentCultureIgnoreCase) AndAlso prop.CanWrite) Then

                Dim obekt = GetPropertyValueFromDataReader(prop.PropertyType, prop.Name, dr)
                prop.SetValue(obj, obekt, Nothing)

            End If
        Next
        ' The same instance that was passed in is returned, now filled.
        Return obj
    End Function

    ''' <summary>
    ''' Reads one column by name and shapes it for the property type. DBNull or empty values become
    ''' "" for String, DateTime.MinValue for DateTime, Guid.Empty for Guid and Nothing for every
    ''' other type.
    ''' </summary>
    Public Function GetPropertyValueFromDataReader(ByVal fldtype As Type, ByVal fldname As String, ByVal dr As IDataReader) As Object
        Dim ret As Object = Nothing
        If fldtype Is GetType(String) Then
            ret = FixDBNullValue(dr(fldname), "")
        ElseIf fldtype Is GetType(DateTime) Then
            ret = FixDBNullValue(dr(fldname), DateTime.MinValue)
        ElseIf fldtype Is GetType(Object) Then
            ret = FixDBNullValue(dr(fldname), Nothing)
        ElseIf fldtype Is GetType(Integer) Then
            ret = FixDBNullValue(dr(fldname), Nothing)
        ElseIf fldtype Is GetType(Guid) Then
            Dim guidVal As Object = FixDBNullValue(dr(fldname), Nothing)
            ' FixDBNullValue hands a Guid back as a string, so it is parsed again here. Text that
            ' is not a Guid makes the Guid constructor throw.
            ret = If(guidVal Is Nothing, Guid.Empty, New Guid(guidVal.ToString()))
        ElseIf fldtype Is GetType(Boolean) Then
            Dim wasInDb As Boolean
            ' TryParse accepts "True" or "False" in any case. For a column like "1", the parse
            ' fails and the fallback compares with "1": "1" gives True, and "0" or DBNull gives
            ' False.
            If Boolean.TryParse(Convert.ToString(dr(fldname)), wasInDb) Then
                ret = wasInDb
            Else
                ret = CBool(FixDBNullValue(dr(fldname), Nothing) = "1")
            End If

        Else
            ret = FixDBNullValue(dr(fldname), Nothing)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Returns RetVal for DBNull or empty values; Guid values are returned as strings
    ''' </summary>
    Public Function FixDBNullValue(ByVal OrigVal As Object, ByVal RetVal As Object) As Object
        ' DBNull and any value whose ToString is empty both yield RetVal, so an empty string
        ' column is treated like a null one.
        If Convert.IsDBNull(OrigVal) Then
            Return RetVal
        End If
        If String.IsNullOrEmpty(OrigVal.ToString) Then
            Return RetVal
        End If

        ' Guids come back as strings, so callers that need a Guid must convert the value back.
        If OrigVal.GetType Is GetType(Guid) Then
            Return OrigVal.ToString
        End If

        Return OrigVal
    End Function

    ''' <summary>
    ''' checks if the requested property exists using reflection 
    ''' </summary>
    Public Function IsProperty(ByVal obj As Object, ByVal propertyName As String) As Boolean
        Dim type As Type = obj.GetType()
        ' The lookup has no IgnoreCase flag, so the property name must match exactly. The result
        ' is False when the type has no such public property.
        Dim property1 As PropertyInfo = type.GetProperty(propertyName, GetFlags)
        Dim ret As Boolean = (property1 IsNot Nothing)
        Return ret
    End Function

    ''' <summary>
    ''' function returns flags for finding public or private properties or fields
    ''' </summary>
    Public Function GetFlags(Optional ByVal publicOnly As Boolean = True) As BindingFlags
        ' With publicOnly False, non-public instance properties are included as well.
        If (publicOnly = True) Then
            Return BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.FlattenHierarchy
        End If
        Return BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.FlattenHierarchy
    End Function


    ''' <summary>
    ''' Builds a recursive CTE. The anchor rows are those with a null parentid, and each step joins
    ''' children to rows already found, so the table needs a ParentId column. It also needs IsActive
    ''' and RecycleBinId columns when the matching flags are set. The row whose key equals
    ''' idToExlcude is skipped, and because recursion only follows rows already in the result, its
    ''' descendants drop out too.
    ''' </summary>
    Public Function GetSQLforSubLevel(ByVal tablename As String, ByVal pkName As String, ByVal lookupField As String, ByVal filter As String, ByVal hasIsActive As Boolean, ByVal hasRecycleBin As Boolean, ByVal idToExlcude As Integer) As String
        Dim isactiveFilter As String = ""
        Dim recycleBinFilter As String = ""

        ' Both flags give "IsActive=1 AND not RecycleBinId is null". Only hasRecycleBin gives the
        ' recycle-bin clause alone. Neither flag gives an empty filter, and every row then reports
        ' IsActive 1.
        If hasIsActive = True Then isactiveFilter = "IsActive=1 "
        If hasRecycleBin = True Then recycleBinFilter = " not RecycleBinId is null "
        If isactiveFilter.Length > 0 AndAlso recycleBinFilter.Length > 0 Then

            isactiveFilter = isactiveFilter & " AND " & recycleBinFilter
        ElseIf isactiveFilter.Length = 0 AndAlso recycleBinFilter.Length > 0 Then

            isactiveFilter = recycleBinFilter

        End If

        ' Lineage joins the display values with '/', e.g. root "A" then child "B" gives "A/B/" at
        ' SubLevel 1, and sorting by it lists each subtree under its parent. FatherId carries the
        ' root's key down the tree. A child is active only when its own filter holds and its
        ' parent's computed IsActive is 1, so an inactive node marks its whole subtree inactive.
        ' The Replace calls qualify the filter columns with T for the join, and
        ' T.pkName<>T.ParentId stops a self-referencing row from recursing on itself. The filter
        ' is appended to both halves, so it must be valid in each.
        Dim Sql As String = " declare @id int " & _
                            " set @id = " & idToExlcude & _
                            " ;WITH parent" & _
                            " (Id,DisplayName,ParentId,FatherId,SubLevel,Lineage,IsActive)" & _
                            " as" & _
                            " (" & _
                            " select " & pkName & " , " & lookupField & " ," & _
                            " parentid," & _
                            pkName & " as fatherid," & _
                            " 0," & _
                            " cast(" & lookupField & " + '/' as nvarchar(max))," & _
                            IIf(isactiveFilter.Length = 0, " 1 ", "cast( case when " & isactiveFilter & " then 1 else 0 end as bit)") & _
                            " as IsActive " & _
                            " from " & tablename & " where " & pkName & " <> @id and parentid is null " & _
                            IIf(filter.Length = 0, "", " and ") & filter & _
                            " union all" & _
                            " select T." & pkName & " ," & _
                            " T." & lookupField & "," & _
                            " T.ParentId," & _
                            " P.fatherid," & _
                            " P.sublevel+1," & _
                            " P.lineage  +" & lookupField & "  + '/', " & _
                            IIf(isactiveFilter.Length = 0, " 1 ", "cast (case when " & isactiveFilter.Replace("IsActive=", "T.IsActive=").Replace("RecycleBinId", "T.RecycleBinId") & " AND P.IsActive=1 then 1 else 0 end as bit)") & _
                            " as IsActive " & _
                            " from " & tablename & " T" & _
                            " inner join parent P on P.id=T.ParentId" & _
                            " where T." & pkName & "<>T.ParentId and " & pkName & " <> @id " & IIf(filter.Length = 0, "", " and ") & filter & " )" & _
                            " select * from parent order by lineage"

        Return Sql
    End Function

    ''' <summary>
    ''' saves changes to a table via reflection.  Properties must match table fields
    ''' </summary>
    ''' <param name="minIdColValue">setting this optional value to 0 or greater assumes you are not using identify field.</param>
    ''' <param name="uniqueIndexColumns">Enter column names to specify unique constraint.  Prevents duplicate insery</param>
    ''' <param name="excludeColumns">Enter column names to skip when building insert or update sql statement</param>
    ''' <param name="Conn">Pass an existing SQLConnection So you may use the same transaction across multiple commands. If this value Is nothing, the connection will auto close.</param>
    ''' <param name="Tran">Pass an existing SQLTransaction So you may use the same across multiple commands. If this value Is nothing, the transaction will autocommit.</param>
    Public Function SaveObject(ByVal db As SQLHelper, ByVal obj As Object, ByVal tablename As String, ByVal IdCol As String, Optional ByVal minIdColValue As Integer = 0, Optional ByVal uniqueIndexColumns As System.Collections.Generic.List(Of String) = Nothing, Optional ByVal excludeColumns As System.Collections.Generic.List(Of String) = Nothing, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Tran As SqlTransaction = Nothing) As Integer


        ' The id property must exist under exactly the name IdCol. A value of 0 means a new
        ' record.
        Dim id As Integer = System.Convert.ToInt32(obj.GetType().GetProperty(IdCol).GetValue(obj, Nothing))


        Try

            If id = 0 Then
                Dim SqlExec As String = BuildInsertStatement(obj, tablename, IdCol, minIdColValue, excludeColumns)

                ' When the id is written explicitly, @@IDENTITY cannot report it, so the highest
                ' id is read back instead. Any uniqueIndexColumns narrow that read to the row just
                ' saved, e.g. {"Code"} adds "WHERE Code=<literal>" before "ORDER BY Id DESC".
                If minIdColValue <> 0 Then
                    SqlExec &= vbCrLf & " SELECT TOP 1 " & IdCol & " FROM " & tablename

                    Dim sqlUpdate As String = ""

                    For Each propertyName As String In If(uniqueIndexColumns, New System.Collections.Generic.List(Of String))
                        ' Each name in uniqueIndexColumns must be an exact property name on the
                        ' object.
                        Dim p As PropertyInfo = obj.GetType().GetProperty(propertyName)

                        sqlUpdate += IIf(sqlUpdate.Length > 0, " AND ", " WHERE ") & propertyName & "=" & GetFixedValue(p, p.GetValue(obj, Nothing))
                    Next

                    SqlExec &= sqlUpdate & " ORDER BY " & IdCol & " DESC "

                Else
                    ' With minIdColValue 0, the table is expected to have an identity column, and
                    ' the new key is read back in the same batch.
                    SqlExec &= vbCrLf & "SELECT @@IDENTITY"
                End If


                ' The insert and the read-back run as one command, and the returned scalar becomes
                ' the id.
                id = System.Convert.ToInt32(db.ExecScalar(SqlExec, Conn, Tran, Nothing))

            Else

                ' An update leaves id unchanged, so the caller gets back the id it passed in.
                Dim SqlExec As String = BuildUpdateStatement(obj, tablename, IdCol, excludeColumns)

                db.ExecScalar(SqlExec, Conn, Tran, Nothing)

            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' This runs after failures too, so a connection the helper opened is closed unless a
            ' transaction is active.
            HandleCloseConnection(db)
        End Try

        Return id

    End Function

    ''' <summary>
    ''' Each writable, non-excluded property becomes a column named after the property. For the id
    ''' column, minIdColValue 0 omits it, -1 writes the object's current value, and any other value
    ''' writes a subquery. For example, with 1000 and a current maximum of 57 the subquery gives
    ''' 1000, and with a maximum of 1200 it gives 1201.
    ''' </summary>
    Private Function BuildInsertStatement(ByVal obj As Object, ByVal tablename As String, ByVal idCol As String, Optional ByVal minIdColValue As Integer = 0, Optional ByVal excludeColumns As System.Collections.Generic.List(Of String) = Nothing) As String

        Dim sqlColNames As String = String.Empty
        Dim sqlValues As String = String.Empty


        Dim fi() As PropertyInfo = Nothing
        fi = obj.GetType().GetProperties(GetFlags)

        For Each f As PropertyInfo In fi
            Dim fType As Type = f.PropertyType
            ' The exclusion check is case-sensitive, while the id comparison below ignores case.
            If f.CanWrite = True AndAlso (excludeColumns Is Nothing OrElse (excludeColumns IsNot Nothing AndAlso Not excludeColumns.Contains(f.Name))) Then
                If idCol.ToLower = f.Name.ToLower Then
                    If minIdColValue <> 0 Then
                        sqlColNames += IIf(sqlColNames.Length > 0, ",", " ") & f.Name
                        If minIdColValue = -1 Then
                            sqlValues += IIf(sqlValues.Length > 0, ",", " ") & GetFixedValue(f, f.GetValue(obj, Nothing))
                        Else
                            sqlValues += IIf(sqlValues.Length > 0, ",", " ") & "(SELECT CASE WHEN MAX(" & idCol & ") IS NULL OR MAX(" & idCol & ") < " & minIdColValue & " THEN " & minIdColValue & " ELSE MAX(" & idCol & ") +1 END FROM " & tablename & ")"
                        End If

                    End If
                Else
                    sqlColNames += IIf(sqlColNames.Length > 0, ",", " ") & f.Name
                    sqlValues += IIf(sqlValues.Length > 0, ",", " ") & GetFixedValue(f, f.GetValue(obj, Nothing))
                End If

            End If
        Next

        Dim sqlInsert As String = " INSERT INTO " & tablename & " ( " & sqlColNames & ")" & vbCrLf & " VALUES (" & sqlValues & ")"
        Return sqlInsert
    End Function

    Public Sub HandleCloseConnection(ByVal db As SQLHelper)
        If db IsNot Nothing AndAlso Not db.HasTransaction Then
            db.CloseConnection()
        End If
    End Sub

    ''' <summary>
    ''' Turns one property value into SQL literal text, and the checks run in order. Nothing becomes
    ''' NULL. Enums are written as their numeric value via Short, so the value must fit that range.
    ''' Strings go through FixString.
    ''' </summary>
    Private Function GetFixedValue(ByVal p As PropertyInfo, ByVal value As Object) As String
        If value Is Nothing Then Return "NULL"

        If p.PropertyType.IsEnum Then Return Convert.ToString((CType(value, Short)))


        If p.PropertyType Is GetType(String) Then

            Return FixString(Convert.ToString(value), 0)
        End If

        ' Integer, Short or Byte properties whose names end in "id" go through mZTN, and NULL is
        ' written when it yields DBNull.
        If p.Name.ToLower.EndsWith("id") AndAlso (p.PropertyType Is GetType(Integer) OrElse p.PropertyType Is GetType(Short) OrElse p.PropertyType Is GetType(Byte)) Then
            Dim returnsDB As Boolean = False
            Dim wasDB As Object = Nothing
            Dim tempznt As Object = mZTN(value, returnsDB, wasDB)
            If IsDBNull(tempznt) Then
                Return "NULL"
            Else
                Return Convert.ToString(value)
            End If
        End If

        ' The type is matched by name, so DateTime values go through FixField as datetimes.
        If value.GetType.Name = GetType(DateTime).Name Then
            Dim wasdb As Object = Convert.ToDateTime(value)
            Return FixField(wasdb, NCDataTypes.NCFieldType.ncDatetime)

        End If

        If p.PropertyType Is GetType(Boolean) Then

            Dim wasdb As Object = Convert.ToBoolean(value)

            Return FixField(wasdb, NCDataTypes.NCFieldType.ncYesNo)
        End If


        ' Guid and Char values are quoted like strings. Any other type falls through to plain
        ' ToString.
        If TypeOf value Is Guid OrElse TypeOf value Is Char Then Return FixString(value.ToString, 0)

        Return value.ToString
    End Function

    ''' <summary>
    ''' The id property supplies the WHERE clause and every other writable, non-excluded property
    ''' goes into SET, e.g. "UPDATE T SET Name=&lt;literal&gt; WHERE Id=5". Unlike the insert
    ''' builder, the id column is never subject to excludeColumns.
    ''' </summary>
    Private Function BuildUpdateStatement(ByVal obj As Object, ByVal tablename As String, ByVal idCol As String, Optional ByVal excludeColumns As System.Collections.Generic.List(Of String) = Nothing) As String
        Dim sqlUDateColsExprsn As String = String.Empty
        Dim sqlUpdate As String = String.Empty


        Dim fi() As PropertyInfo = Nothing
        fi = obj.GetType().GetProperties(GetFlags)

        For Each f As PropertyInfo In fi
            Dim fType As Type = f.PropertyType
            If f.CanWrite = True Then
                If idCol.ToLower = f.Name.ToLower Then
                    sqlUpdate += IIf(sqlUpdate.Length > 0, " AND ", " ") & f.Name & "=" & GetFixedValue(f, f.GetValue(obj, Nothing))
                ElseIf excludeColumns Is Nothing OrElse (excludeColumns IsNot Nothing AndAlso Not excludeColumns.Contains(f.Name)) Then
                    sqlUDateColsExprsn += IIf(sqlUDateColsExprsn.Length > 0, ",", " ") & f.Name & "=" & GetFixedValue(f, f.GetValue(obj, Nothing))
                End If
            End If
        Next
        Dim sqlInsert As String = "UPDATE " & tablename & " SET " & sqlUDateColsExprsn & " WHERE " & sqlUpdate

        Return sqlInsert
    End Function


    ''' <summary>
    ''' Counts rows with this id whose date field is at or before lastmodifieddate. A count of 0
    ''' gives False and any other count gives True, meaning the stored row was not changed later.
    ''' </summary>
    Private Function CheckConcurrency(ByVal db As SQLHelper, ByVal tablename As String, ByVal idCol As String, ByVal idValue As Integer, ByVal lastmodifieddate As DateTime, Optional ByVal datefield As String = "lastmodifieddatetime") As Boolean
        Dim sql1 As String = " SELECT COUNT(*) FROM " & tablename & " WHERE " & datefield & "<= "
        Dim sql As String = sql1 & FixField(lastmodifieddate, NCDataTypes.NCFieldType.ncDatetime) & " and " & idCol & "=" & idValue
        Dim Result As Boolean = Convert.ToBoolean(db.ExecScalar(sql))
        Return Result

    End Function

    ''' <summary>
    ''' deletes a record from the tablename
    ''' </summary>
    ''' <param name="Conn">Pass an existing SQLConnection So you may use the same transaction across multiple commands. If this value Is nothing, the connection will auto close.</param>
    ''' <param name="Tran">Pass an existing SQLTransaction So you may use the same across multiple commands. If this value Is nothing, the transaction will autocommit.</param>
    Public Sub DeleteObject(ByVal db As SQLHelper, ByVal id As Integer, ByVal tablename As String, ByVal IdCol As String, Optional Conn As SqlConnection = Nothing, Optional Tran As SqlTransaction = Nothing)
        Try
            ' The row is matched on IdCol equal to id. Passing Conn and Tran lets the delete join
            ' an existing transaction.
            Dim SqlDelete As String = "delete from " & tablename & " where " & IdCol & "=" & id
            db.ExecScalar(SqlDelete, Conn, Tran, Nothing)
        Catch ex As Exception
            Throw ex
        Finally
            HandleCloseConnection(db)
        End Try

    End Sub

    ''' <summary>
    ''' Counts other rows, those whose key differs from recordId, that hold the same value. Zero
    ''' matches means the value is unique. Each call creates its own SQLHelper.
    ''' </summary>
    Public Function IsUnique(ByVal TableName As String, ByVal FldNameToCheck As String, ByVal PkName As String, ByVal recordId As Integer, ByVal value As String) As Boolean
        Dim sql As String = " select count(*) from " & TableName & " where " & FldNameToCheck & "=" & FixString(value, 0) & " and " & PkName & " <> " & recordId

        Dim db As SQLHelper = Nothing
        Dim ret As Boolean = True
        Try

            db = New SQLHelper

            Dim obj As Object = db.ExecScalar(sql)

            'if has rows then not unique.  zero is is unique for now
            ret = Not Convert.ToBoolean(obj)


        Catch ex As Exception
            ' A plain Throw keeps the original stack, and the Finally block still closes the
            ' connection.
            Throw
        Finally
            HandleCloseConnection(db)
        End Try


        Return ret

    End Function


End Module
