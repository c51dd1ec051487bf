/*
 * Wraps one OLE DB connection to the application database and writes Galaxy controller events and
 * group arm and alarm states into it. Reads go through getDataTable and writes through
 * ExecuteQuery, which calls DoExecuteQuery up to three times; both reopen the shared connection
 * whenever it is not open. Write statements are built as strings, with dates formatted by
 * getDateString according to clsGlobal.dbTypeID, and status text is passed as positional
 * parameters. RefreshMDBCache uses a separate ADO connection and acts only on Access databases.
 */
using System;
using System.Threading;
using System.Data;
using System.Data.OleDb;

using JRO;
using ADODB;

namespace GalaxyService
{
    class DatabaseAccess
    {
        /// <summary>
        /// When true, DoExecuteQuery leaves the connection open after each write instead of closing
        /// it, so repeated writes skip reopening.
        /// </summary>
        public bool DuringStartUp = false;

        /// <summary>
        /// Shared by reads and writes, and replaced with a new connection built from
        /// clsGlobal.OleDB_ConnectionString whenever its state is not Open, so that string must be
        /// set by clsGlobal.reloadParams before the first call.
        /// </summary>
        OleDbConnection Cnn = new OleDbConnection();

        ADODB.Connection ADOcnn = new ADODB.ConnectionClass();
        JetEngine myJRO = new JetEngineClass();


        /// <summary>
        /// Runs a query and returns its rows. On any exception the error is logged and the table
        /// comes back empty or partly filled, so an empty table results both when no rows match and
        /// when the query fails. The connection is left open afterwards.
        /// </summary>
        public DataTable getDataTable(string queryString)
        {
            DataTable dt = new DataTable();
            try
            {
                if (Cnn.State != ConnectionState.Open)
                {
                    Cnn = new OleDbConnection(clsGlobal.OleDB_ConnectionString);
                    Cnn.Open();
                    // This branch only logs, waiting 500 ms in the Connecting case; the query then
                    // runs whatever the state is.
                    if (Cnn.State != ConnectionState.Open)
                    {
                        if (Cnn.State == ConnectionState.Connecting)
                        {
                            clsGlobal.logErr("ExecuteQuery: Cnn.State Connecting ... Wait 500 ms ", "");
                            Thread.Sleep(500);
                        }
                        else
                        {
                            clsGlobal.logErr("getDataTable: Cnn.State " + Cnn.State.ToString(), "");
                        }
                    }
                }

                OleDbDataAdapter oDataAdapter = new OleDbDataAdapter(queryString, Cnn);
                oDataAdapter.Fill(dt);
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR getDataSetBySql", ex.ToString());
            }
            return dt;
        }

        public int ExecuteQuery(string queryString)
        {
            // Sends no parameters, so the statement must contain no ? markers.
            return ExecuteQuery(queryString, new object[0]);
        }

        /// <summary>
        /// Calls DoExecuteQuery up to three times in a row with no delay and returns the first
        /// non-negative result. If all three attempts return a negative value, the last one is
        /// returned, which is -5 when each attempt threw.
        /// </summary>
        private int ExecuteQuery(string queryString, object[] values)
        {
            int iOpResult = -5;
            for (int i = 0; i < 3; i++)
            {
                iOpResult = DoExecuteQuery(queryString, values);
                if (iOpResult >= 0)
                {
                    return iOpResult;
                }                
            }
            return iOpResult;
        }

        private int DoExecuteQuery(string queryString)
        {
            return DoExecuteQuery(queryString, new object[0]);
        }

