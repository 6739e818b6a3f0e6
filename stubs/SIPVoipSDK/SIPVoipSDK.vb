' STAND-IN for the SIPVoipSDK library that CyvaLor's SIPCall imports: a commercial Windows COM VoIP
' SDK that can't be had here. Written from SIPCall's calls alone, with only the members it uses. It
' speaks SIP (RFC 3261) over UDP, RTP with PCMU and telephone-events (RFC 4733) and a STUN binding
' request (RFC 5389) itself. There is no sound device: muting is only kept.

Public Enum LogLevelType
    LOG_LEVEL_MAX = 5
End Enum

' The phone's settings. Strings are empty and numbers 0 until set.
Public Class CConfig
    Public LicenseUserId As String = "", LicenseKey As String = "", UserAgent As String = "", CallerId As String = ""
    Public ListenPort As Integer, RtpStartPort As Integer, RegExpire As Integer
    Public ActiveNetworkInterface As String = "", StunServer As String = ""
    Public RegDomain As String = "", RegUser As String = "", RegPass As String = "", RegRealm As String = "", RegAuthId As String = ""
    Public ProxyDomain As String = "", ProxyUser As String = "", ProxyPass As String = ""
    Public LogLevel As LogLevelType

    ' This machine's IPv4 addresses, loopback included.
    Private Shared Function Addresses() As List(Of String)
        Return (From n In NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                From u In n.GetIPProperties().UnicastAddresses
                Where u.Address.AddressFamily = AddressFamily.InterNetwork
                Select Text = u.Address.ToString()).ToList()
    End Function

    Public Function NetworkInterfaceCount() As Integer
        Return Addresses().Count
    End Function

    Public Function NetworkInterface(ByVal Index As Integer) As String
        Return Addresses()(Index)
    End Function

    ' PCMU is the one codec sent.
    Public Function CodecCount() As Integer
        Return 1
    End Function

    Public Function CodecName(ByVal Index As Integer) As String
        Return {"PCMU"}(Index)
    End Function

    Public Function CodecSelected(ByVal Index As Integer) As Integer
        Return {1}(Index)
    End Function

    ' ActiveNetworkInterface, or when empty the first address that is not loopback.
    Friend Function LocalAddress() As String
        If ActiveNetworkInterface <> "" Then Return ActiveNetworkInterface
        Return If(Addresses().FirstOrDefault(Function(a) Not a.StartsWith("127.")), "127.0.0.1")
    End Function

    Friend Function Copy() As CConfig
        Return CType(MemberwiseClone(), CConfig)
    End Function
End Class

