/*
 * Holds fixed connection settings and a table name as constants, plus two static settings, the
 * CID-install flag and CustomerID. Together these two settings choose the registry node that
 * HKLM_Node returns. Tools reads its registry values under that node, so both settings should be
 * set before any such read.
 */
namespace WebRes.Util.Globals
{
    public class Constants
    {
        // Connection Strings
        public const string DB_USER = "admin";
        public const string DB_USER_PWD = "";
        public const string DB_PASSWORD = "<DB_PASSWORD>";

        public const string POS_DB_PASSWORD = "<POS_DB_PASSWORD>";

        public const string CAMPCHARGESTBL = "CampChargesTbl";

        private static bool _isCIDInstall;
        public static bool isCIDInstall
        {
            get
            {
                return _isCIDInstall;
            }
            set
            {
                _isCIDInstall = value;
            }
        }

        private static string _CustomerID;
        public static string CustomerID
        {
            get
            {
                return _CustomerID;
            }
            set
            {
                _CustomerID = value;
            }
        }

        /// <summary>
        /// With isCIDInstall true and CustomerID "42", the node is the base path plus "\CID42"; a
        /// null CustomerID appends just "\CID".
        /// </summary>
        public static string HKLM_Node
        {
            get
            {
                if (isCIDInstall)
                {
                    return "SOFTWARE\\TallaVan\\CID" + CustomerID;
                }
                else
                {
                    return "SOFTWARE\\TallaVan";
                }
            }
        }
    }
}
