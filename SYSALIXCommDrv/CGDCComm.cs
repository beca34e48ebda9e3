/*
 * Wraps the native BasicSYSALIX driver so that one adapter is driven on thread index 0 of each
 * object. The constructor checks that the DLL is present and at the supported version, then scans
 * the connected adapters. InitializeAdapter loads the driver and selects an adapter,
 * ConnectAdapter and DisconnectAdapter set tokens and poll the login state, and AcyclicRequest
 * sends requests whose answers come back later. Native callbacks land in static methods, which
 * find the owning object by a GUID string that each object pins and hands to the driver as its
 * context pointer; a static SortedList maps those GUIDs to objects. The order is: construct,
 * InitializeAdapter, then connect or send requests, and UninitializeAdapter to release the driver,
 * the pin and the registry entry.
 */
using System;
using System.Text;
using System.Collections;
using System.Runtime.InteropServices;
using System.IO;
using System.Reflection;

namespace SYSALIXCommDrv
{
    /// <summary>
    /// All objects share the two static delegates and the static GUID registry, while each keeps
    /// its own pinned GUID, adapter list and initialized flag; every driver call made through this
    /// class passes thread index 0.
    /// </summary>
    public class CGDCComm
    {
        // Dll import declarations.
        // Exported from "BasicSYSALIX.dll".
        // See "BasicSYSALIX.h" for a short description of the functions.
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_DriverLoad")]
        static extern void BGDC_DriverLoad(Int32 adapterCount, Boolean enableLogFile, String path, pt2SysalixEventCallbackFunction pt2Function, IntPtr pt2Object);
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_DriverUnload")]
        static extern void BGDC_DriverUnload();
        /// <summary>
        /// Returns the number of USB adapters found; UpdateConnectedAdapterInfos treats zero or a
        /// negative value as no adapters at all.
        /// </summary>
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_ScanUSB")]
        static extern Int32 BGDC_ScanUSB();
        /// <summary>
        /// The caller allocates the array at the size passed as arraySize, and the Out LPArray
        /// marshaling copies the native entries back into that managed array after the call.
        /// </summary>
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_ScanAdapter")]
        static extern Int32 BGDC_ScanAdapter(Int32 arraySize, [Out, MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.Struct)] TAdapterInfo[] adapterInfoArray);
        /// <summary>
        /// The version and firmware text come back through StringBuilder arguments, which the
        /// marshaler passes as writable character buffers and copies back into the builder when the
        /// call returns.
        /// </summary>
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_BasicSYSALIXVersion")]
        static extern Int32 BGDC_BasicSYSALIXVersion(StringBuilder lpBuffer);
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_IsAdapterReadyForUse")]
        static extern Int32 BGDC_IsAdapterReadyForUse(Int32 index);
        /// <summary>
        /// Answers 0 or 1, matching the ADAPTER_* constants, or a larger driver error code;
        /// ConnectAdapter and DisconnectAdapter tell the two apart by testing for values above 1.
        /// </summary>
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_IsAdapterLoggedIn")]
        static extern Int32 BGDC_IsAdapterLoggedIn(Int32 index);
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_AdapterSettings")]
        static extern Int32 BGDC_AdapterSettings(Int32 index, [Out] Int32 usbNo, [Out] Int32 hexPort, [Out] Int32 token, [Out] Int32 nextToken);
        /// <summary>
        /// Both status calls return a 16-bit word of flags that AcyclicOperationPending,
        /// GetCommunicationStatus and GetConnectionStatus split into booleans by mask.
        /// </summary>
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_AcyclicCommunicationStatus")]
        static extern UInt16 BGDC_AcyclicCommunicationStatus(Int32 index);
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_ConnectionStatus")]
        static extern UInt16 BGDC_ConnectionStatus(Int32 index);
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_AdapterFirmwareVersion")]
        static extern Int32 BGDC_AdapterFirmwareVersion(Int32 index, StringBuilder FirmwareVersion);
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_BufferSize")]
        static extern Int32 BGDC_BufferSize(Int32 index);
        /// <summary>
        /// CharSet.Ansi marshals the StringBuilder as a single-byte character buffer, and the
        /// result is typed directly as the event-code enum.
        /// </summary>
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_SysalixEventText", CharSet = CharSet.Ansi)]
        static extern SysalixEventCode BGDC_SysalixEventText(Int32 sysalixEventCode, StringBuilder characterArray);
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_SelectAdapter")]
        static extern Int32 BGDC_SelectAdapter(Int32 index, TAdapterInterface type, Int32 address, Boolean ignoreLock);
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_SetToken")]
        static extern Int32 BGDC_SetToken(Int32 index, Int32 token, Int32 nextToken);
        /// <summary>
        /// The request goes by reference, so its fixed 128-byte data array is marshaled inline; the
        /// callback and the context pointer tell the driver where and for whom to deliver the
        /// response.
        /// </summary>
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_SendAcyclicRequest")]
        static extern Int32 BGDC_SendAcyclicRequest(Int32 index, ref TAcyclicRequest request, pt2AcyclicCallbackFunction pt2Function, IntPtr pt2Object);
        /// <summary>
        /// Takes no adapter index, so the retry count is a setting for the whole driver rather than
        /// for thread 0 alone.
        /// </summary>
        [DllImport("BasicSYSALIX.dll", EntryPoint = "BGDC_SetAcyclicParameter")]
        static extern Int32 BGDC_SetAcyclicParameter(Int32 maxAcyclicRetries);

        // Delegate definitions.
        internal delegate void pt2AcyclicCallbackFunction(System.IntPtr pt2Object, Int32 index, ref TAcyclicResponse response);
        /// <summary>
        /// The event record is passed by reference and marshaled into a managed SysalixEvent whose
        /// string fields are read from fixed-size native buffers.
        /// </summary>
        internal delegate void pt2SysalixEventCallbackFunction(System.IntPtr pt2Object, ref SysalixEvent sysalixEvent);

        // Event defintions.
        public class LoggerEventArgs : EventArgs
        {
            /// <summary>
            /// Holds a copy of the marshaled struct, so a handler may keep it after the native
            /// callback has returned.
            /// </summary>
            public SysalixEvent LoggerInfo;
            public LoggerEventArgs(SysalixEvent log)
            {
                this.LoggerInfo = log;
            }
        }
        /// <summary>
        /// Signature of NewLoggerValue; OnNewLoggerValue passes the CGDCComm object that owns the
        /// driver context as sender.
        /// </summary>
        public delegate void NewLoggerValueEvent(object sender, LoggerEventArgs e);
        public class AcyclicResponseEventArgs : EventArgs
        {
            /// <summary>
            /// A struct copy of the driver's response, so subscribers get their own fields
            /// independent of the callback's argument.
            /// </summary>
            public TAcyclicResponse Response;
            public AcyclicResponseEventArgs(TAcyclicResponse a_response)
            {
                this.Response = a_response;
            }
        }
        /// <summary>
        /// Signature of AcyclicResponse; the sender is the object whose GUID came back with the
        /// response.
        /// </summary>
        public delegate void AcyclicResponseEvent(object sender, AcyclicResponseEventArgs e);

