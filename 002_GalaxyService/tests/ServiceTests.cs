/*
 * Drives the running service end to end through three ways in: the database it shares with the
 * tests, the panel process, and the message port. A request is an ObjSync row written dirty. The
 * test then sends <doSync>, waits until the service has cleared the row, and checks lastRes and
 * the panel's state through a GalaxyManager. Reports typed into the panel are expected as LOG_TEMP
 * rows and as messages on the port. One fixture serves every test, so tests that look for new
 * LOG_TEMP rows or log lines first note the highest ID or the log length.
 */
using System;
using System.Data;
using System.Linq;
using System.ServiceProcess;
using System.Threading;
using Galaxy;
using Xunit;
using static GalaxyService.Tests.ServiceFixture;

namespace GalaxyService.Tests
{
    [Collection("Service")]
    public class ServiceTests
    {
        private readonly ServiceFixture f;

        public ServiceTests(ServiceFixture fixture)
        {
            f = fixture;
        }

        /// <summary>
        /// Writes one "?" per value and returns the largest ID, taken as the row just written.
        /// SQLite gives it back as a long. For example, Insert("WP", "Soc, NoChange", 1, 1) runs
        /// insert into WP (Soc, NoChange) values (?, ?).
        /// </summary>
        private static long Insert(string table, string columns, params object[] values)
        {
            Execute("insert into " + table + " (" + columns + ") values (" + string.Join(", ", values.Select(v => "?")) + ")", values);
            return (long)Scalar("select max(ID) from " + table);
        }

        /// <summary>
        /// Writes a dirty row for controller 1. The tests below expect the following: mainObjNum 1
        /// with secObjNum 1002 omits zone 1002, 7 with 4 sets group 4, and 2 switches all outputs.
        /// With a secObjID, the row names an Input row instead.
        /// </summary>
        private static long Request(int mainObjNum, int objType, int cmdType, int secObjNum, long secObjID = 0)
        {
            return Insert("ObjSync", "ctlID, Dirty, mainObjNum, ObjType, cmdType, secObjNum, secObjID", 1, 1, mainObjNum, objType, cmdType, secObjNum, secObjID);
        }

        /// <summary>
        /// Dirty 0 means the service has handled the row. lastRes is 1 where the panel accepted it
        /// and 0 where it didn't.
        /// </summary>
        private static DataRow Sync(long id)
        {
            return Rows("select Dirty, lastRes from ObjSync where ID = ?", id).Rows[0];
        }

        [Fact]
        public void StartPublishesItsAddressAndCopiesThePanelStates()
        {
            // Without its controller the first start wrote nothing.
            Assert.Equal(DBNull.Value, f.PortBeforeController);
            Assert.Contains("No Galaxy controllers found in DB for IP 127.0.0.1", Log());

            // The address, and the default PCListenPort + 1000.
            DataRow network = Rows("select PcTheNetIsOn, PcPortTheNetIsOn from Network").Rows[0];
            Assert.Equal("127.0.0.1", network[0]);
            Assert.Equal(11002L, network[1]);

            Assert.Equal(8, f.GroupsAtStart.Rows.Count);
            // Only group 3 was set in Initialise, so only the third value is 1.
            Assert.Equal("0,0,1,0,0,0,0,0", string.Join(",", f.GroupsAtStart.Rows.Cast<DataRow>().Select(r => r["ArmStatus"])));
            Assert.All(f.GroupsAtStart.Rows.Cast<DataRow>(), r => Assert.Equal(0L, r["AlarmStatus"]));

            // Omit flags by zone number: index 9 is zone 1011, index 129 is zone 2001.
            Assert.Equal("1001:9,1011:8,2001:8", string.Join(",", f.InputsAtStart.Rows.Cast<DataRow>().Select(r => r["Num"] + ":" + r["Actual_mode"])));
        }

