' Wraps a SIP softphone component as a COM-visible class that places one outgoing call at a time,
' plays audio files into it, sends text messages and reports progress through its own events.
' Callers must run StartConfig first, then set properties (they write straight into the phone's
' config object), then ApplyConfig, and only then Connect. Phone events are caught by the
' EventSink handlers, which log them and raise simpler events. Ring counting links
' OnRemoteAlerting, which hangs up after too many rings, to OnClearedCall, which then reports the
' call as not answered. With Option Compare Text, string equality such as the "Call Completed"
' test ignores case.
Option Compare Text

Imports SIPVoipSDK
<ComClass(SIPCall.ClassId, SIPCall.InterfaceId, SIPCall.EventsId)> _
Public Class SIPCall

    ''' <summary>
    ''' The ComClass attribute above takes these values; changing them breaks callers that are already
    ''' registered.
    ''' </summary>
    Public Const ClassId As String = "db76b1d5-a66e-4628-ac76-19cfb728b97c"
    Public Const InterfaceId As String = "ae8df01a-b666-453c-8476-4c0b235c6744"
    Public Const EventsId As String = "a57cff70-0781-4d45-8cc1-03a89641f95a"


    ''' <summary>
    ''' Created once, on the first StartConfig, and reused afterwards; WithEvents lets the handlers
    ''' below receive its events.
    ''' </summary>
    Private WithEvents Phone As CAbtoPhoneClass
    ''' <summary>
    ''' Remains Nothing until StartConfig runs, so every configuration property fails if it is used
    ''' before then.
    ''' </summary>
    Private PhoneCfg As CConfig

    ''' <summary>
    ''' Holds the raw SIP status from the last cleared call, before OnClearedCall remaps it, so a
    ''' successful call leaves 200 here even though CallCompleted reports 0.
    ''' </summary>
    Private pOverallStatus As Integer = 0
    ''' <summary>
    ''' The most "Ringing" responses allowed before the call is dropped; the RingCount property
    ''' reads and writes this limit, not the current count.
    ''' </summary>
    Private pMaxRingCount As Integer = 10
    Private pRingCount As Integer = 0
    Private pTraceFlag As Boolean

    ''' <summary>
    ''' Set when the phone object is first created, so ApplyConfig calls Initialize exactly once per
    ''' instance.
    ''' </summary>
    Private NeedInitialization As Boolean

#Region "Events"

    Public Event Trace(ByVal Message As String)
    Public Event ToneReceived(ByVal Tone As Integer)
    Public Event TextMessageSent(ByVal Success As Integer, ByVal Address As String, ByVal Message As String)
    Public Event PlayFinished(ByVal Message As String)
    Public Event Connected(ByVal Message As String)
    Public Event Initialized(ByVal Message As String)
    Public Event Registered(ByVal Message As String)
    Public Event Notify(ByVal Message As String)
    Public Event Alert(ByVal Status As Integer, ByVal Message As String)
    Public Event CallCompleted(ByVal Status As Integer, ByVal Message As String)

#End Region

