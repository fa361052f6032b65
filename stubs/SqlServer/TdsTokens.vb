' Part of the SQL Server stand-in: the TDS tokens it answers with, and the values of parameters and
' result rows in their TDS form.
Imports System.IO
Imports System.Numerics
Imports System.Text
Imports Npgsql

Namespace SqlServerStandIn

    Friend Enum ColKind
        Int
        Bit
        Float
        [Decimal]
        DateTime
        NVarChar
        VarBinary
        Guid
    End Enum

    Friend Class ColumnMeta
        Public Name As String
        Public Kind As ColKind
        Public Size As Byte
        Public Scale As Byte
        Public Flags As Integer = &H9
        Public Plp As Boolean
        Public IsKey As Boolean
        Public FromTable As Boolean

        ''' <summary>
        ''' Any .NET type not listed here, such as Byte or TimeSpan, is described as nvarchar text,
        ''' whereas SQL Server describes each column by its declared type.
        ''' </summary>
        Public Shared Function ForType(ByVal t As Type, ByVal name As String) As ColumnMeta
            Dim m As New ColumnMeta With {.Name = name, .Kind = ColKind.NVarChar}
            If t Is GetType(Short) Then m.Kind = ColKind.Int : m.Size = 2
            If t Is GetType(Integer) Then m.Kind = ColKind.Int : m.Size = 4
            If t Is GetType(Long) Then m.Kind = ColKind.Int : m.Size = 8
            If t Is GetType(Boolean) Then m.Kind = ColKind.Bit : m.Size = 1
            If t Is GetType(Double) Then m.Kind = ColKind.Float : m.Size = 8
            If t Is GetType(Single) Then m.Kind = ColKind.Float : m.Size = 4
            If t Is GetType(Decimal) Then m.Kind = ColKind.Decimal
            If t Is GetType(Date) OrElse t Is GetType(DateTimeOffset) OrElse t Is GetType(DateOnly) Then m.Kind = ColKind.DateTime
            If t Is GetType(Byte()) Then m.Kind = ColKind.VarBinary
            If t Is GetType(System.Guid) Then m.Kind = ColKind.Guid
            Return m
        End Function
    End Class

    Friend Class TokenWriter
        Private ReadOnly mBuf As New MemoryStream()
        Private ReadOnly w As New BinaryWriter(mBuf, Encoding.Unicode)
        Private mPending As Byte()
        Private mAnyDone As Boolean

        ''' <summary>
        ''' DONE tokens are held back one step, so that each gets the MORE bit when anything follows it.
        ''' </summary>
        Public Sub Done(ByVal token As Byte, ByVal status As Integer, ByVal count As Long)
            FlushPending()
            Dim d(12) As Byte
            d(0) = token
            BitConverter.GetBytes(CUShort(status)).CopyTo(d, 1)
            ' Every DONE token carries the same fixed current-command value, whereas SQL Server
            ' reports the command that produced it.
            d(3) = &HC1
            BitConverter.GetBytes(count).CopyTo(d, 5)
            mPending = d
            mAnyDone = True
        End Sub

        Private Sub FlushPending()
            If mPending Is Nothing Then Return
            mPending(1) = mPending(1) Or CByte(1)
            w.Write(mPending)
            mPending = Nothing
        End Sub

        Public Sub DropPending()
            FlushPending()
        End Sub

        Public Sub FinishDone(ByVal token As Byte)
            If Not mAnyDone Then Done(token, 0, 0)
        End Sub

        Public Function ToArray() As Byte()
            If mPending IsNot Nothing Then w.Write(mPending)
            mPending = Nothing
            w.Flush()
            Return mBuf.ToArray()
        End Function

        Private Sub BVarchar(ByVal s As String)
            w.Write(CByte(s.Length))
            w.Write(Encoding.Unicode.GetBytes(s))
        End Sub

        Private Sub UsVarchar(ByVal s As String)
            w.Write(CUShort(s.Length))
            w.Write(Encoding.Unicode.GetBytes(s))
        End Sub

        Public Sub EnvChangeText(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
            FlushPending()
            w.Write(CByte(&HE3))
            w.Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
            w.Write(type)
            BVarchar(newValue)
            BVarchar(oldValue)
        End Sub

        Public Sub EnvChangeBytes(ByVal type As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte())
            FlushPending()
            w.Write(CByte(&HE3))
            w.Write(CUShort(3 + newValue.Length + oldValue.Length))
            w.Write(type)
            w.Write(CByte(newValue.Length))
            w.Write(newValue)
            w.Write(CByte(oldValue.Length))
            w.Write(oldValue)
        End Sub

        Public Sub LoginAck()
            ' The login acknowledgement always gives a fixed program name and fixed version bytes,
            ' whatever the client asked for, unlike SQL Server, which reports its own version and
            ' the TDS version agreed on.
            Const prog As String = "Microsoft SQL Server"
            w.Write(CByte(&HAD))
            w.Write(CUShort(10 + 2 * prog.Length))
            w.Write(New Byte() {1, &H74, 0, 0, 4})
            BVarchar(prog)
            w.Write(New Byte() {16, 0, 3, &HE8})
        End Sub

        Public Sub ErrorToken(ByVal number As Integer, ByVal message As String)
            FlushPending()
            ' Every error carries the same state, severity class and line number, a fixed server
            ' name and no procedure name, whereas SQL Server fills these from the actual error.
            Dim server As String = "STANDIN"
            w.Write(CByte(&HAA))
            w.Write(CUShort(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * server.Length + 1 + 4))
            w.Write(number)
            w.Write(CByte(1))
            w.Write(CByte(16))
            UsVarchar(message)
            BVarchar(server)
            BVarchar("")
            w.Write(1)
        End Sub

        Public Sub ColMetadata(ByVal cols As List(Of ColumnMeta))
            FlushPending()
            w.Write(CByte(&H81))
            w.Write(CUShort(cols.Count))
            For Each c As ColumnMeta In cols
                w.Write(0)
                w.Write(CUShort(c.Flags))
                Select Case c.Kind
                    Case ColKind.Int : w.Write(New Byte() {&H26, c.Size})
                    Case ColKind.Bit : w.Write(New Byte() {&H68, 1})
                    Case ColKind.Float : w.Write(New Byte() {&H6D, c.Size})
                    ' Decimal columns always claim the largest precision, with the scale taken
                    ' from the rows read, where SQL Server sends the column's declared precision
                    ' and scale.
                    Case ColKind.Decimal : w.Write(New Byte() {&H6A, 17, 38, c.Scale})
                    ' Date, DateTimeOffset and DateOnly values all go out as datetime2(7), which
                    ' drops the offset, unlike SQL Server, which has its own date and
                    ' datetimeoffset types.
                    Case ColKind.DateTime : w.Write(New Byte() {&H2A, 7})
                    Case ColKind.Guid : w.Write(New Byte() {&H24, 16})
                    Case ColKind.VarBinary
                        w.Write(CByte(&HA5))
                        w.Write(If(c.Plp, CUShort(&HFFFF), CUShort(8000)))
                    Case Else
                        w.Write(CByte(&HE7))
                        w.Write(If(c.Plp, CUShort(&HFFFF), CUShort(8000)))
                        ' Every text column is sent with one fixed collation, where SQL Server
                        ' sends each column's own collation.
                        w.Write(New Byte() {9, 4, &HD0, 0, &H34})
                End Select
                BVarchar(c.Name)
            Next
        End Sub

        Public Sub TabName(ByVal table As String)
            w.Write(CByte(&HA4))
            w.Write(CUShort(1 + 2 + 2 * table.Length))
            w.Write(CByte(1))
            UsVarchar(table)
        End Sub

        Public Sub ColInfo(ByVal cols As List(Of ColumnMeta))
            w.Write(CByte(&HA5))
            w.Write(CUShort(3 * cols.Count))
            For i As Integer = 0 To cols.Count - 1
                w.Write(CByte(i + 1))
                w.Write(CByte(If(cols(i).FromTable, 1, 0)))
                w.Write(CByte(If(cols(i).IsKey, 8, 0) Or If(cols(i).FromTable, 0, 4)))
            Next
        End Sub

        Public Sub Row(ByVal cols As List(Of ColumnMeta), ByVal values As Object())
            w.Write(CByte(&HD1))
            For i As Integer = 0 To cols.Count - 1
                TdsValues.WriteValue(w, cols(i), values(i))
            Next
        End Sub
    End Class

    Friend Module TdsValues

        ''' <summary>Writes the reader's current result set; returns its row count.</summary>
        Public Function WriteResult(ByVal rd As NpgsqlDataReader, ByVal tw As TokenWriter) As Long
            Dim cols As New List(Of ColumnMeta)
            For i As Integer = 0 To rd.FieldCount - 1
                cols.Add(ColumnMeta.ForType(rd.GetFieldType(i), rd.GetName(i)))
            Next
            Dim rows As New List(Of Object())
            While rd.Read()
                Dim vals(rd.FieldCount - 1) As Object
                For i As Integer = 0 To rd.FieldCount - 1
                    Dim v As Object = If(rd.IsDBNull(i), DBNull.Value, rd.GetValue(i))
                    If Not IsDBNull(v) Then
                        Select Case cols(i).Kind
                            Case ColKind.Decimal
                                cols(i).Scale = Math.Max(cols(i).Scale, CByte((Decimal.GetBits(CDec(v))(3) >> 16) And &HFF))
                            Case ColKind.NVarChar
                                v = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                                ' Whether a text column is sent as a max-length PLP type depends
                                ' here on the longest value read, while SQL Server decides it from
                                ' the column's declared type.
                                If CStr(v).Length > 4000 Then cols(i).Plp = True
                            Case ColKind.VarBinary
                                If CType(v, Byte()).Length > 8000 Then cols(i).Plp = True
                        End Select
                    End If
                    vals(i) = v
                Next
                rows.Add(vals)
            End While
            tw.ColMetadata(cols)
            For Each r As Object() In rows
                tw.Row(cols, r)
            Next
            Return rows.Count
        End Function

        Public Sub WriteValue(ByVal w As BinaryWriter, ByVal c As ColumnMeta, ByVal v As Object)
            Dim isNull As Boolean = v Is Nothing OrElse IsDBNull(v)
            Select Case c.Kind
                Case ColKind.Int
                    If isNull Then w.Write(CByte(0)) : Return
                    w.Write(c.Size)
                    Select Case c.Size
                        Case 2 : w.Write(Convert.ToInt16(v))
                        Case 4 : w.Write(Convert.ToInt32(v))
                        Case Else : w.Write(Convert.ToInt64(v))
                    End Select
                Case ColKind.Bit
                    If isNull Then w.Write(CByte(0)) : Return
                    w.Write(CByte(1))
                    w.Write(If(CBool(v), CByte(1), CByte(0)))
                Case ColKind.Float
                    If isNull Then w.Write(CByte(0)) : Return
                    w.Write(c.Size)
                    If c.Size = 4 Then w.Write(Convert.ToSingle(v)) Else w.Write(Convert.ToDouble(v))
                Case ColKind.Decimal
                    If isNull Then w.Write(CByte(0)) : Return
                    Dim d As Decimal = CDec(v)
                    Dim mag As BigInteger = New BigInteger(Decimal.Round(Math.Abs(d) * CDec(Math.Pow(10, c.Scale)), 0))
                    Dim bytes(15) As Byte
                    Dim raw As Byte() = mag.ToByteArray()
                    Array.Copy(raw, bytes, Math.Min(16, raw.Length))
                    w.Write(CByte(17))
                    w.Write(If(d < 0, CByte(0), CByte(1)))
                    w.Write(bytes)
                Case ColKind.DateTime
                    If isNull Then w.Write(CByte(0)) : Return
                    Dim dt As Date = If(TypeOf v Is DateOnly, CType(v, DateOnly).ToDateTime(TimeOnly.MinValue), If(TypeOf v Is DateTimeOffset, CType(v, DateTimeOffset).DateTime, CDate(v)))
                    ' datetime2(7): 100-ns units since midnight in 5 bytes, then days since 0001-01-01 in 3,
                    ' so that a value read back compares equal with the stored one.
                    Dim units As Byte() = BitConverter.GetBytes((dt - dt.Date).Ticks)
                    Dim days As Byte() = BitConverter.GetBytes(CInt((dt.Date - Date.MinValue).TotalDays))
                    w.Write(CByte(8))
                    w.Write(units, 0, 5)
                    w.Write(days, 0, 3)
                Case ColKind.Guid
                    If isNull Then w.Write(CByte(0)) : Return
                    w.Write(CByte(16))
                    w.Write(CType(v, System.Guid).ToByteArray())
                Case ColKind.VarBinary
                    WriteBytes(w, c.Plp, If(isNull, Nothing, CType(v, Byte())))
                Case Else
                    WriteBytes(w, c.Plp, If(isNull, Nothing, Encoding.Unicode.GetBytes(CStr(v))))
            End Select
        End Sub

        Private Sub WriteBytes(ByVal w As BinaryWriter, ByVal plp As Boolean, ByVal b As Byte())
            If plp Then
                If b Is Nothing Then w.Write(ULong.MaxValue) : Return
                w.Write(CULng(b.Length))
                If b.Length > 0 Then
                    w.Write(b.Length)
                    w.Write(b)
                End If
                w.Write(0)
            Else
                If b Is Nothing Then w.Write(CUShort(&HFFFF)) : Return
                w.Write(CUShort(b.Length))
                w.Write(b)
            End If
        End Sub

        ''' <summary>Reads one RPC parameter value (TYPE_INFO then value) as a .NET value or DBNull.</summary>
        Public Function ReadParam(ByVal r As BinaryReader) As Object
            Dim t As Byte = r.ReadByte()
            Select Case t
                Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                    r.ReadByte()
                    Dim len As Integer = r.ReadByte()
                    If len = 0 Then Return DBNull.Value
                    Select Case t
                        Case &H26
                            Select Case len
                                Case 1 : Return CShort(r.ReadByte())
                                Case 2 : Return r.ReadInt16()
                                Case 4 : Return r.ReadInt32()
                                Case Else : Return r.ReadInt64()
                            End Select
                        Case &H68 : Return r.ReadByte() <> 0
                        Case &H6D : Return If(len = 4, CDbl(r.ReadSingle()), r.ReadDouble())
                        Case &H6E
                            If len = 4 Then Return CDec(r.ReadInt32()) / 10000D
                            Dim hi As Long = r.ReadInt32(), lo As Long = r.ReadUInt32()
                            Return CDec((hi << 32) Or lo) / 10000D
                        Case &H6F
                            If len = 4 Then
                                Dim d As Integer = r.ReadUInt16(), mins As Integer = r.ReadUInt16()
                                Return New Date(1900, 1, 1).AddDays(d).AddMinutes(mins)
                            End If
                            Dim days As Integer = r.ReadInt32()
                            Dim ticks As UInteger = r.ReadUInt32()
                            Return New Date(1900, 1, 1).AddDays(days).AddTicks(CLng(Math.Round(ticks * 10000000.0 / 300)))
                        Case Else : Return New System.Guid(r.ReadBytes(16))
                    End Select
                Case &H6A, &H6C
                    r.ReadByte() : r.ReadByte()
                    Dim scale As Integer = r.ReadByte()
                    Dim len As Integer = r.ReadByte()
                    If len = 0 Then Return DBNull.Value
                    Dim sign As Byte = r.ReadByte()
                    Dim mag As New BigInteger(r.ReadBytes(len - 1).Concat(New Byte() {0}).ToArray())
                    Dim d As Decimal = CDec(mag) / CDec(Math.Pow(10, scale))
                    Return If(sign = 0, -d, d)
                Case &HE7, &HA7, &HEF, &HAF
                    Dim max As Integer = r.ReadUInt16()
                    r.ReadBytes(5)
                    Dim b As Byte() = If(max = &HFFFF, ReadPlp(r), ReadShortBytes(r))
                    If b Is Nothing Then Return DBNull.Value
                    Return If(t = &HE7 OrElse t = &HEF, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))
                Case &HA5, &HAD
                    Dim max As Integer = r.ReadUInt16()
                    Dim b As Byte() = If(max = &HFFFF, ReadPlp(r), ReadShortBytes(r))
                    Return If(b Is Nothing, CObj(DBNull.Value), b)
                Case &H63, &H23, &H22
                    r.ReadUInt32()
                    If t <> &H22 Then r.ReadBytes(5)
                    Dim len As UInteger = r.ReadUInt32()
                    If len = UInteger.MaxValue Then Return DBNull.Value
                    Dim b As Byte() = r.ReadBytes(CInt(len))
                    If t = &H22 Then Return b
                    Return If(t = &H63, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))
                Case &H2A
                    Dim scale As Integer = r.ReadByte()
                    Dim len As Integer = r.ReadByte()
                    If len = 0 Then Return DBNull.Value
                    Dim tb As Byte() = r.ReadBytes(len - 3).Concat(New Byte(7 - (len - 3)) {}).ToArray()
                    Dim units As Long = BitConverter.ToInt64(tb, 0)
                    Dim db As Byte() = r.ReadBytes(3)
                    Dim days As Integer = db(0) Or (CInt(db(1)) << 8) Or (CInt(db(2)) << 16)
                    Return New Date(1, 1, 1).AddDays(days).AddTicks(CLng(units * Math.Pow(10, 7 - scale)))
                Case &H28
                    Dim len As Integer = r.ReadByte()
                    If len = 0 Then Return DBNull.Value
                    Dim db As Byte() = r.ReadBytes(3)
                    Return New Date(1, 1, 1).AddDays(db(0) Or (CInt(db(1)) << 8) Or (CInt(db(2)) << 16))
                Case &H38 : Return r.ReadInt32()
                Case &H7F : Return r.ReadInt64()
                Case &H34 : Return r.ReadInt16()
                Case &H30 : Return CShort(r.ReadByte())
                Case &H32 : Return r.ReadByte() <> 0
                Case &H3E : Return r.ReadDouble()
                Case &H3B : Return CDbl(r.ReadSingle())
                Case Else
                    ' Parameter types not listed here, such as time or datetimeoffset, throw,
                    ' whereas SQL Server accepts them.
                    Throw New NotSupportedException("Parameter type 0x" & t.ToString("X2") & " is not handled by the stand-in.")
            End Select
        End Function

        Private Function ReadShortBytes(ByVal r As BinaryReader) As Byte()
            Dim len As Integer = r.ReadUInt16()
            If len = &HFFFF Then Return Nothing
            Return r.ReadBytes(len)
        End Function

        Private Function ReadPlp(ByVal r As BinaryReader) As Byte()
            Dim total As ULong = r.ReadUInt64()
            If total = ULong.MaxValue Then Return Nothing
            Dim ms As New MemoryStream()
            Do
                Dim n As Integer = CInt(r.ReadUInt32())
                If n = 0 Then Exit Do
                ms.Write(r.ReadBytes(n), 0, n)
            Loop
            Return ms.ToArray()
        End Function

    End Module

End Namespace
