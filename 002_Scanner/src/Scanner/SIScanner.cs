using System;
using System.Runtime.InteropServices;

namespace Scanner
{
    /// <summary>
    /// P/Invoke bindings to the scanner driver. Every entry uses the cdecl convention and ANSI
    /// strings, and returns an SIResult; the error detail is read back with SI_GetLastErrorText.
    /// </summary>
    public class SIScanner
    {
        [DllImport(Defines.ScannerDllFilename, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi, ExactSpelling = true)]
        public static extern SIResult SI_OpenInterface(string pName);

        [DllImport(Defines.ScannerDllFilename, CallingConvention = CallingConvention.Cdecl, ExactSpelling = true)]
        public static extern SIResult SI_CloseInterface();

        /// <summary>
        /// The driver allocates the text; the marshaller copies it into the string and frees it.
        /// </summary>
        [DllImport(Defines.ScannerDllFilename, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi, ExactSpelling = true)]
        public static extern SIResult SI_GetLastErrorText(ref string ppErrorText);

        [DllImport(Defines.ScannerDllFilename, CallingConvention = CallingConvention.Cdecl, ExactSpelling = true)]
        public static extern SIResult SI_GetProperty([In, Out] SIProperty prop);

        [DllImport(Defines.ScannerDllFilename, CallingConvention = CallingConvention.Cdecl, ExactSpelling = true)]
        public static extern SIResult SI_SetProperty(SIProperty prop);

        [DllImport(Defines.ScannerDllFilename, CallingConvention = CallingConvention.Cdecl, ExactSpelling = true)]
        public static extern SIResult SI_IsCalibrated(ref SICalibrationState pState);

        /// <summary>
        /// The marshaller keeps the delegate alive only for the duration of this call.
        /// </summary>
        [DllImport(Defines.ScannerDllFilename, CallingConvention = CallingConvention.Cdecl, ExactSpelling = true)]
        public static extern SIResult SI_Calibrate(SICalibrationTarget target, ProgressCallbackDelegate progressCallback);

        [DllImport(Defines.ScannerDllFilename, CallingConvention = CallingConvention.Cdecl, ExactSpelling = true)]
        public static extern SIResult SI_GetPaperStatus(ref SIPaperStatus pPaperStatus);

        [DllImport(Defines.ScannerDllFilename, CallingConvention = CallingConvention.Cdecl, ExactSpelling = true)]
        public static extern SIResult SI_StartScan();

        /// <summary>
        /// The driver writes up to numberOfLinesToRead lines, packed, into the pinned buffer.
        /// </summary>
        [DllImport(Defines.ScannerDllFilename, CallingConvention = CallingConvention.Cdecl, ExactSpelling = true)]
        public static extern SIResult SI_ReadImageData([Out] byte[] buffer, int numberOfLinesToRead, int pageNumber, ref uint numberOfLinesReturned);

        [DllImport(Defines.ScannerDllFilename, CallingConvention = CallingConvention.Cdecl, ExactSpelling = true)]
        public static extern SIResult SI_EndScan();

        [DllImport(Defines.ScannerDllFilename, CallingConvention = CallingConvention.Cdecl, ExactSpelling = true)]
        public static extern SIResult SI_FeedPaperOut();
    }
}
