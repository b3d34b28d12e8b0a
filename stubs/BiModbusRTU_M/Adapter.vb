' STAND-IN for the USB-to-CAN adapter, a device. It keeps what CANCtrl writes and answers from it:
' the configuration image and CAN enable, the flash copy, close and restart commands, loopback of sent
' frames with its own timestamps, and the Tx watchdog values. Push sends any block to the PC.

Public Class Adapter
    ''' <summary>The adapter on the port; the link's Open throws while this is Nothing.</summary>
    Public Shared Property Attached As Adapter = New Adapter()

    Private Const ImageStart As Integer = &HC8
    Private Const ImageLength As Integer = 110
    Private Const EnableRegister As Integer = ImageStart + ImageLength
    Private Const FlashStoreRegister As Integer = &H12
    Private Const CloseCommand As Int16 = &HFF00S
    Private Const ResetCommand As Int16 = &HFF05S
    Private Const CloseConfirmed As Int16 = -251S

    Private ReadOnly holding(EnableRegister) As Int16
    Private ReadOnly flash(ImageLength - 1) As Int16
    Private ReadOnly txWatchdogValues(31) As Int16
    Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly firmwareCode As Integer
    Private link As BiModbusRTU_M
    Private requestCount As Integer

    ''' <summary>firmwareCode (0 to 63) is kept in bits 1-6 of register &amp;HC8 + 2.</summary>
    Public Sub New(Optional ByVal firmwareCode As Integer = 12)
        Me.firmwareCode = firmwareCode And &H3F
        holding(ImageStart + 2) = CShort(Me.firmwareCode << 1)
        Array.Copy(holding, ImageStart, flash, 0, ImageLength)
    End Sub

    Public ReadOnly Property Register(ByVal address As Integer) As Int16
        Get
            Return holding(address)
        End Get
    End Property

    Public ReadOnly Property TxWatchdogValue(ByVal address As Integer) As Int16
        Get
            Return txWatchdogValues(address)
        End Get
    End Property

    ''' <summary>How many requests the link has handed to this adapter.</summary>
    Public ReadOnly Property Requests As Integer
        Get
            Return requestCount
        End Get
    End Property

    Private ReadOnly Property Running As Boolean
        Get
            Return holding(EnableRegister) = 1
        End Get
    End Property

    ''' <summary>Sends a block to the PC, as frames from other nodes or a status report are sent.</summary>
    Public Sub Push(ByVal address As UInt16, ByVal registers() As Int16)
        Dim target As BiModbusRTU_M = link
        If target IsNot Nothing Then target.Deliver(address, registers)
    End Sub

    Friend Sub Connect(ByVal port As BiModbusRTU_M)
        link = port
    End Sub

    Friend Sub Disconnect(ByVal port As BiModbusRTU_M)
        If link Is port Then link = Nothing
    End Sub

    Friend Function Read(ByVal address As UInt16, ByVal quantity As UInt16, ByVal registers() As Int16) As Result
        SyncLock Me
            requestCount += 1
            Array.Copy(holding, address, registers, 0, quantity)
        End SyncLock
        Return Result.OK
    End Function

    Friend Function Write(ByVal fc As Byte, ByVal address As UInt16, ByVal registers() As Int16) As Result
        SyncLock Me
            requestCount += 1
            If fc = &H10 Then
                WriteFrames(address, registers)
                Return Result.OK
            End If
            For i As Integer = 0 To registers.Length - 1
                Dim at As Integer = address + i
                holding(at) = registers(i)
                If at = ImageStart + 2 Then
                    holding(at) = (registers(i) And Not &H7ES) Or CShort(firmwareCode << 1)
                ElseIf at = FlashStoreRegister AndAlso registers(i) = 1 Then
                    Array.Copy(holding, ImageStart, flash, 0, ImageLength)
                End If
            Next i
        End SyncLock
        Return Result.OK
    End Function

    ''' <summary>
    ''' Function code 16: from address 0 in 8-register slots, a close or restart command or a CAN
    ''' frame; any other block holds Tx watchdog values.
    ''' </summary>
    Private Sub WriteFrames(ByVal address As UInt16, ByVal registers() As Int16)
        If address <> 0 OrElse registers.Length Mod 8 <> 0 Then
            Array.Copy(registers, 0, txWatchdogValues, address, registers.Length)
            Return
        End If
        Dim received As New List(Of Int16)
        For slot As Integer = 0 To registers.Length - 8 Step 8
            If registers(slot) = CloseCommand Then
                holding(EnableRegister) = 0
                Push(0, New Int16() {0, 0, 0, CloseConfirmed})
            ElseIf registers(slot) = ResetCommand Then
                holding(EnableRegister) = 0
                Array.Copy(flash, 0, holding, ImageStart, ImageLength)
                Dim target As BiModbusRTU_M = link
                If target IsNot Nothing Then target.AdapterRestarted()
            ElseIf Running Then
                ' Sent on the bus and received back: register 2 keeps the remote flag and DLC and
                ' takes the timestamp's low 11 bits in bits 4-14, register 7 its high bits.
                Dim frame(7) As Int16
                Array.Copy(registers, slot, frame, 0, 8)
                Dim stamp As Integer = CInt(clock.ElapsedMilliseconds And &H7FFFFFF)
                frame(2) = (frame(2) And &H800FS) Or CShort((stamp And &H7FF) << 4)
                Dim high As Integer = stamp >> 11
                frame(7) = CShort(If(high >= 32768, high - 65536, high))
                received.AddRange(frame)
            End If
        Next slot
        If received.Count > 0 Then Push(0, received.ToArray())
    End Sub
End Class
