Option Compare Text
Imports System.Net.Mail

''' <summary>
''' COM-visible wrapper around one System.Net.Mail.SmtpClient and one MailMessage. Settings and
''' message fields persist between sends, so one instance can send repeatedly.
''' </summary>
<ComClass(SmtpClient.ClassId, SmtpClient.InterfaceId, SmtpClient.EventsId)> _
Public Class SmtpClient

#Region "COM GUIDs"
    ''' <summary>
    ''' COM clients find this class through these GUIDs, so changing them breaks callers that are
    ''' already registered.
    ''' </summary>
    Public Const ClassId As String = "05c7f1b5-f71b-43a6-bb6e-c199d2273cb1"
    Public Const InterfaceId As String = "7219ebbc-af98-44e4-b8a3-b21177778296"
    Public Const EventsId As String = "756a1f76-650c-43a4-bf55-724b2dcc5ad4"
#End Region

    Private _Status As Integer
    Private _StatusMessage As String

    Private Smtp As System.Net.Mail.SmtpClient
    Private Message As System.Net.Mail.MailMessage
    Private _UserName As String
    Private _Password As String

    Public Sub New()
        Smtp = New System.Net.Mail.SmtpClient
        Message = New System.Net.Mail.MailMessage
    End Sub

    ''' <summary>Status code of last operation, 0 = success.</summary>
    Public ReadOnly Property Status As Integer
        Get
            Return _Status
        End Get
    End Property
    ''' <summary>String describing outcome of last operation.</summary>
    Public ReadOnly Property StatusMessage As String
        Get
            Return _StatusMessage
        End Get
    End Property
    ''' <summary>Sets or retrieves the mail server host.</summary>
    Public Property Server As String
        Get
            Return Smtp.Host
        End Get
        Set(value As String)
            Smtp.Host = value
        End Set
    End Property
    ''' <summary>Sets or retrieves the mail server port.</summary>
    Public Property Port As Integer
        Get
            Return Smtp.Port
        End Get
        Set(value As Integer)
            Smtp.Port = value
        End Set
    End Property
    ''' <summary>Sets or retrieves the time-out value in seconds.</summary>
    Public Property Timeout As Integer
        Get
            ' Smtp.Timeout is in milliseconds, and CInt rounds to even, so 1500 ms reads as 2 and
            ' 2500 ms also reads as 2.
            Return CInt(Smtp.Timeout / 1000)
        End Get
        Set(value As Integer)
            ' For example, 30 seconds is stored as 30000 ms.
            Smtp.Timeout = value * 1000
        End Set
    End Property
    ''' <summary>Sets or retrieves the user name for SMTP server authentication.</summary>
    Public Property UserName As String
        Get
            Return _UserName
        End Get
        Set(value As String)
            _UserName = value
        End Set
    End Property
    ''' <summary>Sets or retrieves the password for SMTP server authentication.</summary>
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property
    ''' <summary>Sets or retrieves the mail from address.</summary>
    Public Property FromAddress As String
        Get
            Return Message.From?.Address
        End Get
        Set(value As String)
            Message.From = New System.Net.Mail.MailAddress(value)
        End Set
    End Property
    ''' <summary>Sets or retrieves the mail reply-to address.</summary>
    Public Property ReturnAddress As String
        Get
            Return Message.ReplyTo?.Address
        End Get
        Set(value As String)
            Message.ReplyTo = New System.Net.Mail.MailAddress(value)
        End Set
    End Property
    ''' <summary>Sets or retrieves the (semicolon delimited) list of mail recipients.</summary>
    Public Property ToAddress As String
        Get
            Return Message.To.ToString
        End Get
        Set(value As String)
            ' Each assignment appends to the existing recipients rather than replacing them. Only
            ' Reset clears them.
            ' The collection itself separates addresses with commas.
            Message.To.Add(Replace(value, ";", ","))
        End Set
    End Property
    ''' <summary>Sets or retrieves the mail sender address.</summary>
    Public Property SenderAddress As String
        Get
            Return Message.Sender?.Address
        End Get
        Set(value As String)
            Message.Sender = New System.Net.Mail.MailAddress(value)
        End Set
    End Property
    ''' <summary>Sets or retrieves the mail subject.</summary>
    Public Property Subject As String
        Get
            Return Message.Subject
        End Get
        Set(value As String)
            Message.Subject = value
        End Set
    End Property
    ''' <summary>Sets or retrieves the mail body text.</summary>
    Public Property Body As String
        Get
            Return Message.Body
        End Get
        Set(value As String)
            Message.Body = value
        End Set
    End Property
    ''' <summary>Sets or retrieves a value that specifies whether the email body text contains html.</summary>
    Public Property BodyIsHtml As Boolean
        Get
            Return Message.IsBodyHtml
        End Get
        Set(value As Boolean)
            Message.IsBodyHtml = value
        End Set
    End Property
    ''' <summary>Sets or retrieves a value that specifies whether the SMTP connection is SSL enabled.</summary>
    Public Property EnableSSL As Boolean
        Get
            Return Smtp.EnableSsl
        End Get
        Set(value As Boolean)
            Smtp.EnableSsl = value
        End Set
    End Property
    ''' <summary>Adds an attachment to the mail.</summary>
    Public Function AddAttachment(ByVal FileName As String) As Integer
        Try
            ' The file is opened when the attachment is created, so a missing or locked file fails
            ' here rather than at Send.
            Message.Attachments.Add(New System.Net.Mail.Attachment(FileName))
            _Status = 0
            _StatusMessage = "Success"
        Catch ex As Exception
            _Status = -1
            _StatusMessage = ex.Message
            If ex.InnerException IsNot Nothing Then
                _StatusMessage = _StatusMessage & " (" & ex.InnerException.Message & ")"
            End If
        End Try
        Return Status
    End Function
    ''' <summary>Resets the outgoing mail specific values.</summary>
    Public Sub Reset()
        ' Server, credentials, addresses other than To, subject and body are kept for the next
        ' message.
        Message.To.Clear()
        ' Disposing closes the attachments' files.
        For Each Item As System.Net.Mail.Attachment In Message.Attachments
            Item.Dispose()
        Next
        Message.Attachments.Clear()
    End Sub
    ''' <summary>Sends an e-mail message using the SMTP protocol.</summary>
    Public Function Send() As Integer
        Try
            ' Cleared first so that a successful send reports 0.
            _Status = 0
            _StatusMessage = "Sending..."
            ' Len of Nothing is 0, so an unset user name skips authentication. Credentials set by
            ' an earlier send stay in place.
            If Len(UserName) <> 0 Then
                Smtp.Credentials = New System.Net.NetworkCredential(UserName, Password)
            End If
            Smtp.Send(Message)
            _StatusMessage = "Success"
        Catch ex As System.Net.Mail.SmtpException
            ' This is the SMTP reply code as a number, which keeps it apart from the -1 used for
            ' other failures.
            _Status = ex.StatusCode
            _StatusMessage = ex.Message
            ' The result has the form "message (inner message)".
            If ex.InnerException IsNot Nothing Then
                _StatusMessage = _StatusMessage & " (" & ex.InnerException.Message & ")"
            End If
        Catch ex As Exception
            _Status = -1
            _StatusMessage = ex.Message
            If ex.InnerException IsNot Nothing Then
                _StatusMessage = _StatusMessage & " (" & ex.InnerException.Message & ")"
            End If
        End Try
        Return Status
    End Function

End Class