Public Class CAbtoPhoneClass

    Public Event OnInitialized(ByVal Msg As String)
    Public Event OnRegistered(ByVal Msg As String)
    Public Event OnUnRegistered(ByVal Msg As String)
    Public Event OnRemoteAlerting(ByVal ConnectionId As Integer, ByVal responseCode As Integer, ByVal reasonMsg As String)
    Public Event OnEstablishedConnection(ByVal AddrFrom As String, ByVal AddrTo As String, ByVal ConnectionId As Integer, ByVal LineId As Integer)
    Public Event OnEstablishedCall(ByVal Msg As String, ByVal LineId As Integer)
    Public Event OnClearedConnection(ByVal ConnectionId As Integer, ByVal LineId As Integer)
    Public Event OnClearedCall(ByVal Msg As String, ByVal Status As Integer, ByVal LineId As Integer)
    Public Event OnHoldCall(ByVal LineId As Integer, ByVal isHeld As Integer)
    Public Event OnPhoneNotify(ByVal Msg As String)
    Public Event OnToneReceived(ByVal Tone As Integer, ByVal ConnectionId As Integer, ByVal LineId As Integer)
    Public Event OnPlayFinished(ByVal Msg As String)
    Public Event OnTextMessageSentStatus(ByVal address As String, ByVal reason As String, ByVal bSuccess As Integer)

    Public RecordMuted As Integer, PlaybackMuted As Integer

    ' A client transaction; for an INVITE also the call it starts.
    Private Class Tx
        Public Method, Target, Uri, ToHdr, CallId, FromTag, Branch As String
        Public Extra As String = "", Auth As String = "", Body As String = "", ContentType As String = ""
        Public CSeq As Integer = 1, Id As Integer, Dest As IPEndPoint, Timer As Timer, Tried As Boolean
        Public Answered, HungUp, Ended As Boolean, Rtp As IPEndPoint, ToneStamp As Long = -1
    End Class

    Private ReadOnly gate As New Object
    Private pending As New CConfig, cfg As New CConfig
    Private sip, rtp As UdpClient
    Private bound, localAddr As String
    Private ReadOnly open As New Dictionary(Of String, Tx)
    Private reg, lastCall As Tx
    Private regTimer As Timer
    Private calls As Integer

    ' The pending settings: ApplyConfig takes them, CancelConfig drops them.
    Public ReadOnly Property Config As CConfig
        Get
            Return pending
        End Get
    End Property

    Public Sub CancelConfig()
        pending = cfg.Copy()
    End Sub

    Public Sub ApplyConfig()
        SyncLock gate
            cfg = pending.Copy()
            If sip Is Nothing Then Return
            If bound <> BindKey() Then Bind()
            If cfg.RegDomain <> "" Then Register()
        End SyncLock
    End Sub

    Public Sub Initialize()
        SyncLock gate
            Bind()
            If cfg.RegDomain <> "" Then Register()
            RaiseEvent OnInitialized("Initialized on " & Local())
        End SyncLock
    End Sub

    Private Function BindKey() As String
        Return cfg.LocalAddress() & "|" & cfg.ListenPort & "|" & cfg.RtpStartPort
    End Function

    Private Sub Bind()
        Dim oldSip = sip, oldRtp = rtp, addr = IPAddress.Parse(cfg.LocalAddress())
        sip = Nothing : rtp = Nothing
        oldSip?.Close()
        oldRtp?.Close()
        localAddr = addr.ToString()
        sip = New UdpClient(New IPEndPoint(addr, cfg.ListenPort))
        rtp = New UdpClient(New IPEndPoint(addr, cfg.RtpStartPort))
        bound = BindKey()
        Listen(sip, AddressOf OnSip)
        Listen(rtp, AddressOf OnRtp)
    End Sub

    Private Sub Listen(ByVal sock As UdpClient, ByVal handle As Action(Of Byte(), IPEndPoint))
        Dim th As New Thread(
            Sub()
                Do
                    Dim from As IPEndPoint = Nothing, data As Byte()
                    Try
                        data = sock.Receive(from)
                    Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                        If sock IsNot sip AndAlso sock IsNot rtp Then Return
                        Continue Do
                    End Try
                    SyncLock gate
                        Try
                            handle(data, from)
                        Catch ex As Exception
                            Trace.WriteLine("SIPVoipSDK: " & ex.ToString())
                        End Try
                    End SyncLock
                Loop
            End Sub) With {.IsBackground = True}
        th.Start()
    End Sub

    Private Function Local() As String
        Return sip.Client.LocalEndPoint.ToString()
    End Function

    ' With StunServer the address a STUN binding request maps to, else the SIP socket's own.
    Public Function RetrieveExternalAddress() As String
        If cfg.StunServer = "" Then Return CType(sip.Client.LocalEndPoint, IPEndPoint).Address.ToString()
        Using u As New UdpClient(New IPEndPoint(IPAddress.Parse(localAddr), 0))
            Dim req(19) As Byte, r As Byte(), from As IPEndPoint = Nothing
            req(1) = 1
            BigEndian(req, 4, &H2112A442L, 4)
            Random.Shared.NextBytes(req.AsSpan(8, 12))
            u.Client.ReceiveTimeout = 3000
            u.Send(req, 20, Resolve(cfg.StunServer, 3478))
            Try
                r = u.Receive(from)
            Catch ex As SocketException
                Return ""
            End Try
            Dim p = 20
            Do While p + 12 <= r.Length
                Dim kind = r(p) * 256 + r(p + 1), size = r(p + 2) * 256 + r(p + 3)
                ' XOR-MAPPED-ADDRESS holds the IPv4 address XORed with the magic cookie.
                If kind = &H20 AndAlso r(p + 5) = 1 Then
                    Return String.Join(".", Enumerable.Range(0, 4).Select(Function(i) r(p + 8 + i) Xor req(4 + i)))
                End If
                p += 4 + ((size + 3) And Not 3)
            Loop
        End Using
        Return ""
    End Function

