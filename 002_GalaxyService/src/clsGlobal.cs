/*
 * Holds the process-wide settings and helpers shared by the service. reloadParams must run first:
 * it finds the application name from a .nam file, reads the matching .ini file, and fills the OLE
 * DB connection string, a SqlClient-ready connectString derived from it, the database type and the
 * SQL Server date format that DatabaseAccess relies on. Around that sit connection-string token
 * helpers, converters that tolerate DBNull, and logErr, which appends to a daily log file and
 * never throws.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Reflection;

namespace GalaxyService
{
    internal static class clsGlobal
    {
        /// <summary>
        /// The numeric values match the DBType entry of the .ini file, which reloadParams stores in
        /// dbTypeID.
        /// </summary>
        public enum DBType
        {
            Mdb = 1,
            SqlServer = 2
        };

        public enum spType
        {
            spBackup = 1,
            spRebuildIndexes = 2,
            spUpdateStat = 3,
            spShrinkDB = 4,
            spCheckIntegrity = 5,
            spSendEmail = 6,
            spLogHistory = 7
        };
            
        public static bool isLoading = false;

        public static bool isNew = false;
        private static string passwordString = "DB_PASSWORD_PLACEHOLDER";
        public static string strDBName = string.Empty;
        public static string strServerName = string.Empty;

        /// <summary>
        /// Stays 0, matching neither DBType, until reloadParams reads DBType from the .ini file.
        /// </summary>
        public static int dbTypeID = 0;
        public static string appPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
        public static string targetAppName = string.Empty;
        /// <summary>
        /// Derived from the .ini SQL_Connect string with the Provider entry removed and
        /// pooling=false appended, for use with SqlClient.
        /// </summary>
        public static string connectString = string.Empty;
        public static string OleDB_ConnectionString = string.Empty;
        public static string appName = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name;
        /// <summary>
        /// Initial value only; each logErr call reassigns it to the GalaxyService_ path it actually
        /// writes.
        /// </summary>
        public static string logfileName = appPath + "\\Log\\GalaxyServiceLog_" + DateTime.Now.Year + "_" + DateTime.Now.Month + "_" + DateTime.Now.Day + ".txt";
        public static string SQLServerDateFormat = string.Empty;

        /// <summary>
        /// Absolute difference in seconds, so the argument order does not matter.
        /// </summary>
        public static double DateDiff(DateTime fromDate, DateTime toDate)
        {
            return Math.Abs(toDate.Subtract(fromDate).TotalSeconds);
        }

        /// <summary>
        /// Runs one statement on a new SqlClient connection over connectString with a 300-second
        /// timeout; returns false and logs the message on any exception, including a failed open.
        /// </summary>
        public static bool executeNonQuery(string oStrSql)
        {
            bool updated = true;
            try
            {
                using (SqlConnection oCnn = new SqlConnection(connectString))
                {
                    oCnn.Open();
                    SqlCommand oCmd = new SqlCommand(oStrSql, oCnn);
                    oCmd.CommandTimeout = 300;
                    oCmd.ExecuteNonQuery();
                    oCnn.Close();
                }
            }
            catch (Exception ex)
            {
                updated = false;
                logErr("ERROR executeNonQuery sql: " + oStrSql, ex.Message);
            }

            return updated;
        }

        /// <summary>
        /// Searches the upper-cased string, so the token must be passed in upper case. The value
        /// runs from the next '=' up to the following ';', trimmed and with doubled quotes removed:
        /// for "Data Source=srv1;" and DATA SOURCE this gives srv1. If the token, the '=' or a
        /// trailing ';' is missing it returns NE, which callers can tell apart from an empty value.
        /// </summary>
        public static string getToken(string oConnectString, string oToken)
        {
            var myPos = oConnectString.ToUpper().IndexOf(oToken);

            if (myPos > -1)
            {
                var i = oConnectString.IndexOf("=", myPos);
                if (i > -1)
                {
                    var j = oConnectString.IndexOf(";", i);
                    if (j > -1)
                    {
                        return oConnectString.Substring(i + 1, j - i).Replace(";", String.Empty).Trim().Replace("\"\"", String.Empty);
                    }
                }
            }
            return "NE";
        }

        /// <summary>
        /// Like getToken, expects an upper-case token and matches it anywhere in the string,
        /// returning the input unchanged when the token is absent.
        /// </summary>
        public static string removeToken(string oConnectString, string oToken)
        {
            var myPos = oConnectString.ToUpper().IndexOf(oToken);

            if (myPos >-1)
            {
                var j = oConnectString.IndexOf(";", myPos);
                if (j >-1)
                {
                    // Removes from the token through its ending ';'. If no ';' follows, the token
                    // is the last entry and is removed to the end.
                    return oConnectString.Remove(myPos, j - myPos + 1);
                }
                return oConnectString.Remove(myPos);
            }
            return oConnectString;
        }

        /// <summary>
        /// Returns the value from the first line containing key, compared ignoring case, as
        /// everything after the first '=' once key is cut out, so DBType=2 gives 2. The value is
        /// not trimmed, and an empty string comes back when the file or the key is missing.
        /// </summary>
        public static string getMainAppIniStr(string oFileName, string key)
        {
            string strPath = oFileName;
            if (!File.Exists(strPath))
            {
                logErr("ERROR ini file not found", strPath);
                return string.Empty;
            }

            using (StreamReader objStreamReader = File.OpenText(strPath))
            {
                string strValue = string.Empty;
                string strLine;

                while ((strLine = objStreamReader.ReadLine()) != null)
                {
                    if (strLine.Length > 0)
                    {
                        if (strLine.ToUpper().IndexOf(key.ToUpper()) > -1)
                        {
                            strValue = strLine.Replace(key, "");
                            int index = strValue.IndexOf("=");
                            strValue = strValue.Substring(index + 1);
                            break;
                        }
                    }
                }
                return strValue;
            }
        }

        /// <summary>
        /// DBNull becomes 0 here and an empty string in oTs; all other values go through Convert.
        /// </summary>
        public static int oTi(object o)
        {
            if (o == DBNull.Value)
                return 0;
            return Convert.ToInt32(o);
        }

        public static string oTs(object o)
        {
            if (o == DBNull.Value)
                return string.Empty;
            return Convert.ToString(o);
        }
               
        /// <summary>
        /// Appends one line to appPath\Log\GalaxyService_year_month_day.txt, with month and day not
        /// zero-padded, creating the folder if needed. A new file first gets a timestamp line and
        /// the assembly version. Every exception is swallowed, so logging never stops the caller.
        /// </summary>
        public static void logErr(string strMain, string strSecondary)
        {
            try
            {
                string strPath = appPath + "\\Log";

                if (!Directory.Exists(strPath))
                {
                    Directory.CreateDirectory(strPath);
                }

                strPath = strPath + "\\GalaxyService_" + DateTime.Now.Year.ToString() + "_" + DateTime.Now.Month.ToString() + "_" + DateTime.Now.Day.ToString() + ".txt";
                
                logfileName = strPath;
                if (File.Exists(strPath))
                {
                    using (StreamWriter objStreamWriter = new StreamWriter(strPath, true))
                    {
                        objStreamWriter.WriteLine(DateTime.Now.ToString() + " " + strMain + " -- " + strSecondary);
                    }
                    return;
                }

                using (StreamWriter objStreamWriter = new StreamWriter(strPath))
                {
                    objStreamWriter.WriteLine(DateTime.Now.ToString());
                    objStreamWriter.WriteLine("GalaxyServiceLog" + " ver:" + Assembly.GetExecutingAssembly().GetName().Version.ToString());
                    objStreamWriter.WriteLine(DateTime.Now.ToString() + " " + strMain + " -- " + strSecondary);
                }

            }
            catch
            {
            }
        }

        /// <summary>
        /// Same lookup as the public overload, but on appPath\targetAppName.ini, so reloadParams
        /// must already have set targetAppName.
        /// </summary>
        private static string getMainAppIniStr(string str)
        {
            string strPath = appPath + "\\" + targetAppName + ".ini";
            if (!File.Exists(strPath))
            {
                logErr("ERROR ini file not found", strPath);
                return string.Empty;
            }

            using (StreamReader objStreamReader = File.OpenText(strPath))
            {
                string strValue = string.Empty;
                string strLine;

                while ((strLine = objStreamReader.ReadLine()) != null)
                {
                    if (strLine.Length > 0)
                    {
                        if (strLine.ToUpper().IndexOf(str.ToUpper()) > -1)
                        {
                            strValue = strLine.Replace(str, "");
                            int index = strValue.IndexOf("=");
                            strValue = strValue.Substring(index + 1);
                            break;
                        }
                    }
                }
                return strValue;
            }
        }

        /// <summary>
        /// Rebuilds all connection settings and returns true only if every step completes; any
        /// exception is logged and false is returned.
        /// </summary>
        public static bool reloadParams()
        {
            bool flag = false;
            try
            {

                // If several .nam files exist, the last name returned by GetFiles wins; the name
                // is the file name without its folder and without the .nam extension.
                string[] strFiles = System.IO.Directory.GetFiles(appPath, "*.nam");
                foreach (string strFileName in strFiles)
                {
                    targetAppName = strFileName.Replace(appPath + Path.DirectorySeparatorChar, "");
                    targetAppName = targetAppName.Replace(".nam", "");
                }
                
                
                // With no .nam file the error is logged and both connection strings keep their
                // previous values.
                if (targetAppName.Length == 0)
                {
                    logErr("ERROR reloadParams file .nam not found in Dir", appPath);
                }
                else
                {
                    OleDB_ConnectionString = getMainAppIniStr("SQL_Connect");
                    connectString = OleDB_ConnectionString;
                }

                // Makes the string end in ';' so that getToken finds the end of the last entry. An
                // empty connectString makes Substring throw, which ends the method through the
                // catch with false.
                if (connectString.Substring(connectString.Length - 1, 1) != ";")
                {
                    connectString = connectString + ";";
                }

                    if (connectString.Length > 0)
                    {
                        // SqlClient does not accept a Provider keyword, so it is removed.
                        // Integrated Security and Server SPN entries are dropped only when present
                        // with an empty value; when absent getToken returns NE and nothing
                        // changes.
                        connectString = removeToken(connectString, "PROVIDER");
                        string integratedSecurity = getToken(connectString, "Integrated Security".ToUpper());
                        if (integratedSecurity == String.Empty)
                        {
                            connectString = removeToken(connectString, "Integrated Security".ToUpper());
                        }

                        string ServerSPN = getToken(connectString, "Server SPN".ToUpper());
                        if (ServerSPN == String.Empty)
                        {
                            connectString = removeToken(connectString, "Server SPN".ToUpper());
                        }
                        if (connectString.Trim().Length > 0)
                        {
                            connectString = connectString + "pooling=false;";
                        }

                    }
                
                {
                    {
                        string strIniValue = getMainAppIniStr("DBType");
                        if (strIniValue.Length > 0)
                        {
                            dbTypeID = Convert.ToInt32(strIniValue);
                        }
                        strServerName = getToken(connectString, "Data Source".ToUpper());
                        strDBName = getToken(connectString, "Initial Catalog".ToUpper());

                        // For Access the OLE DB string is rebuilt to point at
                        // DbsFolder\targetAppName.mdb through the Jet provider, and the logged
                        // copy leaves out the password part.
                        if (dbTypeID == (int)DBType.Mdb)
                        {
                            OleDB_ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Mode=ReadWrite;Persist Security Info=False;Jet OLEDB:Database Password=" + passwordString + " ;Data Source=" + getMainAppIniStr("DbsFolder") + "\\" + targetAppName + ".mdb";
                            logErr("OleDB_ConnectionString:Provider=Microsoft.Jet.OLEDB.4.0;Mode=ReadWrite;Persist Security Info=False;Data Source=" + getMainAppIniStr("DbsFolder") + "\\" + targetAppName + ".mdb", appPath);
                        }
                        else
                        {
                            // The logged string has its PASSWORD and PWD entries removed.
                            logErr("OleDB_ConnectionString:" + removeToken(removeToken(OleDB_ConnectionString, "PASSWORD"), "PWD"), appPath);
                        }
                        
                        // Used by DatabaseAccess.getDateString for databases other than Access.
                        SQLServerDateFormat = "yyyyMMdd HH:mm:ss";

                        flag = true;
                    }
                }
            }
            catch (Exception ex)
            {
                logErr("ERROR reloadParams", ex.Message);
            }
            return flag;
        }

    }
}
