/*
 * Loads one controller input's record from the Input table by controller ID and input number
 * through DatabaseAccess.getDataTable, and falls back to placeholder values when no record is
 * found.
 */
using System.Data;

namespace GalaxyService
{
    class clsInputDB
    {
        public int ID;
        public string Name;
        public int Number;
        public int CtrID;
        public int SocID;
        public int CameraID;
        public int ObjType;

        public void init(int aCtrID, int aNumber, DatabaseAccess ObjDB)
        {
            DataTable dt;

            string InputQry = "Select ID, Name, Soc, CameraID from [Input] Where Controller = " + aCtrID.ToString() + " and Num = " + aNumber.ToString();
            dt = ObjDB.getDataTable(InputQry);

            // If several rows match, the values of the last row are kept.
            foreach (DataRow dr in dt.Rows)
            {
                ID = clsGlobal.oTi(dr["ID"]);
                Name = dr["Name"].ToString();
                Number = aNumber;
                CtrID = aCtrID;
                SocID = clsGlobal.oTi(dr["Soc"]);
                CameraID = clsGlobal.oTi(dr["CameraID"]);
            }

            // ID stays 0 when no row matched or the query failed, since getDataTable then returns
            // an empty table; the input is then named Unknown Input followed by its number and
            // gets SOC 1.
            if (ID == 0)
            {
                Name = "Unknown Input " + aNumber.ToString();
                Number = aNumber;
                CtrID = aCtrID;
                SocID = 1;
                CameraID = 0;
            }
        }
    }
}
