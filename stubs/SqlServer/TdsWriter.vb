' Stand-in (test double) for the company's SQL Server: writes the TDS tokens its listener answers
' with (ENVCHANGE, LOGINACK, COLMETADATA, ROW, DONE, ERROR, RETURNSTATUS), little-endian as TDS wants.
Imports System.IO
Imports System.Text

Namespace SqlServerStandIn

    Friend NotInheritable Class TdsWriter

        ''' <summary>Latin1_General_CI_AS, the collation sent with every text column.</summary>
        Friend Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

        Friend Const DoneFinal As Integer = &H0
        Friend Const DoneMore As Integer = &H1
        Friend Const DoneError As Integer = &H2
        Friend Const DoneCount As Integer = &H10
        Friend Const DoneAttention As Integer = &H20

        Private ReadOnly _buffer As New MemoryStream()

        Friend Function ToArray() As Byte()
            Return _buffer.ToArray()
        End Function

        Friend Sub U8(value As Integer)
            _buffer.WriteByte(CByte(value And &HFF))
        End Sub

        Friend Sub Raw(value As Byte())
            _buffer.Write(value, 0, value.Length)
        End Sub

        Friend Sub U16(value As Integer)
            Raw(BitConverter.GetBytes(CUShort(value And &HFFFF)))
        End Sub

        Friend Sub I32(value As Integer)
            Raw(BitConverter.GetBytes(value))
        End Sub

        Friend Sub I64(value As Long)
            Raw(BitConverter.GetBytes(value))
        End Sub

        ''' <summary>B_VARCHAR: a byte with the length in characters, then UTF-16.</summary>
        Friend Sub BVarChar(value As String)
            U8(value.Length)
            Raw(Encoding.Unicode.GetBytes(value))
        End Sub

        ''' <summary>US_VARCHAR: two bytes with the length in characters, then UTF-16.</summary>
        Friend Sub UsVarChar(value As String)
            U16(value.Length)
            Raw(Encoding.Unicode.GetBytes(value))
        End Sub

        ''' <summary>A token whose body is preceded by its length (two bytes).</summary>
        Private Sub WithLength(token As Integer, body As Action(Of TdsWriter))
            Dim inner As New TdsWriter()
            body(inner)
            Dim bytes = inner.ToArray()
            U8(token)
            U16(bytes.Length)
            Raw(bytes)
        End Sub

        ''' <summary>ENVCHANGE with text values (database 1, packet size 4).</summary>
        Friend Sub EnvChange(type As Integer, newValue As String, oldValue As String)
            WithLength(&HE3, Sub(w)
                                 w.U8(type)
                                 w.BVarChar(newValue)
                                 w.BVarChar(oldValue)
                             End Sub)
        End Sub

        ''' <summary>ENVCHANGE with binary values (collation 7, transaction begin 8, commit 9, rollback 10).</summary>
        Friend Sub EnvChange(type As Integer, newValue As Byte(), oldValue As Byte())
            WithLength(&HE3, Sub(w)
                                 w.U8(type)
                                 w.U8(newValue.Length)
                                 w.Raw(newValue)
                                 w.U8(oldValue.Length)
                                 w.Raw(oldValue)
                             End Sub)
        End Sub

        Friend Sub LoginAck()
            WithLength(&HAD, Sub(w)
                                 w.U8(1)
                                 ' The TDS and server versions are fixed bytes, sent whatever
                                 ' version the client asked for.
                                 w.Raw({&H74, 0, 0, &H4})
                                 w.BVarChar("Microsoft SQL Server")
                                 w.Raw({15, 0, &H7, &HD0})
                             End Sub)
        End Sub

        ''' <summary>DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF).</summary>
        Friend Sub Done(status As Integer, Optional command As Integer = 0, Optional rows As Long = 0, Optional token As Integer = &HFD)
            U8(token)
            U16(status)
            U16(command)
            I64(rows)
        End Sub

        Friend Sub [Error](number As Integer, message As String, Optional severity As Integer = 16)
            WithLength(&HAA, Sub(w)
                                 w.I32(number)
                                 w.U8(1)
                                 w.U8(severity)
                                 w.UsVarChar(message)
                                 w.BVarChar("SBO-STANDIN")
                                 w.BVarChar("")
                                 w.I32(1)
                             End Sub)
        End Sub

        Friend Sub ReturnStatus(value As Integer)
            U8(&H79)
            I32(value)
        End Sub

        ' ---------------------------------------------------------------- result sets

        ''' <summary>Whether a text column needs NVARCHAR(max), whose values go in chunks (PLP).</summary>
        Private Shared Function IsLong(result As ResultSet, column As Integer) As Boolean
            Return result.Types(column) Is GetType(String) AndAlso
                   result.Rows.Any(Function(r) r(column) IsNot DBNull.Value AndAlso CStr(r(column)).Length > 4000)
        End Function

        ''' <summary>COLMETADATA then a ROW per row: NVARCHAR, INTN, FLTN, DECIMALN(38,6) or DATETIMN columns.</summary>
        Friend Sub ResultSet(result As ResultSet)
            Dim longText = Enumerable.Range(0, result.Columns.Count).Select(Function(c) IsLong(result, c)).ToArray()
            U8(&H81)
            U16(result.Columns.Count)
            For c = 0 To result.Columns.Count - 1
                I32(0)
                ' Every column gets the same flags and user type 0, whatever its source, unlike
                ' SQL Server, which sends each column's own flags.
                U16(&H9)
                Dim type = result.Types(c)
                If type Is GetType(Integer) OrElse type Is GetType(Long) Then
                    U8(&H26) : U8(If(type Is GetType(Long), 8, 4))
                ElseIf type Is GetType(Double) Then
                    U8(&H6D) : U8(8)
                ElseIf type Is GetType(Decimal) Then
                    ' Decimals always go out as DECIMAL(38,6), so values are rounded to six
                    ' places, while SQL Server sends the column's declared precision and scale.
                    U8(&H6A) : U8(17) : U8(38) : U8(6)
                ElseIf type Is GetType(DateTime) Then
                    U8(&H6F) : U8(8)
                Else
                    ' Text columns are NVARCHAR(4000), or NVARCHAR(max) when some value in this
                    ' result is longer than 4000 characters; SQL Server decides by the declared
                    ' column type, not by the data.
                    U8(&HE7) : U16(If(longText(c), &HFFFF, 8000)) : Raw(Collation)
                End If
                ' SQLite names an unnamed expression by its text; one longer than any SQL Server name (128) goes out unnamed, as SQL Server sends it.
                BVarChar(If(result.Columns(c).Length > 128, "", result.Columns(c)))
            Next
            For Each row In result.Rows
                U8(&HD1)
                For c = 0 To result.Columns.Count - 1
                    Value(row(c), result.Types(c), longText(c))
                Next
            Next
        End Sub

        Private Sub Value(v As Object, type As Type, longText As Boolean)
            Dim isNull = v Is DBNull.Value
            If type Is GetType(Integer) Then
                U8(If(isNull, 0, 4))
                If Not isNull Then I32(CInt(v))
            ElseIf type Is GetType(Long) Then
                U8(If(isNull, 0, 8))
                If Not isNull Then I64(CLng(v))
            ElseIf type Is GetType(Double) Then
                U8(If(isNull, 0, 8))
                If Not isNull Then Raw(BitConverter.GetBytes(CDbl(v)))
            ElseIf type Is GetType(Decimal) Then
                U8(If(isNull, 0, 17))
                If Not isNull Then DecimalValue(CDec(v))
            ElseIf type Is GetType(DateTime) Then
                U8(If(isNull, 0, 8))
                If Not isNull Then DateTimeValue(CDate(v))
            ElseIf longText Then
                If isNull Then
                    I64(-1)
                Else
                    Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                    I64(bytes.Length)
                    If bytes.Length > 0 Then I32(bytes.Length) : Raw(bytes)
                    I32(0)
                End If
            ElseIf isNull Then
                U16(&HFFFF)
            Else
                Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                U16(bytes.Length)
                Raw(bytes)
            End If
        End Sub

        ''' <summary>Sign byte (1 positive) and the value times 10^6 as a 16-byte integer.</summary>
        Private Sub DecimalValue(value As Decimal)
            Dim scaled = Decimal.Truncate(Math.Abs(Decimal.Round(value, 6) * 1000000D))
            Dim bits = Decimal.GetBits(scaled)
            U8(If(value < 0, 0, 1))
            I32(bits(0)) : I32(bits(1)) : I32(bits(2)) : I32(0)
        End Sub

        ''' <summary>Days since 1900-01-01, then three-hundredths of a second since midnight.</summary>
        Private Sub DateTimeValue(value As DateTime)
            Dim days = (value.Date - New DateTime(1900, 1, 1)).Days
            Dim ticks = CInt(Math.Round(value.TimeOfDay.TotalMilliseconds * 0.3))
            If ticks >= 25920000 Then days += 1 : ticks = 0
            I32(days)
            I32(ticks)
        End Sub

    End Class

End Namespace