        /// <summary>
        /// The delegates are held in static fields so the garbage collector does not collect them
        /// while native code still holds their function pointers. The first instance creates them and
        /// later ones reuse them, so a pointer the driver already holds stays valid; both wrap static
        /// methods, so the instance that owns a callback is found through the GUID, not through the
        /// delegate.
        /// </summary>
        static pt2SysalixEventCallbackFunction m_LoggerCallback = null;
        static pt2AcyclicCallbackFunction m_AcyclicRequestCallback = null;

        // Constant defintions.
        const int TIMESTAMP_STRING_SIZE = 9;
        const int SENDER_STRING_SIZE = 50;
        const int MESSAGE_STRING_SIZE = 256;
        /// <summary>
        /// Fixes the length of the data arrays in TAcyclicRequest and TAcyclicResponse and of the
        /// copy buffer in AcyclicRequest, so at most 128 payload bytes can be sent in one request.
        /// </summary>
        public const int    MAX_SIZE_OF_ACYCLIC_DATA    = 128;
        private const string SUPPORTED_BASIC_SYSALIX_VERSION = "1.4.5";
        public const int UNDEFINED_ERROR = -1;
        public const int NO_ERROR = 0;
        /// <summary>
        /// The ready and login polls answer with 0 or 1, so the NOT_READY and NOT_LOGGED_IN names
        /// share 0, and READY and LOGGED_IN share 1; anything above 1 is treated as an error code.
        /// </summary>
        public const int ADAPTER_NOT_READY = 0;
        public const int ADAPTER_NOT_LOGGED_IN = 0;
        public const int ADAPTER_READY = 1;
        public const int ADAPTER_LOGGED_IN = 1;
        /// <summary>
        /// The codes 100003 to 100006 are produced by this class itself when a wait times out or
        /// the adapter was never initialized; none of them appears in SysalixEventCode.
        /// </summary>
        public const int ADAPTER_LOAD_FW_TIMED_OUT = 100003;
        public const int ADAPTER_LOG_IN_TIMED_OUT = 100004;
        public const int ADAPTER_NOT_INITIALIZED = 100005;
        public const int ADAPTER_LOG_OUT_TIMED_OUT = 100006;
        /// <summary>
        /// Several constants from here on share values with SysalixEventCode members, such as
        /// 100100 with SYSALIX_ERROR_UNKNOWN_HEX_ADDRESS and 100503 with
        /// SYSALIX_ERROR_NULL_POINTER_FOUND, so a driver return code can be tested against either
        /// name.
        /// </summary>
        public const int ADAPTER_NOT_PRESENT_AT_USED_HEC_ADDR = 100100;
        public const int ADAPTER_NOT_PRESENT_AS_USED_EZ_CYUSB_NO = 100101;
        public const int ADAPTER_ALREADY_IN_USE = 100102;
        public const int MORE_THAN_ONE_ADAPTER_HAS_THE_SAME_HEX_ADDR = 100103;
        public const int ADAPTER_ADDRESS_OOR = 100105;
        public const int TOKEN_OOR = 100106;
        public const int NEXT_TOKEN_OOR = 100107;
        public const int ADAPTER_NOT_READY_FOR_USE = 100109;
        public const int CANNOT_APPLY_TOKEN_SETTINGS_DURING_ACYCLIC_OP = 100110;
        public const int CANNOT_APPLY_TOKEN_SETTINGS_DURING_SW_DWNL = 100111;
        public const int INVALID_THREAD_INDEX = 100500;
        public const int AT_LEAST_ONE_PARAM_NULL = 100503;
        public const int CHAR_ARRAY_HAS_WRONG_SIZE = 100509;
        public const int NO_SYSALIX_DEVICE_CONNECTED = 100901;
        /// <summary>
        /// Both are milliseconds given to TimeSpan(0, 0, 0, 0, ms), so each wait lasts 10 s;
        /// LOG_IN_TIMEOUT also bounds both logout waits in DisconnectAdapter.
        /// </summary>
        private const int LOAD_FW_TIMEOUT = 10000;
        private const int LOG_IN_TIMEOUT = 10000;
        /// <summary>
        /// Pinned so its address stays fixed while the driver keeps it as callback context;
        /// InitializeAdapter allocates it and UninitializeAdapter frees it.
        /// </summary>
        GCHandle m_InstanceGUIDHandle;
        /// <summary>
        /// A new GUID string for each object, used as this object's key in InstancesCollection and
        /// as the text behind the pinned context pointer.
        /// </summary>
        private string m_InstanceGUID;
        private string m_BasicSYSALIXVersion;
        /// <summary>
        /// Set by UpdateConnectedAdapterInfos from the USB scan; it can be zero.
        /// </summary>
        private Int32 m_USBAdapterCount;
        /// <summary>
        /// Null when the last scan found no adapter, otherwise exactly USBAdapterCount entries
        /// filled by BGDC_ScanAdapter.
        /// </summary>
        private TAdapterInfo[] m_AdapterInfo;
        /// <summary>
        /// Static registry keyed by GUID string, shared by all objects and read by both static
        /// callbacks; the first constructor that passes the version check creates it.
        /// </summary>
        static SortedList InstancesCollection;
        /// <summary>
        /// Becomes true only after the adapter reports ready; ConnectAdapter and DisconnectAdapter
        /// return ADAPTER_NOT_INITIALIZED while it is false.
        /// </summary>
        private Boolean m_AdapterInitialized = false;
        /// <summary>
        /// Holds the pin on the caller's buffer only for the span of one BGDC_SendAcyclicRequest
        /// call in AcyclicRequest.
        /// </summary>
        GCHandle m_communicationDataHandle;

        // Additional defintions.
        public enum SysalixEventCode : Int32
        {
            /// <summary>
            /// The negative value and zero are plain return codes; the errors lie in 100xxx, the
            /// warnings in 200xxx, the system notices in 300xxx and the info notices in 400xxx.
            /// </summary>
            SYSALIX_RETURN_ACYCLIC_OPERATION_PENDING            = -1,
            SYSALIX_OK                                          = 0,