#Region "Methods"

    ''' <summary>
    ''' Creates the phone on the first call, or cancels pending edits on later calls, then resets
    ''' the listen port, RTP start port, agent, caller id and registration expiry to fixed defaults.
    ''' A repeated StartConfig therefore overwrites those values if they were set earlier, so
    ''' properties must be set after it.
    ''' </summary>
    Public Sub StartConfig()
        MyTrace("SIPCall.StartConfig")

        Try
            If Phone Is Nothing Then
                Phone = New CAbtoPhoneClass
                NeedInitialization = True
            Else
                Phone.CancelConfig()
            End If

            PhoneCfg = Phone.Config

            PhoneCfg.LicenseUserId = ""
            PhoneCfg.LicenseKey = ""
            PhoneCfg.ListenPort = 5060
            PhoneCfg.RtpStartPort = 8000
            PhoneCfg.UserAgent = "CyvaLor"
            PhoneCfg.CallerId = "CyvaLor"
            PhoneCfg.RegExpire = 300

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Every trace message goes through here, so nothing reaches the Trace event while TraceFlag is
    ''' False.
    ''' </summary>
    Private Sub MyTrace(ByVal Message As String)
        If pTraceFlag Then
            RaiseEvent Trace(Message)
        End If
    End Sub

    ''' <summary>
    ''' Commits the pending configuration and initializes the phone on first use only, then logs the
    ''' network interfaces, the codecs with their selection flag, and the active interface with its
    ''' external address. An exception from ApplyConfig or Initialize is rethrown before any logging
    ''' happens.
    ''' </summary>
    Public Sub ApplyConfig()
        Dim i As Integer

        MyTrace("SIPCall.Applyconfig")

        Try
            Phone.ApplyConfig()

            ' The flag is cleared only after Initialize returns, so a failed initialization is
            ' retried on the next ApplyConfig.
            If NeedInitialization Then
                Phone.Initialize()
                NeedInitialization = False
            End If

        Catch ex As Exception
            Throw ex
        End Try

        For i = 0 To PhoneCfg.NetworkInterfaceCount - 1
            MyTrace("SIP network interfaces: " & i.ToString & "=" & PhoneCfg.NetworkInterface(i))
        Next

        For i = 0 To PhoneCfg.CodecCount - 1
            MyTrace("SIP codecs: " & i.ToString & "=" & PhoneCfg.CodecName(i) & "-" & PhoneCfg.CodecSelected(i).ToString)
        Next

        MyTrace("SIPCall.Initialize-complete(" & PhoneCfg.ActiveNetworkInterface & "<" & Phone.RetrieveExternalAddress & ">)")
    End Sub

    ''' <summary>
    ''' Resets the status and ring counter for the new call and mutes recording and playback before
    ''' dialing; OnClearedCall unmutes both when the call ends.
    ''' </summary>
    Public Sub Connect(ByVal CallTarget As String)
        MyTrace("SIPCall.Connect(" & CallTarget & ")")

        pOverallStatus = 0
        pRingCount = 0
        Phone.RecordMuted = 1
        Phone.PlaybackMuted = 1

        Try
            Phone.StartCall(CallTarget)
        Catch ex As Exception
            Throw ex
        End Try

        MyTrace("SIPCall.Connect-complete")
    End Sub


    ''' <summary>
    ''' Ends only the most recent call, matching the one call that Connect starts.
    ''' </summary>
    Public Sub Disconnect()
        MyTrace("SIPCall.Disconnect")

        Try
            Phone.HangUpLastCall()
        Catch ex As Exception
            Throw ex
        End Try

        MyTrace("SIPCall.Disconnect-complete")
    End Sub

    ''' <summary>
    ''' Returns the phone's result code unchanged; when playback finishes, the PlayFinished event is
    ''' raised.
    ''' </summary>
    Public Function PlayFile(ByVal FilePath As String) As Integer
        MyTrace("SIPCall.PlayFile(" & FilePath & ")")

        Dim res As Integer
        Try
            res = Phone.PlayFile(FilePath)
        Catch ex As Exception
            Throw ex
        End Try

        MyTrace("SIPCall.PlayFile-complete(" & res.ToString & ")")

        Return res
    End Function

    ''' <summary>
    ''' The result arrives later through the TextMessageSent event, not from this call.
    ''' </summary>
    Public Sub SendTextMsg(ByVal Target As String, ByVal Message As String)
        MyTrace("SIPCall.SendTextMsg(" & Target & ";" & Message & ")")

        Try
            Phone.SendTextMessage(Target, Message)
        Catch e As Exception
            Throw e
        End Try
    End Sub

#End Region