#Region "SIP"

    Private Shared Function Param(ByVal value As String, ByVal name As String) As String
        Dim m = Regex.Match(value, "(?<![\w-])" & name & "\s*=\s*(?:""([^""]*)""|([^\s;,>]+))", RegexOptions.IgnoreCase)
        Return m.Groups(1).Value & m.Groups(2).Value
    End Function

    Private Shared Function NewTag() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    Private Shared Function Resolve(ByVal hostPort As String, ByVal port As Integer) As IPEndPoint
        Dim c = hostPort.LastIndexOf(":"c)
        If c > 0 Then port = CInt(hostPort.Substring(c + 1)) : hostPort = hostPort.Substring(0, c)
        Dim addr As IPAddress = Nothing
        If Not IPAddress.TryParse(hostPort, addr) Then
            addr = Dns.GetHostAddresses(hostPort).First(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
        End If
        Return New IPEndPoint(addr, port)
    End Function

    Private Sub SendRaw(ByVal text As String, ByVal dest As IPEndPoint)
        Dim data = Encoding.UTF8.GetBytes(text)
        sip.Send(data, data.Length, dest)
        If cfg.LogLevel = LogLevelType.LOG_LEVEL_MAX Then Trace.WriteLine("SIPVoipSDK sent to " & dest.ToString() & ":" & vbCrLf & text)
    End Sub

    Private Function User() As String
        Return If(cfg.RegUser <> "", cfg.RegUser, "anonymous")
    End Function

    Private Function Request(ByVal t As Tx, ByVal method As String, ByVal cseq As Integer, ByVal branch As String, Optional ByVal toHdr As String = Nothing) As String
        ' Only the request itself carries the extra headers, credentials and body, not its ACK, CANCEL or BYE.
        Dim main = method = t.Method, body = If(main, t.Body, "")
        Dim s = method & " " & t.Uri & " SIP/2.0" & vbCrLf &
            "Via: SIP/2.0/UDP " & Local() & ";branch=" & branch & ";rport" & vbCrLf & "Max-Forwards: 70" & vbCrLf &
            "From: """ & cfg.CallerId & """ <sip:" & User() & "@" & If(cfg.RegDomain <> "", cfg.RegDomain, localAddr) & ">;tag=" & t.FromTag & vbCrLf &
            "To: " & If(toHdr, t.ToHdr) & vbCrLf & "Call-ID: " & t.CallId & vbCrLf & "CSeq: " & cseq & " " & method & vbCrLf &
            "Contact: <sip:" & User() & "@" & Local() & ">" & vbCrLf & "User-Agent: " & cfg.UserAgent & vbCrLf
        If main Then s &= t.Extra & t.Auth & If(body <> "", "Content-Type: " & t.ContentType & vbCrLf, "")
        Return s & "Content-Length: " & Encoding.UTF8.GetByteCount(body) & vbCrLf & vbCrLf & body
    End Function

    ' "sip:user@host[:port]", "user@host[:port]" or "user" (at RegDomain); sent to ProxyDomain when set.
    Private Function NewTx(ByVal method As String, ByVal target As String) As Tx
        If String.IsNullOrEmpty(target) Then Throw New ArgumentException("No target given", NameOf(target))
        Dim u = If(target.StartsWith("sip:", StringComparison.OrdinalIgnoreCase), target.Substring(4), target)
        If Not u.Contains("@"c) Then u &= "@" & cfg.RegDomain
        Return New Tx With {.Method = method, .Target = target, .Uri = "sip:" & u, .ToHdr = "<sip:" & u & ">",
            .CallId = NewTag() & "@" & localAddr, .FromTag = NewTag(),
            .Dest = Resolve(If(cfg.ProxyDomain <> "", cfg.ProxyDomain, u.Substring(u.IndexOf("@"c) + 1)), 5060)}
    End Function

    Private Sub Send(ByVal t As Tx)
        t.Branch = "z9hG4bK" & NewTag()
        open(t.Branch) = t
        If t.Timer IsNot Nothing Then t.Timer.Dispose()
        t.Timer = New Timer(AddressOf TimedOut, t, 32000, Timeout.Infinite)
        SendRaw(Request(t, t.Method, t.CSeq, t.Branch), t.Dest)
    End Sub

    Private Sub TimedOut(ByVal state As Object)
        Dim t = CType(state, Tx)
        SyncLock gate
            If open.Remove(t.Branch) Then Finish(t, 408, "Request Timeout", Nothing)
        End SyncLock
    End Sub

    Private Sub Register()
        Dim t = NewTx("REGISTER", cfg.RegUser & "@" & cfg.RegDomain)
        t.Uri = "sip:" & cfg.RegDomain
        t.Extra = "Expires: " & cfg.RegExpire & vbCrLf
        If reg IsNot Nothing Then t.CallId = reg.CallId : t.FromTag = reg.FromTag : t.CSeq = reg.CSeq + 1
        If regTimer IsNot Nothing Then regTimer.Dispose()
        reg = t
        Send(t)
    End Sub

    Private Sub OnSip(ByVal data As Byte(), ByVal from As IPEndPoint)
        Dim text = Encoding.UTF8.GetString(data)
        If cfg.LogLevel = LogLevelType.LOG_LEVEL_MAX Then Trace.WriteLine("SIPVoipSDK received from " & from.ToString() & ":" & vbCrLf & text)
        Dim m As New SipMessage(text)
        If m.First.StartsWith("SIP/2.0 ") Then OnResponse(m) Else OnRequest(m, from)
    End Sub

    Private Sub OnResponse(ByVal m As SipMessage)
        Dim t As Tx = Nothing, code = CInt(m.First.Split(" "c)(1)), reason = m.First.Substring(12)
        If Not open.TryGetValue(Param(m.H("Via"), "branch"), t) OrElse Not m.H("CSeq").EndsWith(" " & t.Method) Then Return
        If code < 200 Then
            If t.Method = "INVITE" AndAlso code >= 180 Then RaiseEvent OnRemoteAlerting(t.Id, code, reason)
            Return
        End If
        open.Remove(t.Branch)
        t.Timer.Dispose()
        If t.Method = "INVITE" AndAlso code >= 300 Then SendRaw(Request(t, "ACK", t.CSeq, t.Branch, m.H("To")), t.Dest)
        If (code = 401 OrElse code = 407) AndAlso Not t.Tried AndAlso Authorize(t, m, code = 407) Then Return
        Finish(t, code, reason, m)
    End Sub

    ' Sends the request once more with MD5 digest credentials; False when they don't fit.
    Private Function Authorize(ByVal t As Tx, ByVal m As SipMessage, ByVal proxy As Boolean) As Boolean
        Dim challenge = m.H(If(proxy, "Proxy-Authenticate", "WWW-Authenticate")), realm = Param(challenge, "realm")
        Dim regAuth = Not proxy OrElse cfg.ProxyUser = ""
        If regAuth AndAlso cfg.RegRealm <> "" AndAlso cfg.RegRealm <> realm Then Return False
        Dim user = If(Not regAuth, cfg.ProxyUser, If(cfg.RegAuthId <> "", cfg.RegAuthId, cfg.RegUser))
        Dim nonce = Param(challenge, "nonce"), opaque = Param(challenge, "opaque"), cnonce = NewTag()
        Dim qop = Param(challenge, "qop").Split(","c).Select(Function(q) q.Trim()).Contains("auth")
        Dim ha1 = Md5(user & ":" & realm & ":" & If(regAuth, cfg.RegPass, cfg.ProxyPass)), ha2 = Md5(t.Method & ":" & t.Uri)
        Dim response = Md5(ha1 & ":" & nonce & ":" & If(qop, "00000001:" & cnonce & ":auth:", "") & ha2)
        t.Auth = If(proxy, "Proxy-Authorization", "Authorization") & ": Digest username=""" & user & """, realm=""" & realm &
            """, nonce=""" & nonce & """, uri=""" & t.Uri & """, response=""" & response & """, algorithm=MD5" &
            If(qop, ", qop=auth, nc=00000001, cnonce=""" & cnonce & """", "") & If(opaque <> "", ", opaque=""" & opaque & """", "") & vbCrLf
        t.Tried = True
        t.CSeq += 1
        Send(t)
        Return True
    End Function

    Private Shared Function Md5(ByVal s As String) As String
        Return Convert.ToHexString(Security.Cryptography.MD5.HashData(Encoding.UTF8.GetBytes(s))).ToLowerInvariant()
    End Function

    ' The final answer of a client transaction; m is Nothing when none came.
    Private Sub Finish(ByVal t As Tx, ByVal code As Integer, ByVal reason As String, ByVal m As SipMessage)
        Select Case t.Method
            Case "REGISTER"
                If code >= 300 Then RaiseEvent OnUnRegistered(reason) : Return
                Dim e = Param(m.H("Contact"), "expires")
                If e = "" Then e = m.H("Expires")
                Dim secs = If(e = "", cfg.RegExpire, CInt(e))
                If secs > 0 Then regTimer = New Timer(Sub(o)
                                                          SyncLock gate
                                                              Register()
                                                          End SyncLock
                                                      End Sub, Nothing, secs * 800L, Timeout.Infinite)
                RaiseEvent OnRegistered(reason)
            Case "MESSAGE"
                RaiseEvent OnTextMessageSentStatus(t.Target, reason, If(code < 300, 1, 0))
            Case "INVITE"
                If code >= 300 Then Clear(t, If(t.HungUp, 500, code), False) : Return
                t.ToHdr = m.H("To")
                Dim contact = Regex.Match(m.H("Contact"), "sip:[^>;\s]+").Value
                If contact <> "" Then t.Uri = contact
                SendRaw(Request(t, "ACK", t.CSeq, "z9hG4bK" & NewTag()), t.Dest)
                ' A call hung up while its answer was on the way is ended at once.
                If t.HungUp Then Bye(t) : Clear(t, 500, False) : Return
                t.Answered = True
                t.Rtp = RtpAddress(m.Body)
                RaiseEvent OnEstablishedConnection(t.Target, localAddr, t.Id, 1)
                RaiseEvent OnEstablishedCall(t.Target, 1)
        End Select
    End Sub

    Private Sub Bye(ByVal t As Tx)
        t.CSeq += 1
        SendRaw(Request(t, "BYE", t.CSeq, "z9hG4bK" & NewTag()), t.Dest)
    End Sub

    Private Sub Clear(ByVal t As Tx, ByVal code As Integer, ByVal connected As Boolean)
        t.Ended = True
        If connected Then RaiseEvent OnClearedConnection(t.Id, 1)
        RaiseEvent OnClearedCall("Call Completed", code, 1)
    End Sub

    Private Shared Function RtpAddress(ByVal sdp As String) As IPEndPoint
        Dim c = Regex.Match(sdp, "c=IN IP4 (\S+)"), p = Regex.Match(sdp, "m=audio (\d+)")
        If Not c.Success OrElse Not p.Success Then Return Nothing
        Return New IPEndPoint(IPAddress.Parse(c.Groups(1).Value), CInt(p.Groups(1).Value))
    End Function

    Private Function Sdp() As String
        Return String.Join(vbCrLf, {"v=0", "o=- 1 1 IN IP4 " & localAddr, "s=-", "c=IN IP4 " & localAddr, "t=0 0",
            "m=audio " & CType(rtp.Client.LocalEndPoint, IPEndPoint).Port & " RTP/AVP 0 101", "a=rtpmap:0 PCMU/8000",
            "a=rtpmap:101 telephone-event/8000", "a=fmtp:101 0-15", "a=sendrecv", ""})
    End Function

    Private Sub OnRequest(ByVal m As SipMessage, ByVal from As IPEndPoint)
        Dim method = m.First.Split(" "c)(0), c = lastCall
        Dim inCall = c IsNot Nothing AndAlso c.Answered AndAlso Not c.Ended AndAlso c.CallId = m.H("Call-ID")
        If method = "ACK" Then Return
        If method = "NOTIFY" Then
            Reply(m, from, "200 OK")
            RaiseEvent OnPhoneNotify(If(m.Body <> "", m.Body, m.H("Event")))
        ElseIf method = "BYE" AndAlso inCall Then
            Reply(m, from, "200 OK")
            Clear(c, 200, True)
        ElseIf method = "INVITE" AndAlso inCall Then
            Reply(m, from, "200 OK", Sdp())
            RaiseEvent OnHoldCall(1, If(Regex.IsMatch(m.Body, "a=(sendonly|inactive)"), 1, 0))
        Else
            Reply(m, from, "501 Not Implemented")
        End If
    End Sub

    Private Sub Reply(ByVal m As SipMessage, ByVal dest As IPEndPoint, ByVal status As String, Optional ByVal body As String = "")
        Dim toHdr = m.H("To")
        If Param(toHdr, "tag") = "" Then toHdr &= ";tag=" & NewTag()
        Dim s = "SIP/2.0 " & status & vbCrLf & String.Concat(m.All("Via").Select(Function(v) "Via: " & v & vbCrLf)) &
            "From: " & m.H("From") & vbCrLf & "To: " & toHdr & vbCrLf & "Call-ID: " & m.H("Call-ID") & vbCrLf &
            "CSeq: " & m.H("CSeq") & vbCrLf & "Contact: <sip:" & User() & "@" & Local() & ">" & vbCrLf &
            If(body <> "", "Content-Type: application/sdp" & vbCrLf, "")
        SendRaw(s & "Content-Length: " & Encoding.UTF8.GetByteCount(body) & vbCrLf & vbCrLf & body, dest)
    End Sub

    Public Sub StartCall(ByVal target As String)
        SyncLock gate
            Dim t = NewTx("INVITE", target)
            calls += 1
            t.Id = calls
            t.ContentType = "application/sdp"
            t.Body = Sdp()
            lastCall = t
            Send(t)
        End SyncLock
    End Sub

    ' Answered: BYE. Not answered: CANCEL, and the INVITE's end clears the call with 500.
    Public Sub HangUpLastCall()
        SyncLock gate
            Dim t = lastCall
            If t Is Nothing OrElse t.Ended OrElse t.HungUp Then Return
            t.HungUp = True
            If t.Answered Then
                Bye(t)
                Clear(t, 200, True)
            Else
                SendRaw(Request(t, "CANCEL", t.CSeq, t.Branch), t.Dest)
            End If
        End SyncLock
    End Sub

    Public Sub SendTextMessage(ByVal target As String, ByVal text As String)
        SyncLock gate
            Dim t = NewTx("MESSAGE", target)
            t.ContentType = "text/plain"
            t.Body = text
            Send(t)
        End SyncLock
    End Sub

#End Region

#Region "RTP"

    Private Shared Sub BigEndian(ByVal buffer As Byte(), ByVal offset As Integer, ByVal value As Long, ByVal count As Integer)
        For i = 0 To count - 1
            buffer(offset + i) = CByte((value >> (8 * (count - 1 - i))) And &HFF)
        Next
    End Sub

    ' RTP telephone-events (payload type 101): one OnToneReceived per tone.
    Private Sub OnRtp(ByVal data As Byte(), ByVal from As IPEndPoint)
        Dim t = lastCall
        If data.Length < 16 OrElse (data(1) And &H7F) <> 101 OrElse data(12) > 15 Then Return
        If t Is Nothing OrElse Not t.Answered OrElse t.Ended Then Return
        ' Every packet of one tone carries the same timestamp.
        Dim stamp = CLng(data(4)) << 24 Or CLng(data(5)) << 16 Or CLng(data(6)) << 8 Or data(7)
        If stamp = t.ToneStamp Then Return
        t.ToneStamp = stamp
        RaiseEvent OnToneReceived(AscW("0123456789*#ABCD"(data(12))), t.Id, 1)
    End Sub

    ' 0 when the WAV file starts playing into the answered call, -1 when it can't.
    Public Function PlayFile(ByVal path As String) As Integer
        Dim t = lastCall, audio As Byte()
        If t Is Nothing OrElse Not t.Answered OrElse t.Ended OrElse t.Rtp Is Nothing Then Return -1
        Try
            audio = ReadWav(path)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return -1
        End Try
        If audio Is Nothing Then Return -1
        Dim th As New Thread(Sub() Play(t, audio, path)) With {.IsBackground = True}
        th.Start()
        Return 0
    End Function

    ' The samples of an 8 kHz mono WAV file as u-law, or Nothing for any other format.
    Private Shared Function ReadWav(ByVal path As String) As Byte()
        Dim b = File.ReadAllBytes(path), p = 12, format = 0, bits = 0
        If b.Length < 12 OrElse Encoding.ASCII.GetString(b, 0, 4) <> "RIFF" OrElse Encoding.ASCII.GetString(b, 8, 4) <> "WAVE" Then Return Nothing
        Do While p + 8 <= b.Length
            Dim id = Encoding.ASCII.GetString(b, p, 4), size = Math.Min(BitConverter.ToInt32(b, p + 4), b.Length - p - 8)
            If id = "fmt " Then
                If BitConverter.ToInt16(b, p + 10) <> 1 OrElse BitConverter.ToInt32(b, p + 12) <> 8000 Then Return Nothing
                format = BitConverter.ToInt16(b, p + 8)
                bits = BitConverter.ToInt16(b, p + 22)
            ElseIf id = "data" Then
                Dim start = p + 8
                If format = 7 AndAlso bits = 8 Then Return b.Skip(start).Take(size).ToArray()
                If format = 1 AndAlso bits = 16 Then Return Enumerable.Range(0, size \ 2).Select(Function(i) ULaw(BitConverter.ToInt16(b, start + 2 * i))).ToArray()
                Return Nothing
            End If
            p += 8 + size + (size And 1)
        Loop
        Return Nothing
    End Function

    ' G.711 u-law of one 16-bit sample.
    Private Shared Function ULaw(ByVal sample As Short) As Byte
        Dim s As Integer = sample, sign = 0, exponent = 7
        If s < 0 Then s = -s : sign = &H80
        s = Math.Min(s, 32635) + 132
        Do While exponent > 0 AndAlso (s And (&H80 << exponent)) = 0
            exponent -= 1
        Loop
        Return CByte(Not (sign Or (exponent << 4) Or ((s >> (exponent + 3)) And &HF)) And &HFF)
    End Function

    ' 160 samples every 20 ms as PCMU RTP to the far end's SDP address, then OnPlayFinished.
    Private Sub Play(ByVal t As Tx, ByVal audio As Byte(), ByVal path As String)
        Dim clock = Stopwatch.StartNew(), ssrc = Random.Shared.Next(), packet(171) As Byte, n = 0
        For offset = 0 To audio.Length - 1 Step 160
            If t.Ended Then Exit For
            packet(0) = &H80
            packet(1) = If(offset = 0, &H80, 0)
            BigEndian(packet, 2, n, 2)
            BigEndian(packet, 4, offset, 4)
            BigEndian(packet, 8, ssrc, 4)
            Array.Fill(packet, CByte(&HFF), 12, 160)
            Array.Copy(audio, offset, packet, 12, Math.Min(160, audio.Length - offset))
            rtp.Send(packet, packet.Length, t.Rtp)
            n += 1
            Dim wait = n * 20 - clock.ElapsedMilliseconds
            If wait > 0 Then Thread.Sleep(CInt(wait))
        Next
        SyncLock gate
            RaiseEvent OnPlayFinished(path)
        End SyncLock
    End Sub

#End Region

    ' A SIP message: its first line, headers in order and body.
    Private Class SipMessage
        Public First As String, Body As String = ""
        Private ReadOnly headers As New List(Of KeyValuePair(Of String, String))

        Public Sub New(ByVal text As String)
            Dim p = text.IndexOf(vbCrLf & vbCrLf)
            If p >= 0 Then Body = text.Substring(p + 4) : text = text.Substring(0, p)
            Dim lines = text.Split({vbCrLf}, StringSplitOptions.None)
            First = lines(0)
            For Each l In lines.Skip(1)
                Dim c = l.IndexOf(":"c)
                If c > 0 Then headers.Add(New KeyValuePair(Of String, String)(l.Substring(0, c).Trim(), l.Substring(c + 1).Trim()))
            Next
        End Sub

        Public Function All(ByVal name As String) As IEnumerable(Of String)
            Return From h In headers Where String.Equals(h.Key, name, StringComparison.OrdinalIgnoreCase) Select h.Value
        End Function

        Public Function H(ByVal name As String) As String
            Return If(All(name).FirstOrDefault(), "")
        End Function
    End Class

End Class
