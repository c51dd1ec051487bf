// Stand-in for the Windows COM libraries ADODB and JRO, which have no COM to load them here.
// Only the members DatabaseAccess.cs calls; they do nothing against a database. DatabaseAccess
// uses them in RefreshMDBCache for an Access database alone, and the service runs with DBType=2.
namespace ADODB
{
    public enum ObjectStateEnum
    {
        adStateClosed = 0,
        adStateOpen = 1
    }

    public interface Connection
    {
        int State { get; }
        void Open(string ConnectionString, string UserID, string Password, int Options);
        int BeginTrans();
        void CommitTrans();
        void Close();
    }

    public class ConnectionClass : Connection
    {
        public int State { get; private set; }

        public void Open(string ConnectionString, string UserID, string Password, int Options)
        {
            State = (int)ObjectStateEnum.adStateOpen;
        }

        public int BeginTrans()
        {
            return 1;
        }

        public void CommitTrans()
        {
        }

        public void Close()
        {
            State = (int)ObjectStateEnum.adStateClosed;
        }
    }
}

namespace JRO
{
    public interface JetEngine
    {
        void RefreshCache(ADODB.Connection Connection);
    }

    public class JetEngineClass : JetEngine
    {
        public void RefreshCache(ADODB.Connection Connection)
        {
        }
    }
}