        [Fact]
        public void ReportsLandInTheDatabase()
        {
            using (MessageClient client = new MessageClient())
            {
                // ifnull makes an empty table give 0, so any row counts as new.
                long last = Convert.ToInt64(Scalar("select ifnull(max(ID), 0) from LOG_TEMP"));
                // Waits up to 10 s for the first new row of that type. On a timeout it returns
                // null, and the indexing that follows throws.
                Func<int, DataRow> row = type =>
                {
                    DataRow r = null;
                    WaitFor(() => (r = Rows("select * from LOG_TEMP where ID > ? and Trn_Type = ?", last, type).Rows.Cast<DataRow>().FirstOrDefault()) != null);
                    return r;
                };

                // Zone 1001, group 1, user 5. The panel opens the zone and puts group 1 in alarm.
                // The row is expected on input 1, with the user appended to the text.
                f.Panel.Report("BA 1001 1 5 Burglary front door");
                DataRow alarm = row(10);
                Assert.Equal("Front door", alarm["From_Name"]);
                Assert.Equal(1L, alarm["Input"]);
                Assert.Equal("0", alarm["Desc1"]);
                Assert.Equal("Burglary front door (User:5)", alarm["Desc3"]);
                // The group's alarm state is copied from the panel.
                Assert.True(WaitFor(() => Scalar("select AlarmStatus from ExternalGroupStatus where GroupID = 1").Equals(1L)));
                Assert.True(client.Got("<doSync>"));

                // A code in neither list leaves a plain input without a row.
                f.Panel.Report("QQ 1001 1 0 Unknown code");
                f.Panel.Report("BR 1001 1 5 Front door restored");
                Assert.Equal("2", row(11)["Desc1"]);
                Assert.Null(Scalar("select ID from LOG_TEMP where Desc3 like 'Unknown code%'"));

                // The panel changes no state for zone 0, so group 2's ArmStatus of 1 can only come
                // from this report.
                f.Panel.Report("CL 0 2 7 Closing");
                DataRow group = row(73);
                Assert.Equal("Galaxy #2", group["From_Name"]);
                Assert.Equal("28", group["Desc1"]); // Set + 27
                Assert.True(WaitFor(() => Scalar("select ArmStatus from ExternalGroupStatus where GroupID = 2").Equals(1L)));
                Assert.True(client.Got("<doSyncGroupStat>"));
            }
        }

        [Fact]
        public void RequestsReachThePanelAndAreCleared()
        {
            long zone = Request(1, 1, 1, 1002);
            long group = Request(7, 0, 1, 4);
            long outputs = Request(2, 0, 1, 0);
            long refused = Request(7, 0, 1, 20); // this panel has 8 groups
            using (MessageClient client = new MessageClient())
            {
                client.Send("<doSync>");
                Assert.True(WaitFor(() => Sync(outputs)["Dirty"].Equals(0L)));
                Assert.True(client.Got("<doSyncInputStat>"));
                Assert.True(client.Got("<doSyncGroupStat>"));
            }
            foreach (long id in new[] { zone, group, outputs })
            {
                Assert.Equal(1L, Sync(id)["lastRes"]);
            }
            GalaxyManager panel = f.Panel.Manager();
            Assert.Equal(GalaxyManager.ZoneStates.Omitted, panel.GetZoneState(1002));
            Assert.Equal(GalaxyManager.GroupArmStates.Set_, panel.GetGroupArmState(4));
            // One '1' for each of the panel's 32 outputs.
            Assert.Equal(new string('1', 32), panel.GetAllOutputsState());

            // A refused row stays dirty and is tried again.
            Func<int> refusals = () => Log().Split('\n').Count(l => l.Contains("ControlGroup(Set, 20) res=False"));
            int tries = refusals();
            // The client is already closed, so a new refusal shows the row is retried without any
            // further <doSync>.
            Assert.True(WaitFor(() => refusals() > tries));
            Assert.Equal(1L, Sync(refused)["Dirty"]);
            // Left in place, this row would keep being tried and would add passes that the
            // fast-pass test doesn't expect.
            Execute("delete from ObjSync where ID = ?", refused);
        }

        [Fact]
        public void InputRowsFollowTheirModeAndTheWeekPlan()
        {
            GalaxyManager panel = f.Panel.Manager();
            // Omitted first, so the test can see the service put these zones back.
            panel.ControlZone(GalaxyManager.ZoneActions.Omit, 1004);
            panel.ControlZone(GalaxyManager.ZoneActions.Omit, 1005);
            // Two week plans on Soc 1, one with NoChange set and one without.
            long noChange = Insert("WP", "Soc, NoChange", 1, 1);
            long other = Insert("WP", "Soc, NoChange", 1, 0);
            long blocked = Insert("Input", "Name, Num, Controller, Soc, Actual_mode", "Blocked", 1003, 1, 1, 8);
            long armed = Insert("Input", "Name, Num, Controller, Soc, Actual_mode", "Armed", 1004, 1, 1, 9);
            long always = Insert("Input", "Name, Num, Controller, Soc, Actual_mode", "Always", 1005, 1, 1, 0);
            long planned = Insert("Input", "Name, Num, Controller, Soc, Actual_mode", "Planned", 1006, 1, 1, 0);
            Insert("Alarm", "Input, WP", always, noChange);
            Insert("Alarm", "Input, WP", planned, other);

            // One request per input row, named by secObjID. Zone 1160 has loop 16, which is beyond
            // 15, so the panel refuses it and its lastRes is expected to be 0.
            long[] rows = new[] { blocked, armed, always, planned }.Select(input => Request(1, 0, 0, 0, input)).ToArray();
            long invalid = Request(1, 1, 1, 1160);
            using (MessageClient client = new MessageClient())
            {
                client.Send("<doSync>");
                Assert.True(WaitFor(() => Sync(invalid)["Dirty"].Equals(0L) && rows.All(id => Sync(id)["Dirty"].Equals(0L))));
            }
            Assert.All(rows, id => Assert.Equal(1L, Sync(id)["lastRes"]));
            Assert.Equal(0L, Sync(invalid)["lastRes"]);

            // Expected: mode 8 omits; mode 9 un-omits; mode 0 un-omits when its plan has NoChange;
            // mode 0 stays omitted under the other plan.
            Assert.Equal(GalaxyManager.ZoneStates.Omitted, panel.GetZoneState(1003));
            Assert.Equal(GalaxyManager.ZoneStates.UnOmitted, panel.GetZoneState(1004));
            Assert.Equal(GalaxyManager.ZoneStates.UnOmitted, panel.GetZoneState(1005));
            Assert.Equal(GalaxyManager.ZoneStates.Omitted, panel.GetZoneState(1006));
        }

