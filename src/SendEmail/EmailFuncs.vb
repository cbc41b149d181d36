' Sends one email over SMTP from a console program. Main calls GetArgs to fill the module-level
' fields from positional command-line arguments, then passes most of them to SendEmail. SendEmail
' reads the server and port straight from the module fields rather than from its parameters. Die
' ends the process, so a bad address, an unreadable body file or a message-building error stops
' everything before sending, while missing attachments and send failures only print a message.
Imports System
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Reflection
Imports System.Collections


Namespace SendEmail
Module EmailFuncs
    Public Debug As Boolean = False

    ''' <summary>
    ''' Default sender built from the machine and domain names; GetArgs either replaces it with the
    ''' first argument or ends the process, so this value never reaches SendEmail.
    ''' </summary>
    Public strEmailFrom As String = Environment.MachineName & "@" & Environment.UserDomainName
    Public strEmailTo As New ArrayList
    Public strEmailSubject As String = ""
    Public strEmailBody As String = ""
    Public strAttachments As New ArrayList
    ''' <summary>
    ''' Server "mail" and port 25 stay in effect when the sixth or seventh user argument is absent
    ''' or an empty string.
    ''' </summary>
    Public strEmailServer As String = "mail"
    Public iEmailPort As Integer = 25
    Public strEmailUsername As String = ""
    Public strEmailPassword As String = ""

    Sub Main()
        GetArgs()
        SendEmail(strEmailFrom, strEmailTo, strEmailSubject, strEmailBody, strAttachments, strEmailUsername, strEmailPassword)
    End Sub

    Sub ShowHelp()
        Output("syntax:", True)
        Output("From  To  subject  body  attachment  server  port username  password", True)
        Output("", True)
        Output("Leave unneeded items blank """" ", True)
        Output("seperate multiple emails and files with "";""", True)
        Output("add /debug for verbose output", True)
    End Sub

    Sub GetArgs()

        ' Index 0 holds the executable path, so user arguments start at index 1, and the debug
        ' flag is matched case-insensitively at any position.
        Dim strArgs() As String = Environment.GetCommandLineArgs()
        For Each strArg As String In strArgs
            If strArg.ToLower = "/debug" Or _
               strArg.ToLower = "-debug" Then Debug = True
        Next
        ' Fewer than five elements means From, To, subject or body is missing; End then terminates
        ' the process after the help text.
        If strArgs.Length < 5 Then
            ShowHelp()
            End
        End If

        strEmailFrom = strArgs(1)
        ValidateEmail(strEmailFrom)

        AddEmails(strArgs(2))

        strEmailSubject = strArgs(3)

        strEmailBody = FormatEmailBody(strArgs(4))

        ' Each optional argument is read only when present, and an empty string keeps the default,
        ' e.g. "" for the server with "587" for the port changes only the port.
        If strArgs.Length >= 6 Then AddAttachments(strArgs(5))

        If strArgs.Length >= 7 Then
            If strArgs(6) <> "" Then strEmailServer = strArgs(6)
        End If

        If strArgs.Length >= 8 Then
            If strArgs(7) <> "" Then iEmailPort = CInt(strArgs(7))
        End If

        If strArgs.Length >= 9 Then
            If strArgs(8) <> "" Then strEmailUsername = strArgs(8)
        End If

        If strArgs.Length >= 10 Then
            If strArgs(9) <> "" Then strEmailPassword = strArgs(9)
        End If


    End Sub

    Sub AddAttachments(ByVal attachments As String)
        ' Entries are split on ";" and any entry that is not an existing file is reported and
        ' skipped rather than ending the run.
        If attachments.IndexOf(";") <> -1 Then
            For Each strAttachment As String In attachments.Split(";")
                If File.Exists(strAttachment) Then
                    strAttachments.Add(strAttachment)
                Else
                    Output("File not found: " & strAttachment, True)
                End If
            Next
        Else
            If File.Exists(attachments) Then
                strAttachments.Add(attachments)
            Else
                Output("File not found: " & attachments, True)
            End If
        End If
        DebugOutput("Total Attachments: " & strAttachments.Count)
    End Sub

    ''' <summary>
    ''' A path ending in ".txt" in any case that exists yields the file's contents; any other text,
    ''' e.g. "hello", becomes the body itself.
    ''' </summary>
    Function FormatEmailBody(ByVal txt As String)
        Dim strbody As String = ""
        Try
            If Path.GetExtension(txt).ToLower = ".txt" And File.Exists(txt) Then
                Dim rdr As New StreamReader(txt)
                strbody = rdr.ReadToEnd
                rdr.Close()
                rdr.Dispose()
                rdr = Nothing
            Else    ' treat as a literal string to use as body
                strbody = txt
            End If
        Catch ex As Exception
            ' A read failure ends the process, so no email goes out with an empty body.
            Die("Failed to read email body, Error: " & ex.Message & " file = " & txt)
        End Try
        Return strbody
    End Function

    Sub AddEmails(ByVal strEmail As String)
        ' Every address is validated before it is added, and one without "@" ends the process.
        If strEmail.IndexOf(";") <> -1 Then
            For Each strAddress As String In strEmail.Split(";")
                ValidateEmail(strAddress)
                strEmailTo.Add(strAddress)
            Next
        Else
            ValidateEmail(strEmail)
            strEmailTo.Add(strEmail)
        End If
    End Sub

    Sub ValidateEmail(ByVal email As String)
        ' The only check is that "@" appears somewhere in the text.
        If email.IndexOf("@") = -1 Then Die("Invalid email address, missing @ symbol. (" & email & ")")
    End Sub

    ''' <summary>
    ''' The strEmailFrom and strEmailTo parameters shadow the module fields of the same names inside
    ''' this method.
    ''' </summary>
    Sub SendEmail(ByVal strEmailFrom As String, _
                  ByVal strEmailTo As ArrayList, _
                  ByVal strSubject As String, _
                  ByVal strBody As String, _
                  ByVal strAttachmentFile As ArrayList, _
                  Optional ByVal strUsername As String = "", _
                  Optional ByVal strPassword As String = "")


        Dim objMailMsg As New MailMessage
        Dim objSmtpClient As New SmtpClient
        Dim strAuth As New NetworkCredential

        Try
            DebugOutput("Email server: " & strEmailServer)
            ' Replaces the client created at declaration so it targets the configured server.
            objSmtpClient = New SmtpClient(strEmailServer)
            DebugOutput("Using tcp port: " & iEmailPort)
            objSmtpClient.Port = iEmailPort
            DebugOutput("Email from: " & strEmailFrom)
            objMailMsg.From = New MailAddress(strEmailFrom)
            DebugOutput("Email sender: " & strEmailFrom)
            ' Sender is given the same address as From.
            objMailMsg.Sender = New MailAddress(strEmailFrom)

            For Each strAddress As String In strEmailTo
                DebugOutput("Email To: " & strAddress)
                objMailMsg.To.Add(strAddress)
            Next
            DebugOutput("Email Subject: " & strSubject)
            objMailMsg.Subject = strSubject
            DebugOutput("Email Body: " & strBody)
            objMailMsg.Body = strBody
        Catch ex As Exception
            ' Die ends the process, so an incomplete email is not sent.
            Die("Failed to create email, Error: " & ex.Message & vbCrLf & "email to count= " & strEmailTo.Count & vbCrLf & "subject = " & strSubject)
        End Try

        If strAttachmentFile.Count > 0 Then

            DebugOutput("Processing Attachments...")
            ' Each file is checked again and attached on its own, so one failing file is reported
            ' while the rest still go out.
            For Each strFile As String In strAttachmentFile
                Try
                    If File.Exists(strFile) Then
                        Dim objAttachment As New Attachment(strFile)
                        DebugOutput("Attaching File: " & strFile)
                        objMailMsg.Attachments.Add(objAttachment)
                    Else
                        Output("file not found: " & strFile, True)
                    End If
                Catch ex As Exception
                    Output("Failed to attach file to email, Error: " & ex.Message & " file = " & strFile, True)
                End Try
            Next
        End If

        ' Credentials are attached only when a username was given, and the password is masked in
        ' debug output.
        If strUsername <> "" Then
            DebugOutput("Setting Auth User: " & strUsername)
            strAuth.UserName = strUsername
            DebugOutput("Setting Auth Pass: ********")
            strAuth.Password = strPassword
            objSmtpClient.Credentials = strAuth
        End If

        Try
            DebugOutput("Sending Email...")
            objSmtpClient.Send(objMailMsg)
            Output("Email Sent!", True)
        Catch ex As SmtpException
            Output("Failed to send email, Error: " & ex.Message, True)
        End Try

        objMailMsg = Nothing
        objSmtpClient = Nothing
    End Sub

    Sub Output(ByVal strTxt As String, Optional ByVal CRLF As Boolean = True)
        If CRLF Then
            Console.Write(strTxt & vbCrLf)
        Else
            Console.Write(strTxt)
        End If
    End Sub

    ''' <summary>
    ''' End stops the process at once, so code after any Die call never runs.
    ''' </summary>
    Sub Die(ByVal txt As String)
        Output(txt, True)
        End
    End Sub

    Sub DebugOutput(ByVal txt As String)
        If Debug Then Output(txt, True)
    End Sub

End Module
End Namespace