            SYSALIX_ERROR_UNKNOWN_HEX_ADDRESS                   = 100100,
            SYSALIX_ERROR_UNKNOWN_USB_ADDRESS                   = 100101,
            SYSALIX_ERROR_ADAPTER_ALREADY_IN_USE                = 100102,
            SYSALIX_ERROR_AMBIGUOUS_HEX_ADDRESS                 = 100103,
            SYSALIX_ERROR_ADAPTER_NOT_LOGGED_IN                 = 100108,
            SYSALIX_ERROR_ADAPTER_NOT_READY                     = 100109,
            SYSALIX_ERROR_ADAPTER_BLOCKED_BY_RECORD             = 100112,
            SYSALIX_ERROR_ADAPTER_BLOCKED_BY_DOWNLOAD           = 100113,
            SYSALIX_ERROR_INVALID_ADAPTER_FIRMWARE              = 100114,
            SYSALIX_ERROR_INVALID_ADAPTER_PLUS_FIRMWARE         = 100115,
            SYSALIX_ERROR_INVALID_CECKSUM_TYPE                  = 100116,
            SYSALIX_ERROR_SON_SOFF                              = 100118,
            SYSALIX_ERROR_ACYCLIC_OPERATION_PENDING             = 100201,
            SYSALIX_ERROR_ACYCLIC_OPERATION                     = 100208,
            SYSALIX_ERROR_ACYCLIC_DELAYED_OPERATION             = 100209,
            SYSALIX_ERROR_ACYCLIC_BLOCKED_BY_DOWNLOAD           = 100211,
            SYSALIX_ERROR_ACYCLIC_BLOCKED_BY_DAT                = 100216,
            SYSALIX_ERROR_ACYCLIC_SEQUENCE                      = 100218,
            SYSALIX_ERROR_BROADCAST                             = 100220,
            SYSALIX_ERROR_DAT_RECORDING_PENDING                 = 100300,
            SYSALIX_ERROR_CREATE_DAT_PATH                       = 100301,
            SYSALIX_ERROR_RECORD_BLOCKED_BY_DOWNLOAD            = 100304,
            SYSALIX_ERROR_DAT_HEADER_BLOCKED_BY_ACYCLIC         = 100305,
            SYSALIX_ERROR_DLL_CIRCULAR_BUFFER_ALREADY_ENABLED   = 100310,
            SYSALIX_ERROR_DAT_FILE_ACCESS                       = 100312,
            SYSALIX_ERROR_DAT_INDEX_FILE_ACCESS                 = 100313,
            SYSALIX_ERROR_DOWNLOAD_CANCELED_INVALID_DOWNLOAD_TYPE   = 100400,
            SYSALIX_ERROR_DOWNLOAD_CANCELED_INVALID_TARGET          = 100401,
            SYSALIX_ERROR_SOFTWARE_DOWNLOAD_PENDING                 = 100402,
            SYSALIX_ERROR_DOWNLOAD_CANCELED_TYPE_MISMATCH           = 100404,
            SYSALIX_ERROR_DOWNLOAD_CANCELED_UNKNOWN_BOOTLOADER      = 100405,
            SYSALIX_ERROR_DOWNLOAD_BLOCKED_BY_RECORD                = 100410,
            SYSALIX_ERROR_DOWNLOAD_BLOCKED_BY_ACYCLIC               = 100411,
            SYSALIX_ERROR_DOWNLOAD_CANCELED_INVALID_IDENT_STRUC     = 100412,
            SYSALIX_ERROR_DOWNLOAD_CANCELED_INVALID_STORAGE_INF     = 100413,
            SYSALIX_ERROR_DOWNLOAD_CANCELED_INVALID_BL_START_TEXT   = 100414,
            SYSALIX_ERROR_ADDRESS_DATA_POINTER                      = 100415,            
            SYSALIX_ERROR_DOWNLOAD_BLOCKED_BY_TEST                  = 100416,
            SYSALIX_ERROR_INVALD_BLOCK_SIZE                         = 100420,
            SYSALIX_ERROR_DOWNLOAD_CANCELED_INVALID_DATA_HEADER     = 100422,
            SYSALIX_ERROR_DOWNLOAD_CANCELED_BOOTLDR_NOT_FOUND       = 100423,
            SYSALIX_ERROR_DOWNLOAD_CANCELED_FLASH_FAILURE           = 100424,
            SYSALIX_ERROR_BLOCK_DOWNLOAD_TO_DEVICE                  = 100426,
            SYSALIX_ERROR_BLOCK_UPLOAD_FROM_DEVICE                  = 100427,
            SYSALIX_ERROR_DEVICE_RESTART_FAILED                     = 100429,
            SYSALIX_ERROR_BOOTLOADER_START_FAILED                   = 100430,
            SYSALIX_ERROR_BLOCK_DOWNLOAD_TO_ADAPTER                 = 100440,
            SYSALIX_ERROR_BLOCK_UPLOAD_FROM_ADAPTER                 = 100441,
            SYSALIX_ERROR_SOFTWARE_TYPE_MISMATCH                    = 100450,
            SYSALIX_ERROR_BIN_FILE_ACCESS                           = 100470,
            SYSALIX_ERROR_BIN_FILE_CORRUPT                          = 100471,
            SYSALIX_ERROR_BIN_FILE_INVALID_HEADER_CRC               = 100472,
            SYSALIX_ERROR_BIN_FILE_INVALID_CRC_BLOCK_CONST          = 100473,
            SYSALIX_ERROR_BIN_FILE_INVALID_CRC_BLOCK_DESCR          = 100474,
            SYSALIX_ERROR_BIN_FILE_INVALID_CRC_BLOCK_MENU           = 100475,
            SYSALIX_ERROR_BIN_FILE_INVALID_CRC_BLOCK_TEXT           = 100476,
            SYSALIX_ERROR_BIN_FILE_INVALID_CRC_BLOCK_GLOBAL         = 100477,
            SYSALIX_ERROR_BIN_FILE_INVALID_BASE                     = 100478,
            SYSALIX_ERROR_DOWNLOAD_CANCELED_BIN_FAILURE             = 100479,
            SYSALIX_ERROR_HEX_FILE_ACCESS                           = 100480,
            SYSALIX_ERROR_HEX_FILE_INCOMPATIBLE_LINE                = 100481,
            SYSALIX_ERROR_HEX_FILE_INVALID_LINE_CECKSUM             = 100482,
            SYSALIX_ERROR_HEX_FILE_UNSUPPORTED_RECORD               = 100483,
            SYSALIX_ERROR_HEX_FILE_LINE_ERROR                       = 100484,
            SYSALIX_ERROR_HEX_FILE_ADDRESS_FAILURE                  = 100485,
            SYSALIX_ERROR_HEX_FILE_MEMORY_FAILURE                   = 100486,
            SYSALIX_ERROR_HEX_FILE_INVALID_CRC                      = 100487,
            SYSALIX_ERROR_HEX_FILE_ADDRESS_OUT_OF_RANGE             = 100488,
            SYSALIX_ERROR_DOWNLOAD_CANCELED_HEX_FAILURE             = 100489,
            SYSALIX_ERROR_DOWNLOAD_VERIFICATION_FAILED              = 100490,
            SYSALIX_ERROR_DOWNLOAD                                  = 100498,
            SYSALIX_ERROR_UPLOAD                                    = 100499,
            SYSALIX_ERROR_INVALID_THREAD_INDEX                      = 100500,
            SYSALIX_ERROR_INVALID_ARRAY_SIZE                        = 100502,
            SYSALIX_ERROR_NULL_POINTER_FOUND                        = 100503,
            SYSALIX_ERROR_ADAPTER_SETUP_BLOCKED_BY_DOWNLOAD         = 100511,
            SYSALIX_ERROR_ADAPTER_SETUP_BLOCKED_BY_ACYCLIC          = 100512,
            SYSALIX_ERROR_OUT_OF_RANGE                              = 100520,
            SYSALIX_ERROR_CYCLIC_TELEGRAMS                          = 100622,
            SYSALIX_ERROR_INI_FILE_PARAMETER_NOT_FOUND              = 100701,
            SYSALIX_ERROR_INVALID_USB_HANDLE                        = 100900,
            SYSALIX_ERROR_CYPRESS_DRIVER_MISSING                    = 100901,
            SYSALIX_ERROR_ADAPTER_FIRMWARE                          = 100902,
            SYSALIX_ERROR_USB_DATA_LOSS                             = 100906,
            SYSALIX_ERROR_USB_COMMUNICATION                         = 100907,
            SYSALIX_ERROR_NOT_SUPPORTED                             = 100910,
            SYSALIX_ERROR_CYAPI                                     = 100920,
            SYSALIX_ERROR_ENV_VARIABLE_APPDATA                      = 100930,

