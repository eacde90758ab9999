' Stand-in for SQL Server: TDS value decoding (RPC parameters) and result set encoding (COLMETADATA/ROW).
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

Module TdsValue
    ReadOnly Big5 As Encoding = Encoding.GetEncoding(950)
    ReadOnly Day0 As New DateTime(1900, 1, 1)

    Function U16(m As Byte(), ByRef p As Integer) As Integer
        p += 2 : Return BitConverter.ToUInt16(m, p - 2)
    End Function

    Function Bytes(m As Byte(), ByRef p As Integer, n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(m, p, b, 0, n) : p += n
        Return b
    End Function

    ' Partially length-prefixed value: 8-byte total, then chunks of 4-byte length ending with a 0 chunk.
    Function Plp(m As Byte(), ByRef p As Integer) As Byte()
        Dim total = BitConverter.ToUInt64(m, p) : p += 8
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = BitConverter.ToInt32(m, p) : p += 4
            If n = 0 Then Exit Do
            ms.Write(m, p, n) : p += n
        Loop
        Return ms.ToArray()
    End Function

    Function IntOf(b As Byte()) As Long
        Select Case b.Length
            Case 1 : Return b(0)
            Case 2 : Return BitConverter.ToInt16(b, 0)
            Case 4 : Return BitConverter.ToInt32(b, 0)
            Case Else : Return BitConverter.ToInt64(b, 0)
        End Select
    End Function

    Function Money(b As Byte()) As Decimal
        If b.Length = 4 Then Return BitConverter.ToInt32(b, 0) / 10000D
        Dim v = (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)
        Return v / 10000D
    End Function

    Function DateTimeOf(b As Byte()) As DateTime
        If b.Length = 4 Then Return Day0.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
        Return Day0.AddDays(BitConverter.ToInt32(b, 0)).AddTicks(CLng(Math.Round(BitConverter.ToUInt32(b, 4) * 10000000.0 / 300)))
    End Function

    Function Date3(b As Byte(), off As Integer) As DateTime
        Return DateTime.MinValue.AddDays(b(off) Or (CInt(b(off + 1)) << 8) Or (CInt(b(off + 2)) << 16))
    End Function

    Function Time(b As Byte(), n As Integer, scale As Integer) As TimeSpan
        Dim v As Long = 0
        For i = n - 1 To 0 Step -1 : v = (v << 8) Or b(i) : Next
        Return TimeSpan.FromTicks(v * CLng(Math.Pow(10, 7 - scale)))
    End Function

    ' Reads TYPE_INFO and the value of one RPC parameter; returns String, Long, Decimal, Double, Boolean, DateTime, Byte() or DBNull.
    Function Read(m As Byte(), ByRef p As Integer) As Object
        Dim t = m(p) : p += 1
        Select Case t
            Case &H1F : Return DBNull.Value
            Case &H30 : Return CLng(Bytes(m, p, 1)(0))
            Case &H32 : Return Bytes(m, p, 1)(0) <> 0
            Case &H34 : Return IntOf(Bytes(m, p, 2))
            Case &H38 : Return IntOf(Bytes(m, p, 4))
            Case &H7F : Return IntOf(Bytes(m, p, 8))
            Case &H3B : Return CDbl(BitConverter.ToSingle(Bytes(m, p, 4), 0))
            Case &H3E : Return BitConverter.ToDouble(Bytes(m, p, 8), 0)
            Case &H3C : Return Money(Bytes(m, p, 8))
            Case &H7A : Return Money(Bytes(m, p, 4))
            Case &H3D : Return DateTimeOf(Bytes(m, p, 8))
            Case &H3A : Return DateTimeOf(Bytes(m, p, 4))
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24   ' INTN BITN FLTN MONEYN DATETIMN GUID
                p += 1
                Dim n = m(p) : p += 1
                If n = 0 Then Return DBNull.Value
                Dim b = Bytes(m, p, n)
                Select Case t
                    Case &H26 : Return IntOf(b)
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6E : Return Money(b)
                    Case &H6F : Return DateTimeOf(b)
                    Case Else : Return New Guid(b)
                End Select
            Case &H6A, &H6C, &H37, &H3F   ' DECIMALN NUMERICN
                p += 1
                Dim scale = m(p + 1) : p += 2
                Dim n = m(p) : p += 1
                If n = 0 Then Return DBNull.Value
                Dim b = Bytes(m, p, n)
                Dim mag As New BigInteger(b.Skip(1).Concat({CByte(0)}).ToArray())
                Dim s = BigInteger.Abs(mag).ToString().PadLeft(scale + 1, "0"c)
                If scale > 0 Then s = s.Insert(s.Length - scale, ".")
                If b(0) = 0 Then s = "-" & s
                Dim d As Decimal
                If Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then Return d
                Return Double.Parse(s, CultureInfo.InvariantCulture)
            Case &H28   ' DATEN
                Dim n = m(p) : p += 1
                If n = 0 Then Return DBNull.Value
                Return Date3(Bytes(m, p, 3), 0)
            Case &H29, &H2A, &H2B   ' TIMEN DATETIME2N DATETIMEOFFSETN
                Dim scale = m(p) : p += 1
                Dim n = m(p) : p += 1
                If n = 0 Then Return DBNull.Value
                Dim b = Bytes(m, p, n)
                Dim tl = If(scale <= 2, 3, If(scale <= 4, 4, 5))
                Dim tm = Time(b, tl, scale)
                ' Time parameters come back as a string rather than as a time value.
                If t = &H29 Then Return tm.ToString()
                ' For datetimeoffset the trailing offset bytes are ignored, so the result is the
                ' UTC date and time that TDS carries, without the offset SQL Server keeps.
                Return Date3(b, tl).Add(tm)
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD   ' BIGVARCHR BIGCHAR NVARCHAR NCHAR BIGVARBIN BIGBINARY
                Dim maxLen = U16(m, p)
                ' The five collation bytes are skipped, and every non-Unicode string is decoded as
                ' code page 950 whatever collation the client sent, whereas SQL Server uses the
                ' collation that came with the parameter.
                If t <> &HA5 AndAlso t <> &HAD Then p += 5   ' collation
                Dim b As Byte()
                If maxLen = &HFFFF Then
                    b = Plp(m, p)
                Else
                    Dim n = U16(m, p)
                    b = If(n = &HFFFF, Nothing, Bytes(m, p, n))
                End If
                If b Is Nothing Then Return DBNull.Value
                If t = &HA5 OrElse t = &HAD Then Return b
                Return If(t = &HE7 OrElse t = &HEF, Encoding.Unicode.GetString(b), Big5.GetString(b))
            Case &H23, &H63, &H22   ' TEXT NTEXT IMAGE
                p += 4
                If t <> &H22 Then p += 5
                Dim n = BitConverter.ToInt32(m, p) : p += 4
                If n < 0 Then Return DBNull.Value
                Dim b = Bytes(m, p, n)
                Return If(t = &H63, Encoding.Unicode.GetString(b), If(t = &H23, Big5.GetString(b), CObj(b)))
        End Select
        Throw New TSqlError("unsupported parameter type 0x" & t.ToString("X2"))
    End Function
End Module

Module ResultSet
    Enum Kind
        Int
        Dec
        Flt
        Bit
        Dtm
        Str
    End Enum

    Class Col
        Public Name As String, K As Kind, Size As Integer, Scale As Integer, Plp As Boolean
    End Class

    Function Describe(rd As NpgsqlDataReader, names As Dictionary(Of String, String)) As List(Of Col)
        Dim cols As New List(Of Col)
        Dim masked = String.Join(" ", names.Values)
        For i = 0 To rd.FieldCount - 1
            Dim c As New Col With {.Name = rd.GetName(i), .K = Kind.Str}
            Dim lower = c.Name.ToLowerInvariant(), found As String = Nothing
            If c.Name = "?column?" Then
                c.Name = ""
            ElseIf names.TryGetValue(lower, found) Then
                c.Name = found
            ElseIf lower = "case" OrElse lower = "count" OrElse lower = "sum" OrElse lower = "max" OrElse lower = "min" OrElse lower = "avg" OrElse lower = "isnull" OrElse lower = "coalesce" Then
                c.Name = ""
            ElseIf TSql.SchemaNames.TryGetValue(lower, found) Then
                c.Name = found
            End If
            Dim ft = rd.GetFieldType(i)
            Select Case ft
                Case GetType(Short), GetType(Byte) : c.K = Kind.Int : c.Size = 2
                Case GetType(Integer) : c.K = Kind.Int : c.Size = 4
                Case GetType(Long) : c.K = Kind.Int : c.Size = 8
                Case GetType(Decimal)
                    c.K = Kind.Dec
                    Dim mm = Regex.Match(rd.GetDataTypeName(i), "\(\s*\d+\s*,\s*(\d+)\s*\)")
                    ' A numeric column with no declared scale is reported with scale 4, so its
                    ' values are rounded to four places on output.
                    c.Scale = If(mm.Success, Math.Min(CInt(mm.Groups(1).Value), 38), 4)
                Case GetType(Double), GetType(Single) : c.K = Kind.Flt
                Case GetType(Boolean) : c.K = Kind.Bit
                Case GetType(DateTime), GetType(DateOnly), GetType(DateTimeOffset) : c.K = Kind.Dtm
            End Select
            cols.Add(c)
        Next
        Return cols
    End Function

    Function AsDate(v As Object) As DateTime
        If TypeOf v Is DateOnly Then Return CType(v, DateOnly).ToDateTime(TimeOnly.MinValue)
        If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).LocalDateTime
        Return CDate(v)
    End Function

    Sub Write(w As BinaryWriter, cols As List(Of Col), rows As List(Of Object()), collation As Byte())
        For i = 0 To cols.Count - 1
            If cols(i).K = Kind.Str Then
                For Each r In rows
                    If Not TypeOf r(i) Is DBNull AndAlso Not TypeOf r(i) Is String Then r(i) = Convert.ToString(r(i), CultureInfo.InvariantCulture)
                    If TypeOf r(i) Is String AndAlso CStr(r(i)).Length > 4000 Then cols(i).Plp = True
                Next
            End If
        Next
        ' COLMETADATA
        w.Write(CByte(&H81)) : w.Write(CUShort(cols.Count))
        For Each c In cols
            ' Every column goes out flagged as nullable, whatever its real nullability, unlike SQL
            ' Server.
            w.Write(0) : w.Write(CUShort(1))
            Select Case c.K
                Case Kind.Int : w.Write(CByte(&H26)) : w.Write(CByte(c.Size))
                ' Decimal columns always declare precision 38 rather than the column's own
                ' precision.
                Case Kind.Dec : w.Write(CByte(&H6A)) : w.Write(CByte(17)) : w.Write(CByte(38)) : w.Write(CByte(c.Scale))
                ' float4 columns are also sent as 8-byte floats, where SQL Server sends real as 4
                ' bytes.
                Case Kind.Flt : w.Write(CByte(&H6D)) : w.Write(CByte(8))
                Case Kind.Bit : w.Write(CByte(&H68)) : w.Write(CByte(1))
                Case Kind.Dtm : w.Write(CByte(&H6F)) : w.Write(CByte(8))
                ' Strings of every type are sent as nvarchar, declared as nvarchar(4000) or, when
                ' any value in the result exceeds 4000 characters, nvarchar(max); varchar, char
                ' and text columns do not keep their own type.
                Case Kind.Str : w.Write(CByte(&HE7)) : w.Write(CUShort(If(c.Plp, &HFFFF, 8000))) : w.Write(collation)
            End Select
            Dim nm = If(c.Name.Length > 128, c.Name.Substring(0, 128), c.Name)
            w.Write(CByte(nm.Length)) : w.Write(Encoding.Unicode.GetBytes(nm))
        Next
        For Each r In rows
            w.Write(CByte(&HD1))
            For i = 0 To cols.Count - 1
                Dim c = cols(i), v = r(i), isNull = TypeOf v Is DBNull
                Select Case c.K
                    Case Kind.Int
                        If isNull Then w.Write(CByte(0)) : Continue For
                        w.Write(CByte(c.Size))
                        Select Case c.Size
                            Case 2 : w.Write(Convert.ToInt16(v))
                            Case 4 : w.Write(Convert.ToInt32(v))
                            Case Else : w.Write(Convert.ToInt64(v))
                        End Select
                    Case Kind.Dec
                        If isNull Then w.Write(CByte(0)) : Continue For
                        Dim d = Math.Round(CDec(v), Math.Min(c.Scale, 28), MidpointRounding.AwayFromZero)
                        Dim s = Math.Abs(d).ToString("F" & c.Scale, CultureInfo.InvariantCulture).Replace(".", "")
                        Dim mag = BigInteger.Parse(s).ToByteArray()
                        Dim b(15) As Byte
                        Array.Copy(mag, b, Math.Min(16, mag.Length))
                        w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(b)
                    Case Kind.Flt
                        If isNull Then w.Write(CByte(0)) : Continue For
                        w.Write(CByte(8)) : w.Write(Convert.ToDouble(v))
                    Case Kind.Bit
                        If isNull Then w.Write(CByte(0)) : Continue For
                        w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
                    Case Kind.Dtm
                        If isNull Then w.Write(CByte(0)) : Continue For
                        Dim dt = AsDate(v)
                        Dim days = CInt(Math.Floor((dt.Date - New DateTime(1900, 1, 1)).TotalDays))
                        Dim ticks = CLng(Math.Round(dt.TimeOfDay.Ticks * 300.0 / 10000000))
                        If ticks >= 25920000 Then days += 1 : ticks = 0
                        w.Write(CByte(8)) : w.Write(days) : w.Write(CUInt(ticks))
                    Case Kind.Str
                        Dim bytes = If(isNull, Nothing, Encoding.Unicode.GetBytes(CStr(v)))
                        If c.Plp Then
                            If isNull Then w.Write(&HFFFFFFFFFFFFFFFFUL) : Continue For
                            w.Write(CULng(bytes.Length))
                            If bytes.Length > 0 Then w.Write(bytes.Length) : w.Write(bytes)
                            w.Write(0)
                        Else
                            If isNull Then w.Write(CUShort(&HFFFF)) : Continue For
                            w.Write(CUShort(bytes.Length)) : w.Write(bytes)
                        End If
                End Select
            Next
        Next
    End Sub
End Module
