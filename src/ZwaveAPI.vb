' Drives a Z-Wave controller over one of three links: a COM port or FT_ USB device, a TCP
' connection, or a USB HID device. Requests go out in serial API framing: SOF, length, type,
' function ID, payload and an XOR checksum. They are queued in TransmitQ and written by a
' background receive thread. That thread also parses incoming bytes in ProcessByte, acknowledges
' each complete frame and routes it through ProcessFrame. The handlers update the node table,
' controller identity and replication state, or pass device reports to util.gZwave. Callers block
' in SendData on one shared set of ResponseReceived and ResponseStatus flags, so only one request
' is tracked at a time, and Init must run first to build the queues and start the thread.
Imports System.Threading
Imports System.IO.Ports
Imports System.Text
Imports System.Net.Sockets
Imports System.Net
''' <summary>
''' Deriving from MarshalByRefObject lets other application domains hold a proxy to one live
''' instance instead of a copy; SendData also finds other instances of this class in
''' util.gZwaveRemoteCol and forwards requests to them.
''' </summary>
<Serializable()> Public Class ZwaveAPI
    Inherits MarshalByRefObject
    ''' <summary>
    ''' Set True only at the end of an Init that reached the controller and read a nonzero
    ''' InterfaceVersion; ShutDown sets it back to False.
    ''' </summary>
    Public Initialized As Boolean
    Public gSelectedZwaveInterface As String
    Public gCOMPort As Integer
    ''' <summary>
    ''' Filled from byte 5 of an add-node callback when the status reaches
    ''' ADD_NODE_STATUS_PROTOCOL_DONE, and from a controller-change callback whose status byte is 5.
    ''' </summary>
    Public LastNodeIDAdded As Integer
    ''' <summary>
    ''' Opened by the Ethernet receive loop, which replaces both client and zstream when the
    ''' connection drops; ProcessByte writes its ACK bytes through zstream on that link.
    ''' </summary>
    Dim client As TcpClient
    Dim zstream As NetworkStream
    Public gEthernetPort As Integer
    Public gIPAddress As String
    ''' <summary>
    ''' Chooses both the receive loop that RThreadProc runs and the path ProcessByte uses to write
    ''' ACKs; Init sets it before calling ShutDown, so ShutDown closes resources for the new type
    ''' rather than the old one.
    ''' </summary>
    Private gInterfaceType As ZwaveInterfaceType
    Private Const NET_RS232 = False
    ''' <summary>
    ''' Set True when SendData gives up after its second ACK timeout and cleared as soon as any
    ''' later send sees an ACK or NAK, so it reflects only the most recent send.
    ''' </summary>
    Public NotGettingAcks As Boolean
    ''' <summary>
    ''' Built as "major.minor" from bytes 3 and 4 of the capabilities response; it stays empty until
    ''' SerialAPICapabilities has been answered, which Init requests only when InterfaceVersion is 4
    ''' or more.
    ''' </summary>
    Public FWVersion As String
    ''' <summary>
    ''' Passed to Init; the port argument is read as a TCP port for BOCA_ETHERNET and as ComPort for
    ''' the other two types.
    ''' </summary>
    Public Enum ZwaveInterfaceType As Integer
        COMPORT_USB = 1
        BOCA_ETHERNET = 2
        USB_HID = 3
    End Enum

    ''' <summary>
    ''' Numbered 0 to 8 by position; ProcessFrame stores byte 4 of both the add-node and the
    ''' remove-node callbacks into AddNodeStatus with these values, so removal reuses the add
    ''' statuses.
    ''' </summary>
    Public Enum new_node_status_values As Integer
        ADD_NODE_STATUS_STARTING = 0
        ADD_NODE_STATUS_LEARN_READY
        ADD_NODE_STATUS_NODE_FOUND
        ADD_NODE_STATUS_ADDING_NODE
        ADD_NODE_STATUS_ADDING_CONTROLLER
        ADD_NODE_STATUS_PROTOCOL_DONE
        ADD_NODE_STATUS_DONE
        ADD_NODE_STATUS_FAILED
        ADD_NODE_STATUS_ABORTED
    End Enum

    ''' <summary>
    ''' Mode byte for the add and remove requests, numbered from 1: ADD_NODE_ANY is 1 and
    ''' ADD_NODE_STOP is 5.
    ''' </summary>
    Public Enum new_node_values As Integer
        ADD_NODE_ANY = 1
        ADD_NODE_CONTROLLER
        ADD_NODE_SLAVE
        ADD_NODE_EXISTING
        ADD_NODE_STOP
        ADD_NODE_STOP_FAILED
    End Enum

    ''' <summary>
    ''' Mode byte for FUNC_ID_ZW_NEW_CONTROLLER, numbered from 1, so NEW_CTRL_STATE_SEND is 1,
    ''' RECEIVE is 2 and ABORT is 5.
    ''' </summary>
    Public Enum new_controller_values As Integer
        NEW_CTRL_STATE_SEND = 1
        NEW_CTRL_STATE_RECEIVE
        NEW_CTRL_STATE_STOP_OK
        NEW_CTRL_STATE_STOP_FAIL
        NEW_CTRL_STATE_ABORT
        NEW_CTRL_STATE_CHANGE
        NEW_CTRL_STATE_DELETE
        NEW_CTRL_STATE_MAKE_NEW
    End Enum

    ''' <summary>
    ''' ApplicationCommandHandler selects its branch on the class byte at frame(6), compared against
    ''' these values; COMMAND_CLASS_UNKNOWN is above 255, so no received byte can equal it.
    ''' </summary>
    Public Enum command_classes As Integer
        COMMAND_CLASS_NO_OPERATION = &H0
        COMMAND_CLASS_BASIC = &H20
        COMMAND_CLASS_CONTROLLER_REPLICATION = &H21
        COMMAND_CLASS_APPLICATION_STATUS = &H22
        COMMAND_CLASS_SWITCH_BINARY = &H25
        COMMAND_CLASS_SWITCH_MULTILEVEL = &H26
        COMMAND_CLASS_SWITCH_ALL = &H27
        COMMAND_CLASS_SWITCH_TOGGLE_BINARY = &H28
        COMMAND_CLASS_SWITCH_TOGGLE_MULTILEVEL = &H29
        COMMAND_CLASS_CHIMNEY_FAN = &H2A
        COMMAND_CLASS_SCENE_ACTIVATION = &H2B
        COMMAND_CLASS_SCENE_ACTUATOR_CONF = &H2C
        COMMAND_CLASS_SCENE_CONTROLLER_CONF = &H2D
        COMMAND_CLASS_SENSOR_BINARY = &H30
        COMMAND_CLASS_SENSOR_MULTILEVEL = &H31
        COMMAND_CLASS_METER_PULSE = &H35
        COMMAND_CLASS_THERMOSTAT_HEATING = &H38
        COMMAND_CLASS_THERMOSTAT_MODE = &H40
        COMMAND_CLASS_THERMOSTAT_OPERATING_STATE = &H42
        COMMAND_CLASS_THERMOSTAT_SETPOINT = &H43
        COMMAND_CLASS_THERMOSTAT_FAN_MODE = &H44
        COMMAND_CLASS_THERMOSTAT_FAN_STATE = &H45
        COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE = &H46
        COMMAND_CLASS_BASIC_WINDOW_COVERING = &H50
        COMMAND_CLASS_MTP_WINDOW_COVERING = &H51
        COMMAND_CLASS_MULTI_INSTANCE = &H60
        COMMAND_CLASS_DISPLAY = &H61
        COMMAND_CLASS_GARAGE_DOOR = &H64
        COMMAND_CLASS_CONFIGURATION = &H70
        COMMAND_CLASS_ALARM = &H71
        COMMAND_CLASS_MANUFACTURER_SPECIFIC = &H72
        COMMAND_CLASS_POWERLEVEL = &H73
        COMMAND_CLASS_PROTECTION = &H75
        COMMAND_CLASS_LOCK = &H76
        COMMAND_CLASS_NODE_NAMING = &H77
        COMMAND_CLASS_BATTERY = &H80
        COMMAND_CLASS_CLOCK = &H81
        COMMAND_CLASS_HAIL = &H82
        COMMAND_CLASS_NETWORK_STAT = &H83
        COMMAND_CLASS_WAKE_UP = &H84
        COMMAND_CLASS_ASSOCIATION = &H85
        COMMAND_CLASS_VERSION = &H86
        COMMAND_CLASS_INDICATOR = &H87
        COMMAND_CLASS_PROPRIETARY = &H88
        COMMAND_CLASS_LANGUAGE = &H89
        COMMAND_CLASS_MULTI_CMD = &H8F
        COMMAND_CLASS_ENERGY_PRODUCTION = &H90
        COMMAND_CLASS_MANUFACTURER_PROPRIETARY = &H91
        COMMAND_CLASS_SCREEN_MD = &H92
        COMMAND_CLASS_SCREEN_ATTRIBUTES = &H93
        COMMAND_CLASS_SIMPLE_AV_CONTROL = &H94
        COMMAND_CLASS_MARK = &HEF
        COMMAND_CLASS_NON_INTEROPERABLE = &HF0
        COMMAND_CLASS_UNKNOWN = &HFFF
    End Enum

    ''' <summary>
    ''' ProcessInitData picks SECONDARY when bit &amp;H4 of the controller capability byte is set,
    ''' and PRIMARY otherwise.
    ''' </summary>
    Public Enum controller_mode_values As Integer
        CONTROLLER_PRIMARY = 1
        CONTROLLER_SECONDARY
    End Enum

    Public Enum learn_mode_values As Integer
        LEARN_MODE_OFF = 0
        LEARN_MODE_ON
    End Enum

    ''' <summary>
    ''' Bit flags that SendFrame places after the payload; DEFAULT_SEND_OPTIONS is ACK plus
    ''' AUTO_ROUTE, 1 + 4 = 5.
    ''' </summary>
    Public Enum transmit_options_values As Integer
        TRANSMT_OPTION_ACK = &H1
        TRANSMIT_OPTION_LOW_POWER = &H2
        TRANSMIT_OPTION_AUTO_ROUTE = &H4
        TRANSMIT_OPTION_FORCE_ROUTE = &H8
        DEFAULT_SEND_OPTIONS = TRANSMT_OPTION_ACK + TRANSMIT_OPTION_AUTO_ROUTE
        TRANSMIT_OPTION_NO_ROUTE = &H10
    End Enum

    ''' <summary>
    ''' Values for m_replicationStatus; numbering restarts at 6 for ABORT, so STARTED is 7 and
    ''' NOT_STARTED is 8, and again at 90 for the application info steps.
    ''' </summary>
    Public Enum replication_status_values As Integer
        REPLICATION_ERROR = 0
        REPLICATION_DONE
        REPLICATION_LEARNED
        REPLICATION_ABORT = 6
        REPLICATION_STARTED
        REPLICATION_NOT_STARTED
        REPLICATION_SEND_APP_INFO = 90
        REPLICATION_RCV_APP_INFO
        REPLICATION_APP_INFO_COMPLETE
    End Enum

    Public Enum reset_status_values As Integer
        NOT_RESET = 0
        RESET_COMPLETE
    End Enum

    ''' <summary>
    ''' Stored in node_info.nodetype_generic and written out as plain numbers by GetNodeList and
    ''' SaveNodeInfoToFile; for example NODE_TYPE_SWITCH_BINARY appears as 16.
    ''' </summary>
    Public Enum GenericNodeTypes As Integer
        NODE_TYPE_GENERIC_CONTROLLER = &H1
        NODE_TYPE_STATIC_CONTROLLER = &H2
        GENERIC_TYPE_THERMOSTAT_CONTROLLER = &H8
        NODE_TYPE_SWITCH_BINARY = &H10
        NODE_TYPE_SWITCH_MULTILEVEL = &H11
        GENERIC_TYPE_SWITCH_REMOTE = &H12
        NODE_TYPE_SENSOR_BINARY = &H20
        NODE_TYPE_SENSOR_MULTILEVEL = &H21
        NODE_TYPE_METER_PULSE = &H30
        NODE_TYPE_ENTRY_CONTROL = &H40
    End Enum
    Public Enum ALL_SWITCH_MODES As Integer
        EXCLUDE_FROM_OFF = &H0
        EXCLUDE_FROM_ON = &H1
        EXCLUDE_FROM_ALL = &H2
        INCLUDE_ALL = &HFF
    End Enum
    Public Enum lib_types As Integer
        ZW_LIB_CONTROLLER_STATIC = &H1
        ZW_LIB_CONTROLLER = &H2
        ZW_LIB_SLAVE_ENHANCED = &H3
        ZW_LIB_SLAVE = &H4
        ZW_LIB_INSTALLER = &H5
        ZW_LIB_SLAVE_ROUTING = &H6
        ZW_LIB_CONTROLLER_BRIDGE = &H7
        ZW_LIB_DUT = &H8
    End Enum
    ''' <summary>
    ''' Filled from the capabilities response: ManufacID holds two hex bytes, while the product type
    ''' and ID hold two decimal bytes, each padded to at least two characters.
    ''' </summary>
    Public ManufacID, ManufacProdType, ManufacProdID As String
    '*****************************************************************************
    ' Z-Wave MSG header
    '*****************************************************************************
    Private Const REQUEST As Byte = &H0
    ''' <summary>
    ''' Passed as the level argument to util.gZwave.NodeLevelChange when a node sends a HAIL
    ''' command, in place of a real level.
    ''' </summary>
    Public Const POLL_FOR_LEVEL As Integer = -1

    '*****************************************************************************
    '
    ' Serial API Function Identifiers
    ' --------------------------------
    '
    ' Used to identify the functionality within the frame.
    '
    '*****************************************************************************
    Private Const FUNC_ID_SERIAL_API_GET_INIT_DATA As Byte = &H2
    Private Const FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION As Byte = &H3
    Private Const FUNC_ID_APPLICATION_COMMAND_HANDLER As Byte = &H4
    Private Const FUNC_ID_SERIAL_API_GET_CAPABILITIES As Byte = &H7
    Private Const FUNC_ID_SERIAL_API_SOFT_RESET As Byte = &H8
    ''' <summary>
    ''' The same function ID comes back twice per send: once as a type 1 response, which is only
    ''' logged, and later as a type 0 callback whose byte 4 becomes ResponseStatus for SendData.
    ''' </summary>
    Private Const FUNC_ID_ZW_SEND_DATA As Byte = &H13
    Private Const FUNC_ID_ZW_SEND_DATA_MULTI As Byte = &H14
    Private Const FUNC_ID_ZW_GET_VERSION As Byte = &H15

    Private Const FUNC_ID_MEMORY_GET_ID As Byte = &H20
    Private Const FUNC_ID_ZW_SET_LEARN_NODE_STATE As Byte = &H40
    Private Const FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO As Byte = &H41
    Private Const FUNC_ID_ZW_SET_DEFAULT As Byte = &H42
    Private Const FUNC_ID_ZW_NEW_CONTROLLER As Byte = &H43
    Private Const FUNC_ID_ZW_REPLICATION_COMMAND_COMPLETE As Byte = &H44
    Private Const FUNC_ID_ZW_REPLICATION_SEND_DATA As Byte = &H45
    Private Const FUNC_ID_ZW_ASSIGN_RETURN_ROUTE As Byte = &H46
    Private Const FUNC_ID_ZW_DELETE_RETURN_ROUTE As Byte = &H47
    Private Const FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE As Byte = &H48
    Private Const FUNC_ID_APPLICATION_CONTROLLER_UPDATE As Byte = &H49
    Private Const FUNC_ID_ZW_ADD_NODE_TO_NETWORK As Byte = &H4A
    Private Const FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK As Byte = &H4B
    Private Const FUNC_ID_ZW_CONTROLLER_CHANGE As Byte = &H4D
    Private Const FUNC_ID_ZW_SET_LEARN_MODE As Byte = &H50

    Private Const FUNC_ID_ZW_REQUEST_NODE_INFO As Byte = &H60
    Private Const FUNC_ID_ZW_REMOVE_FAILED_NODE_ID As Byte = &H61
    Private Const FUNC_ID_GET_ROUTING_TABLE_LINE As Byte = &H80
    Private Const FUNC_ID_STORE_NODE_INFO As Byte = &H83
    Private Const FUNC_ID_STORE_HOME_ID As Byte = &H84

    Private Const FUNC_ID_ENABLE_WATCHDOG As Byte = &HB6

    ''' <summary>
    ''' The SET, GET and REPORT values 1, 2 and 3 are the same for the binary switch, multilevel
    ''' switch and lock constants below, which is why ApplicationCommandHandler handles those
    ''' classes together with BASIC.
    ''' </summary>
    Private Const BASIC_SET As Byte = &H1
    Private Const BASIC_GET As Byte = &H2
    Private Const BASIC_REPORT As Byte = &H3
    Private Const BASIC_ON As Byte = &HFF
    Private Const BASIC_OFF As Byte = &H0


    Private Const SWITCH_BINARY_SET As Byte = &H1
    Private Const SWITCH_BINARY_GET As Byte = &H2
    Private Const SWITCH_BINARY_REPORT As Byte = &H3

    Private Const SWITCH_MULTILEVEL_SET As Byte = &H1
    Public Const SWITCH_MULTILEVEL_GET As Byte = &H2
    Private Const SWITCH_MULTILEVEL_REPORT As Byte = &H3
    Public Const SWITCH_MULTILEVEL_START_LEVEL_CHANGE As Byte = &H4
    Private Const SWITCH_MULTILEVEL_STOP_LEVEL_CHANGE As Byte = &H5
    Private Const SWITCH_MULTILEVEL_ROLL_OVER_BIT As Byte = &H80
    Private Const SWITCH_MULTILEVEL_DOWN_BIT As Byte = &H40
    ''' <summary>
    ''' The two level-change bits ORed together give &amp;HC0.
    ''' </summary>
    Private Const SWITCH_MULTILEVEL_LEVEL_CHANGE_MASK As Byte = SWITCH_MULTILEVEL_ROLL_OVER_BIT Or SWITCH_MULTILEVEL_DOWN_BIT

    Private Const SWITCH_ALL_SET As Byte = &H1
    Private Const SWITCH_ALL_GET As Byte = &H2
    Private Const SWITCH_ALL_REPORT As Byte = &H3
    Private Const SWITCH_ALL_ON As Byte = &H4
    Private Const SWITCH_ALL_OFF As Byte = &H5
    Private Const ALL_ON_PROTECT_OFF As Byte = &HFF
    Private Const ALL_ON_PROTECT_ON As Byte = &H0

    Private Const SENSOR_BINARY_GET As Byte = &H2
    Private Const SENSOR_BINARY_REPORT As Byte = &H3

    Public Const SENSOR_MULTILEVEL_GET As Byte = &H4

    Private Const SENSOR_MULTILEVEL_REPORT As Byte = &H5

    ''' <summary>
    ''' These masks split one sensor report byte; for example &amp;H22 gives precision (&amp;H22 And
    ''' &amp;HE0) &gt;&gt; 5 = 1, scale (&amp;H22 And &amp;H18) &gt;&gt; 3 = 0 and size &amp;H22 And
    ''' &amp;H7 = 2.
    ''' </summary>
    Private Const SENSOR_MULTILEVEL_PRECISION_MASK As Byte = &HE0
    Private Const SENSOR_MULTILEVEL_SCALE_MASK As Byte = &H18
    Private Const SENSOR_MULTILEVEL_SIZE_MASK As Byte = &H7

    Private Const SENSOR_MULTILEVEL_PRECISION_SHIFT As Byte = &H5
    Private Const SENSOR_MULTILEVEL_SCALE_SHIFT As Byte = &H3

    Private Const SENSOR_TYPE_TEMPERATURE_SCALE_C As Byte = &H0
    Private Const SENSOR_TYPE_TEMPERATURE_SCALE_F As Byte = &H1

    Private Const SENSOR_TYPE_TEMPERATURE As Byte = &H1

    Private Const METER_PULSE_GET As Byte = &H4
    Private Const METER_PULSE_REPORT As Byte = &H5

    Private Const MULTI_INSTANCE_GET As Byte = &H4
    Private Const MULTI_INSTANCE_REPORT As Byte = &H5
    Private Const MULTI_INSTANCE_CMD_ENCAP As Byte = &H6

    Private Const CONFIGURATION_SET As Byte = &H4
    Private Const CONFIGURATION_GET As Byte = &H5
    Private Const CONFIGURATION_REPORT As Byte = &H6
    Private Const CONFIGURATION_SIZE_MASK As Byte = &H7

    Private Const ALARM_GET As Byte = &H4
    Private Const ALARM_REPORT As Byte = &H5

    Private Const MANUFACTURER_SPECIFIC_GET As Byte = &H4
    Private Const MANUFACTURER_SPECIFIC_REPORT As Byte = &H5

    Private Const POWERLEVEL_SET As Byte = &H1
    Private Const POWERLEVEL_GET As Byte = &H2
    Private Const POWERLEVEL_REPORT As Byte = &H3
    Private Const POWERLEVEL_TEST_NODE_SET As Byte = &H4
    Private Const POWERLEVEL_TEST_NODE_GET As Byte = &H5
    Private Const POWERLEVEL_TEST_NODE_REPORT As Byte = &H6

    Private Const ZW_TEST_FAILED As Byte = &H0
    Private Const ZW_TEST_SUCCES As Byte = &H1
    Private Const ZW_TEST_INPROGRESS As Byte = &H2

    Private Const ZW_TEST_NOT_A_NODEID As Byte = &H0
    Private Const PROTECTION_SET As Byte = &H1
    Private Const PROTECTION_GET As Byte = &H2
    Private Const PROTECTION_REPORT As Byte = &H3

    Private Const PROTECTION_OFF As Byte = &H0
    Private Const PROTECTION_CHILDPROTECT As Byte = &H1


    Private Const LOCK_SET As Byte = &H1
    Private Const LOCK_GET As Byte = &H2
    Private Const LOCK_REPORT As Byte = &H3
    Private Const LOCK_ON As Byte = &H1
    Private Const LOCK_OFF As Byte = &H0

    Private Const BATTERY_GET As Byte = &H2
    Private Const BATTERY_REPORT As Byte = &H3

    Private Const CLOCK_SET As Byte = &H4
    Private Const CLOCK_GET As Byte = &H5
    Private Const CLOCK_REPORT As Byte = &H6
    ''' <summary>
    ''' With these masks a clock byte of &amp;HA5 splits into weekday (&amp;HA5 And &amp;HE0)
    ''' &gt;&gt; 5 = 5 and hour &amp;HA5 And &amp;H1F = 5.
    ''' </summary>
    Private Const CLOCK_WEEKDAY_MASK As Byte = &HE0
    Private Const CLOCK_WEEKDAY_SHIFT As Byte = &H5
    Private Const CLOCK_HOUR_MASK As Byte = &H1F

    Private Const WAKE_UP_INTERVAL_SET As Byte = &H4
    Private Const WAKE_UP_INTERVAL_GET As Byte = &H5
    Private Const WAKE_UP_INTERVAL_REPORT As Byte = &H6
    Private Const WAKE_UP_NOTIFICATION As Byte = &H7
    Private Const WAKE_UP_NO_MORE_INFORMATION As Byte = &H8

    Private Const CTRL_REPLICATION_TRANSFER_GROUP As Byte = &H31 '49
    Private Const CTRL_REPLICATION_TRANSFER_GROUP_NAME As Byte = &H32 '50
    Private Const CTRL_REPLICATION_TRANSFER_SCENE As Byte = &H33 '51
    Private Const CTRL_REPLICATION_TRANSFER_SCENE_NAME As Byte = &H34 '52
    Private Const CTRL_REPLICATION_NAME_MAX_TXT_LEN As Byte = &HC '12 chars

    Private Const ASSOCIATION_SET As Byte = &H1
    Private Const ASSOCIATION_GET As Byte = &H2
    Private Const ASSOCIATION_REPORT As Byte = &H3
    Private Const ASSOCIATION_REMOVE As Byte = &H4
    Public Const ASSOCIATION_GROUPINGS_GET As Byte = &H5
    Public Const ASSOCIATION_GROUPINGS_REPORT As Byte = &H6

    Private Const SWITCHED_ON As Byte = &HFF
    Private Const SWITCHED_OFF As Byte = &H0

    ''' <summary>
    ''' Created and connected by the HID receive loop; ProcessByte writes ACKs through it when the
    ''' interface type is USB_HID.
    ''' </summary>
    Dim HidDevice As USBHID.HIDAccess

    ''' <summary>
    ''' One entry per node ID. ProcessInitData sets exists, ProcessNodeInfo sets capability,
    ''' security, reserved and the three type fields, and ProcessControllerUpdate fills
    ''' supported_classes and have_class_info. SendData reads remote_interface, and a nonzero value
    ''' routes the request through the instance whose NodeID equals it.
    ''' </summary>
    Public Structure node_info
        Dim exists As Boolean
        Dim capability As Integer
        Dim security As Integer
        Dim reserved As Integer
        Dim nodetype_basic As Integer
        Dim nodetype_generic As GenericNodeTypes
        Dim nodetype_specific As Integer
        Dim supported_classes() As command_classes
        Dim have_class_info As Boolean
        Dim remote_interface As Integer
    End Structure

    ''' <summary>
    ''' The controller's own node ID, taken from byte 7 of the MEMORY_GET_ID response; GetNodeList
    ''' skips it, IsListening treats it as listening, and SendData matches remote instances against
    ''' it.
    ''' </summary>
    Public NodeID As Integer
    ''' <summary>
    ''' Starts as four spaces and becomes eight hex digits once the MEMORY_GET_ID response has been
    ''' handled.
    ''' </summary>
    Public HomeID As String = Space(4)
    ''' <summary>
    ''' The same four home ID bytes unformatted; SaveNodeInfoToFile writes them as the first line of
    ''' the file.
    ''' </summary>
    Public HomeIDRaw(3) As Byte
    ''' <summary>
    ''' Byte 3 of the init data response; GetInitData clears it first, so Init can read a value of 0
    ''' as "no answer". The values 2 and 4 switch several code paths in this class.
    ''' </summary>
    Public InterfaceVersion As Integer
    '*****************************************************************************
    '
    ' Global variables
    ' -----------------
    '*****************************************************************************
    Public nodes(256) As node_info
    ''' <summary>
    ''' Opened only on the COM-port path, when ComPort is nonzero.
    ''' </summary>
    Private rs232 As ClsSerialPort
    ''' <summary>
    ''' Holds the frame being received: the length byte at index 0, then the bytes that length
    ''' counts, ending with the checksum.
    ''' </summary>
    Private frame_buffer() As Byte
    Private frame_buffer_index As Integer
    ''' <summary>
    ''' FramesQReal and TransmitQReal are the backing queues; Init wraps each with
    ''' Queue.Synchronized, and every access in this class goes through those wrappers.
    ''' </summary>
    Private FramesQReal As New Queue

    Private FramesQ As Queue
    ''' <summary>
    ''' Counts the frame bytes still expected after the length byte.
    ''' </summary>
    Private rcount As Integer

    ''' <summary>
    ''' Written by the receive thread and polled by SendData on the caller's thread; a receive loop
    ''' clears GotAck and GotNak just before each write, so an ACK or NAK seen afterwards belongs to
    ''' that write.
    ''' </summary>
    Private GotAck As Boolean
    Private GotNak As Boolean
    Private GotSOF As Boolean
    Private GotCount As Boolean

    ''' <summary>
    ''' The single receive thread; Init and SendData's recovery path start it, and ShutDown joins
    ''' it.
    ''' </summary>
    Private RThread As Threading.Thread
    ''' <summary>
    ''' Checked by every receive loop. Setting it ends the thread, and SendData restarts the thread
    ''' when it finds the flag set with a nonzero ComPort.
    ''' </summary>
    Private ExitReceiveThread As Boolean

    ''' <summary>
    ''' The handshake for the one request in flight: SendData clears ResponseReceived and
    ''' ResponseStatus and records RequestNodeID and RequestFunctionID; ProcessFrame or its helpers
    ''' set them when the matching response or callback arrives.
    ''' </summary>
    Private ResponseReceived As Boolean
    Private RequestNodeID As Integer
    Private RequestFunctionID As Integer
    Private ResponseStatus As Integer
    ''' <summary>
    ''' Set before a protocol info request because that response carries no node ID; ProcessNodeInfo
    ''' writes into nodes(CurrentNode).
    ''' </summary>
    Private CurrentNode As Integer

    ''' <summary>
    ''' Last level, alarm type or sensor value taken from a report, kept between calls.
    ''' </summary>
    Private ReportLevel As Integer
    ''' <summary>
    ''' 0 selects the FT_ USB driver path in RThreadProcCOMUSB; any other value is the COM port
    ''' number.
    ''' </summary>
    Private ComPort As Integer
    Private LockObj As New Object

    ''' <summary>
    ''' The receive thread reports here: empty while connecting, "ok" once ready, or an error text
    ''' that Init returns to its caller.
    ''' </summary>
    Private PortInitStatus As String
    ''' <summary>
    ''' Byte 4 of the neighbor update callbacks; only the values 34 and 35 end SendData's wait.
    ''' </summary>
    Private NodeNeighborUpdateResponse As Integer
    ''' <summary>
    ''' Byte 4 of the remove-failed-node callback; RemoveFailedNode reports failure when it is 2.
    ''' </summary>
    Private RemoveFailedNodeStatus As Integer

    ''' <summary>
    ''' One pending write; count can be smaller than buf.Length, because Transmit allocates one
    ''' spare element.
    ''' </summary>
    Private Class transmitq_item
        Public buf() As Byte
        Public count As Integer
    End Class
    ''' <summary>
    ''' SerialOut enqueues items on the caller's thread and only the receive loops dequeue and write
    ''' them, so a send made from the receive thread cannot drain.
    ''' </summary>
    Private TransmitQReal As New Queue
    Private TransmitQ As Queue
    ''' <summary>
    ''' Set to STARTING by the add and remove requests and updated from their callbacks, so callers
    ''' can poll it to follow progress.
    ''' </summary>
    Public AddNodeStatus As new_node_status_values
    ''' <summary>
    ''' Node ID reported by a remove-node callback whose status equals ADD_NODE_STATUS_ADDING_NODE.
    ''' </summary>
    Public NodeRemoved As Integer
    ''' <summary>
    ''' True while GetControllerInfo runs; IsListening then reports every node as listening.
    ''' </summary>
    Private GettingControllerInfo As Boolean
    ''' <summary>
    ''' These four collections are replaced by new empty ones each time a replication header with
    ''' the expected format version arrives, and the record handlers add to them.
    ''' </summary>
    Public Cdevices As Collection
    Public CScenes As Collection
    Public CSceneDevices As Collection
    Public CEvents As Collection
    ''' <summary>
    ''' Set by ProcessInitData from the controller capability byte.
    ''' </summary>
    Public m_ControllerMode As controller_mode_values
    Public m_replicationStatus As replication_status_values
    ''' <summary>
    ''' m_reportBuffer holds the last command bytes or routing table line received, and
    ''' m_reportBufferLen says how many are valid; SendProtocolRaw returns the buffer itself.
    ''' </summary>
    Public m_reportBufferLen As Integer
    Public m_reportBuffer() As Byte
    ''' <summary>
    ''' Source node of the last application command; the report branches of
    ''' ApplicationCommandHandler pass it to util.gZwave.
    ''' </summary>
    Public ReportNode As Integer
    ''' <summary>
    ''' SetDefault sets NOT_RESET and ControllerModeProc sets RESET_COMPLETE after the reset
    ''' callback, so callers can poll it.
    ''' </summary>
    Public m_resetstatus As reset_status_values


    ''' <summary>
    ''' GetNodeList ends every entry with ";", so Split yields one extra empty element and UBound
    ''' equals the entry count: "2,16;5,17;" gives UBound 2, and an empty list gives 0.
    ''' </summary>
    Public Function NumberOfNodes() As Integer
        On Error Resume Next

        Dim l() As String = Split(GetNodeList, ";")
        Return UBound(l)
    End Function
    ''' <summary>
    ''' Drops any half-received frame but leaves GotAck and frame_buffer as they are.
    ''' </summary>
    Private Sub Reset()
        rcount = 0
        GotCount = False
        GotSOF = False
        GotNak = False
    End Sub
    ''' <summary>
    ''' Clears only the two flags; the type fields keep old values until ProcessNodeInfo or
    ''' ProcessControllerUpdate overwrite them.
    ''' </summary>
    Private Sub ResetNodes()
        For i = 0 To UBound(nodes)
            nodes(i).exists = False
            nodes(i).have_class_info = False
        Next
    End Sub


    ''' <summary>
    ''' Byte-level state machine run on the receive thread. Outside a frame it watches for ACK, SOF
    ''' and NAK or CAN; after SOF it takes the length byte; then it collects that many bytes,
    ''' acknowledges the frame and queues a copy for ProcessFrame.
    ''' </summary>
    Private Sub ProcessByte(ByVal b As Byte)

        ' Echoes every received byte in hex to the console.
        System.Console.Write("(" & Hex(b) & ")")
        '----------------------------------------------------------------------------
        ' Receive frame
        '----------------------------------------------------------------------------
        'if in frame
        'if got SOF

        Try

            ' Inside a frame: rcount counts down from the length byte, so the frame is complete
            ' when it reaches 0 with the checksum stored last.
            If GotCount Then
                rcount = rcount - 1
                frame_buffer(frame_buffer_index) = b
                frame_buffer_index += 1

                ' Example: SOF then length 3 sized frame_buffer to four slots; the three following
                ' bytes fill slots 1 to 3 and take rcount from 3 to 0.
                If rcount = 0 Then

                    System.Console.WriteLine("Sending Ack")
                    ' The ACK goes out at once on the receive thread, written straight to the link
                    ' rather than through TransmitQ, before the frame is handled.
                    Dim ack(0) As Byte
                    ack(0) = &H6
                    Dim res As Integer

                    Select Case gInterfaceType
                        Case ZwaveInterfaceType.BOCA_ETHERNET
                            zstream.Write(ack, 0, 1)
                            zstream.Flush()
                        Case ZwaveInterfaceType.COMPORT_USB
                            If ComPort = 0 Then
                                FT_Write_Bytes(FT_Handle, ack, 1, res)
                            Else
                                rs232.Write(ack, 0, 1)
                            End If
                        Case ZwaveInterfaceType.USB_HID
                            HidDevice.WriteData(ack, 1)
                    End Select

                    ' The queue gets its own copy, so writes into frame_buffer for the next frame
                    ' cannot change a queued one.
                    Dim fbuf(UBound(frame_buffer)) As Byte
                    frame_buffer.CopyTo(fbuf, 0)
                    FramesQ.Enqueue(fbuf)

                    GotSOF = False
                    GotCount = False
                End If

            ElseIf GotSOF Then
                ' The byte after SOF is the length; frame_buffer is resized to length + 1 slots so
                ' index 0 can keep the length itself.
                rcount = b
                ReDim Preserve frame_buffer(rcount)
                frame_buffer_index = 0
                frame_buffer(frame_buffer_index) = b
                frame_buffer_index += 1
                GotCount = True
            Else
                '----------------------------------------------------------------------------
                ' look for SOF, or end of frame 
                '----------------------------------------------------------------------------
                If b = &H6 Then
                    GotAck = True
                    GotNak = False
                    System.Console.WriteLine("Got ACK")


                End If
                ' SOF clears GotNak but not GotAck, so an ACK seen before an incoming frame still
                ' satisfies SendData's wait.
                If b = &H1 Then
                    GotSOF = True
                    GotNak = False
                    System.Console.WriteLine("Got SOF")

                End If
                If b = &H15 Or b = &H18 Then
                    GotNak = True
                    System.Console.WriteLine("Got NAK or CAN")

                End If
            End If
        Catch ex As Exception
            ' Any exception here, such as a length byte of 0 whose next byte overruns the one-slot
            ' buffer, or a failed ACK write, drops the current frame through Reset.
            Reset()
        End Try

    End Sub
    ''' <summary>
    ''' Runs on RThread and stays in the loop for gInterfaceType until ExitReceiveThread is set.
    ''' </summary>
    Private Sub RThreadProc()
        Select Case gInterfaceType
            Case ZwaveInterfaceType.BOCA_ETHERNET
                RThreadProcBocaEthernet()
            Case ZwaveInterfaceType.COMPORT_USB
                RThreadProcCOMUSB()
            Case ZwaveInterfaceType.USB_HID
                RThreadProcCOMUSBHID()

        End Select

    End Sub
    ''' <summary>
    ''' TCP receive loop: connects, then every 10 ms reads available bytes, handles every completed
    ''' frame and flushes TransmitQ while no frame is half received.
    ''' </summary>
    Private Sub RThreadProcBocaEthernet()
        Dim buf(128) As Byte
        Dim in_buf(128) As Byte
        PortInitStatus = ""
        Try
            ' The connection is made on this thread, so Init learns the outcome only through
            ' PortInitStatus.
            client = New System.Net.Sockets.TcpClient(gIPAddress, gEthernetPort)
            zstream = client.GetStream()
            util.WriteMon("Info", "Z-Wave Ethernet, connected to interface ok.")
        Catch ex As Exception
            util.WriteMon("Error", "Cannot connect to Z-Wave Ethernet: " & ex.Message)
            PortInitStatus = "Cannot connect to Z-Wave Ethernet: " & ex.Message
            ' Ends the thread; Init then returns the text set just above.
            Exit Sub
        End Try
        PortInitStatus = "ok"
        Dim n, i As Integer
        Do
            Try

                System.Threading.Thread.Sleep(10)
                Application.DoEvents()
                ' A dropped connection is retried on each pass, with an extra 1-second pause after
                ' a failed attempt.
                If Not client.Connected Then
                    Try
                        client = New System.Net.Sockets.TcpClient(gIPAddress, gEthernetPort)
                        zstream = client.GetStream()
                        util.WriteMon("Info", "Z-Wave Ethernet interface re-connected to IP " & gIPAddress)
                    Catch ex As Exception
                        util.WriteMon("Error", "Reconnecting Z-Wave Ethernet interface " & gIPAddress & ": " & ex.Message)
                        System.Threading.Thread.Sleep(1000)
                    End Try
                End If
                If client.Available > 0 Then
                    n = 0
                    Try
                        ' Reads at most 128 bytes per pass; anything left over is picked up on the
                        ' next pass while client.Available stays above zero.
                        n = zstream.Read(buf, 0, 128)
                    Catch ex As Exception
                        util.WriteMon("Warning", "Could not read from Z-Wave Ethernet: " & ex.Message)
                    End Try
                    If n <> 0 Then
                        For i = 0 To n - 1
                            ProcessByte(buf(i))
                        Next
                        ' Every frame that the read completed is passed on.
                        Do While FramesQ.Count > 0
                            ProcessFrame(FramesQ.Dequeue())
                        Loop

                    End If
                End If

                ' Writes are held back while GotSOF is set, so nothing is sent in the middle of an
                ' incoming frame.
                If TransmitQ.Count > 0 And Not GotSOF Then
                    Do
                        Try
                            Dim itr As transmitq_item = TransmitQ.Dequeue()
                            ' Clearing the flags right before the write means SendData sees only
                            ' the answer to this frame.
                            GotAck = False
                            GotNak = False
                            zstream.Write(itr.buf, 0, itr.count)
                            zstream.Flush()

                        Catch ex As Exception

                        End Try
                    Loop Until TransmitQ.Count = 0
                End If

            Catch ex As Exception

            End Try
        Loop Until ExitReceiveThread

    End Sub

    Dim CNumDevices, CNumEvents, CNumScenes As Integer

    ''' <summary>
    ''' HID receive loop: connects, then every 10 ms reads one report, handles at most one completed
    ''' frame and flushes TransmitQ in pieces of up to 62 bytes.
    ''' </summary>
    Private Sub RThreadProcCOMUSBHID()
        HidDevice = New USBHID.HIDAccess
        Try
            HidDevice.Connect()
        Catch ex As Exception
            ' PortInitStatus stays empty on this path, so Init stops waiting only after its
            ' 10-second limit and returns its timeout message.
            util.WriteMon("Warning", "Could not find USB interface")
            Exit Sub
        End Try

        PortInitStatus = "ok"
        Dim n, i As Integer
        Do
            Try
                System.Threading.Thread.Sleep(10)
                Application.DoEvents()
                ' ReadData returns the number of data bytes, which begin at offset 2 of RcvBuffer.
                n = HidDevice.ReadData()
                If n <> 0 Then
                    For i = 0 To n - 1
                        ProcessByte(HidDevice.RcvBuffer(i + 2))
                    Next
                End If

                ' At most one frame is handled per 10 ms pass; any others stay queued for later
                ' passes.
                If FramesQ.Count > 0 Then
                    ProcessFrame(FramesQ.Dequeue())
                End If

                If TransmitQ.Count > 0 And Not GotSOF Then
                    Do
                        Try
                            Dim itr As transmitq_item = TransmitQ.Dequeue()
                            GotAck = False
                            GotNak = False
                            ' Items longer than 62 bytes are split: for 70 bytes the first 62 are
                            ' written now and an 8-byte item goes to the back of the queue, which
                            ' this same Do loop then writes.
                            If itr.count > 62 Then
                                System.Console.WriteLine("Writing more than 62 bytes")
                                Dim b(itr.count - 62) As Byte
                                Array.Copy(itr.buf, 62, b, 0, itr.count - 62)
                                Dim newitm As New transmitq_item
                                newitm.count = itr.count - 62
                                newitm.buf = b
                                TransmitQ.Enqueue(newitm)
                                HidDevice.WriteData(itr.buf, 62)
                            Else
                                HidDevice.WriteData(itr.buf, itr.count)
                            End If
                        Catch ex As Exception

                        End Try
                    Loop Until TransmitQ.Count = 0
                End If


            Catch ex As Exception

            End Try
        Loop Until ExitReceiveThread

    End Sub
    ''' <summary>
    ''' COM and FT_ USB receive loop. The device is opened at 115200 baud, 8 data bits, no parity
    ''' and no flow control, with RTS and DTR raised. PortInitStatus is then set to "ok" and the
    ''' polling loop for the chosen path runs.
    ''' </summary>
    Private Sub RThreadProcCOMUSB()
        PortInitStatus = ""
        ' ComPort 0 selects the FT_ driver calls; any other value opens that COM port through
        ' ClsSerialPort.
        If ComPort = 0 Then
            Try

                ' Get number of connected devices

                FT_Status = FT_GetNumberOfDevices(FT_Device_Count, vbNullChar, &H80000000)

                If FT_Status <> FT_OK Then

                    ' process error, exit program

                    PortInitStatus = "Cannot find USB Interface (1)"
                    Exit Sub

                End If
                ' A 64-character buffer that the driver fills with a NUL-terminated description.
                Dim pStrDesc As String = Space(64)

                Dim dev_idx As Integer
                ' Stops at the first device whose description contains either search string; if
                ' none matches, the For loop leaves dev_idx equal to FT_Device_Count.
                For dev_idx = 0 To FT_Device_Count - 1

                    FT_Status = FT_GetDeviceString(dev_idx, pStrDesc, &H40000002)
                    If FT_Status <> FT_OK Then

                        ' process error, exit program

                        PortInitStatus = "Cannot find USB Interface (2)"
                        Exit Sub

                    End If
                    util.WriteMon("Info", "Searching USB, found device: " & pStrDesc)
                    ' Keeps only the text before the first NUL.
                    FT_Description = Left(pStrDesc, InStr(1, pStrDesc, vbNullChar) - 1)
                    If InStr(FT_Description.ToLower, "z-wave") <> 0 OrElse InStr(FT_Description.ToUpper, "ASPIRE RF USB CONTROLLER") <> 0 Then
                        Exit For
                    End If
                Next

                FT_Status = FT_OpenByIndex(dev_idx, FT_Handle)
                If FT_Status <> FT_OK Then

                    ' process error, exit program

                    PortInitStatus = "Cannot find USB Interface (3)"

                    Exit Sub

                End If

                ' The device is reset and both driver queues are purged before the line settings
                ' are applied, so stale bytes do not reach ProcessByte.
                FT_Status = FT_ResetDevice(FT_Handle)

                FT_Status = FT_Purge(FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

                ' Set Baud Rate

                FT_Status = FT_SetBaudRate(FT_Handle, 115200)

                ' Set data characteristics - Data bits, Stop bits, Parity

                FT_Status = FT_SetDataCharacteristics(FT_Handle, 8, 0, 0)

                ' Disable flow control

                FT_Status = FT_SetFlowControl(FT_Handle, 0, 0, 0)

                FT_Status = FT_SetRts(FT_Handle)
                FT_Status = FT_SetDtr(FT_Handle)
                ' Set Read timeout of 5 seconds, Write timeout of 1 second

                FT_Status = FT_SetTimeouts(FT_Handle, 5000, 1000)

            Catch ex As Exception
                PortInitStatus = "Cannot find USB Interface"
                Exit Sub
            End Try
        Else
            Try
                ' Uses the same line settings as the FT_ path, 115200 baud 8N1, with RTS and DTR
                ' raised and no handshake.
                rs232 = New ClsSerialPort
                rs232.Port = ComPort
                rs232.BaudRate = 115200
                rs232.Parity = ClsSerialPort.DataParity.Parity_None
                rs232.DataBits = 8
                rs232.StopBits = ClsSerialPort.StopBitsValues.OneStopBit
                rs232.ReadIntervalTimeout = -1
                rs232.ReadTotalTimeoutConstant = 10
                rs232.ReadTotalTimeoutMultiplier = -1
                rs232.Open()

                rs232.ReceivedBytesThreshold = 1
                rs232.Encoding = Encoding.Default
                rs232.RtsEnable = True
                rs232.DtrEnable = True
                rs232.Handshake = Handshake.None
                rs232.DiscardNull = False

            Catch ex As Exception
                util.WriteMon("Error", "Cannot open COM port " & ComPort & ": " & ex.Message)
                PortInitStatus = "Cannot open COM port " & ComPort & ": " & ex.Message
                Exit Sub
            End Try

        End If
        ' Init's wait loop sees this value and goes on to query the controller.
        PortInitStatus = "ok"
        Dim n, i, res As Integer
        Dim buf() As Byte
        ' The FTDI loop below ends only when ExitReceiveThread is set, and the first check of the
        ' COM-port loop after it then ends the thread.
        If ComPort = 0 Then
            Do
                Try

                    System.Threading.Thread.Sleep(10)
                    Application.DoEvents()

                    ' FT_GetQueueStatus reports how many bytes are waiting, and exactly that many
                    ' are read, so the read does not sit on its timeout.
                    FT_Status = FT_GetQueueStatus(FT_Handle, FT_RxQ_Bytes)

                    If FT_RxQ_Bytes > 0 Then
                        FT_Status = FT_Read_Bytes(FT_Handle, FT_In_Buffer, FT_RxQ_Bytes, n)
                        If n <> 0 Then
                            For i = 0 To n - 1
                                ProcessByte(FT_In_Buffer(i))
                            Next
                        End If

                        ' Every frame that the read completed is passed on here too.
                        Do While FramesQ.Count > 0
                            ProcessFrame(FramesQ.Dequeue())
                        Loop
                    End If
                    If TransmitQ.Count > 0 And Not GotSOF Then
                        Do
                            Try
                                Dim itr As transmitq_item = TransmitQ.Dequeue()
                                GotAck = False
                                GotNak = False
                                FT_Status = FT_Write_Bytes(FT_Handle, itr.buf, itr.count, res)

                            Catch ex As Exception

                            End Try
                        Loop Until TransmitQ.Count = 0
                    End If
                Catch ex As Exception

                End Try
            Loop Until ExitReceiveThread
        End If
        Try


            Do
LoopMain:
                If ExitReceiveThread Then
                    util.WriteMon("ZWAVE", "Exiting receive thread")
                    Try
                        rs232.Close()
                    Catch ex As Exception

                    End Try
                    Exit Sub
                End If

                System.Threading.Thread.Sleep(10)
                Application.DoEvents()
                ' Reads up to 1024 bytes per pass into rs232.RBuffer; n is the count actually
                ' read.
                n = rs232.ReadData(1024)
                If n > 0 Then
                    System.Console.WriteLine("COM READ Got " & n & " bytes")
                    buf = rs232.RBuffer
                    For i = 0 To n - 1
                        ProcessByte(buf(i))
                    Next

                End If

                ' One frame per pass on this path, as in the HID loop.
                If FramesQ.Count > 0 Then
                    ProcessFrame(FramesQ.Dequeue())
                End If

                ' Writes wait for GotSOF to clear, as in the other loops.
                If TransmitQ.Count > 0 And Not GotSOF Then
                    Do

                        Try

                            Dim itr As transmitq_item = TransmitQ.Dequeue()
                            GotAck = False
                            GotNak = False

                            rs232.Write(itr.buf, 0, itr.count)


                        Catch ex As Exception
                            ' A failed write stops the loop: setting ExitReceiveThread and jumping
                            ' back to LoopMain closes the port and ends the thread. The next
                            ' SendData call then sees the flag and restarts the thread.
                            util.WriteMon("Error", "In Z-Wave serial transmit: " & ex.Message)
                            ExitReceiveThread = True
                            GoTo LoopMain
                        End Try


                    Loop Until TransmitQ.Count = 0
                End If
            Loop

        Catch ex As Threading.ThreadAbortException
            ' Exit the thread

        Catch ex As System.ObjectDisposedException
            ' A closed-handle error during program shutdown ends the thread silently; at other
            ' times it is logged as a warning.
            If ex.Message.Contains("Safe handle has been closed") Then
                If util.gStartShutdown Then
                    Exit Sub
                End If
                util.WriteMon("Warning", "Reading COM port: " & ex.Message)
            End If

        Catch ex As Exception
            util.WriteMon("Warning", "Reading COM port: " & ex.Message)

        End Try
    End Sub

    '
    ' ApplicationCommandHandler
    Private Sub ProcessFrame(ByVal frame() As Byte)
        ' Logs the frame without its last byte, the checksum, then branches on the type byte and
        ' function ID. Exceptions from frames shorter than a branch expects are swallowed by the
        ' outer Catch.
        Dim st As String
        Dim i As Integer
        st = "FRAME: " & Now.ToLongTimeString
        For i = 0 To UBound(frame) - 1
            st &= "[" & Hex(frame(i)) & "]"
        Next
        System.Console.WriteLine(st)
        System.Console.WriteLine("------")
        Try
            ' frame(0) is the length, frame(1) the type and frame(2) the function ID. Type 1
            ' answers a request.
            Select Case frame(1)
                ' Unsolicited frames and callbacks. Byte 3 is the callback ID, and byte 4 usually
                ' carries the status that the handlers below record.
                Case REQUEST 'Status frame
                    System.Console.WriteLine("Status Frame Received")
                    Select Case frame(2)
                        Case FUNC_ID_STORE_HOME_ID

                        Case FUNC_ID_STORE_NODE_INFO

                        ' This callback ends SendData's wait on its own; ResponseStatus stays 0,
                        ' so RemoveFailedNode decides success from RemoveFailedNodeStatus.
                        Case FUNC_ID_ZW_REMOVE_FAILED_NODE_ID
                            RemoveFailedNodeStatus = frame(4)
                            ResponseReceived = True 'Don't wait for callback
                        ' At PROTOCOL_DONE the stop request runs on a pool thread, because it goes
                        ' through SendData. SendData needs this receive thread free to write
                        ' TransmitQ and receive the ACK.
                        Case FUNC_ID_ZW_ADD_NODE_TO_NETWORK
                            AddNodeStatus = frame(4)
                            System.Console.WriteLine("Add z-wave node status recieved: " & AddNodeStatus.ToString)
                            If AddNodeStatus = new_node_status_values.ADD_NODE_STATUS_PROTOCOL_DONE Then
                                LastNodeIDAdded = frame(5)
                                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf ReplicationSendCompleteProc)

                            End If
                        ' Removal callbacks reuse AddNodeStatus; the removed node ID is taken from
                        ' byte 5 only when the status equals ADD_NODE_STATUS_ADDING_NODE, that is
                        ' 3.
                        Case FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK
                            AddNodeStatus = frame(4)
                            System.Console.WriteLine("Remove z-wave node status recieved: " & AddNodeStatus.ToString)
                            If AddNodeStatus = new_node_status_values.ADD_NODE_STATUS_ADDING_NODE Then
                                NodeRemoved = frame(5)

                            End If
                        ' Node information frames end the wait of GetNodeDetails inside
                        ' ProcessControllerUpdate.
                        Case FUNC_ID_APPLICATION_CONTROLLER_UPDATE
                            ProcessControllerUpdate(frame)

                        ' Return-route callbacks end the wait with ResponseStatus still 0, so
                        ' AddReturnRoutes and DeleteReturnRoutes report success whenever a
                        ' callback arrives.
                        Case FUNC_ID_ZW_ASSIGN_RETURN_ROUTE
                            ResponseReceived = True
                        Case FUNC_ID_ZW_DELETE_RETURN_ROUTE
                            ResponseReceived = True

                        ' Only 34 and 35 end the wait, with ResponseStatus 0 and 2 respectively;
                        ' any other value leaves SendData waiting until its 20-second limit.
                        Case FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE
                            NodeNeighborUpdateResponse = frame(4)
                            System.Console.WriteLine("Node Neighbor Update got: " & Hex(NodeNeighborUpdateResponse))
                            If (NodeNeighborUpdateResponse = 35) Then
                                ResponseReceived = True
                                ResponseStatus = 2
                            End If
                            If (NodeNeighborUpdateResponse = 34) Then
                                ResponseReceived = True
                                ResponseStatus = 0
                            End If
                        Case FUNC_ID_APPLICATION_COMMAND_HANDLER
                            System.Console.WriteLine("Application Command Handler")
                            If frame(3) = 8 Then 'This is reporting a failure
                                Return
                            End If
                            ApplicationCommandHandler(frame)
                        ' Byte 4 is the transmit status: SendData takes 0 as success and 1, 2 or
                        ' any other nonzero value as failure.
                        Case FUNC_ID_ZW_SEND_DATA 'The previous packet could not be sent / timeout / etc
                            System.Console.WriteLine("Send Data Complete")
                            ResponseReceived = True
                            ResponseStatus = frame(4)
                        Case FUNC_ID_ZW_SEND_DATA_MULTI 'The previous packet could not be sent / timeout / etc
                            System.Console.WriteLine("Send DataMulti Complete")
                            ResponseReceived = True
                            ResponseStatus = frame(4)
                        ' Learn mode callback: status 7 marks an error, 1 a start, and 6 starts
                        ' ControllerInfoProc to reload the network.
                        Case FUNC_ID_ZW_SET_LEARN_MODE
                            System.Console.WriteLine("Set Learn Mode")
                            If (frame(4) = 7) Then
                                m_replicationStatus = replication_status_values.REPLICATION_ERROR
                                System.Console.WriteLine("Replication Error")
                            End If
                            If (frame(4) = 1) Then
                                m_replicationStatus = replication_status_values.REPLICATION_STARTED
                                System.Console.WriteLine("Replication Started")
                            End If
                            If (frame(4) = 6) Then
                                System.Console.WriteLine("Learn Done")
                                ' ControllerInfoProc sends requests through SendData, which needs
                                ' this receive thread free, so it gets a thread of its own.
                                Dim srec As New Threading.Thread(AddressOf ControllerInfoProc)
                                srec.CurrentCulture = util.HSCulture
                                srec.Start()

                            End If
                        ' Reset callback: the node table is cleared and ControllerModeProc reloads
                        ' it on its own thread, for the same reason as above.
                        Case FUNC_ID_ZW_SET_DEFAULT
                            System.Console.WriteLine("Reset Complete")
                            ResetNodes()
                            Dim srec As New Threading.Thread(AddressOf ControllerModeProc)
                            srec.CurrentCulture = util.HSCulture
                            srec.Start()
                        ' Callbacks here use 0 for error, 2 for started and 1 for done, unlike the
                        ' learn mode callbacks above.
                        Case FUNC_ID_ZW_NEW_CONTROLLER
                            System.Console.WriteLine("New Controller status frame")
                            If (frame(4) = 0) Then
                                m_replicationStatus = replication_status_values.REPLICATION_ERROR
                                System.Console.WriteLine("Replication Error")
                                Exit Sub
                            End If
                            If (frame(4) = 2) Then
                                m_replicationStatus = replication_status_values.REPLICATION_STARTED
                                System.Console.WriteLine("Replication Started")
                                Exit Sub
                            End If
                            If (frame(4) = 1) Then
                                ResetNodes()
                                Dim srec As New Threading.Thread(AddressOf ControllerInfoProc)
                                srec.CurrentCulture = util.HSCulture
                                srec.Start()
                            End If
                        ' Controller-change callbacks use 7 for error, 1 for started and 5 for
                        ' done; on done the new node ID is kept before the reload.
                        Case FUNC_ID_ZW_CONTROLLER_CHANGE
                            'Occurs for primary
                            System.Console.WriteLine("Controller Change value: " & frame(4).ToString)
                            If (frame(4) = 7) Then
                                m_replicationStatus = replication_status_values.REPLICATION_ERROR
                                System.Console.WriteLine("Replication Error")
                                Exit Sub
                            End If
                            If (frame(4) = 1) Then
                                m_replicationStatus = replication_status_values.REPLICATION_STARTED
                                System.Console.WriteLine("Replication Started")
                                Exit Sub
                            End If
                            If (frame(4) = 5) Then
                                System.Console.WriteLine("Learn Done")
                                LastNodeIDAdded = frame(5)
                                Dim srec As New Threading.Thread(AddressOf ControllerInfoProc)
                                srec.CurrentCulture = util.HSCulture
                                srec.Start()


                            End If


                        Case Else
                            System.Console.WriteLine("Unknown status frame: " & frame(2))
                    End Select
                ' Responses to requests just sent. Byte 3 onward holds the reply data, and
                ' ResponseReceived is set only for the requests SendData is told to wait on.
                Case 1 'Frame with command

                    Select Case frame(2) ' Handle command classes
                        ' ResponseReceived is set only when GET_INIT_DATA is the request in
                        ' flight, so a late or unrequested init frame cannot end another request's
                        ' wait.
                        Case FUNC_ID_SERIAL_API_GET_INIT_DATA
                            ProcessInitData(frame)
                            If (RequestFunctionID = FUNC_ID_SERIAL_API_GET_INIT_DATA) Then
                                ResponseReceived = True
                            End If
                        Case FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION
                            ResponseReceived = True

                        ' Bytes 3 and 4 give FWVersion; bytes 5 and 6 give ManufacID as two padded
                        ' hex pairs, for example &H01 and &H0A give "010A".
                        Case FUNC_ID_SERIAL_API_GET_CAPABILITIES
                            FWVersion = frame(3).ToString & "." & frame(4).ToString
                            Dim s1 As String = Hex(frame(5))
                            Dim s2 As String = Hex(frame(6))
                            If Len(s1) = 1 Then
                                s1 = "0" & s1
                            End If
                            If Len(s2) = 1 Then
                                s2 = "0" & s2
                            End If
                            ManufacID = s1 & s2
                            ' These pairs are decimal rather than hex: bytes 1 and 2 give "0102",
                            ' while a byte of 100 adds three characters.
                            s1 = CStr(frame(7))
                            s2 = CStr(frame(8))
                            If Len(s1) = 1 Then
                                s1 = "0" & s1
                            End If
                            If Len(s2) = 1 Then
                                s2 = "0" & s2
                            End If
                            ManufacProdType = s1 & s2
                            s1 = CStr(frame(9))
                            s2 = CStr(frame(10))
                            If Len(s1) = 1 Then
                                s1 = "0" & s1
                            End If
                            If Len(s2) = 1 Then
                                s2 = "0" & s2
                            End If
                            ManufacProdID = s1 & s2
                            util.WriteMon("Z-Wave", "Controller firmware version: " & FWVersion)

                        Case FUNC_ID_ZW_SEND_DATA
                            System.Console.WriteLine("Send Data response frame")
                        Case FUNC_ID_ZW_SEND_DATA_MULTI

                        ' Only byte 15 of the version reply is used, as the library type.
                        Case FUNC_ID_ZW_GET_VERSION
                            LibType = frame(15)
                            util.WriteMon("Info", "This Z-Wave PC controller is type: " & LibType.ToString)
                            ResponseReceived = True

                        Case FUNC_ID_ZW_ASSIGN_RETURN_ROUTE
                            System.Console.WriteLine("Assign return route response: " & frame(3).ToString & " " & frame(4).ToString)

                        Case FUNC_ID_ZW_DELETE_RETURN_ROUTE
                            System.Console.WriteLine("Delete return route response: " & frame(3).ToString & " " & frame(4).ToString)

                        Case FUNC_ID_ZW_SET_LEARN_MODE
                            System.Console.WriteLine("Learn mode status frame")

                        ' ProcessNodeInfo stores the reply under CurrentNode, since the frame
                        ' itself carries no node ID.
                        Case FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO
                            ProcessNodeInfo(frame)

                            If RequestFunctionID = FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO Then
                                ResponseReceived = True
                            End If


                        Case FUNC_ID_ZW_REQUEST_NODE_INFO

                        Case FUNC_ID_ZW_REMOVE_FAILED_NODE_ID

                        ' Bytes 3 to 6 are the home ID and byte 7 the controller's node ID; for
                        ' example 0A 1B 02 FF gives HomeID "0A1B02FF", each byte padded to two hex
                        ' digits.
                        Case FUNC_ID_MEMORY_GET_ID
                            Dim s As String = ""

                            HomeIDRaw(0) = frame(3)
                            s = Hex(frame(3))
                            If s.Length <> 2 Then
                                s = "0" & s
                            End If
                            HomeID = s

                            HomeIDRaw(1) = frame(4)
                            s = Hex(frame(4))
                            If s.Length <> 2 Then
                                s = "0" & s
                            End If
                            HomeID &= s

                            HomeIDRaw(2) = frame(5)
                            s = Hex(frame(5))
                            If s.Length <> 2 Then
                                s = "0" & s
                            End If
                            HomeID &= s

                            HomeIDRaw(3) = frame(6)
                            s = Hex(frame(6))
                            If s.Length <> 2 Then
                                s = "0" & s
                            End If
                            HomeID &= s


                            NodeID = frame(7)
                            ResponseReceived = True

                        ' Copies the 29 bytes from frame(3) into m_reportBuffer; a short frame
                        ' throws, the copy stops, and ResponseReceived is still set, so the wait
                        ' ends either way.
                        Case FUNC_ID_GET_ROUTING_TABLE_LINE
                            Try

                                ReDim m_reportBuffer(29)
                                For i = 0 To 28
                                    m_reportBuffer(i) = frame(3 + i)
                                Next
                                m_reportBufferLen = 29
                            Catch ex As Exception
                            End Try
                            ResponseReceived = True
                        Case FUNC_ID_STORE_NODE_INFO

                        Case Else
                            System.Console.WriteLine("Unknown response frame: " & frame(2))
                    End Select
            End Select
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Runs on a pool thread after PROTOCOL_DONE: it sends ADD_NODE_STOP through the add-node
    ''' request and then marks replication done.
    ''' </summary>
    Private Sub ReplicationSendCompleteProc(ByVal state As Object)
        StartReplicationSend(new_node_values.ADD_NODE_STOP, False)
        m_replicationStatus = replication_status_values.REPLICATION_DONE
    End Sub
    ''' <summary>
    ''' Runs after the reset callback: it reloads controller info and only then sets RESET_COMPLETE
    ''' and ResponseReceived, so a caller polling either one sees the node table already rebuilt.
    ''' </summary>
    Private Sub ControllerModeProc()
        System.Console.WriteLine("ControllerModeProc")

        GetControllerInfo()

        m_resetstatus = reset_status_values.RESET_COMPLETE
        ResponseReceived = True
    End Sub
    ''' <summary>
    ''' Runs after learn, new-controller or controller-change completion. It clears the node table
    ''' and turns learn mode off when InterfaceVersion is 4. After util.wait(4) it reloads
    ''' everything through GetControllerInfo and then calls util.gZwave.ReplicationDone.
    ''' </summary>
    Private Sub ControllerInfoProc()
        ResetNodes()
        If (InterfaceVersion = 4) Then
            SetLearnMode(learn_mode_values.LEARN_MODE_OFF)
        End If
        Call util.wait(4)


        m_replicationStatus = replication_status_values.REPLICATION_LEARNED
        GetControllerInfo()
        System.Console.WriteLine("Replication Finished")

        m_replicationStatus = replication_status_values.REPLICATION_DONE
        util.gZwave.ReplicationDone()

    End Sub

    '****************************************************************************
    '
    '  Function: compute_checksum
    '
    '  Purpose: This function returns the value of the checksum for Z-Wave
    '     packets.  The checksum is just the exclusive or of all
    '     the message bytes.
    '
    '****************************************************************************
    Private Function ComputeCheckSum(ByVal buf() As Byte, ByVal start_offset As Integer, ByVal count As Integer) As Byte
        ' XORs the frame bytes into a start value of &HFF. For the request 03 00 02: FF xor 03 =
        ' FC, xor 00 = FC, xor 02 = FE, so the checksum byte is FE.
        Dim i, total As Integer
        i = count
        total = &HFF
        ' With start_offset 0, count is the whole request length, and the loop must stop at count
        ' - 1, its last index.
        If start_offset = 0 Then
            count -= 1 '1 if total frame length, 0 if pure packet length
        End If
        Try
            ' The loop bound is inclusive; with a nonzero start_offset, count is not reduced and
            ' is read as the last index to include.
            For i = start_offset To count
                total = total Xor buf(i)
            Next
        Catch ex As Exception

        End Try
        Return total
    End Function

    Private Sub ProcessControllerUpdate(ByVal frame() As Byte)

        ' This local hides the controller's NodeID field for the rest of the method.
        Dim NodeID As Integer
        ' &H84 marks node information: byte 4 is the node, byte 5 a length, bytes 6 to 8 the
        ' basic, generic and specific types, and the supported classes follow from byte 9.
        If frame(3) = &H84 Then

            Try
                ResponseStatus = 0

                NodeID = frame(4)

                nodes(NodeID).nodetype_basic = frame(6)
                nodes(NodeID).nodetype_generic = frame(7)
                nodes(NodeID).nodetype_specific = frame(8)
                ' The length covers the three type bytes plus the classes: a length of 6 sizes the
                ' array to indices 0 to 2 and reads classes from frame(9) to frame(11); a length
                ' below 3 throws and is logged.
                ReDim nodes(NodeID).supported_classes(frame(5) - 4)
                Dim i As Integer
                For i = 0 To frame(5) - 4
                    nodes(NodeID).supported_classes(i) = frame(9 + i)
                    System.Console.WriteLine("Node " & NodeID & " supports class: " & Hex(frame(9 + i)))
                Next

                nodes(NodeID).have_class_info = True
            Catch ex As Exception
                util.WriteMon("Warning", "Error processing node information for node " & NodeID & " :" & ex.Message)
            End Try


            ' The wait ends only when this node is the one SendData asked about, even if storing
            ' its classes failed above.
            If NodeID = RequestNodeID Then

                ResponseStatus = 0

                ResponseReceived = True
            End If
        ElseIf frame(3) = &H81 Then

            ' &H81 makes SendData return False with its "Node information was not received"
            ' message.
            ResponseStatus = &H81

            ResponseReceived = True
        End If

    End Sub
    Private Sub ApplicationCommandHandler(ByVal frame() As Byte)
        ' Byte 4 is the source node, byte 5 the command length, byte 6 the class and byte 7 the
        ' command; parameters start at byte 8.
        Dim node_id As Integer
        node_id = frame(4)
        ReportNode = node_id
        Dim data_len As Integer
        Try

            Try
                Dim i As Integer
                ' The command bytes are copied into m_reportBuffer; a length of 0 leaves the old
                ' buffer in place but sets m_reportBufferLen to 0.
                data_len = frame(5)
                If data_len > 0 Then
                    ReDim m_reportBuffer(data_len)

                    For i = 0 To data_len - 1
                        m_reportBuffer(i) = frame(6 + i)
                    Next
                End If
                m_reportBufferLen = data_len
                System.Console.WriteLine("Application Command Handler loaded packet: " & data_len)

            Catch ex As Exception
                util.WriteMon("Error", "In ApplicationCommandHandler preparing buffer: data_len: " & data_len & _
               " Frame len: " & UBound(frame) & ex.Message)
            End Try

            ' The class byte selects the handler; most branches end in a call into util.gZwave
            ' with ReportNode and the class.
            Select Case frame(6)
                Case command_classes.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE
                    ' Command 8 of this class is only logged, with frame(9) and frame(8) as the
                    ' two values.
                    If frame(7) = 8 Then

                        Dim param_ As Byte = frame(8)
                        Dim rel_op As Byte = frame(9)
                        util.WriteMon("Info", "Radiator state: " & rel_op.ToString & " Type: " & param_.ToString)
                    End If
                ' Frame(8) is the number of commands; each follows as a length byte and then its
                ' bytes, starting at frame(9).
                Case command_classes.COMMAND_CLASS_MULTI_CMD
                    Dim num_cmds As Byte = frame(8)
                    Dim cmd_num As Integer
                    Dim index As Integer
                    Dim buf(100) As Byte
                    ' The scratch buffer is shaped like a received frame: the source node goes in
                    ' slot 4 and each inner command is copied from slot 6, so the recursive call
                    ' reads it like a normal command. Slot 5 stays 0, so nested calls set
                    ' m_reportBufferLen to 0.
                    buf(4) = frame(4)
                    index = 9
                    For cmd_num = 1 To num_cmds
                        If index > UBound(frame) Then Exit For
                        Dim cmd_len As Integer = frame(index)
                        ' Stops when the next command would run past the end of the frame or not
                        ' fit in slots 6 to 100, 95 bytes in all.
                        If index + cmd_len > UBound(frame) OrElse cmd_len > buf.Length - 6 Then Exit For

                        Array.Copy(frame, index + 1, buf, 6, cmd_len)
                        index += cmd_len + 1
                        ' Example: at index 9 a length byte of 3 copies frame(10) to frame(12)
                        ' into buf(6) to buf(8), and index moves on to 13 for the next command.
                        ApplicationCommandHandler(buf)
                    Next
                ' Command 2 is a request for a scene's settings and is answered through
                ' SendSceneConfiguration; anything else passes level frame(9) and scene frame(8)
                ' on.
                Case command_classes.COMMAND_CLASS_SCENE_ACTUATOR_CONF
                    If frame(7) = 2 Then
                        util.gZwave.SendSceneConfiguration(ReportNode, frame(8))
                    Else
                        util.gZwave.NodeLevelChange(ReportNode, frame(9), frame(8), command_classes.COMMAND_CLASS_SCENE_ACTUATOR_CONF)
                    End If
                ' Passes the scene number from frame(8) with a level of 0.
                Case command_classes.COMMAND_CLASS_SCENE_ACTIVATION
                    util.gZwave.NodeLevelChange(ReportNode, 0, frame(8), command_classes.COMMAND_CLASS_SCENE_ACTIVATION)
                Case command_classes.COMMAND_CLASS_BATTERY
                    If frame(7) = BATTERY_REPORT Then
                        Dim batt_level As Integer = frame(8)
                        util.gZwave.NodeLevelChange(ReportNode, batt_level, 0, command_classes.COMMAND_CLASS_BATTERY)
                    End If
                ' HAIL carries no level, so POLL_FOR_LEVEL is passed in its place.
                Case command_classes.COMMAND_CLASS_HAIL
                    Try
                        util.gZwave.NodeLevelChange(ReportNode, POLL_FOR_LEVEL, 0, command_classes.COMMAND_CLASS_HAIL)
                    Catch ex As Exception
                        util.WriteMon("Error", "Handling HAIL Z-Wave command: " & ex.Message)
                    End Try

                Case command_classes.COMMAND_CLASS_ALARM
                    Try
                        System.Console.WriteLine("CLASS: Alarm")

                        ReportLevel = frame(8)

                        System.Console.WriteLine("Report alarm type for node " & ReportNode & " Type: " & ReportLevel)
                        util.gZwave.NodeLevelChange(ReportNode, ReportLevel, 0, command_classes.COMMAND_CLASS_ALARM)

                    Catch ex As Exception
                        util.WriteMon("Error", "In ApplicationCommandHandler Basic Report: " + ex.Message)
                    End Try

                ' Manufacturer reports are passed on only when InterfaceVersion is 2; other
                ' versions drop them.
                Case command_classes.COMMAND_CLASS_MANUFACTURER_SPECIFIC
                    If InterfaceVersion = 2 Then
                        util.gZwave.ManufacturerReport(frame)
                    End If
                ' These classes share the command numbers 1, 2 and 3, so one Select serves all
                ' four, and reports and sets are passed on as BASIC whatever the class was.
                Case command_classes.COMMAND_CLASS_BASIC, command_classes.COMMAND_CLASS_SWITCH_BINARY, _
                     command_classes.COMMAND_CLASS_SWITCH_MULTILEVEL, command_classes.COMMAND_CLASS_LOCK
                    Select Case frame(7)
                        Case BASIC_REPORT
                            Try
                                System.Console.WriteLine("CLASS: Basic Report")
                                ReportLevel = frame(8)
                                System.Console.WriteLine("Report level for node " & ReportNode & " Level: " & ReportLevel)

                                util.gZwave.NodeLevelChange(ReportNode, ReportLevel, 0, command_classes.COMMAND_CLASS_BASIC)

                            Catch ex As Exception
                                util.WriteMon("Error", "In ApplicationCommandHandler Basic Report: " + ex.Message)
                            End Try
                        Case BASIC_SET
                            Try
                                System.Console.WriteLine("CLASS: Basic Set")

                                ReportLevel = frame(8)

                                util.gZwave.NodeLevelChange(ReportNode, ReportLevel, 0, command_classes.COMMAND_CLASS_BASIC)

                            Catch ex As Exception
                                util.WriteMon("Error", "In ApplicationCommandHandler Basic Set: " + ex.Message)
                            End Try
                        ' A GET from a node is answered at once with a report of BASIC_ON (&HFF),
                        ' sent back to the same node.
                        Case BASIC_GET

                            System.Console.WriteLine("CLASS: Basic Get")
                            Dim buf(2) As Byte

                            buf(0) = command_classes.COMMAND_CLASS_BASIC
                            buf(1) = BASIC_REPORT
                            buf(2) = BASIC_ON
                            util.gZwave.SendRawBytes(node_id, buf, 3, False)

                    End Select

                Case command_classes.COMMAND_CLASS_SENSOR_BINARY
                    Try

                        System.Console.WriteLine("CLASS: Sensor Binary")

                        If frame(7) = SENSOR_BINARY_REPORT Then

                            ReportLevel = frame(8)
                            util.gZwave.NodeLevelChange(ReportNode, ReportLevel, 0, command_classes.COMMAND_CLASS_SENSOR_BINARY)

                        End If

                    Catch ex As Exception
                        util.WriteMon("Error", "In ApplicationCommandHandler Sensor Binary: " + ex.Message)

                    End Try
                Case command_classes.COMMAND_CLASS_WAKE_UP
                    Try


                        System.Console.WriteLine("CLASS: WakeUp")

                        Select Case frame(7)
                            Case WAKE_UP_NOTIFICATION
                                ' Wake-up notifications are passed on by node ID; interval reports
                                ' are ignored.
                                util.gZwave.WakeUpNotificationQueued(node_id)

                            Case WAKE_UP_INTERVAL_REPORT

                        End Select
                    Catch ex As Exception
                        util.WriteMon("Error", "In ApplicationCommandHandler WakeUp Class: " + ex.Message)

                    End Try
                Case command_classes.COMMAND_CLASS_CONTROLLER_REPLICATION
                    System.Console.WriteLine("CLASS: Controller Replication")

                ' Only frames with bytes 7 and 8 equal to 0 and 26 are handled; byte 9 then says
                ' whether this is a start or end marker (A5 C7) or a record of type 1, 2, 3 or 4.
                Case command_classes.COMMAND_CLASS_MANUFACTURER_PROPRIETARY
                    If frame(7) = 0 And frame(8) = 26 Then
                        If frame(9) = &HA5 And frame(10) = &HC7 Then
                            ' The marker pair acts twice: the first time it starts a transfer, and
                            ' once a transfer is running, the next one completes it.
                            If CooperReplicationStarted = True Then
                                CooperReplicationStarted = False
                                CooperReplicationDataValid = True
                                util.WriteMon("Info", "Cooper replication completed successfully.")
                                util.SaveConfigSetting("AutoHome", "Settings", "CooperRemotePresent", True, False)

                            Else

                                ' The transfer starts only when the format version in frame(11)
                                ' equals COOPER_REMOTE_FORMAT_VERSION; the counts in frames 12 to
                                ' 14 are logged, not checked against the records later received.
                                CooperReplicationVersion = frame(11)
                                If CooperReplicationVersion = COOPER_REMOTE_FORMAT_VERSION Then
                                    CNumDevices = frame(12)
                                    CNumEvents = frame(13)
                                    CNumScenes = frame(14)
                                    util.WriteMon("Info", "Cooper replication started, data, " _
                                            & CNumDevices.ToString & " devices, " _
                                            & CNumEvents.ToString & " events, " _
                                            & CNumScenes.ToString & " scenes")
                                    ' Fresh collections mean records from an earlier transfer
                                    ' never mix with the new one.
                                    Cdevices = New Collection
                                    CScenes = New Collection

                                    CSceneDevices = New Collection
                                    CEvents = New Collection
                                    CooperReplicationDataValid = False
                                    CooperReplicationStarted = True
                                End If
                            End If

                        ElseIf frame(9) = &H1 Then
                            ' Records are kept only while the stored version matches; one arriving
                            ' before any header depends on the version left from an earlier
                            ' transfer and on collections that may not exist yet, and an exception
                            ' is logged by the outer Catch.
                            If CooperReplicationVersion = COOPER_REMOTE_FORMAT_VERSION Then
                                Dim c As New CDeviceInfo
                                c.Device_UI_Index = frame(10)
                                c.Node_ID = frame(11)
                                Dim i As Integer
                                ' The 16 name bytes come from frame(12) to frame(27) and are
                                ' logged as ASCII text.
                                For i = 0 To 15
                                    c.Name(i) = frame(12 + i)

                                Next
                                Dim s As String = System.Text.Encoding.ASCII.GetString(c.Name)
                                util.WriteMon("Info", "Cooper replication, found device: " & s)

                                c.Basic_Type = frame(28)
                                c.Generic_Type = frame(29)
                                c.Specific_Type = frame(30)
                                c.Control_Command_Class = frame(31)
                                c.Flags_MSB = frame(32)
                                c.Flags_LSB = frame(33)
                                c.Away_Time_On_Interval_1 = frame(34)
                                c.Away_Time_On_Interval_2 = frame(35)
                                c.Away_Time_On_Interval_3 = frame(36)
                                c.Away_Time_On_Interval_4 = frame(37)
                                c.Location_Index = frame(38)
                                Cdevices.Add(c)
                            End If
                        ElseIf frame(9) = &H3 Then
                            ' Scene records keep a 16-byte name from frame(13) onward.
                            If CooperReplicationVersion = COOPER_REMOTE_FORMAT_VERSION Then
                                Dim t As New CSceneInfo
                                t.Scene_UI_Index = frame(10)
                                t.Scene_ID = frame(11)
                                t.Scene_Flags = frame(12)
                                Dim i As Integer
                                For i = 0 To 15
                                    t.Name(i) = frame(13 + i)

                                Next
                                Dim s As String = System.Text.Encoding.ASCII.GetString(t.Name)
                                util.WriteMon("Info", "Cooper replication, found scene: " & s)

                                CScenes.Add(t)
                            End If
                        ElseIf frame(9) = &H4 Then
                            If CooperReplicationVersion = COOPER_REMOTE_FORMAT_VERSION Then
                                Dim t As New CSceneDevice
                                t.Scene_UI_Index = frame(10)
                                t.Device_UI_Index = frame(11)

                                ' Frames 12 to 15 hold a 32-bit big-endian value: bytes 00 00 01
                                ' 2C give 44 + (1 << 8) = 300.
                                Dim val As Integer = frame(15)
                                Dim tmp As Integer = frame(14)
                                val = val + (tmp << 8)
                                tmp = frame(13)
                                val = val + (tmp << 16)
                                tmp = frame(12)
                                val = val + (tmp << 24)
                                t.Device_Value = val
                                CSceneDevices.Add(t)
                            End If

                        ElseIf frame(9) = &H2 Then
                            ' Event records keep the time as two separate bytes and a 16-byte name
                            ' from frame(17) onward.
                            If CooperReplicationVersion = COOPER_REMOTE_FORMAT_VERSION Then
                                Dim t As New CEventInfo
                                t.Event_UI_Index = frame(10)
                                t.Scene_UI_Index = frame(11)
                                t.Event_Time_MSB = frame(12)
                                t.Event_Time_LSB = frame(13)
                                t.Day = frame(14)
                                t.Type = frame(15)
                                t.Active = frame(16)

                                Dim i As Integer
                                For i = 0 To 15
                                    t.Name(i) = frame(17 + i)
                                Next
                                CEvents.Add(t)
                            End If
                        End If
                    End If
                Case Else
                    System.Console.WriteLine("Unknown response in ApplicationCommandHandler: " & frame(6))
            End Select

        Catch ex As Exception
            util.WriteMon("Error", "In Z-Wave application command handler: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Event record from a replication transfer; the time stays as the two bytes received, not
    ''' combined.
    ''' </summary>
    Public Class CEventInfo
        Public Event_UI_Index As Integer
        Public Scene_UI_Index As Integer
        Public Event_Time_MSB As Integer
        Public Event_Time_LSB As Integer
        Public Day As Integer
        Public Type As Integer
        Public Active As Integer
        Public Name(15) As Byte
    End Class
    ''' <summary>
    ''' Links a scene to a device by their UI indexes with the 32-bit value decoded from the record.
    ''' </summary>
    Public Class CSceneDevice
        Public Scene_UI_Index As Integer
        Public Device_UI_Index As Integer
        Public Device_Value As Integer
    End Class
    ''' <summary>
    ''' Scene record; the name is kept as the 16 raw bytes.
    ''' </summary>
    Public Class CSceneInfo
        Public Scene_UI_Index As Integer
        Public Scene_ID As Integer
        Public Scene_Flags As Integer

        Public Name(15) As Byte
    End Class
    ''' <summary>
    ''' Device record; every field is copied byte for byte from the record in order, starting at
    ''' frame(10).
    ''' </summary>
    Public Class CDeviceInfo
        Public Device_UI_Index As Integer
        Public Node_ID As Integer
        Public Name(15) As Byte
        Public Basic_Type As Integer
        Public Generic_Type As Integer
        Public Specific_Type As Integer

        Public Control_Command_Class As Integer
        Public Flags_MSB As Integer
        Public Flags_LSB As Integer
        Public Away_Time_On_Interval_1 As Integer
        Public Away_Time_On_Interval_2 As Integer
        Public Away_Time_On_Interval_3 As Integer
        Public Away_Time_On_Interval_4 As Integer
        Public Location_Index As Integer
    End Class
    ''' <summary>
    ''' CooperReplicationStarted is True between the first and second marker frame;
    ''' CooperReplicationDataValid becomes True only when the second marker ends a transfer, and
    ''' ReplicationReceive clears it.
    ''' </summary>
    Public CooperReplicationDataValid As Boolean
    Public CooperReplicationStarted As Boolean
    Dim CooperReplicationVersion As Integer
    ''' <summary>
    ''' Records are accepted only while the version from the last header equals this value.
    ''' </summary>
    Public Const COOPER_REMOTE_FORMAT_VERSION As Integer = 6

    ''' <summary>
    ''' Clears InterfaceVersion, sends GET_INIT_DATA and waits for the response, which
    ''' ProcessInitData uses to fill InterfaceVersion, controller mode and the exists flags.
    ''' </summary>
    Private Function GetInitData() As Boolean
        Dim tx_data(2) As Byte
        System.Console.WriteLine("GetInitData")
        InterfaceVersion = 0
        Try

            tx_data(0) = &H3
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_SERIAL_API_GET_INIT_DATA

            If Not SendData(tx_data, 3, True, 0) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Public LibType As lib_types
    ''' <summary>
    ''' Asks the controller to fetch a node's information. The wait ends only when
    ''' ProcessControllerUpdate sees node information for this node, or the &amp;H81 "not received"
    ''' status, or after the timeout. The result lands in nodes(nodeid).supported_classes.
    ''' </summary>
    Public Function GetNodeDetails(ByVal nodeid As Integer) As Boolean
        Dim tx_data(3) As Byte
        util.WriteMon("Info", "Contacting node " & nodeid & " to get supported features")

        System.Console.WriteLine("Request Node Info, nodeid: " & nodeid)
        Try
            tx_data(0) = &H4
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_ZW_REQUEST_NODE_INFO
            tx_data(3) = nodeid

            CurrentNode = nodeid

            If Not SendData(tx_data, 4, True, nodeid) Then
                util.WriteMon("Warning", "Node " & nodeid & " did not respond, device may not operate as expected")

                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' CurrentNode must be set before sending, because ProcessNodeInfo stores the reply under it;
    ''' SendData's wait keeps it from changing before the reply arrives.
    ''' </summary>
    Private Function GetNodeProtocolInfo(ByVal nodeid As Integer) As Boolean
        Dim tx_data(3) As Byte
        System.Console.WriteLine("GetNodeProtocolInfo, nodeid: " & nodeid)
        Try
            tx_data(0) = &H4
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO
            tx_data(3) = nodeid


            CurrentNode = nodeid

            If Not SendData(tx_data, 4, True, nodeid) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sends the controller's own node information without waiting for a response; the trailing 0
    ''' tells the controller no class list follows.
    ''' </summary>
    Private Function ApplicationNodeInformation(ByVal listening As Integer, ByVal node_generic As Integer, ByVal node_specific As Integer) As Boolean
        Dim tx_data(6) As Byte
        System.Console.WriteLine("ApplicationNodeInformation request")
        Try


            tx_data(0) = &H7
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION
            tx_data(3) = listening
            tx_data(4) = node_generic
            tx_data(5) = node_specific
            tx_data(6) = &H0 'no names

            If Not SendData(tx_data, 7, False, 0) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sent without waiting; FWVersion and the manufacturer fields are filled later, when the
    ''' receive thread handles the response.
    ''' </summary>
    Private Function SerialAPICapabilities() As Boolean
        Dim tx_data(2) As Byte
        System.Console.WriteLine("SerialAPICapabilities request")
        Try


            tx_data(0) = &H3
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_SERIAL_API_GET_CAPABILITIES

            If Not SendData(tx_data, 3, False, 0) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Waits for the version response, which sets LibType.
    ''' </summary>
    Private Function GetControllerVersion() As Boolean
        Dim tx_data(2) As Byte

        Try


            tx_data(0) = &H3
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_ZW_GET_VERSION

            If Not SendData(tx_data, 3, True, 0) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Waits for the response that fills HomeID, HomeIDRaw and NodeID.
    ''' </summary>
    Private Function MemoryGetID() As Boolean
        Dim tx_data(2) As Byte

        Try


            tx_data(0) = &H3
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_MEMORY_GET_ID

            If Not SendData(tx_data, 3, True, 0) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sends FUNC_ID_ZW_NEW_CONTROLLER with the mode and waits only for the ACK; progress arrives
    ''' as callbacks that update m_replicationStatus.
    ''' </summary>
    Private Function StartReplication(ByVal mode As new_controller_values) As Boolean
        Dim tx_data(3) As Byte

        Try


            tx_data(0) = &H4
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_ZW_NEW_CONTROLLER
            tx_data(3) = mode
            If Not SendData(tx_data, 4, False, 0) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' AddNodeStatus is set to STARTING before sending so a caller polling it does not see a stale
    ''' status; callbacks then move it through the add steps.
    ''' </summary>
    Public Function AddNodeToNetwork() As Boolean
        Dim tx_data(3) As Byte
        AddNodeStatus = new_node_status_values.ADD_NODE_STATUS_STARTING
        System.Console.WriteLine("Start add z-wave node to network")
        Try


            tx_data(0) = &H4
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_ZW_ADD_NODE_TO_NETWORK
            tx_data(3) = new_node_values.ADD_NODE_ANY
            If Not SendData(tx_data, 4, False, 0) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Clears AddNodeStatus to STARTING, as for adding, since the removal callbacks report through
    ''' the same field.
    ''' </summary>
    Public Function RemoveNodeFromNetwork() As Boolean
        Dim tx_data(3) As Byte
        AddNodeStatus = new_node_status_values.ADD_NODE_STATUS_STARTING
        System.Console.WriteLine("Start remove z-wave node from network")
        Try


            tx_data(0) = &H4
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK
            ' Removal uses the same mode values.
            tx_data(3) = new_node_values.ADD_NODE_ANY
            If Not SendData(tx_data, 4, False, 0) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Ends removal mode; it sends the remove request with mode ADD_NODE_STOP, 5.
    ''' </summary>
    Public Function RemoveNodeStop() As Boolean
        Dim tx_data(3) As Byte

        Try


            tx_data(0) = &H4
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK
            tx_data(3) = new_node_values.ADD_NODE_STOP
            If Not SendData(tx_data, 4, False, 0) Then
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Ends inclusion mode with the same add request and mode ADD_NODE_STOP.
    ''' </summary>
    Public Function AddNodeStop() As Boolean
        Dim tx_data(3) As Byte

        System.Console.WriteLine("Sending Node Stop command")
        Try

            tx_data(0) = &H4
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_ZW_ADD_NODE_TO_NETWORK
            tx_data(3) = new_node_values.ADD_NODE_STOP
            If Not SendData(tx_data, 4, False, 0) Then
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' With MakePrimary the mode goes out under the controller-change function ID instead of
    ''' add-node; AddNodeStatus is reset only when the mode is ADD_NODE_CONTROLLER.
    ''' </summary>
    Private Function StartReplicationSend(ByVal mode As new_node_values, ByVal MakePrimary As Boolean) As Boolean
        Dim tx_data(3) As Byte

        Try

            If mode = new_node_values.ADD_NODE_CONTROLLER Then
                AddNodeStatus = new_node_status_values.ADD_NODE_STATUS_STARTING
            End If
            tx_data(0) = &H4
            tx_data(1) = REQUEST
            If MakePrimary Then
                tx_data(2) = FUNC_ID_ZW_CONTROLLER_CHANGE
            Else
                tx_data(2) = FUNC_ID_ZW_ADD_NODE_TO_NETWORK
            End If
            tx_data(3) = mode
            If Not SendData(tx_data, 4, False, 0) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Bypasses remote forwarding and waits for a callback of 34 or 35; only after success is
    ''' ADD_NODE_STOP sent.
    ''' </summary>
    Public Function RequestNodeNeighborUpdate(ByVal nodeid As Integer) As Boolean
        Dim tx_data(4) As Byte

        Try
            NodeNeighborUpdateResponse = 0
            tx_data(0) = &H5
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE
            tx_data(3) = nodeid
            tx_data(4) = &H3 'DISCOVERY ONLY

            If Not SendData(tx_data, 5, True, nodeid, True) Then
                Return False
            End If
            AddNodeStop()
            System.Console.WriteLine("Done with RequestNodeNeighborUpdate")

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns False when SendData fails or when the callback reports status 2.
    ''' </summary>
    Public Function RemoveFailedNode(ByVal nodeid As Integer) As Boolean
        Dim tx_data(3) As Byte

        Try


            tx_data(0) = &H4
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_ZW_REMOVE_FAILED_NODE_ID
            tx_data(3) = nodeid

            If Not SendData(tx_data, 4, True, nodeid, False) Then
                Return False
            End If
            If RemoveFailedNodeStatus = 2 Then 'Removing failed
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Waits for the assign-return-route callback, which ends the wait with ResponseStatus 0.
    ''' </summary>
    Public Function AddReturnRoutes(ByVal src_nodeid As Integer, ByVal dest_node As Integer) As Boolean

        Dim tx_data(4) As Byte
        System.Console.WriteLine("AddReturnRoutes for node " & src_nodeid)

        Try


            tx_data(0) = &H5
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_ZW_ASSIGN_RETURN_ROUTE
            tx_data(3) = src_nodeid
            tx_data(4) = dest_node

            If Not SendData(tx_data, 5, True, src_nodeid) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' buf must already hold the length, type and function ID bytes, since SendData reads the
    ''' function ID from buf(2); the array returned is the shared m_reportBuffer, not a copy.
    ''' </summary>
    Public Function SendProtocolRaw(ByVal buf() As Byte, ByVal length As Integer, ByVal wait As Boolean, _
                                    ByVal nodeid As Integer) As Byte()
        If Not SendData(buf, length, wait, nodeid) Then
            Return Nothing
        Else
            Return m_reportBuffer
        End If

    End Function

    ''' <summary>
    ''' Waits for the 29-byte routing line, which ends up in m_reportBuffer; tx_data(5) is 1 when
    ''' non-repeating nodes should be left out.
    ''' </summary>
    Public Function GetRoutingInfo(ByVal src_nodeid As Integer, ByVal RemoveNonRepeatingNodes As Boolean) As Boolean

        Dim tx_data(6) As Byte


        Try


            tx_data(0) = &H7
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_GET_ROUTING_TABLE_LINE
            tx_data(3) = src_nodeid
            tx_data(4) = &H0
            If RemoveNonRepeatingNodes Then
                tx_data(5) = &H1
            Else
                tx_data(5) = &H0
            End If
            tx_data(6) = &H3

            If Not SendData(tx_data, 7, True, src_nodeid, False) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Waits for the delete-return-route callback, which ends the wait with ResponseStatus 0.
    ''' </summary>
    Public Function DeleteReturnRoutes(ByVal src_nodeid As Integer, ByVal des_nodeid As Integer) As Boolean

        Dim tx_data(3) As Byte
        System.Console.WriteLine("DeleteReturnRoutes for node " & src_nodeid)

        Try


            tx_data(0) = &H4
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_ZW_DELETE_RETURN_ROUTE
            tx_data(3) = src_nodeid


            If Not SendData(tx_data, 4, True, src_nodeid) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Calls Transmit directly, so there is no wait for an ACK, no retry and no forwarding to
    ''' remote instances; Transmit still blocks until TransmitQ drains or 15 seconds pass.
    ''' </summary>
    Public Sub RestartController()

        Dim tx_data(2) As Byte
        Try
            tx_data(0) = &H3
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_SERIAL_API_SOFT_RESET
            Transmit(tx_data, 3)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Waits only for the ACK; the learn mode callbacks then drive m_replicationStatus and, on
    ''' completion, ControllerInfoProc.
    ''' </summary>
    Private Function SetLearnMode(ByVal mode As learn_mode_values) As Boolean
        Dim tx_data(3) As Byte

        Try


            tx_data(0) = &H4
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_ZW_SET_LEARN_MODE
            tx_data(3) = mode
            If Not SendData(tx_data, 4, False, 0) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sends the 19 bytes of nif as one SEND_DATA payload to node &amp;HFF with the default
    ''' options.
    ''' </summary>
    Public Sub SendNodeInformationFrame()

        Dim tx_data(4) As Byte


        Dim nif(20) As Byte
        nif(0) = 1
        nif(1) = 1
        nif(2) = &HC9
        nif(3) = &HC
        nif(4) = 0
        nif(5) = &H10
        nif(6) = &H3
        nif(7) = &H25
        nif(8) = &H27
        nif(9) = &H2B
        nif(10) = &H2C
        nif(11) = &H85
        nif(12) = &H72
        nif(13) = &H86
        nif(14) = &H91
        nif(15) = &H77

        nif(16) = &H73
        nif(17) = &HEF
        nif(18) = &H82

        SendFrame(&HFF, nif, 19, transmit_options_values.DEFAULT_SEND_OPTIONS)
    End Sub
    ''' <summary>
    ''' m_resetstatus is set to NOT_RESET before sending, so a caller can poll it until
    ''' ControllerModeProc sets RESET_COMPLETE.
    ''' </summary>
    Private Function SetDefault() As Boolean
        Dim tx_data(3) As Byte
        m_resetstatus = reset_status_values.NOT_RESET

        Try


            tx_data(0) = &H4
            tx_data(1) = REQUEST
            tx_data(2) = FUNC_ID_ZW_SET_DEFAULT
            tx_data(3) = &H3

            If Not SendData(tx_data, 4, False, 0) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Only sends BASIC_GET: the level arrives later as a BASIC_REPORT that
    ''' ApplicationCommandHandler passes to util.gZwave. The return value is -1 when the send fails
    ''' and 0 otherwise.
    ''' </summary>
    Public Function GetLevel(ByVal nodeid As Integer) As Integer

        Dim tx_data(1) As Byte
        System.Console.WriteLine("GetLevel, Node: " & nodeid)

        Try

            tx_data(0) = command_classes.COMMAND_CLASS_BASIC
            tx_data(1) = BASIC_GET
            If Not SendFrame(nodeid, tx_data, 2, transmit_options_values.DEFAULT_SEND_OPTIONS) Then
                util.WriteMon("Warning", "Unable to send a command to Z-Wave device " & nodeid)
                Return -1
            End If
        Catch ex As Exception
            util.WriteMon("Warning", "Z-Wave GetLevel: " & ex.Message)
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' Sends class 0, command 0 (COMMAND_CLASS_NO_OPERATION) with the caller's options, so the
    ''' result shows only whether the node answered the transmission.
    ''' </summary>
    Public Function NullCommand(ByVal nodeid As Integer, ByVal send_options As transmit_options_values) As Boolean
        Dim tx_data(1) As Byte
        System.Console.WriteLine("NullCommand, Node: " & nodeid)

        Try

            tx_data(0) = 0
            tx_data(1) = 0
            If Not SendFrame(nodeid, tx_data, 2, send_options) Then
                util.WriteMon("Warning", "Unable to send a NULL command to Z-Wave device " & nodeid)
                Return False
            End If
        Catch ex As Exception
            util.WriteMon("Warning", "Z-Wave NullCommand: " & ex.Message)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Wraps a command in a SEND_DATA request: length, type, function, node, payload length,
    ''' payload, options and callback ID 3. For a 2-byte BASIC_GET to node n the request is 09 00 13
    ''' n 02 20 02 05 03, and the count is frame_length + 7.
    ''' </summary>
    Private Function SendFrame(ByVal nodeid As Integer, ByVal frame() As Byte, ByVal frame_length As Integer, ByVal txoptions As transmit_options_values) As Boolean
        Dim index As Integer

        Try


            Dim TX(6 + frame_length + 1) As Byte
            TX(1) = REQUEST
            TX(2) = FUNC_ID_ZW_SEND_DATA
            TX(3) = nodeid
            TX(4) = frame_length

            index = 5

            If frame_length > 0 Then
                For n = 0 To frame_length - 1
                    TX(index) = frame(n)
                    index += 1
                Next
            End If

            TX(index) = txoptions
            TX(index + 1) = &H3

            TX(0) = index + 2

            ' A failed SendData, which already tries twice, is repeated once, so one call can
            ' transmit the frame up to four times.
            If Not SendData(TX, index + 2, True, nodeid) Then
                If Not SendData(TX, index + 2, True, nodeid) Then
                    Return False
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
        ' With InterfaceVersion 2, each successful send is followed by a 500 ms pause before
        ' returning.
        If InterfaceVersion = 2 Then
            System.Threading.Thread.Sleep(500)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Like SendFrame, but byte 3 is the node count and the node IDs follow before the payload
    ''' length. With 2 nodes and 3 payload bytes, TX(0) and the count come to 12.
    ''' </summary>
    Public Function SendFrameMulti(ByVal number_of_nodes As Integer, ByVal nodelist() As String, _
                                   ByVal frame() As Byte, ByVal frame_length As Integer, _
                                      ByVal txoptions As transmit_options_values) As Boolean
        Dim index As Integer
        Try

            Dim TX(6 + frame_length + number_of_nodes + 1 + 1) As Byte
            TX(1) = REQUEST
            TX(2) = FUNC_ID_ZW_SEND_DATA_MULTI
            TX(3) = number_of_nodes
            Dim n As Integer
            For n = 0 To number_of_nodes - 1
                TX(4 + n) = Val(nodelist(n))
            Next

            index = 4 + number_of_nodes
            TX(index) = frame_length
            index += 1
            If frame_length > 0 Then
                For n = 0 To frame_length - 1
                    TX(index) = frame(n)
                    index += 1
                Next
            End If

            TX(index) = txoptions
            TX(index + 1) = &H3

            TX(0) = index + 2

            ' Passes the controller's own NodeID as the node for SendData, so forwarding to a
            ' remote instance depends on that entry's remote_interface.
            If Not SendData(TX, index + 2, True, NodeID) Then
                If Not SendData(TX, index + 2, True, NodeID) Then
                    Return False
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
        If InterfaceVersion = 2 Then
            System.Threading.Thread.Sleep(500)
        End If
        Return True
    End Function


    ''' <summary>
    ''' Reply to GetNodeProtocolInfo: bytes 3 to 8 are capability, security, reserved and the three
    ''' node types, stored for CurrentNode.
    ''' </summary>
    Private Sub ProcessNodeInfo(ByVal rbuf() As Byte)
        Dim node_id As Integer
        node_id = CurrentNode
        System.Console.WriteLine("ProcessNodeInfo->Node: " & node_id & "Capabilities: " & Hex(rbuf(3)) & " basic: " & rbuf(6) & " generic: " & rbuf(7))


        Try
            nodes(node_id).capability = rbuf(3)
            nodes(node_id).security = rbuf(4)
            nodes(node_id).reserved = rbuf(5)
            nodes(node_id).nodetype_basic = rbuf(6)
            nodes(node_id).nodetype_generic = rbuf(7)
            nodes(node_id).nodetype_specific = rbuf(8)

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Hold the exception text from the last failed save or restore; each is cleared when its
    ''' method starts.
    ''' </summary>
    Public SaveNodeInfoError As String
    Public RestoreNodeInfoError As String


    Public Function SaveNodeInfoToFile(ByVal fname As String) As Boolean
        Dim i As Integer
        Dim outstr As String = ""
        Try


            SaveNodeInfoError = ""


            Dim gc As Integer
            For i = 1 To 255
                If nodes(i).exists Then
                    gc = nodes(i).nodetype_generic

                    outstr &= i.ToString & "," & nodes(i).capability.ToString & "," & nodes(i).security.ToString & "," & nodes(i).reserved.ToString & "," & _
                            nodes(i).nodetype_basic.ToString & "," & gc.ToString & "," & nodes(i).nodetype_specific.ToString & vbCrLf
                End If


            Next

            Dim d As String = Hex(HomeIDRaw(0))

            If Len(d) = 1 Then
                d = "0" & d
            End If
            ' The first write replaces any existing file; every later write appends.
            My.Computer.FileSystem.WriteAllText(fname, d, False)
            d = Hex(HomeIDRaw(1))
            If Len(d) = 1 Then
                d = "0" & d
            End If
            My.Computer.FileSystem.WriteAllText(fname, d, True)
            d = Hex(HomeIDRaw(2))
            If Len(d) = 1 Then
                d = "0" & d
            End If
            My.Computer.FileSystem.WriteAllText(fname, d, True)
            d = Hex(HomeIDRaw(3))
            If Len(d) = 1 Then
                d = "0" & d
            End If
            My.Computer.FileSystem.WriteAllText(fname, d & vbCrLf, True)

            My.Computer.FileSystem.WriteAllText(fname, NodeID.ToString & vbCrLf, True)

            My.Computer.FileSystem.WriteAllText(fname, outstr, True)

        Catch ex As Exception
            util.WriteMon("Error", "Saving Z-Wave node information to file: " & ex.Message)

            SaveNodeInfoError = ex.Message
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Reads a file in SaveNodeInfoToFile's format. The home ID and controller node go back through
    ''' a STORE_HOME_ID request, and each node line through a STORE_NODE_INFO request. The
    ''' controller is then soft-reset and util.wait(5) is called before returning.
    ''' </summary>
    Public Function RestoreNodeInfoFromFile(ByVal fname As String) As Boolean
        Dim i As Integer
        Dim s As String
        Dim spl() As String
        Dim buf(9) As Byte
        RestoreNodeInfoError = ""
        Dim file_data As String
        Try
            file_data = My.Computer.FileSystem.ReadAllText(fname)
        Catch ex As Exception
            RestoreNodeInfoError = "File error: " & ex.Message
            Return False
        End Try

        ' Lines(0) and Lines(1) must exist; they are read outside any Try, so a file without a
        ' line break throws from this method.
        Dim Lines() As String = Split(file_data, vbCrLf)


        ' An 8-byte request: the four home ID bytes parsed from pairs of hex digits, then the
        ' controller node ID.
        buf(0) = 8
        buf(1) = REQUEST
        buf(2) = FUNC_ID_STORE_HOME_ID

        buf(3) = util.HexToDec(Mid(Lines(0), 1, 2))
        buf(4) = util.HexToDec(Mid(Lines(0), 3, 2))
        buf(5) = util.HexToDec(Mid(Lines(0), 5, 2))
        buf(6) = util.HexToDec(Mid(Lines(0), 7, 2))
        buf(7) = Val(Lines(1))
        If Not SendData(buf, 8, False, 0) Then
            RestoreNodeInfoError = "Error sending information to interface"
            Return False
        End If
        ' The file ends with a line break, so the last element is empty and is skipped by the
        ' check below; a line with fewer than seven fields throws and ends the restore with its
        ' message.
        For i = 2 To UBound(Lines)
            s = Lines(i)

            s = s.Replace(vbLf, "")
            If s <> "" Then

                spl = s.Split(",")
                Try
                    buf(0) = 10
                    buf(1) = REQUEST
                    buf(2) = FUNC_ID_STORE_NODE_INFO
                    buf(3) = Val(spl(0))
                    buf(4) = Val(spl(1))
                    buf(5) = Val(spl(2))
                    buf(6) = Val(spl(3))
                    buf(7) = Val(spl(4))
                    buf(8) = Val(spl(5))
                    buf(9) = Val(spl(6))

                    If Not SendData(buf, 10, False, 0) Then
                        RestoreNodeInfoError = "Error sending information to interface"
                        Return False
                    End If
                Catch ex As Exception
                    RestoreNodeInfoError = ex.Message
                    Return False
                End Try
            End If
        Next
        ' The soft reset is sent without waiting for an ACK.
        RestartController()

        util.wait(5)
        Return True
    End Function
    ''' <summary>
    ''' Node 0, the controller itself and every node while GetControllerInfo runs count as
    ''' listening; otherwise bit &amp;H80 of capability decides, so &amp;HD3 gives True and &amp;H53
    ''' gives False.
    ''' </summary>
    Public Function IsListening(ByVal node_id As Integer) As Boolean
        If node_id = 0 Or node_id = NodeID Or GettingControllerInfo Then
            Return True
        Else
            If (nodes(node_id).capability And &H80) Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ' Response to GetInitData
    Private Sub ProcessInitData(ByVal rbuf() As Byte)
        ' Reply to GetInitData: byte 3 is InterfaceVersion, byte 4 holds the mode bits, byte 5 the
        ' bitmap length, and the node bitmap starts at byte 6.
        Dim len As Integer
        Dim i, nodes_byte, tmp_node As Integer
        Dim bit As Byte
        Try


            InterfaceVersion = rbuf(3)

            If rbuf(4) And &H4 Then
                m_ControllerMode = controller_mode_values.CONTROLLER_SECONDARY
            Else
                m_ControllerMode = controller_mode_values.CONTROLLER_PRIMARY
            End If
            len = rbuf(5)


            ' Bit n of bitmap byte i stands for node i * 8 + n + 1: a first byte of &H05 marks
            ' nodes 1 and 3 as present and nodes 2 and 4 to 8 as absent.
            tmp_node = 1
            For i = 0 To len - 1
                nodes_byte = rbuf(i + 6)

                bit = 1
                For n = 0 To 7
                    ' Node IDs above 256 have no slot in nodes and are ignored.
                    If tmp_node > UBound(nodes) Then Exit For
                    If nodes_byte And bit Then
                        nodes(tmp_node).exists = True
                    Else
                        nodes(tmp_node).exists = False
                    End If
                    tmp_node += 1
                    ' The bit is not doubled after bit 7, since 128 * 2 does not fit in a Byte.
                    If n < 7 Then
                        bit = bit * 2
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sends one request and blocks the caller. It waits for an ACK or NAK, and if
    ''' wait_for_response is set, for ResponseReceived; each wait is limited to 20 seconds and the
    ''' whole exchange is tried twice. It also forwards to a remote instance and restarts a stopped
    ''' COM-port receive thread.
    ''' </summary>
    Private Function SendData(ByVal buf() As Byte, ByVal count As Integer, _
         ByVal wait_for_response As Boolean, ByVal node_id As Integer, Optional ByVal IgnoreRemoteInterfaces As Boolean = False) As Boolean
        Dim srv_id As Integer
        If Not IgnoreRemoteInterfaces Then
            ' node_id indexes nodes, so it must lie between 0 and 256; 0 is passed for requests
            ' that have no target node.
            srv_id = Me.nodes(node_id).remote_interface
            If srv_id <> 0 Then
                'if we need to transmit via remote interface
                Dim z As ZwaveAPI = Nothing
                ' When no instance in util.gZwaveRemoteCol has that NodeID, the request falls
                ' through and goes out on this interface.
                For Each r As ZwaveAPI In util.gZwaveRemoteCol
                    If r.NodeID = srv_id Then
                        z = r
                        Exit For
                    End If
                Next
                'As a safeguard the Z-Wave node -> remote interface link will not be followed
                'because it might get stuck in a loop - instead we MUST search the remote interface list remotely (IgnenoreRemoteInterfaces = false)
                If Not z Is Nothing Then Return z.SendData(buf, count, wait_for_response, node_id, False)
            End If

        End If


        System.Console.WriteLine("Sending data packet, try 1 for node " & node_id)
        Dim t, n_try As Integer
        Dim dt As DateTime
' Reached first and again from the ACK-timeout paths when the receive thread has stopped; only a
' nonzero ComPort triggers the restart below.
CheckReceiveThread:
        If ExitReceiveThread Then
            If ComPort <> 0 Then
                util.WriteMon("ZWAVE", "Resetting Interface...")
                Try
                    ExitReceiveThread = True
                    t = 0
                    ' Waits up to 10 seconds for the old thread to end before aborting it.
                    Do
                        System.Threading.Thread.Sleep(10)
                        t += 10
                    Loop While RThread.IsAlive And t < 10000
                Catch ex As Exception
                    util.WriteMon("Error", "Aborting z-wave receive thread: " & ex.Message)
                End Try

                Try
                    RThread.Abort()
                Catch ex As Exception

                End Try
                Try
                    ' Runs a command from util.gExePath with a hidden window and waits for it to
                    ' finish, before a new receive thread opens the port again.
                    Shell(util.gExePath & "\devcon restart USB\VID_04FC*", AppWinStyle.Hide, True)
                Catch ex As Exception
                    util.WriteMon("Error", "Running devcon: " & ex.Message)

                End Try

                'Should restart!
                Try
                    ExitReceiveThread = False
                    RThread = New System.Threading.Thread(AddressOf RThreadProc)
                    RThread.CurrentCulture = util.HSCulture
                    RThread.Start()
                Catch ex As Exception
                    util.WriteMon("Error", "Starting z-wave receive thread: " & ex.Message)
                End Try
                util.WriteMon("ZWAVE", "Interface Reset")
            End If
        End If

        ' Each try sends the request again from the start; the For resets n_try whenever control
        ' jumps back to CheckReceiveThread.
        For n_try = 1 To 2
            Try


                ' Both flags are cleared before Transmit, so a response left from an earlier
                ' request cannot end this wait.
                ResponseStatus = 0
                ResponseReceived = False

                RequestNodeID = node_id

                ' RequestFunctionID lets ProcessFrame ignore init data and protocol info responses
                ' that belong to a different request.
                RequestFunctionID = buf(2)
                ' Returns only after the receive thread has drained TransmitQ or 15 seconds have
                ' passed, so the ACK wait starts after the write.
                Transmit(buf, count)

                System.Console.WriteLine("Waiting for ACK...")
                dt = Now
                Do
                    System.Threading.Thread.Sleep(10)
                    Application.DoEvents()
                    ' The limit is more than 20 whole seconds as counted by DateDiff; the first
                    ' timeout retries, and the second gives up with NotGettingAcks set.
                    If DateDiff(DateInterval.Second, dt, Now) > 20 Then
                        If n_try = 1 Then
                            System.Console.WriteLine("No ACK received from Z-Wave send frame, re-trying")
                            ' If the receive thread stopped during the wait, control goes back to
                            ' restart it and both tries start over.
                            If ExitReceiveThread Then
                                GoTo CheckReceiveThread
                            End If
                            GoTo post_loop 'retry
                        Else
                            System.Console.WriteLine("No ACK received from Z-Wave send frame, aborting send")
                            If ExitReceiveThread Then
                                GoTo CheckReceiveThread
                            End If

                            NotGettingAcks = True
                            Return False

                        End If
                    End If
                Loop Until GotAck Or GotNak

                ' A NAK or CAN retries the send; the second NAK falls out of the loop and returns
                ' False.
                NotGettingAcks = False
                If GotAck Then
                    System.Console.WriteLine("Got ACK in SendData")
                ElseIf GotNak Then
                    System.Console.WriteLine("Got NAK in SendData, re-trying send")
                    GoTo post_loop 'retry
                End If
                ' Without wait_for_response the ACK alone counts as success.
                If wait_for_response Then
                    System.Console.WriteLine("Waiting for response packet...")
                    dt = Now
                    Do
                        System.Threading.Thread.Sleep(10)
                        Application.DoEvents()
                        If DateDiff(DateInterval.Second, dt, Now) > 20 Then
                            If n_try = 1 Then
                                System.Console.WriteLine("No response received from Z-Wave send frame, re-trying")
                                GoTo post_loop 'retry
                            Else
                                System.Console.WriteLine("No response received from Z-Wave send frame, aborting send")
                                Return False
                            End If
                        End If
                    Loop Until ResponseReceived

                    '*******
                    If ResponseStatus = 1 Then
                        System.Console.WriteLine("Got Response in SendData, ERROR no ACK received")
                    ElseIf ResponseStatus = 0 Then
                        System.Console.WriteLine("Got Response in SendData, Successful")
                    ElseIf ResponseStatus = 2 Then
                        System.Console.WriteLine("Got Response in SendData, ERROR-Transmit Error")
                    ElseIf ResponseStatus = &H81 Then
                        System.Console.WriteLine("Got Response in SendData, Node information was not received")
                    End If
                    ' Only ResponseStatus 0 is success; the values 1, 2 and &H81 are logged above,
                    ' and any other nonzero value also fails.
                    If ResponseStatus <> 0 Then
                        Return False
                    End If
                    Return True
                End If

                ' Reached only when wait_for_response is False.
                Return True
            Catch ex As Exception
                If Not util.gStartShutdown Then
                    util.WriteMon("Error", "In Z-Wave SendData: " & ex.Message)
                End If

                Return False
            End Try

Post_Loop:
        Next
        ' Both tries answered with NAK or CAN: the controller refused the request.
        Return False
    End Function


    ''' <summary>
    ''' Queues the bytes for the receive thread and waits until TransmitQ is empty or 15 seconds
    ''' pass. The wait covers the whole queue, not just this item, and returns with no sign of
    ''' whether the write happened.
    ''' </summary>
    Private Sub SerialOut(ByVal buf() As Byte, ByVal count As Integer)
        Try


            Dim itr As New transmitq_item
            itr.buf = buf
            itr.count = count

            TransmitQ.Enqueue(itr)
            Dim dt As DateTime = Now
            Do
                System.Threading.Thread.Sleep(10)
                Application.DoEvents()
            Loop While TransmitQ.Count > 0 And DateDiff(DateInterval.Second, dt, Now) < 15

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Frames a request for the wire as SOF, the request bytes and then the checksum: the request
    ''' 03 00 02 goes out as 01 03 00 02 FE.
    ''' </summary>
    Private Sub Transmit(ByVal buf() As Byte, ByVal count As Integer)

        Dim sof(0) As Byte
        Try

            ' Sizes sof to count + 3 elements; SerialOut is told to write count + 2 of them, so
            ' the last slot is never sent.
            ReDim sof(count + 2 - 1 + 1)


            sof(0) = &H1
            buf.CopyTo(sof, 1)
            sof(count + 1) = ComputeCheckSum(buf, 0, count)
            SerialOut(sof, count + 2)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Reloads the controller view in order: init data, the protocol info of each node marked
    ''' present, this controller's node information, then its home ID and node ID. If the init data
    ''' request fails, none of the later steps run. IsListening reports every node as listening
    ''' while this runs.
    ''' </summary>
    Public Sub GetControllerInfo()
        GettingControllerInfo = True
        If Not GetInitData() Then
            util.WriteMon("Warning", "In Z-Wave init, no response getting intialization information.")

        Else
            ' Nodes are queried one at a time; each GetNodeProtocolInfo blocks until its reply or
            ' its timeout.
            For i = 1 To UBound(nodes)
                If nodes(i).exists Then
                    System.Console.WriteLine("Node " & i)
                    GetNodeProtocolInfo(i)
                End If
            Next


            ' Listening flag &H1 and specific 0, sent without waiting for a reply.
            ApplicationNodeInformation(&H1, GenericNodeTypes.NODE_TYPE_STATIC_CONTROLLER, 0)    'Set node_info frame



            ' Runs last, so NodeID and HomeID are refreshed after every node's protocol info has
            ' been read.
            MemoryGetID()
        End If

        GettingControllerInfo = False
    End Sub
    ''' <summary>
    ''' The log line is written before SetDefault is sent and does not depend on its result.
    ''' </summary>
    Public Sub ResetController()
        util.WriteMon("Info", "Z-Wave Interface has been reset to its defaults")

        SetDefault()

    End Sub
    Public Sub GetLevelQuick(ByVal nodes As String)

    End Sub

    ''' <summary>
    ''' Sends BASIC_SET with the command as the value to a comma-separated node list. Entries whose
    ''' Val is 0 are skipped, so "3,0,x,7" targets 3 and 7. It returns 1 when no nodes remain, -1
    ''' when a single-node send fails, and 0 otherwise.
    ''' </summary>
    Public Function SendBasicCommand(ByVal command As Integer, ByVal nodes As String, ByVal send_options As transmit_options_values) As Integer
        Dim nodelist() As String
        Dim tx_data(2) As Byte
        Dim number_of_nodes As Integer
        tx_data(0) = command_classes.COMMAND_CLASS_BASIC
        tx_data(1) = BASIC_SET
        tx_data(2) = command

        nodelist = Split(nodes, ",")

        For n = 0 To UBound(nodelist)

            Try
                If Val(nodelist(n)) <> 0 Then
                    number_of_nodes += 1
                End If
            Catch ex As Exception

            End Try

        Next

        If number_of_nodes = 0 Then
            Return 1 ' No nodes to set
        End If
        ' Several nodes go out in one multi request that carries only the nonzero entries.
        If number_of_nodes > 1 Then

            SendFrameMulti(number_of_nodes, Array.FindAll(nodelist, Function(s) Val(s) <> 0), tx_data, 3, send_options)

        Else

            ' Exactly one nonzero entry is left here, so this loop sends one frame.
            For n = 0 To UBound(nodelist)
                If Val(nodelist(n)) <> 0 Then
                    If Not SendFrame(CInt(Val(nodelist(n))), tx_data, 3, send_options) Then
                        Return -1
                    End If
                End If
            Next


        End If

        Return 0 'Passed
    End Function
    ''' <summary>
    ''' m_reportBufferLen is cleared first, so a nonzero length afterwards comes from a report
    ''' received after this call started; byte_data needs at least two bytes for the log line.
    ''' </summary>
    Public Function SendRaw(ByVal nodeid As Integer, ByVal byte_data() As Byte, ByVal length As Integer) As Integer
        m_reportBufferLen = 0
        System.Console.WriteLine("Sending raw data: " & Hex(byte_data(0)) & " " & Hex(byte_data(1)))


        If Not SendFrame(nodeid, byte_data, length, transmit_options_values.DEFAULT_SEND_OPTIONS) Then
            ' The warning appears only when bit 64 of util.gDebug is set.
            If (util.gDebug And 64) = 64 Then
                util.WriteMon("Warning", "No response from Z-Wave device at node " & nodeid)

            End If
            Return -1
        End If
        Return 0 'Passed
    End Function
    ''' <summary>
    ''' Interface version 2 receives through the new-controller request; other versions turn learn
    ''' mode on, and the learn mode callbacks then drive the rest.
    ''' </summary>
    Public Sub ReplicationReceive()

        m_replicationStatus = replication_status_values.REPLICATION_STARTED

        'Part of receiving an entire replication set for a remote
        CooperReplicationDataValid = False

        If InterfaceVersion = 2 Then
            StartReplication(new_controller_values.NEW_CTRL_STATE_RECEIVE)
        Else
            SetLearnMode(learn_mode_values.LEARN_MODE_ON)

        End If
    End Sub

    ''' <summary>
    ''' Version 2 uses the new-controller send mode; other versions include a controller through
    ''' add-node, or through controller change when MakePrimary is set.
    ''' </summary>
    Public Sub ReplicationSend(ByVal MakePrimary As Boolean)

        m_replicationStatus = replication_status_values.REPLICATION_STARTED

        If InterfaceVersion = 2 Then
            StartReplication(new_controller_values.NEW_CTRL_STATE_SEND)
        Else
            StartReplicationSend(new_node_values.ADD_NODE_CONTROLLER, MakePrimary)
        End If
    End Sub

    ''' <summary>
    ''' Every receive loop ends once ExitReceiveThread is set. ShutDown waits for the thread to end,
    ''' so the one that Init starts next is the only one on the queues.
    ''' </summary>
    Public Sub ShutDown()
        Try
            ' The thread ends before the Ethernet client closes, so it cannot reconnect. Init sets
            ' the new interface type first, so the client is closed whatever that type is.
            ExitReceiveThread = True
            ' Join has no time limit, so ShutDown returns only after the receive loop notices the
            ' flag.
            If Not (RThread Is Nothing) Then RThread.Join()
            If Not (client Is Nothing) Then client.Close()
        Catch ex As Exception

        End Try
        If gInterfaceType = ZwaveInterfaceType.BOCA_ETHERNET Then
            Try

            Catch ex As Exception

            End Try
        Else
            Try
                ' The FT_ handle is closed whenever it is not -1, on every non-Ethernet path.
                If FT_Handle <> -1 Then
                    FT_Close(FT_Handle)
                End If
            Catch ex As Exception

            End Try
            Try
                If Not (rs232 Is Nothing) Then
                    If rs232.IsOpen Then
                        rs232.Close()
                    End If
                End If
            Catch ex As Exception

            End Try
            Try
                If Not (RThread Is Nothing) Then
                    If RThread.IsAlive Then
                        ExitReceiveThread = True
                    End If
                End If
            Catch ex As Exception

            End Try

        End If
        ' Cleared whether or not the closes above succeeded.
        Initialized = False
    End Sub
    ''' <summary>
    ''' Always returns an empty string; the effect is the refreshed node table.
    ''' </summary>
    Public Function ReloadNodesFromInterface() As String

        GetControllerInfo()
        Return ""
    End Function
    ''' <summary>
    ''' Creates the synchronized queue wrappers and records the link settings. It then stops any
    ''' earlier thread, starts a new receive thread and waits up to 10 seconds for PortInitStatus.
    ''' Once the link is up it loads controller info, capabilities and version. It returns "" on
    ''' success or an error text.
    ''' </summary>
    Public Function Init(ByVal port As Integer, ByVal ipaddress As String, ByVal InterfaceType As ZwaveInterfaceType) As String
        ' New wrappers are made over the same backing queues, so anything left in them from a
        ' previous session is still there.
        TransmitQ = Queue.Synchronized(TransmitQReal)
        FramesQ = Queue.Synchronized(FramesQReal)
        Select Case InterfaceType
            Case ZwaveInterfaceType.BOCA_ETHERNET
                gEthernetPort = port
                gIPAddress = ipaddress
                gInterfaceType = ZwaveInterfaceType.BOCA_ETHERNET

            Case ZwaveInterfaceType.COMPORT_USB
                ComPort = port
                gInterfaceType = ZwaveInterfaceType.COMPORT_USB
            Case ZwaveInterfaceType.USB_HID
                ComPort = port
                gInterfaceType = ZwaveInterfaceType.USB_HID
        End Select


        ' Closes any previous port and ends the old receive thread before the new thread starts.
        ShutDown()
        ' Clears the half-received frame state from any earlier session before the new thread
        ' reads.
        Reset()
        ExitReceiveThread = False
        RThread = New Threading.Thread(AddressOf RThreadProc)
        RThread.CurrentCulture = util.HSCulture
        RThread.Start()
        Dim t As Integer
        ' t grows by 10 per pass, so it reaches exactly 10000 after 1000 passes, about 10 seconds
        ' of sleeping.
        Do
            System.Threading.Thread.Sleep(10)
            t += 10
            If t = 10000 Then
                Exit Do
            End If
            Application.DoEvents()

        Loop Until PortInitStatus <> ""

        ' Still empty means the receive thread has reported neither success nor failure within the
        ' limit.
        If PortInitStatus = "" Then
            Return "Timeout looking for Z-Wave interface."
        End If
        If PortInitStatus <> "ok" Then
            Return PortInitStatus
        Else

            ' GetInitData cleared InterfaceVersion, so a value of 0 afterwards means the
            ' controller did not answer.
            GetControllerInfo()
            Dim i As Integer
            Try
                i = UBound(Split(GetNodeList, ";"))
            Catch ex As Exception

            End Try

            util.WriteMon("Info", "Found " & Str(i) & " Z-Wave nodes")
            util.WriteMon("Info", "Z-Wave interface version: " & InterfaceVersion.ToString)
            util.WriteMon("Info", "Z-Wave interface node ID: " & NodeID.ToString)
            If InterfaceVersion = 0 Then
                Return "Could not communicate with the interface to get the version."
            End If
            ' Capabilities are requested only from version 4 on, so FWVersion and ManufacID stay
            ' unset for older interfaces.
            If InterfaceVersion >= 4 Then
                SerialAPICapabilities()
            End If
            ' Initialized is set even if this version request fails.
            GetControllerVersion()


            Initialized = True

            Return ""
        End If
    End Function
    'Returns whether this Z-Wave controller is a ZTroller
    Public Function IsZTroller() As Boolean
        'Manufacturer ID 001E = Aspire ZTroller
        If ManufacID = "001E" Then
            ' ManufacID is set only by a capabilities response, so this is False until one has
            ' been handled.
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Builds "id,generic;" for each node present except the controller itself; nodes 2 and 5 with
    ''' generic types 16 and 17 give "2,16;5,17;".
    ''' </summary>
    Public Function GetNodeList() As String
        Dim i As Integer
        Dim out As String = ""
        For i = 1 To UBound(nodes)
            If nodes(i).exists Then
                If i = Me.NodeID Then
                    Continue For
                End If
                out &= i & "," & nodes(i).nodetype_generic & ";"

            End If
        Next

        Return out
    End Function
    ''' <summary>
    ''' Sends both stop requests, covering the new-controller path used with InterfaceVersion 2 and
    ''' the learn mode path used otherwise; m_replicationStatus is set to ABORT before either is
    ''' sent.
    ''' </summary>
    Public Sub ReplicationRecieveAbort()
        m_replicationStatus = replication_status_values.REPLICATION_ABORT
        StartReplication(new_controller_values.NEW_CTRL_STATE_ABORT)
        SetLearnMode(learn_mode_values.LEARN_MODE_OFF)
    End Sub
End Class