            SYSALIX_WARNING_ADAPTER_LOCKING_DISABLED                = 200100,
            SYSALIX_WARNING_ADAPTER_LOCKED                          = 200101,
            SYSALIX_WARNING_UNEXPECTED_CYCLIC_TELEGRAM              = 200203,
            SYSALIX_WARNING_UNEXPECTED_ACYCLIC_TELEGRAM             = 200204,
            SYSALIX_WARNING_UNEXPECTED_ACYCLIC_RESPONSE             = 200206,
            SYSALIX_WARNING_ACYCLIC_REQUEST_NOT_FOUND               = 200207,
            SYSALIX_WARNING_ERROR_CODE_IN_RESPONSE                  = 200212,
            SYSALIX_WARNING_ERROR_CODE_IN_DELAYED_RESPONSE          = 200213,
            SYSALIX_WARNING_UNEXPECTED_SIZE                         = 200214,
            SYSALIX_WARNING_ACYCLIC_SEQUENCE_RERUN                  = 200217,
            SYSALIX_WARNING_BROADCAST_NOT_FOUND                     = 200219,
            SYSALIX_WARNING_DOWNLOAD_BLOCK_FAILURE                  = 200240,
            SYSALIX_WARNING_UPLOAD_BLOCK_FAILURE                    = 200241,
            SYSALIX_WARNING_MAX_DAT_FILE_SIZE                       = 200310,
            SYSALIX_WARNING_DAT_INDEX_READ_HANDLE                   = 200350,
            SYSALIX_WARNING_BOOTLOADER_STILL_RUNNING                = 200425,
            SYSALIX_WARNING_WORK_DATA_RESTORATION_FAILED            = 200427,
            SYSALIX_WARNING_DEVICE_RESTART_FAILED                   = 200430,
            SYSALIX_WARNING_DOWNLOAD_VERIFICATION_FAILED            = 200431,
            SYSALIX_WARNING_DATA_RESTORATION_FAILED                 = 200440,
            SYSALIX_WARNING_SKIPPING_DAT_BLOCK                      = 200500,

            SYSALIX_SYSTEM_ADAPTER_SELECTED                         = 300000,
            SYSALIX_SYSTEM_ADAPTER_RELEASED                         = 300001,            
            SYSALIX_SYSTEM_ADAPTER_FIRMWARE_LOADING                 = 300002,
            SYSALIX_SYSTEM_ADAPTER_FIRMWARE_READY                   = 300003,
            SYSALIX_SYSTEM_ADAPTER_CYCLIC_ADDRESS_SET               = 300005,
            SYSALIX_SYSTEM_SYSALIX_CONNECT                              = 300008,
            SYSALIX_SYSTEM_SYSALIX_DISCONNECT                           = 300009,
            SYSALIX_SYSTEM_ADAPTER_LOGIN                            = 300010,
            SYSALIX_SYSTEM_ADAPTER_LOGOUT                           = 300011,
            SYSALIX_SYSTEM_ADAPTER_TIMESTAMP_ENABLED                = 300015,
            SYSALIX_SYSTEM_ADAPTER_TIMESTAMP_DISABLED               = 300016,
            SYSALIX_SYSTEM_ADAPTER_MISSING                          = 300020,
            SYSALIX_SYSTEM_USB_DISCONNECT                           = 300021,
            SYSALIX_SYSTEM_ADAPTER_LOGOUT_ON_ERROR_ENABLED          = 300025,
            SYSALIX_SYSTEM_ADAPTER_LOGOUT_ON_ERROR_DISABLED         = 300026,
            SYSALIX_SYSTEM_ADAPTER_LOGOUT_THRESHOLD_CHANGED         = 300027,
            SYSALIX_SYSTEM_ADAPTER_STATUS_INPUT_ENABLED             = 300030,
            SYSALIX_SYSTEM_ADAPTER_STATUS_INPUT_DISABLED            = 300031,
            SYSALIX_SYSTEM_SON                                      = 300035,
            SYSALIX_SYSTEM_SOFF                                     = 300036,
            SYSALIX_SYSTEM_DAT_RECORDING_STARTED                    = 300045,
            SYSALIX_SYSTEM_DAT_RECORDING_STOPPED                    = 300049,
            SYSALIX_SYSTEM_DLL_CIRCULAR_BUFFER_STARTED              = 300050,
            SYSALIX_SYSTEM_DLL_CIRCULAR_BUFFER_STOPPED              = 300051,
            SYSALIX_SYSTEM_ADAPTER_CIRCULAR_BUFFER_STARTED          = 300052,
            SYSALIX_SYSTEM_ADAPTER_CIRCULAR_BUFFER_STOPPED          = 300053,
            SYSALIX_SYSTEM_ADDRESS_AND_DATA_POINTER_SET             = 300055,
            SYSALIX_SYSTEM_ADAPTER_CHECKSUM_CHANGED                 = 300060,

            SYSALIX_INFO_ACYCLIC_REQUEST_DESCRIPTION                = 400000,
            SYSALIX_INFO_ACYCLIC_RESPONSE_DESCRIPTION               = 400001,
            SYSALIX_INFO_CUSTOM_ACYCLIC_TELEGRAM_PREPARED           = 400010,
            SYSALIX_INFO_BROADCAST_PREPARED                         = 400011,
            SYSALIX_INFO_ACYCLIC_REQUEST_PREPARED                   = 400012,
            SYSALIX_INFO_BROADCAST_SENT                             = 400020,
            SYSALIX_INFO_ACYCLIC_REQUEST_SENT                       = 400021,
            SYSALIX_INFO_ACYCLIC_RESPONSE_RECEIVED                  = 400025,
            SYSALIX_INFO_ACYCLIC_DELAYED_RESPONSE_RECEIVED          = 400026,
            SYSALIX_INFO_DAT_RECORDING_START_REQUEST                = 400040,
            SYSALIX_INFO_DAT_HEADER_STARTED                         = 400042,
            SYSALIX_INFO_DAT_HEADER_READY                           = 400044,
            SYSALIX_INFO_DAT_RECORDING_STOP_REQUEST                 = 400049,
            SYSALIX_INFO_DLL_CIRCULAR_BUFFER_START_REQUEST          = 400050,
            SYSALIX_INFO_DLL_CIRCULAR_BUFFER_STOP_REQUEST           = 400059,
            SYSALIX_INFO_STARTING_DOWNLOAD                          = 400100,
            SYSALIX_INFO_STARTING_UPLOAD                            = 400101,
            SYSALIX_INFO_DOWNLOAD_TARGET_FOUND                      = 400102,
            SYSALIX_INFO_ANALYSING_HEX_FILE                         = 400105,
            SYSALIX_INFO_HEX_FILE_VALID                             = 400106,
            SYSALIX_INFO_HEX_FILE_BUILD_NUMBER_FOUND                = 400107,
            SYSALIX_INFO_SW_TYPE_HEX_INI_VERIFIED                   = 400108,
            SYSALIX_INFO_SW_TYPE_BOOTLOADR_HEX_INI_VERIFIED         = 400109,
            SYSALIX_INFO_HEX_FILE_ACCEPTED                          = 400110,
            SYSALIX_INFO_BIN_FILE_ACCEPTED                          = 400120,
            SYSALIX_INFO_DATA_VERIFICATION_MODE                     = 400130,
            SYSALIX_INFO_STARTING_BOOTLOADER                        = 400132,
            SYSALIX_INFO_BOOTLOADER_START_SUCCESSFUL                = 400133,
            SYSALIX_INFO_BOOTLOADER_ALREADY_RUNNING                 = 400135,
            SYSALIX_INFO_DOWNLOAD_REQUEST_ACCEPTED                  = 400137,
            SYSALIX_INFO_DOWNLOAD_STEP_FINISHED                     = 400140,
            SYSALIX_INFO_BEGIN_OF_DOWNLOAD_BLOCK                    = 400150,
            SYSALIX_INFO_BEGIN_OF_UPLOAD_BLOCK                      = 400151,
            SYSALIX_INFO_DOWNLOAD_BLOCK_SUCCESS                     = 400152,
            SYSALIX_INFO_UPLOAD_BLOCK_SUCCESS                       = 400153,
            SYSALIX_INFO_BOOTLOADER_FOUND                           = 400160,
            SYSALIX_INFO_FRAM                                       = 400171,
            SYSALIX_INFO_DATABASE_RESTORATION                       = 400172,
            SYSALIX_INFO_FLASHING_ROM                               = 400175,
            SYSALIX_INFO_RESTART_DEVICE                             = 400195,
            SYSALIX_INFO_DOWNLOAD_VERIFICATION_SUCCESSFUL           = 400199
        };

