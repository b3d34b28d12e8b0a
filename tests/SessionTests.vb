''' <summary>Jobs 6-16: talking to the adapter through the base link.</summary>
Public Class SessionTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh adapter attached by the
    ''' constructor. Adapter.Attached is shared, which is why the assembly runs tests one at a time.
    ''' </summary>
    Private ReadOnly device As New Adapter()

    Sub New()
        Adapter.Attached = device
    End Sub

    <Fact>
    Sub OpenSendsTheConfigurationAndTheEnable()
        Using c As New CANCtrl.CANCtrl()
            Assert.False(c.IsOpen())
            ' Open writes the image from register &HC8 and puts 1 in register 310. That register
            ' lies just past the 110-register image, and the adapter treats it as CAN enable.
            Assert.True(c.Open())
            Assert.True(c.IsOpen())
            ' 250000 = &H3D090: low word &HD090 first, then 3.
            Assert.Equal(-12144S, device.Register(&HC8))
            Assert.Equal(3S, device.Register(&HC9))
            Assert.Equal(1S, device.Register(310))
        End Using
    End Sub

    <Fact>
    Sub WithNoAdapterEachCallShowsTheErrorAndReturnsFalse()
        ' With no adapter the link's Open throws. Each of the five calls below shows one error box
        ' and returns False instead of throwing.
        Adapter.Attached = Nothing
        Using c As New CANCtrl.CANCtrl()
            Dim answers As New List(Of Boolean)
            Dim titles As List(Of String) = BoxesShownBy(
                Sub()
                    answers.Add(c.Open())
                    answers.Add(c.ReadHardwareConfig())
                    answers.Add(c.WriteHardwareConfig())
                    answers.Add(c.StoreICConfigToFlash())
                    answers.Add(c.ResetMCU())
                End Sub)
            Assert.Equal({False, False, False, False, False}, answers)
            Assert.Equal(5, titles.Count)
            Assert.False(c.IsOpen())
        End Using
    End Sub

    <Fact>
    Sub CloseEndsTheSessionWhenTheAdapterConfirmsIt()
        Using c As New CANCtrl.CANCtrl()
            Dim hold As New ManualResetEventSlim()
            ' The handler blocks the link's single receiver thread for up to five seconds, so any
            ' block pushed after this frame waits behind it.
            AddHandler c.Receive_CANBUS_Frames, Sub() hold.Wait(5000)
            Assert.True(c.Open())
            ' A frame from another node holds the receiving thread, so the confirmation waits.
            device.Push(0, New Int16(7) {})
            ' Close drops the adapter's enable at once, and the adapter pushes a status block with
            ' -251 in register 3. That block is queued behind the held frame, so IsOpen stays True
            ' until hold is set.
            c.Close()
            Assert.Equal(0S, device.Register(310))
            Assert.True(c.IsOpen())
            hold.Set()
            Assert.True(WaitFor(Function() Not c.IsOpen()))

            ' An Open before the confirmation arrives waits for it, then opens and configures again.
            Assert.True(c.Open())
            hold.Reset()
            device.Push(0, New Int16(7) {})
            c.Close()
            Dim reports As Integer = 0
            AddHandler c.Report_CANBUS_Error, Sub() Interlocked.Increment(reports)
            ' Open runs on another task because it waits for the pending confirmation, and the
            ' sleep lets it start waiting first. The confirmation is also raised once as a status
            ' report, counted by the handler added after Close.
            Dim reopened As Task(Of Boolean) = Task.Run(Function() c.Open())
            Thread.Sleep(50)
            hold.Set()
            Assert.True(reopened.Wait(5000) AndAlso reopened.Result)
            Assert.True(WaitFor(Function() reports = 1))
            Assert.True(c.IsOpen())
            Assert.Equal(1S, device.Register(310))
            c.Close()
            Assert.True(WaitFor(Function() Not c.IsOpen()))

            c.BaudRate = 125000
            Assert.True(c.Open())
            ' 125000 = &H1E848, sent again by the second Open.
            Assert.Equal(-6072S, device.Register(&HC8))
            Assert.Equal(1S, device.Register(310))
            ' The confirmation may come in before the write that asked for it returns.
            For n As Integer = 1 To 20
                ' The adapter pushes the confirmation while still handling the close write, so the
                ' link can raise it before its sender thread marks that write done. Twenty rounds
                ' give this race room to show.
                c.Close()
                Assert.True(WaitFor(Function() Not c.IsOpen()))
                Assert.True(c.Open())
            Next n

            ' CloseCOM ends the session at once without the close command, so the adapter keeps
            ' CAN enabled.
            c.CloseCOM()
            Assert.False(c.IsOpen())
            Assert.Equal(1S, device.Register(310))
        End Using
    End Sub

    <Fact>
    Sub SentFramesComeBackThroughReceive()
        Using c As New CANCtrl.CANCtrl()
            Dim frames As New List(Of Tuple(Of UInt32, Boolean, Byte, Byte()))
            AddHandler c.Receive_CANBUS_Frames,
                Sub(count, ids, remote, dlc, data, stamps)
                    SyncLock frames
                        For i As Integer = 0 To count - 1
                            frames.Add(Tuple.Create(ids(i), remote(i), dlc(i), data(i)))
                        Next i
                    End SyncLock
                End Sub
            Dim notOpen As Result = CType(8, Result)
            Assert.Equal(notOpen, c.CANtransmit(&H100UI))
            Assert.Equal(notOpen, c.CANtransmit(1, {&H100UI}))
            Assert.Equal(notOpen, c.CANtransmit(&H100UI, 1, {1}))
            Assert.Equal(notOpen, c.CANtransmit(1, {&H100UI}, {1}, {New Byte() {1}}))
            Assert.False(c.CANtransmit_Sync(&H100UI))

            Assert.True(c.Open())
            ' ID-only overloads send remote frames with DLC 0 and no data. Bit 30 is passed
            ' through, so &H40001234 comes back unchanged.
            Assert.Equal(Result.OK, c.CANtransmit(&H40001234UI))
            ' Bits 31 and 29 are cleared before sending.
            Assert.Equal(Result.OK, c.CANtransmit(2, {&H7FFUI, &HBFFFFFFFUI}))
            Assert.Equal(Result.OK, c.CANtransmit(&H123UI, 3, {&H11, &H22, &HF3}))
            Assert.Equal(Result.OK, c.CANtransmit(2, {&H1UI, &H2UI}, {8, 0}, {New Byte() {1, 2, 3, 4, 5, 6, 7, &HFF}, New Byte() {}}))
            Assert.True(c.CANtransmit_Sync(&H200UI))
            Assert.True(c.CANtransmit_Sync(2, {&H201UI, &H202UI}))
            Assert.True(c.CANtransmit_Sync(&H203UI, 1, {&H80}))
            Assert.True(c.CANtransmit_Sync(1, {&H204UI}, {2}, {New Byte() {5, 6}}))
            ' There are eleven frames: 1 + 2 + 1 + 2 from the queued overloads and 1 + 2 + 1 + 1
            ' from the sync ones. The adapter loops them back only while enabled.
            Assert.True(WaitFor(Function() frames.Count = 11))

            Dim expected = {
                Tuple.Create(&H40001234UI, True, CByte(0), New Byte() {}),
                Tuple.Create(&H7FFUI, True, CByte(0), New Byte() {}),
                Tuple.Create(&H1FFFFFFFUI, True, CByte(0), New Byte() {}),
                Tuple.Create(&H123UI, False, CByte(3), New Byte() {&H11, &H22, &HF3}),
                Tuple.Create(&H1UI, False, CByte(8), New Byte() {1, 2, 3, 4, 5, 6, 7, &HFF}),
                Tuple.Create(&H2UI, False, CByte(0), New Byte() {}),
                Tuple.Create(&H200UI, True, CByte(0), New Byte() {}),
                Tuple.Create(&H201UI, True, CByte(0), New Byte() {}),
                Tuple.Create(&H202UI, True, CByte(0), New Byte() {}),
                Tuple.Create(&H203UI, False, CByte(1), New Byte() {&H80}),
                Tuple.Create(&H204UI, False, CByte(2), New Byte() {5, 6})}
            ' The order holds because queued and sync requests share one outgoing queue, and one
            ' receiver thread raises the looped-back blocks.
            Assert.Equal(expected, frames)
        End Using
    End Sub

    <Fact>
    Sub PushedFramesAreUnpacked()
        Using c As New CANCtrl.CANCtrl()
            Dim got As Object() = Nothing
            AddHandler c.Receive_CANBUS_Frames, Sub(count, ids, remote, dlc, data, stamps) got = {count, ids, remote, dlc, data, stamps}
            Assert.True(c.Open())
            ' A remote frame with DLC bits 3 and timestamp bits 5 and 3; a data frame with a
            ' negative high timestamp register.
            device.Push(0, New Int16() {&H9ABCS, &HDEF0S, &H8053S, 0, 0, 0, 0, 3,
                                        0, &H7FF, &H18, &H2211, &H4433, &H6655, &H8877S, -1})
            Assert.True(WaitFor(Function() got IsNot Nothing))
            Assert.Equal(2US, got(0))
            Assert.Equal({&H9ABCDEF0UI, &H7FFUI}, got(1))
            Assert.Equal({True, False}, got(2))
            ' The remote frame reports DLC 0 and no data although its DLC bits hold 3. The -1 high
            ' register reads as 65535.
            Assert.Equal(New Byte() {0, 8}, got(3))
            Assert.Equal({New Byte() {}, New Byte() {&H11, &H22, &H33, &H44, &H55, &H66, &H77, &H88}}, got(4))
            Assert.Equal({6149UI, 65535UI * 2048UI + 1UI}, got(5))
        End Using
    End Sub

    <Fact>
    Sub StatusBlocksAreReportedAsTheCodeMapsThem()
        Using c As New CANCtrl.CANCtrl()
            Dim reports As New List(Of Object())
            AddHandler c.Report_CANBUS_Error,
                Sub(rx, tx, busOff, rxdOverflow, txdOverflow, memoryOverflow, fault)
                    SyncLock reports
                        reports.Add({rx, tx, busOff, rxdOverflow, txdOverflow, memoryOverflow, fault})
                    End SyncLock
                End Sub
            Assert.True(c.Open())
            ' Only address 0 with 4 registers is a status block; -251 without a Close pending
            ' leaves the session open.
            device.Push(5, New Int16() {0, &H203, &H105, 0})
            device.Push(0, New Int16() {0, &H203, &H105, -251})
            device.Push(0, New Int16() {0, 0, &HA, 0})
            Assert.True(WaitFor(Function() reports.Count = 2))
            Assert.Equal(New Object() {CByte(3), CByte(2), True, False, True, False, CByte(1)}, reports(0))
            Assert.Equal(New Object() {CByte(0), CByte(0), False, True, False, True, CByte(0)}, reports(1))
            Assert.True(c.IsOpen())
        End Using
    End Sub

    <Fact>
    Sub WriteHardwareConfigPacksTheImageAndReadHardwareConfigUnpacksIt()
        Adapter.Attached = New Adapter(firmwareCode:=12)
        Using c As New CANCtrl.CANCtrl()
            c.BaudRate = 500000
            c.SetTerminator(True)
            c.SetToSimulator()
            c.SetFilter(15, &H80001234UI)
            c.SetMask(1, &HFFFF0001UI)
            c.DeviceQTY = 8
            c.SetRxWatchdogDLC(0, 8)
            c.SetRxWatchdogValuePosition(0, 3)
            c.SetRxWatchdogValueLength(0, 2)
            c.SetRxWatchdogValueLength(1, 8)
            c.SetRxWatchdogMode(7, 2)
            c.TxWatchdogCANID = {"7ff"}
            c.SetTxWatchdogPeriod(7, 65535)
            Assert.True(c.WriteHardwareConfig())
        End Using
        Dim image As Func(Of Integer, Int16) = Function(register) Adapter.Attached.Register(&HC8 + register)
        ' 500000 = &H7A120, so the low word &HA120 reads as -24288 and the high word is 7.
        Assert.Equal({-24288S, 7S}, {image(0), image(1)})
        ' EID 1 with the adapter's firmware code 12 in bits 1-6, the terminator in the high byte.
        Assert.Equal(CShort(1 + 24 + 256), image(2))
        ' Filters and masks take two registers each, low word first. Filter 15 lands at 33-34 and
        ' mask 1 at 37-38, and &HFFFF reads as -1.
        Assert.Equal({&H1234S, &H8000S}, {image(33), image(34)})
        Assert.Equal({1S, -1S}, {image(37), image(38)})
        Assert.Equal(8S, image(43))
        ' Register 60 holds devices 0 and 1, one byte each. The high byte 3 is the code for device
        ' 1's length 8, and the low byte's bits 0-1 hold 1, the code for device 0's length 2.
        Assert.Equal(&H3E9S, image(60))
        Assert.Equal(&H8000S, image(64))
        Assert.Equal({&H7FFS, &HA000S}, {image(81), image(82)})
        Assert.Equal(-1S, image(109))
        ' Writing the configuration leaves register 310 at 0, so CAN stays off.
        Assert.Equal(0S, Adapter.Attached.Register(310))

        Using d As New CANCtrl.CANCtrl()
            Assert.True(d.ReadHardwareConfig())
            Assert.Equal(500000, d.BaudRate)
            Assert.True(d.GetTerminator())
            Assert.True(d.IsSimulator())
            Assert.Equal("2.1.0", d.GetFirmwareVersion())
            Assert.Equal(&H80001234UI, d.GetFilter(15))
            Assert.Equal(&HFFFF0001UI, d.GetMask(1))
            Assert.Equal(8, d.DeviceQTY)
            Assert.Equal({8, 3, 2, 8}, {d.GetRxWatchdogDLC(0), d.GetRxWatchdogValuePosition(0), d.GetRxWatchdogValueLength(0), d.GetRxWatchdogValueLength(1)})
            Assert.Equal(2, d.GetRxWatchdogMode(7))
            Assert.Equal("7ff", d.TxWatchdogCANID(0))
            Assert.Equal(65535US, d.GetTxWatchdogPeriod(7))
        End Using
    End Sub

    <Fact>
    Sub FirmwareVersionFollowsTheAdaptersCode()
        For code As Integer = 0 To 63
            Adapter.Attached = New Adapter(code)
            Using c As New CANCtrl.CANCtrl()
                Assert.True(c.ReadHardwareConfig())
                ' The version is code\9+1, then code\3 Mod 3, then code Mod 3, since \ binds
                ' tighter than Mod. Code 63 gives 8.0.0 and code 5 gives 1.1.2.
                Assert.Equal((code \ 9 + 1) & "." & (code \ 3 Mod 3) & "." & (code Mod 3), c.GetFirmwareVersion())
            End Using
        Next code
    End Sub

    <Fact>
    Sub StoredImageComesBackAfterAResetAndOpenStartsAfresh()
        Using c As New CANCtrl.CANCtrl()
            c.BaudRate = 500000
            Assert.True(c.WriteHardwareConfig())
            ' Storing writes 1 to the flash-store register, and the adapter copies the current
            ' image, which holds 500000, into its flash copy.
            Assert.True(c.StoreICConfigToFlash())
            c.BaudRate = 125000
            Assert.True(c.Open())
            ' While a session is open, both StoreICConfigToFlash and ReadHardwareConfig return
            ' False.
            Assert.False(c.StoreICConfigToFlash())
            Assert.False(c.ReadHardwareConfig())

            ' ResetMCU works in an open session. The adapter turns CAN off and restores the image
            ' from flash, so register &HC8 holds 500000's low word again.
            Assert.True(c.ResetMCU())
            Assert.Equal(0S, device.Register(310))
            Assert.Equal(-24288S, device.Register(&HC8))
            ' The reset ends the session, so Open sends the configuration again.
            Assert.True(c.Open())
            Assert.Equal(1S, device.Register(310))
            Assert.Equal(-6072S, device.Register(&HC8))

            Assert.True(c.ResetMCU())
            ' After the second reset no session is open, so ReadHardwareConfig works and replaces
            ' the in-memory 125000 with the flashed 500000.
            Assert.True(c.ReadHardwareConfig())
            Assert.Equal(500000, c.BaudRate)
        End Using
    End Sub

    <Fact>
    Sub TxWatchdogValueGoesAfterTheLowerDevicesSlots()
        Using c As New CANCtrl.CANCtrl()
            ' Each device's values are placed after the lower devices' slots, two bytes per
            ' register. Device 0 takes registers 0-1, device 1 register 2, and device 2 registers
            ' 3-6.
            c.SetTxWatchdogValueLength(0, 4)
            c.SetTxWatchdogValueLength(1, 1)
            c.SetTxWatchdogValueLength(2, 8)
            Assert.Equal(CType(8, Result), c.SetTxWatchdogV(0, {1, 2, 3, 4}))
            Assert.True(c.Open())
            Assert.Equal(Result.OK, c.SetTxWatchdogV(1, {&H7F}))
            Assert.True(c.SetTxWatchdogV_Sync(2, {1, 2, 3, 4, 5, 6, &H7, &H88}))
            Assert.True(WaitFor(Function() device.TxWatchdogValue(6) <> 0))
            ' Bytes are packed low byte first, so 1 and 2 give &H201, and 7 and &H88 give &H8807.
            Assert.Equal({&H7FS, &H201S, &H403S, &H605S, &H8807S}, Enumerable.Range(2, 5).Select(Function(a) device.TxWatchdogValue(a)))
            Dim answer As Result
            ' Device 8 is past the last watchdog, so one box is shown and
            ' ReadWrite_Reg_Qty_Over_147 is returned.
            Assert.Single(BoxesShownBy(Sub() answer = c.SetTxWatchdogV(8, {1})))
            Assert.Equal(Result.ReadWrite_Reg_Qty_Over_147, answer)
        End Using
    End Sub

    <Fact>
    Sub HiddenLinkMembersRefuseOutsideCallers()
        Using c As New CANCtrl.CANCtrl()
            Assert.True(c.Open())
            Dim before As Integer = device.Requests
            Dim reset(7) As Int16
            reset(0) = &HFF05S
            Dim registers(109) As Int16
            ' Called from outside, each link member answers InvalidSlaveAddress and nothing
            ' reaches the adapter, as its request count shows. The reset block is not sent, so the
            ' session stays open.
            Assert.Equal(Result.InvalidSlaveAddress, c.WriteMultipleRegisters(0, 8, reset))
            Assert.Equal(Result.InvalidSlaveAddress, c.WriteMultipleRegisters_Sync(0, 8, reset))
            Assert.Equal(Result.InvalidSlaveAddress, c.WriteUserDefinedRegisters(&HE, 310, 1, {0}))
            Assert.Equal(Result.InvalidSlaveAddress, c.WriteUserDefinedRegisters_Sync(&HE, 310, 1, {0}))
            Assert.Equal(Result.InvalidSlaveAddress, c.ReadUserDefinedRegisters(13, &HC8, 110, registers))
            Assert.Equal(Result.InvalidSlaveAddress, c.ReadUserDefinedRegisters_Sync(13, &HC8, 110, registers))
            Assert.Equal(before, device.Requests)
            Assert.True(c.IsOpen())
            Assert.Equal(1S, device.Register(310))
            ' ResetMCU still works, yet getReset from outside reads False even though the adapter
            ' reports the restart to the link.
            Assert.True(c.ResetMCU())
            Assert.False(c.getReset())
        End Using
    End Sub
End Class