        [Fact]
        public void DoSyncKeepsFastPassesOnlyWhileRowsAreFound()
        {
            const string pass = "ShouldCheckForRequests true";
            using (MessageClient client = new MessageClient())
            {
                long mark = Log().Length;
                client.Send("<doSync>");
                // After 7.5 s an empty pass is expected to be the only one. One dirty row gives a
                // pass that finds it and then one empty pass. Either way, fast passes stop once a
                // pass finds nothing.
                Thread.Sleep(7500);
                Assert.Equal(new[] { "dtb.Rows.Count=0" }, Passes(mark));

                // This row has the panel switch its outputs (COR*0). It is the one row the second
                // <doSync> should find.
                Request(2, 0, 0, 0);
                mark = Log().Length;
                client.Send("<doSync>");
                Thread.Sleep(7500);
                Assert.Equal(new[] { "dtb.Rows.Count=1", "dtb.Rows.Count=0" }, Passes(mark));
            }

            string[] Passes(long from)
            {
                // Keeps the "dtb.Rows.Count=N" word from each pass line written since the mark.
                return Log(from).Split('\n').Where(l => l.Contains(pass)).Select(l => l.Substring(l.IndexOf("dtb.")).Split(' ')[0]).ToArray();
            }
        }

        [Fact]
        public void RestartInitialisesAgain()
        {
            // Clearing the address lets the wait below prove that the restart published it again.
            Execute("update Network set PcTheNetIsOn = null");
            using (MessageClient client = new MessageClient())
            {
                client.Send("<restart>");
                Assert.True(WaitFor(() => "127.0.0.1".Equals(Scalar("select PcTheNetIsOn from Network"))));
            }
            // The new manager has the message port: what the service sends reaches a new client.
            long group = Request(7, 0, 1, 5);
            using (MessageClient client = new MessageClient())
            {
                client.Send("<doSync>");
                Assert.True(client.Got("<doSyncGroupStat>"));
                Assert.Equal(1L, Sync(group)["lastRes"]);
            }
        }

        [Fact]
        public void LosingThePanelGivesOneEventAndItsReturnAnother()
        {
            long last = Convert.ToInt64(Scalar("select ifnull(max(ID), 0) from LOG_TEMP"));
            // Counts rows of one type written after the noted ID. The test expects type 32 when
            // the panel is lost and type 31 when it returns.
            Func<int, long> count = type => (long)Scalar("select count(*) from LOG_TEMP where ID > ? and Trn_Type = ?", last, type);
            using (MessageClient client = new MessageClient())
            {
                // Each <doSync> brings a tick forward; every second tick checks the panel.
                Action tick = () => { client.Send("<doSync>"); Thread.Sleep(700); };

                f.Panel.Stop();
                // Each poll sends <doSync> and sleeps 700 ms, for up to 30 s.
                Assert.True(WaitFor(() => { tick(); return count(32) == 1; }, 30000));
                // Four more ticks mean two more checks. The count must still be 1, so the loss is
                // reported once and not at every check.
                tick(); tick(); tick(); tick();
                Assert.Equal(1L, count(32));

                // Starting the panel again also leaves a running process for later tests and for
                // the fixture's Dispose.
                f.Panel.Start();
                Assert.True(WaitFor(() => { tick(); return count(31) == 1; }, 30000));
                tick(); tick(); tick(); tick();
                Assert.Equal(1L, count(31));
                Assert.Equal(1L, count(32));
            }
        }

        [Fact]
        public void StopLogsAndTheInstallerNamesTheService()
        {
            long mark = Log().Length;
            // Calls the protected OnStop directly. The new Stop hides the inherited one.
            new StoppableMain().Stop();
            Assert.Contains("OnStop Service", Log(mark));

            // Single fails unless the installer holds exactly one ServiceInstaller.
            ServiceInstaller installer = new ProjectInstaller().Installers.OfType<ServiceInstaller>().Single();
            Assert.Equal("GalaxyService", installer.ServiceName);
            Assert.Equal("GalaxyService", installer.DisplayName);
        }

        private class StoppableMain : clsMain
        {
            public new void Stop()
            {
                OnStop();
            }
        }
    }
}
