/*
 * Turns a string into a hex-and-delimiter form and back, using the delimiter list that
 * Legacy.Tools.LoadDelimKey fills. Each character becomes a hex number followed by the delimiter
 * for its position, and decoding splits on those delimiters in order.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace WebRes.Util.Globals
{
    public partial class Encryption
    {
        public Encryption()
        {
        }

        public string Encryptvalue(string value)
        {
            return Encryptvalue(value, false);
        }

        public static string Encryptvalue(string value, bool noCase)
        {
            long I;
            string Val;
            string outstring = "";
            string ch;
            string[] KeyAry = null;
            Val = Strings.Trim(value);
            if (noCase) Val = Strings.LCase(Val);
            // load key value
            Legacy.Tools.LoadDelimKey(ref KeyAry);
            // Check if the string is too long to encrypt
            if (Strings.Len(Val) > (KeyAry.GetUpperBound(0) + 1)) return "";

            for (I = 1; I <= Strings.Len(Val); I++)
            {
                ch = Strings.Mid(Val, (int)I, 1);
                outstring = outstring + Conversion.Hex(Strings.Asc(ch) * Math.Pow(I, 5)) + KeyAry[I - 1];
            }

            return outstring;
        }

        public static string UnEncryptValue(string value)
        {
            int I;
            string[] DelimKey = null;
            long Count = 0;
            string[] ary;
            string sOut = "";
            long Num;
            // load key value
            Legacy.Tools.LoadDelimKey(ref DelimKey);
            for (I = DelimKey.GetLowerBound(0); I <= DelimKey.GetUpperBound(0); I++)
            {
                if (Strings.InStr(value, DelimKey[I], CompareMethod.Binary) == 0)
                {
                    Count = I;
                    break;
                }
            }
            for (I = 0; I <= Count - 1; I++)
            {
                ary = Strings.Split(value, DelimKey[I], -1, CompareMethod.Binary);
                Num = Conversions.ToLong("&h" + ary[0]);
                if (I > 0) Num = (long)Math.Round(Num / Math.Pow(I + 1, 5));
                sOut = sOut + Strings.Chr((int)Num);
                value = ary[1];
            }
            return sOut;
        }
    }
}
