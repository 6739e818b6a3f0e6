' Uses the three CyvaLor classes from the command line:
'   call <local address> <target> [wav] | text <local address> <target> <message>
'   mail <server> <port> <from> <to> <subject> <body> [attachment] | process <name>
Module Example

    ''' <summary>
    ''' Main picks one of four modes by args(0), so the argument positions each mode reads depend on
    ''' that first word.
    ''' </summary>
    Sub Main(ByVal args As String())
        Select Case args(0)
            Case "call", "text"
                Dim sip As New CyvaLor.SIPCall, done As New Threading.ManualResetEvent(False)
                ' The WAV path is read only for "call" with a fourth argument, because in "text"
                ' mode args(3) is the message itself and must not be taken as a file.
                Dim wav = If(args(0) = "call" AndAlso args.Length > 3, args(3), "")
                AddHandler sip.Trace, Sub(m) Console.WriteLine("Trace: " & m)
                AddHandler sip.Initialized, Sub(m) Console.WriteLine("Initialized: " & m)
                AddHandler sip.Registered, Sub(m) Console.WriteLine("Registered: " & m)
                AddHandler sip.Notify, Sub(m) Console.WriteLine("Notify: " & m)
                AddHandler sip.Alert, Sub(s, m) Console.WriteLine("Alert: " & s & " " & m)
                AddHandler sip.ToneReceived, Sub(t) Console.WriteLine("ToneReceived: " & ChrW(t))
                ' Playback can only start once the call is connected, so a given WAV is started
                ' from this handler.
                AddHandler sip.Connected, Sub(m)
                                              Console.WriteLine("Connected: " & m)
                                              ' A non-zero PlayFile result means playback did not
                                              ' start, so the call is hung up here rather than
                                              ' after PlayFinished.
                                              If wav <> "" AndAlso sip.PlayFile(wav) <> 0 Then sip.Disconnect()
                                          End Sub
                ' With a WAV file, finishing playback is what ends the call.
                AddHandler sip.PlayFinished, Sub(m)
                                                 Console.WriteLine("PlayFinished: " & m)
                                                 sip.Disconnect()
                                             End Sub
                ' CallCompleted ends a "call" run and TextMessageSent ends a "text" run; both
                ' release the wait at the end of this branch.
                AddHandler sip.CallCompleted, Sub(s, m)
                                                  Console.WriteLine("CallCompleted: " & s & " " & m)
                                                  done.Set()
                                              End Sub
                AddHandler sip.TextMessageSent, Sub(s, a, m)
                                                    Console.WriteLine("TextMessageSent: " & s & " " & a & " " & m)
                                                    done.Set()
                                                End Sub
                ' Every handler is attached before ApplyConfig, since ApplyConfig already raises
                ' Trace and Initialized, as the tests expect.
                sip.StartConfig()
                sip.NetworkInterface = args(1)
                sip.TraceFlag = True
                sip.ApplyConfig()
                If args(0) = "text" Then
                    sip.SendTextMsg(args(2), args(3))
                Else
                    sip.Connect(args(2))
                    ' Without a WAV file, Enter hangs up.
                    If wav = "" Then
                        ' The thread is a background thread, so a ReadLine still blocked when the
                        ' call ends on its own does not keep the process alive.
                        Dim enter As New Threading.Thread(Sub()
                                                              Console.ReadLine()
                                                              sip.Disconnect()
                                                          End Sub) With {.IsBackground = True}
                        enter.Start()
                    End If
                End If
                ' There is no time limit, so the process stays here until CallCompleted or
                ' TextMessageSent sets the event.
                done.WaitOne()
            Case "mail"
                Dim mail As New CyvaLor.SmtpClient With {.Server = args(1), .Port = CInt(args(2)), .FromAddress = args(3),
                    .Subject = args(5), .Body = args(6)}
                mail.ToAddress = args(4)
                ' OrElse short-circuits: without an eighth argument Send runs at once; with one,
                ' Send runs only when AddAttachment returns 0, and otherwise just the status is
                ' printed.
                If args.Length < 8 OrElse mail.AddAttachment(args(7)) = 0 Then mail.Send()
                Console.WriteLine(mail.Status & " " & mail.StatusMessage)
            Case "process"
                Console.WriteLine(New CyvaLor.Utility().FindProcessByName(args(1)))
        End Select
    End Sub

End Module
