' Stand-in for SQL Server: a TDS 7.4 server on 127.0.0.1 that Mono's System.Data.SqlClient logs
' into (PRELOGIN without encryption, LOGIN7 as sa, SQL batches, RPC calls, attention), one thread
' per connection, running the SQL through SqlEngine.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace SqlServerStandIn

    Public Class Server
        Private ReadOnly _intPort As Integer
        Private ReadOnly _strSaPassword As String
        Friend ReadOnly Engine As SqlEngine
        Private _lsnListener As TcpListener
        Private ReadOnly _lstClients As New List(Of TcpClient)
        Private _intNextSpid As Integer = 50

        Public Sub New(ByVal intPort As Integer, ByVal strDataFolder As String, ByVal strSaPassword As String)
            _intPort = intPort
            _strSaPassword = strSaPassword
            Directory.CreateDirectory(strDataFolder)
            Engine = New SqlEngine(strDataFolder)
        End Sub

        ' Creates the database file if missing and runs the T-SQL file, batches split on GO lines.
        Public Sub RunScript(ByVal strDatabase As String, ByVal strFile As String)
            Engine.RunScript(strDatabase, File.ReadAllText(strFile))
        End Sub

        Public Sub Start()
            _lsnListener = New TcpListener(IPAddress.Loopback, _intPort)
            _lsnListener.Start()
            Dim thr As New Thread(AddressOf AcceptLoop)
            thr.IsBackground = True
            thr.Start()
        End Sub

        Public Sub [Stop]()
            If _lsnListener IsNot Nothing Then _lsnListener.Stop()
            SyncLock _lstClients
                For Each cli As TcpClient In _lstClients
                    Try
                        cli.Close()
                    Catch
                    End Try
                Next
                _lstClients.Clear()
            End SyncLock
            Engine.CloseAll()
        End Sub

        Private Sub AcceptLoop()
            Do
                Dim cli As TcpClient
                Try
                    cli = _lsnListener.AcceptTcpClient()
                Catch
                    Exit Sub
                End Try
                cli.NoDelay = True
                SyncLock _lstClients
                    _lstClients.Add(cli)
                End SyncLock
                Dim ses As New TdsSession(Me, cli, Interlocked.Increment(_intNextSpid))
                Dim thr As New Thread(AddressOf ses.Run)
                thr.IsBackground = True
                thr.Start()
            Loop
        End Sub

        Friend Function CheckLogin(ByVal strUser As String, ByVal strPassword As String) As Boolean
            Return String.Equals(strUser, "sa", StringComparison.OrdinalIgnoreCase) AndAlso strPassword = _strSaPassword
        End Function

        Friend Sub Forget(ByVal cli As TcpClient)
            SyncLock _lstClients
                _lstClients.Remove(cli)
            End SyncLock
        End Sub
    End Class

    ' Little-endian TDS token writer.
    Friend Class TdsWriter
        Private ReadOnly _ms As New MemoryStream
        Private ReadOnly _bw As BinaryWriter
        Friend Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}   ' SQL_Latin1_General_CP1_CI_AS

        Public Sub New()
            _bw = New BinaryWriter(_ms)
        End Sub

        Public Function ToArray() As Byte()
            _bw.Flush()
            Return _ms.ToArray()
        End Function

        Public Sub B(ByVal x As Integer)
            _bw.Write(CByte(x And &HFF))
        End Sub

        Public Sub U16(ByVal x As Integer)
            _bw.Write(CUShort(x And &HFFFF))
        End Sub

        Public Sub I32(ByVal x As Integer)
            _bw.Write(x)
        End Sub

        Public Sub I64(ByVal x As Long)
            _bw.Write(x)
        End Sub

        Public Sub Bytes(ByVal ab() As Byte)
            _bw.Write(ab)
        End Sub

        Public Sub BVarchar(ByVal s As String)
            s = If(s, "")
            B(s.Length)
            Bytes(Encoding.Unicode.GetBytes(s))
        End Sub

        Public Sub UsVarchar(ByVal s As String)
            U16(s.Length)
            Bytes(Encoding.Unicode.GetBytes(s))
        End Sub

        Public Sub Done(ByVal intToken As Integer, ByVal intStatus As Integer, ByVal intCurCmd As Integer, ByVal lngCount As Long)
            B(intToken) : U16(intStatus) : U16(intCurCmd) : I64(lngCount)
        End Sub

        Public Sub EnvChange(ByVal intType As Integer, ByVal strNew As String, ByVal strOld As String)
            B(&HE3) : U16(3 + 2 * (strNew.Length + strOld.Length)) : B(intType) : BVarchar(strNew) : BVarchar(strOld)
        End Sub

        Public Sub EnvChangeBytes(ByVal intType As Integer, ByVal abNew() As Byte, ByVal abOld() As Byte)
            B(&HE3) : U16(3 + abNew.Length + abOld.Length) : B(intType)
            B(abNew.Length) : Bytes(abNew) : B(abOld.Length) : Bytes(abOld)
        End Sub

        Public Sub ErrorToken(ByVal intNumber As Integer, ByVal intClass As Integer, ByVal strMessage As String)
            Dim w As New TdsWriter
            w.I32(intNumber) : w.B(1) : w.B(intClass) : w.UsVarchar(strMessage) : w.BVarchar("ZENLEVIO-SQL") : w.BVarchar("") : w.I32(1)
            Dim ab() As Byte = w.ToArray()
            B(&HAA) : U16(ab.Length) : Bytes(ab)
        End Sub

        Public Sub TypeInfo(ByVal col As ColumnInfo)
            Select Case col.Kind
                Case ColKind.Int4 : B(&H26) : B(4)
                Case ColKind.Int8 : B(&H26) : B(8)
                Case ColKind.Bit : B(&H68) : B(1)
                Case ColKind.Float : B(&H6D) : B(8)
                Case ColKind.DateTime : B(&H6F) : B(8)
                ' Decimals always go out with precision 38, not with the column's declared
                ' precision as SQL Server sends it.
                Case ColKind.Dec : B(&H6A) : B(17) : B(38) : B(col.Scale)
                ' Every string column is described as nvarchar(4000) or nvarchar(max) with one
                ' fixed collation, whatever length was declared, where SQL Server sends the
                ' declared length.
                Case Else : B(&HE7) : U16(If(col.IsMax, &HFFFF, 8000)) : Bytes(Collation)
            End Select
        End Sub

        ' v is already coerced for the column (SqlEngine.Coerce); Nothing is NULL.
        Public Sub Value(ByVal col As ColumnInfo, ByVal v As Object)
            ' A date before 1753 is silently sent as NULL here, whereas SQL Server's datetime
            ' cannot hold such a date and rejects it.
            If col.Kind = ColKind.DateTime AndAlso v IsNot Nothing AndAlso CDate(v).Year < 1753 Then v = Nothing
            Select Case col.Kind
                Case ColKind.Int4, ColKind.Int8, ColKind.Bit, ColKind.Float, ColKind.DateTime, ColKind.Dec
                    If v Is Nothing Then
                        B(0)
                        Return
                    End If
            End Select
            Select Case col.Kind
                Case ColKind.Int4 : B(4) : I32(CInt(v))
                Case ColKind.Int8 : B(8) : I64(CLng(v))
                Case ColKind.Bit : B(1) : B(If(CBool(v), 1, 0))
                Case ColKind.Float : B(8) : _bw.Write(CDbl(v))
                Case ColKind.DateTime
                    Dim dat As DateTime = CDate(v)
                    Dim lngTicks As Long = CLng(Math.Round(dat.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                    ' Time of day is rounded to 1/300 second and capped at the day's last unit, so
                    ' 23:59:59.999 gives 25919999.7, rounded to 25920000, capped to 25919999 and
                    ' stays on the same day; SQL Server rounds it up to the next midnight.
                    B(8) : I32(CInt((dat.Date - New DateTime(1900, 1, 1)).TotalDays)) : I32(CInt(Math.Min(lngTicks, 25919999L)))
                Case ColKind.Dec
                    Dim decValue As Decimal = CDec(v)
                    Dim decScaled As Decimal = Math.Abs(decValue)
                    For k As Integer = 1 To col.Scale
                        decScaled *= 10D
                    Next
                    Dim aintBits() As Integer = Decimal.GetBits(Decimal.Truncate(decScaled))
                    B(17) : B(If(decValue < 0, 0, 1)) : I32(aintBits(0)) : I32(aintBits(1)) : I32(aintBits(2)) : I32(0)
                Case Else
                    Dim ab() As Byte = If(v Is Nothing, Nothing, Encoding.Unicode.GetBytes(CStr(v)))
                    If col.IsMax Then
                        If ab Is Nothing Then
                            I64(-1L)
                        Else
                            I64(ab.Length)
                            If ab.Length > 0 Then I32(ab.Length) : Bytes(ab)
                            I32(0)
                        End If
                    ElseIf ab Is Nothing Then
                        U16(&HFFFF)
                    Else
                        U16(ab.Length) : Bytes(ab)
                    End If
            End Select
        End Sub

        Public Sub ColMetadata(ByVal lstCols As List(Of ColumnInfo))
            B(&H81) : U16(lstCols.Count)
            For Each col As ColumnInfo In lstCols
                ' Every column is marked nullable with user type 0, unlike SQL Server, which
                ' reports each column's real nullability and flags.
                I32(0) : U16(&H1) : TypeInfo(col) : BVarchar(col.Name)   ' flags: nullable
            Next
        End Sub

        Public Sub Row(ByVal lstCols As List(Of ColumnInfo), ByVal aobjValues() As Object)
            B(&HD1)
            For j As Integer = 0 To lstCols.Count - 1
                Value(lstCols(j), aobjValues(j))
            Next
        End Sub
    End Class

    ' Little-endian reader over one request message.
    Friend Class TdsReader
        Public Buf() As Byte
        Public Pos As Integer

        Public Sub New(ByVal ab() As Byte)
            Buf = ab
        End Sub

        Public Function B() As Integer
            Pos += 1
            Return Buf(Pos - 1)
        End Function

        Public Function U16() As Integer
            Pos += 2
            Return BitConverter.ToUInt16(Buf, Pos - 2)
        End Function

        Public Function I32() As Integer
            Pos += 4
            Return BitConverter.ToInt32(Buf, Pos - 4)
        End Function

        Public Function I64() As Long
            Pos += 8
            Return BitConverter.ToInt64(Buf, Pos - 8)
        End Function

        Public Function Bytes(ByVal n As Integer) As Byte()
            Dim ab(n - 1) As Byte
            Array.Copy(Buf, Pos, ab, 0, n)
            Pos += n
            Return ab
        End Function

        Public Function UStr(ByVal intChars As Integer) As String
            Return Encoding.Unicode.GetString(Bytes(2 * intChars))
        End Function

        ' TDS 7.2+ requests start with ALL_HEADERS, whose first DWORD is its total length.
        Public Sub SkipAllHeaders()
            If Buf.Length >= 4 Then
                Dim intTotal As Integer = BitConverter.ToInt32(Buf, 0)
                If intTotal >= 4 AndAlso intTotal <= Buf.Length Then Pos = intTotal
            End If
        End Sub

        Private Shared Function LittleEndian(ByVal ab() As Byte, ByVal intFrom As Integer, ByVal intCount As Integer) As Long
            Dim lng As Long = 0
            For k As Integer = intCount - 1 To 0 Step -1
                lng = (lng << 8) Or ab(intFrom + k)
            Next
            Return lng
        End Function

        Private Shared Function FromDateTime(ByVal intDays As Integer, ByVal lngTicks300 As Long) As DateTime
            Return New DateTime(1900, 1, 1).AddDays(intDays).AddTicks(CLng(Math.Round(lngTicks300 * TimeSpan.TicksPerSecond / 300.0 / TimeSpan.TicksPerMillisecond)) * TimeSpan.TicksPerMillisecond)
        End Function

        Private Shared Function FromMoney(ByVal ab() As Byte) As Decimal
            If ab.Length = 4 Then Return BitConverter.ToInt32(ab, 0) / 10000D
            Return ((CLng(BitConverter.ToInt32(ab, 0)) << 32) Or BitConverter.ToUInt32(ab, 4)) / 10000D
        End Function

        ' TYPE_INFO then a value, as in an RPC parameter; col receives the type. Nothing is NULL.
        Public Function ReadTypedValue(ByVal col As ColumnInfo) As Object
            Dim intType As Integer = B()
            col.Kind = ColKind.NVarchar
            Select Case intType
                Case &H1F : Return Nothing
                Case &H30 : col.Kind = ColKind.Int4 : Return B()
                Case &H32 : col.Kind = ColKind.Bit : Return B() <> 0
                Case &H34 : col.Kind = ColKind.Int4 : Return CInt(BitConverter.ToInt16(Bytes(2), 0))
                Case &H38 : col.Kind = ColKind.Int4 : Return I32()
                Case &H7F : col.Kind = ColKind.Int8 : Return I64()
                Case &H3B : col.Kind = ColKind.Float : Return CDbl(BitConverter.ToSingle(Bytes(4), 0))
                Case &H3E : col.Kind = ColKind.Float : Return BitConverter.ToDouble(Bytes(8), 0)
                Case &H3C, &H7A : col.Kind = ColKind.Dec : col.Scale = 4 : Return FromMoney(Bytes(If(intType = &H3C, 8, 4)))
                Case &H3D : col.Kind = ColKind.DateTime : Return FromDateTime(I32(), CUInt(I32() And &HFFFFFFFFL))
                Case &H3A : col.Kind = ColKind.DateTime : Return New DateTime(1900, 1, 1).AddDays(U16()).AddMinutes(U16())
                Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                    Dim intMax As Integer = B()
                    Select Case intType
                        Case &H26 : col.Kind = If(intMax > 4, ColKind.Int8, ColKind.Int4)
                        Case &H68 : col.Kind = ColKind.Bit
                        Case &H6D : col.Kind = ColKind.Float
                        Case &H6E : col.Kind = ColKind.Dec : col.Scale = 4
                        Case &H6F : col.Kind = ColKind.DateTime
                    End Select
                    Dim intLen As Integer = B()
                    If intLen = 0 Then Return Nothing
                    Dim ab() As Byte = Bytes(intLen)
                    Select Case intType
                        Case &H26
                            If intLen = 8 Then Return BitConverter.ToInt64(ab, 0)
                            Return If(intLen = 1, CInt(ab(0)), If(intLen = 2, CInt(BitConverter.ToInt16(ab, 0)), BitConverter.ToInt32(ab, 0)))
                        Case &H68 : Return ab(0) <> 0
                        Case &H6D : Return If(intLen = 4, CDbl(BitConverter.ToSingle(ab, 0)), BitConverter.ToDouble(ab, 0))
                        Case &H6E : Return FromMoney(ab)
                        Case &H6F
                            If intLen = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(ab, 0)).AddMinutes(BitConverter.ToUInt16(ab, 2))
                            Return FromDateTime(BitConverter.ToInt32(ab, 0), BitConverter.ToUInt32(ab, 4))
                        ' A uniqueidentifier parameter becomes its string form in an nvarchar
                        ' column, where SQL Server keeps it as a GUID.
                        Case Else : Return New Guid(ab).ToString()
                    End Select
                Case &H6A, &H6C, &H37, &H3F
                    B() : B()
                    col.Kind = ColKind.Dec : col.Scale = B()
                    Dim intLen As Integer = B()
                    If intLen = 0 Then Return Nothing
                    Dim blnPositive As Boolean = B() = 1
                    Dim ab(15) As Byte
                    Array.Copy(Bytes(intLen - 1), ab, intLen - 1)
                    Return New Decimal(BitConverter.ToInt32(ab, 0), BitConverter.ToInt32(ab, 4), BitConverter.ToInt32(ab, 8), Not blnPositive, CByte(col.Scale))
                Case &H28, &H29, &H2A, &H2B
                    col.Kind = ColKind.DateTime
                    Dim intScale As Integer = If(intType = &H28, 0, B())
                    Dim intLen As Integer = B()
                    If intLen = 0 Then Return Nothing
                    Dim ab() As Byte = Bytes(intLen)
                    Dim intTimeLen As Integer = If(intType = &H28, 0, If(intType = &H29, intLen, If(intType = &H2A, intLen - 3, intLen - 5)))
                    Dim lngTime As Long = LittleEndian(ab, 0, intTimeLen) * CLng(Math.Pow(10, 7 - intScale))
                    ' A time parameter becomes a DateTime on one fixed date rather than staying a
                    ' separate time value as in SQL Server.
                    Dim lngDays As Long = If(intType = &H29, 693595L, LittleEndian(ab, intTimeLen, 3))
                    Return New DateTime(1, 1, 1).AddDays(lngDays).AddTicks(lngTime)
                Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD
                    Dim intMax As Integer = U16()
                    Dim blnText As Boolean = intType <> &HA5 AndAlso intType <> &HAD
                    If blnText Then Bytes(5)
                    col.IsMax = (intMax = &HFFFF)
                    Dim ab() As Byte
                    If col.IsMax Then
                        If I64() = -1L Then Return Nothing
                        Dim ms As New MemoryStream
                        Do
                            Dim intChunk As Integer = I32()
                            If intChunk = 0 Then Exit Do
                            ms.Write(Bytes(intChunk), 0, intChunk)
                        Loop
                        ab = ms.ToArray()
                    Else
                        Dim intLen As Integer = U16()
                        If intLen = &HFFFF Then Return Nothing
                        ab = Bytes(intLen)
                    End If
                    If Not blnText Then Return ab
                    ' varchar and text parameters are decoded as Latin-1 rather than code page
                    ' 1252, which this collation names, so bytes 0x80 to 0x9F give other
                    ' characters than SQL Server would.
                    Return If(intType = &HE7 OrElse intType = &HEF, Encoding.Unicode.GetString(ab), Encoding.GetEncoding(28591).GetString(ab))
                Case &H63, &H23, &H22
                    I32()
                    If intType <> &H22 Then Bytes(5)
                    Dim intLen As Integer = I32()
                    If intLen = -1 Then Return Nothing
                    Dim ab() As Byte = Bytes(intLen)
                    If intType = &H22 Then Return ab
                    Return If(intType = &H63, Encoding.Unicode.GetString(ab), Encoding.GetEncoding(28591).GetString(ab))
                Case Else
                    Throw New SqlFailure(8009, "Parameter data type 0x" & intType.ToString("X2") & " is not supported by this SQL Server stand-in.")
            End Select
        End Function
    End Class

    ' One client connection.
    Friend Class TdsSession
        Private ReadOnly _srv As Server
        Private ReadOnly _cli As TcpClient
        Private ReadOnly _stm As NetworkStream
        Private ReadOnly _intSpid As Integer
        Private _intPacketSize As Integer = 4096
        Private _intPacketId As Integer
        Private ReadOnly _ctx As New SessionContext

        Public Sub New(ByVal srv As Server, ByVal cli As TcpClient, ByVal intSpid As Integer)
            _srv = srv
            _cli = cli
            _stm = cli.GetStream()
            _intSpid = intSpid
        End Sub

        Public Sub Run()
            Try
                Do
                    Dim intType As Integer
                    Dim abMsg() As Byte = ReadMessage(intType)
                    If abMsg Is Nothing Then Exit Do
                    Select Case intType
                        Case 18 : SendPrelogin()
                        Case 16 : If Not Login(abMsg) Then Exit Do
                        Case 1 : Batch(abMsg)
                        Case 3 : Rpc(abMsg)
                        Case 6
                            Dim w As New TdsWriter
                            ' Attention is acknowledged at once and cancels nothing, since each
                            ' request has already run to its end before the next message is read;
                            ' SQL Server would stop the running batch.
                            w.Done(&HFD, &H20, 0, 0)
                            Send(w)
                        ' Any other message type closes the connection without sending an error
                        ' token.
                        Case Else : Exit Do
                    End Select
                Loop
            Catch ex As IOException
            Catch ex As ObjectDisposedException
            Catch ex As SocketException
            Finally
                _cli.Close()
                _srv.Forget(_cli)
            End Try
        End Sub

        Private Function ReadFully(ByVal n As Integer) As Byte()
            Dim ab(n - 1) As Byte
            Dim intGot As Integer = 0
            Do While intGot < n
                Dim intRead As Integer = _stm.Read(ab, intGot, n - intGot)
                If intRead <= 0 Then Return Nothing
                intGot += intRead
            Loop
            Return ab
        End Function

        ' A whole message: packets up to the one marked end-of-message.
        Private Function ReadMessage(ByRef intType As Integer) As Byte()
            Dim ms As New MemoryStream
            Do
                Dim abHead() As Byte = ReadFully(8)
                If abHead Is Nothing Then Return Nothing
                intType = abHead(0)
                Dim intLen As Integer = abHead(2) * 256 + abHead(3)
                If intLen > 8 Then
                    Dim abBody() As Byte = ReadFully(intLen - 8)
                    If abBody Is Nothing Then Return Nothing
                    ms.Write(abBody, 0, abBody.Length)
                End If
                If (abHead(1) And 1) <> 0 Then Return ms.ToArray()
            Loop
        End Function

        Private Sub Send(ByVal w As TdsWriter)
            Dim ab() As Byte = w.ToArray()
            Dim intChunk As Integer = _intPacketSize - 8
            Dim intPos As Integer = 0
            Dim msOut As New MemoryStream
            Do
                Dim n As Integer = Math.Min(intChunk, ab.Length - intPos)
                Dim blnLast As Boolean = intPos + n >= ab.Length
                _intPacketId = (_intPacketId + 1) And &HFF
                msOut.Write(New Byte() {4, CByte(If(blnLast, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), CByte(_intSpid >> 8), CByte(_intSpid And &HFF), CByte(_intPacketId), 0}, 0, 8)
                msOut.Write(ab, intPos, n)
                intPos += n
                If blnLast Then Exit Do
            Loop
            Dim abOut() As Byte = msOut.ToArray()
            _stm.Write(abOut, 0, abOut.Length)
        End Sub

        Private Sub SendPrelogin()
            ' VERSION, ENCRYPTION = NOT_SUP, INSTOPT, MARS; offsets and lengths big-endian.
            Dim ab() As Byte = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                16, 0, 7, &HD0, 0, 0, 2, 0, 0}
            Dim w As New TdsWriter
            w.Bytes(ab)
            Send(w)
        End Sub

        Private Shared Function LoginString(ByVal ab() As Byte, ByVal intOffset As Integer) As String
            Return Encoding.Unicode.GetString(ab, BitConverter.ToUInt16(ab, intOffset), 2 * BitConverter.ToUInt16(ab, intOffset + 2))
        End Function

        Private Function Login(ByVal ab() As Byte) As Boolean
            Dim strUser As String = LoginString(ab, 40)
            Dim intPwdOffset As Integer = BitConverter.ToUInt16(ab, 44)
            Dim abPwd(2 * BitConverter.ToUInt16(ab, 46) - 1) As Byte
            For k As Integer = 0 To abPwd.Length - 1
                Dim b As Integer = ab(intPwdOffset + k) Xor &HA5
                abPwd(k) = CByte(((b << 4) And &HF0) Or (b >> 4))
            Next
            Dim strDb As String = LoginString(ab, 68)
            If strDb = "" Then strDb = "master"
            Dim w As New TdsWriter
            If Not _srv.CheckLogin(strUser, Encoding.Unicode.GetString(abPwd)) Then
                w.ErrorToken(18456, 14, "Login failed for user '" & strUser & "'.")
                w.Done(&HFD, 2, 0, 0)
                Send(w)
                Return False
            End If
            If Not _srv.Engine.DbExists(strDb) Then
                w.ErrorToken(4060, 11, "Cannot open database """ & strDb & """ requested by the login. The login failed.")
                w.Done(&HFD, 2, 0, 0)
                Send(w)
                Return False
            End If
            _ctx.CurrentDb = _srv.Engine.CanonicalName(strDb)
            Dim intRequested As Integer = BitConverter.ToInt32(ab, 8)
            w.EnvChange(1, _ctx.CurrentDb, "master")
            w.EnvChangeBytes(7, TdsWriter.Collation, New Byte() {})
            Dim strProg As String = "Microsoft SQL Server"
            w.B(&HAD) : w.U16(1 + 4 + 1 + 2 * strProg.Length + 4) : w.B(1)
            w.Bytes(New Byte() {&H74, 0, 0, 4})
            w.BVarchar(strProg)
            w.Bytes(New Byte() {16, 0, 7, &HD0})
            Dim intSize As Integer = If(intRequested >= 512 AndAlso intRequested <= 32767, intRequested, 4096)
            w.EnvChange(4, intSize.ToString(), "4096")
            w.Done(&HFD, 0, 0, 0)
            Send(w)
            _intPacketSize = intSize
            Return True
        End Function

        ' Each statement's results and DONE (DONEINPROC inside an RPC).
        Private Sub WriteResults(ByVal w As TdsWriter, ByVal results As List(Of StatementResult), ByVal blnInProc As Boolean)
            For Each r As StatementResult In results
                If r.Columns IsNot Nothing Then
                    w.ColMetadata(r.Columns)
                    For Each aobjRow As Object() In r.Rows
                        w.Row(r.Columns, aobjRow)
                    Next
                End If
                w.Done(If(blnInProc, &HFF, &HFD), 1 Or If(r.Count >= 0, &H10, 0), r.CurCmd, Math.Max(r.Count, 0))
            Next
        End Sub

        Private Shared Function AsFailure(ByVal ex As Exception) As SqlFailure
            If TypeOf ex Is SqlFailure Then Return CType(ex, SqlFailure)
            Return New SqlFailure(50000, ex.Message)
        End Function

        Private Sub Batch(ByVal ab() As Byte)
            Dim r As New TdsReader(ab)
            r.SkipAllHeaders()
            Dim strSql As String = Encoding.Unicode.GetString(ab, r.Pos, ab.Length - r.Pos)
            Dim results As New List(Of StatementResult)
            Dim err As SqlFailure = Nothing
            Try
                _srv.Engine.ExecuteBatch(_ctx, strSql, results)
            Catch ex As Exception
                err = AsFailure(ex)
            End Try
            Dim w As New TdsWriter
            WriteResults(w, results, False)
            If err IsNot Nothing Then w.ErrorToken(err.Number, 16, err.Message)
            w.Done(&HFD, If(err Is Nothing, 0, 2), 0, 0)
            Send(w)
        End Sub

        ' sp_executesql (ProcID 10 or by name) or a stored procedure by name; OUTPUT parameters
        ' come back as RETURNVALUE tokens after RETURNSTATUS.
        Private Sub Rpc(ByVal ab() As Byte)
            Dim r As New TdsReader(ab)
            Dim results As New List(Of StatementResult)
            Dim args As New List(Of ProcArg)
            Dim err As SqlFailure = Nothing
            Try
                r.SkipAllHeaders()
                Dim intNameLen As Integer = r.U16()
                Dim intProcId As Integer = 0
                Dim strProc As String = ""
                If intNameLen = &HFFFF Then intProcId = r.U16() Else strProc = r.UStr(intNameLen)
                r.U16()
                Do While r.Pos < ab.Length AndAlso ab(r.Pos) <> &H80 AndAlso ab(r.Pos) <> &HFF
                    Dim a As New ProcArg
                    a.Name = r.UStr(r.B())
                    a.IsOutput = (r.B() And 1) <> 0
                    a.Value = r.ReadTypedValue(a.Column)
                    args.Add(a)
                Loop
                Dim lstName As List(Of Tok) = SqlEngine.Tokenize(strProc)
                strProc = If(lstName.Count > 0, lstName(lstName.Count - 1).Text, "")
                If intProcId = 10 OrElse String.Equals(strProc, "sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                    _srv.Engine.ExecuteSql(_ctx, args, results)
                ElseIf intProcId <> 0 Then
                    ' Only sp_executesql is known by ID; other special IDs such as sp_prepare or
                    ' sp_cursoropen, which SQL Server accepts, fail here with error 2812.
                    Throw New SqlFailure(2812, "System procedure id " & intProcId.ToString() & " is not supported by this SQL Server stand-in.")
                Else
                    _srv.Engine.CallProcedure(_ctx, strProc, args, results)
                End If
            Catch ex As Exception
                err = AsFailure(ex)
            End Try
            Dim w As New TdsWriter
            WriteResults(w, results, True)
            If err IsNot Nothing Then
                w.ErrorToken(err.Number, 16, err.Message)
                w.Done(&HFE, 2, &HE0, 0)
            Else
                ' RETURNSTATUS is always 0, not the procedure's RETURN value that SQL Server
                ' sends.
                w.B(&H79) : w.I32(0)
                For k As Integer = 0 To args.Count - 1
                    If Not args(k).IsOutput Then Continue For
                    Dim col As ColumnInfo = args(k).Column
                    w.B(&HAC) : w.U16(k) : w.BVarchar(args(k).Name) : w.B(1) : w.I32(0) : w.U16(1)
                    w.TypeInfo(col)
                    w.Value(col, SqlEngine.Coerce(col, args(k).Value))
                Next
                w.Done(&HFE, 0, &HE0, 0)
            End If
            Send(w)
        End Sub
    End Class

End Namespace