        /// <summary>
        /// Executes one statement and returns what ExecuteNonQuery reports, or -5 after logging any
        /// exception.
        /// </summary>
        private int DoExecuteQuery(string queryString, object[] values)
        {
            int iOpResult = -5;
            try
            {
                if (Cnn.State != ConnectionState.Open)
                {
                    Cnn = new OleDbConnection(clsGlobal.OleDB_ConnectionString);
                    Cnn.Open();

                    if (Cnn.State != ConnectionState.Open)
                    {
                        if (Cnn.State == ConnectionState.Connecting)
                        {
                            clsGlobal.logErr("ExecuteQuery: Cnn.State Connecting ... Wait 500 ms ", "");
                            Thread.Sleep(500);
                        }
                        else
                        {
                            clsGlobal.logErr("ExecuteQuery: Cnn.State " + Cnn.State.ToString(), "");
                        }
                    }
                }

                OleDbCommand oCmd = new OleDbCommand(queryString, Cnn);
                // OLE DB binds parameters by position, not by name, so the values must be in the
                // order of the ? markers in queryString; a null value is sent as DBNull.
                foreach (object value in values)
                {
                    oCmd.Parameters.AddWithValue("?", value ?? DBNull.Value);
                }
                iOpResult = oCmd.ExecuteNonQuery();

                if (!DuringStartUp)
                {
                    Cnn.Close();
                }
                return iOpResult;

            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR ExecuteQuery", ex.ToString());
                return -5;
            }
        }

