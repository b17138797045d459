using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace WebRes.Util.Legacy
{
    public class Tools
    {
        public Tools()
        {
        }

        public static string UnEncrypt(string StrVal)
        {
            int I;
            string[] DelimKey = null;
            long Count = 0;
            string[] ary;
            string sOut = "";
            long Num;
            // load key value
            LoadDelimKey(ref DelimKey);
            for (I = DelimKey.GetLowerBound(0); I <= DelimKey.GetUpperBound(0); I++)
            {
                if (Strings.InStr(StrVal, DelimKey[I], CompareMethod.Binary) == 0)
                {
                    Count = I;
                    break;
                }
            }
            for (I = 0; I <= Count - 1; I++)
            {
                ary = Strings.Split(StrVal, DelimKey[I], -1, CompareMethod.Binary);
                Num = Conversions.ToLong("&h" + ary[0]);
                if (I > 0) Num = (long)Math.Round(Num / Math.Pow(I + 1, 5));
                sOut = sOut + Strings.Chr((int)Num);
                StrVal = ary[1];
            }
            return sOut;
        }

        /// <summary>
        /// Replaces whatever array the caller passed with a new 22-entry array on each call; the
        /// encoder's length limit comes from this size.
        /// </summary>
        internal static void LoadDelimKey(ref string[] KeyAry)
        {
            KeyAry = new string[22];
            KeyAry[0] = "<DELIM_KEY_00>";
            KeyAry[1] = "<DELIM_KEY_01>";
            KeyAry[2] = "<DELIM_KEY_02>";
            KeyAry[3] = "<DELIM_KEY_03>";
            KeyAry[4] = "<DELIM_KEY_04>";
            KeyAry[5] = "<DELIM_KEY_05>";
            KeyAry[6] = "<DELIM_KEY_06>";
            KeyAry[7] = "<DELIM_KEY_07>";
            KeyAry[8] = "<DELIM_KEY_08>";
            KeyAry[9] = "<DELIM_KEY_09>";
            KeyAry[10] = "<DELIM_KEY_10>";
            KeyAry[11] = "<DELIM_KEY_11>";
            KeyAry[12] = "<DELIM_KEY_12>";
            KeyAry[13] = "<DELIM_KEY_13>";
            KeyAry[14] = "<DELIM_KEY_14>";
            KeyAry[15] = "<DELIM_KEY_15>";
            KeyAry[16] = "<DELIM_KEY_16>";
            KeyAry[17] = "<DELIM_KEY_17>";
            KeyAry[18] = "<DELIM_KEY_18>";
            KeyAry[19] = "<DELIM_KEY_19>";
            KeyAry[20] = "<DELIM_KEY_20>";
            KeyAry[21] = "<DELIM_KEY_21>";
        }
    }
}
