' STAND-IN: a small working replacement for the Modbus RTU link component BiModbusRTU_M, which no
' registry serves. Written from CANCtrl's calls alone, with only the members CANCtrl calls. Instead
' of a serial port it talks to the CAN adapter stand-in, Adapter.Attached.

Public Enum Result
    OK = 0
    InvalidSlaveAddress
    WriteQty_Out_Of_MasterBuffer
    ReadWrite_Reg_Qty_Over_147
    ''' <summary>The answer to every request while the port is closed.</summary>
    Port_Not_Open = 8
End Enum

Public Class BiModbusRTU_M
    Inherits System.ComponentModel.Component

    ''' <summary>Raised from the link's own thread for each block the adapter pushes.</summary>
    Public Event Slave_WriteMultipleRegisters(ByVal address As UInt16, ByVal quantity As UInt32, ByVal registers As Int16())

    ''' <summary>The serial rate of the port.</summary>
    Public Property BaudRate As Integer = 115200

    ''' <summary>Registers the outgoing buffer of WriteMultipleRegisters holds.</summary>
    Private Const BufferRegisters As Integer = 1024

    Private Class Request
        Public Fc As Byte
        Public Address As UInt16
        Public Quantity As UInt16
        Public Registers As Int16()
        Public Read As Boolean
        Public Queued As Boolean
        Public Answer As Result
        Public Done As Boolean
    End Class

    Private ReadOnly gate As New Object
    Private ReadOnly outgoing As New Queue(Of Request)
    Private ReadOnly incoming As New Queue(Of KeyValuePair(Of UInt16, Int16()))
    Private queuedRegisters As Integer
    Private port As Adapter
    Private threadsStarted As Boolean
    Private stopped As Boolean
    Private resetFlag As Boolean

    ''' <summary>Opens the port; throws when no adapter is attached to it.</summary>
    Public Sub Open()
        SyncLock gate
            If port IsNot Nothing Then Return
            If Adapter.Attached Is Nothing Then
                Throw New IO.IOException("No CAN adapter answers on the port.")
            End If
            port = Adapter.Attached
            port.Connect(Me)
            If Not threadsStarted Then
                threadsStarted = True
                Dim sender As New Thread(AddressOf SendLoop) With {.IsBackground = True}
                Dim receiver As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True}
                sender.Start()
                receiver.Start()
            End If
        End SyncLock
    End Sub

    ''' <summary>Closes the port; what is still waiting in the outgoing buffer is dropped.</summary>
    Public Sub Close()
        SyncLock gate
            If port Is Nothing Then Return
            port.Disconnect(Me)
            port = Nothing
            For Each item As Request In outgoing
                item.Answer = Result.Port_Not_Open
                item.Done = True
            Next
            outgoing.Clear()
            queuedRegisters = 0
            Monitor.PulseAll(gate)
        End SyncLock
    End Sub

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return port IsNot Nothing
        End Get
    End Property

    ''' <summary>True once the adapter has reported that it restarted, until clearReset.</summary>
    Public Function getReset() As Boolean
        Return resetFlag
    End Function

    Public Sub clearReset()
        resetFlag = False
    End Sub

    Public Function WriteMultipleRegisters_Sync(ByVal address As UInt16, ByVal quantity As UInt16, ByVal registers() As Int16) As Result
        Return Transfer(&H10, address, quantity, registers, False)
    End Function

    Public Function WriteUserDefinedRegisters_Sync(ByVal fc As Byte, ByVal address As UInt16, ByVal quantity As UInt16, ByVal registers() As Int16) As Result
        Return Transfer(fc, address, quantity, registers, False)
    End Function

    Public Function ReadUserDefinedRegisters_Sync(ByVal fc As Byte, ByVal address As UInt16, ByVal quantity As UInt16, ByVal registers() As Int16) As Result
        Return Transfer(fc, address, quantity, registers, True)
    End Function

    ''' <summary>
    ''' Queues the block and returns at once; the sender thread hands it to the adapter in order.
    ''' </summary>
    Public Function WriteMultipleRegisters(ByVal address As UInt16, ByVal quantity As UInt16, ByVal registers() As Int16) As Result
        SyncLock gate
            If port Is Nothing Then Return Result.Port_Not_Open
            If queuedRegisters + quantity > BufferRegisters Then Return Result.WriteQty_Out_Of_MasterBuffer
            queuedRegisters += quantity
            outgoing.Enqueue(New Request With {.Fc = &H10, .Address = address, .Quantity = quantity, .Registers = registers.Take(quantity).ToArray(), .Queued = True})
            Monitor.PulseAll(gate)
        End SyncLock
        Return Result.OK
    End Function

    ''' <summary>Queues a request behind the blocks already waiting and waits for its answer.</summary>
    Private Function Transfer(ByVal fc As Byte, ByVal address As UInt16, ByVal quantity As UInt16, ByVal registers() As Int16, ByVal read As Boolean) As Result
        If quantity > 147 Then Return Result.ReadWrite_Reg_Qty_Over_147
        Dim item As New Request With {.Fc = fc, .Address = address, .Quantity = quantity, .Read = read}
        item.Registers = If(read, registers, registers.Take(quantity).ToArray())
        SyncLock gate
            If port Is Nothing Then Return Result.Port_Not_Open
            outgoing.Enqueue(item)
            Monitor.PulseAll(gate)
            Do Until item.Done
                Monitor.Wait(gate)
            Loop
        End SyncLock
        Return item.Answer
    End Function

    Private Sub SendLoop()
        Do
            Dim item As Request
            Dim target As Adapter
            SyncLock gate
                Do While outgoing.Count = 0
                    If stopped Then Return
                    Monitor.Wait(gate)
                Loop
                item = outgoing.Peek()
                target = port
            End SyncLock
            Dim answer As Result
            If item.Read Then
                answer = target.Read(item.Address, item.Quantity, item.Registers)
            Else
                answer = target.Write(item.Fc, item.Address, item.Registers)
            End If
            SyncLock gate
                ' A Close during the call has answered and dropped the request already.
                If outgoing.Count > 0 AndAlso outgoing.Peek() Is item Then
                    outgoing.Dequeue()
                    If item.Queued Then queuedRegisters -= item.Quantity
                    item.Answer = answer
                    item.Done = True
                    Monitor.PulseAll(gate)
                End If
            End SyncLock
        Loop
    End Sub

    Private Sub ReceiveLoop()
        Do
            Dim block As KeyValuePair(Of UInt16, Int16())
            SyncLock gate
                Do While incoming.Count = 0
                    If stopped Then Return
                    Monitor.Wait(gate)
                Loop
                block = incoming.Dequeue()
            End SyncLock
            RaiseEvent Slave_WriteMultipleRegisters(block.Key, CUInt(block.Value.Length), block.Value)
        Loop
    End Sub

    ''' <summary>A block the adapter pushes to the PC; it is raised later from the receiver thread.</summary>
    Friend Sub Deliver(ByVal address As UInt16, ByVal registers() As Int16)
        SyncLock gate
            incoming.Enqueue(New KeyValuePair(Of UInt16, Int16())(address, registers))
            Monitor.PulseAll(gate)
        End SyncLock
    End Sub

    Friend Sub AdapterRestarted()
        resetFlag = True
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Close()
        SyncLock gate
            stopped = True
            Monitor.PulseAll(gate)
        End SyncLock
        MyBase.Dispose(disposing)
    End Sub
End Class