        public enum SysalixEventProperties : Int32
        {
            /// <summary>
            /// With ByValTStr the size counts the terminating null, so a 13-character field carries
            /// at most 12 characters, which is exactly the length of the hh:mm:ss:uuu form.
            /// </summary>
            TIMESTAMP_STRING_SIZE = 13,
            SENDER_STRING_SIZE = 50,
            DESCRIPTION_STRING_SIZE = 512
        };

        public enum SysalixEventType : Int32
        {
            /// <summary>
            /// Declaration order fixes the values 0 to 3 that arrive in the sysalixEventType field
            /// of each event.
            /// </summary>
            SYSALIX_INFO = 0,
            SYSALIX_WARNING,
            SYSALIX_ERROR,
            SYSALIX_SYSTEM
        };

        public enum TAdapterInterface : Int32
        {
            /// <summary>
            /// InitializeAdapter uses hexPort as the select address only for HEX; EzUSB and CyUSB
            /// adapters are both selected by usbNo.
            /// </summary>
            HEX = 0,
            EzUSB,
            CyUSB
        };

        public enum TAcyclicRequestType : Int32
        {
            /// <summary>
            /// Stored in the type field of TAcyclicRequest; only these two request kinds have
            /// values here.
            /// </summary>
            STANDARD_REQUEST = 5,
            BROADCAST = 7
        };

