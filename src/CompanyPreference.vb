' Caches the CompanyPreference table as a DataSet of name/value rows and answers lookups by
' preference name. It converts those values to strings, integers or flags, using fallbacks the
' caller supplies. Load reads the whole table and then derives number format strings for cost,
' quantity, price, sales-order quantity and kit quantity. SetValue writes one row through an
' upsert and then reloads, so the cache and the formats follow every write.
Imports PriteNex.Constants
Imports PriteNex.SessionVariables

''' <summary>
''' Retrieves global preferences like [QtyDecimal] and decimal formats from CompanyPreference;
''' Provides [Value] property for obtain custom preference;
''' </summary>
<Serializable(), System.Runtime.InteropServices.ProgId("CompanyPreference_NET.CompanyPreference")> _
Public Class CompanyPreference
    Const MODNAME As String = "CompanyPreference"

    ''' <summary>
    ''' Format strings set by UpdateDecimals on each Load; they stay Nothing until the first Load
    ''' runs.
    ''' </summary>
    Public DECIMAL_Qty As String
    Public DECIMAL_Cost As String
    Public DECIMAL_Price As String
    Public DECIMAL_SOQty As String
    Public DECIMAL_KitQty As String
    Public DECIMAL_Amt As String

    ''' <summary>
    ''' Rows with PreferenceName and PreferenceValue columns, either passed to the constructor or
    ''' filled by Load.
    ''' </summary>
    Private ds As DataSet
    ''' <summary>
    ''' True only while Load derives the format strings, so that reads made during that step use the
    ''' current set instead of re-entering Load.
    ''' </summary>
    <NonSerialized()> Private loading As Boolean

    Sub New(ByVal ds As DataSet)
        Me.ds = ds
    End Sub

    Sub New()

    End Sub

    Public Sub Load()
        With New SQLHelper
            ds = .GetDataSet("SELECT * FROM CompanyPreference")
            .CloseConnection()
        End With
        loading = True
        Try
            UpdateDecimals()
        Finally
            loading = False
        End Try
    End Sub

    ''' <summary>
    ''' Default indexer, so pref("X") works; the raw value and the IsNullValue fallback are both
    ''' passed to Nlz.
    ''' </summary>
    Default Public ReadOnly Property GetValue(PrefName As String, Optional ByVal IsNullValue As Object = "") As Object
        Get
            Return Nlz(Value(PrefName), IsNullValue)
        End Get
    End Property

    Public ReadOnly Property Value(PrefName As String) As Object
        Get
            ' Loads on first use. This is skipped during Load because UpdateDecimals reads through
            ' here and, with an empty table, would otherwise call Load again without end.
            If Not loading AndAlso Not DsTableHasRows(ds) Then Load()
            ' Only the first matching row is returned; when no row matches, the result is
            ' DBNull.Value.
            For Each dr As DataRow In ds.Tables(0).Select("PreferenceName = '" & PrefName & "'")
                Return dr("PreferenceValue")
            Next
            Return DBNull.Value
        End Get
    End Property

    Public Sub SetValue(PrefName As String, Value As String, Optional ByVal IsNullValue As String = "")
        Const sql As String = "IF EXISTS(SELECT * FROM [dbo].[CompanyPreference] WHERE PreferenceName = @PreferenceName) " & _
                              "BEGIN UPDATE [dbo].[CompanyPreference] SET PreferenceValue = @PreferenceValue WHERE PreferenceName = @PreferenceName END " & _
                              "ELSE " & _
                              "INSERT INTO [dbo].[CompanyPreference]" & _
                              "([PreferenceName],[PreferenceValue],[ShowDialog],[DateTimeModified])" & _
                              "VALUES" & _
                              "(@PreferenceName,@PreferenceValue,0,GETDATE())"
        Using helper = New SQLHelper
            helper.ExecNonQuery(sql, New Dictionary(Of String, Object) From {
                {"@PreferenceName", PrefName},
                {"@PreferenceValue", Value}})
        End Using
        ' Reloads the whole table so that Value and the DECIMAL_ fields reflect the value just
        ' written.
        Load()
    End Sub

    Public Function GetBooleanValue(PrefName As String, Optional ByVal IsNullValue As Boolean = False) As Boolean
        If Me.GetValue(PrefName, IsNullValue) = "1" Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetStringValue(PrefName As String, Optional ByVal IsNullValue As String = "") As String
        Return Me.GetValue(PrefName, IsNullValue).ToString()
    End Function

    Public Function GetIntegerValue(PrefName As String, Optional ByVal IsNullValue As Integer = 0) As Integer
        Dim result As Integer
        ' A stored value that is not an integer, e.g. "2.5", makes this return IsNullValue.
        If Integer.TryParse(Me.GetValue(PrefName, IsNullValue).ToString(), result) Then
            Return result
        Else
            Return IsNullValue
        End If
    End Function

    Private Sub UpdateDecimals()
        ' Each setting gives the count of zeros after the point, with 2 passed as the fallback;
        ' for example, CostDecimal 3 gives "###0.000".
        DECIMAL_Cost = "###0." & New String("0"c, CInt(Me.GetValue("CostDecimal", 2)))
        DECIMAL_Qty = "###0." & New String("0"c, CInt(Me.GetValue("QtyDecimal", 2)))
        DECIMAL_Price = "###0." & New String("0"c, CInt(Me.GetValue("PriceDecimal", 2)))

        ' SOQtyDecimal stored as "-1", or reaching the "-1" fallback, copies the quantity format.
        ' Otherwise thousands separators are used, e.g. 1 gives "#,##0.0".
        If Me.GetValue("SOQtyDecimal", "-1") = "-1" Then DECIMAL_SOQty = DECIMAL_Qty _
        Else DECIMAL_SOQty = "#,##0." & New String("0"c, CInt(Me.GetValue("SOQtyDecimal", 2)))

        ' Kit quantity inherits the sales-order format in the same way.
        If Me.GetValue("KitQtyDecimal", "-1") = "-1" Then DECIMAL_KitQty = DECIMAL_SOQty _
        Else DECIMAL_KitQty = "#,##0." & New String("0"c, CInt(Me.GetValue("KitQtyDecimal", 2)))
        DECIMAL_Amt = "###0.00"

        ' Zero decimals leaves a trailing point, e.g. QtyDecimal 0 gives "###0.", which is cut to
        ' "###0".
        If DECIMAL_Qty = "###0." Then DECIMAL_Qty = "###0"
        If DECIMAL_Cost = "###0." Then DECIMAL_Cost = "###0"
        If DECIMAL_Price = "###0." Then DECIMAL_Price = "###0"

        ' These are needed on their own because SOQty and KitQty may have copied the untrimmed
        ' quantity format before the trims above.
        If DECIMAL_SOQty = "###0." Then DECIMAL_SOQty = "###0"
        If DECIMAL_KitQty = "###0." Then DECIMAL_KitQty = "###0"
        If DECIMAL_SOQty = "#,##0." Then DECIMAL_SOQty = "#,##0"
        If DECIMAL_KitQty = "#,##0." Then DECIMAL_KitQty = "#,##0"
    End Sub

End Class
