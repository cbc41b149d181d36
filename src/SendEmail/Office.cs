/*
 * Sends mail through a locally started Outlook instance, either as plain text or as HTML, and
 * reads an HTML signature file from the user's roaming application data folder. Each send method
 * creates its own Outlook application and mail item, fills recipients, subject, body and
 * attachments, then sends at once, so no state is shared between calls.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

using Outlook = Microsoft.Office.Interop.Outlook;

namespace SendEmail
{
    public class Office
    {
       
        public Office()
        {

        }

        public void SendMail(string sRecipient, string sCC, string sBCC, string sSubject,
                               string sBody, List<string> sAtachments)
        {
            Outlook.Application objApp_Outlook = new Outlook.Application();
            Outlook._MailItem objMailItem = (Outlook._MailItem)objApp_Outlook.CreateItem(Outlook.OlItemType.olMailItem);
            objMailItem.To = sRecipient;
            objMailItem.CC = sCC;
            objMailItem.BCC = sBCC;
            objMailItem.Subject = sSubject;
            objMailItem.Body = sBody;
                        
            // Each path is passed to Outlook as an attachment; a null list throws before sending,
            // while an empty list sends with none.
            foreach(string sPath in sAtachments)
              objMailItem.Attachments.Add(sPath);
            
            objMailItem.Send();
            objMailItem = null;
            objApp_Outlook = null;
        }
      
        public void SendMailHtml(string sRecipient, string sCC, string sBCC, string sSubject,
                                string sBody, List<string> sAttachemnts)
        {
            Outlook.Application objApp_Outlook = new Outlook.Application();
            Outlook._MailItem objMailItem = (Outlook._MailItem)objApp_Outlook.CreateItem(Outlook.OlItemType.olMailItem);
            objMailItem.To = sRecipient;
            objMailItem.CC = sCC;
            objMailItem.BCC = sBCC;
            objMailItem.Subject = sSubject;
            // HTMLBody rather than Body, so sBody is rendered as HTML markup.
            objMailItem.HTMLBody = sBody;

            foreach (string atachment in sAttachemnts)
              objMailItem.Attachments.Add(atachment);

            objMailItem.Send();
            objMailItem = null;
            objApp_Outlook = null;
        }

        public string ReadSignature()
        {
            string appDataDir = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\Microsoft\Signatures";
            string signature = string.Empty;

            DirectoryInfo diSignature = new DirectoryInfo(appDataDir);

            if (diSignature.Exists)
            {
                // Only .htm files count; with several, whichever GetFiles returns first is used,
                // and that order is not guaranteed.
                FileInfo[] fiSignature = diSignature.GetFiles("*.htm");

                if (fiSignature.Length > 0)
                {
                    // Encoding.Default is the machine's default code page, not UTF-8.
                    StreamReader sr = new StreamReader(fiSignature[0].FullName, Encoding.Default);
                    signature = sr.ReadToEnd();
                    sr.Close();
                }
            }
            // Empty string when the folder or any .htm file is missing.
            return signature;
        }
    }
}
