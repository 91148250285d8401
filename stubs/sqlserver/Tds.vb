' Stand-in for SQL Server (development and tests only): TDS values, read from RPC parameters and
' written into result sets.
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

' Reads an RPC request: little-endian numbers, UCS-2 text, and parameter values.
Class Reader
    Public D As Byte(), P As Integer

    Function U8() As Integer
        P += 1
        Return D(P - 1)
    End Function

    Function U16() As Integer
        P += 2
        Return BitConverter.ToUInt16(D, P - 2)
    End Function

    Function Take(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(D, P, b, 0, n)
        P += n
        Return b
    End Function

    Function Str(chars As Integer) As String
        Return Encoding.Unicode.GetString(Take(2 * chars))
    End Function

    ' TYPE_INFO and value of a parameter of the types SqlCommand sends for String, Integer, Long,
    ' Decimal, Double, Date, Boolean and DBNull; Nothing for NULL.
    Function Value() As Object
        Dim type = U8()
        If type = &HE7 Then                                    ' NVARCHAR
            Dim maxLength = U16()
            Take(5)                                            ' collation
            If maxLength <> &HFFFF Then
                Dim n = U16()
                Return If(n = &HFFFF, Nothing, Str(n \ 2))
            End If
            If BitConverter.ToUInt64(Take(8), 0) = UInt64.MaxValue Then Return Nothing
            Dim text As New MemoryStream                       ' NVARCHAR(MAX): chunks up to a 0 length
            Do
                Dim n = BitConverter.ToInt32(Take(4), 0)
                If n = 0 Then Return Encoding.Unicode.GetString(text.ToArray())
                text.Write(Take(n), 0, n)
            Loop
        End If
        If type <> &H26 AndAlso type <> &H68 AndAlso type <> &H6D AndAlso type <> &H6F AndAlso type <> &H6A AndAlso type <> &H6C Then
            Throw New NotSupportedException("parameter type 0x" & type.ToString("X2") & " is not supported")
        End If
        U8()                                                   ' maximum length
        Dim scale = 0
        If type = &H6A OrElse type = &H6C Then U8() : scale = U8() ' precision, scale
        Dim length = U8()
        If length = 0 Then Return Nothing
        Dim b = Take(length)
        Select Case type
            Case &H26                                          ' INTN
                If length = 8 Then Return BitConverter.ToInt64(b, 0)
                If length = 4 Then Return BitConverter.ToInt32(b, 0)
                Return If(length = 2, BitConverter.ToInt16(b, 0), CInt(b(0)))
            Case &H68                                          ' BITN
                Return b(0) <> 0
            Case &H6D                                          ' FLTN
                Return If(length = 8, BitConverter.ToDouble(b, 0), CDbl(BitConverter.ToSingle(b, 0)))
            Case &H6F                                          ' DATETIMEN: days since 1900 and 1/300 s, or smalldatetime
                If length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
            Case Else                                          ' DECIMALN/NUMERICN: sign byte, magnitude
                Dim magnitude(length - 1) As Byte              ' one byte more than the magnitude keeps it positive
                Array.Copy(b, 1, magnitude, 0, length - 1)
                Dim digits = New BigInteger(magnitude).ToString().PadLeft(scale + 1, "0"c)
                If scale > 0 Then digits = digits.Insert(digits.Length - scale, ".")
                Return Decimal.Parse(If(b(0) = 0, "-", "") & digits, CultureInfo.InvariantCulture)
        End Select
        Return Nothing
    End Function
End Class

' A result column: its TDS type, chosen from the PostgreSQL type, and how its values are written.
' Kind: i INTN, n NUMERICN, f FLTN, b BITN, d DATETIMEN, s NVARCHAR.
Class Col
    Public Name As String, Kind As Char, Size As Integer, Precision As Integer, Scale As Integer

    Sub New(rd As NpgsqlDataReader, i As Integer)
        Name = rd.GetName(i)
        Select Case rd.GetDataTypeOID(i)
            Case 21, 23 : Kind = "i"c : Size = 4              ' int2, int4
            Case 20 : Kind = "i"c : Size = 8                  ' int8
            Case 700, 701 : Kind = "f"c : Size = 8            ' float4, float8
            Case 16 : Kind = "b"c : Size = 1                  ' bool
            Case 1082, 1114, 1184 : Kind = "d"c : Size = 8    ' date, timestamp, timestamptz
            Case 1700                                         ' numeric(p,s), or unconstrained (Fit)
                Kind = "n"c
                Dim m = Regex.Match(rd.GetDataTypeName(i), "\((\d+),(\d+)\)")
                If m.Success Then Precision = Math.Min(38, CInt(m.Groups(1).Value)) : Scale = Math.Min(Precision, CInt(m.Groups(2).Value))
            Case Else : Kind = "s"c
        End Select
    End Sub

    ' The sizes that depend on the values: an unconstrained numeric gets precision 38 and the
    ' largest scale of its values; text longer than 4000 characters makes an NVARCHAR(MAX).
    Sub Fit(rows As List(Of Object()), i As Integer)
        If Kind = "n"c Then
            If Precision = 0 Then
                Precision = 38
                For Each r In rows
                    If TypeOf r(i) Is Decimal Then Scale = Math.Max(Scale, (Decimal.GetBits(r(i))(3) >> 16) And 255)
                Next
            End If
            Size = If(Precision <= 9, 5, If(Precision <= 19, 9, If(Precision <= 28, 13, 17)))
        ElseIf Kind = "s"c Then
            Size = 8000
            For Each r In rows
                If r(i) IsNot DBNull.Value AndAlso Text(r(i)).Length > 4000 Then Size = &HFFFF
            Next
        End If
    End Sub

    Sub WriteMeta(w As BinaryWriter)
        w.Write(0) : w.Write(CUShort(9))                       ' user type; flags: nullable
        Select Case Kind
            Case "i"c : w.Write(CByte(&H26)) : w.Write(CByte(Size))
            Case "f"c : w.Write(CByte(&H6D)) : w.Write(CByte(Size))
            Case "b"c : w.Write(CByte(&H68)) : w.Write(CByte(Size))
            Case "d"c : w.Write(CByte(&H6F)) : w.Write(CByte(Size))
            Case "n"c : w.Write(New Byte() {&H6C, Size, Precision, Scale})
            Case "s"c : w.Write(CByte(&HE7)) : w.Write(CUShort(Size)) : w.Write(Session.Collation)
        End Select
    End Sub

    Sub WriteValue(w As BinaryWriter, v As Object)
        If Kind = "s"c Then
            Dim b = If(v Is DBNull.Value, Nothing, Encoding.Unicode.GetBytes(Text(v)))
            If Size <> &HFFFF Then
                w.Write(CUShort(If(b Is Nothing, &HFFFF, b.Length)))
            ElseIf b Is Nothing Then
                w.Write(UInt64.MaxValue)
            Else                                               ' PLP: total length, one chunk, terminator
                w.Write(CULng(b.Length))
                If b.Length > 0 Then w.Write(b.Length)
                w.Write(0)
            End If
            If b IsNot Nothing Then w.Write(b)
            Return
        End If
        If v Is DBNull.Value Then
            w.Write(CByte(0))
            Return
        End If
        w.Write(CByte(Size))
        Select Case Kind
            Case "i"c
                If Size = 4 Then w.Write(Convert.ToInt32(v)) Else w.Write(Convert.ToInt64(v))
            Case "f"c
                w.Write(Convert.ToDouble(v))
            Case "b"c
                w.Write(CByte(If(CBool(v), 1, 0)))
            Case "d"c                                          ' days since 1900-01-01, 1/300 s since midnight
                Dim t = If(TypeOf v Is DateOnly, DirectCast(v, DateOnly).ToDateTime(TimeOnly.MinValue), CDate(v))
                If t.Kind = DateTimeKind.Utc Then t = t.ToLocalTime()
                Dim days = (t.Date - New DateTime(1900, 1, 1)).Days, ticks = CLng(Math.Round(t.TimeOfDay.Ticks * 300 / TimeSpan.TicksPerSecond))
                If ticks >= 300L * 86400 Then days += 1 : ticks -= 300L * 86400
                w.Write(days) : w.Write(CUInt(ticks))
            Case "n"c                                          ' sign byte (1 = positive), magnitude at Scale
                Dim d = CDec(v), bits = Decimal.GetBits(d), raw(12) As Byte
                Buffer.BlockCopy(bits, 0, raw, 0, 12)
                Dim magnitude As New BigInteger(raw), own = (bits(3) >> 16) And 255
                If Scale >= own Then
                    magnitude *= BigInteger.Pow(10, Scale - own)
                Else
                    magnitude = (magnitude + 5 * BigInteger.Pow(10, own - Scale - 1)) / BigInteger.Pow(10, own - Scale)
                End If
                Dim bytes = magnitude.ToByteArray(), out(Size - 2) As Byte
                Array.Copy(bytes, out, Math.Min(bytes.Length, out.Length))
                w.Write(CByte(If(d < 0, 0, 1))) : w.Write(out)
        End Select
    End Sub

    Private Shared Function Text(v As Object) As String
        Return If(TypeOf v Is String, CStr(v), Convert.ToString(v, CultureInfo.InvariantCulture))
    End Function
End Class
