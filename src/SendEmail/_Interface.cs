/*
 * Reads due e-mail jobs from the SENDEMAIL table and marks them sent, through one static OLE DB
 * connection and one command object shared by both methods. Set msServer, msServerID, msServerPwd
 * and msCatalog before the first call, because Connection builds its connection string from them.
 * A caller lists the rows for a send date with sbGetJobList, then passes each row's key columns to
 * sbUpdate. Rows set to 'Y' no longer match RESULT = '', so they drop out of later lists. sbUpdate
 * closes the connection, so the next call of either method reopens it.
 */
using System;
using System.Data;
using System.Data.OleDb;

namespace SendEmail
{
    internal class _Interface
    {
        /// <summary>
        /// Holds the message of the last exception in sbGetJobList; each call clears it first, and
        /// sbUpdate never sets it.
        /// </summary>
        public static string msError = "";
        public static string msSql = "";

        public static OleDbConnection oleDbCn;
        public static OleDbCommand oleDbCmd = new OleDbCommand();

        public static string msServer = "";
        public static string msServerID = "";
        public static string msServerPwd = "";
        public static string msCatalog = "";

        /// <summary>
        /// Replaces oleDbCn with a newly opened connection; on any failure it leaves oleDbCn null,
        /// and the callers' next State check then throws inside their own try blocks.
        /// </summary>
        public static void Connection() {
            oleDbCn = new OleDbConnection();

            try
            {
                oleDbCn.ConnectionString = "Provider=SQLOLEDB;Data Source=" + msServer + ";User ID=" + msServerID + ";Password=" + msServerPwd + ";Initial Catalog=" + msCatalog + ";OLEDB.NET=true";
                oleDbCn.Open();
            }
            catch
            {
                oleDbCn = null;                
            }
        }

        #region sbGetJobList
        /// <summary>
        /// 발송시간이 도래
        /// </summary>
        public static DataTable sbGetJobList(string rsSendDt, string rsCheckEmailAddress)
        {
            OleDbParameter oDb = null;
            msError = "";

            try
            {
                string sSql;

                if (oleDbCn == null)
                {
                    Connection();
                }

                // Reconnects when the connection is not open, for example after sbUpdate has
                // closed it.
                if (oleDbCn.State != ConnectionState.Open)
                {
                    Connection();
                }

                oleDbCmd.Connection = oleDbCn;
                oleDbCmd.CommandType = System.Data.CommandType.Text;

                sSql = "";
                sSql = "";
                sSql = sSql + "SELECT INTIME , JSDT , JSNO , GSCD,  PTNM ,EMAIL , CHRT" + Environment.NewLine;
                sSql = sSql + "  FROM SENDEMAIL" + Environment.NewLine;
                sSql = sSql + "WHERE 1=1 " + Environment.NewLine;
                sSql = sSql + "  AND SNDT = ? " + Environment.NewLine;
                sSql = sSql + "  AND RESULT = ''" + Environment.NewLine;

                // Only the exact value "Y" adds the address filter, which drops empty EMAIL
                // values, a fixed list of literal values, and any address without an '@'.
                if (rsCheckEmailAddress == "Y") {
                    sSql = sSql + "  and EMAIL != '' and EMAIL not in ( '무' , '없음', 'X' , '-' , '이메일없음', '메일주소없음', '모름' ,'없음.','업음','e-mail 없음.') " + Environment.NewLine;
                    sSql = sSql + "  and CHARINDEX('@',email) > 0 " + Environment.NewLine;
                }

                // OLE DB binds ? markers by position, not by name, so this single parameter fills
                // SNDT.
                oleDbCmd.Parameters.Clear();
                oDb = new OleDbParameter("param1", OleDbType.VarChar, 8);
                oDb.Value = rsSendDt;
                oleDbCmd.Parameters.Add(oDb);

                oleDbCmd.CommandText = sSql;
                // Zero lets the query run with no time limit.
                oleDbCmd.CommandTimeout = 0;

                OleDbDataAdapter oAdapter = new OleDbDataAdapter(oleDbCmd);
                DataTable dt = new DataTable();
                // Fill leaves an already open connection open, so sbUpdate can use it without
                // reconnecting.
                oAdapter.Fill(dt);
                return dt;

            }
            catch (Exception ex)
            {
                // Any failure, including a failed connection that leaves oleDbCn null, yields an
                // empty table, with its cause in msError so callers can tell it from "no mail due".
                msError = ex.Message;
                return new DataTable();
            }
            finally
            {
                oleDbCmd.Dispose();
            }
        }
        #endregion

        #region sbUpdate
        /// <summary>
        /// 발송완료 처리
        /// </summary>
        public static int sbUpdate(string rsINTIME, string rsJSDT, string rsJSNO, string rsGSCD, string rsSNDT)
        {
            int result = -1;

            OleDbParameter oDb = null;

            try
            {                
                string sSql;

                if (oleDbCn == null)
                {
                    Connection();
                }

                if (oleDbCn.State != ConnectionState.Open)
                {
                    Connection();
                }

                oleDbCmd.Connection = oleDbCn;
                oleDbCmd.CommandType = System.Data.CommandType.Text;

                sSql = "";
                sSql = "";
                sSql = sSql + "UPDATE SENDEMAIL" + Environment.NewLine;
                sSql = sSql + "   SET RESULT = 'Y'" + Environment.NewLine;
                sSql = sSql + " WHERE 1=1" + Environment.NewLine;
                sSql = sSql + "   AND INTIME = ?" + Environment.NewLine;
                sSql = sSql + "   AND SNDT   = ?" + Environment.NewLine;
                sSql = sSql + "   AND JSDT   = ?" + Environment.NewLine;
                sSql = sSql + "   AND JSNO   = ?" + Environment.NewLine;
                sSql = sSql + "   AND GSCD   = ?" + Environment.NewLine;

                // Parameters are added in the column order of the WHERE clause (INTIME, SNDT,
                // JSDT, JSNO, GSCD), not in the method's argument order; because binding is
                // positional, reordering either side would compare values against the wrong
                // columns.
                oleDbCmd.Parameters.Clear();
                oDb = new OleDbParameter("param1", OleDbType.VarChar, 14);
                oDb.Value = rsINTIME;
                oleDbCmd.Parameters.Add(oDb);

                oDb = new OleDbParameter("param2", OleDbType.VarChar, 8);
                oDb.Value = rsSNDT;
                oleDbCmd.Parameters.Add(oDb);

                oDb = new OleDbParameter("param3", OleDbType.VarChar, 8);
                oDb.Value = rsJSDT;
                oleDbCmd.Parameters.Add(oDb);

                oDb = new OleDbParameter("param4", OleDbType.VarChar, 5);
                oDb.Value = rsJSNO;
                oleDbCmd.Parameters.Add(oDb);

                oDb = new OleDbParameter("param5", OleDbType.VarChar, 5);
                oDb.Value = rsGSCD;
                oleDbCmd.Parameters.Add(oDb);

                oleDbCmd.CommandText = sSql;
                // Returns the number of rows updated: 0 when no row has this key, more than 1 if
                // the key repeats.
                result = oleDbCmd.ExecuteNonQuery();
                oleDbCn.Close();
                return result;

            } catch {
                // Any exception, including a failed connection, is reported only as -99, which no
                // row count can equal.
                return -99;
            }
        }
        #endregion

    }
}
