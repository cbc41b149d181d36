/*
 * Sends one email over SMTP using command-line arguments when the window initializes, then ends
 * the process with exit code 0 on success or 1 on failure. Arguments 1 to 12 fill the fields in
 * order. The outcome is written as LASTERROR in MSSBO.INI beside the executable: it is cleared
 * first and set to the failure message if one occurs. With no arguments nothing is sent and the
 * window stays open.
 */
using MSSDUtils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.IO;

namespace SendEmail
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow
    {
        string lEmailServerType;
        string lEmailServer;
        string lEmailAccount;
        string lEmailUser;
        string lEmailPassword;
        string lEmailRecepient;
        string lFrom;
        string lSubject;
        string lMessage;
        string lAttachFile;
        Int32 lPort;
        Int32 lSSL;
        /// <summary>
        /// Process exit code; it starts at 1 and becomes 0 only when the send returns an empty
        /// string.
        /// </summary>
        public Int32 iError;

        public MainWindow()
        {
            InitializeComponent();
        }
    
        private void Window_Initialized(object sender, System.EventArgs e)
        {
            iError = 1;
            string[] CommandLineArgs = Environment.GetCommandLineArgs();
            if (CommandLineArgs.Length > 1)
            {
                try
                {
                    // Clearing LASTERROR first keeps a message from an earlier run from being read
                    // as this run's result.
                    cIniFile.sysIniWriteValue(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\MSSBO.INI", "SENDEMAIL", "LASTERROR", "");
                    // Fewer than 13 arguments throw an index exception here, which the catch
                    // records the same way as a send failure.
                    lEmailServerType = CommandLineArgs[1];
                    lEmailServer = CommandLineArgs[2];
                    lEmailAccount = CommandLineArgs[3];
                    lEmailUser = CommandLineArgs[4];
                    lEmailPassword = CommandLineArgs[5];
                    lEmailRecepient = CommandLineArgs[6];
                    lFrom = CommandLineArgs[7];
                    lSubject = CommandLineArgs[8];
                    lMessage = CommandLineArgs[9];
                    lAttachFile = CommandLineArgs[10];
                    lPort = cConversions.sysStringToInt(CommandLineArgs[11]);
                    lSSL = cConversions.sysStringToInt(CommandLineArgs[12]);
                    string strRet = "";
                    
                    List<string> to = new List<string>();
                    to.Add(lEmailRecepient.Trim());
                    List<string> attachments = new List<string>();
                    attachments.Add(lAttachFile.Trim());
                    // One trimmed recipient and one trimmed attachment are passed, and an empty
                    // return string means success.
                    strRet = cUtils.sysSendEmailSMTP(lEmailUser, lEmailPassword, lEmailServer, lFrom, to.ToArray(), lSubject, lMessage, attachments.ToArray(), lPort, lSSL, false);

                    if (strRet == "")
                    {
                        iError = 0;
                    }
                    else
                    {
                        // Throwing sends the failure to the catch, which logs the message and
                        // exits with iError still 1.
                        throw new Exception(strRet);
                    }
                    pEndProcess();

                }
                catch(Exception Exc)
                {
                    cIniFile.sysIniWriteValue(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\MSSBO.INI", "SENDEMAIL", "LASTERROR", Exc.Message);
                    pEndProcess();
                }
            }
        }

        private void pEndProcess()
        {
            // Environment.Exit ends the process at once, so the window is never left open after a
            // send attempt.
            Environment.Exit(iError);
        }
    }
}
