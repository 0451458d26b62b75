/*
 * Managed form of the property record exchanged through SI_GetProperty and SI_SetProperty: callers
 * set propertyID, let the driver fill the rest, change the current value inside the container that
 * property uses, and send the record back. An explicit layout puts four UInt16 header fields in
 * bytes 0–7 and overlays the single, range, list and array containers at byte 8. The constants
 * name property IDs, container and item types, access modes and enumerated values.
 */
using System;
using System.Runtime.InteropServices;

namespace Scanner
{
    /// <summary>
    /// Explicit layout fixes every field's byte offset, which is what lets the four containers
    /// share storage.
    /// </summary>
    [StructLayout(LayoutKind.Explicit)]
    public class SIProperty
    {
        #region Property ID's
        /// <summary>
        /// These values go in propertyID; the sample form uses scan mode, X resolution, bits per
        /// pixel, scan width and length, channel order and line width.
        /// </summary>
        public const UInt16	SIP_INVALID                 =0;
        public const UInt16	SIP_OPTICAL_RESOLUTION      =2;
        public const UInt16	SIP_OPTICAL_WIDTH_IN_PIXELS =3;
        public const UInt16	SIP_XRESOLUTION             =4;
        public const UInt16	SIP_YRESOLUTION             =5;
        public const UInt16	SIP_BITS_PER_CHANNEL        =6;
        public const UInt16	SIP_BITS_PER_PIXEL          =7;
        public const UInt16	SIP_SCAN_MODE               =8;
        public const UInt16	SIP_BRIGHTNESS              =9;
        public const UInt16	SIP_CONTRAST                =10;
        public const UInt16	SIP_PHOTOMETRIC_INTERPRETATION=11;
        public const UInt16	SIP_YOFFSET                 =12;
        public const UInt16	SIP_XOFFSET                 =13;
        public const UInt16	SIP_SCAN_WIDTH_IN_PIXELS    =14;
        public const UInt16	SIP_SCAN_LENGTH_IN_LINES    =15;
        public const UInt16	SIP_PLANARCHUNKY            =16;
        public const UInt16	SIP_CHANNEL_ORDER           =17;
        public const UInt16	SIP_MAX_SCAN_TIME_IN_SEC    =18;
        public const UInt16	SIP_LINE_WIDTH_IN_BYTES     =19;
        public const UInt16	SIP_DUPLEX_ENABLED          =21;
        public const UInt16	SIP_SPOOLER_ENABLED         =22;
        public const UInt16	SIP_FEED_DIRECTION          =23;
        public const UInt16	SIP_OPTICAL_LENGTH_IN_PIXELS=24;
        public const UInt16	SIP_GAMMA                   =25;
        public const UInt16	SIP_HIGHLIGHT               =26;
        public const UInt16	SIP_SHADOW                  =27;
        public const UInt16	SIP_LUT_GRAY                =28;
        public const UInt16	SIP_LUT_RED                 =29;
        public const UInt16	SIP_LUT_GREEN               =30;
        public const UInt16	SIP_LUT_BLUE                =31;
        public const UInt16	SIP_THRESHOLD               =32;
        public const UInt16	SIP_EOP_DETECT_ENABLED      =33;
        public const UInt16	SIP_DESCREEN_ENABLED        =34;
        public const UInt16	SIP_DROPOUT_COLOR           =35;
        
        public const UInt16	SIP_LED_INDICATOR1          =40;
        public const UInt16	SIP_LED_INDICATOR2          =41;

        public const UInt16	SIP_USB_RATE                =220;
        public const UInt16	SIP_FEED_RATE               =1004;
        public const UInt16	SIP_SCAN_RATE               =1006;
        #endregion

        #region Container Type ID's
        /// <summary>
        /// These four values name the same shapes as the four overlaid fields at offset 8.
        /// </summary>
        public const UInt16	SICON_SINGLE	= 0;
        public const UInt16	SICON_RANGE		= 1;
        public const UInt16	SICON_LIST		= 2;
        public const UInt16	SICON_ARRAY		= 3;
        #endregion

        #region Item Type ID's
        public const UInt16	SI_INT32		= 1;
        public const UInt16	SI_UINT32		= 2;
        public const UInt16	SI_INT16		= 3;
        public const UInt16	SI_UINT16		= 4;
        public const UInt16	SI_INT8		    = 5;
        public const UInt16	SI_UINT8		= 6;
        public const UInt16	SI_BOOL		    = 7;
        public const UInt16	SI_FLOAT32		= 8;
        public const UInt16	SI_STR		    = 9;
        #endregion

        #region Access ID's
        public const UInt16	SIACC_READONLY	= 0;
        public const UInt16	SIACC_READWRITE	= 1;
        #endregion

        #region Value ID's
        /// <summary>
        /// Scan mode values are compared against the driver's mode list and list.current.iVal in
        /// the sample form.
        /// </summary>
        public const int SI_SCANMODE_BW    = 0;
        public const int SI_SCANMODE_GRAY  = 1;
        public const int SI_SCANMODE_RGB   = 2;

        public const int SI_PI_BLACKZERO   = 0;
        public const int SI_PI_WHITEZERO   = 1;

        public const int SI_PC_PLANAR      = 0;
        public const int SI_PC_CHUNKY      = 1;

        /// <summary>
        /// SI_CO_BGR is the order the sample form requests so colour data fits BMP's byte order.
        /// </summary>
        public const int SI_CO_RGB         = 0;
        public const int SI_CO_BGR         = 1;

        public const int SI_DO_NONE        = 0;
        public const int SI_DO_RED         = 1;
        public const int SI_DO_GREEN       = 2;
        public const int SI_DO_BLUE        = 3;
        
        public const int SI_FALSE          = 0;
        public const int SI_TRUE           = 1;

        public const int SI_FORWARD        = 0;
        public const int SI_REVERSE        = 1;

        public const int SI_USB_FULL       = 1;
        public const int SI_USB_HIGH       = 2;

        #endregion // Value ID's
        
        /// <summary>
        /// Header: which property, which container shape, which item type, and whether it may be
        /// written.
        /// </summary>
        [FieldOffset(0)]
        public UInt16		propertyID;
        [FieldOffset(2)]
        public UInt16		containerType;
        [FieldOffset(4)]
        public UInt16		itemType;
        [FieldOffset(6)]
        public UInt16		access;
        /// <summary>
        /// All four containers start at byte 8, so writing one overwrites the others; read only the
        /// one the property uses, for example list for scan mode and range for scan width.
        /// </summary>
        [FieldOffset(8)]
        public SISingle single;
        [FieldOffset(8)]
        public SIRange range;
        [FieldOffset(8)]
        public SIList list;
        [FieldOffset(8)]
        public SIArray array;
    }
}
