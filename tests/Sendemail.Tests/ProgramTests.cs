/*
 * Runs the built sender as a separate dotnet process in a fresh temporary working folder, then
 * checks its stdout, its exit code, that day's log in the folder, and the mail the local server
 * left in Maildir. Each test has its own folder and a new GUID subject, and Received keeps only
 * messages containing that subject, so mail from other tests or runs is ignored.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

// Runs the built C# sender as a user does, in a fresh working folder, against the local SMTP
// server (stubs/smtp-server.sh, STARTTLS with a trusted certificate), and reads its Maildir and log.
public class ProgramTests
{
    static readonly string Port = Environment.GetEnvironmentVariable("SMTP_PORT") ?? "2525";
    static readonly string Maildir = Path.Combine(Environment.GetEnvironmentVariable("SMTP_DIR") ?? "/tmp/sendemail-smtp", "Maildir", "new");
    readonly string dir = Directory.CreateTempSubdirectory().FullName;
    readonly string subject = Guid.NewGuid().ToString();

    (string output, int exitCode) Run(params string[] args)
    {
        var info = new ProcessStartInfo("dotnet") { WorkingDirectory = dir, RedirectStandardOutput = true, RedirectStandardError = true };
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "Sendemail.dll"));
        foreach (var arg in args) info.ArgumentList.Add(arg);
        using var p = Process.Start(info);
        // Stderr is drained asynchronously while stdout is read to the end, so a full stderr pipe
        // cannot stall the child and hang the test.
        p.StandardError.ReadToEndAsync();
        var output = p.StandardOutput.ReadToEnd();
        p.WaitForExit();
        return (output, p.ExitCode);
    }

    string[] Received() => Directory.GetFiles(Maildir).Select(File.ReadAllText).Where(m => m.Contains(subject)).ToArray();

    string Log() => File.ReadAllText(Path.Combine(dir, $"logEmail{DateTime.Now:yyyyMMdd}.txt"));

    [Fact]
    public void SendsHtmlToAllAddressesWithReplyToFrom()
    {
        // Eight arguments; the cc list's spaces and trailing semicolon must still give exactly two
        // more recipients, as X-RcptTo shows.
        var (output, _) = Run("127.0.0.1:" + Port, "from@x.test", "user", "pass", "to@x.test", "cc1@x.test; cc2@x.test;", subject, "<b>hi</b>");

        Assert.Equal("True", output.Trim());
        var message = Assert.Single(Received());
        Assert.Contains("X-RcptTo: to@x.test, cc1@x.test, cc2@x.test", message);
        Assert.Contains("From: \"Asistencia\" <from@x.test>", message);
        Assert.Contains("Reply-To: from@x.test", message);
        Assert.Contains("Content-Type: text/html", message);
        Assert.Contains("<b>hi</b>", message);
        var log = Log();
        Assert.StartsWith("Inicio", log);
        foreach (var address in new[] { "to@x.test", "cc1@x.test", "cc2@x.test" }) Assert.Contains(address, log);
    }

    [Fact]
    public void FewerThanEightArgumentsSendsNothing()
    {
        // Seven arguments are one short, so nothing may arrive.
        Assert.Equal("Parametros incompletos", Run("127.0.0.1:" + Port, "from@x.test", "user", "pass", "to@x.test", "", subject).output.Trim());
        Assert.Empty(Received());
    }

    [Fact]
    public void PortThatIsNoNumberIsLoggedAndFails()
    {
        // A non-numeric port should make the sender log a FormatException.
        var (output, exitCode) = Run("127.0.0.1:abc", "from@x.test", "user", "pass", "to@x.test", "", subject, "body");

        Assert.StartsWith("Exception: ", output);
        Assert.Contains("FormatException", Log());
        Assert.NotEqual(0, exitCode);
        Assert.Empty(Received());
    }
}
