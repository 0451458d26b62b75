/*
 * Holds the native scanner library's file name as a shared constant.
 */
namespace Scanner
{
    public class Defines
    {
        public const string ScannerDllFilename = "DPORT487.DLL";
    }

}
