''' <summary>
''' Tests SIPCall end to end against sipp, a SIP test tool run as a separate process on 127.0.0.1.
''' Phone wraps a SIPCall and turns each event into a short string on a queue. Each test then reads
''' those strings in order through NextEvent, which waits at most 40 s. Sipp starts the tool and
''' returns once its UDP port is bound, and AssertSucceeded requires the tool to exit with code 0.
''' Every test uses its own SIP port, with the RTP port 1000 above it, so the sockets of one test do
''' not collide with another's.
''' </summary>
Public Class SIPCallTests

    ''' <summary>A SIPCall on 127.0.0.1 that queues its events as text.</summary>
    Private Class Phone
        Public ReadOnly Sip As New SIPCall
        ''' <summary>
        ''' Events may be raised on threads other than the test's, so they go through a thread-safe
        ''' queue that NextEvent can block on.
        ''' </summary>
        Private ReadOnly events As New BlockingCollection(Of String)

        Public Sub New(ByVal port As Integer, Optional ByVal setup As Action(Of SIPCall) = Nothing)
            AddHandler Sip.Alert, Sub(s, m) events.Add("Alert " & s & " " & m)
            AddHandler Sip.Connected, Sub(m) events.Add("Connected")
            AddHandler Sip.CallCompleted, Sub(s, m) events.Add("CallCompleted " & s & " " & m)
            AddHandler Sip.Registered, Sub(m) events.Add("Registered " & m)
            ' Trailing whitespace of the notify text is trimmed so the assertion can compare an
            ' exact string.
            AddHandler Sip.Notify, Sub(m) events.Add("Notify " & m.TrimEnd())
            AddHandler Sip.TextMessageSent, Sub(s, a, m) events.Add("TextMessageSent " & s & " " & a & " " & m)
            AddHandler Sip.PlayFinished, Sub(m) events.Add("PlayFinished " & m)
            AddHandler Sip.ToneReceived, Sub(t) events.Add("ToneReceived " & ChrW(t))
            Sip.StartConfig()
            Sip.NetworkInterface = "127.0.0.1"
            Sip.SIPPort = port
            ' For example, port 5230 gives RTP port 6230.
            Sip.RTPPort = port + 1000
            ' The test's extra settings go in before ApplyConfig, so they take effect in the same
            ' apply.
            If setup IsNot Nothing Then setup(Sip)
            Sip.ApplyConfig()
        End Sub

        Public Function NextEvent() As String
            Dim e As String = Nothing
            ' A missing event fails the test after 40 s, before sipp's own 60 s timeout would.
            Assert.True(events.TryTake(e, 40000), "no SIPCall event in 40 s")
            Return e
        End Function
    End Class

    ''' <summary>Starts sipp on 127.0.0.1 for one call (a scenario of sipp/ or a built-in one) once it listens.</summary>
    Private Shared Function Sipp(ByVal args As String) As Process
        ' The -m 1 option ends sipp after one call, and -timeout_error turns a timeout into a
        ' failing exit code. Redirected output is drained asynchronously so full pipes cannot
        ' stall sipp.
        Dim p = Process.Start(New ProcessStartInfo("sipp", args & " -i 127.0.0.1 -m 1 -nostdin -timeout 60s -timeout_error") With {
            .WorkingDirectory = IO.Path.Combine(AppContext.BaseDirectory, "sipp"), .RedirectStandardOutput = True, .RedirectStandardError = True})
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        ' The port comes from the "-p N" that every caller passes.
        Dim port = CInt(Text.RegularExpressions.Regex.Match(args, "-p (\d+)").Groups(1).Value)
        ' Polling every 50 ms until sipp's port appears among the UDP listeners keeps the phone's
        ' first request from being lost. If sipp exits early, the loop stops and AssertSucceeded
        ' reports it.
        Do Until p.HasExited OrElse Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveUdpListeners().Any(Function(e) e.Port = port)
            Threading.Thread.Sleep(50)
        Loop
        Return p
    End Function

    Private Shared Sub AssertSucceeded(ByVal sipp As Process)
        Dim ended = sipp.WaitForExit(60000)
        ' sipp is killed before the assertion fails, so it cannot hold its port for later tests.
        If Not ended Then sipp.Kill()
        Assert.True(ended, "sipp did not end")
        Assert.Equal(0, sipp.ExitCode)
    End Sub

    <Fact>
    Public Sub ConfigureTracesInterfacesCodecAndAddressAndInitializesOnce()
        Dim sip As New SIPCall, traces As New List(Of String), initialized = 0
        AddHandler sip.Trace, Sub(m) traces.Add(m)
        AddHandler sip.Initialized, Sub(m) initialized += 1
        sip.StartConfig()
        sip.NetworkInterface = "127.0.0.1"
        sip.SIPPort = 5100
        sip.RTPPort = 6100
        sip.TraceFlag = True
        sip.ApplyConfig()

        Assert.Contains(traces, Function(t) t Like "SIP network interfaces: #*=127.0.0.1")
        Assert.Contains("SIP codecs: 0=PCMU-1", traces)
        Assert.Contains("SIPCall.Initialize-complete(127.0.0.1<127.0.0.1>)", traces)
        Assert.Contains("127.0.0.1", Enumerable.Range(0, sip.NumberOfNetworkInterfaces()).Select(AddressOf sip.GetNetworkInterfaceName))

        ' Applying the same settings a second time must not raise Initialized again.
        sip.StartConfig()
        sip.NetworkInterface = "127.0.0.1"
        sip.SIPPort = 5100
        sip.RTPPort = 6100
        sip.ApplyConfig()
        Assert.Equal(1, initialized)
    End Sub

    <Fact>
    Public Sub RegistersWithDigestAnswerToTheChallenge()
        ' The registrar starts first because ApplyConfig registers at once when RegDomain is set.
        ' The digest challenge is answered without any event of its own, so only "Registered OK"
        ' is expected.
        Dim registrar = Sipp("-sf register.xml -p 5201")
        Dim phone As New Phone(5200, Sub(s)
                                         s.RegDomain = "127.0.0.1:5201"
                                         s.RegUser = "100"
                                         s.RegAuthId = "alice"
                                         s.RegPass = "secret"
                                         s.RegRealm = "cyvalor.test"
                                     End Sub)
        Assert.Equal("Registered OK", phone.NextEvent())
        AssertSucceeded(registrar)
    End Sub

    <Fact>
    Public Sub TextMessageReportsAcceptedAndRefused()
        Dim phone As New Phone(5210)
        Dim far = Sipp("-sf message.xml -p 5211")
        phone.Sip.SendTextMsg("sip:bob@127.0.0.1:5211", "disk full")
        ' The text holds the success flag (1 or 0), the target exactly as given (with or without
        ' "sip:") and the reason phrase.
        Assert.Equal("TextMessageSent 1 sip:bob@127.0.0.1:5211 OK", phone.NextEvent())
        AssertSucceeded(far)

        far = Sipp("-sf message.xml -p 5211")
        phone.Sip.SendTextMsg("bob@127.0.0.1:5211", "disk full, refused")
        Assert.Equal("TextMessageSent 0 bob@127.0.0.1:5211 Not Found", phone.NextEvent())
        AssertSucceeded(far)
    End Sub

    <Fact>
    Public Sub NotifyFromTheServerRaisesNotify()
        Dim phone As New Phone(5220)
        ' The leading address makes sipp a client that sends to the phone's port 5220.
        Dim server = Sipp("127.0.0.1:5220 -sf notify.xml -p 5221")
        Assert.Equal("Notify Messages-Waiting: yes", phone.NextEvent())
        AssertSucceeded(server)
    End Sub

    <Fact>
    Public Sub AnsweredCallPlaysWavAndEndsOnDisconnect()
        Dim wav = IO.Path.Combine(IO.Path.GetTempPath(), "cyvalor-tone.wav"), samples = 1000
        Using w As New IO.BinaryWriter(IO.File.Create(wav))
            w.Write("RIFF".ToCharArray())
            ' The RIFF size is 36 header bytes plus 2 bytes per sample. Writing &H10001 and
            ' &H100002 as little-endian integers yields the fields format 1 and channels 1, then
            ' block align 2 and 16 bits. The file holds 1000 samples at 8 kHz, which is 125 ms of
            ' tone.
            w.Write(36 + 2 * samples)
            w.Write("WAVEfmt ".ToCharArray())
            For Each n In {16, &H10001, 8000, 16000, &H100002}
                w.Write(n)
            Next
            w.Write("data".ToCharArray())
            w.Write(2 * samples)
            For i = 1 To samples
                w.Write(CShort(8000 * Math.Sin(i / 3)))
            Next
        End Using
        Dim far = Sipp("-sn uas -p 5231")
        Dim phone As New Phone(5230)
        ' With no answered call, PlayFile gives -1; once connected it gives 0, and a missing file
        ' gives -1 again.
        Assert.Equal(-1, phone.Sip.PlayFile(wav))
        phone.Sip.Connect("sip:bob@127.0.0.1:5231")
        Assert.Equal("Alert 180 Ringing", phone.NextEvent())
        Assert.Equal("Connected", phone.NextEvent())
        Assert.Equal(0, phone.Sip.PlayFile(wav))
        Assert.Equal("PlayFinished " & wav, phone.NextEvent())
        Assert.Equal(-1, phone.Sip.PlayFile("/no/such.wav"))
        phone.Sip.Disconnect()
        Assert.Equal("CallCompleted 0 Call Completed", phone.NextEvent())
        ' A hang-up from this side reports 0 in CallCompleted, while OverallStatus holds 200.
        Assert.Equal(200, phone.Sip.OverallStatus)
        AssertSucceeded(far)
    End Sub

    <Fact>
    Public Sub FarEndSendsToneAndHangsUp()
        Dim far = Sipp("-sf hangup.xml -p 5241")
        Dim phone As New Phone(5240)
        phone.Sip.Connect("bob@127.0.0.1:5241")
        Assert.Equal("Connected", phone.NextEvent())
        Assert.Equal("ToneReceived 1", phone.NextEvent())
        Assert.Equal("CallCompleted 0 Call Completed", phone.NextEvent())
        AssertSucceeded(far)
    End Sub

    <Fact>
    Public Sub BusyCallAndEmptyTargetFail()
        Dim far = Sipp("-sf busy.xml -p 5251")
        Dim phone As New Phone(5250)
        Assert.ThrowsAny(Of ArgumentException)(Sub() phone.Sip.Connect(""))
        phone.Sip.Connect("bob@127.0.0.1:5251")
        Assert.Equal("CallCompleted 486 Busy", phone.NextEvent())
        Assert.Equal(486, phone.Sip.OverallStatus)
        AssertSucceeded(far)
    End Sub

    <Fact>
    Public Sub RingLimitCancelsTheCall()
        Dim far = Sipp("-sf ring.xml -p 5261")
        Dim phone As New Phone(5260)
        ' After two 180 Ringing answers the call is abandoned, and it completes with 480.
        phone.Sip.RingCount = 2
        phone.Sip.Connect("bob@127.0.0.1:5261")
        Assert.Equal("Alert 180 Ringing", phone.NextEvent())
        Assert.Equal("Alert 180 Ringing", phone.NextEvent())
        Assert.Equal("CallCompleted 480 Call not answered", phone.NextEvent())
        AssertSucceeded(far)
    End Sub

End Class
