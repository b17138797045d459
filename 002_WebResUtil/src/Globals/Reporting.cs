/*
 * Declares a static entry point for exporting a named report to PDF.
 */
namespace WebRes.Util.Globals
{
    public class Reporting
    {
        public Reporting()
        {
        }

        public static void RunReportToPDF(string reportName, string exportFileName)
        {
        }
    }
}
