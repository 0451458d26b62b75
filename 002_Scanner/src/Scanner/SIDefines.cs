using System;
using System.Runtime.InteropServices;

namespace Scanner
{
    /// <summary>
    /// The driver's return codes. SIR_ENDOFDATA is the normal end of a read loop.
    /// </summary>
    public enum SIResult : UInt32
    {
        SIR_NOERROR = 0x0,
        SIR_ENDOFDATA = 0x14,
    }

    /// <summary>
    /// The progress callback returns one of these after each update; CANCEL asks the driver to
    /// stop the operation.
    /// </summary>
    public enum SICallbackResult : UInt32
    {
        CANCEL = 0,
        CONTINUE = 1,
    }

    public enum SICalibrationState : UInt32
    {
        NOT_CALIBRATED = 0,
        CALIBRATED = 1,
    }

    public enum SICalibrationTarget : UInt32
    {
        SI_CT_DEFAULT = 0,
    }

    public enum SIPaperStatus : UInt32
    {
        SI_PS_PAPER_OUT = 0,
        SI_PS_PAPER_IN = 1,
    }

    public enum SIDiagResult : UInt32
    {
        SI_DIAG_FAIL = 0,
        SI_DIAG_PASS = 1,
    }

    /// <summary>
    /// Calibration progress, called by the driver during SI_Calibrate.
    /// </summary>
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
    public delegate SICallbackResult ProgressCallbackDelegate(UInt32 percentCompleted);
}