#Region "EventSink"

    ''' <summary>
    ''' Stores the raw status, and only when the message is "Call Completed" maps known SIP codes to
    ''' readable text; 200 becomes status 0. Unlisted codes keep the phone's text. For 500 it checks
    ''' the ring counter: with the limit at 10 and ten rings counted, the hang-up from
    ''' OnRemoteAlerting is reported as 480 "Call not answered".
    ''' </summary>
    Private Sub Phone_OnClearedCall(ByVal Msg As String, ByVal Status As Integer, ByVal LineId As Integer) Handles Phone.OnClearedCall
        pOverallStatus = Status
        MyTrace("SIPCall.Phone_OnClearedCall(" & Status.ToString & " " & Msg & ")")

        If Msg = "Call Completed" Then
            If Status = 200 Then
                Status = 0
            ElseIf Status = 401 Then
                Msg = "Unauthenticated"
            ElseIf Status = 404 Then
                Msg = "User not found"
            ElseIf Status = 407 Then
                Msg = "Authentication required"
            ElseIf Status = 408 Then
                Msg = "Request time-out"
            ElseIf Status = 480 Then
                Msg = "Call declined"
            ElseIf Status = 484 Then
                Msg = "Address incorrect"
            ElseIf Status = 486 Then
                Msg = "Busy"
            ElseIf Status = 500 Then
                If pRingCount >= pMaxRingCount Then
                    Msg = "Call not answered"
                    Status = 480
                Else
                    Msg = "Server or communication error"
                End If
            ElseIf Status = 503 Then
                Msg = "Service Unavailable"
            ElseIf Status = 504 Then
                Msg = "Server time-out"
            ElseIf Status = 513 Then
                Msg = "Message too large"
            ElseIf Status = 603 Then
                Msg = "Call declined"
            End If
        End If

        ' Reverses the muting done in Connect, whatever the outcome of the call.
        Phone.RecordMuted = 0
        Phone.PlaybackMuted = 0

        RaiseEvent CallCompleted(Status, Msg)
    End Sub

    Private Sub Phone_OnClearedConnection(ByVal ConnectionId As Integer, ByVal LineId As Integer) Handles Phone.OnClearedConnection
        MyTrace("SIPCall.Phone_OnClearedConnection")
    End Sub

    Private Sub Phone_OnEstablishedCall(ByVal Msg As String, ByVal LineId As Integer) Handles Phone.OnEstablishedCall
        MyTrace("SIPCall.Phone_OnEstablishedCall(" & Msg & ")")

        RaiseEvent Connected(Msg)
    End Sub

    Private Sub Phone_OnEstablishedConnection(ByVal AddrFrom As String, ByVal AddrTo As String, ByVal ConnectionId As Integer, ByVal LineId As Integer) Handles Phone.OnEstablishedConnection
        MyTrace("SIPCall.Phone_OnEstablishedConnection(target=" & AddrFrom & ";local=" & AddrTo & ")")
    End Sub

    Private Sub Phone_OnHoldCall(ByVal LineId As Integer, ByVal isHeld As Integer) Handles Phone.OnHoldCall
        MyTrace("SIPCall.Phone_OnHoldCall")
    End Sub

    Private Sub Phone_OnInitialized(ByVal Msg As String) Handles Phone.OnInitialized
        MyTrace("SIPCall.Phone_OnInitialized(" & Msg & ")")

        RaiseEvent Initialized(Msg)
    End Sub

    Private Sub Phone_OnPhoneNotify(ByVal Msg As String) Handles Phone.OnPhoneNotify
        MyTrace("SIPCall.Phone_OnPhoneNotify(" & Msg & ")")

        RaiseEvent Notify(Msg)
    End Sub

    Private Sub Phone_OnPlayFinished(ByVal Msg As String) Handles Phone.OnPlayFinished
        MyTrace("SIPCall.Phone_OnPlayFinished(" & Msg & ")")

        RaiseEvent PlayFinished(Msg)
    End Sub

    Private Sub Phone_OnRegistered(ByVal Msg As String) Handles Phone.OnRegistered
        MyTrace("SIPCall.Phone_OnRegistered(" & Msg & ")")

        RaiseEvent Registered(Msg)
    End Sub

    ''' <summary>
    ''' Forwards every alerting response, and increments the ring counter only on 180. Once the
    ''' counter reaches the limit the call is hung up here, and the next OnClearedCall treats the
    ''' resulting 500 as unanswered. A limit of 0 or less hangs up on the first alert of any code.
    ''' </summary>
    Private Sub Phone_OnRemoteAlerting(ByVal ConnectionId As Integer, ByVal responseCode As Integer, ByVal reasonMsg As String) Handles Phone.OnRemoteAlerting
        MyTrace("SIPCall.Phone_OnRemoteAlerting(" & responseCode.ToString & " " & reasonMsg & ")")

        RaiseEvent Alert(responseCode, reasonMsg)

        If responseCode = 180 Then ' "Ringing"
            pRingCount += 1
        End If

        If pRingCount >= pMaxRingCount Then
            Phone.HangUpLastCall()
        End If
    End Sub

    ''' <summary>
    ''' The reason text is passed as the event's Message argument, and the success flag is passed
    ''' through as the integer it arrives as.
    ''' </summary>
    Private Sub Phone_OnTextMessageSentStatus(ByVal address As String, ByVal reason As String, ByVal bSuccess As Integer) Handles Phone.OnTextMessageSentStatus
        MyTrace("SIPCall.OnTextMessageSent(" & address & "; (" & bSuccess.ToString() & ") " & reason & ")")
        RaiseEvent TextMessageSent(bSuccess, address, reason)
    End Sub

    Private Sub Phone_OnToneReceived(ByVal Tone As Integer, ByVal ConnectionId As Integer, ByVal LineId As Integer) Handles Phone.OnToneReceived
        MyTrace("SIPCall.Phone_OnToneReceived(" & Tone.ToString & ")")

        RaiseEvent ToneReceived(Tone)
    End Sub


    Private Sub Phone_OnUnRegistered(ByVal Msg As String) Handles Phone.OnUnRegistered
        MyTrace("SIPCall.Phone_OnUnRgistered(" & Msg & ")")
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' This property and the other configuration properties up to ProxyUser read and write the
    ''' pending config directly, so a change takes effect only after the next ApplyConfig.
    ''' </summary>
    Public Property SIPPort() As Integer
        Get
            Return PhoneCfg.ListenPort
        End Get
        Set(ByVal Value As Integer)
            PhoneCfg.ListenPort = Value
        End Set
    End Property


    Public Property RTPPort() As Integer
        Get
            Return PhoneCfg.RtpStartPort
        End Get
        Set(ByVal Value As Integer)
            PhoneCfg.RtpStartPort = Value
        End Set
    End Property


    Public Property CallerID() As String
        Get
            Return PhoneCfg.CallerId
        End Get
        Set(ByVal Value As String)
            PhoneCfg.CallerId = Value
        End Set
    End Property


    Public Property UserAgent() As String
        Get
            Return PhoneCfg.UserAgent
        End Get
        Set(ByVal Value As String)
            PhoneCfg.UserAgent = Value
        End Set
    End Property


    Public Property NetworkInterface() As String
        Get
            Return PhoneCfg.ActiveNetworkInterface
        End Get
        Set(ByVal Value As String)
            PhoneCfg.ActiveNetworkInterface = Value
        End Set
    End Property


    Public Property StunServer() As String
        Get
            Return PhoneCfg.StunServer
        End Get
        Set(ByVal Value As String)
            PhoneCfg.StunServer = Value
        End Set
    End Property


    Public Property RegDomain() As String
        Get
            Return PhoneCfg.RegDomain
        End Get
        Set(ByVal Value As String)
            PhoneCfg.RegDomain = Value
        End Set
    End Property


    Public Property RegUser() As String
        Get
            Return PhoneCfg.RegUser
        End Get
        Set(ByVal Value As String)
            PhoneCfg.RegUser = Value
        End Set
    End Property


    Public Property RegPass() As String
        Get
            Return PhoneCfg.RegPass
        End Get
        Set(ByVal Value As String)
            PhoneCfg.RegPass = Value
        End Set
    End Property


    Public Property RegExpire() As Integer
        Get
            Return PhoneCfg.RegExpire
        End Get
        Set(ByVal Value As Integer)
            PhoneCfg.RegExpire = Value
        End Set
    End Property


    ''' <summary>
    ''' Sets the ring limit used by OnRemoteAlerting; it has no effect on PhoneCfg and can be set at
    ''' any time.
    ''' </summary>
    Public Property RingCount() As Integer
        Get
            Return pMaxRingCount
        End Get
        Set(ByVal Value As Integer)
            pMaxRingCount = Value
        End Set
    End Property


    Public Property RegRealm() As String
        Get
            Return PhoneCfg.RegRealm
        End Get
        Set(ByVal Value As String)
            PhoneCfg.RegRealm = Value
        End Set
    End Property


    Public Property RegAuthId() As String
        Get
            Return PhoneCfg.RegAuthId
        End Get
        Set(ByVal Value As String)
            PhoneCfg.RegAuthId = Value
        End Set
    End Property


    Public Property ProxyDomain() As String
        Get
            Return PhoneCfg.ProxyDomain
        End Get
        Set(ByVal Value As String)
            PhoneCfg.ProxyDomain = Value
        End Set
    End Property


    Public Property ProxyPass() As String
        Get
            Return PhoneCfg.ProxyPass
        End Get
        Set(ByVal Value As String)
            PhoneCfg.ProxyPass = Value
        End Set
    End Property


    Public Property proxyUser() As String
        Get
            Return PhoneCfg.ProxyUser
        End Get
        Set(ByVal Value As String)
            PhoneCfg.ProxyUser = Value
        End Set
    End Property


    ''' <summary>
    ''' Turning tracing on also raises the phone log level to maximum, but turning it off leaves
    ''' that level unchanged. Setting it needs PhoneCfg, so StartConfig must come first.
    ''' </summary>
    Public Property TraceFlag() As Boolean
        Get
            Return pTraceFlag
        End Get
        Set(ByVal Value As Boolean)
            pTraceFlag = Value
            If pTraceFlag Then
                PhoneCfg.LogLevel = SIPVoipSDK.LogLevelType.LOG_LEVEL_MAX
            End If
        End Set
    End Property


    ''' <summary>
    ''' Gives the unmapped status recorded by the last OnClearedCall, and 0 after Connect until the
    ''' call clears.
    ''' </summary>
    Public ReadOnly Property OverallStatus As Integer
        Get
            Return pOverallStatus
        End Get
    End Property

    ''' <summary>
    ''' Reads from the phone's config directly instead of PhoneCfg, so it still needs the phone
    ''' created by StartConfig.
    ''' </summary>
    Public Function NumberOfNetworkInterfaces() As Integer
        Return Phone.Config.NetworkInterfaceCount()
    End Function

    ''' <summary>
    ''' Index runs from 0 to NumberOfNetworkInterfaces minus one, and the returned name can be
    ''' assigned to NetworkInterface.
    ''' </summary>
    Public Function GetNetworkInterfaceName(ByVal Index As Integer) As String
        Return Phone.Config.NetworkInterface(Index)
    End Function

#End Region

End Class
