' Stand-in for the e-way bill web service, which can't be reached from here: a small working
' replacement on 127.0.0.1 at the port given as its argument, written from the add-on's calls in
' EwaybillClient and the reply classes. It logs in, issues e-way bills and keeps them while it
' runs, updates their vehicle and cancels them; each request is printed as a line.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq

''' <summary>
''' Handles one connection at a time on the loopback address, answers one request per connection and
''' then closes it, and checks no credentials, so it can only stand in for the e-way bill service in
''' local runs.
''' </summary>
Module EwbService
    Private Class Bill
        Public VehicleNo As String
        Public Cancelled As Boolean
    End Class

    Private ReadOnly Tokens As New HashSet(Of String)
    Private ReadOnly Bills As New Dictionary(Of String, Bill)
    Private ReadOnly Numbers As New Random()

    Private Class Request
        Public Path As String
        Public ReadOnly Query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Body As String = ""
    End Class

    ''' <summary>
    ''' Answers one HTTP request a connection. A plain TCP listener is used, as Mono's HttpListener
    ''' refuses a POST without a Content-Length, which is how the add-on logs in.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("E-way bill service listening on 127.0.0.1:" & args(0))
        While True
            Using client As Sockets.TcpClient = listener.AcceptTcpClient(), stream As Sockets.NetworkStream = client.GetStream()
                Dim status As Integer = 200
                Dim reply As JObject
                Try
                    Dim oRequest As Request = Read(stream)
                    Console.WriteLine(oRequest.Path)
                    reply = Answer(oRequest, status)
                Catch ex As Exception
                    status = 400
                    reply = New JObject From {{"error", ex.Message}}
                End Try
                Dim body As Byte() = Text.Encoding.UTF8.GetBytes(reply.ToString(Newtonsoft.Json.Formatting.None))
                Dim head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & status & " " & CType(status, HttpStatusCode).ToString() & vbCrLf &
                    "Content-Type: application/json" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            End Using
        End While
    End Sub

    Private Function Read(ByVal Stream As Sockets.NetworkStream) As Request
        Dim oRequest As New Request
        Dim head As New List(Of Byte)
        While Not Text.Encoding.ASCII.GetString(head.ToArray()).EndsWith(vbCrLf & vbCrLf)
            Dim b As Integer = Stream.ReadByte()
            If b < 0 Then Throw New IOException("The request ended early")
            head.Add(CByte(b))
        End While
        Dim lines As String() = Text.Encoding.ASCII.GetString(head.ToArray()).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim target As String() = lines(0).Split(" "c)(1).Split({"?"c}, 2)
        oRequest.Path = target(0)
        If target.Length > 1 Then
            For Each pair As String In target(1).Split("&"c)
                Dim parts As String() = pair.Split({"="c}, 2)
                oRequest.Query(Uri.UnescapeDataString(parts(0))) = If(parts.Length > 1, Uri.UnescapeDataString(parts(1)), "")
            Next
        End If
        For Each line As String In lines.Skip(1)
            Dim parts As String() = line.Split({":"c}, 2)
            oRequest.Headers(parts(0).Trim()) = parts(1).Trim()
        Next
        ' A body sent with Transfer-Encoding: chunked and no Content-Length is not read here and
        ' becomes empty, whereas HTTP/1.1 servers must accept chunked bodies.
        If oRequest.Headers.ContainsKey("Content-Length") Then
            Dim body(CInt(oRequest.Headers("Content-Length")) - 1) As Byte
            Dim count As Integer = 0
            While count < body.Length
                Dim got As Integer = Stream.Read(body, count, body.Length - count)
                If got = 0 Then Throw New IOException("The request ended early")
                count += got
            End While
            oRequest.Body = Text.Encoding.UTF8.GetString(body)
        End If
        Return oRequest
    End Function

    Private Function Answer(ByVal Request As Request, ByRef Status As Integer) As JObject
        Dim action As String = Request.Path.Trim("/"c).ToLowerInvariant()
        If action = "login" Then
            ' The user and password come in the query, the API user in a Basic Authorization header.
            Dim authorization As String = ""
            Request.Headers.TryGetValue("Authorization", authorization)
            Dim given As Func(Of String, Boolean) = Function(key) Request.Query.ContainsKey(key) AndAlso Request.Query(key) <> ""
            ' Any non-empty user and password with any Basic header get a token, because nothing
            ' is checked against accounts, unlike a login service that verifies credentials.
            If Not given("username") OrElse Not given("password") OrElse Not authorization.StartsWith("Basic ") Then
                Status = 401
                Return New JObject From {{"error", "The login needs a user, a password and an API user"}}
            End If
            Dim token As String = Guid.NewGuid().ToString("N")
            Tokens.Add(token)
            Return New JObject From {{"token", token}}
        End If
        If Not Request.Query.ContainsKey("token") OrElse Not Tokens.Contains(Request.Query("token")) Then
            Status = 401
            Return New JObject From {{"error", "Unknown token"}}
        End If
        Dim payload As JObject = JObject.Parse(Request.Body)
        Select Case action
            Case "generate"
                Return Generate(payload)
            Case "update"
                Return UpdateVehicle(payload)
            Case "cancel"
                Return Cancel(payload)
        End Select
        Status = 404
        Return New JObject From {{"error", "No such action: " & action}}
    End Function

    ''' <summary>
    ''' Issues a bill for each entry of ewbs, or, when any entry lacks what a bill needs, says why
    ''' for each such entry and issues none.
    ''' </summary>
    Private Function Generate(ByVal Payload As JObject) As JObject
        Dim issued As New JArray
        Dim refused As New JArray
        For Each ewb As JObject In Payload("ewbs")
            Dim reasons As New JArray
            Dim docDate As Date
            If CStr(ewb("doc_no")) = "" Then reasons.Add("The document number is missing")
            If Not Date.TryParseExact(CStr(ewb("doc_dt")), "dd-MM-yyyy", Nothing, Globalization.DateTimeStyles.None, docDate) Then reasons.Add("The document date '" & CStr(ewb("doc_dt")) & "' is not a date dd-mm-yyyy")
            If CStr(ewb("from_gstin")) = "" Then reasons.Add("The from GSTIN is missing")
            Dim toGstin As String = CStr(ewb("to_gstin"))
            If toGstin <> "URP" AndAlso If(toGstin, "").Length <> 15 Then reasons.Add("The to GSTIN '" & toGstin & "' has not 15 characters and is not URP")
            Dim items As JArray = If(TryCast(ewb("items"), JArray), New JArray)
            If items.Count = 0 Then reasons.Add("A bill needs at least one item")
            If reasons.Count > 0 Then
                refused.Add(New JObject From {{"doc_num", ewb("doc_no")}, {"doc_dt", ewb("doc_dt")}, {"asp_err_msgs", reasons}})
            Else
                issued.Add(New JObject From {{"doc_no", ewb("doc_no")}, {"doc_dt", ewb("doc_dt")}, {"to_gstin", toGstin},
                                             {"vehicle_no", ewb("vehicle_no")}, {"item_cnt", items.Count}})
            End If
        Next
        Dim response As New JObject From {{"bp_id", Payload("bp_id")}, {"batch_id", Payload("batch_id")}}
        If refused.Count > 0 Then
            response("ewb_err_docs") = refused
        Else
            For Each doc As JObject In issued
                Dim number As String
                Do
                    number = Numbers.Next(100000, 1000000).ToString() & Numbers.Next(0, 1000000).ToString("000000")
                Loop While Bills.ContainsKey(number)
                Bills.Add(number, New Bill With {.VehicleNo = CStr(doc("vehicle_no"))})
                doc("ewb_no") = number
                doc("ewb_dt") = Now.ToString("dd/MM/yyyy HH:mm:ss")
                doc("valid_till") = Now.AddDays(1).ToString("dd/MM/yyyy 23:59:00")
                doc("ewb_status") = "ACT"
            Next
            response("ewb_sucs_docs") = issued
        End If
        Return New JObject From {{"statusCd", If(refused.Count > 0, 0, 1)}, {"responseObject", response}}
    End Function

    ''' <summary>
    ''' The bill of a number in ewbs, if it was issued here; Nothing, with why, otherwise.
    ''' </summary>
    Private Function Find(ByVal Number As String, ByRef Why As String) As Bill
        Why = ""
        If Not Bills.ContainsKey(Number) Then
            Why = "E-way bill " & Number & " was not issued"
        ElseIf Bills(Number).Cancelled Then
            Why = "E-way bill " & Number & " is cancelled"
        Else
            Return Bills(Number)
        End If
        Return Nothing
    End Function

    Private Function UpdateVehicle(ByVal Payload As JObject) As JObject
        Dim details As New JArray
        Dim vehicleNo As String = CStr(Payload("vehicleNo"))
        For Each number As String In Payload("ewbs").Select(Function(n) CStr(n).Trim())
            Dim why As String = ""
            Dim oBill As Bill = Find(number, why)
            Dim updated As Boolean = oBill IsNot Nothing AndAlso vehicleNo <> ""
            If updated Then
                why = "Vehicle of e-way bill " & number & " changed from " & oBill.VehicleNo & " to " & vehicleNo
                oBill.VehicleNo = vehicleNo
            ElseIf oBill IsNot Nothing Then
                why = "The vehicle number is missing"
            End If
            details.Add(New JObject From {{"ewbNo", number}, {"vehicleNo", vehicleNo}, {"status", If(updated, 1, 0)}, {"statusDesc", why}})
        Next
        Return New JObject From {{"statusCd", 1}, {"responseObject", New JObject From {{"action", "EWB_UPDVEH"}, {"bpId", Payload("bpId")}, {"vehicleUpdateDetails", details}}}}
    End Function

    Private Function Cancel(ByVal Payload As JObject) As JObject
        Dim details As New JArray
        For Each number As String In Payload("ewbs").Select(Function(n) CStr(n).Trim())
            Dim why As String = ""
            Dim oBill As Bill = Find(number, why)
            If oBill IsNot Nothing Then
                oBill.Cancelled = True
                why = "Cancelled"
            End If
            details.Add(New JObject From {{"ewbNo", number}, {"status", why}, {"dt", Now.ToString("dd/MM/yyyy HH:mm:ss")}, {"rmrk", Payload("rmrk")}})
        Next
        Return New JObject From {{"statusCd", 1}, {"responseObject", New JObject From {{"action", "EWB_CANCEL"}, {"bpId", Payload("bpId")}, {"ewbDocDetails", details}}}}
    End Function
End Module
