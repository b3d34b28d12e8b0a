''' <summary>
''' Uses CANCtrl as a form's code would: settings, a session with two frames, close, read back, save.
''' </summary>
Module Program
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach. A handler that blocks holds back every
    ''' later block from the adapter, including the close confirmation, so both handlers here only
    ''' print.
    ''' </summary>
    Private WithEvents Can As New CANCtrl.CANCtrl()

    Sub Main(ByVal args() As String)
        Dim fileName As String = If(args.Length > 0, args(0), "can.cfg")
        Can.BaudRate = 500000
        Can.EnableFilter(2)
        ' Open sends the configuration image and sets the adapter's enable register. With no
        ' adapter attached it shows an error box and returns False.
        Console.WriteLine("Open: " & Can.Open())

        Can.CANtransmit_Sync(&H123UI, 3, New Byte() {&H11, &H22, &H33})
        ' With no data the frame is sent as a remote frame with DLC 0. Bits 31 and 29 are cleared
        ' before sending.
        Can.CANtransmit_Sync(&H40000456UI)
        Thread.Sleep(200)

        ' Close only sends the close command. The session stays open until the adapter's
        ' confirmation comes in, so the loop polls IsOpen.
        Can.Close()
        Do While Can.IsOpen()
            Thread.Sleep(10)
        Loop
        ' ReadHardwareConfig returns False while a session is open, so it has to come after the
        ' wait.
        If Can.ReadHardwareConfig() Then
            ' The adapter's default firmware code 12 reads as 2.1.0: 12\9+1 = 2, 12\3 Mod 3 = 1,
            ' 12 Mod 3 = 0.
            Console.WriteLine("Read back: CAN rate " & Can.BaudRate & ", firmware " & Can.GetFirmwareVersion())
        End If
        Can.Save(fileName)
        Console.WriteLine("Saved to " & fileName)
        Can.Dispose()
    End Sub

    Private Sub Can_Receive_CANBUS_Frames(ByVal FrameQty As UInt16, ByVal CANID() As UInt32, ByVal Remote() As Boolean, ByVal DLC() As Byte, ByVal Data()() As Byte, ByVal timestamp() As UInteger) Handles Can.Receive_CANBUS_Frames
        For i As Integer = 0 To FrameQty - 1
            Console.WriteLine("Frame: ID " & Hex(CANID(i)) & ", remote " & Remote(i) & ", DLC " & DLC(i) &
                              ", data " & BitConverter.ToString(Data(i)) & ", time " & timestamp(i) & " ms")
        Next i
    End Sub

    Private Sub Can_Report_CANBUS_Error(ByVal RxErrCount As Byte, ByVal TxErrCount As Byte, ByVal BusOFF As Boolean, ByVal CANBUS_Rxd_Overflow As Boolean, ByVal PC_txd_Overflow As Boolean, ByVal HW_Memory4CANRxd_Overflow As Boolean, ByVal DeviceCOMFaultFlag As Byte) Handles Can.Report_CANBUS_Error
        Console.WriteLine("Status: Rx errors " & RxErrCount & ", Tx errors " & TxErrCount & ", bus off " & BusOFF &
                          ", overflows " & CANBUS_Rxd_Overflow & "/" & PC_txd_Overflow & "/" & HW_Memory4CANRxd_Overflow &
                          ", device fault " & DeviceCOMFaultFlag)
    End Sub
End Module
