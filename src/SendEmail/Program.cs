/*
 * Sends one HTML email over SMTP using command-line arguments, and records progress in a log file
 * for each day. Main reads eight positional arguments, builds the recipient list and the message,
 * then sends it with SSL and explicit credentials. Each log write opens the day's file in append
 * mode and closes it again. Failures are logged with a line number, printed and then rethrown.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Mail;
using System.IO;

namespace Sendemail
{
    class Program
    {
        static void Main(string[] args)
        {
            // The name includes the local date as yyyyMMdd, so every run on the same day appends
            // to one file in the working directory.
            var bFile = string.Format("logEmail{0:yyyyMMdd}.txt", DateTime.Now);
            using (StreamWriter w = File.AppendText(bFile))
            {
                Log("Inicio", w);
            }
            try
            {
                // With fewer than eight arguments the program prints a message and returns without
                // an exception; any extra arguments are ignored.
                if (args.Length < 8)
                {
                    Console.WriteLine("Parametros incompletos"); return;
                }
                string server = args[0];
                string from = args[1];//EmailCredencial

                string pass = args[3];//EmailPassword

                // The login user is the third argument and the password the fourth, which is
                // separate from the sender address in the second.
                string user = args[2];//EmailUsuario

                string To = args[4];//EmailTo
                string Tocc = args[5];//EmailCC
                string subject = args[6];//AsuntoTemp
                string body = args[7];//HtmlTemp
                int port = 0;
                string host = "";

                // For example, "mail.host:465" gives port 465, and a value with no colon uses port
                // 587; a non-numeric port throws FormatException into the catch.
                if (server.Contains(":"))
                {
                    port = Convert.ToInt32(server.Split(':')[1]);
                    host = server.Split(':')[0];
                }
                else { host = server; port = 587; }

                // Every address here goes into To, including the semicolon-separated ones from the
                // CC argument; blank entries are skipped, so "a@x; ;b@x" adds two.
                var defaultMail = new List<string>();
                defaultMail.Add(To);
                foreach (var item in Tocc.Split(';'))
                {
                    if (item.Trim() != "") { defaultMail.Add(item.Trim()); }
                }

                MailMessage mail = new MailMessage();
                mail.From = new MailAddress(from, "Asistencia");
                mail.Subject = subject;
                mail.ReplyToList.Add(from);
                mail.Body = body;
                mail.IsBodyHtml = true;
                foreach (var item in defaultMail)
                {
                    mail.To.Add(new MailAddress(item));
                    using (StreamWriter w = File.AppendText(bFile))
                    {
                        Log(item, w);
                        Log("Correo: " + from, w);
                    }
                }
                SmtpClient smtp = new SmtpClient();
                smtp.Port = port;
                smtp.EnableSsl = true;
                smtp.DeliveryMethod = SmtpDeliveryMethod.Network;
                smtp.UseDefaultCredentials = false;
                smtp.Credentials = new NetworkCredential(user, pass);
                smtp.Host = host;
                smtp.Send(mail);

                Console.WriteLine("True");
            }
            catch (Exception e)
            {
                // The new exception joins the message with the stack trace and is not caught, so
                // the process ends with an unhandled exception.
                escribeerror(e);
                Console.WriteLine("Exception: {0}", e.Message);
                throw new Exception(e.Message + e.StackTrace);

            }
        }

        public static void escribeerror(Exception exDead)
        {
            StackTrace st = new StackTrace(exDead, true);
            // Frame 0 is where the exception was thrown, and the line number is 0 when no symbol
            // information is available.
            StackFrame frame = st.GetFrame(0);
            int line = frame.GetFileLineNumber();
            string sMessage = exDead.ToString() + ". In line:" + line.ToString();
            // escribe un archivo log para saber por que truena

            var bFile = string.Format("logEmail{0:yyyyMMdd}.txt", DateTime.Now);
            using (StreamWriter w = File.AppendText(bFile))
            {
                Log(sMessage, w);
            }
        }

        public static void Log(string logMessage, TextWriter w)
        {
            // A null message is written as an empty line.
            w.WriteLine(logMessage ?? "");
        }
    }
}
