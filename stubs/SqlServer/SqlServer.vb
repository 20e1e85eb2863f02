' Stands in for SQL Server: a small TDS 7.4 server on 127.0.0.1 that serves the eight stored
' procedures of src/schema.sql, with the same meaning, on the user log-in rows that it keeps in memory.
' Usage: dotnet bin/SqlServer.dll PORT
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module SqlServer
    ' The columns of userLogInfo: userID, userLogName, userPassword, userName, userType, userActive, userCreatedOn
    ReadOnly ColumnNames As String() = {"userID", "userLogName", "userPassword", "userName", "userType", "userActive", "userCreatedOn"}
    ''' <summary>
    ''' Rows exist only in this process's memory and are lost when it ends, unlike SQL Server, which
    ''' keeps table data on disk.
    ''' </summary>
    ReadOnly Rows As New List(Of Object())
    Dim lastID As Decimal = 0
    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    ReadOnly DecimalType As Byte() = {&H6A, 17, 18, 0}
    ReadOnly NVarCharType As Byte() = New Byte() {&HE7, &H40, &H1F}.Concat(Collation).ToArray()

    Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Serve(client.GetStream())).Start()
        Loop
    End Sub

    Sub Serve(s As Stream)
        Try
            Do
                Dim type As Byte
                Dim message = Receive(s, type)
                Dim w As New BinaryWriter(New MemoryStream)
                Select Case type
                    Case &H12 ' PRELOGIN: version 16.0, encryption not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                    ' Any LOGIN7 is acknowledged without looking at its user name or password,
                    ' unlike SQL Server, which rejects credentials it cannot verify.
                    Case &H10 ' LOGIN7: the collation, then LOGINACK for TDS 7.4 and DONE
                        w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
                        w.Write(CByte(&HAD)) : w.Write(CUShort(1 + 4 + 1 + 2 * 10 + 4)) : w.Write(New Byte() {1, &H74, 0, 0, 4})
                        Text(w, "SqlServer") : w.Write(New Byte() {16, 0, 0, 0})
                        Done(w, &HFD, 0, 0)
                    Case &H3 ' RPC
                        Rpc(New BinaryReader(New MemoryStream(message)), w)
                End Select
                Send(s, CType(w.BaseStream, MemoryStream).ToArray())
            Loop
        Catch ex As EndOfStreamException
        Finally
            s.Close()
        End Try
    End Sub

    Function Receive(s As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            s.ReadExactly(header)
            type = header(0)
            Dim payload(header(2) * 256 + header(3) - 9) As Byte
            s.ReadExactly(payload)
            message.Write(payload)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Sub Send(s As Stream, data As Byte())
        Dim offset = 0, id = 1
        Do
            Dim n = Math.Min(4088, data.Length - offset)
            Dim last = offset + n = data.Length
            s.Write(New Byte() {4, If(last, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id, 0})
            s.Write(data, offset, n)
            offset += n : id += 1
            If last Then Exit Sub
        Loop
    End Sub

    Sub Rpc(r As BinaryReader, w As BinaryWriter)
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadUInt16() * 2))
        r.ReadUInt16()
        Dim p As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim outputs As New List(Of (Ordinal As Integer, Name As String, Type As Byte()))
        Do While r.BaseStream.Position < r.BaseStream.Length
            Dim paramName = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            Dim output = (r.ReadByte() And 1) = 1
            Dim type = r.ReadByte()
            Dim typeInfo = {type}.Concat(r.ReadBytes(If(IsDecimal(type), 3, 7))).ToArray()
            p(paramName) = ReadValue(r, typeInfo)
            If output Then outputs.Add((p.Count - 1, paramName, typeInfo))
        Loop

        Dim result As List(Of Object()) = Nothing, count = 0
        Dim byID As Predicate(Of Object()) = Function(row) row(0) = p("@userID")
        Dim byLogIn As Predicate(Of Object()) = Function(row) row(1) = p("@name") AndAlso row(2) = p("@password")
        SyncLock Rows
            ' A procedure name not listed here returns only a DONE token with count 0. SQL Server
            ' would instead raise an error for a procedure that does not exist.
            Select Case name
                Case "bigSelectLogInfo" : result = New List(Of Object())(Rows)
                Case "spSelectUserByUserID" : result = Rows.FindAll(byID)
                Case "spInsertUserLogInfo"
                    lastID += 1
                    Rows.Add({lastID, p("@userLogName"), p("@userPassword"), p("@userName"), p("@userType"), p("@userActive"), Date.Now})
                    count = 1
                Case "spUpdateUserLogInfo"
                    For Each row In Rows.FindAll(byID)
                        row(1) = p("@userLogName") : row(2) = p("@userPassword") : row(3) = p("@userName")
                        row(4) = p("@userType") : row(5) = p("@userActive")
                        count += 1
                    Next
                Case "spDeleteUserByID" : count = Rows.RemoveAll(byID)
                Case "spSelectAuthenticateUser" : p("@myCount") = CDec(Rows.FindAll(byLogIn).Count)
                Case "spSelectUserLogID" : p("@myCount") = Rows.Find(byLogIn)?(0)
                Case "spSelectPasswordByEmail" : p("@password") = Rows.Find(Function(row) row(3) = p("@userName"))?(2)
            End Select
        End SyncLock

        If result IsNot Nothing Then
            w.Write(CByte(&H81)) : w.Write(CUShort(ColumnNames.Length))
            For i = 0 To ColumnNames.Length - 1
                w.Write(0) : w.Write(CUShort(1)) : w.Write(ColumnType(i)) : Text(w, ColumnNames(i))
            Next
            For Each row In result
                w.Write(CByte(&HD1))
                For i = 0 To ColumnNames.Length - 1
                    WriteValue(w, ColumnType(i), row(i))
                Next
            Next
            Done(w, &HFF, &H11, result.Count)
        End If
        For Each o In outputs ' RETURNVALUE
            w.Write(CByte(&HAC)) : w.Write(CUShort(o.Ordinal)) : Text(w, o.Name) : w.Write(CByte(1)) : w.Write(0) : w.Write(CUShort(0))
            w.Write(o.Type) : WriteValue(w, o.Type, p(o.Name))
        Next
        Done(w, &HFE, &H10, count)
    End Sub

    Function ColumnType(i As Integer) As Byte()
        Return If(i = 0, DecimalType, If(i = 6, New Byte() {&H6F, 8}, NVarCharType))
    End Function

    Function ReadValue(r As BinaryReader, typeInfo As Byte()) As Object
        If IsDecimal(typeInfo(0)) Then
            Dim n = r.ReadByte()
            If n = 0 Then Return Nothing
            Dim positive = r.ReadByte() = 1
            Dim magnitude = r.ReadBytes(n - 1).Concat(New Byte(11) {}).ToArray()
            Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), Not positive, typeInfo(3))
        End If
        Dim length = r.ReadUInt16()
        Return If(length = &HFFFF, Nothing, TextEncoding(typeInfo).GetString(r.ReadBytes(length)))
    End Function

    Sub WriteValue(w As BinaryWriter, typeInfo As Byte(), value As Object)
        If IsDecimal(typeInfo(0)) Then
            If value Is Nothing Then w.Write(CByte(0)) : Exit Sub
            Dim bits = Decimal.GetBits(Decimal.Round(value, typeInfo(3)))
            w.Write(CByte(17)) : w.Write(CByte(If(value < 0, 0, 1)))
            w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
        ElseIf typeInfo(0) = &H6F Then
            Dim moment As Date = value
            w.Write(CByte(8)) : w.Write((moment.Date - #1/1/1900#).Days) : w.Write(CInt(moment.TimeOfDay.TotalMilliseconds * 0.3))
        ElseIf value Is Nothing Then
            w.Write(&HFFFFUS)
        Else
            Dim bytes = TextEncoding(typeInfo).GetBytes(CStr(value))
            w.Write(CUShort(bytes.Length)) : w.Write(bytes)
        End If
    End Sub

    Function IsDecimal(type As Byte) As Boolean
        Return type = &H6A OrElse type = &H6C ' DECIMALN, NUMERICN
    End Function

    Function TextEncoding(typeInfo As Byte()) As Encoding
        Return If((typeInfo(0) And &H40) <> 0, Encoding.Unicode, Encoding.Latin1)
    End Function

    Sub Text(w As BinaryWriter, value As String)
        w.Write(CByte(value.Length)) : w.Write(Encoding.Unicode.GetBytes(value))
    End Sub

    Sub Done(w As BinaryWriter, token As Byte, status As UShort, count As Long)
        w.Write(token) : w.Write(status) : w.Write(CUShort(0)) : w.Write(count)
    End Sub
End Module
