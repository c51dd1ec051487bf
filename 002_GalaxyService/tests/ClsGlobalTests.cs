/*
 * Checks clsGlobal's connection-string helpers and its reloadParams against the shipped settings.
 * reloadParams must return true and fill the target name, both connection strings and the database
 * type. It must return false and log an error once the .nam file is gone.
 */
using System.IO;
using Xunit;

namespace GalaxyService.Tests
{
    /// <summary>
    /// Sharing the Service collection means these tests run with the started service and never
    /// alongside the other service tests.
    /// </summary>
    [Collection("Service")]
    public class ClsGlobalTests
    {
        [Fact]
        public void TokensOfAConnectionString()
        {
            const string cs = "Provider=SQLOLEDB;Data Source=SRV; Initial Catalog = AC ;";
            Assert.Equal("SRV", clsGlobal.getToken(cs, "DATA SOURCE"));
            Assert.Equal("AC", clsGlobal.getToken(cs, "INITIAL CATALOG"));
            // "NE" is what getToken gives for an absent key. The next line shows it also gives
            // "NE" when no ';' closes the value, so a token is found only when ';' ends it.
            Assert.Equal("NE", clsGlobal.getToken(cs, "PASSWORD"));
            Assert.Equal("NE", clsGlobal.getToken("Data Source=SRV", "DATA SOURCE")); // no ending ';'

            // The whole "Provider=SQLOLEDB;" entry goes. The rest is kept as written, spaces
            // included.
            Assert.Equal("Data Source=SRV; Initial Catalog = AC ;", clsGlobal.removeToken(cs, "PROVIDER"));
            // The last entry needs no ';' of its own, so its password is gone before the log.
            Assert.Equal("Data Source=SRV;", clsGlobal.removeToken("Data Source=SRV;Password=pw", "PASSWORD"));
        }

        [Fact]
        public void ReloadParamsReadsTheIniNamedByTheNamFile()
        {
            Assert.True(clsGlobal.reloadParams());
            Assert.Equal("AccessControl", clsGlobal.targetAppName);
            Assert.Equal("Provider=SQLOLEDB;Data Source=GalaxyService.db;", clsGlobal.OleDB_ConnectionString);
            // Provider goes, pooling=false comes, for SqlConnection.
            Assert.Equal("Data Source=GalaxyService.db;pooling=false;", clsGlobal.connectString);
            Assert.Equal((int)clsGlobal.DBType.SqlServer, clsGlobal.dbTypeID);

            // As at a first start without a .nam file.
            string nam = Path.Combine(ServiceFixture.Folder, "AccessControl.nam");
            File.Move(nam, nam + ".away");
            try
            {
                clsGlobal.targetAppName = "";
                clsGlobal.connectString = "";
                Assert.False(clsGlobal.reloadParams());
                Assert.Contains("ERROR reloadParams file .nam not found in Dir", ServiceFixture.Log());
            }
            finally
            {
                // Restoring the file and reloading puts back the values blanked above, which later
                // tests still read.
                File.Move(nam + ".away", nam);
                clsGlobal.reloadParams();
            }
        }
    }
}
