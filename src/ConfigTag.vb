''' <summary>
''' The adapter's CAN configuration as CANCtrl keeps it. ConfigStru2Regs packs it into the
''' 110-register image and Regs2ConfigStru unpacks it; Save and Load write it whole.
''' </summary>
<Serializable()>
Friend Structure ConfigTag
    Public CAN_BaudRate As UInt32
    ''' <summary>Bit 0: simulator; bits 1-6: firmware code.</summary>
    Public EID As Int16
    Public EnableTerminatorResistor As Byte
    Public Filter() As UInt32
    Public Mask() As UInt32
    Public MaskSelect4Filter As UInt32
    Public DeviceQty As Int16
    Public RxWatchdog_CAN_ID() As UInt32
    Public RxWatchdog_CAN_DLC_Pos_ByteQty() As Byte
    Public RxWatchdog_Mode As UInt16
    Public RxWatchdog_periods() As UInt16
    Public RxWatchdog_initV() As UInt16
    Public TxWatchdog_CAN_ID() As UInt32
    Public TxWatchdog_CAN_DLC_Pos_ByteQty() As Byte
    Public TxWatchdog_Mode As UInt16
    Public TxWatchdog_periods() As UInt16
End Structure
