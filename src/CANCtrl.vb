' Turns a Modbus RTU link into a controller for a CAN bus device. All settings live in Config;
' nothing reaches the device until Open or WriteHardwareConfig flattens it into the 110-register
' Config_Regs image with ConfigStru2Regs, and ReadHardwareConfig runs the reverse through
' Regs2ConfigStru. Once Open succeeds, IamOpened gates the CANtransmit family, which packs each
' frame into an 8-register slot, while PC_Slave_WriteMultipleRegisters turns register writes from
' the device into frame and status events. Close only sets closeSignal; a later status frame
' clears it together with IamOpened, and Open waits for that. Settings can also be saved to and
' loaded from a binary file.
Imports BiModbusRTU_M
Imports System.IO
Imports System.Threading.Thread
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization
Imports System.ComponentModel

''' <summary>
''' Derives from the Modbus RTU component, so the serial port, the synchronous and asynchronous
''' register calls, and the slave-side write event all come from the base. This class adds the CAN
''' register layout and the opened/closing state on top, and it reaches the base only through
''' MyBase.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class CANCtrl
    Inherits BiModbusRTU_M.BiModbusRTU_M
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Disposes the designer container first, and the Finally always calls the base Dispose, so the
    ''' base's resources are released even if the container's disposal throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not (components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    'To hide all parents event
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Shadows Event Slave_WriteMultipleRegisters(ByVal address As System.UInt16, ByVal quantity As System.UInt32, ByVal registers As System.Int16())


    ''' <summary>
    ''' Host-side copy of every CAN setting. The setters, Load and Regs2ConfigStru change only this
    ''' structure, and ConfigStru2Regs flattens it for the device, so an edit takes effect only at
    ''' the next Open or WriteHardwareConfig.
    ''' </summary>
    Private Config As ConfigTag
    ''' <summary>
    ''' Register image of Config with indexes 0 to 109, which is 110 registers. ConfigStru2Regs sets
    ''' the layout, Regs2ConfigStru reads the same positions back, and ReadHardwareConfig fills it
    ''' directly from the device.
    ''' </summary>
    Private Config_Regs(109) As Int16
    ''' <summary>
    ''' True from the moment Close sends its request until a status frame with registers(3) = -251
    ''' arrives or a base reset is seen. While it is True, Open spins in its wait loop.
    ''' </summary>
    Private closeSignal As Boolean = False
    ''' <summary>
    ''' Set only after the configuration write in Open succeeds. It is cleared by the confirming
    ''' status frame or by a detected base reset. CANtransmit, EnableCAN, ReadHardwareConfig and
    ''' StoreICConfigToFlash branch on it.
    ''' </summary>
    Private IamOpened As Boolean = False

    'To hide parent functions & properties, reference
    ' "Hide Overloads property" at http://blogs.msdn.com/b/vbteam/archive/2005/02/01/364733.aspx
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Overloads Function WriteMultipleRegisters(ByVal address As System.UInt16, ByVal quantity As System.UInt16, ByVal registers() As System.Int16) As BiModbusRTU_M.Result
        WriteMultipleRegisters = BiModbusRTU_M.Result.InvalidSlaveAddress
    End Function
    ''' <summary>
    ''' Outside callers always see no reset here. Open and ReadHardwareConfig call MyBase.getReset
    ''' to read the base's real flag.
    ''' </summary>
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Overloads Function getReset() As Boolean
        getReset = False
    End Function
    ''' <summary>
    ''' Does nothing when called through this type; only the internal MyBase.clearReset calls reset
    ''' the base flag.
    ''' </summary>
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Overloads Sub clearReset()
    End Sub
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Overloads Function WriteUserDefinedRegisters(ByVal fc As System.Byte, ByVal address As System.UInt16, ByVal quantity As UInt16, ByVal registers() As System.Int16) As BiModbusRTU_M.Result
        WriteUserDefinedRegisters = BiModbusRTU_M.Result.InvalidSlaveAddress
    End Function

    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Overloads Function ReadUserDefinedRegisters(ByVal fc As System.Byte, ByVal address As System.UInt16, ByVal quantity As System.UInt16, ByVal registers() As System.Int16) As BiModbusRTU_M.Result
        ReadUserDefinedRegisters = BiModbusRTU_M.Result.InvalidSlaveAddress
    End Function

    ''' <summary>
    ''' The _Sync variants are hidden in the same way. Open, ResetMCU, Close, ReadHardwareConfig,
    ''' WriteHardwareConfig and StoreICConfigToFlash call the base versions through MyBase, so they
    ''' bypass these stubs.
    ''' </summary>
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Overloads Function WriteMultipleRegisters_Sync(ByVal address As System.UInt16, ByVal quantity As System.UInt16, ByVal registers() As System.Int16) As BiModbusRTU_M.Result
        WriteMultipleRegisters_Sync = BiModbusRTU_M.Result.InvalidSlaveAddress
    End Function
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Overloads Function WriteUserDefinedRegisters_Sync(ByVal fc As System.Byte, ByVal address As System.UInt16, ByVal quantity As UInt16, ByVal registers() As System.Int16) As BiModbusRTU_M.Result
        WriteUserDefinedRegisters_Sync = BiModbusRTU_M.Result.InvalidSlaveAddress
    End Function

    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Overloads Function ReadUserDefinedRegisters_Sync(ByVal fc As System.Byte, ByVal address As System.UInt16, ByVal quantity As System.UInt16, ByVal registers() As System.Int16) As BiModbusRTU_M.Result
        ReadUserDefinedRegisters_Sync = BiModbusRTU_M.Result.InvalidSlaveAddress
    End Function

    ''' <summary>
    ''' These untyped auto-properties hide the base serial settings of the same names. A value set
    ''' through this type goes into this class's own backing field, and the class never reads these
    ''' properties.
    ''' </summary>
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Overloads Property Parity()
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Overloads Property StopBits()
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Overloads Property MCU_ID()
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Overloads Property PC_ID()
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Overloads Property PC_UserDefinedRead_FC() As String()
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <EditorBrowsable(EditorBrowsableState.Never)> Public Overloads Property PC_UserDefinedWrite_FC() As String()


    'for  CANCtrl class
    'CANMode_BaudRate
    <Description("CAN Bus BaudRate: 25000 to 1000000")> _
    Public Property BaudRate() As Integer
        Get
            ' Reads the host-side value, which matches the device only after Open,
            ' WriteHardwareConfig or ReadHardwareConfig.
            BaudRate = Config.CAN_BaudRate
        End Get
        Set(ByVal value As Integer)
            ' A value outside 25000 to 1000000 is reported in a message box and dropped, so the
            ' previous rate stays. For example, 2000000 fails the first test and 125000 is stored.
            ' ConfigStru2Regs later sends the stored rate low word first in registers 0 and 1.
            If value > 1000000 Then
                MsgBox("Error CAN BUS BaudRate, it cannot be over 1M", MsgBoxStyle.Information, "Error in BaudRate")
            ElseIf value < 25000 Then
                MsgBox("Error CAN BUS BaudRate, it cannot be lower than 25K", MsgBoxStyle.Information, "Error in BaudRate")
            Else
                Config.CAN_BaudRate = value
            End If
        End Set
    End Property
    'CANMode_DeviceQty
    <Description("Device Quantities: 1 to 8, which decide how many watchdaogs")> _
    Public Property DeviceQTY() As Integer
        Get
            DeviceQTY = Config.DeviceQty
        End Get
        Set(ByVal value As Integer)
            ' A value outside 1 to 8 shows a message box and leaves the count unchanged. An
            ' accepted value goes to register 43 through ConfigStru2Regs.
            If value > 8 OrElse value < 1 Then
                MsgBox("Error Divice Quantity, it should be 1 to 8", MsgBoxStyle.Information, "Error in Device QTY")
            Else
                Config.DeviceQty = value
            End If
        End Set
    End Property

    ' Rx Watchdog Configuration
    '        Enable Rx Watchdog0:
    '            Set:             reset Watchdog_CAN_ID[0].BIT31 to false
    '            Get:              Watchdog_CAN_ID[0].BIT31=false
    '        Enable Rx Watchdog1:
    '            Set:             reset Watchdog_CAN_ID[1].BIT31 to false
    '            Get:              Watchdog_CAN_ID[1].BIT31=false
    '        Enable Rx Watchdog2:
    '            Set:             reset Watchdog_CAN_ID[2].BIT31 to false
    '            Get:              Watchdog_CAN_ID[2].BIT31=false
    '        Enable Rx Watchdog3:
    '            Set:             reset Watchdog_CAN_ID[3].BIT31 to false
    '            Get:              Watchdog_CAN_ID[3].BIT31=false
    '        Enable Rx Watchdog4:
    '            Set:             reset Watchdog_CAN_ID[4].BIT31 to false
    '            Get:              Watchdog_CAN_ID[4].BIT31=false
    '        Enable Rx Watchdog5:
    '            Set:             reset Watchdog_CAN_ID[5].BIT31 to false
    '            Get:              Watchdog_CAN_ID[5].BIT31=false
    '        Enable Rx Watchdog6:
    '            Set:             reset Watchdog_CAN_ID[6].BIT31 to false
    '            Get:              Watchdog_CAN_ID[6].BIT31=false
    '        Enable Rx Watchdog7:
    '            Set:             reset Watchdog_CAN_ID[7].BIT31 to false
    '            Get:              Watchdog_CAN_ID[7].BIT31=false
    ' Tx Watchdog Configuration
    '    Enable Tx Watchdog0:
    '        Set:             reset Watchdog_CAN_ID[0].BIT31 to false
    '        Get:              Watchdog_CAN_ID[0].BIT31=false
    '    Enable Tx Watchdog1:
    '        Set:             reset Watchdog_CAN_ID[1].BIT31 to false
    '        Get:              Watchdog_CAN_ID[1].BIT31=false
    '    Enable Tx Watchdog2:
    '        Set:             reset Watchdog_CAN_ID[2].BIT31 to false
    '        Get:              Watchdog_CAN_ID[2].BIT31=false
    '    Enable Tx Watchdog3:
    '        Set:             reset Watchdog_CAN_ID[3].BIT31 to false
    '        Get:              Watchdog_CAN_ID[3].BIT31=false
    '    Enable Tx Watchdog4:
    '        Set:             reset Watchdog_CAN_ID[4].BIT31 to false
    '        Get:              Watchdog_CAN_ID[4].BIT31=false
    '    Enable Tx Watchdog5:
    '        Set:             reset Watchdog_CAN_ID[5].BIT31 to false
    '        Get:              Watchdog_CAN_ID[5].BIT31=false
    '    Enable Tx Watchdog6:
    '        Set:             reset Watchdog_CAN_ID[6].BIT31 to false
    '        Get:              Watchdog_CAN_ID[6].BIT31=false
    '    Enable Tx Watchdog7:
    '        Set:             reset Watchdog_CAN_ID[7].BIT31 to false
    '        Get:              Watchdog_CAN_ID[7].BIT31=false
    '    RxWatchdogCANID(0 to 7) properties: String()
    '        Set:          Watchdog_CAN_ID[x].BIT0 to 28
    '        Get:              Watchdog_CAN_ID[x].BIT0 to 28
    '    TxWatchdogCANID(0 to 7) properties: String()
    '        Set:          Watchdog_CAN_ID[x].BIT0 to 28
    '        Get:              Watchdog_CAN_ID[x].BIT0 to 28

    <Description("Enable Rx Watchdog0")> _
    Public Property RxWatchdog0Enable() As Boolean
        Get
            ' Bit 31 of each watchdog's ID word is an inverted enable: a clear bit means enabled.
            ' The getter and the setter touch only that bit, so the ID, the extended flag at bit
            ' 30 and the sync flag at bit 29 survive. For example, the default &HF0000000 reads as
            ' disabled, and setting True gives &H70000000.
            If (Config.RxWatchdog_CAN_ID(0) And &H80000000UI) = 0UI Then
                RxWatchdog0Enable = True
            Else
                RxWatchdog0Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                ' And &H7FFFFFFF clears only bit 31 and Or &H80000000 sets only bit 31, so
                ' toggling never disturbs an ID written through RxWatchdogCANID.
                Config.RxWatchdog_CAN_ID(0) = Config.RxWatchdog_CAN_ID(0) And &H7FFFFFFFUI
            Else
                Config.RxWatchdog_CAN_ID(0) = Config.RxWatchdog_CAN_ID(0) Or &H80000000UI
            End If
        End Set
    End Property

    ''' <summary>
    ''' Rx watchdogs 1 to 7 repeat the watchdog 0 pattern, each on its own array index. A change to
    ''' the bit rule has to be made in all eight Rx and all eight Tx properties.
    ''' </summary>
    <Description("Enable Rx Watchdog1")> _
    Public Property RxWatchdog1Enable() As Boolean
        Get
            If (Config.RxWatchdog_CAN_ID(1) And &H80000000UI) = 0UI Then
                RxWatchdog1Enable = True
            Else
                RxWatchdog1Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.RxWatchdog_CAN_ID(1) = Config.RxWatchdog_CAN_ID(1) And &H7FFFFFFFUI
            Else
                Config.RxWatchdog_CAN_ID(1) = Config.RxWatchdog_CAN_ID(1) Or &H80000000UI
            End If
        End Set
    End Property

    <Description("Enable Rx Watchdog2")> _
    Public Property RxWatchdog2Enable() As Boolean
        Get
            If (Config.RxWatchdog_CAN_ID(2) And &H80000000UI) = 0UI Then
                RxWatchdog2Enable = True
            Else
                RxWatchdog2Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.RxWatchdog_CAN_ID(2) = Config.RxWatchdog_CAN_ID(2) And &H7FFFFFFFUI
            Else
                Config.RxWatchdog_CAN_ID(2) = Config.RxWatchdog_CAN_ID(2) Or &H80000000UI
            End If
        End Set
    End Property

    <Description("Enable Rx Watchdog3")> _
    Public Property RxWatchdog3Enable() As Boolean
        Get
            If (Config.RxWatchdog_CAN_ID(3) And &H80000000UI) = 0UI Then
                RxWatchdog3Enable = True
            Else
                RxWatchdog3Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.RxWatchdog_CAN_ID(3) = Config.RxWatchdog_CAN_ID(3) And &H7FFFFFFFUI
            Else
                Config.RxWatchdog_CAN_ID(3) = Config.RxWatchdog_CAN_ID(3) Or &H80000000UI
            End If
        End Set
    End Property

    <Description("Enable Rx Watchdog4")> _
    Public Property RxWatchdog4Enable() As Boolean
        Get
            If (Config.RxWatchdog_CAN_ID(4) And &H80000000UI) = 0UI Then
                RxWatchdog4Enable = True
            Else
                RxWatchdog4Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.RxWatchdog_CAN_ID(4) = Config.RxWatchdog_CAN_ID(4) And &H7FFFFFFFUI
            Else
                Config.RxWatchdog_CAN_ID(4) = Config.RxWatchdog_CAN_ID(4) Or &H80000000UI
            End If
        End Set
    End Property

    <Description("Enable Rx Watchdog5")> _
    Public Property RxWatchdog5Enable() As Boolean
        Get
            If (Config.RxWatchdog_CAN_ID(5) And &H80000000UI) = 0UI Then
                RxWatchdog5Enable = True
            Else
                RxWatchdog5Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.RxWatchdog_CAN_ID(5) = Config.RxWatchdog_CAN_ID(5) And &H7FFFFFFFUI
            Else
                Config.RxWatchdog_CAN_ID(5) = Config.RxWatchdog_CAN_ID(5) Or &H80000000UI
            End If
        End Set
    End Property

    <Description("Enable Rx Watchdog6")> _
    Public Property RxWatchdog6Enable() As Boolean
        Get
            If (Config.RxWatchdog_CAN_ID(6) And &H80000000UI) = 0UI Then
                RxWatchdog6Enable = True
            Else
                RxWatchdog6Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.RxWatchdog_CAN_ID(6) = Config.RxWatchdog_CAN_ID(6) And &H7FFFFFFFUI
            Else
                Config.RxWatchdog_CAN_ID(6) = Config.RxWatchdog_CAN_ID(6) Or &H80000000UI
            End If
        End Set
    End Property

    <Description("Enable Rx Watchdog7")> _
    Public Property RxWatchdog7Enable() As Boolean
        Get
            If (Config.RxWatchdog_CAN_ID(7) And &H80000000UI) = 0UI Then
                RxWatchdog7Enable = True
            Else
                RxWatchdog7Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.RxWatchdog_CAN_ID(7) = Config.RxWatchdog_CAN_ID(7) And &H7FFFFFFFUI
            Else
                Config.RxWatchdog_CAN_ID(7) = Config.RxWatchdog_CAN_ID(7) Or &H80000000UI
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tx enables use TxWatchdog_CAN_ID with the same inverted bit 31. SetTxSync also clears this
    ''' bit for the watchdog it selects, so enabling sync there also enables that Tx watchdog.
    ''' </summary>
    <Description("Enable Tx Watchdog0")> _
    Public Property TxWatchdog0Enable() As Boolean
        Get
            If (Config.TxWatchdog_CAN_ID(0) And &H80000000UI) = 0UI Then
                TxWatchdog0Enable = True
            Else
                TxWatchdog0Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.TxWatchdog_CAN_ID(0) = Config.TxWatchdog_CAN_ID(0) And &H7FFFFFFFUI
            Else
                Config.TxWatchdog_CAN_ID(0) = Config.TxWatchdog_CAN_ID(0) Or &H80000000UI
            End If
        End Set
    End Property

    <Description("Enable Tx Watchdog1")> _
    Public Property TxWatchdog1Enable() As Boolean
        Get
            If (Config.TxWatchdog_CAN_ID(1) And &H80000000UI) = 0UI Then
                TxWatchdog1Enable = True
            Else
                TxWatchdog1Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.TxWatchdog_CAN_ID(1) = Config.TxWatchdog_CAN_ID(1) And &H7FFFFFFFUI
            Else
                Config.TxWatchdog_CAN_ID(1) = Config.TxWatchdog_CAN_ID(1) Or &H80000000UI
            End If
        End Set
    End Property

    <Description("Enable Tx Watchdog2")> _
    Public Property TxWatchdog2Enable() As Boolean
        Get
            If (Config.TxWatchdog_CAN_ID(2) And &H80000000UI) = 0UI Then
                TxWatchdog2Enable = True
            Else
                TxWatchdog2Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.TxWatchdog_CAN_ID(2) = Config.TxWatchdog_CAN_ID(2) And &H7FFFFFFFUI
            Else
                Config.TxWatchdog_CAN_ID(2) = Config.TxWatchdog_CAN_ID(2) Or &H80000000UI
            End If
        End Set
    End Property

    <Description("Enable Tx Watchdog3")> _
    Public Property TxWatchdog3Enable() As Boolean
        Get
            If (Config.TxWatchdog_CAN_ID(3) And &H80000000UI) = 0UI Then
                TxWatchdog3Enable = True
            Else
                TxWatchdog3Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.TxWatchdog_CAN_ID(3) = Config.TxWatchdog_CAN_ID(3) And &H7FFFFFFFUI
            Else
                Config.TxWatchdog_CAN_ID(3) = Config.TxWatchdog_CAN_ID(3) Or &H80000000UI
            End If
        End Set
    End Property

    <Description("Enable Tx Watchdog4")> _
    Public Property TxWatchdog4Enable() As Boolean
        Get
            If (Config.TxWatchdog_CAN_ID(4) And &H80000000UI) = 0UI Then
                TxWatchdog4Enable = True
            Else
                TxWatchdog4Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.TxWatchdog_CAN_ID(4) = Config.TxWatchdog_CAN_ID(4) And &H7FFFFFFFUI
            Else
                Config.TxWatchdog_CAN_ID(4) = Config.TxWatchdog_CAN_ID(4) Or &H80000000UI
            End If
        End Set
    End Property

    <Description("Enable Tx Watchdog5")> _
    Public Property TxWatchdog5Enable() As Boolean
        Get
            If (Config.TxWatchdog_CAN_ID(5) And &H80000000UI) = 0UI Then
                TxWatchdog5Enable = True
            Else
                TxWatchdog5Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.TxWatchdog_CAN_ID(5) = Config.TxWatchdog_CAN_ID(5) And &H7FFFFFFFUI
            Else
                Config.TxWatchdog_CAN_ID(5) = Config.TxWatchdog_CAN_ID(5) Or &H80000000UI
            End If
        End Set
    End Property

    <Description("Enable Tx Watchdog6")> _
    Public Property TxWatchdog6Enable() As Boolean
        Get
            If (Config.TxWatchdog_CAN_ID(6) And &H80000000UI) = 0UI Then
                TxWatchdog6Enable = True
            Else
                TxWatchdog6Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.TxWatchdog_CAN_ID(6) = Config.TxWatchdog_CAN_ID(6) And &H7FFFFFFFUI
            Else
                Config.TxWatchdog_CAN_ID(6) = Config.TxWatchdog_CAN_ID(6) Or &H80000000UI
            End If
        End Set
    End Property

    <Description("Enable Tx Watchdog7")> _
    Public Property TxWatchdog7Enable() As Boolean
        Get
            If (Config.TxWatchdog_CAN_ID(7) And &H80000000UI) = 0UI Then
                TxWatchdog7Enable = True
            Else
                TxWatchdog7Enable = False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Config.TxWatchdog_CAN_ID(7) = Config.TxWatchdog_CAN_ID(7) And &H7FFFFFFFUI
            Else
                Config.TxWatchdog_CAN_ID(7) = Config.TxWatchdog_CAN_ID(7) Or &H80000000UI
            End If
        End Set
    End Property

    <Description("Rx Watchdog CAN ID in Hex and suffix with x if extended ID ")> _
    Public Property RxWatchdogCANID() As String()
        Get
            ' Formats each entry according to bit 30. When bit 30 is set, the entry is extended
            ' and shows the low 29 bits in lowercase hex with an "x" suffix. When it is clear,
            ' only the low 11 bits are shown. For example, &H40000123 gives "123x", &H00000123
            ' gives "123", and &H00000FFF gives "7ff" because bit 11 is dropped. The array is
            ' built fresh on each read, so editing one element changes nothing until the whole
            ' array is assigned back.
            Dim ID(7) As String
            For i As Integer = 0 To 7
                If (Config.RxWatchdog_CAN_ID(i) And &H40000000UI) = &H40000000UI Then
                    ID(i) = Convert.ToString(Config.RxWatchdog_CAN_ID(i) And &H1FFFFFFFL, 16) & "x"
                Else
                    ID(i) = Convert.ToString(Config.RxWatchdog_CAN_ID(i) And &H7FFL, 16)
                End If
            Next i
            RxWatchdogCANID = ID
        End Get
        Set(ByVal value() As String)
            ' Handles at most eight strings and stops at the end of a shorter array, leaving later
            ' watchdogs as they were; an empty array changes nothing. A string ending in x or X is
            ' parsed as hex without the suffix and becomes an extended ID. Any other string
            ' becomes a standard ID. A parse failure shows a message box, and the loop moves on to
            ' the next entry.
            Dim ID As String
            Dim val As UInt32
            For i As Integer = 0 To 7
                If i = value.Length Then
                    Exit Property
                End If
                Try
                    If Trim(value(i)).EndsWith("x") OrElse Trim(value(i)).EndsWith("X") Then
                        ID = Trim(value(i))
                        ID = ID.Substring(0, ID.Length - 1)
                        val = Convert.ToUInt32(ID, 16)
                        ' And binds tighter than Or, so this computes (old And &HE0000000) Or val:
                        ' the old ID bits are dropped and the flags in bits 29 to 31 stay. For
                        ' example, an old value of &H80000123 with "456x" gives &H80000456, and
                        ' the next line sets bit 30 to reach &HC0000456.
                        Config.RxWatchdog_CAN_ID(i) = Config.RxWatchdog_CAN_ID(i) And &HE0000000UI Or val
                        Config.RxWatchdog_CAN_ID(i) = Config.RxWatchdog_CAN_ID(i) Or &H40000000UI
                    Else
                        val = Convert.ToUInt32(value(i), 16)
                        ' &HA0000000 keeps enable bit 31 and sync bit 29 but clears bit 30, which
                        ' turns the entry into a standard ID. For example, an old value of
                        ' &HC0000456 with "7f" gives &H8000007F.
                        Config.RxWatchdog_CAN_ID(i) = Config.RxWatchdog_CAN_ID(i) And &HA0000000UI Or val
                    End If
                Catch ex As Exception
                    MsgBox("Error input for CAN ID: You must use Hex data", MsgBoxStyle.Information, "CAN ID Input Error")
                End Try
            Next i
        End Set
    End Property

    ''' <summary>
    ''' Uses the same text format, the same suffix rule and the same per-entry error handling as
    ''' RxWatchdogCANID, applied to TxWatchdog_CAN_ID.
    ''' </summary>
    <Description("Tx Watchdog CAN ID in Hex and suffix with x if extended ID ")> _
    Public Property TxWatchdogCANID() As String()
        Get
            Dim ID(7) As String
            For i As Integer = 0 To 7
                If (Config.TxWatchdog_CAN_ID(i) And &H40000000UI) = &H40000000UI Then
                    ID(i) = Convert.ToString(Config.TxWatchdog_CAN_ID(i) And &H1FFFFFFFL, 16) & "x"
                Else
                    ID(i) = Convert.ToString(Config.TxWatchdog_CAN_ID(i) And &H7FFL, 16)
                End If
            Next i
            TxWatchdogCANID = ID
        End Get
        Set(ByVal value() As String)
            Dim ID As String
            Dim val As UInt32
            For i As Integer = 0 To 7
                If i = value.Length Then
                    Exit Property
                End If
                Try
                    If Trim(value(i)).EndsWith("x") OrElse Trim(value(i)).EndsWith("X") Then
                        ID = Trim(value(i))
                        ID = ID.Substring(0, ID.Length - 1)
                        val = Convert.ToUInt32(ID, 16)
                        Config.TxWatchdog_CAN_ID(i) = Config.TxWatchdog_CAN_ID(i) And &HE0000000UI Or val
                        Config.TxWatchdog_CAN_ID(i) = Config.TxWatchdog_CAN_ID(i) Or &H40000000UI
                    Else
                        val = Convert.ToUInt32(value(i), 16)
                        Config.TxWatchdog_CAN_ID(i) = Config.TxWatchdog_CAN_ID(i) And &HA0000000UI Or val
                    End If
                Catch ex As Exception
                    MsgBox("Error input for CAN ID: You must use Hex data", MsgBoxStyle.Information, "CAN ID Input Error")
                End Try
            Next i
        End Set
    End Property

    ' CAN_BUS receive frames events
    ' Export frames with CANID, Remote, DataLen, Data, timestamp
    <Description("Received CAN BUS Frames")> _
    Public Event Receive_CANBUS_Frames(ByVal FrameQty As UInt16, ByVal CANID() As System.UInt32, ByVal Remote() As Boolean, ByVal DLC() As System.Byte, ByVal Data()() As System.Byte, ByVal timestamp() As UInteger)

    ''' <summary>
    ''' Raised by PC_Slave_WriteMultipleRegisters for a 4-register write at address 0. Both error
    ''' counts come from the two bytes of the second register. The four Booleans come from bits 0 to
    ''' 3 of the third register, and DeviceCOMFaultFlag comes from its high byte.
    ''' </summary>
    <Description("Report CAN BUS Off, Tx/Rx error Count and Communication Error based on Rx Watchdog")> _
    Public Event Report_CANBUS_Error(ByVal RxErrCount As Byte, ByVal TxErrCount As Byte, ByVal BusOFF As Boolean, ByVal CANBUS_Rxd_Overflow As Boolean, ByVal PC_txd_Overflow As Boolean, ByVal HW_Memory4CANRxd_Overflow As Boolean, ByVal DeviceCOMFaultFlag As Byte)

    ''' <summary>
    ''' When the device is opened, a True request returns OK without any traffic. A False request
    ''' writes &amp;HFF00 into the first register of an 8-register slot at address 0, the same
    ''' request Close sends, but closeSignal is left alone. When the device is not opened, it writes
    ''' 1 or 0 to the single user-defined register 310 with function code &amp;HE. Both paths use
    ''' synchronous base calls and return their result.
    ''' </summary>
    Private Function EnableCAN(Enable As Boolean) As BiModbusRTU_M.Result
        If IamOpened Then
            Dim reg(7) As Int16
            If Enable Then
                Return BiModbusRTU_M.Result.OK
            End If
            reg(0) = &HFF00S
            EnableCAN = MyBase.WriteMultipleRegisters_Sync(0, 8, reg)
        Else
            Dim reg(1) As Int16
            reg(0) = IIf(Enable, 1, 0)
            EnableCAN = MyBase.WriteUserDefinedRegisters_Sync(&HE, 310, 1, reg)
        End If
    End Function

    ''' <summary>
    ''' Sends &amp;HFF05 in the first register of an 8-register slot. The serial port is opened if
    ''' needed and closed again only if it was opened here. IamOpened and closeSignal are neither
    ''' checked nor changed, and an OK result counts as success.
    ''' </summary>
    Function ResetMCU() As Boolean
        Dim oldOpen As Boolean
        Dim reg(7) As Int16
        Dim result As BiModbusRTU_M.Result

        oldOpen = MyBase.IsOpen
        If Not MyBase.IsOpen Then
            Try
                MyBase.Open()
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        End If


        reg(0) = &HFF05S

        ' Synchronous write of one 8-register slot at address 0, the same slot shape used for CAN
        ' frames and for Close.
        result = MyBase.WriteMultipleRegisters_Sync(0, 8, reg)
        If result = Result.OK Then
            If Not oldOpen Then
                MyBase.Close()
            End If
            Return True
        Else
            If Not oldOpen Then
                MyBase.Close()
            End If
            Return False
        End If
    End Function
    ''' <summary>
    ''' Sends the full configuration and marks the device opened. A reset reported by the base
    ''' clears both flags first, so a restarted device gets configured again instead of being
    ''' treated as already open. When the device is already opened with no close pending, it returns
    ''' True at once without resending. Settings changed after a successful Open therefore reach the
    ''' device only after Close is confirmed and Open runs again.
    ''' </summary>
    Function Open() As Boolean
        If MyBase.getReset() Then
            IamOpened = False
            closeSignal = False
            MyBase.clearReset()
        End If

        If IamOpened AndAlso Not closeSignal Then
            Return True
        End If

        ' Blocks the calling thread while a Close the device accepted is still unconfirmed. It
        ' ends when the status frame handled in PC_Slave_WriteMultipleRegisters clears
        ' closeSignal and IamOpened, or when a reset above clears it, and the configuration is
        ' then sent again. If no Close is pending, it passes straight through.
        Do
        Loop While closeSignal

        Dim oldOpen As Boolean
        Dim reg(110) As Int16
        Dim result As BiModbusRTU_M.Result

        ' Opening the port gets one retry after 150 ms. A second failure is shown in a message box
        ' and returns False, and IamOpened is not set.
        oldOpen = MyBase.IsOpen
        If Not MyBase.IsOpen Then
            Try
                MyBase.Open()
            Catch ex As Exception
                Sleep(150)
                Try
                    MyBase.Open()
                Catch ex1 As Exception
                    MsgBox(ex1.Message)
                    Return False
                End Try

            End Try
        End If

        ' ConfigStru2Regs has to run before the copy, so reg holds the current Config and not
        ' whatever the last read or write left in Config_Regs.
        ConfigStru2Regs()
        'copy 110 config registers and the enable flag
        For i As Integer = 0 To 109
            reg(i) = Config_Regs(i)
        Next i
        ' Register 110, one past the configuration block, carries a 1. WriteHardwareConfig sends
        ' only the 110 configuration registers and leaves this one out.
        reg(110) = 1

        ' Makes up to four synchronous writes of 111 registers starting at &HC8 with function code
        ' &HE, and the first OK skips the remaining attempts. After the fourth failure, the port
        ' is closed only if this call opened it.
        result = MyBase.WriteUserDefinedRegisters_Sync(&HE, &HC8, 111, reg)
        If result <> Result.OK Then
            result = MyBase.WriteUserDefinedRegisters_Sync(&HE, &HC8, 111, reg)
        End If
        If result <> Result.OK Then
            result = MyBase.WriteUserDefinedRegisters_Sync(&HE, &HC8, 111, reg)
        End If
        If result <> Result.OK Then
            result = MyBase.WriteUserDefinedRegisters_Sync(&HE, &HC8, 111, reg)
        End If
        If result <> Result.OK Then
            If Not oldOpen Then
                MyBase.Close()
            End If
            Return False
        End If

        ' On success, the port stays open even when this call opened it. Close only sends a
        ' request to the device, and CloseCOM is what closes the port.
        IamOpened = True
        Return True

    End Function

    ''' <summary>
    ''' Does nothing unless the base port is open and Open has succeeded. IamOpened is not cleared
    ''' here; the status frame handled in PC_Slave_WriteMultipleRegisters clears it together with
    ''' closeSignal. If the write fails, closeSignal is cleared again and IamOpened stays True.
    ''' </summary>
    Sub Close()
        Dim reg(7) As Int16
        Dim result As BiModbusRTU_M.Result

        If Not MyBase.IsOpen Then
            Exit Sub
        End If
        If Not IamOpened Then
            Exit Sub
        End If

        reg(0) = &HFF00S

        ' Marked pending before the write, since the confirming status frame can arrive before
        ' the write returns.
        closeSignal = True
        result = MyBase.WriteMultipleRegisters_Sync(0, 8, reg)
        If result <> Result.OK Then
            closeSignal = False
        End If
    End Sub
    ''' <summary>
    ''' Closes only the serial port. IamOpened and closeSignal are untouched, so IsOpen turns False
    ''' through its port check while the CANtransmit methods still see IamOpened as set.
    ''' </summary>
    Sub CloseCOM()
        MyBase.Close()
    End Sub
    ''' <summary>
    ''' True only when the base port is open and Open has succeeded with no confirmed Close since.
    ''' </summary>
    Function IsOpen() As Boolean
        If Not MyBase.IsOpen Then
            Return False
        End If
        Return IamOpened
    End Function

    ''' <summary>
    ''' Returns False while the device is opened. Otherwise it reads 110 registers from &amp;HC8
    ''' with function code 13 straight into Config_Regs and unpacks them with Regs2ConfigStru,
    ''' replacing every host-side setting. After a failed read Regs2ConfigStru is skipped, so Config
    ''' keeps its values. The port is closed only if this call opened it.
    ''' </summary>
    Function ReadHardwareConfig() As Boolean
        Dim oldOpen As Boolean

        ' Uses the same reset handling as Open, so a restarted device is not treated as still
        ' opened and the read is allowed.
        If MyBase.getReset() Then
            IamOpened = False
            closeSignal = False
            MyBase.clearReset()
        End If

        If IamOpened Then
            Return False
        End If


        Dim result As BiModbusRTU_M.Result

        oldOpen = MyBase.IsOpen
        If Not MyBase.IsOpen Then
            Try
                MyBase.Open()
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try

        End If

        result = MyBase.ReadUserDefinedRegisters_Sync(13, &HC8, 110, Config_Regs)
        If result <> Result.OK Then
            If Not oldOpen Then
                Try

                    MyBase.Close()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            End If
            Return False

        End If
        Regs2ConfigStru()
        If Not oldOpen Then
            MyBase.Close()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Sends one frame with no data bytes through the asynchronous base write and returns the
    ''' base's result, or the Result whose value is 8 when the device is not opened. Register 2 gets
    ''' &amp;H8000, the bit that PC_Slave_WriteMultipleRegisters reads as the remote flag on
    ''' received frames, and registers 3 to 7 stay zero.
    ''' </summary>
    Function CANtransmit(ByVal CANID As UInt32) As BiModbusRTU_M.Result
        If Not IamOpened Then
            Return CType(8, BiModbusRTU_M.Result)
        End If
        Dim reg(7) As Int16
        Dim RegValue As UInt16

        ' &H5FFFFFFF clears bits 31 and 29 and keeps bit 30 and the 29-bit ID. With bit 31 clear,
        ' the high half is at most &H5FFF and fits Int16 as it is. A low half of 32768 or more is
        ' lowered by 65536. For example, &H4000ABCD gives reg(0) = &H4000 = 16384 and reg(1) =
        ' 43981 - 65536 = -21555.
        CANID = CANID And &H5FFFFFFF
        reg(0) = (CANID >> 16) And &HFFFF
        RegValue = CANID And &HFFFF
        reg(1) = IIf(RegValue >= 32768, RegValue - 65536, RegValue)
        reg(2) = &H8000S
        CANtransmit = MyBase.WriteMultipleRegisters(0, 8, reg)
    End Function
    ''' <summary>
    ''' Retries only while the base reports its outgoing buffer full, holding the calling thread for
    ''' that whole time. Success returns True; any other result ends the loop and returns
    ''' False.
    ''' </summary>
    Function CANtransmit_Sync(ByVal CANID As UInt32) As Boolean
        Dim result As BiModbusRTU_M.Result

        ' Seeded with WriteQty_Out_Of_MasterBuffer so the loop body runs at least once.
        result = Result.WriteQty_Out_Of_MasterBuffer
        Do While (result = Result.WriteQty_Out_Of_MasterBuffer)
            result = CANtransmit(CANID)
            If result = Result.OK Then
                Return True
            End If
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Builds one 8-register slot per ID and sends them in a single write of 8 × CAN_FrameQty
    ''' registers starting at address 0; the array has one spare element past the last slot. CANID
    ''' is masked in place, so the caller's array comes back with bits 31 and 29 cleared. CANID must
    ''' hold at least CAN_FrameQty entries.
    ''' </summary>
    Function CANtransmit(ByVal CAN_FrameQty As SByte, ByVal CANID() As UInt32) As BiModbusRTU_M.Result
        If Not IamOpened Then
            Return CType(8, BiModbusRTU_M.Result)
        End If
        ' Slot i occupies reg(8i) to reg(8i+7). For example, frame 2 puts its high ID word in
        ' reg(16), its low word in reg(17), and &H8000 in reg(18).
        Dim reg(CAN_FrameQty * 8) As Int16
        Dim RegValue As UInt16

        For i As Integer = 0 To CAN_FrameQty - 1
            CANID(i) = CANID(i) And &H5FFFFFFF
            reg(0 + i * 8) = (CANID(i) >> 16) And &HFFFF
            RegValue = CANID(i) And &HFFFF
            reg(1 + i * 8) = IIf(RegValue >= 32768, RegValue - 65536, RegValue)
            reg(2 + i * 8) = &H8000S
        Next i

        CANtransmit = MyBase.WriteMultipleRegisters(0, 8 * CAN_FrameQty, reg)

    End Function
    ''' <summary>
    ''' Uses the same retry rule as the single-ID CANtransmit_Sync. Masking CANID again on each
    ''' retry changes nothing, because the mask is applied to values that are already masked.
    ''' </summary>
    Function CANtransmit_Sync(ByVal CAN_FrameQty As SByte, ByVal CANID() As UInt32) As Boolean
        Dim result As BiModbusRTU_M.Result

        result = Result.WriteQty_Out_Of_MasterBuffer
        Do While (result = Result.WriteQty_Out_Of_MasterBuffer)
            result = CANtransmit(CAN_FrameQty, CANID)
            If result = Result.OK Then
                Return True
            End If
        Loop
        Return False
    End Function
    '
    Function CANtransmit(ByVal CANID As UInt32, ByVal DLC As Byte, ByVal Data() As Byte) As BiModbusRTU_M.Result
        ' Data frames put DLC, capped at 8, into register 2 without the &H8000 bit that the
        ' ID-only overloads set. Data bytes are packed two per register, low byte first, into
        ' registers 3 to 6, and an odd DLC leaves the high byte of the last used register zero.
        ' Data must hold at least min(DLC, 8) bytes. For example, DLC 3 with &H11, &HAA, &H05
        ' gives reg(3) = &HAA11 - 65536 = -21999 and reg(4) = 5.
        If Not IamOpened Then
            Return CType(8, BiModbusRTU_M.Result)
        End If
        Dim reg(7) As Int16
        Dim RegValue As UInt16

        CANID = CANID And &H5FFFFFFF
        reg(0) = (CANID >> 16) And &HFFFF
        RegValue = CANID And &HFFFF
        reg(1) = IIf(RegValue >= 32768, RegValue - 65536, RegValue)
        reg(2) = IIf(DLC > 8, 8, DLC)
        If DLC > 0 Then
            RegValue = Data(0)
            If DLC > 1 Then
                ' 256 is an Integer literal, so the product and the sum are computed as Integer
                ' and do not overflow the Byte type before the UInt16 assignment.
                RegValue = Data(0) + Data(1) * 256
            End If
            reg(3) = IIf(RegValue >= 32768, RegValue - 65536, RegValue)
        End If
        If DLC > 2 Then
            RegValue = Data(2)
            If DLC > 3 Then
                RegValue = Data(2) + Data(3) * 256
            End If
            reg(4) = IIf(RegValue >= 32768, RegValue - 65536, RegValue)
        End If
        If DLC > 4 Then
            RegValue = Data(4)
            If DLC > 5 Then
                RegValue = Data(4) + Data(5) * 256
            End If
            reg(5) = IIf(RegValue >= 32768, RegValue - 65536, RegValue)
        End If
        If DLC > 6 Then
            RegValue = Data(6)
            If DLC > 7 Then
                RegValue = Data(6) + Data(7) * 256
            End If
            reg(6) = IIf(RegValue >= 32768, RegValue - 65536, RegValue)
        End If
        CANtransmit = MyBase.WriteMultipleRegisters(0, 8, reg)

    End Function
    ''' <summary>
    ''' Uses the same retry rule as the other _Sync forms; each retry packs the same ID and data
    ''' again.
    ''' </summary>
    Function CANtransmit_Sync(ByVal CANID As UInt32, ByVal DLC As Byte, ByVal Data() As Byte) As Boolean
        Dim result As BiModbusRTU_M.Result

        result = Result.WriteQty_Out_Of_MasterBuffer
        Do While (result = Result.WriteQty_Out_Of_MasterBuffer)
            result = CANtransmit(CANID, DLC, Data)
            If result = Result.OK Then
                Return True
            End If
        Loop
        Return False
    End Function
    '
    Function CANtransmit(ByVal CAN_FrameQty As SByte, ByVal CANID() As UInt32, ByVal DLC() As Byte, ByVal Data()() As Byte) As BiModbusRTU_M.Result
        ' Combines the multi-frame slot layout with the data packing above. Frame i takes its
        ' length from DLC(i) and its bytes from Data(i), written to reg(8i+2) through reg(8i+6).
        ' CANID, DLC and Data each need at least CAN_FrameQty entries, and each Data(i) needs at
        ' least min(DLC(i), 8) bytes. CANID is masked in place, as in the ID-only form.
        If Not IamOpened Then
            Return CType(8, BiModbusRTU_M.Result)
        End If
        Dim reg(CAN_FrameQty * 8) As Int16
        Dim RegValue As UInt16
        For i As Integer = 0 To CAN_FrameQty - 1
            CANID(i) = CANID(i) And &H5FFFFFFF
            reg(0 + i * 8) = (CANID(i) >> 16) And &HFFFF
            RegValue = CANID(i) And &HFFFF
            reg(1 + i * 8) = IIf(RegValue >= 32768, RegValue - 65536, RegValue)
            reg(2 + i * 8) = IIf(DLC(i) > 8, 8, DLC(i))
            If DLC(i) > 0 Then
                RegValue = Data(i)(0)
                If DLC(i) > 1 Then
                    RegValue = Data(i)(0) + Data(i)(1) * 256
                End If
                reg(3 + i * 8) = IIf(RegValue >= 32768, RegValue - 65536, RegValue)
            End If
            If DLC(i) > 2 Then
                RegValue = Data(i)(2)
                If DLC(i) > 3 Then
                    RegValue = Data(i)(2) + Data(i)(3) * 256
                End If
                reg(4 + i * 8) = IIf(RegValue >= 32768, RegValue - 65536, RegValue)
            End If
            If DLC(i) > 4 Then
                RegValue = Data(i)(4)
                If DLC(i) > 5 Then
                    RegValue = Data(i)(4) + Data(i)(5) * 256
                End If
                reg(5 + i * 8) = IIf(RegValue >= 32768, RegValue - 65536, RegValue)
            End If
            If DLC(i) > 6 Then
                RegValue = Data(i)(6)
                If DLC(i) > 7 Then
                    RegValue = Data(i)(6) + Data(i)(7) * 256
                End If
                reg(6 + i * 8) = IIf(RegValue >= 32768, RegValue - 65536, RegValue)
            End If
        Next i
        CANtransmit = MyBase.WriteMultipleRegisters(0, 8 * CAN_FrameQty, reg)

    End Function
    ''' <summary>
    ''' Uses the same retry rule as the other _Sync forms, so it ends on OK or on any result other
    ''' than a full outgoing buffer.
    ''' </summary>
    Function CANtransmit_Sync(ByVal CAN_FrameQty As SByte, ByVal CANID() As UInt32, ByVal DLC() As Byte, ByVal Data()() As Byte) As Boolean
        Dim result As BiModbusRTU_M.Result

        result = Result.WriteQty_Out_Of_MasterBuffer
        Do While (result = Result.WriteQty_Out_Of_MasterBuffer)
            result = CANtransmit(CAN_FrameQty, CANID, DLC, Data)
            If result = Result.OK Then
                Return True
            End If
        Loop
        Return False
    End Function
    '
    Sub SetFilter(ByVal FilterNo As Byte, ByVal FilterValue As UInt32)
        ' Stores the whole 32-bit value, flag bits included. Bit 31 set means disabled, and the
        ' constructor sets bit 30 on filter 1. FilterNo is a Byte, so only the upper bound can
        ' fail; a bad number shows a message box and changes nothing.
        If FilterNo >= 0 AndAlso FilterNo <= 15 Then
            Config.Filter(FilterNo) = FilterValue
        Else
            MsgBox("Error Filter Number, it must be 0 to 15", MsgBoxStyle.Information, "Error in Filter Number")
        End If
    End Sub

    Sub EnableFilter(ByVal FilterNo As Byte)
        If FilterNo >= 0 AndAlso FilterNo <= 15 Then
            ' Clears only bit 31 and keeps the ID and bit 30; DisableFilter below sets the same
            ' bit.
            Config.Filter(FilterNo) = Config.Filter(FilterNo) And &H7FFFFFFFUI
        Else
            MsgBox("Error Filter Number, it must be 0 to 15", MsgBoxStyle.Information, "Error in Filter Number")
        End If
    End Sub

    Sub DisableFilter(ByVal FilterNo As Byte)
        If FilterNo >= 0 AndAlso FilterNo <= 15 Then
            Config.Filter(FilterNo) = Config.Filter(FilterNo) Or &H80000000UI
        Else
            MsgBox("Error Filter Number, it must be 0 to 15", MsgBoxStyle.Information, "Error in Filter Number")
        End If
    End Sub
    Function GetFilter(ByVal FilterNo As Byte) As UInt32
        If FilterNo >= 0 AndAlso FilterNo <= 15 Then
            ' After the message box, a bad number returns 0, and 0 is also a possible stored
            ' filter value.
            Return Config.Filter(FilterNo)
        Else
            MsgBox("Error Filter Number, it must be 0 to 15", MsgBoxStyle.Information, "Error in Filter Number")
            Return 0UI
        End If
    End Function
    '
    Sub SetMask(ByVal MaskNo As Byte, ByVal MaskValue As UInt32)
        ' Three masks, numbered 0 to 2, are stored as full 32-bit words; SetMaskSelect4Filter
        ' decides which filter uses which mask.
        If MaskNo >= 0 AndAlso MaskNo <= 2 Then
            Config.Mask(MaskNo) = MaskValue
        Else
            MsgBox("Error Mask Number, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Function GetMask(ByVal MaskNo As Byte) As UInt32
        If MaskNo >= 0 AndAlso MaskNo <= 2 Then
            Return Config.Mask(MaskNo)
        Else
            MsgBox("Error Mask Number, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
            Return 0UI
        End If
    End Function
    '
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte, ByVal Mask4Filter2 As Byte, ByVal Mask4Filter3 As Byte, ByVal Mask4Filter4 As Byte, ByVal Mask4Filter5 As Byte, ByVal Mask4Filter6 As Byte, ByVal Mask4Filter7 As Byte, ByVal Mask4Filter8 As Byte, ByVal Mask4Filter9 As Byte, ByVal Mask4Filter10 As Byte, ByVal Mask4Filter11 As Byte, ByVal Mask4Filter12 As Byte, ByVal Mask4Filter13 As Byte, ByVal Mask4Filter14 As Byte, ByVal Mask4Filter15 As Byte)
        ' Packs a 2-bit mask index for each filter into MaskSelect4Filter, with filter n at bits
        ' 2n and 2n+1, replacing all 32 bits. The word is zeroed before validation and restored
        ' from tempMaskSelect4Filter if any index is above 2, so a rejected call leaves it
        ' unchanged. For example, filter 1 set to mask 2 and all others to 0 gives 2 << 2 = 8, the
        ' constructor's default.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter
        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 AndAlso Mask4Filter2 >= 0 AndAlso Mask4Filter2 <= 2 AndAlso Mask4Filter3 >= 0 AndAlso Mask4Filter3 <= 2 AndAlso Mask4Filter4 >= 0 AndAlso Mask4Filter4 <= 2 AndAlso Mask4Filter5 >= 0 AndAlso Mask4Filter5 <= 2 AndAlso Mask4Filter6 >= 0 AndAlso Mask4Filter6 <= 2 AndAlso Mask4Filter7 >= 0 AndAlso Mask4Filter7 <= 2 AndAlso Mask4Filter8 >= 0 AndAlso Mask4Filter8 <= 2 AndAlso Mask4Filter9 >= 0 AndAlso Mask4Filter9 <= 2 AndAlso Mask4Filter10 >= 0 AndAlso Mask4Filter10 <= 2 AndAlso Mask4Filter11 >= 0 AndAlso Mask4Filter11 <= 2 AndAlso Mask4Filter12 >= 0 AndAlso Mask4Filter12 <= 2 AndAlso Mask4Filter13 >= 0 AndAlso Mask4Filter13 <= 2 AndAlso Mask4Filter14 >= 0 AndAlso Mask4Filter14 <= 2 AndAlso Mask4Filter15 >= 0 AndAlso Mask4Filter15 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            ' Shifts of 2, 4 and 6 can stay on Byte because 2 << 6 = 128 still fits. From bit 8
            ' on, the value is widened with CUInt first, because a Byte shift keeps only 8 bits
            ' and limits the shift count to 0 to 7.
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += Mask4Filter2 << 4
            Config.MaskSelect4Filter += Mask4Filter3 << 6
            Config.MaskSelect4Filter += CUInt(Mask4Filter4) << 8
            Config.MaskSelect4Filter += CUInt(Mask4Filter5) << 10
            Config.MaskSelect4Filter += CUInt(Mask4Filter6) << 12
            Config.MaskSelect4Filter += CUInt(Mask4Filter7) << 14
            Config.MaskSelect4Filter += CUInt(Mask4Filter8) << 16
            Config.MaskSelect4Filter += CUInt(Mask4Filter9) << 18
            Config.MaskSelect4Filter += CUInt(Mask4Filter10) << 20
            Config.MaskSelect4Filter += CUInt(Mask4Filter11) << 22
            Config.MaskSelect4Filter += CUInt(Mask4Filter12) << 24
            Config.MaskSelect4Filter += CUInt(Mask4Filter13) << 26
            Config.MaskSelect4Filter += CUInt(Mask4Filter14) << 28
            Config.MaskSelect4Filter += CUInt(Mask4Filter15) << 30
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte, ByVal Mask4Filter2 As Byte, ByVal Mask4Filter3 As Byte, ByVal Mask4Filter4 As Byte, ByVal Mask4Filter5 As Byte, ByVal Mask4Filter6 As Byte, ByVal Mask4Filter7 As Byte, ByVal Mask4Filter8 As Byte, ByVal Mask4Filter9 As Byte, ByVal Mask4Filter10 As Byte, ByVal Mask4Filter11 As Byte, ByVal Mask4Filter12 As Byte, ByVal Mask4Filter13 As Byte, ByVal Mask4Filter14 As Byte)
        ' The overloads with fewer arguments set only filters 0 to n-1 and keep the earlier mask
        ' choice of the rest. The old word is masked with a constant whose zero bits cover exactly
        ' the supplied filters and then added back. Here &HC0000000 keeps filter 15.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 AndAlso Mask4Filter2 >= 0 AndAlso Mask4Filter2 <= 2 AndAlso Mask4Filter3 >= 0 AndAlso Mask4Filter3 <= 2 AndAlso Mask4Filter4 >= 0 AndAlso Mask4Filter4 <= 2 AndAlso Mask4Filter5 >= 0 AndAlso Mask4Filter5 <= 2 AndAlso Mask4Filter6 >= 0 AndAlso Mask4Filter6 <= 2 AndAlso Mask4Filter7 >= 0 AndAlso Mask4Filter7 <= 2 AndAlso Mask4Filter8 >= 0 AndAlso Mask4Filter8 <= 2 AndAlso Mask4Filter9 >= 0 AndAlso Mask4Filter9 <= 2 AndAlso Mask4Filter10 >= 0 AndAlso Mask4Filter10 <= 2 AndAlso Mask4Filter11 >= 0 AndAlso Mask4Filter11 <= 2 AndAlso Mask4Filter12 >= 0 AndAlso Mask4Filter12 <= 2 AndAlso Mask4Filter13 >= 0 AndAlso Mask4Filter13 <= 2 AndAlso Mask4Filter14 >= 0 AndAlso Mask4Filter14 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += Mask4Filter2 << 4
            Config.MaskSelect4Filter += Mask4Filter3 << 6
            Config.MaskSelect4Filter += CUInt(Mask4Filter4) << 8
            Config.MaskSelect4Filter += CUInt(Mask4Filter5) << 10
            Config.MaskSelect4Filter += CUInt(Mask4Filter6) << 12
            Config.MaskSelect4Filter += CUInt(Mask4Filter7) << 14
            Config.MaskSelect4Filter += CUInt(Mask4Filter8) << 16
            Config.MaskSelect4Filter += CUInt(Mask4Filter9) << 18
            Config.MaskSelect4Filter += CUInt(Mask4Filter10) << 20
            Config.MaskSelect4Filter += CUInt(Mask4Filter11) << 22
            Config.MaskSelect4Filter += CUInt(Mask4Filter12) << 24
            Config.MaskSelect4Filter += CUInt(Mask4Filter13) << 26
            Config.MaskSelect4Filter += CUInt(Mask4Filter14) << 28
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HC0000000
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte, ByVal Mask4Filter2 As Byte, ByVal Mask4Filter3 As Byte, ByVal Mask4Filter4 As Byte, ByVal Mask4Filter5 As Byte, ByVal Mask4Filter6 As Byte, ByVal Mask4Filter7 As Byte, ByVal Mask4Filter8 As Byte, ByVal Mask4Filter9 As Byte, ByVal Mask4Filter10 As Byte, ByVal Mask4Filter11 As Byte, ByVal Mask4Filter12 As Byte, ByVal Mask4Filter13 As Byte)
        ' With 14 filters supplied, the low 28 bits are rebuilt and &HF0000000 keeps the choices
        ' for filters 14 and 15.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 AndAlso Mask4Filter2 >= 0 AndAlso Mask4Filter2 <= 2 AndAlso Mask4Filter3 >= 0 AndAlso Mask4Filter3 <= 2 AndAlso Mask4Filter4 >= 0 AndAlso Mask4Filter4 <= 2 AndAlso Mask4Filter5 >= 0 AndAlso Mask4Filter5 <= 2 AndAlso Mask4Filter6 >= 0 AndAlso Mask4Filter6 <= 2 AndAlso Mask4Filter7 >= 0 AndAlso Mask4Filter7 <= 2 AndAlso Mask4Filter8 >= 0 AndAlso Mask4Filter8 <= 2 AndAlso Mask4Filter9 >= 0 AndAlso Mask4Filter9 <= 2 AndAlso Mask4Filter10 >= 0 AndAlso Mask4Filter10 <= 2 AndAlso Mask4Filter11 >= 0 AndAlso Mask4Filter11 <= 2 AndAlso Mask4Filter12 >= 0 AndAlso Mask4Filter12 <= 2 AndAlso Mask4Filter13 >= 0 AndAlso Mask4Filter13 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += Mask4Filter2 << 4
            Config.MaskSelect4Filter += Mask4Filter3 << 6
            Config.MaskSelect4Filter += CUInt(Mask4Filter4) << 8
            Config.MaskSelect4Filter += CUInt(Mask4Filter5) << 10
            Config.MaskSelect4Filter += CUInt(Mask4Filter6) << 12
            Config.MaskSelect4Filter += CUInt(Mask4Filter7) << 14
            Config.MaskSelect4Filter += CUInt(Mask4Filter8) << 16
            Config.MaskSelect4Filter += CUInt(Mask4Filter9) << 18
            Config.MaskSelect4Filter += CUInt(Mask4Filter10) << 20
            Config.MaskSelect4Filter += CUInt(Mask4Filter11) << 22
            Config.MaskSelect4Filter += CUInt(Mask4Filter12) << 24
            Config.MaskSelect4Filter += CUInt(Mask4Filter13) << 26
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HF0000000
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte, ByVal Mask4Filter2 As Byte, ByVal Mask4Filter3 As Byte, ByVal Mask4Filter4 As Byte, ByVal Mask4Filter5 As Byte, ByVal Mask4Filter6 As Byte, ByVal Mask4Filter7 As Byte, ByVal Mask4Filter8 As Byte, ByVal Mask4Filter9 As Byte, ByVal Mask4Filter10 As Byte, ByVal Mask4Filter11 As Byte, ByVal Mask4Filter12 As Byte)
        ' With 13 filters supplied, &HFC000000 keeps bits 26 to 31, the choices for filters 13 to
        ' 15.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 AndAlso Mask4Filter2 >= 0 AndAlso Mask4Filter2 <= 2 AndAlso Mask4Filter3 >= 0 AndAlso Mask4Filter3 <= 2 AndAlso Mask4Filter4 >= 0 AndAlso Mask4Filter4 <= 2 AndAlso Mask4Filter5 >= 0 AndAlso Mask4Filter5 <= 2 AndAlso Mask4Filter6 >= 0 AndAlso Mask4Filter6 <= 2 AndAlso Mask4Filter7 >= 0 AndAlso Mask4Filter7 <= 2 AndAlso Mask4Filter8 >= 0 AndAlso Mask4Filter8 <= 2 AndAlso Mask4Filter9 >= 0 AndAlso Mask4Filter9 <= 2 AndAlso Mask4Filter10 >= 0 AndAlso Mask4Filter10 <= 2 AndAlso Mask4Filter11 >= 0 AndAlso Mask4Filter11 <= 2 AndAlso Mask4Filter12 >= 0 AndAlso Mask4Filter12 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += Mask4Filter2 << 4
            Config.MaskSelect4Filter += Mask4Filter3 << 6
            Config.MaskSelect4Filter += CUInt(Mask4Filter4) << 8
            Config.MaskSelect4Filter += CUInt(Mask4Filter5) << 10
            Config.MaskSelect4Filter += CUInt(Mask4Filter6) << 12
            Config.MaskSelect4Filter += CUInt(Mask4Filter7) << 14
            Config.MaskSelect4Filter += CUInt(Mask4Filter8) << 16
            Config.MaskSelect4Filter += CUInt(Mask4Filter9) << 18
            Config.MaskSelect4Filter += CUInt(Mask4Filter10) << 20
            Config.MaskSelect4Filter += CUInt(Mask4Filter11) << 22
            Config.MaskSelect4Filter += CUInt(Mask4Filter12) << 24
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HFC000000
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte, ByVal Mask4Filter2 As Byte, ByVal Mask4Filter3 As Byte, ByVal Mask4Filter4 As Byte, ByVal Mask4Filter5 As Byte, ByVal Mask4Filter6 As Byte, ByVal Mask4Filter7 As Byte, ByVal Mask4Filter8 As Byte, ByVal Mask4Filter9 As Byte, ByVal Mask4Filter10 As Byte, ByVal Mask4Filter11 As Byte)
        ' With 12 filters supplied, &HFF000000 keeps filters 12 to 15.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 AndAlso Mask4Filter2 >= 0 AndAlso Mask4Filter2 <= 2 AndAlso Mask4Filter3 >= 0 AndAlso Mask4Filter3 <= 2 AndAlso Mask4Filter4 >= 0 AndAlso Mask4Filter4 <= 2 AndAlso Mask4Filter5 >= 0 AndAlso Mask4Filter5 <= 2 AndAlso Mask4Filter6 >= 0 AndAlso Mask4Filter6 <= 2 AndAlso Mask4Filter7 >= 0 AndAlso Mask4Filter7 <= 2 AndAlso Mask4Filter8 >= 0 AndAlso Mask4Filter8 <= 2 AndAlso Mask4Filter9 >= 0 AndAlso Mask4Filter9 <= 2 AndAlso Mask4Filter10 >= 0 AndAlso Mask4Filter10 <= 2 AndAlso Mask4Filter11 >= 0 AndAlso Mask4Filter11 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += Mask4Filter2 << 4
            Config.MaskSelect4Filter += Mask4Filter3 << 6
            Config.MaskSelect4Filter += CUInt(Mask4Filter4) << 8
            Config.MaskSelect4Filter += CUInt(Mask4Filter5) << 10
            Config.MaskSelect4Filter += CUInt(Mask4Filter6) << 12
            Config.MaskSelect4Filter += CUInt(Mask4Filter7) << 14
            Config.MaskSelect4Filter += CUInt(Mask4Filter8) << 16
            Config.MaskSelect4Filter += CUInt(Mask4Filter9) << 18
            Config.MaskSelect4Filter += CUInt(Mask4Filter10) << 20
            Config.MaskSelect4Filter += CUInt(Mask4Filter11) << 22
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HFF000000
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte, ByVal Mask4Filter2 As Byte, ByVal Mask4Filter3 As Byte, ByVal Mask4Filter4 As Byte, ByVal Mask4Filter5 As Byte, ByVal Mask4Filter6 As Byte, ByVal Mask4Filter7 As Byte, ByVal Mask4Filter8 As Byte, ByVal Mask4Filter9 As Byte, ByVal Mask4Filter10 As Byte)
        ' With 11 filters supplied, &HFFC00000 keeps filters 11 to 15.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 AndAlso Mask4Filter2 >= 0 AndAlso Mask4Filter2 <= 2 AndAlso Mask4Filter3 >= 0 AndAlso Mask4Filter3 <= 2 AndAlso Mask4Filter4 >= 0 AndAlso Mask4Filter4 <= 2 AndAlso Mask4Filter5 >= 0 AndAlso Mask4Filter5 <= 2 AndAlso Mask4Filter6 >= 0 AndAlso Mask4Filter6 <= 2 AndAlso Mask4Filter7 >= 0 AndAlso Mask4Filter7 <= 2 AndAlso Mask4Filter8 >= 0 AndAlso Mask4Filter8 <= 2 AndAlso Mask4Filter9 >= 0 AndAlso Mask4Filter9 <= 2 AndAlso Mask4Filter10 >= 0 AndAlso Mask4Filter10 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += Mask4Filter2 << 4
            Config.MaskSelect4Filter += Mask4Filter3 << 6
            Config.MaskSelect4Filter += CUInt(Mask4Filter4) << 8
            Config.MaskSelect4Filter += CUInt(Mask4Filter5) << 10
            Config.MaskSelect4Filter += CUInt(Mask4Filter6) << 12
            Config.MaskSelect4Filter += CUInt(Mask4Filter7) << 14
            Config.MaskSelect4Filter += CUInt(Mask4Filter8) << 16
            Config.MaskSelect4Filter += CUInt(Mask4Filter9) << 18
            Config.MaskSelect4Filter += CUInt(Mask4Filter10) << 20
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HFFC00000
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte, ByVal Mask4Filter2 As Byte, ByVal Mask4Filter3 As Byte, ByVal Mask4Filter4 As Byte, ByVal Mask4Filter5 As Byte, ByVal Mask4Filter6 As Byte, ByVal Mask4Filter7 As Byte, ByVal Mask4Filter8 As Byte, ByVal Mask4Filter9 As Byte)
        ' With 10 filters supplied, &HFFF00000 keeps filters 10 to 15.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 AndAlso Mask4Filter2 >= 0 AndAlso Mask4Filter2 <= 2 AndAlso Mask4Filter3 >= 0 AndAlso Mask4Filter3 <= 2 AndAlso Mask4Filter4 >= 0 AndAlso Mask4Filter4 <= 2 AndAlso Mask4Filter5 >= 0 AndAlso Mask4Filter5 <= 2 AndAlso Mask4Filter6 >= 0 AndAlso Mask4Filter6 <= 2 AndAlso Mask4Filter7 >= 0 AndAlso Mask4Filter7 <= 2 AndAlso Mask4Filter8 >= 0 AndAlso Mask4Filter8 <= 2 AndAlso Mask4Filter9 >= 0 AndAlso Mask4Filter9 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += Mask4Filter2 << 4
            Config.MaskSelect4Filter += Mask4Filter3 << 6
            Config.MaskSelect4Filter += CUInt(Mask4Filter4) << 8
            Config.MaskSelect4Filter += CUInt(Mask4Filter5) << 10
            Config.MaskSelect4Filter += CUInt(Mask4Filter6) << 12
            Config.MaskSelect4Filter += CUInt(Mask4Filter7) << 14
            Config.MaskSelect4Filter += CUInt(Mask4Filter8) << 16
            Config.MaskSelect4Filter += CUInt(Mask4Filter9) << 18
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HFFF00000
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte, ByVal Mask4Filter2 As Byte, ByVal Mask4Filter3 As Byte, ByVal Mask4Filter4 As Byte, ByVal Mask4Filter5 As Byte, ByVal Mask4Filter6 As Byte, ByVal Mask4Filter7 As Byte, ByVal Mask4Filter8 As Byte)
        ' With 9 filters supplied, &HFFFC0000 keeps filters 9 to 15.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 AndAlso Mask4Filter2 >= 0 AndAlso Mask4Filter2 <= 2 AndAlso Mask4Filter3 >= 0 AndAlso Mask4Filter3 <= 2 AndAlso Mask4Filter4 >= 0 AndAlso Mask4Filter4 <= 2 AndAlso Mask4Filter5 >= 0 AndAlso Mask4Filter5 <= 2 AndAlso Mask4Filter6 >= 0 AndAlso Mask4Filter6 <= 2 AndAlso Mask4Filter7 >= 0 AndAlso Mask4Filter7 <= 2 AndAlso Mask4Filter8 >= 0 AndAlso Mask4Filter8 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += Mask4Filter2 << 4
            Config.MaskSelect4Filter += Mask4Filter3 << 6
            Config.MaskSelect4Filter += CUInt(Mask4Filter4) << 8
            Config.MaskSelect4Filter += CUInt(Mask4Filter5) << 10
            Config.MaskSelect4Filter += CUInt(Mask4Filter6) << 12
            Config.MaskSelect4Filter += CUInt(Mask4Filter7) << 14
            Config.MaskSelect4Filter += CUInt(Mask4Filter8) << 16
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HFFFC0000
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte, ByVal Mask4Filter2 As Byte, ByVal Mask4Filter3 As Byte, ByVal Mask4Filter4 As Byte, ByVal Mask4Filter5 As Byte, ByVal Mask4Filter6 As Byte, ByVal Mask4Filter7 As Byte)
        ' With 8 filters supplied, &HFFFF0000 keeps filters 8 to 15, the whole high half.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 AndAlso Mask4Filter2 >= 0 AndAlso Mask4Filter2 <= 2 AndAlso Mask4Filter3 >= 0 AndAlso Mask4Filter3 <= 2 AndAlso Mask4Filter4 >= 0 AndAlso Mask4Filter4 <= 2 AndAlso Mask4Filter5 >= 0 AndAlso Mask4Filter5 <= 2 AndAlso Mask4Filter6 >= 0 AndAlso Mask4Filter6 <= 2 AndAlso Mask4Filter7 >= 0 AndAlso Mask4Filter7 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += Mask4Filter2 << 4
            Config.MaskSelect4Filter += Mask4Filter3 << 6
            Config.MaskSelect4Filter += CUInt(Mask4Filter4) << 8
            Config.MaskSelect4Filter += CUInt(Mask4Filter5) << 10
            Config.MaskSelect4Filter += CUInt(Mask4Filter6) << 12
            Config.MaskSelect4Filter += CUInt(Mask4Filter7) << 14
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HFFFF0000
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte, ByVal Mask4Filter2 As Byte, ByVal Mask4Filter3 As Byte, ByVal Mask4Filter4 As Byte, ByVal Mask4Filter5 As Byte, ByVal Mask4Filter6 As Byte)
        ' With 7 filters supplied, &HFFFFC000 keeps filters 7 to 15.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 AndAlso Mask4Filter2 >= 0 AndAlso Mask4Filter2 <= 2 AndAlso Mask4Filter3 >= 0 AndAlso Mask4Filter3 <= 2 AndAlso Mask4Filter4 >= 0 AndAlso Mask4Filter4 <= 2 AndAlso Mask4Filter5 >= 0 AndAlso Mask4Filter5 <= 2 AndAlso Mask4Filter6 >= 0 AndAlso Mask4Filter6 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += Mask4Filter2 << 4
            Config.MaskSelect4Filter += Mask4Filter3 << 6
            Config.MaskSelect4Filter += CUInt(Mask4Filter4) << 8
            Config.MaskSelect4Filter += CUInt(Mask4Filter5) << 10
            Config.MaskSelect4Filter += CUInt(Mask4Filter6) << 12
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HFFFFC000
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte, ByVal Mask4Filter2 As Byte, ByVal Mask4Filter3 As Byte, ByVal Mask4Filter4 As Byte, ByVal Mask4Filter5 As Byte)
        ' With 6 filters supplied, &HFFFFF000 keeps filters 6 to 15.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 AndAlso Mask4Filter2 >= 0 AndAlso Mask4Filter2 <= 2 AndAlso Mask4Filter3 >= 0 AndAlso Mask4Filter3 <= 2 AndAlso Mask4Filter4 >= 0 AndAlso Mask4Filter4 <= 2 AndAlso Mask4Filter5 >= 0 AndAlso Mask4Filter5 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += Mask4Filter2 << 4
            Config.MaskSelect4Filter += Mask4Filter3 << 6
            Config.MaskSelect4Filter += CUInt(Mask4Filter4) << 8
            Config.MaskSelect4Filter += CUInt(Mask4Filter5) << 10
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HFFFFF000
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte, ByVal Mask4Filter2 As Byte, ByVal Mask4Filter3 As Byte, ByVal Mask4Filter4 As Byte)
        ' With 5 filters supplied, &HFFFFFC00 keeps filters 5 to 15.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 AndAlso Mask4Filter2 >= 0 AndAlso Mask4Filter2 <= 2 AndAlso Mask4Filter3 >= 0 AndAlso Mask4Filter3 <= 2 AndAlso Mask4Filter4 >= 0 AndAlso Mask4Filter4 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += Mask4Filter2 << 4
            Config.MaskSelect4Filter += Mask4Filter3 << 6
            Config.MaskSelect4Filter += CUInt(Mask4Filter4) << 8
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HFFFFFC00
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte, ByVal Mask4Filter2 As Byte, ByVal Mask4Filter3 As Byte)
        ' With 4 filters supplied, &HFFFFFF00 keeps filters 4 to 15. For example, an old word of
        ' &H00000155 with arguments 2, 0, 0, 0 gives 2 + &H100 = &H102.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 AndAlso Mask4Filter2 >= 0 AndAlso Mask4Filter2 <= 2 AndAlso Mask4Filter3 >= 0 AndAlso Mask4Filter3 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += Mask4Filter2 << 4
            Config.MaskSelect4Filter += Mask4Filter3 << 6
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HFFFFFF00
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte, ByVal Mask4Filter2 As Byte)
        ' With 3 filters supplied, &HFFFFFFC0 keeps filters 3 to 15.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 AndAlso Mask4Filter2 >= 0 AndAlso Mask4Filter2 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += Mask4Filter2 << 4
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HFFFFFFC0
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte, ByVal Mask4Filter1 As Byte)
        ' With 2 filters supplied, &HFFFFFFF0 keeps filters 2 to 15.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 AndAlso Mask4Filter1 >= 0 AndAlso Mask4Filter1 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += Mask4Filter1 << 2
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HFFFFFFF0
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Sub SetMaskSelect4Filter(ByVal Mask4Filter0 As Byte)
        ' For example, an old word of 9 with Mask4Filter0 = 2 gives 2 + (9 And &HFFFFFFFC) = 2 + 8
        ' = 10, so filter 1 keeps mask 2.
        Dim tempMaskSelect4Filter As UInt32 = Config.MaskSelect4Filter

        Config.MaskSelect4Filter = 0
        If Mask4Filter0 >= 0 AndAlso Mask4Filter0 <= 2 Then
            Config.MaskSelect4Filter = Mask4Filter0
            Config.MaskSelect4Filter += tempMaskSelect4Filter And &HFFFFFFFC
        Else
            Config.MaskSelect4Filter = tempMaskSelect4Filter
            MsgBox("Error Mask4Filter, it must be 0 to 2", MsgBoxStyle.Information, "Error in Mask Number")
        End If
    End Sub
    Function GetMaskSelect4Filter(ByVal FilterNo As Byte) As Byte
        If FilterNo >= 0 AndAlso FilterNo <= 15 Then
            ' >> binds tighter than And in VB, so the shift happens first. For example, a word of
            ' 8 and filter 1 give (8 >> 2) And 3 = 2. A bad number returns 0, which is also the
            ' result for a valid mask 0 choice.
            Return (Config.MaskSelect4Filter >> (2 * FilterNo) And &H3)
        Else
            MsgBox("Error Filter Number, it must be 0 to 15", MsgBoxStyle.Information, "Error in Filter Number")
            Return 0
        End If
    End Function
    '
    Sub SetTerminator(ByVal Enable As Boolean)
        ' Stored as 1 or 0. ConfigStru2Regs puts it in the high byte of register 2 next to EID,
        ' and GetTerminator treats any non-zero byte read back by ReadHardwareConfig as enabled.
        Config.EnableTerminatorResistor = IIf(Enable, 1, 0)
    End Sub
    Function GetTerminator() As Boolean
        Return Config.EnableTerminatorResistor <> 0
    End Function
    '
    Sub SetRxWatchdogDLC(ByVal DeviceNo As Byte, ByVal Len As Byte)
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 AndAlso Len >= 1 AndAlso Len <= 8 Then
            ' Each watchdog has one packed byte: bits 5 to 7 hold DLC - 1, bits 2 to 4 hold the
            ' value position - 1, and bits 0 and 1 hold a length code. This setter keeps the low
            ' five bits with And &H1F and replaces the top three. For example, a byte of &H00 with
            ' Len 8 becomes 7 << 5 = &HE0.
            Config.RxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) = (Config.RxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &H1F) + (((Len - 1) And &H7) << 5)
        Else
            MsgBox("Error Device Number or Data Length, Device Number only be 0 to 7, Len be 1 to 8 ", MsgBoxStyle.Information, "Error in Rx Watchdog")
        End If
    End Sub
    Function GetRxWatchdogDLC(ByVal DeviceNo As Byte) As Byte
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 Then
            ' Adds the 1 back, so a stored 0 to 7 reads as 1 to 8. A bad DeviceNo returns 0, which
            ' no valid entry can produce.
            Return ((Config.RxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) >> 5) And &H7) + 1
        Else
            MsgBox("Error Device Number, Device Number only be 0 to 7 ", MsgBoxStyle.Information, "Error in Rx Watchdog")
            Return 0
        End If
    End Function
    '
    Sub SetRxWatchdogValuePosition(ByVal DeviceNo As Byte, ByVal Position As Byte)
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 AndAlso Position >= 1 AndAlso Position <= 8 Then
            ' &HE3 keeps bits 0, 1 and 5 to 7 and clears the position field. For example, &HE0
            ' with position 3 gives &HE0 + (2 << 2) = &HE8.
            Config.RxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) = (Config.RxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &HE3) + (((Position - 1) And &H7) << 2)
        Else
            MsgBox("Error Device Number or Position, Device Number only be 0 to 7, Position must be 1 to 8 ", MsgBoxStyle.Information, "Error in Rx Watchdog")
        End If
    End Sub
    Function GetRxWatchdogValuePosition(ByVal DeviceNo As Byte) As Byte
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 Then
            Return ((Config.RxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) >> 2) And &H7) + 1
        Else
            MsgBox("Error Device Number or Position, Device Number only be 0 to 7, Position must be 1 to 8 ", MsgBoxStyle.Information, "Error in Rx Watchdog")
            Return 0
        End If
    End Function
    '
    Sub SetRxWatchdogValueLength(ByVal DeviceNo As Byte, ByVal Length As Byte)
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 AndAlso (Length = 1 OrElse Length = 2) Then
            ' Length codes map 1 to 0, 2 to 1, 4 to 2 and 8 to 3, written into bits 0 and 1 after
            ' &HFC clears them. For example, &HE8 with length 2 gives &HE9, the byte for DLC 8,
            ' position 3 and a 2-byte value.
            Config.RxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) = (Config.RxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &HFC) + ((Length - 1) And &H3)
        ElseIf DeviceNo >= 0 AndAlso DeviceNo <= 7 AndAlso Length = 4 Then
            Config.RxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) = (Config.RxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &HFC) + 2
        ElseIf DeviceNo >= 0 AndAlso DeviceNo <= 7 AndAlso Length = 8 Then
            Config.RxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) = (Config.RxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &HFC) + 3
        Else
            MsgBox("Error Device Number or Length, Device Number only be 0 to 7, Length must be 1 or 2 or 4 or 8 ", MsgBoxStyle.Information, "Error in Rx Watchdog")
        End If
    End Sub
    Function GetRxWatchdogValueLength(ByVal DeviceNo As Byte) As Byte
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 Then
            ' Code + 1 gives 1 to 4. The value 4 is mapped to 8 before 3 is mapped to 4; testing 3
            ' first would turn a 4-byte length into 8 at the next test.
            Dim val As Byte = (Config.RxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &H3) + 1
            If val = 4 Then
                val = 8
            End If
            If val = 3 Then
                val = 4
            End If
            Return val
        Else
            MsgBox("Error Device Number, Device Number only be 0 to 7", MsgBoxStyle.Information, "Error in Rx Watchdog")
            Return 0
        End If
    End Function
    '
    Sub SetRxWatchdogMode(ByVal DeviceNo As Byte, ByVal Mode As Byte)
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 AndAlso Mode >= 0 AndAlso Mode <= 2 Then
            ' RxWatchdog_Mode holds 2 bits per device in 16 bits, with device n at bits 2n and
            ' 2n+1, and Rx accepts modes 0 to 2. For example, device 3 with mode 2 clears bits 6
            ' and 7 and then adds 2 << 6 = 128.
            Config.RxWatchdog_Mode = (Config.RxWatchdog_Mode And Not (&H3US << ((2 * DeviceNo) And &HF))) + (CUShort(Mode) << ((2 * DeviceNo) And &HF))
        Else
            MsgBox("Error Device Number or Mode, Device Number only be 0 to 7, Mode must be 0 or  1 or 2 ", MsgBoxStyle.Information, "Error in Rx Watchdog")
        End If
    End Sub
    Function GetRxWatchdogMode(ByVal DeviceNo As Byte) As Byte
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 Then
            ' Shifts device n's pair down and keeps 2 bits. A bad DeviceNo returns 0, the same as
            ' mode 0.
            Return (Config.RxWatchdog_Mode >> ((DeviceNo * 2) And &HF)) And &H3US
        Else
            MsgBox("Error Device Number or Mode, Device Number only be 0 to 7, Mode must be 0 or  1 or 2 ", MsgBoxStyle.Information, "Error in Rx Watchdog")
            Return 0
        End If
    End Function
    '
    Sub SetRxWatchdogInitV(ByVal DeviceNo As Byte, ByVal initValue As UInt16)
        ' One 16-bit starting value per device, sent in registers 73 to 80; the value itself is
        ' not range checked.
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 Then
            Config.RxWatchdog_initV(DeviceNo) = initValue
        Else
            MsgBox("Error Device Number, Device Number only be 0 to 7", MsgBoxStyle.Information, "Error in Rx Watchdog")
        End If
    End Sub
    Function GetRxWatchdogInitV(ByVal DeviceNo As Byte) As UInt16
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 Then
            Return Config.RxWatchdog_initV(DeviceNo)
        Else
            MsgBox("Error Device Number, Device Number only be 0 to 7", MsgBoxStyle.Information, "Error in Rx Watchdog")
            Return 0
        End If
    End Function


    '

    Sub SetTxWatchdogDLC(ByVal DeviceNo As Byte, ByVal Len As Byte)
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 AndAlso Len >= 1 AndAlso Len <= 8 Then
            ' Tx bytes use the same packed layout as Rx. ConfigStru2Regs sends them in registers
            ' 97 to 100 instead of 60 to 63.
            Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) = (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &H1F) + (((Len - 1) And &H7) << 5)
        Else
            MsgBox("Error Device Number or Data Length, Device Number only be 0 to 7, Len be 1 to 8 ", MsgBoxStyle.Information, "Error in Tx Watchdog")
        End If
    End Sub
    Function GetTxWatchdogDLC(ByVal DeviceNo As Byte) As Byte
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 Then
            Return ((Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) >> 5) And &H7) + 1
        Else
            MsgBox("Error Device Number, Device Number only be 0 to 7 ", MsgBoxStyle.Information, "Error in Tx Watchdog")
            Return 0
        End If
    End Function
    '
    Sub SetTxWatchdogValuePosition(ByVal DeviceNo As Byte, ByVal Position As Byte)
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 AndAlso Position >= 1 AndAlso Position <= 8 Then
            Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) = (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &HE3) + (((Position - 1) And &H7) << 2)
        Else
            MsgBox("Error Device Number or Position, Device Number only be 0 to 7, Position must be 1 to 8 ", MsgBoxStyle.Information, "Error in Tx Watchdog")
        End If
    End Sub
    Function GetTxWatchdogValuePosition(ByVal DeviceNo As Byte) As Byte
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 Then
            Return ((Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) >> 2) And &H7) + 1
        Else
            MsgBox("Error Device Number or Position, Device Number only be 0 to 7, Position must be 1 to 8 ", MsgBoxStyle.Information, "Error in Tx Watchdog")
            Return 0
        End If
    End Function
    '
    Sub SetTxWatchdogValueLength(ByVal DeviceNo As Byte, ByVal Length As Byte)
        ' Unlike the Rx setter, this one first writes (Length - 1) And 3 for every accepted length
        ' and corrects it afterwards. For 4 the first write gives 3, which is replaced by 2; for 8
        ' it gives 7 And 3 = 3, which is rewritten as 3. The stored code ends up the same as in
        ' the Rx mapping, and SetTxWatchdogV reads it to size and place the value.
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 AndAlso (Length = 1 OrElse Length = 2 OrElse Length = 4 OrElse Length = 8) Then
            Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) = (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &HFC) + ((Length - 1) And &H3)
            If Length = 4 Then
                Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) = (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &HFC) + 2
            End If
            If Length = 8 Then
                Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) = (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &HFC) + 3
            End If
        Else
            MsgBox("Error Device Number or Length, Device Number only be 0 to 7, Length must be 1 or 2 or 4 or 8 ", MsgBoxStyle.Information, "Error in Tx Watchdog")
        End If
    End Sub
    Function GetTxWatchdogValueLength(ByVal DeviceNo As Byte) As Byte
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 Then
            ' Uses the same code-to-length mapping and the same check order as
            ' GetRxWatchdogValueLength.
            Dim val As Byte = (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &H3) + 1
            If val = 4 Then
                val = 8
            End If
            If val = 3 Then
                val = 4
            End If
            Return val
        Else
            MsgBox("Error Device Number or Length, Device Number only be 0 to 7, Length must be 1 or 2 ", MsgBoxStyle.Information, "Error in Tx Watchdog")
            Return 0
        End If
    End Function
    Sub SetTxWatchdogMode(ByVal DeviceNo As Byte, ByVal Mode As Byte)
        ' Uses the same 2-bit-per-device layout as Rx, but Tx also accepts mode 3.
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 AndAlso Mode >= 0 AndAlso Mode <= 3 Then
            Config.TxWatchdog_Mode = (Config.TxWatchdog_Mode And Not (&H3US << ((2 * DeviceNo) And &HF))) + (CUShort(Mode) << ((2 * DeviceNo) And &HF))
        Else
            MsgBox("Error Device Number or Mode, Device Number only be 0 to 7, Mode must be 0 or  1 or 2 or 3 ", MsgBoxStyle.Information, "Error in Tx Watchdog")
        End If
    End Sub
    Function GetTxWatchdogMode(ByVal DeviceNo As Byte) As Byte
        If DeviceNo >= 0 AndAlso DeviceNo <= 7 Then
            Return (Config.TxWatchdog_Mode >> ((DeviceNo * 2) And &HF)) And &H3US
        Else
            MsgBox("Error Device Number or Mode, Device Number only be 0 to 7, Mode must be 0 or  1 or 2 or 3 ", MsgBoxStyle.Information, "Error in Tx Watchdog")
            Return 0
        End If
    End Function
    '
    Function SetTxWatchdogV(ByVal DeviceNo As Byte, ByVal Value() As Byte) As BiModbusRTU_M.Result
        ' Writes the live value of one Tx watchdog straight to the device with the asynchronous
        ' base write, without touching Config. A watchdog's value takes 1, 1, 2 or 4 registers for
        ' length codes 0 to 3, and its start register is the total size of the lower-numbered
        ' watchdogs. The offset comes from the host-side Config, so it matches the device only
        ' while Config holds the codes last sent by Open.
        Dim SlotOffset As UInt16
        Dim reg(3) As Int16

        SlotOffset = 0
        ' A DeviceNo of 8 or more shows a message box and returns ReadWrite_Reg_Qty_Over_147
        ' without writing.
        If DeviceNo >= 8 Then
            MsgBox("Error Device Number, Device Number only be 0 to 7", MsgBoxStyle.Information, "Error in Tx Watchdog")
            Return Result.ReadWrite_Reg_Qty_Over_147
        End If
        If DeviceNo >= 1 Then
            ' Adds up the byte sizes of watchdogs 0 to DeviceNo - 1: codes 0 and 1 count 2 bytes,
            ' code 2 counts 4 and code 3 counts 8. Every term is even, so halving the sum
            ' afterwards is exact. For example, DeviceNo 2 with codes 1 and 3 before it gives 2 +
            ' 8 = 10 bytes, which is register offset 5.
            For i As Integer = 0 To DeviceNo - 1
                If (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(i) And &H3) = 0 Then
                    SlotOffset += 2
                ElseIf (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(i) And &H3) = 1 Then
                    SlotOffset += 2
                ElseIf (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(i) And &H3) = 2 Then
                    SlotOffset += 4
                ElseIf (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(i) And &H3) = 3 Then
                    SlotOffset += 8
                End If
            Next i
        Else
            SlotOffset = 0
        End If
        SlotOffset = System.Math.Round(SlotOffset / 2)
        If (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &H3) = 0 OrElse (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &H3) = 1 Then
            Dim Data As UInt16
            ' Code 0 sends only Value(0) in the low half of the register. Code 1 joins Value(0)
            ' and Value(1) as the low and high byte, so &H34, &H12 give &H1234 = 4660.
            If (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &H3) = 0 Then
                Data = Value(0)
            Else
                Data = Value(0) + (CUShort(Value(1)) << 8)
            End If
            reg(0) = IIf(Data >= 32768, Data - 65536, Data)
            SetTxWatchdogV = MyBase.WriteMultipleRegisters(SlotOffset, 1, reg)
        ElseIf (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &H3) = 2 Then
            Dim Data As UInt16
            ' Codes 2 and 3 need at least 4 and 8 bytes in Value, packed low byte first into 2 or
            ' 4 consecutive registers.
            Data = Value(0) + (CUShort(Value(1)) << 8)
            reg(0) = IIf(Data >= 32768, Data - 65536, Data)
            Data = Value(2) + (CUShort(Value(3)) << 8)
            reg(1) = IIf(Data >= 32768, Data - 65536, Data)
            SetTxWatchdogV = MyBase.WriteMultipleRegisters(SlotOffset, 2, reg)
        ElseIf (Config.TxWatchdog_CAN_DLC_Pos_ByteQty(DeviceNo) And &H3) = 3 Then
            Dim Data As UInt16
            Data = Value(0) + (CUShort(Value(1)) << 8)
            reg(0) = IIf(Data >= 32768, Data - 65536, Data)
            Data = Value(2) + (CUShort(Value(3)) << 8)
            reg(1) = IIf(Data >= 32768, Data - 65536, Data)
            Data = Value(4) + (CUShort(Value(5)) << 8)
            reg(2) = IIf(Data >= 32768, Data - 65536, Data)
            Data = Value(6) + (CUShort(Value(7)) << 8)
            reg(3) = IIf(Data >= 32768, Data - 65536, Data)
            SetTxWatchdogV = MyBase.WriteMultipleRegisters(SlotOffset, 4, reg)
        End If
    End Function
    ''' <summary>
    ''' Retries only on WriteQty_Out_Of_MasterBuffer. A bad DeviceNo returns a different error code,
    ''' so the loop ends at once with False.
    ''' </summary>
    Function SetTxWatchdogV_Sync(ByVal DeviceNo As Byte, ByVal Value() As Byte) As Boolean
        Dim result As BiModbusRTU_M.Result

        result = Result.WriteQty_Out_Of_MasterBuffer
        Do While (result = Result.WriteQty_Out_Of_MasterBuffer)
            result = SetTxWatchdogV(DeviceNo, Value)
            If result = Result.OK Then
                Return True
            End If
        Loop
        Return False
    End Function
    '
    Sub Load(ByVal FileName As String)
        ' Replaces the whole Config with the object read from the file; nothing is sent until Open
        ' or WriteHardwareConfig. FileMode.Open throws before the Try if the file is missing. The
        ' Finally closes the stream even when deserialization throws, and in that case Config is
        ' not reassigned.
        Dim DataFile As FileStream
        Dim ConfigFormatter As BinaryFormatter

        DataFile = New FileStream(FileName, FileMode.Open)
        ConfigFormatter = New BinaryFormatter()
        ' The binder makes deserialization fail with SerializationException for any type whose
        ' name is not the full name of ConfigTag; the assembly name is not compared.
        ConfigFormatter.Binder = New ConfigTagBinder()
        Try
            Config = ConfigFormatter.Deserialize(DataFile)
        Finally
            DataFile.Close()
        End Try
    End Sub
    Sub Save(ByVal FileName As String)
        Dim DataFile As FileStream
        Dim ConfigFormatter As BinaryFormatter

        ' FileMode.Create replaces any existing file, and the file holds the serialized Config
        ' that Load reads back.
        DataFile = New FileStream(FileName, FileMode.Create)
        ConfigFormatter = New BinaryFormatter()
        ConfigFormatter.Serialize(DataFile, Config)
        DataFile.Close()
    End Sub

    'Only the configuration structure may be read back from a settings file
    Private NotInheritable Class ConfigTagBinder
        Inherits SerializationBinder

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' Only the typeName argument decides the result.
            If typeName = GetType(ConfigTag).FullName Then
                Return GetType(ConfigTag)
            End If
            Throw New SerializationException("Unexpected type in configuration file: " & typeName)
        End Function
    End Class

    ''' <summary>
    ''' Sends the 110 configuration registers to &amp;HC8 with function code &amp;HE in one
    ''' synchronous attempt. It does not append the extra register that Open adds, and it neither
    ''' checks nor changes IamOpened. ConfigStru2Regs runs first so the image reflects the current
    ''' Config, and the port is closed afterwards only if this call opened it.
    ''' </summary>
    Function WriteHardwareConfig() As Boolean
        Dim oldOpen As Boolean
        Dim result As BiModbusRTU_M.Result

        oldOpen = MyBase.IsOpen
        If Not MyBase.IsOpen Then
            Try
                MyBase.Open()
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try

        End If

        ConfigStru2Regs()
        result = MyBase.WriteUserDefinedRegisters_Sync(&HE, &HC8, 110, Config_Regs)
        If result <> Result.OK Then
            If Not oldOpen Then
                Try
                    MyBase.Close()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            End If
            Return False
        End If

        If Not oldOpen Then
            MyBase.Close()
        End If

        Return True
    End Function
    '
    Function StoreICConfigToFlash() As Boolean
        ' Returns False while the device is opened. Otherwise it writes the single value 1 to
        ' register &H12 with function code &HE in one synchronous attempt. The port handling is
        ' the same as in ReadHardwareConfig.
        If IamOpened Then
            Return False
        End If

        Dim oldOpen As Boolean
        Dim reg(0) As Int16
        Dim result As BiModbusRTU_M.Result

        oldOpen = MyBase.IsOpen
        If Not MyBase.IsOpen Then
            Try
                MyBase.Open()
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        End If

        reg(0) = &H01S
        result = MyBase.WriteUserDefinedRegisters_Sync(&HE, &H12, 1, reg)
        If result <> Result.OK Then
            If Not oldOpen Then
                Try

                    MyBase.Close()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            End If
            Return False
        End If
        If Not oldOpen Then
            MyBase.Close()
        End If

        Return True
    End Function
    '
    Sub SetTxSync(ByVal TxWatchdogNo As Byte, ByVal EnableSync As Boolean)
        ' Bit 29 of a watchdog ID word is the sync flag. Enabling it on one Tx watchdog clears it
        ' on the other seven Tx entries and on the Rx entry with the same index. It also clears
        ' bit 31, which enables that Tx watchdog. Disabling clears only the chosen entry's bit 29.
        ' When enabling with a number above 7, every Tx sync bit is cleared and none is set.
        If EnableSync Then
            'to enable TxSYNC, need first disable other existed TxSYNC
            For i As Integer = 0 To 7
                If i = TxWatchdogNo Then
                    Config.TxWatchdog_CAN_ID(i) = Config.TxWatchdog_CAN_ID(i) Or &H20000000UI
                    Config.TxWatchdog_CAN_ID(i) = Config.TxWatchdog_CAN_ID(i) And &H7FFFFFFFUI
                    Config.RxWatchdog_CAN_ID(i) = Config.RxWatchdog_CAN_ID(i) And &HDFFFFFFFUI
                Else
                    Config.TxWatchdog_CAN_ID(i) = Config.TxWatchdog_CAN_ID(i) And &HDFFFFFFFUI
                End If
            Next i
        Else
            Config.TxWatchdog_CAN_ID(TxWatchdogNo) = Config.TxWatchdog_CAN_ID(TxWatchdogNo) And &HDFFFFFFFUI
        End If
    End Sub
    Function GetTxSync(ByVal TxWatchdogNo As Byte) As Boolean
        ' A number above 7 returns False, and AndAlso keeps the array from being indexed for it.
        If TxWatchdogNo >= 0 AndAlso TxWatchdogNo <= 7 AndAlso (Config.TxWatchdog_CAN_ID(TxWatchdogNo) And &H20000000UI) = &H20000000UI Then
            Return True
        Else
            Return False
        End If

    End Function
    '
    Sub SetRxSync(ByVal RxWatchdogNo As Byte, ByVal EnableSync As Boolean)
        ' Mirrors SetTxSync on the Rx side. Enabling sets bit 29 and clears bit 31 on the chosen
        ' Rx watchdog, clears bit 29 on every other Rx entry, and clears bit 29 on the Tx entry
        ' with the same index.
        If EnableSync Then
            'to enable RxSYNC, need first disable other existed RxSYNC
            For i As Integer = 0 To 7
                If i = RxWatchdogNo Then
                    Config.RxWatchdog_CAN_ID(i) = Config.RxWatchdog_CAN_ID(i) Or &H20000000UI
                    Config.RxWatchdog_CAN_ID(i) = Config.RxWatchdog_CAN_ID(i) And &H7FFFFFFFUI
                    Config.TxWatchdog_CAN_ID(i) = Config.TxWatchdog_CAN_ID(i) And &HDFFFFFFFUI
                Else
                    Config.RxWatchdog_CAN_ID(i) = Config.RxWatchdog_CAN_ID(i) And &HDFFFFFFFUI
                End If
            Next i
        Else
            Config.RxWatchdog_CAN_ID(RxWatchdogNo) = Config.RxWatchdog_CAN_ID(RxWatchdogNo) And &HDFFFFFFFUI
        End If
    End Sub
    Function GetRxSync(ByVal RxWatchdogNo As Byte) As Boolean
        ' Same range guard as GetTxSync, applied to RxWatchdog_CAN_ID.
        If RxWatchdogNo >= 0 AndAlso RxWatchdogNo <= 7 AndAlso (Config.RxWatchdog_CAN_ID(RxWatchdogNo) And &H20000000UI) = &H20000000UI Then
            Return True
        Else
            Return False
        End If
    End Function
    '
    Sub SetTxWatchdogPeriod(ByVal TxWatchdogNo As Byte, ByVal Period As UInt16)
        ' A number above 7 is ignored without a message box, and GetTxWatchdogPeriod returns 0 for
        ' such numbers. The period is sent in registers 102 to 109.
        If TxWatchdogNo >= 0 AndAlso TxWatchdogNo <= 7 Then
            Config.TxWatchdog_periods(TxWatchdogNo) = Period
        End If
    End Sub
    Function GetTxWatchdogPeriod(ByVal TxWatchdogNo As Byte) As UInt16
        If TxWatchdogNo >= 0 AndAlso TxWatchdogNo <= 7 Then
            Return Config.TxWatchdog_periods(TxWatchdogNo)
        End If
        Return 0
    End Function
    '
    Sub SetRxWatchdogPeriod(ByVal RxWatchdogNo As Byte, ByVal Period As UInt16)
        ' Same silent range rule as the Tx period; Rx periods go to registers 65 to 72.
        If RxWatchdogNo >= 0 AndAlso RxWatchdogNo <= 7 Then
            Config.RxWatchdog_periods(RxWatchdogNo) = Period
        End If
    End Sub
    Function GetRxWatchdogPeriod(ByVal RxWatchdogNo As Byte) As UInt16
        If RxWatchdogNo >= 0 AndAlso RxWatchdogNo <= 7 Then
            Return Config.RxWatchdog_periods(RxWatchdogNo)
        End If
        Return 0
    End Function


    ''' <summary>
    ''' Handles every register write the device makes to the host through the base event. A quantity
    ''' that is a multiple of 8 is read as that many 8-register frame slots, whatever the address.
    ''' Otherwise only a 4-register write at address 0 is handled, as a status report, and any other
    ''' write is ignored.
    ''' </summary>
    Private Sub PC_Slave_WriteMultipleRegisters(ByVal address As System.UInt16, ByVal quantity As System.UInt32, ByVal registers() As System.Int16) Handles MyBase.Slave_WriteMultipleRegisters
        Dim CANID() As UInt32
        Dim FrameDataLen() As Byte
        Dim FrameData()() As Byte
        Dim FrameQty As UInt16
        Dim Remote() As Boolean
        Dim timestamp() As UInt32
        Dim temp As UInt32

        If quantity Mod 8 = 0 Then

            FrameQty = quantity \ 8
            ReDim CANID(FrameQty - 1)
            ReDim FrameDataLen(FrameQty - 1)
            ReDim timestamp(FrameQty - 1)
            ReDim Remote(FrameQty - 1)
            ReDim FrameData(FrameQty - 1)

            For i As Integer = 0 To FrameQty - 1

                ' Each frame slot i has this layout: register 8i holds the high ID word and 8i+1
                ' the low word. Register 8i+2 holds DLC in bits 0 to 3, the low 11 timestamp bits
                ' in bits 4 to 14 and the remote flag in bit 15. Registers 8i+3 to 8i+6 hold the
                ' data bytes low byte first, and 8i+7 holds the upper timestamp bits. Each Int16
                ' is unfolded to 0 to 65535 first, so &H4000 and -21555 give &H4000ABCD.
                temp = IIf(registers(8 * i + 0) < 0, 65536 + registers(8 * i + 0), registers(8 * i + 0))
                temp <<= 16
                temp += IIf(registers(8 * i + 1) < 0, 65536 + registers(8 * i + 1), registers(8 * i + 1))

                ' CANID keeps whatever flag bits the device sent in the high word; nothing is
                ' masked off here.
                CANID(i) = temp
                FrameDataLen(i) = registers(8 * i + 2) And &HF
                Remote(i) = (registers(8 * i + 2) And &H8000) <> 0
                ' Remote frames are reported with DLC 0 and an empty data array, whatever bits 0
                ' to 3 held.
                If Remote(i) Then
                    FrameDataLen(i) = 0
                End If

                ' ReDim with an upper bound of -1 gives a zero-length array, so DLC 0 yields an
                ' empty data array rather than Nothing.
                ReDim FrameData(i)(FrameDataLen(i) - 1)
                If FrameDataLen(i) > 0 Then
                    ' Reverses the packing in CANtransmit: the low byte of a register comes first,
                    ' then the high byte shifted down. For example, -21999 (&HAA11) gives &H11 and
                    ' then &HAA; And &HFF drops the sign bits that the arithmetic shift brings in.
                    FrameData(i)(0) = (registers(8 * i + 3) And &HFF)
                    If FrameDataLen(i) > 1 Then
                        FrameData(i)(1) = ((registers(8 * i + 3) >> 8) And &HFF)
                    End If
                End If
                If FrameDataLen(i) > 2 Then
                    FrameData(i)(2) = (registers(8 * i + 4) And &HFF)
                    If FrameDataLen(i) > 3 Then
                        FrameData(i)(3) = ((registers(8 * i + 4) >> 8) And &HFF)
                    End If
                End If
                If FrameDataLen(i) > 4 Then
                    FrameData(i)(4) = (registers(8 * i + 5) And &HFF)
                    If FrameDataLen(i) > 5 Then
                        FrameData(i)(5) = ((registers(8 * i + 5) >> 8) And &HFF)
                    End If
                End If
                If FrameDataLen(i) > 6 Then
                    FrameData(i)(6) = (registers(8 * i + 6) And &HFF)
                    If FrameDataLen(i) > 7 Then
                        FrameData(i)(7) = ((registers(8 * i + 6) >> 8) And &HFF)
                    End If
                End If

                ' The timestamp takes the unsigned register 8i+7 as its high part and bits 4 to 14
                ' of register 8i+2 as its low 11 bits. For example, register 7 = 3 and register 2
                ' = &H0128 give DLC 8 and a timestamp of 3 × 2048 + 18 = 6162. And &H7FF also
                ' removes the sign bits a negative register brings in.
                temp = IIf(registers(8 * i + 7) < 0, 65536 + registers(8 * i + 7), registers(8 * i + 7))
                temp = (temp << 11) + ((registers(8 * i + 2) >> 4) And &H7FF)
                timestamp(i) = temp

            Next i
            ' One event carries all frames of the write, and the arrays are allocated fresh on
            ' each call.
            RaiseEvent Receive_CANBUS_Frames(FrameQty, CANID, Remote, FrameDataLen, FrameData, timestamp)
        ElseIf address = 0 AndAlso quantity = 4 Then
            Dim BusOFF As Boolean
            Dim CANBUS_Rxd_Overflow As Boolean
            Dim PC_txd_Overflow As Boolean
            Dim HW_Memory4CANRxd_Overflow As Boolean
            Dim TxErrCount As Byte
            Dim DeviceCOMFaultFlag As Byte
            Dim RxErrCount As Byte

            ' Register 1 holds the Tx error count in its high byte and the Rx count in its low
            ' byte. Register 2 holds DeviceCOMFaultFlag in its high byte and four flags in bits 0
            ' to 3. Register 0 is not read.
            TxErrCount = (registers(1) >> 8) And &HFF
            RxErrCount = registers(1) And &HFF
            DeviceCOMFaultFlag = (registers(2) >> 8) And &HFF
            BusOFF = (registers(2) And 1) = 1
            CANBUS_Rxd_Overflow = (registers(2) And 2) = 2
            PC_txd_Overflow = (registers(2) And 4) = 4
            HW_Memory4CANRxd_Overflow = (registers(2) And 8) = 8
            ' A status frame counts as a close confirmation only while a Close is pending. Both
            ' flags clear together, which ends the wait loop in Open and makes IsOpen and
            ' CANtransmit treat the device as closed. When no Close is pending, the value -251 has
            ' no effect here.
            If closeSignal AndAlso (registers(3) = -251) Then
                closeSignal = False
                IamOpened = False
            End If

            ' The status event is raised for every such write, including the one that confirms a
            ' Close.
            RaiseEvent Report_CANBUS_Error(RxErrCount, TxErrCount, BusOFF, CANBUS_Rxd_Overflow, PC_txd_Overflow, HW_Memory4CANRxd_Overflow, DeviceCOMFaultFlag)
        End If

    End Sub

    ''' <summary>
    ''' Flattens Config into Config_Regs with this layout: registers 0-1 hold the CAN rate, 2 holds
    ''' EID and the terminator, and 3-34 hold the 16 filters. Registers 35-40 hold the masks, 41-42
    ''' the mask selection, 43 the device count, 44-59 the Rx IDs, 60-63 the Rx packed bytes, 64 the
    ''' Rx mode, 65-72 the Rx periods and 73-80 the Rx start values. Registers 81-96 hold the Tx
    ''' IDs, 97-100 the Tx packed bytes, 101 the Tx mode and 102-109 the Tx periods. Regs2ConfigStru
    ''' must change together with it.
    ''' </summary>
    Private Sub ConfigStru2Regs()
        Dim temp As UInt16

        ' 32-bit values are split low word first, and each half is folded into Int16 by
        ' subtracting 65536 when it is 32768 or more. For example, 250000 = &H0003D090 gives
        ' register 0 = 53392 - 65536 = -12144 and register 1 = 3.
        Config_Regs(0) = IIf((Config.CAN_BaudRate And &HFFFFUI) < &H8000UI, (Config.CAN_BaudRate And &HFFFFUI), (Config.CAN_BaudRate And &HFFFFUI) - 65536)
        Config_Regs(1) = IIf((Config.CAN_BaudRate >> 16) < &H8000UI, (Config.CAN_BaudRate >> 16), (Config.CAN_BaudRate >> 16) - 65536)
        ' EID fills the low byte and the terminator flag the high byte. Regs2ConfigStru splits
        ' them back the same way.
        Config_Regs(2) = Config.EID + (CShort(Config.EnableTerminatorResistor) << 8)
        For i As Integer = 0 To 15
            Config_Regs(3 + i * 2) = IIf((Config.Filter(i) And &HFFFFUI) < &H8000UI, (Config.Filter(i) And &HFFFFUI), (Config.Filter(i) And &HFFFFUI) - 65536)
            Config_Regs(3 + i * 2 + 1) = IIf((Config.Filter(i) >> 16) < &H8000UI, (Config.Filter(i) >> 16), (Config.Filter(i) >> 16) - 65536)
        Next i
        Config_Regs(35) = IIf((Config.Mask(0) And &HFFFFUI) < &H8000UI, (Config.Mask(0) And &HFFFFUI), (Config.Mask(0) And &HFFFFUI) - 65536)
        Config_Regs(36) = IIf((Config.Mask(0) >> 16) < &H8000UI, (Config.Mask(0) >> 16), (Config.Mask(0) >> 16) - 65536)
        Config_Regs(37) = IIf((Config.Mask(1) And &HFFFFUI) < &H8000UI, (Config.Mask(1) And &HFFFFUI), (Config.Mask(1) And &HFFFFUI) - 65536)
        Config_Regs(38) = IIf((Config.Mask(1) >> 16) < &H8000UI, (Config.Mask(1) >> 16), (Config.Mask(1) >> 16) - 65536)
        Config_Regs(39) = IIf((Config.Mask(2) And &HFFFFUI) < &H8000UI, (Config.Mask(2) And &HFFFFUI), (Config.Mask(2) And &HFFFFUI) - 65536)
        Config_Regs(40) = IIf((Config.Mask(2) >> 16) < &H8000UI, (Config.Mask(2) >> 16), (Config.Mask(2) >> 16) - 65536)
        Config_Regs(41) = IIf((Config.MaskSelect4Filter And &HFFFFUI) < &H8000UI, (Config.MaskSelect4Filter And &HFFFFUI), (Config.MaskSelect4Filter And &HFFFFUI) - 65536)
        Config_Regs(42) = IIf((Config.MaskSelect4Filter >> 16) < &H8000UI, (Config.MaskSelect4Filter >> 16), (Config.MaskSelect4Filter >> 16) - 65536)
        Config_Regs(43) = Config.DeviceQty
        For i As Integer = 0 To 7
            Config_Regs(44 + i * 2) = IIf((Config.RxWatchdog_CAN_ID(i) And &HFFFFUI) < &H8000UI, (Config.RxWatchdog_CAN_ID(i) And &HFFFFUI), (Config.RxWatchdog_CAN_ID(i) And &HFFFFUI) - 65536)
            Config_Regs(44 + i * 2 + 1) = IIf((Config.RxWatchdog_CAN_ID(i) >> 16) < &H8000UI, (Config.RxWatchdog_CAN_ID(i) >> 16), (Config.RxWatchdog_CAN_ID(i) >> 16) - 65536)
        Next i
        ' Packed watchdog bytes go two per register: the even-numbered device in the low byte and
        ' the odd one in the high byte. temp is carried from the even step to the odd step, so
        ' devices must be visited in ascending order. For example, devices 0 and 1 with &HE9 and
        ' &H01 give register 60 = &H01E9 = 489.
        For i As Integer = 0 To 7 Step 1
            If (i And 1) = 0 Then
                temp = Config.RxWatchdog_CAN_DLC_Pos_ByteQty(i)
            Else
                temp = temp + (CUShort(Config.RxWatchdog_CAN_DLC_Pos_ByteQty(i)) << 8)
                Config_Regs(60 + i \ 2) = IIf(temp < &H8000UI, temp, temp - 65536)
            End If
        Next i
        ' 16-bit fields need only the single fold: 32768 or more is lowered by 65536.
        Config_Regs(64) = IIf(Config.RxWatchdog_Mode < &H8000US, Config.RxWatchdog_Mode, Config.RxWatchdog_Mode - 65536)
        For i As Integer = 0 To 7
            Config_Regs(65 + i) = IIf(Config.RxWatchdog_periods(i) < &H8000US, Config.RxWatchdog_periods(i), Config.RxWatchdog_periods(i) - 65536)
        Next i
        For i As Integer = 0 To 7
            Config_Regs(73 + i) = IIf(Config.RxWatchdog_initV(i) < &H8000US, Config.RxWatchdog_initV(i), Config.RxWatchdog_initV(i) - 65536)
        Next i
        For i As Integer = 0 To 7
            Config_Regs(81 + i * 2) = IIf((Config.TxWatchdog_CAN_ID(i) And &HFFFFUI) < &H8000UI, (Config.TxWatchdog_CAN_ID(i) And &HFFFFUI), (Config.TxWatchdog_CAN_ID(i) And &HFFFFUI) - 65536)
            Config_Regs(81 + i * 2 + 1) = IIf((Config.TxWatchdog_CAN_ID(i) >> 16) < &H8000UI, (Config.TxWatchdog_CAN_ID(i) >> 16), (Config.TxWatchdog_CAN_ID(i) >> 16) - 65536)
        Next i
        ' Uses the same two-per-register packing as the Rx bytes, written to registers 97 to 100.
        For i As Integer = 0 To 7
            If (i And 1) = 0 Then
                temp = Config.TxWatchdog_CAN_DLC_Pos_ByteQty(i)
            Else
                temp = temp + (CUShort(Config.TxWatchdog_CAN_DLC_Pos_ByteQty(i)) << 8)
                Config_Regs(97 + i \ 2) = IIf(temp < 32768, temp, temp - 65536)
            End If
        Next i
        Config_Regs(101) = IIf(Config.TxWatchdog_Mode < &H8000US, Config.TxWatchdog_Mode, Config.TxWatchdog_Mode - 65536)
        For i As Integer = 0 To 7
            Config_Regs(102 + i) = IIf(Config.TxWatchdog_periods(i) < &H8000US, Config.TxWatchdog_periods(i), Config.TxWatchdog_periods(i) - 65536)
        Next i
    End Sub

    ''' <summary>
    ''' Bit 0 of EID selects the role: set for simulator, clear for analyzer. The change stays in
    ''' Config until Open or WriteHardwareConfig sends register 2.
    ''' </summary>
    Public Sub SetToSimulator()
        Config.EID = Config.EID Or 1S
    End Sub
    Public Sub SetToAnalyzer()
        ' &HFE clears bit 0 and every bit above 7, so only bits 1 to 7 survive; Regs2ConfigStru
        ' loads only the low byte anyway.
        Config.EID = Config.EID And &HFES
    End Sub
    Function IsAnalyzer() As Boolean
        ' Reads the host-side Config, which shows the device's role only after ReadHardwareConfig
        ' or after this side has sent it.
        If (Config.EID And 1S) = 0 Then
            Return True
        End If
        Return False
    End Function

    Function IsSimulator() As Boolean
        If (Config.EID And 1S) = 1 Then
            Return True
        End If
        Return False
    End Function
    '
    Function GetFirmwareVersion() As String
        ' Takes bits 1 to 6 of EID as an index n from 0 to 63 and maps it to major n \ 9 + 1,
        ' minor (n \ 3) Mod 3 and patch n Mod 3. For example, EID &H0B gives n = 5 and "1.1.2",
        ' and n = 63 gives "8.0.0". Because of And &H3F, every value reaches a listed case. EID
        ' comes from Config, so the result describes the device only after ReadHardwareConfig.
        Select Case (Config.EID >> 1) And &H3F
            Case 0
                Return "1.0.0"
            Case 1
                Return "1.0.1"
            Case 2
                Return "1.0.2"
            Case 3
                Return "1.1.0"
            Case 4
                Return "1.1.1"
            Case 5
                Return "1.1.2"
            Case 6
                Return "1.2.0"
            Case 7
                Return "1.2.1"
            Case 8
                Return "1.2.2"
            Case 9
                Return "2.0.0"
            Case 10
                Return "2.0.1"
            Case 11
                Return "2.0.2"
            Case 12
                Return "2.1.0"
            Case 13
                Return "2.1.1"
            Case 14
                Return "2.1.2"
            Case 15
                Return "2.2.0"
            Case 16
                Return "2.2.1"
            Case 17
                Return "2.2.2"
            Case 18
                Return "3.0.0"
            Case 19
                Return "3.0.1"
            Case 20
                Return "3.0.2"
            Case 21
                Return "3.1.0"
            Case 22
                Return "3.1.1"
            Case 23
                Return "3.1.2"
            Case 24
                Return "3.2.0"
            Case 25
                Return "3.2.1"
            Case 26
                Return "3.2.2"
            Case 27
                Return "4.0.0"
            Case 28
                Return "4.0.1"
            Case 29
                Return "4.0.2"
            Case 30
                Return "4.1.0"
            Case 31
                Return "4.1.1"
            Case 32
                Return "4.1.2"
            Case 33
                Return "4.2.0"
            Case 34
                Return "4.2.1"
            Case 35
                Return "4.2.2"
            Case 36
                Return "5.0.0"
            Case 37
                Return "5.0.1"
            Case 38
                Return "5.0.2"
            Case 39
                Return "5.1.0"
            Case 40
                Return "5.1.1"
            Case 41
                Return "5.1.2"
            Case 42
                Return "5.2.0"
            Case 43
                Return "5.2.1"
            Case 44
                Return "5.2.2"
            Case 45
                Return "6.0.0"
            Case 46
                Return "6.0.1"
            Case 47
                Return "6.0.2"
            Case 48
                Return "6.1.0"
            Case 49
                Return "6.1.1"
            Case 50
                Return "6.1.2"
            Case 51
                Return "6.2.0"
            Case 52
                Return "6.2.1"
            Case 53
                Return "6.2.2"
            Case 54
                Return "7.0.0"
            Case 55
                Return "7.0.1"
            Case 56
                Return "7.0.2"
            Case 57
                Return "7.1.0"
            Case 58
                Return "7.1.1"
            Case 59
                Return "7.1.2"
            Case 60
                Return "7.2.0"
            Case 61
                Return "7.2.1"
            Case 62
                Return "7.2.2"
            Case 63
                Return "8.0.0"
            Case Else
                Return "10.0.0"
        End Select

    End Function

    ''' <summary>
    ''' Reverses ConfigStru2Regs. Each Int16 is unfolded by adding 65536 when it is negative, and
    ''' 32-bit fields are rebuilt as the low word plus the high word &lt;&lt; 16. It writes into the
    ''' existing Config arrays, so they must already be allocated, as the constructor does.
    ''' </summary>
    Private Sub Regs2ConfigStru()
        ' For example, -12144 and 3 give 53392 + (3 << 16) = 250000.
        Config.CAN_BaudRate = CUInt(IIf(Config_Regs(0) >= 0, Config_Regs(0), 65536 + Config_Regs(0))) + (CUInt(IIf(Config_Regs(1) >= 0, Config_Regs(1), 65536 + Config_Regs(1))) << 16)
        ' Register 2 splits into EID in the low byte and EnableTerminatorResistor in the high
        ' byte. After >> 8, And &HFFS drops the sign bits that a negative register brings in.
        Config.EID = Config_Regs(2) And &HFFS
        Config.EnableTerminatorResistor = (Config_Regs(2) >> 8) And &HFFS
        For i As Integer = 0 To 15
            Config.Filter(i) = CUInt(IIf(Config_Regs(3 + 2 * i) >= 0, Config_Regs(3 + 2 * i), 65536 + Config_Regs(3 + 2 * i))) + (CUInt(IIf(Config_Regs(3 + 2 * i + 1) >= 0, Config_Regs(3 + 2 * i + 1), 65536 + Config_Regs(3 + 2 * i + 1))) << 16)
        Next i
        Config.Mask(0) = CUInt(IIf(Config_Regs(35) >= 0, Config_Regs(35), 65536 + Config_Regs(35))) + (CUInt(IIf(Config_Regs(36) >= 0, Config_Regs(36), 65536 + Config_Regs(36))) << 16)
        Config.Mask(1) = CUInt(IIf(Config_Regs(37) >= 0, Config_Regs(37), 65536 + Config_Regs(37))) + (CUInt(IIf(Config_Regs(38) >= 0, Config_Regs(38), 65536 + Config_Regs(38))) << 16)
        Config.Mask(2) = CUInt(IIf(Config_Regs(39) >= 0, Config_Regs(39), 65536 + Config_Regs(39))) + (CUInt(IIf(Config_Regs(40) >= 0, Config_Regs(40), 65536 + Config_Regs(40))) << 16)
        Config.MaskSelect4Filter = CUInt(IIf(Config_Regs(41) >= 0, Config_Regs(41), 65536 + Config_Regs(41))) + (CUInt(IIf(Config_Regs(42) >= 0, Config_Regs(42), 65536 + Config_Regs(42))) << 16)
        Config.DeviceQty = Config_Regs(43)
        For i As Integer = 0 To 7
            Config.RxWatchdog_CAN_ID(i) = CUInt(IIf(Config_Regs(44 + 2 * i) >= 0, Config_Regs(44 + 2 * i), 65536 + Config_Regs(44 + 2 * i))) + (CUInt(IIf(Config_Regs(44 + 2 * i + 1) >= 0, Config_Regs(44 + 2 * i + 1), 65536 + Config_Regs(44 + 2 * i + 1))) << 16)
        Next i
        For i As Integer = 0 To 7 Step 1
            If (i And 1) = 0 Then
                ' Unpacks two watchdog bytes per register, even device from the low byte and odd
                ' device from the high byte, matching the packing loop in ConfigStru2Regs.
                Config.RxWatchdog_CAN_DLC_Pos_ByteQty(i) = Config_Regs(60 + i \ 2) And &HFF
            Else
                Config.RxWatchdog_CAN_DLC_Pos_ByteQty(i) = (Config_Regs(60 + i \ 2) >> 8) And &HFF
            End If
        Next i
        ' 16-bit fields are unfolded with a single + 65536 when negative, so -1 becomes 65535.
        Config.RxWatchdog_Mode = IIf(Config_Regs(64) >= 0, Config_Regs(64), 65536 + Config_Regs(64))
        For i As Integer = 0 To 7
            Config.RxWatchdog_periods(i) = IIf(Config_Regs(65 + i) >= 0, Config_Regs(65 + i), 65536 + Config_Regs(65 + i))
        Next i
        For i As Integer = 0 To 7
            Config.RxWatchdog_initV(i) = IIf(Config_Regs(73 + i) >= 0, Config_Regs(73 + i), 65536 + Config_Regs(73 + i))
        Next i
        For i As Integer = 0 To 7
            Config.TxWatchdog_CAN_ID(i) = CUInt(IIf(Config_Regs(81 + 2 * i) >= 0, Config_Regs(81 + 2 * i), 65536 + Config_Regs(81 + 2 * i))) + (CUInt(IIf(Config_Regs(81 + 2 * i + 1) >= 0, Config_Regs(81 + 2 * i + 1), 65536 + Config_Regs(81 + 2 * i + 1))) << 16)
        Next i
        For i As Integer = 0 To 7 Step 1
            If (i And 1) = 0 Then
                Config.TxWatchdog_CAN_DLC_Pos_ByteQty(i) = Config_Regs(97 + i \ 2) And &HFF
            Else
                Config.TxWatchdog_CAN_DLC_Pos_ByteQty(i) = (Config_Regs(97 + i \ 2) >> 8) And &HFF
            End If
        Next i
        Config.TxWatchdog_Mode = IIf(Config_Regs(101) >= 0, Config_Regs(101), 65536 + Config_Regs(101))
        For i As Integer = 0 To 7
            Config.TxWatchdog_periods(i) = IIf(Config_Regs(102 + i) >= 0, Config_Regs(102 + i), 65536 + Config_Regs(102 + i))
        Next i

    End Sub

    ''' <summary>
    ''' Sets the serial link to 3000000 baud and builds a full default Config with every array
    ''' allocated. The setters, ConfigStru2Regs and Regs2ConfigStru index these arrays without
    ''' creating them. Defaults are a CAN rate of 250000, one device, the analyzer role (EID bit 0
    ''' clear) and the terminator off.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        '
        'set default ModBus parameters for CANCtrl
        MyBase.BaudRate = 3000000
        'CANMode_BaudRate
        Config.CAN_BaudRate = 250000
        Config.DeviceQty = 1
        Config.EID = 0
        Config.EnableTerminatorResistor = 0

        'CANMode_Filter
        Config.Filter = New UInt32(15) {}
        For i As Integer = 0 To 15
            Config.Filter(i) = 0UI
            ' Filters 0 and 1 stay enabled, and filters 2 to 15 get bit 31 set, the state that
            ' EnableFilter clears. Filter 1 also gets bit 30 below.
            If i <> 0 AndAlso i <> 1 Then
                'Masked out
                Config.Filter(i) = Config.Filter(i) Or &H80000000UI
            End If
        Next i
        'EXTID
        Config.Filter(1) = Config.Filter(1) Or (1UI << 30)

        '
        Config.Mask = New UInt32(2) {}
        Config.Mask(0) = 0UI
        ' Masks 1 and 2 carry only bit 30, and mask 0 is all zeros.
        Config.Mask(1) = &H40000000UI
        'EXTID
        Config.Mask(2) = &H40000000UI
        ' 2 << 2 = 8 selects mask 2 for filter 1 and mask 0 for filter 0 and every other filter,
        ' so filter 1 and its mask both carry bit 30.
        Config.MaskSelect4Filter = (2 << 2)
        '
        Config.RxWatchdog_CAN_ID = New UInt32(7) {}
        Config.RxWatchdog_CAN_DLC_Pos_ByteQty = New Byte(7) {}
        Config.RxWatchdog_periods = New UInt16(7) {}
        Config.RxWatchdog_initV = New UInt16(7) {}
        'RxWdg disabled
        '
        Config.TxWatchdog_CAN_ID = New UInt32(7) {}
        Config.TxWatchdog_CAN_DLC_Pos_ByteQty = New Byte(7) {}
        Config.TxWatchdog_periods = New UInt16(7) {}
        For i As Integer = 0 To 7
            ' &HF0000000 sets bits 28 to 31. Bit 31 makes each watchdog read as disabled through
            ' the Enable properties, and bit 30 makes RxWatchdogCANID and TxWatchdogCANID show it
            ' as extended. Bit 29 is the flag that GetRxSync and GetTxSync test.
            Config.RxWatchdog_CAN_ID(i) = &HF0000000UI
            Config.RxWatchdog_CAN_DLC_Pos_ByteQty(i) = 0
            Config.RxWatchdog_periods(i) = 500US
            Config.RxWatchdog_initV(i) = 200US
            Config.TxWatchdog_CAN_ID(i) = &HF0000000UI
            Config.TxWatchdog_CAN_DLC_Pos_ByteQty(i) = 0
            Config.TxWatchdog_periods(i) = 500US
        Next i

        ' Both mode words start at 0, so every device starts at mode 0 in GetRxWatchdogMode and
        ' GetTxWatchdogMode.
        Config.RxWatchdog_Mode = 0
        Config.TxWatchdog_Mode = 0
    End Sub

End Class
