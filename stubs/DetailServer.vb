' Stand-in for SQL Server and the shop's "Detail" database, for running and testing the library
' where no SQL Server can be had. It speaks the part of the TDS protocol that System.Data.SqlClient
' uses for the library's calls (login, transactions, stored procedure calls) and keeps the data in
' memory: articles come from articles.txt, registers, tickets, lines and payments are made by the
' calls. Start: mono DetailServer.exe [port] [user] [password]
Module DetailServer
    ''' <summary>
    ''' All sessions share these in-memory tables, and a change made inside one session's
    ''' transaction is seen by the others at once. SQL Server, by contrast, uses read-committed
    ''' isolation by default, which keeps other sessions' uncommitted rows from view.
    ''' </summary>
    Public ReadOnly Tables As New Dictionary(Of String, List(Of Object()))
    Public User As String = "sa", Password As String = "Detail"

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 1433)
        If args.Length > 2 Then User = args(1) : Password = args(2)
        For Each t In {"articles", "caisses", "tickets", "lignes", "reglements"}
            Tables(t) = New List(Of Object())
        Next
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Globalization.CultureInfo.DefaultThreadCurrentCulture = inv
        For Each line In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "articles.txt"))
            Dim f = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If f.Length < 6 OrElse f(0).StartsWith("#") Then Continue For
            ' idArt, idDepot, stock, sale price, purchase price, VAT rate
            Tables("articles").Add({CLng(f(0)), CLng(f(1)), CLng(f(2)), Decimal.Parse(f(3), inv), Decimal.Parse(f(4), inv), Decimal.Parse(f(5), inv)})
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Detail stand-in listening on 127.0.0.1:{0}", port)
        Do
            Dim session As New Session With {.Client = listener.AcceptTcpClient()}
            Call New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}.Start()
        Loop
    End Sub
End Module

Class Session
    Public Client As TcpClient
    Private o As MemoryStream
    Private undo As List(Of Action)
    Private ReadOnly descriptor As Byte() = BitConverter.GetBytes(CLng(GetHashCode()))
    Private Shared ReadOnly Latin As Encoding = Encoding.GetEncoding(1252)

    Sub Run()
        Dim s = Client.GetStream()
        Try
            Do
                Dim type As Byte, msg As New MemoryStream, last = False
                While Not last ' a message is packets up to the one marked last
                    Dim h = ReadFull(s, 8)
                    type = h(0) : last = (h(1) And 1) = 1
                    Dim body = ReadFull(s, h(2) * 256 + h(3) - 8)
                    msg.Write(body, 0, body.Length)
                End While
                Dim p = msg.ToArray(), r As New BinaryReader(New MemoryStream(p))
                o = New MemoryStream
                ' Each request runs whole under one lock over every table, so requests from
                ' different sessions never overlap. SQL Server runs them concurrently.
                SyncLock Tables
                    Select Case type
                        Case &H12 : PreLogin()
                        Case &H10 : Login(p)
                        Case &HE : r.ReadBytes(r.ReadInt32() - 4) : Transaction(r.ReadUInt16()) ' after ALL_HEADERS
                        Case 3 : r.ReadBytes(r.ReadInt32() - 4) : Rpc(r)
                    End Select
                End SyncLock
                Dim b = o.ToArray() ' one tabular-result packet: the answers stay far below 4096 bytes
                s.Write(Cat(CByte(4), CByte(1), CByte((b.Length + 8) >> 8), CByte((b.Length + 8) And 255), 0S, CByte(1), CByte(0)), 0, 8)
                s.Write(b, 0, b.Length)
            Loop
        Catch ex As Exception ' connection closed or lost
        Finally
            SyncLock Tables
                Rollback()
            End SyncLock
            Client.Close()
        End Try
    End Sub

    Shared Function ReadFull(s As Stream, n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = s.Read(b, got, n - got)
            If k = 0 Then Throw New EndOfStreamException()
            got += k
        End While
        Return b
    End Function

    ' Bytes of the parts in order: a Byte, a Byte(), a String as B_VARCHAR, a number little-endian.
    Shared Function Cat(ParamArray parts() As Object) As Byte()
        Dim m As New MemoryStream
        For Each part In parts
            Dim b As Byte()
            If TypeOf part Is Byte() Then
                b = part
            ElseIf TypeOf part Is Byte Then
                b = New Byte() {part}
            ElseIf TypeOf part Is String Then
                b = Cat(CByte(part.Length), Encoding.Unicode.GetBytes(part))
            Else
                b = BitConverter.GetBytes(part)
            End If
            m.Write(b, 0, b.Length)
        Next
        Return m.ToArray()
    End Function

    Sub Put(ParamArray parts() As Object)
        Dim b = Cat(parts)
        o.Write(b, 0, b.Length)
    End Sub

    Sub Token(type As Byte, ParamArray body() As Object)
        Dim b = Cat(body)
        Put(type, CShort(b.Length), b)
    End Sub

    Sub Done(token As Byte, status As Short, command As Short)
        Put(token, status, command, 0L)
    End Sub

    Sub [Error](number As Integer, severity As Byte, message As String, proc As String)
        Token(&HAA, number, CByte(1), severity, CShort(message.Length), Encoding.Unicode.GetBytes(message), "Detail", proc, 1)
    End Sub

    Sub PreLogin()
        ' option table: VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID (empty), MARS
        Put(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                        10, 0, 0, 0, 0, 0, 2, 0, 0})
    End Sub

    Sub Login(p As Byte())
        For i = BitConverter.ToUInt16(p, 44) To BitConverter.ToUInt16(p, 44) + BitConverter.ToUInt16(p, 46) * 2 - 1
            Dim b = p(i) Xor &HA5 ' undo the client's password scrambling
            p(i) = ((b << 4) Or (b >> 4)) And 255
        Next
        Dim user = Field(p, 40), db = Field(p, 68)
        If user <> DetailServer.User OrElse Field(p, 44) <> DetailServer.Password Then
            Console.WriteLine("login refused for {0}", user)
            [Error](18456, 14, String.Format("Login failed for user '{0}'.", user), "")
            Done(&HFD, 2, 0)
            Return
        End If
        ' Any database name is accepted here, and an empty one becomes Detail. SQL Server refuses
        ' a login to a database it does not have.
        If db = "" Then db = "Detail"
        Token(&HE3, CByte(1), db, db)
        Token(&HE3, CByte(7), CByte(5), New Byte() {9, 4, &HD0, 0, &H34}, CByte(0))
        Token(&HAD, CByte(1), New Byte() {&H74, 0, 0, 4}, "Detail stand-in", New Byte() {10, 0, 0, 0})
        Done(&HFD, 0, 0)
    End Sub

    Shared Function Field(p As Byte(), at As Integer) As String
        Return Encoding.Unicode.GetString(p, BitConverter.ToUInt16(p, at), BitConverter.ToUInt16(p, at + 2) * 2)
    End Function

    Sub Transaction(request As UShort)
        Select Case request
            Case 5
                undo = New List(Of Action)
                Token(&HE3, CByte(8), CByte(8), descriptor, CByte(0))
            Case 7
                If undo IsNot Nothing Then Console.WriteLine("commit")
                undo = Nothing
                Token(&HE3, CByte(9), CByte(0), CByte(8), descriptor)
            Case 8
                Rollback()
                Token(&HE3, CByte(10), CByte(0), CByte(8), descriptor)
        End Select
        Done(&HFD, 0, 0)
    End Sub

    Sub Rollback()
        If undo Is Nothing Then Return
        For i = undo.Count - 1 To 0 Step -1
            undo(i)()
        Next
        Console.WriteLine("rollback: {0} change(s) undone", undo.Count)
        undo = Nothing
    End Sub

    Sub Rpc(r As BinaryReader)
        r.ReadBytes(6) ' 0xFFFF, procedure id 10 (sp_executesql), option flags
        Dim names As New List(Of String), outputs As New List(Of Boolean), types As New List(Of Byte)
        Dim sizes As New List(Of Byte), values As New List(Of Object)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            outputs.Add((r.ReadByte() And 1) = 1)
            Dim type = r.ReadByte(), size As Byte = 0, value As Object = Nothing
            If type = &HE7 OrElse type = &HA7 Then ' NVARCHAR, BIGVARCHAR: max length, collation
                r.ReadBytes(7)
                Dim n = r.ReadUInt16()
                If n <> &HFFFF Then value = If(type = &HE7, Encoding.Unicode, Latin).GetString(r.ReadBytes(n))
            Else ' INTN, BITN, NUMERICN (with precision and scale), DATETIMN
                size = r.ReadByte()
                Dim scale = If(type = &H6C, r.ReadBytes(2)(1), CByte(0))
                Dim b = r.ReadBytes(r.ReadByte()), m(15) As Byte
                If b.Length = 4 AndAlso type = &H26 Then
                    value = CLng(BitConverter.ToInt32(b, 0))
                ElseIf b.Length = 8 AndAlso type = &H26 Then
                    value = BitConverter.ToInt64(b, 0)
                ElseIf b.Length = 1 Then
                    value = b(0) <> 0
                ElseIf type = &H6C AndAlso b.Length > 0 Then
                    Array.Copy(b, 1, m, 0, b.Length - 1)
                    value = New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, scale)
                ElseIf b.Length = 8 Then
                    value = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(BitConverter.ToUInt32(b, 4) / 0.3)
                End If
            End If
            names.Add(name) : types.Add(type) : sizes.Add(size) : values.Add(value)
        End While

        ' The statement names the procedure and which @pN each of its parameters takes.
        Dim statement As String = values(0)
        Dim proc = Regex.Match(statement, "\[dbo\]\.\[(\w+)\]").Groups(1).Value
        Dim v As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"RETURN_VALUE", 0L}}
        Dim param As New Dictionary(Of String, String) From {{"@RETURN_VALUE", "RETURN_VALUE"}}
        For Each a As Match In Regex.Matches(statement, "@(\w+) = (@p\d+)")
            param(a.Groups(2).Value) = a.Groups(1).Value
            v(a.Groups(1).Value) = values(names.IndexOf(a.Groups(2).Value))
        Next
        Try
            Execute(proc, v)
        Catch ex As Exception
            Console.WriteLine("{0} failed: {1}", proc, ex.Message)
            ' Every failing procedure is reported as error 50000 carrying its message. SQL Server
            ' gives its own numbers, such as 2812 for an unknown procedure or 547 for a foreign
            ' key conflict.
            [Error](50000, 16, ex.Message, proc)
            Done(&HFE, 2, &HE0)
            Return
        End Try

        Put(CByte(&H79), 0) ' RETURNSTATUS
        For i = 0 To names.Count - 1
            If Not outputs(i) Then Continue For
            Dim value = v(param(names(i)))
            Put(CByte(&HAC), CShort(i), names(i), CByte(1), 0, 0S, types(i))
            If types(i) = &H26 Then ' INTN: int or bigint, as declared
                Put(sizes(i), CByte(If(value Is Nothing, 0, sizes(i))))
                If value IsNot Nothing Then Put(If(sizes(i) = 4, CObj(CInt(value)), CLng(value)))
            ElseIf types(i) = &H68 Then ' BITN
                Put(CByte(1), CByte(If(value Is Nothing, 0, 1)))
                If value IsNot Nothing Then Put(CByte(If(value, 1, 0)))
            ElseIf value Is Nothing Then ' NUMERICN
                Put(CByte(17), CByte(38), CByte(0), CByte(0))
            Else
                Dim bits = Decimal.GetBits(value)
                Put(CByte(17), CByte(38), CByte((bits(3) >> 16) And 255), CByte(17), CByte(If(bits(3) < 0, 0, 1)), bits(0), bits(1), bits(2), 0)
            End If
        Next
        Done(&HFE, 0, &HE0)
    End Sub

    ' The procedures of the Detail database; v holds the parameters by name and takes the outputs.
    Sub Execute(proc As String, v As Dictionary(Of String, Object))
        Select Case proc
            Case "GetCaisse"
                Dim c = Find("caisses", Function(r) r(1) = v("idMag") AndAlso r(2) = v("date"))
                v("id") = If(c Is Nothing, 0L, c(0))
                v("closed") = c?(4)
            Case "AddCaisse"
                v("id") = Insert("caisses", v("idMag"), v("date"), v("montantInit"), v("cloture"))
            Case "AddTicket"
                Need("caisses", v("idCaisse"))
                v("num") = CLng(Tables("tickets").Where(Function(r) r(1) = v("idCaisse")).Count() + 1)
                v("id") = Insert("tickets", v("idCaisse"), v("num"), v("idVendeur"), v("montant"), v("nomClient"), v("optionTicket"), v("heure"), v("idFidel"))
            Case "MS_DataInterfaceGetArtInfo"
                Dim a = Find("articles", Function(r) r(0) = v("idArt"))
                v("pam") = a?(4)
                v("tva") = a?(5)
            Case "AddTicketLigne"
                Need("tickets", v("idTicket"))
                Need("articles", v("idArticle"))
                v("id") = Insert("lignes", v("idTicket"), v("idArticle"), v("pVente"), v("remise"), v("idTypeRemise"), v("TVA"), v("pAchat"), v("idAncienArticle"), v("quantite"))
            Case "MS_DataInterfaceUpdateStock"
                Dim a = Find("articles", Function(r) r(0) = v("idArt") AndAlso r(1) = v("idMag"))
                If a IsNot Nothing Then Change("articles", a, 2, a(2) - v("qtt"))
            Case "AddTicketReglement"
                Need("tickets", v("idTicket"))
                v("id") = Insert("reglements", v("idTicket"), v("libelle"), v("idTypeReglement"), v("montant"), v("montantDevise"), v("date"))
            Case "MS_DataInterfaceGetStock"
                Dim a = Find("articles", Function(r) r(0) = v("idArt") AndAlso r(1) = v("idMag"))
                v("pv") = a?(3)
                v("RETURN_VALUE") = If(a Is Nothing, 0L, a(2))
            Case "MS_ChangeTicketRegl"
                Need("tickets", v("idTicket"))
                For Each r In Tables("reglements").Where(Function(x) x(1) = v("idTicket")).ToList()
                    Change("reglements", r, 3, v("modeRegl"))
                    Change("reglements", r, 2, v("libelle"))
                Next
            Case Else
                Throw New Exception(String.Format("Could not find stored procedure '{0}'.", proc))
        End Select
    End Sub

    Shared Function Find(table As String, match As Func(Of Object(), Boolean)) As Object()
        Return Tables(table).FirstOrDefault(match)
    End Function

    ' A row that refers to another needs it, as a foreign key would.
    Shared Sub Need(table As String, id As Object)
        If Find(table, Function(r) r(0) = id) Is Nothing Then
            Throw New Exception(String.Format("No row {0} in {1}: the foreign key refuses it.", id, table))
        End If
    End Sub

    ' Adds a row with the next id of its table and returns that id.
    Function Insert(table As String, ParamArray values() As Object) As Long
        Dim rows = Tables(table)
        ' The new id is one more than the largest id in the table, so once a rollback removes a
        ' row, its id is given out again. A SQL Server identity column does not reuse values lost
        ' to a rollback.
        Dim row = New Object() {If(rows.Count = 0, 0L, rows.Max(Function(r) CLng(r(0)))) + 1}.Concat(values).ToArray()
        rows.Add(row)
        undo?.Add(Sub() rows.Remove(row))
        Console.WriteLine("+ {0}: {1}", table, String.Join(" | ", row))
        Return row(0)
    End Function

    Sub Change(table As String, row As Object(), column As Integer, value As Object)
        Dim old = row(column)
        row(column) = value
        undo?.Add(Sub() row(column) = old)
        Console.WriteLine("~ {0}: {1}", table, String.Join(" | ", row))
    End Sub
End Class
