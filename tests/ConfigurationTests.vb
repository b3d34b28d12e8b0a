Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>Jobs 1-5: the configuration kept in Config, and the rules it rests on.</summary>
Public Class ConfigurationTests
    ''' <summary>
    ''' SetToSimulator and SetToAnalyzer flip one setting, so each call makes the other query False.
    ''' Everything here is kept in memory and needs no adapter.
    ''' </summary>
    <Fact>
    Sub BusSettingsAreKept()
        Using c As New CANCtrl.CANCtrl()
            c.BaudRate = 500000
            c.DeviceQTY = 4
            c.SetTerminator(True)
            c.SetToSimulator()
            Assert.Equal(500000, c.BaudRate)
            Assert.Equal(4, c.DeviceQTY)
            Assert.True(c.GetTerminator())
            Assert.True(c.IsSimulator())
            Assert.False(c.IsAnalyzer())
            c.SetToAnalyzer()
            Assert.True(c.IsAnalyzer())
            Assert.False(c.IsSimulator())
        End Using
    End Sub

    <Fact>
    Sub OutOfRangeValuesShowABoxAndKeepTheOldValue()
        Using c As New CANCtrl.CANCtrl()
            ' Known values are set first so the rejected calls below can be checked against
            ' something other than the defaults.
            c.SetMaskSelect4Filter(1, 2)
            c.SetRxWatchdogValueLength(0, 4)
            Dim titles As List(Of String) = BoxesShownBy(
                Sub()
                    ' Each rejected value shows one box, with titles in call order, and leaves the
                    ' old value: BaudRate stays at its default 250000 and DeviceQTY at 1.
                    c.BaudRate = 10
                    c.BaudRate = 2000000
                    c.DeviceQTY = 9
                    c.SetFilter(16, 1UI)
                    ' Mask number 3 is out of range for both SetMask and SetMaskSelect4Filter, so
                    ' the same title appears twice.
                    c.SetMask(3, 1UI)
                    c.SetMaskSelect4Filter(0, 3)
                    ' Only value lengths 1, 2, 4 and 8 are accepted, so 3 is refused.
                    c.SetRxWatchdogValueLength(0, 3)
                    c.SetTxWatchdogMode(0, 4)
                End Sub)
            Assert.Equal({"Error in BaudRate", "Error in BaudRate", "Error in Device QTY", "Error in Filter Number",
                          "Error in Mask Number", "Error in Mask Number", "Error in Rx Watchdog", "Error in Tx Watchdog"}, titles)
            Assert.Equal(250000, c.BaudRate)
            Assert.Equal(1, c.DeviceQTY)
            Assert.Equal(1, c.GetMaskSelect4Filter(0))
            Assert.Equal(2, c.GetMaskSelect4Filter(1))
            Assert.Equal(4, c.GetRxWatchdogValueLength(0))
            Assert.Equal(0, c.GetTxWatchdogMode(0))
            ' 1000000 is taken without a box, while 2000000 above was refused.
            Assert.Empty(BoxesShownBy(Sub() c.BaudRate = 1000000))
            Assert.Equal(1000000, c.BaudRate)
        End Using
    End Sub

    <Fact>
    Sub FiltersAndMasksAreKept()
        Using c As New CANCtrl.CANCtrl()
            c.SetFilter(3, &H123UI)
            Assert.Equal(&H123UI, c.GetFilter(3))
            ' DisableFilter sets bit 31 of the stored filter and EnableFilter clears it, keeping
            ' the rest: &H123 becomes &H80000123 and back.
            c.DisableFilter(3)
            Assert.Equal(&H80000123UI, c.GetFilter(3))
            c.EnableFilter(3)
            Assert.Equal(&H123UI, c.GetFilter(3))
            c.SetMask(2, &H7FFUI)
            Assert.Equal(&H7FFUI, c.GetMask(2))
            ' The sixteen-argument overload sets filters in order: 0 to 14 get 0, 1, 2 repeating,
            ' and 15 gets 1.
            c.SetMaskSelect4Filter(0, 1, 2, 0, 1, 2, 0, 1, 2, 0, 1, 2, 0, 1, 2, 1)
            For filter As Byte = 0 To 15
                Assert.Equal(If(filter = 15, 1, filter Mod 3), c.GetMaskSelect4Filter(filter))
            Next filter
        End Using
    End Sub

    <Fact>
    Sub EachShorterMaskSelectOverloadKeepsTheLaterFilters()
        ' There is one overload for each count from 1 to 16. Reflection finds them all so each one
        ' is tried.
        Dim setters = GetType(CANCtrl.CANCtrl).GetMethods().Where(Function(m) m.Name = "SetMaskSelect4Filter").ToList()
        Assert.Equal(16, setters.Count)
        Using c As New CANCtrl.CANCtrl()
            For Each setter In setters
                Dim count As Integer = setter.GetParameters().Length
                c.SetMaskSelect4Filter(2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2)
                ' Each argument is boxed as Byte so Invoke matches the parameter types. The
                ' sixteen-value call before it resets every filter to 2, so a filter past count
                ' that still reads 2 shows it was left alone.
                setter.Invoke(c, Enumerable.Repeat(CObj(CByte(1)), count).ToArray())
                For filter As Byte = 0 To 15
                    Assert.Equal(If(filter < count, 1, 2), c.GetMaskSelect4Filter(filter))
                Next filter
            Next setter
        End Using
    End Sub

    <Fact>
    Sub RxWatchdogsAreKept()
        Using c As New CANCtrl.CANCtrl()
            For n As Integer = 0 To 7
                ' CallByName reaches the eight numbered Enable properties by name. After enabling
                ' n, watchdogs 0 to n read True and the rest keep their default False.
                CallByName(c, "RxWatchdog" & n & "Enable", CallType.Let, True)
                For other As Integer = 0 To 7
                    Assert.Equal(other <= n, CallByName(c, "RxWatchdog" & other & "Enable", CallType.Get))
                Next other
            Next n
            ' Assigning fewer strings than there are watchdogs changes only the leading slots. A
            ' trailing x marks an extended ID.
            c.RxWatchdogCANID = {"123x", "7ff"}
            Assert.Equal({"123x", "7ff"}, c.RxWatchdogCANID.Take(2))
            c.SetRxWatchdogDLC(3, 8)
            c.SetRxWatchdogValuePosition(3, 3)
            c.SetRxWatchdogValueLength(3, 2)
            c.SetRxWatchdogMode(3, 2)
            c.SetRxWatchdogInitV(3, 1234)
            c.SetRxWatchdogPeriod(3, 100)
            ' Rx and Tx sync are kept apart for each device, so setting Rx sync 3 leaves Tx sync 3
            ' False.
            c.SetRxSync(3, True)
            Assert.Equal(8, c.GetRxWatchdogDLC(3))
            Assert.Equal(3, c.GetRxWatchdogValuePosition(3))
            Assert.Equal(2, c.GetRxWatchdogValueLength(3))
            Assert.Equal(2, c.GetRxWatchdogMode(3))
            Assert.Equal(0, c.GetRxWatchdogMode(2))
            Assert.Equal(1234US, c.GetRxWatchdogInitV(3))
            Assert.Equal(100US, c.GetRxWatchdogPeriod(3))
            Assert.True(c.GetRxSync(3))
            Assert.False(c.GetRxSync(0))
            Assert.False(c.GetTxSync(3))
        End Using
    End Sub

    <Fact>
    Sub TxWatchdogsAreKept()
        Using c As New CANCtrl.CANCtrl()
            For n As Integer = 0 To 7
                CallByName(c, "TxWatchdog" & n & "Enable", CallType.Let, True)
                For other As Integer = 0 To 7
                    Assert.Equal(other <= n, CallByName(c, "TxWatchdog" & other & "Enable", CallType.Get))
                Next other
            Next n
            c.TxWatchdogCANID = {"1abx"}
            Assert.Equal("1abx", c.TxWatchdogCANID(0))
            c.SetTxWatchdogDLC(2, 5)
            c.SetTxWatchdogValuePosition(2, 4)
            c.SetTxWatchdogValueLength(2, 4)
            c.SetTxWatchdogMode(2, 3)
            c.SetTxWatchdogPeriod(2, 250)
            c.SetTxSync(2, True)
            Assert.Equal(5, c.GetTxWatchdogDLC(2))
            Assert.Equal(4, c.GetTxWatchdogValuePosition(2))
            Assert.Equal(4, c.GetTxWatchdogValueLength(2))
            Assert.Equal(3, c.GetTxWatchdogMode(2))
            Assert.Equal(250US, c.GetTxWatchdogPeriod(2))
            Assert.True(c.GetTxSync(2))
            Assert.False(c.GetTxSync(0))
            Assert.False(c.GetRxSync(2))
            c.SetTxSync(2, False)
            Assert.False(c.GetTxSync(2))
        End Using
    End Sub

    <Fact>
    Sub WatchdogIDStringsMarkExtendedIDsWithX()
        Using c As New CANCtrl.CANCtrl()
            ' Input is trimmed and the X is lower-cased. The fourth slot, which is not assigned,
            ' reads back as 10000000x.
            c.RxWatchdogCANID = {"123x", "7ff", " 1fffffffX "}
            Assert.Equal({"123x", "7ff", "1fffffffx", "10000000x"}, c.RxWatchdogCANID.Take(4))
            ' The disable and sync bits stay as they were.
            Assert.False(c.RxWatchdog1Enable)
            Assert.True(c.GetRxSync(1))
            ' A string that does not parse shows one box and leaves its slot as it was. Later
            ' strings in the same array are still taken.
            Dim titles As List(Of String) = BoxesShownBy(Sub() c.TxWatchdogCANID = {"zz", "12x"})
            Assert.Equal({"CAN ID Input Error"}, titles)
            Assert.Equal({"10000000x", "12x"}, c.TxWatchdogCANID.Take(2))
        End Using
    End Sub

    <Fact>
    Sub WatchdogValueLengthsMapToTheirCodes()
        Adapter.Attached = New Adapter()
        Using c As New CANCtrl.CANCtrl()
            Dim lengths As Byte() = {1, 2, 4, 8}
            For code As Integer = 0 To 3
                ' Lengths 1, 2, 4 and 8 are stored as codes 0 to 3 in two bits. The Rx code goes
                ' to image register 62 and the Tx code to register 99, and WriteHardwareConfig
                ' writes them without an open session.
                c.SetRxWatchdogValueLength(5, lengths(code))
                c.SetTxWatchdogValueLength(5, lengths(code))
                Assert.Equal(lengths(code), c.GetRxWatchdogValueLength(5))
                Assert.Equal(lengths(code), c.GetTxWatchdogValueLength(5))
                Assert.True(c.WriteHardwareConfig())
                ' Device 5 is the high byte of the register it shares with device 4.
                Assert.Equal(code, (Adapter.Attached.Register(&HC8 + 62) >> 8) And 3)
                Assert.Equal(code, (Adapter.Attached.Register(&HC8 + 99) >> 8) And 3)
            Next code
        End Using
    End Sub

    <Fact>
    Sub LoadGivesBackWhatSaveWrote()
        Dim file As String = Path.GetTempFileName()
        Using c As New CANCtrl.CANCtrl()
            c.BaudRate = 125000
            c.SetFilter(4, &H55UI)
            c.TxWatchdogCANID = {"abcx"}
            c.SetRxWatchdogInitV(7, 77)
            ' Save writes the whole configuration. A second instance that Loads the file must give
            ' back each changed field.
            c.Save(file)
        End Using
        Using d As New CANCtrl.CANCtrl()
            d.Load(file)
            Assert.Equal(125000, d.BaudRate)
            Assert.Equal(&H55UI, d.GetFilter(4))
            Assert.Equal("abcx", d.TxWatchdogCANID(0))
            Assert.Equal(77US, d.GetRxWatchdogInitV(7))
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Sub LoadRefusesAFileOfAnotherType()
        Dim file As String = Path.GetTempFileName()
        Using stream As New FileStream(file, FileMode.Create)
            ' A list of strings serialized with the same formatter makes a readable stream that is
            ' not a configuration.
            Call New BinaryFormatter().Serialize(stream, New List(Of String) From {"not a configuration"})
        End Using
        Using c As New CANCtrl.CANCtrl()
            ' Load lets the SerializationException through, and the instance keeps its default
            ' BaudRate of 250000.
            Assert.Throws(Of SerializationException)(Sub() c.Load(file))
            Assert.Equal(250000, c.BaudRate)
        End Using
        IO.File.Delete(file)
    End Sub
End Class
