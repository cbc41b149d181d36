Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports Xunit

' Runs the built App as a user does, against the local SMTP server (stubs/smtp-server.sh), and
' reads the messages from its Maildir.
Public Class EmailFuncsTests
    ''' <summary>
    ''' The SMTP port defaults to 2525 when SMTP_PORT is unset; it is passed to the App as a string
    ''' argument.
    ''' </summary>
    Private Shared ReadOnly Port As String = If(Environment.GetEnvironmentVariable("SMTP_PORT"), "2525")
    ''' <summary>
    ''' Delivered messages are read from the server's Maildir "new" folder, under SMTP_DIR or the
    ''' /tmp default.
    ''' </summary>
    Private Shared ReadOnly Maildir As String = Path.Combine(If(Environment.GetEnvironmentVariable("SMTP_DIR"), "/tmp/sendemail-smtp"), "Maildir", "new")

    ''' <summary>
    ''' Starts App.dll from the test output folder under dotnet, adding each argument to
    ''' ArgumentList so it needs no quoting, and returns only standard output. Output is read to the
    ''' end before WaitForExit, so a full pipe cannot block the child.
    ''' </summary>
    Private Shared Function Run(ParamArray args() As String) As String
        Dim info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "App.dll"))
        For Each arg As String In args
            info.ArgumentList.Add(arg)
        Next
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' Returns every delivered message whose text contains the marker. Tests pass a fresh GUID
    ''' subject as the marker, so messages from other runs never match.
    ''' </summary>
    Private Shared Function Received(marker As String) As String()
        Return Directory.GetFiles(Maildir).Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains(marker)).ToArray()
    End Function

    <Fact>
    Public Sub SendsTextFileBodyAndExistingAttachmentsToAllRecipients()
        Dim dir As String = Directory.CreateTempSubdirectory().FullName
        Dim body As String = Path.Combine(dir, "body.txt")
        File.WriteAllText(body, "Body read from a text file")
        Dim attached As String = Path.Combine(dir, "attached.dat")
        File.WriteAllText(attached, "attached contents")
        Dim missing As String = Path.Combine(dir, "missing.dat")
        Dim subject As String = Guid.NewGuid().ToString()

        ' The arguments are sender, ';'-separated recipients, subject, body, ';'-separated
        ' attachments, host and port. One attachment is missing, and the mail is still expected to
        ' be sent.
        Dim output As String = Run("from@x.test", "a@x.test;b@x.test", subject, body, attached & ";" & missing, "127.0.0.1", Port)

        Assert.Contains("File not found: " & missing, output)
        Assert.Contains("Email Sent!", output)
        Dim message As String = Assert.Single(Received(subject))
        Assert.Contains("X-RcptTo: a@x.test, b@x.test", message)
        Assert.Contains("Body read from a text file", message)
        Assert.Contains("name=attached.dat", message)
        ' The attachment bytes are expected to appear Base64-encoded in the message.
        Assert.Contains(Convert.ToBase64String(File.ReadAllBytes(attached)), message)
    End Sub

    <Fact>
    Public Sub BodyThatIsNoExistingTextFileIsSentAsItIs()
        Dim subject As String = Guid.NewGuid().ToString()
        Run("from@x.test", "a@x.test", subject, "no-such-body.txt", "", "127.0.0.1", Port)
        ' The blank line that ends the headers must be followed directly by the literal argument
        ' text.
        Assert.Contains(vbLf & vbLf & "no-such-body.txt", Assert.Single(Received(subject)))
    End Sub

    <Fact>
    Public Sub FewerThanFourArgumentsShowsSyntaxAndSendsNothing()
        Dim subject As String = Guid.NewGuid().ToString()
        ' With only three arguments and no host or port, the App prints its syntax.
        Assert.Contains("syntax:", Run("from@x.test", "a@x.test", subject))
        Assert.Empty(Received(subject))
    End Sub

    <Fact>
    Public Sub RecipientWithoutAtSendsNothing()
        Dim subject As String = Guid.NewGuid().ToString()
        Assert.Contains("Invalid email address, missing @ symbol.", Run("from@x.test", "a@x.test;nobody", subject, "body", "", "127.0.0.1", Port))
        Assert.Empty(Received(subject))
    End Sub

    <Fact>
    Public Sub AddressThatCannotBeParsedSendsNothing()
        ' "b@" passes the @ check but cannot be parsed. The subject is fixed, so only the output
        ' is checked.
        Dim output As String = Run("from@x.test", "a@x.test;b@", "subject", "body", "", "127.0.0.1", Port)
        Assert.Contains("Failed to create email, Error:", output)
        Assert.DoesNotContain("Email Sent!", output)
    End Sub

    <Fact>
    Public Sub ServerThatCannotBeReachedIsReported()
        ' Port 1 is expected to refuse the connection.
        Assert.Contains("Failed to send email, Error:", Run("from@x.test", "a@x.test", "subject", "body", "", "127.0.0.1", "1"))
    End Sub
End Class
