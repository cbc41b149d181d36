// Stand-in for the maker's utility library MSSDUtils, which can't be had here: only the members
// that the WPF sender's MainWindow calls (cIniFile, cConversions, cUtils), doing the real work.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Mail;

namespace MSSDUtils
{
    public static class cIniFile
    {
        // Writes KEY=value under [SECTION], creating the file, section or key when absent and
        // leaving every other line as it was.
        public static void sysIniWriteValue(string file, string section, string key, string value)
        {
            string entry = key + "=" + value;
            var lines = File.Exists(file) ? new List<string>(File.ReadAllLines(file)) : new List<string>();
            int start = lines.FindIndex(l => l.Trim().Equals("[" + section + "]", StringComparison.OrdinalIgnoreCase));
            if (start < 0)
            {
                lines.Add("[" + section + "]");
                lines.Add(entry);
            }
            else
            {
                int end = lines.FindIndex(start + 1, l => l.TrimStart().StartsWith("["));
                if (end < 0) end = lines.Count;
                int at = lines.FindIndex(start + 1, end - start - 1, l => l.Split('=')[0].Trim().Equals(key, StringComparison.OrdinalIgnoreCase));
                if (at < 0) lines.Insert(end, entry);
                else lines[at] = entry;
            }
            File.WriteAllLines(file, lines);
        }
    }

    public static class cConversions
    {
        public static int sysStringToInt(string text)
        {
            int.TryParse(text, out int value);
            return value;
        }
    }

    public static class cUtils
    {
        // Returns "" when the message was sent, else the error's message.
        public static string sysSendEmailSMTP(string user, string password, string server, string from, string[] to,
            string subject, string message, string[] attachments, int port, int ssl, bool html)
        {
            try
            {
                using (var mail = new MailMessage())
                using (var smtp = new SmtpClient(server, port))
                {
                    mail.From = new MailAddress(from);
                    foreach (string address in to) mail.To.Add(address);
                    mail.Subject = subject;
                    mail.Body = message;
                    mail.IsBodyHtml = html;
                    foreach (string attachment in attachments)
                        if (attachment != "") mail.Attachments.Add(new Attachment(attachment));
                    if (user != "") smtp.Credentials = new NetworkCredential(user, password);
                    smtp.EnableSsl = ssl != 0;
                    smtp.Send(mail);
                }
                return "";
            }
            catch (Exception e)
            {
                return e.Message;
            }
        }
    }
}
