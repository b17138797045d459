/*
 * Gathers static helpers used across the reservation code: colour conversion, SQL quote escaping,
 * turning a collection of objects into a DataTable, phone formatting, FTP upload and enum-to-text
 * mappings. Paths and addresses come from the local machine registry under Constants.HKLM_Node.
 * GetDatabasePath and the paths built from it therefore depend on Constants' install settings
 * being in place first. Each text mapping pairs with an inverse, though some members collapse
 * together, as noted at each method.
 */
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Text;
using System.Net;
using System.Drawing;
using Microsoft.Win32;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace WebRes.Util.Globals
{
    public class Tools
    {
        public Tools()
        {
        }

        /// <summary>
        /// A VB6 colour keeps red in the low byte, green in the second byte and blue in the third.
        /// 0xFF8040 gives red 64, green 128 and blue 255, and any fourth byte is ignored.
        /// </summary>
        public static Color VB6ColortoColor(int color)
        {
            int red = (color & 0xFF);
            int green = (color & 0xFF00) / 0x100;
            int blue = (color & 0xFF0000) / 0x10000;

            return Color.FromArgb(red, green, blue);
        }

        /// <summary>
        /// Doubles each single quote so the text can sit inside a quoted SQL literal: O'Neil
        /// becomes O''Neil. A null value throws when the loop starts.
        /// </summary>
        public static string EscapeText(string value)
        {
            StringBuilder sb = new StringBuilder();

            foreach (char c in value)
            {
                if (c.ToString() == "'")
                {
                    sb.Append("''");
                }
                else
                {
                    sb.Append(c);
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Builds columns from the readable properties of the object returned by a late-bound
        /// Item(0) call. The collection therefore needs a first element, and every element must
        /// share its property names. DBParams is left out in both loops.
        /// </summary>
        public static DataTable ObjectToDataTable(object CWObject)
        {
            DataTable dt = new DataTable();

            foreach (System.Reflection.PropertyInfo pInfo in NewLateBinding.LateGet(CWObject, null, "Item", new object[] { 0 }, null, null, null).GetType().GetProperties())
            {
                if (pInfo.CanRead)
                {
                    if ("DBParams" != pInfo.Name)
                    {
                        dt.Columns.Add(pInfo.Name, pInfo.PropertyType);
                    }
                }
            }

            // Each enumerated element fills one row by property name; a readable property with no
            // matching column makes the DataRow indexer throw.
            foreach (object dr in (IEnumerable)CWObject)
            {
                DataRow row = dt.NewRow();

                foreach (System.Reflection.PropertyInfo pInfo in dr.GetType().GetProperties())
                {
                    if (pInfo.CanRead)
                    {
                        if ("DBParams" != pInfo.Name)
                        {
                            row[pInfo.Name] = pInfo.GetValue(dr, null);
                        }
                    }
                }

                dt.Rows.Add(row);
            }

            return dt;
        }

        /// <summary>
        /// Takes the folder of the main database path read from the registry and returns the POS
        /// database file name in that same folder.
        /// </summary>
        public static string GetPOSPath()
        {
            FileInfo fileinfo = new FileInfo(GetDatabasePath());
            return Path.Combine(fileinfo.DirectoryName, "CWPOS.mdb");
        }

        /// <summary>
        /// Builds the URL from the FTPHost registry value, falling back to the default given here
        /// when that value is missing. It then adds "/CID", the customer number, "/WebRes/" and the
        /// bare file name, so customer 42 and C:\out\res.txt end in /CID42/WebRes/res.txt.
        /// </summary>
        public static bool FTPUpload(string fileName, int customerID)
        {
            FileInfo fileinfo = new FileInfo(fileName);

            string ftpUrl = "ftp://" + GetHKLMRegistryValue(Constants.HKLM_Node, "FTPHost", "files.example") + "/CID" + customerID.ToString() + "/WebRes/" + fileinfo.Name;

            FtpWebRequest requestFTP = (FtpWebRequest)WebRequest.Create(ftpUrl);
            requestFTP.Credentials = new NetworkCredential("<FTP_USER>", "<FTP_PASSWORD>");
            requestFTP.Method = WebRequestMethods.Ftp.UploadFile;
            requestFTP.KeepAlive = false;

            // The whole file is read into memory and written in one call. Failures surface as
            // exceptions, so the method only ever returns true.
            byte[] fileContents = File.ReadAllBytes(fileName);

            Stream requestStream = requestFTP.GetRequestStream();
            requestStream.Write(fileContents, 0, fileContents.Length);

            requestStream.Close();
            requestStream.Dispose();

            return true;
        }

        /// <summary>
        /// Keeps each character that IsNumeric accepts, cuts the result to ten digits and formats
        /// it. "555-123-4567 x89" keeps 5551234567 and becomes "(555) 123-4567", while "12345" pads
        /// to "(000) 001-2345". Null or digit-free input returns empty.
        /// </summary>
        public static string ParsePhone(string phone)
        {
            string clean = "";
            if (phone != null) // Remove any empty '-' or spaces before converting
            {
                foreach (char c in phone) // This will strip out any non-numeric values
                {
                    string num = c.ToString();
                    if (Information.IsNumeric(num) == true)
                    {
                        clean = clean + num;
                    }
                }

                if (Strings.Len(clean) > 10) clean = Strings.Left(clean, 10);
                // Converting to a long drops leading zeros, but the ten zero placeholders pad them
                // back, so 0123456789 gives "(012) 345-6789".
                if (Strings.Len(clean) > 0) clean = Strings.Format(Conversions.ToLong(clean), "(000) 000-0000");
            }

            return clean;
        }

        public static string GetZipDatabasePath()
        {
            FileInfo fileinfo = new FileInfo(GetDatabasePath());

            return Path.Combine(fileinfo.DirectoryName, "zipcode.mdb");
        }

        public static string GetDatabasePath()
        {
            return GetHKLMRegistryValue(Constants.HKLM_Node, "dbPath");
        }

        public static string GetStoredIP()
        {
            return GetHKLMRegistryValue(Constants.HKLM_Node, "WebIP");
        }

        public static string GetHKLMRegistryValue(string keyValue, string subKey)
        {
            return GetHKLMRegistryValue(keyValue, subKey, "");
        }

        /// <summary>
        /// Opens the key read-only and, if it is missing, tries to create it, silently ignoring any
        /// failure such as lacking write rights. A missing value yields defaultValue, but a key
        /// that can neither be opened nor created yields empty, not defaultValue.
        /// </summary>
        public static string GetHKLMRegistryValue(string keyValue, string subKey, string defaultValue)
        {
            string returnVal = "";
            RegistryKey oReg;
            oReg = Registry.LocalMachine.OpenSubKey(keyValue, false);
            if (oReg == null)
            {
                try
                {
                    oReg = Registry.LocalMachine.CreateSubKey(keyValue);
                }
                catch (Exception)
                {
                }
            }

            if (oReg != null)
            {
                returnVal = Conversions.ToString(oReg.GetValue(subKey, defaultValue));
                oReg.Close();
            }

            return returnVal;
        }

        /// <summary>
        /// Opens the key for writing without creating it, so the key must already exist; otherwise
        /// SetValue is called on null and throws.
        /// </summary>
        public static void SetHKLMRegistryValue(string keyValue, string subKey, string value)
        {
            RegistryKey oReg;
            oReg = Registry.LocalMachine.OpenSubKey(keyValue, true);
            oReg.SetValue(subKey, value);
            oReg.Close();
        }

        /// <summary>
        /// Returns the display text that StringToResType reads back; a value outside the enum gives
        /// empty.
        /// </summary>
        public static string ResTypeToString(ENUMS.ResType resType)
        {
            switch (resType)
            {
                case ENUMS.ResType.StandardSuccess:
                    return "Standard - Success";
                case ENUMS.ResType.StandardFail:
                    return "Standard - Fail";
                case ENUMS.ResType.TestSuccess:
                    return "Test - Success";
                case ENUMS.ResType.TestFail:
                    return "Test - Fail";
                case ENUMS.ResType.Standard:
                    return "Standard";
                case ENUMS.ResType.Test:
                    return "Test";
                case ENUMS.ResType.NewOnline:
                    return "New Online";
                case ENUMS.ResType.ExchangeRes:
                    return "Exchange Res";
                case ENUMS.ResType.ExchangeWO:
                    return "Exchange WO";
                default:
                    return "";
            }
        }

        /// <summary>
        /// NoAccess and any undefined value fall to the default and read as "User", so NoAccess
        /// does not survive a round trip through StringToAccessLevel.
        /// </summary>
        public static string AccessLevelToString(ENUMS.UserAccess accessLevel)
        {
            switch (accessLevel)
            {
                case ENUMS.UserAccess.Administrator: // 0
                    return "Administrator";
                case ENUMS.UserAccess.ManagerL2: // 1
                    return "Manager L2";
                case ENUMS.UserAccess.ManagerL1: // 2
                    return "Manager L1";
                default: // 3
                    return "User";
            }
        }

        /// <summary>
        /// Matches exact, case-sensitive text; anything else, including "NoAccess" or empty,
        /// becomes User.
        /// </summary>
        public static ENUMS.UserAccess StringToAccessLevel(string accessLevel)
        {
            switch (accessLevel)
            {
                case "Administrator":
                    return ENUMS.UserAccess.Administrator; // 0
                case "Manager L2":
                    return ENUMS.UserAccess.ManagerL2; // 1
                case "Manager L1":
                    return ENUMS.UserAccess.ManagerL1; // 2
                default: // 3
                    return ENUMS.UserAccess.User;
            }
        }

        public static ENUMS.ResType StringToResType(string resType)
        {
            // Lowercasing makes the match case-insensitive, so "TEST - FAIL" gives TestFail.
            // Unknown text gives Standard, and a null argument throws.
            switch (resType.ToLower())
            {
                case "test":
                    return ENUMS.ResType.Test;
                case "test - success":
                    return ENUMS.ResType.TestSuccess;
                case "test - fail":
                    return ENUMS.ResType.TestFail;
                case "standard":
                    return ENUMS.ResType.Standard;
                case "standard - success":
                    return ENUMS.ResType.StandardSuccess;
                case "standard - fail":
                    return ENUMS.ResType.StandardFail;
                case "new online":
                    return ENUMS.ResType.NewOnline;
                case "exchange res":
                    return ENUMS.ResType.ExchangeRes;
                case "exchange wo":
                    return ENUMS.ResType.ExchangeWO;
                default:
                    return ENUMS.ResType.Standard;
            }
        }

        /// <summary>
        /// The returned names equal the member names; an undefined value skips the switch and
        /// returns empty.
        /// </summary>
        public static string CWCategoryToName(ENUMS.CWCategory chargeDiscountType)
        {
            switch (chargeDiscountType)
            {
                case ENUMS.CWCategory.ChargeItem:
                    return "ChargeItem";
                case ENUMS.CWCategory.Discount:
                    return "Discount";
                case ENUMS.CWCategory.ReservationFee:
                    return "ReservationFee";
            }

            return "";
        }

        /// <summary>
        /// Expects a full .NET type name such as typeof(int).FullName. Int16 and Int32 both give
        /// "dbInteger", Decimal gives "dbSingle", and unlisted types give empty.
        /// </summary>
        public static string SystemTypeToDBType(string systemType)
        {
            switch (systemType)
            {
                case "System.Int16":
                case "System.Int32":
                    return "dbInteger";
                case "System.Decimal":
                    return "dbSingle";
                case "System.String":
                    return "dbText";
                case "System.DateTime":
                    return "dbDate";
                default:
                    return "";
            }
        }

        /// <summary>
        /// Complimentary, RateCode and undefined values all give "RatePeriod", which
        /// ChargeRateToEnum turns into RateCode, so Complimentary comes back as RateCode.
        /// </summary>
        public static string ChargeRateToString(ENUMS.ChargeRate chargeRate)
        {
            switch (chargeRate)
            {
                case ENUMS.ChargeRate.Daily:
                    return "Daily";
                case ENUMS.ChargeRate.Weekly:
                    return "Weekly";
                case ENUMS.ChargeRate.Monthly:
                    return "Monthly";
                case ENUMS.ChargeRate.Seasonal:
                    return "Seasonal";
                case ENUMS.ChargeRate.Annual:
                    return "Annual";
                default:
                    return "RatePeriod";
            }
        }

        /// <summary>
        /// The match is case-sensitive: "daily" is not matched and, like any other unlisted text,
        /// gives RateCode.
        /// </summary>
        public static ENUMS.ChargeRate ChargeRateToEnum(string chargeRate)
        {
            switch (chargeRate)
            {
                case "Daily":
                    return ENUMS.ChargeRate.Daily;
                case "Weekly":
                    return ENUMS.ChargeRate.Weekly;
                case "Monthly":
                    return ENUMS.ChargeRate.Monthly;
                case "Seasonal":
                    return ENUMS.ChargeRate.Seasonal;
                case "Annual":
                    return ENUMS.ChargeRate.Annual;
                default:
                    return ENUMS.ChargeRate.RateCode;
            }
        }
    }
}
