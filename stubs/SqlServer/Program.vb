' Stand-in for SQL Server: answers the part of TDS 7.4 that Mono's SqlClient sends for MYmodul's
' calls, on 127.0.0.1, and runs each statement on a SQLite file. Usage: SqlServer PORT DBFILE SCHEMA
' (the T-SQL script, split on GO lines, that creates a new file's tables).
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Module Program
    Dim DbFile As String
    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    ReadOnly Descriptor As Byte() = {1, 0, 0, 0, 0, 0, 0, 0}
    ReadOnly None As Byte() = {}

    Sub Main(args As String())
        DbFile = args(1)
        If Not File.Exists(DbFile) Then
            Using db = Open()
                For Each part In Regex.Split(File.ReadAllText(args(2)), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If part.Trim <> "" Then Call New SqliteCommand(part, db).ExecuteNonQuery()
                Next
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Threading.Tasks.Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Function Open() As SqliteConnection
        Dim db As New SqliteConnection("Data Source=" & DbFile)
        db.Open()
        db.CreateFunction(Of String)("newid", Function() Guid.NewGuid().ToString())
        db.CreateFunction(Of String)("getdate", Function() Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
        Return db
    End Function

    Sub Serve(client As TcpClient)
        Dim st = client.GetStream()
        Dim db As SqliteConnection = Nothing
        Try
            Do
                Dim h(7) As Byte, msg As New MemoryStream
                Do
                    st.ReadExactly(h, 0, 8)
                    Dim body(h(2) * 256 + h(3) - 9) As Byte
                    st.ReadExactly(body, 0, body.Length)
                    msg.Write(body, 0, body.Length)
                Loop Until (h(1) And 1) = 1
                Dim m = msg.ToArray(), o As New MemoryStream, w As New BinaryWriter(o)
                Select Case h(0)
                    Case &H12 ' PRELOGIN: version 12.0, encryption not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 12, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7
                        ' The LOGIN7 body is never read, so any user name and password are
                        ' accepted, where SQL Server refuses a failed login with an error.
                        db = Open()
                        Env(w, 7, Collation, None)
                        ' The database change always reports Feedback replacing master, whatever
                        ' database the login asked for, while SQL Server reports the database the
                        ' login chose.
                        Env(w, 1, Encoding.Unicode.GetBytes("Feedback"), Encoding.Unicode.GetBytes("master"))
                        Tok(w, &HAD, Sub(b)
                                         b.Write(New Byte() {1, &H74, 0, 0, 4})
                                         BVar(b, "SQL Server")
                                         b.Write(New Byte() {12, 0, 0, 0})
                                     End Sub)
                        Done(w, 0, 0, 0)
                    Case 1 ' SQL batch
                        Dim p = BitConverter.ToInt32(m, 0)
                        Execute(db, Encoding.Unicode.GetString(m, p, m.Length - p), Nothing, w)
                    Case 3 ' RPC: sp_executesql with @stmt, @params and the named values
                        Rpc(db, m, w)
                    Case &HE ' transaction manager: 5 begin, 7 commit, 8 rollback
                        Dim req = BitConverter.ToUInt16(m, BitConverter.ToInt32(m, 0))
                        ' A failed BEGIN, COMMIT or ROLLBACK is dropped and success is still sent,
                        ' while SQL Server answers such a failure with an error token.
                        Try
                            Call New SqliteCommand(If(req = 5, "BEGIN IMMEDIATE", If(req = 7, "COMMIT", "ROLLBACK")), db).ExecuteNonQuery()
                        Catch ex As SqliteException
                        End Try
                        Env(w, If(req = 5, 8, req + 2), If(req = 5, Descriptor, None), If(req = 5, None, Descriptor))
                        Done(w, 0, 0, 0)
                    Case Else ' attention
                        Done(w, &H20, 0, 0)
                End Select
                Send(st, o.ToArray())
            Loop
        Catch ex As Exception
        Finally
            db?.Dispose()
            client.Close()
        End Try
    End Sub

    Sub Rpc(db As SqliteConnection, m As Byte(), w As BinaryWriter)
        Dim p = BitConverter.ToInt32(m, 0)
        p += If(BitConverter.ToUInt16(m, p) = &HFFFF, 4, 2 + 2 * BitConverter.ToUInt16(m, p)) + 2
        Dim sql As String = Nothing, prms As New List(Of SqliteParameter), i = 0
        While p < m.Length
            Dim name = Encoding.Unicode.GetString(m, p + 1, m(p) * 2)
            p += 2 + m(p) * 2
            Dim t = m(p), v As Object = DBNull.Value
            If t = &HE7 Then
                Dim max = BitConverter.ToUInt16(m, p + 1)
                p += 8
                If max = &HFFFF Then
                    Dim text As New MemoryStream, n As Integer, total = BitConverter.ToInt64(m, p)
                    p += 8
                    If total <> -1 Then
                        Do
                            n = BitConverter.ToInt32(m, p)
                            text.Write(m, p + 4, n)
                            p += 4 + n
                        Loop While n > 0
                        v = Encoding.Unicode.GetString(text.ToArray())
                    End If
                Else
                    Dim n = BitConverter.ToUInt16(m, p)
                    If n <> &HFFFF Then v = Encoding.Unicode.GetString(m, p + 2, n) : p += n
                    p += 2
                End If
            Else ' INTN, BITN, GUIDN
                Dim n = m(p + 2)
                p += 3
                If n = 16 Then
                    Dim g(15) As Byte
                    Array.Copy(m, p, g, 0, 16)
                    v = New Guid(g).ToString()
                ElseIf n > 0 Then
                    v = If(n = 8, BitConverter.ToInt64(m, p), If(n = 4, BitConverter.ToInt32(m, p), If(n = 2, BitConverter.ToInt16(m, p), CLng(m(p)))))
                End If
                p += n
            End If
            If i = 0 Then sql = v Else If i > 1 Then prms.Add(New SqliteParameter(name, v))
            i += 1
        End While
        Execute(db, sql, prms, w)
    End Sub

    Sub Execute(db As SqliteConnection, sql As String, prms As List(Of SqliteParameter), w As BinaryWriter)
        sql = Regex.Replace(Regex.Replace(sql, "\[dbo\]\.", "", RegexOptions.IgnoreCase), "(?<![\w'])N'", "'")
        Dim top = Regex.Match(sql, "\btop\s+(\d+)\s", RegexOptions.IgnoreCase)
        ' Only the first TOP n is rewritten, and its limit goes on the end of the whole text, so
        ' unlike SQL Server it does not stay bound to its own subquery or to one statement of a
        ' batch.
        If top.Success Then sql = sql.Remove(top.Index, top.Length) & " limit " & top.Groups(1).Value
        Try
            Using cmd As New SqliteCommand(sql, db)
                If prms IsNot Nothing Then cmd.Parameters.AddRange(prms)
                Using r = cmd.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then Result(r, w)
                    Loop While r.NextResult()
                    Done(w, &H10, 0, Math.Max(r.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As Exception
            Tok(w, &HAA, Sub(b)
                             ' Every failure goes out as error 50000, state 1, class 16 with no
                             ' server or procedure name, where SQL Server sends the number and
                             ' severity of the actual error.
                             b.Write(50000)
                             b.Write(New Byte() {1, 16})
                             b.Write(CUShort(ex.Message.Length))
                             b.Write(Encoding.Unicode.GetBytes(ex.Message))
                             b.Write(New Byte() {0, 0})
                             b.Write(1)
                         End Sub)
            Done(w, 2, 0, 0)
        End Try
    End Sub

    ' COLMETADATA, ROWs and DONE; each column typed by its declared type, an expression by its value.
    Sub Result(r As SqliteDataReader, w As BinaryWriter)
        Dim n = r.FieldCount, t(n - 1) As Byte, rows = 0
        w.Write(CByte(&H81))
        w.Write(CUShort(n))
        For i = 0 To n - 1
            Dim decl = r.GetDataTypeName(i).ToLower()
            ' Columns come back only as uniqueidentifier, bit, four-byte int, datetime or
            ' nvarchar(4000), so a bigint goes out as int and any other type as text, unlike SQL
            ' Server's declared types.
            t(i) = If(decl.Contains("unique"), &H24, If(decl = "bit", &H68, If(decl.Contains("int"), &H26, If(decl.Contains("date"), &H6F, &HE7))))
            w.Write(0)
            w.Write(CUShort(1))
            w.Write(t(i))
            If t(i) = &HE7 Then w.Write(CUShort(8000)) : w.Write(Collation) Else w.Write(Size(t(i)))
            BVar(w, r.GetName(i))
        Next
        While r.Read()
            rows += 1
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                Dim x = r.GetValue(i)
                If t(i) = &HE7 Then
                    Dim b = If(IsDBNull(x), Nothing, Encoding.Unicode.GetBytes(Convert.ToString(x, CultureInfo.InvariantCulture)))
                    w.Write(If(b Is Nothing, &HFFFFUS, CUShort(b.Length)))
                    If b IsNot Nothing Then w.Write(b)
                ElseIf IsDBNull(x) Then
                    w.Write(CByte(0))
                Else
                    w.Write(Size(t(i)))
                    Select Case t(i)
                        Case &H24 : w.Write(Guid.Parse(CStr(x)).ToByteArray())
                        Case &H68 : w.Write(CByte(If(CLng(x) <> 0, 1, 0)))
                        Case &H26 : w.Write(CInt(x))
                        Case Else
                            Dim d = Date.Parse(CStr(x), CultureInfo.InvariantCulture)
                            w.Write((d - #1/1/1900#).Days)
                            w.Write(CInt(d.TimeOfDay.TotalMilliseconds * 0.3))
                    End Select
                End If
            Next
        End While
        Done(w, &H11, &HC1, rows)
    End Sub

    Function Size(t As Byte) As Byte
        Return If(t = &H26, 4, If(t = &H68, 1, If(t = &H24, 16, 8)))
    End Function

    Sub Tok(w As BinaryWriter, token As Byte, fill As Action(Of BinaryWriter))
        Dim o As New MemoryStream
        fill(New BinaryWriter(o))
        w.Write(token)
        w.Write(CUShort(o.Length))
        w.Write(o.ToArray())
    End Sub

    ' ENVCHANGE; the database (type 1) counts its lengths in characters.
    Sub Env(w As BinaryWriter, type As Byte, now As Byte(), old As Byte())
        Dim unit = If(type = 1, 2, 1)
        Tok(w, &HE3, Sub(b)
                         b.Write(type)
                         b.Write(CByte(now.Length \ unit))
                         b.Write(now)
                         b.Write(CByte(old.Length \ unit))
                         b.Write(old)
                     End Sub)
    End Sub

    Sub BVar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub Done(w As BinaryWriter, status As Integer, command As Integer, count As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(count)
    End Sub

    ' Splits a reply into packets of type 4 (tabular result) of at most 4096 bytes.
    Sub Send(st As Stream, data As Byte())
        Dim i = 0, id = 1
        Do
            Dim n = Math.Min(4088, data.Length - i)
            Dim h As Byte() = {4, If(i + n = data.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0}
            st.Write(h, 0, 8)
            st.Write(data, i, n)
            i += n
            id += 1
        Loop While i < data.Length
    End Sub
End Module
