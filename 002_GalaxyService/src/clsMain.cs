/*
 * Runs as a Windows service that mirrors an alarm panel, reached through GalaxyManager, into a
 * database and sends database commands back to the panel. Start, and later ticks after a failure
 * or a <restart> message, call InitializeGalaxyfromDB. That method reads the XML options, finds
 * the controller row, writes this PC's address into its network row, copies group and zone states
 * into the database and starts listening. Panel events arrive through ObjGalaxy_SiaEvent and are
 * stored as alarm, restore or group events, while AC_MessageArrived can request a sync or a
 * restart. One System.Timers.Timer drives all later work: one queued retry per tick, then the
 * dirty ObjSync rows, then a communication check every second tick. The next interval drops to
 * RetryInterval while work is pending or has failed, and is 30 seconds otherwise.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.ServiceProcess;
using System.Threading;
using Galaxy;
using System.Xml;
using System.Net;
using System.Net.Sockets;
using System.Collections;
using System.Timers;



namespace GalaxyService
{
    public partial class clsMain : ServiceBase
    {
        /// <summary>
        /// Deferred work for Timer1Tick: Type 1 re-reads the alarm state of group Arg, Type 2
        /// rewrites the Network row whose ID is Arg; any other Type is dequeued and dropped.
        /// </summary>
        private class QueueStruct
        {
            public int Type;
            public int Arg;
        }

        /// <summary>
        /// Created anew by each InitializeGalaxyfromDB call and null until the first one.
        /// </summary>
        public GalaxyManager ObjGalaxy;
        private DatabaseAccess ObjDB = new DatabaseAccess();
        /// <summary>
        /// Controller ID, name and SOC ID come from the first matching Controller row; they keep
        /// their defaults until initialization finds that row, and the event and status writes key
        /// on them.
        /// </summary>
        private int Galaxy_DB_ID;
        private string Galaxy_DB_Name;
        private int Galaxy_DB_SocID;
        /// <summary>
        /// Panel address from the options file, also used as the prefix matched against
        /// Network.Phone to find the controller.
        /// </summary>
        private string GalaxyIP = "";
        /// <summary>
        /// Port handed to GalaxyManager; the Network row advertises this value plus 1000.
        /// </summary>
        private long GalaxyListeningPort;
        private string GalaxyRemoteUserCode;
        private long GalaxyTimeout;
        /// <summary>
        /// Passed to OneTimeLoginUser in CheckCommunication and not used when EthernetFirmware211
        /// is set.
        /// </summary>
        private long GalaxyPollingTimeout;
        /// <summary>
        /// Interval in milliseconds between ticks while work is pending or a request failed;
        /// ReadConfig sets 5000 when the options leave it at 0.
        /// </summary>
        private int RetryInterval;
        /// <summary>
        /// Chooses how CheckCommunication probes the panel: by reading its clock when true, by a
        /// one-time login otherwise.
        /// </summary>
        private bool EthernetFirmware211;
        /// <summary>
        /// Optional address from the options file; when empty, UpdateNetwork uses the host's first
        /// IPv4 address instead.
        /// </summary>
        private string myIP = "";
        /// <summary>
        /// Set while a communication-lost event is outstanding, so loss and recovery are each
        /// recorded once per change.
        /// </summary>
        private bool ComErrorRaised;
        /// <summary>
        /// True only when the managing PC row has AlarmPanel = 1; CheckForRequests and
        /// CheckCommunication return at once while it is false.
        /// </summary>
        private bool PlugAP;
        
        /// <summary>
        /// Holds QueueStruct items; Timer1Tick takes at most one per tick, and a non-empty queue
        /// keeps the next interval at RetryInterval.
        /// </summary>
        private Queue Pending = new Queue();

        /// <summary>
        /// Alternates between 0 and 1 on each initialized tick, so CheckCommunication runs on every
        /// second tick.
        /// </summary>
        private int TickParity;
        private System.Timers.Timer Timer1;
        /// <summary>
        /// Raised by &lt;doSync&gt;; CheckForRequests keeps it true only while dirty rows remain,
        /// which holds the timer at the short interval.
        /// </summary>
        private bool ShouldCheckForRequests;
        /// <summary>
        /// True while Timer1Tick runs; other methods then leave the timer alone and the tick's
        /// finally block picks the next interval.
        /// </summary>
        private bool DuringTimer1Tick;
        /// <summary>
        /// False until InitializeGalaxyfromDB succeeds; &lt;restart&gt; clears it so the next tick
        /// initializes again.
        /// </summary>
        private bool Initialized;

        public clsMain()
        {
            this.InitializeComponent();
        }

        protected override void OnStart(string[] args)
        {
            clsGlobal.logErr("OnStart Service", "");
            // Start runs the first initialization attempt synchronously, so OnStart returns only
            // after it.
            this.Start();
        }

        protected override void OnStop()
        {
            clsGlobal.logErr("OnStop Service", "");
        }

        public void Start()
        {
            clsGlobal.isLoading = true;
            clsGlobal.reloadParams();
            clsGlobal.isLoading = false;

            // The timer and its handler must exist before InitializeGalaxyfromDB, because that
            // call can reach AddQueue and attaches message handlers that both reconfigure Timer1.
            Timer1 = new System.Timers.Timer();
            Timer1.Elapsed += new ElapsedEventHandler(Timer1Tick);

            Initialized = InitializeGalaxyfromDB();

            // The first regular tick comes after 30 seconds, replacing any shorter interval
            // AddQueue set during initialization; a failed initialization is retried on that tick.
            Timer1.Interval = 30000;
            Timer1.Start();

        }
        #region Galaxy events

        #region ObjGalaxy_SiaEvent
        /// <summary>
        /// An event with a zone above 0 is stored against its input; one with zone 0 or less and
        /// group 0 or more is handled as a group event; any other event is only logged. Exceptions
        /// are logged and dropped, so one bad event does not stop later ones.
        /// </summary>
        private void ObjGalaxy_SiaEvent(GalaxyManager.SiaEvent Evt)
        {
            try
            {
                clsGlobal.logErr(Evt.Serialize(), "");

                if (Evt.Zone > 0)
                {
                    // InputEvent

                    clsInputDB InObj = new clsInputDB();

                    // The input is loaded from the controller ID and the zone, and its ObjType is
                    // the type kept when the event code is in neither list below.
                    InObj.init(clsGlobal.oTi(Evt.ExternalID), Evt.Zone, ObjDB);

                    int ObjType = InObj.ObjType; // default Input

                    // Codes in the first list force type 10 and those in the second type 11; any
                    // other code keeps the input's own type.
                    switch (Evt.EventCode)
                    {
                        case "AR":
                        case "AC":
                        case "AT":
                        case "BA":
                        case "BB":
                        case "BC":
                        case "BT":
                        case "BX":
                        case "CA":
                        case "CE":
                        case "CI":
                        case "CJ":
                        case "CL":
                        case "CP":
                        case "CR":
                        case "CT":
                        case "DD":
                        case "DF":
                        case "DG":
                        case "DK":
                        case "DT":
                        case "ET":
                        case "FA":
                        case "FB":
                        case "FT":
                        case "FX":
                        case "HA":
                        case "HB":
                        case "HT":
                        case "JA":
                        case "JT":
                        case "LB":
                        case "LE":
                        case "LF":
                        case "LT":
                        case "LX":
                        case "MA":
                        case "OG":
                        case "OK":
                        case "OP":
                        case "OR":
                        case "PA":
                        case "PB":
                        case "PT":
                        case "RC":
                        case "RD":
                        case "RO":
                        case "RP":
                        case "RR":
                        case "RS":
                        case "RX":
                        case "TA":
                        case "TE":
                        case "TS":
                        case "XH":
                        case "XR":
                        case "XT":
                        case "YC":
                        case "YK":
                        case "YT":
                            ObjType = 10; // Alarm
                            break;
                        case "BJ":
                        case "BR":
                        case "BU":
                        case "BV":
                        case "FJ":
                        case "FR":
                        case "FU":
                        case "HJ":
                        case "HR":
                        case "HU":
                        case "LR":
                        case "MR":
                        case "PJ":
                        case "PR":
                        case "PU":
                        case "TR":
                        case "XQ":
                        case "YR":
                            ObjType = 11; // Restore
                            break;
                    }

                    if (ObjType != 0) // visible event in AM5 (default input)
                    {

                        // A non-zero user number is appended to the description, e.g. user 5 gives
                        // " (User:5)"; user 0 adds nothing.
                        string UsrStr = Evt.User == 0 ? "" : " (User:" + Evt.User.ToString() + ")";
                        // Only ObjType 10 yields EventType 0; type 11 and any type taken from the
                        // input yield 2.
                        int EventType = ObjType == 10 ? 0 : 2; // alarm or restore (default alarm)

                        ObjDB.InsertAM5AlarmEvent(Evt.Time, ObjType, InObj.Name, InObj.CtrID, InObj.ID, InObj.SocID, InObj.CameraID, Evt.Description + UsrStr, EventType);

                        // Listeners are told to resync after the insert, then the group's alarm
                        // state is read back from the panel.
                        ObjGalaxy.SendMsgAC("<doSync>");

                        RefreshGroupAlarmStatus(Evt.Group);

                    }
                }
                else if (Evt.Group >= 0)
                {
                    // GroupEvent

                    GalaxyManager.GroupActions GroupStatus = GalaxyManager.GroupActions.GroupNone;

                    // Codes that map to no arm state leave GroupNone, and then no group event is
                    // written.
                    switch (Evt.EventCode)
                    {
                        case "CA":
                            GroupStatus = GalaxyManager.GroupActions.Set;
                            break;
                        case "CG":
                            GroupStatus = GalaxyManager.GroupActions.PartSet;
                            break;
                        case "CJ":
                            GroupStatus = GalaxyManager.GroupActions.Set;
                            break;
                        case "CL":
                            GroupStatus = GalaxyManager.GroupActions.Set;
                            break;
                        case "CP":
                            GroupStatus = GalaxyManager.GroupActions.Set;
                            break;
                        case "OG":
                            GroupStatus = GalaxyManager.GroupActions.UnSet;
                            break;
                        case "OK":
                            GroupStatus = GalaxyManager.GroupActions.UnSet;
                            break;
                        case "OP":
                            GroupStatus = GalaxyManager.GroupActions.UnSet;
                            break;
                    }

                    if (GroupStatus != GalaxyManager.GroupActions.GroupNone)
                    {
                        string UsrStr = Evt.User == 0 ? "" : " (User:" + Evt.User.ToString() + ")";

                        // The event type is the enum's underlying value plus 27.
                        int EventType = (int)(GroupStatus + 27);

                        // Group events carry object type 73, the controller's ID and SOC, the
                        // group number as object ID and a name such as "Name #3" for group 3.
                        ObjDB.InsertAM5AlarmEvent(Evt.Time, 73, Galaxy_DB_Name + " #" + Evt.Group, Galaxy_DB_ID, Evt.Group, Galaxy_DB_SocID, 0, Evt.Description + UsrStr, EventType);

                        ObjGalaxy.SendMsgAC("<doSync>");
                        // The stored arm status is written between the general sync message and
                        // the group-state sync message.
                        ObjDB.UpdateGroupArmStatus(Galaxy_DB_ID, Evt.Group, GroupStatus);
                        ObjGalaxy.SendMsgAC("<doSyncGroupStat>");
                    }

                    // Code OR changes no arm state but still makes the group's alarm state be read
                    // again.
                    if (GroupStatus != GalaxyManager.GroupActions.GroupNone || Evt.EventCode == "OR")
                    {
                        RefreshGroupAlarmStatus(Evt.Group);
                    }
                }

            }
            catch (Exception exc)
            {
                clsGlobal.logErr("ERROR ObjGalaxy_SiaEvent", exc.Message);
            }
        }
        #endregion

        #region RefreshGroupAlarmStatus
        /// <summary>
        /// Reads the panel's alarm-state string, one character per group with group 1 first, and
        /// stores the character of Group, or of every group when Group is 0.
        /// </summary>
        private void RefreshGroupAlarmStatus(int Group)
        {
            string AlarmStr = ObjGalaxy.GetAllGroupsAlarmState();

            // An empty answer counts as a failed read: the same group is queued as a Type 1 item,
            // so a later tick tries again.
            if (AlarmStr == "")
            {
                AddQueue(1, Group);
                return;
            }

            if (Group == 0)
            {
                // Example: "0100" stores '0' for groups 1, 3 and 4 and '1' for group 2.
                for (int i = 1; i <= AlarmStr.Length; i++)
                {
                    ObjDB.UpdateGroupAlarmStatus(Galaxy_DB_ID, i, AlarmStr.Substring(i - 1, 1));
                }

                ObjGalaxy.SendMsgAC("<doSyncGroupStat>");
            }
            else
            {
                // A group number beyond the string's length is skipped and no sync message is
                // sent.
                if (AlarmStr.Length >= Group)
                {
                    ObjDB.UpdateGroupAlarmStatus(Galaxy_DB_ID, Group, AlarmStr.Substring(Group - 1, 1));
                    ObjGalaxy.SendMsgAC("<doSyncGroupStat>");
                }
            }
        }
        #endregion

        #region AddQueue
        /// <summary>
        /// Queues work for Timer1Tick and brings the next tick forward to RetryInterval. Inside a
        /// tick only the queue changes, because the tick's finally block already picks
        /// RetryInterval for a non-empty queue.
        /// </summary>
        private void AddQueue(int myType, int myArg)
        {
            QueueStruct Item = new QueueStruct();

            Item.Type = myType;
            Item.Arg = myArg;

            Pending.Enqueue(Item);

            if (!DuringTimer1Tick)
            {
                // Disabling, changing Interval and enabling again restarts the countdown from now.
                Timer1.Enabled = false;
                Timer1.Interval = RetryInterval;
                Timer1.Enabled = true;
            }
        }
        #endregion

        #region ObjGalaxy_AC_MessageArrived
        /// <summary>
        /// Runs for every message that arrives through AC_MessageArrived; the MDB cache is
        /// refreshed even when the text matches neither command.
        /// </summary>
        private void ObjGalaxy_AC_MessageArrived(string St)
        {
            ObjDB.RefreshMDBCache();

            // Both commands are matched as case-insensitive prefixes.
            if (St.ToLower().StartsWith("<dosync>"))
            {
                // The flag lets the tick's finally block pick RetryInterval even when this message
                // arrives during a tick and the timer is left alone.
                ShouldCheckForRequests = true;

                if (!DuringTimer1Tick)
                {
                    clsGlobal.logErr("<doSync> => will CheckForRequests in 100 msec", "");
                    Timer1.Enabled = false;
                    // A 100 ms interval makes the next tick, and so CheckForRequests, run almost
                    // at once.
                    Timer1.Interval = 100;
                    Timer1.Enabled = true;
                }
                else
                {
                    clsGlobal.logErr("<doSync> received but was DuringTimer1Tick", "");
                }
            }


            if (St.ToLower().StartsWith("<restart>"))
            {
                // The next tick sees Initialized false and rebuilds the manager; if a tick is
                // running now, that happens on a later tick at whatever interval it chose.
                Initialized = false;

                if (!DuringTimer1Tick)
                {
                    clsGlobal.logErr("<restart> => will Initialize in 100 msec", "");
                    Timer1.Enabled = false;
                    Timer1.Interval = 100;
                    Timer1.Enabled = true;
                }
            }
        }
        #endregion

        #endregion

        #region Timers

        /// <summary>
        /// Each tick runs either initialization or one round of work, never both, so queued items,
        /// requests and communication checks wait until initialization succeeds.
        /// </summary>
        private void Timer1Tick(object source, ElapsedEventArgs e)
        {
            DuringTimer1Tick = true;
            // Disabling stops further Elapsed events until the finally block enables the timer
            // again.
            Timer1.Enabled = false;

            int nbFailedRequests = 0;

            try
            {
                // A failed initialization is simply attempted again on the next tick.
                if (!Initialized)
                {
                    Initialized = InitializeGalaxyfromDB();
                }
                else
                {
                    if (Pending.Count > 0)
                    {
                        // Only one queued item is handled per tick, followed by a half-second
                        // pause before CheckForRequests.
                        QueueStruct Item = (QueueStruct)Pending.Dequeue();
                        switch (Item.Type)
                        {
                            case 1: // Group Status
                                {
                                    RefreshGroupAlarmStatus(Item.Arg);
                                }
                                break;
                            case 2:
                                {
                                    UpdateNetwork(Item.Arg.ToString());
                                }
                                break;
                        }

                        Thread.Sleep(500);
                    }
                

                    // A non-zero failure count keeps the next interval at RetryInterval.
                    nbFailedRequests = CheckForRequests();
                
                    if (TickParity == 1)
                    {
                        // to avoid that this block doesn't exec at the same time than the last one

                        CheckCommunication();
                    }

                    TickParity++;
                    if (TickParity == 2)
                    {
                        TickParity = 0;
                    }
                }
            }
            catch (Exception exc)
            {
                clsGlobal.logErr("ERROR Timer1Tick", exc.Message);
            }
            finally
            {
                // The timer is started again even when the tick failed, so polling goes on.
                Timer1.Enabled = false;
                // Example: with RetryInterval 5000, one failed row gives a 5-second wait; an empty
                // queue, no failures and a cleared flag give 30 seconds.
                Timer1.Interval = (Pending.Count > 0 || nbFailedRequests > 0 || ShouldCheckForRequests) ? RetryInterval : 30000;
                Timer1.Enabled = true;
                DuringTimer1Tick = false;
            }
        }
        #endregion

        #region CheckForRequests
        /// <summary>
        /// Sends each dirty ObjSync row of this controller to the panel in ID order, clears the
        /// rows that succeed, and returns how many failed, or 1 after an exception. Returns 0 at
        /// once while PlugAP is false.
        /// </summary>
        private int CheckForRequests()
        {
            clsGlobal.logErr("CheckForRequests", "");

            if (!PlugAP)
            {
                return 0;
            }

            int nbFailedRequests = 0;

            bool RefreshZones = false;
            bool RefreshGroup = false;

            long GroupID;
            long ZoneID;

            DataTable dtb;
            bool bRes = false;
            try
            {
                // Only rows with Dirty above 0 whose controller has ActiveExternal = 1 are read.
                dtb = ObjDB.getDataTable("Select [ObjSync].* from [ObjSync] inner join [Controller] on ObjSync.ctlID = Controller.ID " +
                    "Where ObjSync.ctlID = " + Galaxy_DB_ID + " and Controller.ActiveExternal = 1 and ObjSync.Dirty>0 order by ObjSync.ID ASC");


                if (ShouldCheckForRequests)
                {
                    clsGlobal.logErr("ShouldCheckForRequests true, dtb.Rows.Count=" + dtb.Rows.Count.ToString(), "");
                    // After a <doSync>, the flag stays set only while this read finds rows, so the
                    // fast interval lasts until a read finds none.
                    ShouldCheckForRequests = dtb.Rows.Count > 0;
                }


                foreach (DataRow dtr in dtb.Rows)
                {
                    // The dirty value read now is part of the clearing UPDATE, so a row changed
                    // again in the meantime keeps its new value and is sent on a later pass.
                    int refDirty = clsGlobal.oTi(dtr["dirty"]);
                    // A row of no known object type is not carried out, so it is not cleared.
                    bRes = false;

                    if (clsGlobal.oTi(dtr["mainObjNum"]) == 1) // ZONE
                    {
                        // Defaults are UnOmit and zone 0; zone 0 goes on to VerifyZoneID when the
                        // Input row is missing.
                        GalaxyManager.ZoneActions ZoneAction = GalaxyManager.ZoneActions.UnOmit;
                        ZoneID = 0;

                        if (clsGlobal.oTi(dtr["ObjType"]) == 1)// Direct input
                        {
                            // For a direct row, cmdType 1 omits zone secObjNum and any other value
                            // un-omits it.
                            if (clsGlobal.oTi(dtr["cmdType"]) == 1)
                            {
                                ZoneAction = GalaxyManager.ZoneActions.Omit;
                            }

                            ZoneID = clsGlobal.oTi(dtr["secObjNum"]);
                        }
                        else
                        {
                            // Otherwise zone and action come from the Input row named by secObjID;
                            // an Actual_mode other than 0, 8 or 9 leaves UnOmit.
                            DataTable dtbInput = ObjDB.getDataTable("Select Num, Actual_mode, Soc from [Input] Where ID = " + dtr["secObjID"].ToString());

                            if (dtbInput.Rows.Count > 0)
                            {
                                ZoneID = clsGlobal.oTi(dtbInput.Rows[0]["Num"]);

                                if (clsGlobal.oTi(dtbInput.Rows[0]["Actual_mode"]) == 8) // Blocked
                                {
                                    ZoneAction = GalaxyManager.ZoneActions.Omit;
                                }

                                if (clsGlobal.oTi(dtbInput.Rows[0]["Actual_mode"]) == 9) // Alm
                                {
                                    ZoneAction = GalaxyManager.ZoneActions.UnOmit;
                                }


                                if (clsGlobal.oTi(dtbInput.Rows[0]["Actual_mode"]) == 0) // WPModes
                                {
                                    // When the input has no Alarm row and the SOC has no NoChange
                                    // WP, both helpers return 0, the values match and the zone is
                                    // un-omitted.
                                    if (GetInputWP(dtr["secObjID"].ToString()) == GetWPAlways(dtbInput.Rows[0]["Soc"].ToString())) // Always On
                                    {
                                        ZoneAction = GalaxyManager.ZoneActions.UnOmit;
                                    }
                                    else // Always Off or other wp except "Always On"
                                    {
                                        ZoneAction = GalaxyManager.ZoneActions.Omit;
                                    }
                                }
                            }

                        }

                        
                        // A zone the panel does not accept is marked done with result 0, and no
                        // command is sent for it.
                        if (!ObjGalaxy.VerifyZoneID(ZoneID))
                        {
                            ObjDB.ExecuteQuery("Update [ObjSync] Set dirty =0, lastRes=0, lastUpdateDate=" + ObjDB.getDateString(DateTime.Now) + " Where ID = " + dtr["ID"].ToString() + " and dirty = " + refDirty.ToString());
                            continue;
                        }

                        bRes = ObjGalaxy.ControlZone(ZoneAction, ZoneID);

                        clsGlobal.logErr("ControlZone (" + (ZoneAction == GalaxyManager.ZoneActions.Omit ? "Omit" : "Un-Omit") + ", " + ZoneID.ToString() + ") res=" + bRes, "");

                        RefreshZones = true;
                    }

                    else if (clsGlobal.oTi(dtr["mainObjNum"]) == 2) // OUTPUT
                    {
                        // cmdType 1 switches all outputs on and any other value switches them off;
                        // the row names no single output.
                        bool State = clsGlobal.oTi(dtr["cmdType"]) == 1;

                        bRes = ObjGalaxy.ControlAllOutputs(State);

                        clsGlobal.logErr("ControlAllOutputs " + (State ? "ON" : "OFF") + " res=" + bRes, "");
                    }
                
                    else if (clsGlobal.oTi(dtr["mainObjNum"]) == 7) // GROUP
                    {
                        GalaxyManager.GroupActions GroupAction = GalaxyManager.GroupActions.UnSet;
                        string GroupActionStr;

                        switch (clsGlobal.oTi(dtr["cmdType"]))
                        {
                            case 1: // Set
                                GroupAction = GalaxyManager.GroupActions.Set;
                                GroupActionStr = "Set";
                                break;
                            case 2: // Partial Set
                                    GroupAction = GalaxyManager.GroupActions.PartSet;
                                    GroupActionStr = "PartSet";
                                break;
                            case 3: // System Reset
                                    GroupAction = GalaxyManager.GroupActions.SystemReset;
                                    GroupActionStr = "SystemReset";
                                break;
                            case 4:  // Abort Set
                                    GroupAction = GalaxyManager.GroupActions.AbortSet;
                                    GroupActionStr = "AbortSet";
                                break;
                            case 5:  // Force Set
                                    GroupAction = GalaxyManager.GroupActions.ForceSet;
                                    GroupActionStr = "ForceSet";
                                break;
                            // Any unlisted cmdType, 0 included, unsets the group.
                            default:
                                    GroupAction = GalaxyManager.GroupActions.UnSet;
                                    GroupActionStr = "Unset";
                                break;
                        }

                        // The group number is taken straight from secObjNum.
                        GroupID = clsGlobal.oTi(dtr["secObjNum"]);

                        bRes = ObjGalaxy.ControlGroup(GroupAction, GroupID);

                        clsGlobal.logErr("ControlGroup(" + GroupActionStr + ", " + GroupID.ToString() + ") res=" + bRes, "");

                        RefreshGroup = true;
                    }

                    // A failed row, including one with an unknown mainObjNum, stays dirty and is
                    // counted, so it is sent again on the next pass.
                    if (bRes)
                    {
                        ObjDB.ExecuteQuery("Update [ObjSync] Set dirty =0, lastRes=1, lastUpdateDate=" + ObjDB.getDateString(DateTime.Now) + " Where ID = " + dtr["ID"].ToString() + " and dirty = " + refDirty.ToString());
                    }
                    else
                    {
                        nbFailedRequests++;
                    }

                    // RefreshZones and RefreshGroup are not reset per row, so once set, every
                    // later row in this pass also sends its sync message.
                    if (RefreshZones)
                    {
                        ObjGalaxy.SendMsgAC("<doSyncInputStat>");
                    }

                    if (RefreshGroup)
                    {
                        ObjGalaxy.SendMsgAC("<doSyncGroupStat>");
                    }

                    // Half a second passes after each row before the next command.
                    Thread.Sleep(500);
                }
            }
            catch (Exception exc)
            {
                // An exception ends the pass, and returning 1 keeps the short interval; rows
                // handled before it keep their results.
                clsGlobal.logErr("ERROR timer1_Tick", exc.Message);
                nbFailedRequests = 1;
            }

            return nbFailedRequests;
        }
        #endregion

        #region Initialize
        /// <summary>
        /// Returns true only when a type-28 controller matches the panel address, its managing PC
        /// has AlarmPanel = 1 and every start-up step finishes. Every other path returns false, and
        /// Timer1Tick retries on later ticks.
        /// </summary>
        private bool InitializeGalaxyfromDB()
        {
            // DuringStartUp is raised for the whole call and lowered again on every return path.
            ObjDB.DuringStartUp = true;

            // Options are re-read on each call, so file edits take effect after a <restart>;
            // fields the file no longer lists keep their earlier values.
            ReadConfig(clsGlobal.appPath + "\\GalaxyServiceOptions.xml");

            // Each call creates a new manager and attaches the handlers again, because <restart>
            // calls this again. The old manager stops listening first, so the new one gets the ports.
            if (ObjGalaxy != null)
            {
                ObjGalaxy.StopListening();
            }
            ObjGalaxy = new GalaxyManager(GalaxyIP, GalaxyListeningPort, GalaxyRemoteUserCode, GalaxyTimeout);

            ObjGalaxy.SIAEventArrived += new GalaxyManager.SIAEventArrivedEventHandler(ObjGalaxy_SiaEvent);
            ObjGalaxy.AC_MessageArrived += new GalaxyManager.AC_MessageArrivedEventHandler(ObjGalaxy_AC_MessageArrived);

            // Controllers of type 28 whose network Phone begins with GalaxyIP are matched, with
            // quotes doubled, and only the first row is used.
            DataTable dtb = ObjDB.getDataTable("select Controller.ID, Controller.Name, Controller.SOC, Network.Id as NetID from Controller inner join Network on Controller.ID_NET = Network.ID \r\n                where (Controller.[type] = 28) and (Network.Phone like '" + GalaxyIP.Replace("'", "''") + "%')");

            if (dtb.Rows.Count > 0)
            {
                Galaxy_DB_ID = clsGlobal.oTi(dtb.Rows[0]["ID"]);

                Galaxy_DB_SocID = clsGlobal.oTi(dtb.Rows[0]["SOC"]);

                Galaxy_DB_Name = dtb.Rows[0]["Name"].ToString();

                ObjGalaxy.ExternalID = Galaxy_DB_ID;

                // The AlarmPanel value of the PC that manages this SOC decides PlugAP, and with it
                // whether commands and polling run.
                DataTable dtbPlugList = ObjDB.getDataTable("Select PC.AlarmPanel from PC inner join SOC on PC.ID = SOC.Managedby where SOC.ID  = " + Galaxy_DB_SocID);

                if (dtbPlugList.Rows.Count > 0)
                {
                    try
                    {
                        if (clsGlobal.oTi(dtbPlugList.Rows[0]["AlarmPanel"]) == 1)
                        {
                            PlugAP = true;

                            UpdateNetwork(dtb.Rows[0]["NetID"].ToString());

                            clsGlobal.logErr("StartUpGroup ...", "InitializeGalaxyfromDB");
                            StartUpGroup();

                            clsGlobal.logErr("StartUpZones ...", "InitializeGalaxyfromDB");
                            StartUpZones();

                            clsGlobal.logErr("ObjGalaxy.StartListening ...", "InitializeGalaxyfromDB");
                            // Listening starts only after the network row and the group and zone
                            // states have been written.
                            ObjGalaxy.StartListening();

                            ObjDB.DuringStartUp = false;

                            return true;
                        }
                        else
                        {
                            PlugAP = false;
                            clsGlobal.logErr("No Alarm Panel module found in the Plug ", "InitializeGalaxyfromDB");
                        }
                    }
                    catch (Exception exc)
                    {
                        // An exception from any start-up step, a failed panel read included, is
                        // logged and clears PlugAP, so the next tick retries from the start.
                        PlugAP = false;
                        clsGlobal.logErr("No Alarm Panel module found in the Plug ", exc.ToString());
                    }
                }
                else
                {
                    PlugAP = false;
                    clsGlobal.logErr("No Alarm Panel module found in the Plug ", "InitializeGalaxyfromDB");
                }
            }
            else
            {
                clsGlobal.logErr("No Galaxy controllers found in DB for IP " + GalaxyIP, "InitializeGalaxyfromDB");
            }

            ObjDB.DuringStartUp = false;

            return false;
        }
        #endregion

        #region UpdateNetwork
        /// <summary>
        /// Writes this PC's address and GalaxyListeningPort plus 1000 into Network row NetID; for
        /// example port 10002 is stored as 11002. If no row is updated, a Type 2 item retries on a
        /// later tick.
        /// </summary>
        private void UpdateNetwork(String NetID)
        {
            string MyIP = "";

            if (myIP.Length == 0)
            {
                MyIP = GetLocalIPAddress();
            }
            else
            {
                MyIP = myIP;
            }
            
            clsGlobal.logErr("Update Am5 DB with GalaxyService IP:" + MyIP, "");


            int resExe = ObjDB.ExecuteQuery("Update Network Set PcTheNetIsOn = '" + MyIP.Replace("'", "''") + "', PcPortTheNetIsOn = " + (GalaxyListeningPort + 1000) + " Where ID = " + NetID);

            if (resExe == 0)
            {
                AddQueue(2, clsGlobal.oTi(NetID));
            }
        }
        #endregion

        #region GetInputWP
        /// <summary>
        /// Returns the WP of the input's first Alarm row, or 0 when it has none.
        /// </summary>
        private long GetInputWP(string InputID)
        {
            DataTable dtbRead = ObjDB.getDataTable("Select WP from [Alarm] Where [Input]= " + InputID);
            if (dtbRead.Rows.Count > 0)
            {
                return clsGlobal.oTi(dtbRead.Rows[0]["WP"]);
            }

            return 0;
        }
        #endregion

        #region GetWPAlways
        /// <summary>
        /// Returns the ID of the SOC's first WP with NoChange = 1, or 0 when there is none;
        /// CheckForRequests treats a match with the input's WP as always on.
        /// </summary>
        private long GetWPAlways(string SocID)
        {
            DataTable dtbRead = ObjDB.getDataTable("Select ID from WP Where NoChange = 1 and Soc = " + SocID);
            if (dtbRead.Rows.Count > 0)
            {
                return clsGlobal.oTi(dtbRead.Rows[0]["ID"]);
            }

            return 0;
        }
        #endregion

        #region ReadConfig
        /// <summary>
        /// Sets fields from the root element's direct children by local name and ignores other
        /// names, then fills defaults for values left at 0 or empty.
        /// </summary>
        public void ReadConfig(string cfgFile)
        {
            try
            {
                XmlDocument oXmlDoc = new XmlDocument();
                // DTD processing is prohibited, so a file that contains a DTD fails to load and
                // ends in the catch.
                using (XmlTextReader oReader = new XmlTextReader(cfgFile) { DtdProcessing = DtdProcessing.Prohibit })
                {
                    oXmlDoc.Load(oReader);
                }

                XmlNodeList NodeList = oXmlDoc.DocumentElement.ChildNodes;
                foreach (XmlNode c in NodeList)
                {
                    switch (c.LocalName)
                    {
                        case "GalaxyIP":
                            GalaxyIP = c.InnerText;
                            break;
                        case "PCListenPort":
                            GalaxyListeningPort = clsGlobal.oTi(c.InnerText);
                            break;
                        case "UserCode":
                            GalaxyRemoteUserCode = c.InnerText;
                            break;
                        case "Timeout":
                            GalaxyTimeout = clsGlobal.oTi(c.InnerText); // milliseconds
                            break;
                        case "PollingTimeout":
                            GalaxyPollingTimeout = clsGlobal.oTi(c.InnerText); // milliseconds
                            break;
                        case "RetryInterval":
                            RetryInterval = clsGlobal.oTi(c.InnerText); // milliseconds
                            break;
                        case "EthernetFirmware2_11":
                            // Only the exact text "1" turns this on.
                            EthernetFirmware211 = (c.InnerText == "1");
                            break;
                        case "myIP":
                            myIP = c.InnerText;
                            break;
                    }
                }

                // Zero means unset here, so an explicit 0 in the file also gets the default.
                if (GalaxyListeningPort == 0)
                {
                    GalaxyListeningPort = 10002;
                }

                if (string.IsNullOrEmpty(GalaxyRemoteUserCode))
                {
                    GalaxyRemoteUserCode = "543210";
                }

                if (GalaxyTimeout == 0)
                {
                    GalaxyTimeout = 5000;
                }


                if (GalaxyPollingTimeout == 0)
                {
                    GalaxyPollingTimeout = 1000;
                }


                if (RetryInterval == 0)
                {
                    RetryInterval = 5000;
                }

                clsGlobal.logErr("After ReadConfig GalaxyIP: " + GalaxyIP, "");

            }
            catch (Exception exc)
            {
                // A missing or malformed file is only logged; the defaults are then skipped and
                // every field keeps its value from before the call.
                clsGlobal.logErr(exc.Message, "");
            }
        }
        #endregion

        #region GetLocalIPAddress
        /// <summary>
        /// Returns the first IPv4 address that the host name resolves to, or an empty string when
        /// there is none.
        /// </summary>
        private string GetLocalIPAddress()
        {
            string ipAddress = string.Empty;
            IPHostEntry host = Dns.GetHostEntry(Dns.GetHostName());
            foreach (IPAddress ip in host.AddressList)
            {
                if (ip.AddressFamily == AddressFamily.InterNetwork)
                {
                    ipAddress = ip.ToString();
                    break;
                }
            }
            return ipAddress;
        }
        #endregion

        #region StartUpGroup
        private void StartUpGroup()
        {
            string ArmStr = ObjGalaxy.GetAllGroupsArmState();
            string AlarmStr = ObjGalaxy.GetAllGroupsAlarmState();

            // The shorter string is padded with '0' so both cover the same groups; e.g. arm "1010"
            // with alarm "10" makes alarm "1000".
            if (ArmStr.Length > AlarmStr.Length)
            {
                for (int i = AlarmStr.Length; i < ArmStr.Length; i++)
                {
                    AlarmStr += "0";
                }
            }
            if (AlarmStr.Length > ArmStr.Length)
            {
                for (int i = ArmStr.Length; i < AlarmStr.Length; i++)
                {
                    ArmStr += "0";
                }
            }

            for (int i = 1; i <= ArmStr.Length; i++)
            {
                // Group numbers are 1-based character positions, so character i-1 belongs to group
                // i; a missing ExternalGroupStatus row is inserted and an existing one updated.
                DataTable dtbGroup = ObjDB.getDataTable("Select ID from [ExternalGroupStatus] Where [ControllerID]= " + Galaxy_DB_ID + " And [GroupID] = " + i);
                if (dtbGroup.Rows.Count == 0)
                {
                    ObjDB.InsertGroupStates(Galaxy_DB_ID, i, ArmStr.Substring(i - 1, 1), AlarmStr.Substring(i - 1, 1));
                }
                else
                {
                    ObjDB.UpdateGroupStates(ArmStr.Substring(i - 1, 1), AlarmStr.Substring(i - 1, 1), clsGlobal.oTi(dtbGroup.Rows[0]["ID"]));
                }
            }

            ObjGalaxy.SendMsgAC("<doSyncGroupStat>");
        }
        #endregion

        #region StartUpZones
        /// <summary>
        /// Copies each zone's omitted flag into the database, one character per zone index, then
        /// sends one sync message.
        /// </summary>
        private void StartUpZones()
        {

            string OmittedStr = ObjGalaxy.GetZonesOmittedState1_256();
            // The second block is read only when the first answer holds at least 256 characters,
            // and its characters continue the index from 257.
            if (OmittedStr.Length > 255)
            {
                OmittedStr += ObjGalaxy.GetZonesOmittedState257_512();
            }

            for (int i = 1; i <= OmittedStr.Length; i++)
            {
                ObjDB.UpdateZoneOmitted(OmittedStr.Substring(i - 1, 1), Galaxy_DB_ID, ZoneIndex2Number(i));
            }

            ObjGalaxy.SendMsgAC("<doSyncInputStat>");
        }
        #endregion

        #region ZoneIndex2Number
        /// <summary>
        /// Maps a 1-based zone index to ZoneMod*1000 + loopAddress*10 + detAddress, where ZoneMod
        /// advances every 128 indexes, loopAddress every 8 and detAddress runs from 1 to 8.
        /// Examples: 1 gives 1001, 9 gives 1011, 128 gives 1158 and 129 gives 2001.
        /// </summary>
        private int ZoneIndex2Number(int Index)
        {
            int ZoneMod = 1 + (Index - 1) / 128;

            int UniAddress = Index - (ZoneMod - 1) * 128;
            int loopAddress = (UniAddress - 1) / 8;
            int detAddress = UniAddress - 8 * loopAddress;

            return ZoneMod * 1000 + loopAddress * 10 + detAddress;
        }
        #endregion

        #region CheckCommunication
        /// <summary>
        /// Probes the panel and records each change of communication state once: the first failed
        /// probe writes event type 32 and sets ComErrorRaised, and the first good probe after that
        /// writes 31 and clears it.
        /// </summary>
        private void CheckCommunication()
        {
            if (!PlugAP)
            {
                return;
            }


            bool CommunicationLost = false;

            try
            {

                // A DateTime.MinValue answer from GetTimeDate counts as lost; without that
                // firmware flag, a failed one-time login within GalaxyPollingTimeout does.
                if (EthernetFirmware211)
                {
                    CommunicationLost = ObjGalaxy.GetTimeDate() == DateTime.MinValue;
                }
                else
                {
                    CommunicationLost = !ObjGalaxy.OneTimeLoginUser(GalaxyPollingTimeout);
                }

            }
            finally
            {
                if (CommunicationLost)
                {
                    if (!ComErrorRaised)
                    {
                        ObjDB.InsertAM5AlarmEvent(DateTime.Now, 32, Galaxy_DB_Name, Galaxy_DB_ID, 0, Galaxy_DB_SocID, 0, "", 0);
                        ObjGalaxy.SendMsgAC("<doSync>");
                        ComErrorRaised = true;
                    }

                }
                else
                {
                    if (ComErrorRaised) // restore communication
                    {
                        ObjDB.InsertAM5AlarmEvent(DateTime.Now, 31, Galaxy_DB_Name, Galaxy_DB_ID, 0, Galaxy_DB_SocID, 0, "", 0);
                        ObjGalaxy.SendMsgAC("<doSync>");
                        ComErrorRaised = false;
                    }
                }
            }
        }

        #endregion

    }

}