        public enum TLogMessageType : Int32
        {
            /// <summary>
            /// Used by the type field of TBasicSysalixLog; declaration order gives the values 0 to
            /// 2.
            /// </summary>
            INFO_MESSAGE = 0,
            WARNING_MESSAGE,
            ERROR_MESSAGE
        };
        /// <summary>
        /// Sequential layout: the field order and the fixed string sizes must match the record the
        /// driver writes, or every field after the first mismatch is read from the wrong offset.
        /// </summary>
        public struct SysalixEvent
        {
            //Thread index
            public Int32 index;
            //Error or Warning code
            public Int32 sysalixEventCode;
            //SYSALIX_INFO, SYSALIX_WARNING, SYSALIX_ERROR or SYSALIX_SYSTEM
            public SysalixEventType sysalixEventType;
            //UTC Time stamp, hh:mm:ss:uuu
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = (Int32)SysalixEventProperties.TIMESTAMP_STRING_SIZE)]
	        public String timestamp;
            //Name of the function which finished execution or failed
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = (Int32)SysalixEventProperties.SENDER_STRING_SIZE)]
            public String sender;
            /// <summary>
            /// Description text of up to 511 characters, since the 512 given here includes the
            /// terminator.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = (Int32)SysalixEventProperties.DESCRIPTION_STRING_SIZE)]
            public String message;
        };

        /// <summary>
        /// Built by AcyclicRequest; dataCount tells how many leading bytes of the data array, which
        /// is always 128 bytes long, are payload.
        /// </summary>
        public struct TAcyclicRequest
        {
            public TAcyclicRequestType type;            // Request type.
            public Int32 objectNo;                      // Object number.
            public Int32 subNo;                         // Sub number.
            public Int32 controlByte;                   // Control byte of a standard or delayed response.
            public Int32 dataCount;                     // Count of data bytes.
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = MAX_SIZE_OF_ACYCLIC_DATA)]
            public Byte[] data;                         // Requested data.
        };

        /// <summary>
        /// Filled by the driver and handed to AcyclicCallback; read dataCount together with data,
        /// because the array length stays at 128 whatever was received.
        /// </summary>
        public struct TAcyclicResponse
        {
            public Int32 error;                         // Error code.
            public Int32 objectNo;                      // Object number.
            public Int32 subNo;                         // Sub number.
            public Int32 controlByte;                   // Control byte of a standard or delayed response.
            public Int32 delay;                         // Delay of a delayed response.
            public Int32 dataCount;                     // Count of data bytes.
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = MAX_SIZE_OF_ACYCLIC_DATA)]
            public Byte[] data;                         // Received data.
        };

        /// <summary>
        /// usbName is a fixed buffer of 13 characters; the layout must match the native structure
        /// exactly.
        /// </summary>
        public struct TAdapterInfo
        {       
            /// <summary>
            /// Used as the select address when type is EzUSB or CyUSB.
            /// </summary>
            public Int32 usbNo;
            /// <summary>
            /// Used as the select address when type is HEX.
            /// </summary>
            public Int32 hexPort;
            public TAdapterInterface type;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 13)]
            public String usbName;
        };

        /// <summary>
        /// Uses the class constants, with a 9-character timestamp, unlike SysalixEvent, which uses
        /// SysalixEventProperties with 13.
        /// </summary>
        public struct TBasicSysalixLog
        {
            public Int32 index;                         // Thread index.
            public Int32 errorCode;                     // Error or warning code.
            public TLogMessageType type;                // INFO_MESSAGE, WARNING_MESSAGE or ERROR_MESSAGE.
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = TIMESTAMP_STRING_SIZE)]
            public string timestamp;                // UTC Time stamp, hh:mm:ss:uuu.
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = SENDER_STRING_SIZE)]
            public string sender;                   // Name of the function which finished execution or failed.
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = MESSAGE_STRING_SIZE)]
            public string message;
        };

        /// <summary>
        /// Each flag is one bit of the BGDC_AcyclicCommunicationStatus word, decoded by
        /// GetCommunicationStatus.
        /// </summary>
        public struct TCommunicationStatus
        {
            public Boolean  ExecuteBroadcast;
            public Boolean  StartStandardRequest;
            public Boolean  ExecuteStandardRequest;
            public Boolean  WaitResponse;
            public Boolean  WaitDelayedResponse;
            public Boolean  AcyclicOperationPending;
        };

        /// <summary>
        /// Each flag is one bit of the BGDC_ConnectionStatus word, decoded by GetConnectionStatus.
        /// </summary>
        public struct TConnectionStatus
        {
            public Boolean  AdapterConnected;
            public Boolean  FwDwnlDone;
            public Boolean  FwDwnlFailed;
            public Boolean  AdapterLoggedIn;
            public Boolean  UnableToGetAValidUSBHandle;
            public Boolean  UpdateTokenSetting;
            public Boolean  ForceColdstart;
            public Boolean  SetAdapterTimestamp;
        };

        // Function definitions.

        /// <summary>
        /// Constructor without parameters
        /// </summary>
        public CGDCComm()
        {
            Int32 retVal;

            // check if BasicSYSALIX.dll exists in installation directory
            string installationPath = GetInstallationPath();
            // Looks only in the directory of this assembly, as GetInstallationPath gives it; a
            // missing file stops construction before any native call is made.
            if (!System.IO.File.Exists(installationPath + "\\BasicSYSALIX.dll"))
            {
                throw new System.IO.FileNotFoundException("BasicSYSALIX.dll not found!", "BasicSYSALIX.dll");
            }

            // The marshaler passes this builder as a writable buffer and copies back what the
            // driver writes, so the version text replaces the initial content.
            StringBuilder version = new StringBuilder("1234567");
            // This is the first call into the DLL, so a DLL that cannot be loaded makes the
            // runtime throw here, before the switch runs.
            retVal = BGDC_BasicSYSALIXVersion(version);
            switch (retVal)
            {
                case (Int32)SysalixEventCode.SYSALIX_OK:
                    m_BasicSYSALIXVersion = version.ToString().Trim();
                    // Only the exact version string held in SUPPORTED_BASIC_SYSALIX_VERSION is
                    // accepted, after trimming padding from the buffer; any other version aborts
                    // construction.
                    if (m_BasicSYSALIXVersion != SUPPORTED_BASIC_SYSALIX_VERSION)
                    {
                        throw new System.Exception("Version of BasicSYSALIX.dll is not supported!");
                    }

                    m_LoggerCallback = m_LoggerCallback ?? new pt2SysalixEventCallbackFunction(LoggerCallback);
                    m_AcyclicRequestCallback = m_AcyclicRequestCallback ?? new pt2AcyclicCallbackFunction(AcyclicCallback);
                    m_InstanceGUID = System.Guid.NewGuid().ToString();
                    // The registry is created only after the version check, so a constructor that
                    // throws leaves the static state as it was.
                    if (InstancesCollection == null)
                    {
                        InstancesCollection = new SortedList(0);
                    }
                    // Scans at once, so USBAdapterCount and AdapterInfo are already filled when
                    // construction returns.
                    UpdateConnectedAdapterInfos();
                    break;
                // Only these two driver codes are turned into argument exceptions.
                case AT_LEAST_ONE_PARAM_NULL:
                    throw new System.ArgumentNullException("", "At least one parameter detected that is a NULL pointer");
                case CHAR_ARRAY_HAS_WRONG_SIZE:
                    throw new System.ArgumentException("Parameter 'characterArray' has wrong size", "characterArray");
                default:
                    break;
            }
        }

        /// <summary>
        /// Update Adapter informations
        /// </summary>

        public void UpdateConnectedAdapterInfos()
        {
            // The count from the USB scan sizes the array that BGDC_ScanAdapter fills; calling
            // this again replaces both the count and the array, so a reference to the old array
            // keeps the earlier result.
            m_USBAdapterCount = BGDC_ScanUSB();
            if (m_USBAdapterCount > 0)
            {
                m_AdapterInfo = new TAdapterInfo[m_USBAdapterCount];
                BGDC_ScanAdapter(m_USBAdapterCount, m_AdapterInfo);
            }
            else
            {
                // A count of zero or below leaves AdapterInfo null rather than empty, so callers
                // must test for null before indexing it.
                m_AdapterInfo = null;
            }
        }

        /// <summary>
        /// USB Adapter count
        /// </summary>
        public Int32 USBAdapterCount
        {
            get
            {
                return m_USBAdapterCount;
            }
        }

        /// <summary>
        /// Array of informations of connected Adapter
        /// </summary>
        public TAdapterInfo[] AdapterInfo
        {
            get
            {
                // Returns the stored array itself, not a copy, so a change made by one caller is
                // seen by every later reader until the next scan.
                return m_AdapterInfo;
            }
        }

        /// <summary>
        /// Loads the driver and selects the given adapter
        /// </summary>
        /// <param name="AdapterInfo"></param>
        /// <returns>Operation result</returns>
        public Int32 InitializeAdapter(TAdapterInfo AdapterInfo)
        {
            // The pin must exist before BGDC_DriverLoad receives its address, and the registry
            // entry lets LoggerCallback find this object as soon as the driver starts reporting. A
            // second call without UninitializeAdapter makes SortedList.Add throw on the duplicate
            // key.
            m_InstanceGUIDHandle = GCHandle.Alloc( m_InstanceGUID, GCHandleType.Pinned );
            InstancesCollection.Add(m_InstanceGUID, this);
            // Each call subscribes this handler again, and UninitializeAdapter clears the whole
            // event, which also removes every external subscriber.
            NewLoggerValue += new NewLoggerValueEvent(OnNewLoggerValueEventHandler);
            // Loads the driver for one adapter thread with its log file off and points it at the
            // adapterFirmware folder next to this assembly; the event callback gets this object's
            // pinned GUID as context.
            BGDC_DriverLoad(1, false, GetInstallationPath() + "\\adapterFirmware", m_LoggerCallback, m_InstanceGUIDHandle.AddrOfPinnedObject() );

            Int32 portAddress;
            // Example: a HEX adapter with hexPort 5 is selected at address 5, while an EzUSB or
            // CyUSB adapter with usbNo 2 is selected at 2.
            if( AdapterInfo.type == TAdapterInterface.HEX )
            {
                portAddress = AdapterInfo.hexPort;
            }
            else
            {
                portAddress = AdapterInfo.usbNo;
            }
            // Thread index 0 is the one used by every call in this class; passing false for
            // ignoreLock leaves the driver's adapter lock in force.
            Int32 retVal = BGDC_SelectAdapter( 0, AdapterInfo.type, portAddress, false);
            // On this early return, and on the timeout below, UninitializeAdapter unloads the driver,
            // frees the GUID handle and detaches the logger handler, so a retry starts afresh.
            if( retVal != (Int32)SysalixEventCode.SYSALIX_OK )
            {
                UninitializeAdapter();
                return retVal;
            }

            // Polls with no pause until the adapter reports ready; any other result, an error code
            // included, keeps the loop going until a poll finds more than 10 s have passed since
            // the start.
            DateTime Timer = DateTime.Now;
            while (BGDC_IsAdapterReadyForUse(0) != ADAPTER_READY)
            {
                if (DateTime.Now > Timer.Add(new TimeSpan(0, 0, 0, 0, LOAD_FW_TIMEOUT)))
                {
                    UninitializeAdapter();
                    return ADAPTER_LOAD_FW_TIMED_OUT;
                }
            }

            // Set only on success, which is the state ConnectAdapter and DisconnectAdapter
            // require.
            m_AdapterInitialized = true;
            return (Int32)SysalixEventCode.SYSALIX_OK;
        }

        /// <summary>
        /// Unloads the driver before freeing the GUID handle so no callback can read the pinned
        /// string after it is released. Free throws if InitializeAdapter never allocated the
        /// handle, or failed and freed it already.
        /// </summary>
        public void UninitializeAdapter()
        {
            BGDC_DriverUnload();
            m_AdapterInitialized = false;
            // SortedList.Remove does nothing for a key it does not hold, so this step does not
            // fail on its own.
            InstancesCollection.Remove(m_InstanceGUID);
            m_InstanceGUIDHandle.Free();
            // Setting the event to null drops every subscriber, not only the handler
            // InitializeAdapter added, so callers must subscribe again after the next
            // InitializeAdapter.
            NewLoggerValue = null;
        }

        /// <summary>
        /// Sets token 2 with next token 3 on thread 0, then waits up to LOG_IN_TIMEOUT for the
        /// login. Returns SYSALIX_OK, ADAPTER_NOT_INITIALIZED, ADAPTER_LOG_IN_TIMED_OUT, or a
        /// driver code from the token call or from the login poll.
        /// </summary>
        public Int32 ConnectAdapter()
        {
            if (!m_AdapterInitialized)
            {
                return ADAPTER_NOT_INITIALIZED;
            }
            Int32 retVal;
            retVal = BGDC_SetToken(0, 2, 3);
            if (retVal != (Int32)SysalixEventCode.SYSALIX_OK)
            {
                return retVal;
            }

            // check if we are already logged in, otherwise the return value of BGDC_IsAdapterLoggedIn could show a wrong status
            retVal = BGDC_IsAdapterLoggedIn(0);
            // The values 0 and 1 are login states; anything larger is a driver error code and is
            // returned as it stands.
            if (retVal > ADAPTER_LOGGED_IN)
            {
                return retVal;
            }
            DateTime Timer = DateTime.Now;
            // Trace: polls that return 0, 0 and then 1 end the loop, and the method returns
            // SYSALIX_OK; a poll that returns 100108 also ends it, and 100108 is returned.
            while (retVal == ADAPTER_NOT_LOGGED_IN)
            {
                if (DateTime.Now > Timer.Add(new TimeSpan(0, 0, 0, 0, LOG_IN_TIMEOUT)))
                {
                    return ADAPTER_LOG_IN_TIMED_OUT;
                }
                retVal = BGDC_IsAdapterLoggedIn(0);
            }
            // An error code from the poll also ends the loop and is passed back to the caller.
            return retVal > ADAPTER_LOGGED_IN ? retVal : (Int32)SysalixEventCode.SYSALIX_OK;
        }

        /// <summary>
        /// Sets token 31 with next token 31, then waits for the adapter to leave the logged-in
        /// state; each of the two waits is bounded by LOG_IN_TIMEOUT and ends with
        /// ADAPTER_LOG_OUT_TIMED_OUT when exceeded.
        /// </summary>
        public Int32 DisconnectAdapter()
        {
            DateTime Timer  = DateTime.Now;

            if (!m_AdapterInitialized)
            {
                return ADAPTER_NOT_INITIALIZED;
            }

            BGDC_AcyclicCommunicationStatus(0);

            Timer = DateTime.Now;
            Int32 retVal = BGDC_SetToken(0, 31, 31);
            // The token call is repeated with no pause until it returns SYSALIX_OK, so a failing
            // code from it never reaches the caller; only the timeout ends this loop early.
            while ( retVal != (Int32)SysalixEventCode.SYSALIX_OK )
            {
                if (DateTime.Now > Timer.Add(new TimeSpan(0, 0, 0, 0, LOG_IN_TIMEOUT)))
                {
                    return ADAPTER_LOG_OUT_TIMED_OUT;
                }
                retVal = BGDC_SetToken(0, 31, 31);
            }

            // The timer restarts here, so the two waits together can last about 20 s.
            Timer = DateTime.Now;
            retVal = BGDC_IsAdapterLoggedIn(0);
            // An error code from IsAdapterLoggedIn also ends this loop and is passed back to the
            // caller.
            while (retVal == ADAPTER_LOGGED_IN)
            {
                if (DateTime.Now > Timer.Add(new TimeSpan(0, 0, 0, 0, LOG_IN_TIMEOUT)))
                {
                    return ADAPTER_LOG_OUT_TIMED_OUT;
                }
                retVal = BGDC_IsAdapterLoggedIn(0);
            }
            return retVal > ADAPTER_LOGGED_IN ? retVal : (Int32)SysalixEventCode.SYSALIX_OK;
        }

        /// <summary>
        /// Copies the payload into a fixed 128-byte buffer, fills TAcyclicRequest and sends it on
        /// thread 0 with the shared acyclic callback and this object's GUID pointer. The answer
        /// arrives later through AcyclicCallback and the AcyclicResponse event. InitializeAdapter
        /// must run first, because AddrOfPinnedObject needs an allocated handle.
        /// </summary>
        public Int32 AcyclicRequest(TAcyclicRequestType type, Int32 objectNo, Int32 subNo, Int32 controlByte, Int32 noOfBytes, Byte[] communicationData)
        {
            Int32 retVal;
            TAcyclicRequest request;
            Byte[] data = new Byte[MAX_SIZE_OF_ACYCLIC_DATA];
            // noOfBytes must not exceed 128 or communicationData.Length, or the copy throws
            // IndexOutOfRangeException; with noOfBytes 0 the loop is skipped, and
            // communicationData may then be null.
            for (int i = 0; i < noOfBytes; ++i)
            {
                data[i] = communicationData[i];
            }

            request.type = type;
            request.objectNo = objectNo;
            request.subNo = subNo;
            request.controlByte = controlByte;
            request.dataCount = noOfBytes;
            request.data = data;

            // Both branches send the same request; the first one also pins the caller's array for
            // the duration of the send and releases the pin as soon as the call returns.
            if (noOfBytes > 0)
            {
                m_communicationDataHandle = GCHandle.Alloc(communicationData, GCHandleType.Pinned);
                retVal = BGDC_SendAcyclicRequest(0, ref request, m_AcyclicRequestCallback, m_InstanceGUIDHandle.AddrOfPinnedObject());
                m_communicationDataHandle.Free();
            }
            else
            {
                retVal = BGDC_SendAcyclicRequest( 0, ref request, m_AcyclicRequestCallback, m_InstanceGUIDHandle.AddrOfPinnedObject() );
            }

            // This is the driver's immediate result for the send; the response data comes only
            // through the AcyclicResponse event.
            return retVal;
        }

        public Boolean AcyclicOperationPending()
        {
            // Example: a status word of 0x00A2 has bit 0x0080 set, so this returns true.
            ushort uRetVal = BGDC_AcyclicCommunicationStatus(0);
            // The same pending bit that GetCommunicationStatus reads for AcyclicOperationPending.
            if ((uRetVal & 0x0080) == 0x0080)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Mask map: 0x0001 no valid USB handle, 0x0004 firmware download done, 0x0008 download
        /// failed, 0x0010 connected, 0x0020 logged in, 0x0080 token update, 0x0100 cold start,
        /// 0x0200 timestamp; bits 0x0002 and 0x0040 are not read.
        /// </summary>
        public TConnectionStatus GetConnectionStatus()
        {
            // Every flag is assigned in both branches because a local struct must have all of its
            // fields set before it can be returned.
            TConnectionStatus status;

            // Example: a word of 0x0034 sets AdapterConnected, FwDwnlDone and AdapterLoggedIn and
            // clears the other five flags.
            ushort uRetVal = BGDC_ConnectionStatus(0);
            if( ( uRetVal & 0x0010 ) == 0x0010 )
            {
                status.AdapterConnected = true;
            }
            else
            {
                status.AdapterConnected = false;
            }
            
            if( ( uRetVal & 0x0004 ) == 0x0004 )
            {
                status.FwDwnlDone = true;
            }
            else
            {
                status.FwDwnlDone = false;
            }

            if( ( uRetVal & 0x0008 ) == 0x0008 )
            {
                status.FwDwnlFailed = true;
            }
            else
            {
                status.FwDwnlFailed = false;
            }

            if ((uRetVal & 0x0020) == 0x0020)
            {
                status.AdapterLoggedIn = true;
            }
            else
            {
                status.AdapterLoggedIn = false;
            }

            if ((uRetVal & 0x0001) == 0x0001)
            {
                status.UnableToGetAValidUSBHandle = true;
            }
            else
            {
                status.UnableToGetAValidUSBHandle = false;
            }

            if ((uRetVal & 0x0080) == 0x0080)
            {
                status.UpdateTokenSetting = true;
            }
            else
            {
                status.UpdateTokenSetting = false;
            }

            if ((uRetVal & 0x0100) == 0x0100)
            {
                status.ForceColdstart = true;
            }
            else
            {
                status.ForceColdstart = false;
            }

            if ((uRetVal & 0x0200) == 0x0200)
            {
                status.SetAdapterTimestamp = true;
            }
            else
            {
                status.SetAdapterTimestamp = false;
            }

            return status;
        }

        /// <summary>
        /// Uses bits 0x0001, 0x0002, 0x0004, 0x0020, 0x0040 and 0x0080 of the acyclic status word;
        /// bits 0x0008 and 0x0010 are not mapped to any flag.
        /// </summary>
        public TCommunicationStatus GetCommunicationStatus()
        {
            TCommunicationStatus status;

            // Example: 0x00A2 gives StartStandardRequest, WaitResponse and AcyclicOperationPending
            // true and the other three flags false.
            ushort uRetVal = BGDC_AcyclicCommunicationStatus(0);

            if ((uRetVal & 0x0001) == 0x0001)
            {
                status.ExecuteBroadcast = true;
            }
            else
            {
                status.ExecuteBroadcast = false;
            }

            if ((uRetVal & 0x0002) == 0x0002)
            {
                status.StartStandardRequest = true;
            }
            else
            {
                status.StartStandardRequest = false;
            }

            if ((uRetVal & 0x0004) == 0x0004)
            {
                status.ExecuteStandardRequest = true;
            }
            else
            {
                status.ExecuteStandardRequest = false;
            }

            if ((uRetVal & 0x0020) == 0x0020)
            {
                status.WaitResponse = true;
            }
            else
            {
                status.WaitResponse = false;
            }

            if ((uRetVal & 0x0040) == 0x0040)
            {
                status.WaitDelayedResponse = true;
            }
            else
            {
                status.WaitDelayedResponse = false;
            }

            if ((uRetVal & 0x0080) == 0x0080)
            {
                status.AcyclicOperationPending = true;
            }
            else
            {
                status.AcyclicOperationPending = false;
            }
            return status;
        }

        public string GetAdapterFirmwareVersion()
        {
            // As in the constructor, the builder is the writable buffer the driver fills, and its
            // initial content is replaced by the firmware text.
            StringBuilder FirmwareVersion = new StringBuilder("123456");
 
            Int32 returnValue = BGDC_AdapterFirmwareVersion( 0, FirmwareVersion);

            // Any code other than SYSALIX_OK gives an empty string, and the code itself is not
            // passed back.
            if( returnValue == (Int32)SysalixEventCode.SYSALIX_OK )
            {
                return FirmwareVersion.ToString();
            }
            else
            {
                return "";
            }
        }

        private string GetInstallationPath()
        {
            System.Uri uriRootBinDir;
            Assembly declaringAssembly = MethodBase.GetCurrentMethod().DeclaringType.Assembly;
            uriRootBinDir = new System.Uri(declaringAssembly.CodeBase);

            return System.IO.Path.GetDirectoryName(uriRootBinDir.LocalPath);
        }

        public event NewLoggerValueEvent NewLoggerValue;
        /// <summary>
        /// Protected and virtual so a derived class can intercept logger events before, or instead
        /// of, the subscribers.
        /// </summary>
        protected virtual void OnNewLoggerValue(LoggerEventArgs e)
        {
            if (NewLoggerValue != null)
            {
                NewLoggerValue(this, e);
            }
        }

        /// <summary>
        /// Subscribed by InitializeAdapter; its body is empty, so it adds no behavior of its own.
        /// </summary>
        public void OnNewLoggerValueEventHandler(object sender, LoggerEventArgs e)
        {
        }

        /// <summary>
        /// Raised from AcyclicCallback with the response the driver delivered for a request sent by
        /// AcyclicRequest.
        /// </summary>
        public event AcyclicResponseEvent AcyclicResponse;
        protected virtual void OnAcyclicResponse(AcyclicResponseEventArgs e)
        {
            if (AcyclicResponse != null)
            {
                AcyclicResponse(this, e);
            }
        }

        /// <summary>
        /// Static, so the one shared delegate serves every object; the event arrives as a marshaled
        /// managed copy, which LoggerEventArgs then stores.
        /// </summary>
        static void LoggerCallback(System.IntPtr pt2Object, ref SysalixEvent log)
        {
            // The pointer is the pinned GUID passed at driver load or with the request. IndexOfKey
            // returns -1 for an instance no longer in InstancesCollection; events after
            // UninitializeAdapter or a failed InitializeAdapter are dropped.
            String instanceGUID = Marshal.PtrToStringUni(pt2Object);
            Int32 instanceIndex = InstancesCollection.IndexOfKey(instanceGUID);
            if (instanceIndex < 0) return;
            CGDCComm mySYSALIXComm = (CGDCComm)InstancesCollection.GetByIndex(instanceIndex);

            mySYSALIXComm.OnNewLoggerValue(new LoggerEventArgs(log));
        }

        /// <summary>
        /// Resolves the object from the GUID pointer the same way LoggerCallback does and forwards
        /// the response; the index argument is not passed on to subscribers.
        /// </summary>
        static void AcyclicCallback(System.IntPtr pt2Object, Int32 index, ref TAcyclicResponse response)
        {
            String instanceGUID = Marshal.PtrToStringUni(pt2Object);
            Int32 instanceIndex = InstancesCollection.IndexOfKey(instanceGUID);
            CGDCComm mySYSALIXComm = (CGDCComm)InstancesCollection.GetByIndex(instanceIndex);

            mySYSALIXComm.OnAcyclicResponse(new AcyclicResponseEventArgs(response));
        }

        /// <summary>
        /// Write-only: the count goes straight to the driver as a setting for the whole driver and
        /// cannot be read back through this class.
        /// </summary>
        public Int32 AcyclicRetries
        {
            set
            {
                BGDC_SetAcyclicParameter(value);
            }
        }
    }
}
