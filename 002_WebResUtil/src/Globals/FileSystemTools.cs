/*
 * Appends a line of text to a file and reports success as a boolean.
 */
using System;
using System.IO;

namespace WebRes.Util.Globals
{
    public class FileSystemTools
    {
        public FileSystemTools()
        {
        }

        /// <summary>
        /// Creates the file if it is absent, then opens it in append mode and writes fileData plus
        /// a line break. Any exception, such as a bad path or denied access, yields false instead
        /// of propagating.
        /// </summary>
        public static bool WriteTextFile(string filePath, string fileData)
        {
            try
            {
                if (!File.Exists(filePath))
                {
                    File.Create(filePath).Dispose();
                }

                StreamWriter sw = new StreamWriter(filePath, true);
                sw.WriteLine(fileData);
                sw.Flush();
                sw.Close();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
