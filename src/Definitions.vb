''' <summary>
''' Declares the shared enumerations and event delegate signatures that the rest of the program uses
''' for error codes, communication state, control-file entries, form modes and dialog results. Every
''' enum member has an explicit value, so the order of declaration does not change any number. For
''' example, ComPortEmpty = 206 sits before ComPortOpenError = 203. The task and update-check
''' delegates pass both sender and event arguments ByRef, so a handler may reassign the variables
''' the raiser passed in.
''' </summary>
Public Enum BTComRelayAppError
    ''' <summary>
    ''' Codes are grouped by hundreds: 0 to 2 are general, 101 to 109 cover control and device files
    ''' and Bluetooth search, pairing and removal, 201 to 206 cover the COM port, 301 is an unknown
    ''' command and 401 is the send-text file.
    ''' </summary>
    NoError = 0
    FatalError = 1
    SystemSequenceError = 2
    CtrlFileDupicateEntry = 101
    CtrlFileNotFound = 102
    DeviceFileNotFound = 103
    DeviceNoNotInDeviceFile = 104
    CannotRemoveBluetoothDevice = 105
    PairingNoNotInSearchFile = 106
    CannotPairingBluetoothDevice = 107
    CannotFindComPort = 108
    CannotPairingBluetoothDeviceSetPIN = 109
    ComPortNotOpened = 201
    ComPortAlreadyOpened = 202
    ComPortEmpty = 206
    ComPortOpenError = 203
    UndefinedCommand = 301
    ComPortSendError = 204
    SerialSequenceError = 205
    CannotOpenSendText = 401
End Enum

Public Enum CellAlignment
    Left = 1
    Center = 2
    Right = 4
End Enum

Public Enum CommunicationSequenceType
    None = 0
    Type0 = 1
    Type1 = 2
End Enum

Public Enum CommunicationStatus
    Stopped = 0
    Idle = 1
    SearchDevice = 2
    Pairing = 3
    Connect = 4
    InConnection = 5
    Disconnect = 6
    DataTransmit = 7
End Enum

Public Enum ControlCommand
    SearchStart = 1
    PairingStart = 2
    DeleteStart = 3
    ConnectStart = 4
    DisconnectStart = 5
    SendStart = 6
    HRCommStart = 7
    RRCommStart = 8
End Enum

Public Enum ControlEntry
    ''' <summary>
    ''' The eight start entries use the same values as ControlCommand, so 1 to 8 names the same
    ''' operation in both enums. Entries 101 to 106 have no ControlCommand counterpart.
    ''' </summary>
    SearchStart = 1
    PairingStart = 2
    PairingDevice = 101
    PairingPIN = 102
    DeleteStart = 3
    DeleteDevice = 103
    ConnectStart = 4
    ConnectDevice = 104
    DisconnectStart = 5
    SendStart = 6
    HRCommStart = 7
    RRCommStart = 8
    RecvType = 105
    Log = 106
End Enum

Public Enum DeviceEntryFormMode
    Insert = 0
    Modify = 1
    Delete = 2
End Enum

Public Enum DialogUserResponse
    Cancel = 0
    Proceed = 1
End Enum

Public Enum MainWinEUScreenStatus
    DeviceSelect = 0
    DeviceDownloading = 1
    MeasuredValuesShown = 2
    DeviceAdding = 3
    DeviceDeleting = 4
End Enum

Public Enum MessageFormType
    ErrorMessage = 0
    ConfirmMessage = 1
End Enum

''' <summary>
''' These four task signatures are identical, so one handler method can be attached to any of them.
''' </summary>
Public Delegate Sub TaskAbendedEventDelegate(ByRef sender As Object, ByRef e As TaskEventArgs)
Public Delegate Sub TaskCompletedEventDelegate(ByRef sender As Object, ByRef e As TaskEventArgs)
Public Delegate Sub TaskProgressEventDelegate(ByRef sender As Object, ByRef e As TaskEventArgs)
Public Delegate Sub TaskStartedEventDelegate(ByRef sender As Object, ByRef e As TaskEventArgs)
Public Delegate Sub UpdateCheckCompleteDelegate(ByRef sender As Object, ByRef e As EventArgs)
Public Delegate Sub UpdateCheckCompleteRestartDelegate(ByRef sender As Object, ByRef e As EventArgs)