        /// <summary>
        /// Only for Access databases: opens the ADO connection if needed, runs an empty
        /// transaction, then has the Jet engine refresh its cache for that connection through JRO.
        /// The ADO connection is closed at the end, so each call opens it again.
        /// </summary>
        public void RefreshMDBCache()
        {
            if (clsGlobal.dbTypeID == (int)clsGlobal.DBType.Mdb)
            {
                if (ADOcnn.State != (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    ADOcnn.Open(clsGlobal.OleDB_ConnectionString, "", "", 0);
                }

                ADOcnn.BeginTrans();
                ADOcnn.CommitTrans();
                myJRO.RefreshCache(ADOcnn);
                clsGlobal.logErr("myJRO.RefreshCache", "");
                ADOcnn.Close();
            }
        }

        /// <summary>
        /// Adds one row to LOG_TEMP. Text values are embedded with their single quotes doubled by
        /// escapeSql; Desc1 is written as quoted text, Desc2 as Null, and the reader, cardholder,
        /// user, acknowledgement and confirmation columns as 0.
        /// </summary>
        public void InsertAM5AlarmEvent(DateTime d, int Trn_Type, string InputName, int CtrID, int InputID, int SocID, int CameraID, string EventDescription, int Desc1)
        {
            string _dt = getDateString(d);
            string strSqlStatement = "INSERT INTO [LOG_TEMP]( [Date], [Trn_Type], [From_Name], [Desc1], [Desc2], [Desc3], [Reader], [Input], [Controller], [Cardholder], [User], [SOC], [CH_Trans], [Acknowledged], [Confirmed], [Soc2], [CameraID]) VALUES (" + _dt + ", " + Trn_Type + ", '" + escapeSql(InputName) + "', '" + Desc1 + "', Null, '" + escapeSql(EventDescription) + "', 0, " + InputID + " , " + CtrID + ", 0, 0, " + SocID + ", 0, 0, 0, 0, " + CameraID + ")";
            ExecuteQuery(strSqlStatement);
        }

        private static string escapeSql(string value)
        {
            // Doubling each quote keeps it inside a SQL string literal, so it's becomes it''s; a
            // null input returns null, which concatenates as nothing and leaves the literal as ''.
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Access takes dates as a #...# literal; the escaped slashes force '/' whatever the
        /// current culture's separator, in month, day, four-digit year order with 24-hour time.
        /// Other databases get a quoted string in SQLServerDateFormat, which reloadParams sets to
        /// yyyyMMdd HH:mm:ss and which is empty before that.
        /// </summary>
        public string getDateString(DateTime d)
        {
            string dFormat = "";
            if (clsGlobal.dbTypeID == (int)clsGlobal.DBType.Mdb)
            {
                dFormat = @"#" + d.ToString("MM\\/dd\\/yyyy HH:mm:ss") + @"#";
            }

            else
            {
                dFormat = @"'" + d.ToString(clsGlobal.SQLServerDateFormat) + @"'";
            }
            return dFormat;

        }

        public void UpdateZoneOmitted(string Status, int ControllerID, int InputNumber)
        {
            // Status "1" maps to mode 8; any other value, including null, maps to 9.
            string newMode = Status == "1" ? "8" : "9";

            string strSqlStatement = "UPDATE [Input] SET [Actual_mode] = " + newMode + " WHERE Controller = " + ControllerID.ToString() + " and Num = " + InputNumber.ToString();
            ExecuteQuery(strSqlStatement);
        }

        /// <summary>
        /// Updates only the row with the given ID, setting both statuses through the two ?
        /// parameters in that order; Dirty is incremented on every update rather than set.
        /// </summary>
        public void UpdateGroupStates(string ArmStatus, string AlarmStatus, int TableID)
        {
            string _dt = getDateString(DateTime.Now);

            string strSqlStatement = "UPDATE [ExternalGroupStatus] SET [updateDate] = " + _dt + ", [ArmStatus] = ?,[AlarmStatus] = ? ,[Dirty] = ([Dirty] +1) WHERE ID = " + TableID;
            ExecuteQuery(strSqlStatement, new object[] { ArmStatus, AlarmStatus });
        }

        /// <summary>
        /// Creates a group status row whose creation and update times are equal, with Type 1, the
        /// group number written as its Name, an empty description and Dirty starting at 1. Arm and
        /// alarm status fill the two ? parameters in that order.
        /// </summary>
        public void InsertGroupStates(Int32 ControllerID, Int32 GroupID, string ArmStatus, string AlarmStatus)
        {
            string _dt = getDateString(DateTime.Now);

            string strSqlStatement = "INSERT INTO [ExternalGroupStatus] ([creationDate],[updateDate],[ControllerID], [GroupID], [Type],[Name] ,[Descr] ,[ArmStatus] ,[AlarmStatus] ,[Dirty]) VALUES (" +_dt + ", " +_dt + ", " + ControllerID + ", "+ GroupID + ", 1, '" + GroupID + "', '', ?, ? ,1 )";
            ExecuteQuery(strSqlStatement, new object[] { ArmStatus, AlarmStatus });
        }

        public void UpdateGroupArmStatus(Int32 ControllerID, Int32 GroupID, Galaxy.GalaxyManager.GroupActions ArmStatus)
        {
            // GroupID 0 means no group filter, so every row of the controller gets the new arm
            // status.
            string groupFilter = GroupID == 0 ? "" : " AND GroupID = " + GroupID;

            string _dt = getDateString(DateTime.Now);
            // The enum is written as its integer value.
            string strSqlStatement = "UPDATE [ExternalGroupStatus] SET [updateDate] = " + _dt + ", [ArmStatus] = " + (int)ArmStatus + " ,[Dirty] = ([Dirty] +1) WHERE ControllerID = " + ControllerID + groupFilter;
            
            ExecuteQuery(strSqlStatement);
        }

        /// <summary>
        /// Unlike UpdateGroupArmStatus, GroupID 0 is not special here: it matches only rows whose
        /// GroupID is 0.
        /// </summary>
        public void UpdateGroupAlarmStatus(Int32 ControllerID, Int32 GroupID, string AlarmStatus)
        {
            string _dt = getDateString(DateTime.Now);
            string strSqlStatement = "UPDATE [ExternalGroupStatus] SET [updateDate] = " + _dt + ", [AlarmStatus] = ? ,[Dirty] = ([Dirty] +1) WHERE ControllerID = " + ControllerID + " AND GroupID = "+ GroupID;
                      
            ExecuteQuery(strSqlStatement, new object[] { AlarmStatus });
        }        
    }
}
