Imports System.Linq
Imports SOLTEDOR.Communication
Imports SOLTEDOR.Communication.Dialoge
Imports SOLTEDOR.Communication.Keys
Imports SOLTEDOR.Dialogs
Imports SOLTEDOR.Dialogs.Mifare
Imports SOLTEDOR.Dialogs.Mifare.Kommandos
Imports SOLTEDOR.Dialogs.Packet
Imports SOLTEDOR.HelpFunctions.Tools
Imports sollebex
Imports Xunit

''' <summary>
''' sollebex's packet builders through dalbevio5, read back with 004's SoltedorPacket and the dialog factory, and its
''' unpacking of replies that 001's encryption built.
''' </summary>
Public Class SollebexTests

    ''' <summary>
    ''' The layer 7 data (command, length, payload) of a packet from the PC to the lock, read by SoltedorPacket, whose
    ''' CRC32 is checked.
    ''' </summary>
    Private Shared Function Layer7(ByVal packet As Byte()) As Byte()
        ' Parses the packet and checks that it goes from TestLock.Master to TestLock.Address.
        ' These are the addresses Dalbevio52Tests.Master sets: type 1 with serial 1 reads as
        ' 01.00000001, and type &H62 with serial &H12AB34 reads as 62.0012AB34.
        Dim read As SoltedorPacket = SoltedorPacket.FromByteArray(packet)
        Assert.Equal(TestLock.Master, CStr(read.Source))
        Assert.Equal(TestLock.Address, CStr(read.Target))
        ' The signature must equal the CRC32 over every byte except the last four, so a builder
        ' that changes any earlier byte without recomputing the checksum fails here.
        Assert.Equal(CRC16_32.CRC32_ComputeChecksumBytes(packet.Take(packet.Length - 4).ToArray()), read.Signature)
        Return read.Data
    End Function

    ''' <summary>
    ''' For the builders that return a hex string instead of bytes.
    ''' </summary>
    Private Shared Function Layer7(ByVal hex As String) As Byte()
        Return Layer7(TypConvertierungen.HexStringToByteArray(hex))
    End Function

    ''' <summary>
    ''' Lets a test check the typed request class and its fields instead of raw bytes. The packet is
    ''' read as for a lock of version 2.6, the same version TestLock gives its device.
    ''' </summary>
    Private Shared Function Dialog(ByVal packet As Byte()) As SoltedorDialog
        Return SoltedorDialogFactory.ParseSoltedorDialog(SoltedorPacket.FromByteArray(packet), False, CType("2.6", VersionMajorMinor))
    End Function

    Private Shared Function Dialog(ByVal hex As String) As SoltedorDialog
        Return Dialog(TypConvertierungen.HexStringToByteArray(hex))
    End Function

    ''' <summary>
    ''' CByte throws OverflowException for values below 0 or above 255, so every argument must be a
    ''' single byte value.
    ''' </summary>
    Private Shared Function Bytes(ByVal ParamArray values As Integer()) As Byte()
        Return values.Select(Function(v) CByte(v)).ToArray()
    End Function

    ''' <summary>
    ''' A VB Catch block fills the Err object, so Err.Number is the number sollebex raised.
    ''' Returning from the Catch passes the test, and an action that ends without an error falls
    ''' through to the failing assert.
    ''' </summary>
    Private Shared Sub AssertErr(ByVal number As Integer, ByVal action As Action)
        Try
            action()
        Catch ex As Exception
            Assert.Equal(number, Err.Number)
            Return
        End Try
        Assert.True(False, "no error " & number)
    End Sub

    <Fact>
    Public Sub DayAndWeekPlans_GoSortedAfterTheirDeleteAll_AndSinglePlansAreDeleted()
        ' Plan 9 is added before plan 3, so the expected packets also show that the list is sorted
        ' by plan number.
        Dim sol As sollebex.sollebex = Dalbevio52Tests.Master()
        Dim days As New sollebex.sollebex.TagesplanArrayStructure
        Dim intervals(95) As Byte
        ' Intervals 0, 7 and 95 are set, which shows how the 96 intervals pack into 12 bytes, most
        ' significant bit first.
        intervals(0) = 1
        intervals(7) = 1
        intervals(95) = 1
        days.Set_IntervalData(days.Add(New sollebex.sollebex.TagesplanStructure With {.iTagesplanNr = 9}), intervals)
        days.Add(New sollebex.sollebex.TagesplanStructure With {.iTagesplanNr = 3})

        Dim packets As String() = sol.Build_TagesplanArrayWriteData(days, True)
        ' The first packet deletes all day plans: command &H93 with an empty payload.
        Assert.Equal(Bytes(&H93, 0), Layer7(packets(0)))
        ' Length 27 is the count byte 2 plus two plans of 13 bytes each (number and 12 interval
        ' bytes). Plan 3 has all zeros. In plan 9, intervals 0 and 7 are the top and bottom bits
        ' of byte 0, giving &H81, and interval 95 is the bottom bit of byte 11, giving 1.
        Assert.Equal(Bytes(&H90, 27, 2, 3).Concat(New Byte(11) {}).Concat(Bytes(9, &H81)).Concat(New Byte(9) {}).Concat(Bytes(1)), Layer7(packets(1)))
        ' Deleting one plan sends a count of 1 followed by the plan number.
        Assert.Equal(Bytes(&H92, 2, 1, 9), Layer7(sol.Build_TagesplanDelData(9)))

        Dim weeks As New sollebex.sollebex.WochenplanArrayStructure
        weeks.Set_TagPlan(weeks.Add(New sollebex.sollebex.WochenplanStructure With {.iWochenplanNr = 4}), Bytes(9, 9, 9, 9, 9, 3, 3, 0, 0, 0))
        packets = sol.Build_WochenplanArrayWriteData(weeks, True)
        ' Week plans follow the same order: a clear request first, then the write request with the
        ' single plan.
        Assert.IsType(Of WeeklyScheduleClearRequest)(Dialog(packets(0)))
        Dim week As WeeklyScheduleDataset = Assert.IsType(Of WeeklyScheduleWriteRequest)(Dialog(packets(1))).Elemente.Single()
        Assert.Equal(4, week.SystemID)
        Assert.Equal(Bytes(9, 9, 9, 9, 9, 3, 3, 0, 0, 0), week.DailyScheduleIds)
        Assert.Equal(Bytes(&H8D, 2, 1, 4), Layer7(sol.Build_WochenplanDelData(4)))
    End Sub

    <Fact>
    Public Sub PlanLists_RefuseNumbersOutOfRange10001_AndDuplicates10002()
        Dim days As New sollebex.sollebex.TagesplanArrayStructure
        days.Add(New sollebex.sollebex.TagesplanStructure With {.iTagesplanNr = 2})
        AssertErr(10001, Sub() days.Add(New sollebex.sollebex.TagesplanStructure With {.iTagesplanNr = 255}))
        AssertErr(10002, Sub() days.Add(New sollebex.sollebex.TagesplanStructure With {.iTagesplanNr = 2}))
        Dim weeks As New sollebex.sollebex.WochenplanArrayStructure
        weeks.Add(New sollebex.sollebex.WochenplanStructure With {.iWochenplanNr = 254})
        AssertErr(10001, Sub() weeks.Add(New sollebex.sollebex.WochenplanStructure With {.iWochenplanNr = 1}))
        AssertErr(10002, Sub() weeks.Add(New sollebex.sollebex.WochenplanStructure With {.iWochenplanNr = 254}))
        ' A refused Add leaves the list unchanged, so each list still holds only its first entry.
        Assert.Equal(1, days.Count())
        Assert.Equal(1, weeks.Count())
        ' The single day-plan builder also refuses plan number 1 with 10001.
        AssertErr(10001, Sub() Dalbevio52Tests.Master().Build_TagesplanWriteData(1, New Byte(95) {}))
    End Sub

    <Fact>
    Public Sub Lists_NeverFilled_ClearAsEmpty()
        Dim unfilledDays As New sollebex.sollebex.TagesplanArrayStructure, unfilledWeeks As New sollebex.sollebex.WochenplanArrayStructure
        Dim unfilledHolidays As New sollebex.sollebex.FerienArrayStructure, unfilledPermissions As New sollebex.sollebex.BerechtigungArrayStructure
        unfilledDays.Clear() : unfilledWeeks.Clear() : unfilledHolidays.Clear() : unfilledPermissions.Clear()
        Assert.Equal(0, unfilledDays.Count() + unfilledWeeks.Count() + unfilledHolidays.Count() + unfilledPermissions.Count())
    End Sub

    <Fact>
    Public Sub Holidays_GoByDateAfterTheirDeleteAll()
        Dim holidays As New sollebex.sollebex.FerienArrayStructure
        ' The December entry is added first, so the written order shows the list is sorted by
        ' start date.
        holidays.Add(New sollebex.sollebex.FerienStructure With {.dtFerienBeginn = #12/24/2026#, .dtFerienEnde = #1/6/2027#, .iFerienLevel = 2})
        holidays.Add(New sollebex.sollebex.FerienStructure With {.dtFerienBeginn = #8/1/2026 8:00:00 AM#, .dtFerienEnde = #8/15/2026#, .iFerienLevel = 1})

        Dim packets As String() = Dalbevio52Tests.Master().Build_FerienArrayWriteData(holidays)
        Assert.IsType(Of VacationClearRequest)(Dialog(packets(0)))
        Dim written As VacationDataset() = Assert.IsType(Of VacationWriteRequest)(Dialog(packets(1))).Elemente.ToArray()
        ' Numbers are given from 0 in sorted order, and each level stays with its own dates, so
        ' the August entry becomes number 0 with level 1.
        Assert.Equal(Bytes(0, 1), written.Select(Function(h) h.Nummer))
        ' The time of day of a start date survives the write.
        Assert.Equal(#8/1/2026 8:00:00 AM#, written(0).Beginn)
        Assert.Equal(#1/6/2027#, written(1).Ende)
        Assert.Equal(Bytes(1, 2), written.Select(Function(h) h.Level))
    End Sub

    <Fact>
    Public Sub Permissions_WriteAfterDeleteAll_AndDelete()
        Dim permissions As New sollebex.sollebex.BerechtigungArrayStructure
        ' The 56-bit UID &H4782E21801D80 is written as the seven bytes 04 78 2E 21 80 1D 80,
        ' highest byte first, which is the uid array below.
        permissions.Add(New sollebex.sollebex.BerechtigungStructure With {.bTAuth = 1, .bTTyp = &H10, .lTUid = &H4782E21801D80, .dtGUvon = #1/1/2026#, .dtGUbis = #12/31/2026#, .bWoPlan = 4, .bSFByte = 2, .bSPSByte = 3})
        Dim sol As sollebex.sollebex = Dalbevio52Tests.Master()
        Dim uid As Byte() = Bytes(4, &H78, &H2E, &H21, &H80, &H1D, &H80)

        Dim packets As String() = sol.Build_BerechtigungArrayWriteData(permissions, True)
        Assert.IsType(Of PermissionClearRequest)(Dialog(packets(0)))
        Dim entry As New PermissionDataset()
        ' The first five layer 7 bytes are command &H85, length 21 and three more bytes. The rest
        ' is the dataset that PermissionDataset reads back.
        entry.FillFromByteData(Layer7(packets(1)).Skip(5).ToArray())
        Assert.Equal(Bytes(&H85, 21, 1, 0, &H80), Layer7(packets(1)).Take(5))
        Assert.Equal(uid, entry.TransponderUID)
        Assert.Equal(#1/1/2026#, entry.GueltigVon)
        Assert.Equal(#12/31/2026#, entry.GueltigBis)
        Assert.Equal(Bytes(&H10, 1, 4, 2, 3), Bytes(entry.TransponderTyp, entry.AuthMode, entry.Wochenplan, entry.Sonderfunktion, entry.SPSBits))

        ' The delete packet's length of 10 covers three bytes ending with the transponder type
        ' &H10, followed by the seven UID bytes.
        Assert.Equal(Bytes(&H87, 10, 0, 1, &H10).Concat(uid), Layer7(sol.Build_BerechtigungArrayDelData(permissions).Single()))
        ' An empty list gives Nothing, not an empty array, so callers must test for Nothing.
        Assert.Null(sol.Build_BerechtigungArrayDelData(New sollebex.sollebex.BerechtigungArrayStructure))
    End Sub

    <Fact>
    Public Sub DeviceCommands_EventsOnlineConfigTerminalDataOpenDoorClockAndAnyPacket()
        Dim sol As sollebex.sollebex = Dalbevio52Tests.Master()
        Assert.Equal(Bytes(&H9B, 0), Layer7(sol.Build_EreignisseReadData()))

        ' T01_Update 1 and C01_Disable 1 are read back as the Online_Funktionen update and the
        ' DHCP disable flag.
        Dim request As New sollebex.sollebex.TReq With {.T01_Update = 1}
        request.T02_Config.C01_Disable = 1
        request.T02_Config.C02_MAC_17 = "00-1A-2B-3C-4D-5E"
        ' &HC0A80A14 splits into C0 A8 0A 14, highest byte first, which reads as 192.168.10.20.
        request.T02_Config.C03_Dev_IP = &HC0A80A14
        request.T02_Config.C08_SL_NAME_64 = "box"
        request.T02_Config.C09_ARP_CheckTime = 60
        Dim online As ConfigOnlineRequest = Assert.IsType(Of ConfigOnlineRequest)(Dialog(sol.Build_Online_AA_Config(request)))
        Assert.Equal(OnlineFunctionUpdate.Online_Funktionen, online.Daten.Update)
        Assert.Equal(OnlineFunctionDisable.DHCP, online.Daten.Disable)
        Assert.Equal(Bytes(0, &H1A, &H2B, &H3C, &H4D, &H5E), online.Daten.MAC)
        Assert.Equal("192.168.10.20", online.Daten.Device_IP)
        Assert.Equal("box", online.Daten.Server_Name)
        Assert.Equal(60UI, online.Daten.ARP_CheckTime)
        ' The same 104 bytes given as 208 hex digits make the same request.
        Dim data208 As String = TypConvertierungen.ByteArrayToHexString(online.RawPayload)
        ' The overload that takes the raw payload as 208 hex digits must give exactly the payload
        ' built from the structure.
        Assert.Equal(online.RawPayload, Dialog(sol.Build_Online_AA_Config(data208)).RawPayload)

        Assert.Equal(Bytes(&HE4, 0), Layer7(sol.Build_Online_E4_TerminalDataRead()))
        ' The 196 zeros and "2A" make 99 bytes. With the leading 7 this is a length of 100, so the
        ' payload is 7, then 98 zero bytes, then &H2A.
        Assert.Equal(Bytes(&HE3, 100, 7).Concat(New Byte(97) {}).Concat(Bytes(&H2A)), Layer7(sol.Build_Online_E3_TerminalDataWrite(7, New String("0"c, 196) & "2A")))
        ' Data shorter than the full block raises 10003 instead of being padded.
        AssertErr(10003, Sub() sol.Build_Online_E3_TerminalDataWrite(7, "2A"))

        Assert.Equal(0, Assert.IsType(Of OpenDoorCommandRequest)(Dialog(sol.Build_DeviceOpenDoorData())).EngagementTimeInSeconds)

        Dim clock As Byte() = Layer7(sol.Build_RtcDateTimeWriteData())
        Assert.Equal(Bytes(&H83, 4), clock.Take(2))
        ' After the length 4, the clock packet holds the UTC seconds since 1970 as a little-endian
        ' Int32, allowed to be up to 5 seconds older than the check.
        Assert.InRange(BitConverter.ToInt32(clock, 2), CInt((Date.UtcNow - #1/1/1970#).TotalSeconds) - 5, CInt((Date.UtcNow - #1/1/1970#).TotalSeconds))

        ' Any packet: a timeout in ms goes out in 50 ms steps.
        Dim any As Byte() = sol.Build_AnyPacketData("B2", New Byte(17) {}, 1000)
        ' A timeout of 1000 ms goes out as 20 steps of 50 ms at byte 11 of the packet.
        Assert.Equal(20, any(11))
        Assert.Equal(Bytes(&H62, 18).Concat(New Byte(17) {}), Layer7(any))
        ' A payload of Nothing raises error 5, whereas an empty array is accepted elsewhere.
        AssertErr(5, Sub() sol.Build_AnyPacketData("B2", Nothing))
    End Sub

    <Fact>
    Public Sub TransponderFileAndSectorPackets_AreLoggedWithTheirKeysMasked()
        Dim logFile As String = My.Application.Info.DirectoryPath & "\sollebex_LogDllData.txt"
        IO.File.Delete(logFile)
        ' The variable is only set while the sollebex is built, yet the later calls still write
        ' the log, so logging is decided by the constructor.
        Environment.SetEnvironmentVariable("DC51_LOG_DLL_DATA", "txt")
        Dim sol As sollebex.sollebex
        Try
            sol = Dalbevio52Tests.Master()
        Finally
            Environment.SetEnvironmentVariable("DC51_LOG_DLL_DATA", Nothing)
        End Try
        Dim key As Byte() = Enumerable.Repeat(CByte(&HA5), 16).ToArray()
        sol.Build_TransponderFileReadData(New Byte(2) {}, 1, 0, 3, 9, &H4782E21801D80L, 0, 0, key, key)
        sol.Build_TransponderSectorWriteData(1, New Byte(1) {}, 1, 0, 1, 9, &H4782E21801D80L, 0, 0, key.Take(6).ToArray(), key, New Byte(15) {})
        Dim log As String = IO.File.ReadAllText(logFile)
        IO.File.Delete(logFile)
        ' Each key in the logged data is replaced by "***", and the data after the keys is kept.
        Assert.Contains("  Data = 000000010000030904782E21801D800000***" & vbCrLf, log)
        Assert.Contains("  Data = 0100000100010904782E21801D800000***" & New String("0"c, 32) & vbCrLf, log)
        ' No byte of the &HA5 keys may appear anywhere in the log.
        Assert.DoesNotContain("A5", log)
    End Sub

    <Fact>
    Public Sub TimeZone_OffsetsAndSummerTimesOfAZone_GoIntoTheRtcConfigPacket()
        Dim sol As sollebex.sollebex = Dalbevio52Tests.Master()
        Dim name As String = ""
        ' The zone is asked for in lower case and still found, so the lookup ignores case. Its 64
        ' hex digits go into the RTC configuration packet.
        Dim rtc As RtcConfigDataset = Assert.IsType(Of RtcConfigWriteRequest)(Dialog(sol.Build_RtcTZConfigWriteData(sol.Build_TimezoneInfoWriteData("europe/paris", name)))).Data
        Assert.Equal(3600, rtc.LocalOffsetGmt)
        Assert.Equal(3600, rtc.SummerTimeOffsetGmt)

        ' Each start is the first second of summer time in Paris, each end within a second of its last.
        Dim paris As System.TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById("Europe/Paris")
        Dim starts As Integer() = {rtc.SummerTimeStart1stYear, rtc.SummerTimeStart2ndYear, rtc.SummerTimeStart3rdYear}
        Dim ends As Integer() = {rtc.SummerTimeEnd1stYear, rtc.SummerTimeEnd2ndYear, rtc.SummerTimeEnd3rdYear}
        For i As Integer = 0 To 2
            Dim start As Date = New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(starts(i))
            Dim [end] As Date = New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(ends(i))
            ' The three years start with the current year in Paris.
            Assert.Equal(System.TimeZoneInfo.ConvertTimeFromUtc(Date.UtcNow, paris).Year + i, start.Year)
            Assert.True(paris.IsDaylightSavingTime(start))
            ' Each start must be the exact second daylight saving time begins, and each end must
            ' fall within one second of the moment it ends.
            Assert.False(paris.IsDaylightSavingTime(start.AddSeconds(-1)))
            Assert.True(paris.IsDaylightSavingTime([end].AddSeconds(-1)))
            Assert.False(paris.IsDaylightSavingTime([end].AddSeconds(1)))
        Next

        ' Local time as UTC: the zone asked for is ignored and UTC has no summer time.
        sol.TZI_SetLocalAsUTC = True
        ' With TZI_SetLocalAsUTC set, the zone named is ignored and all 64 digits are zero.
        Assert.Equal(New String("0"c, 64), sol.Build_TimezoneInfoWriteData("Europe/Paris", name))
        sol.TZI_SetLocalAsUTC = False
        ' An unknown zone raises error 5.
        AssertErr(5, Sub() sol.Build_TimezoneInfoWriteData("Mars/Olympus_Mons", name))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub UnpackPacket_OfTheReplyThat001BuiltToARequestThat001Read_PlainAndCoupled(ByVal coupled As Boolean)
        Const MasterKey As String = "1234567812345678123456781234567812345678123456781234567812345678"
        Const LockKey As String = "0F1E2D3C4B5A69788796A5B4C3D2E1F00F1E2D3C4B5A69788796A5B4C3D2E1F0"
        Dim sol As sollebex.sollebex = Dalbevio52Tests.Master()
        Dim sharedKey As String = Nothing
        If coupled Then
            ' Keys from sollebex agree with those of 001's key generator on the lock's side.
            Dim generator As New MontgomeryCurve25519KeyGenerator()
            ' The coupled case first checks that both sides derive the same keys: the lock's
            ' public key from either implementation, and the shared key from master private with
            ' lock public against lock private with master public.
            Dim lockPublic As String = sol.Create_PublicFromPrivateKey(LockKey)
            Assert.Equal(TypConvertierungen.ByteArrayToHexString(generator.CreatePublicKey(CType(LockKey, CryptoKey))), lockPublic)
            sharedKey = sol.Create_SharedFromPublicAndPrivateKey(lockPublic, MasterKey)
            Assert.Equal(generator.CreateSharedFromPublicAndPrivateKey(LockKey, sol.Create_PublicFromPrivateKey(MasterKey)).ToReadableString(), sharedKey)
            sol.RTI_sSharedKey32 = sharedKey
            sol.RTI_bCrypto = 1
            sol.RTI_bSignature = 1
            sol.RTI_NonceEnabled = True
        End If
        Dim lock As New TestLock(CByte(If(coupled, 1, 0)), sharedKey)

        Dim request As Byte() = sol.Build_AnyPacketData("U", New Byte() {})
        Dim reply As Byte() = lock.Handle(request)
        Assert.IsType(Of FirmwareVersionReadRequest)(lock.Request)
        ' A plain request is 13 + 2 + 4 bytes: the 2 are command and zero length, and the 4 are
        ' the CRC32. A coupled request replaces the 4 with 24 + 16 and adds these bytes around the
        ' same 2.
        Assert.Equal(If(coupled, 13 + 24 + 2 + 16, 13 + 2 + 4), request.Length)

        Dim command As Byte
        ' Starts at 128 so that the assert below shows Unpack_Packet wrote the status.
        Dim status As Byte = 128
        Dim info As String = ""
        Assert.Equal(0, sol.Unpack_Packet(TypConvertierungen.ByteArrayToHexString(reply), command, status, info))
        Assert.Equal(&H55, command)
        Assert.Equal(0, status)
        ' "000301" is the firmware 3.1 that TestLock answers with.
        Assert.StartsWith("000301", info)

        ' A reply from another device, or one changed on the way, is refused.
        sol.RTI_iDstDeviceSNr = &H12AB35
        ' Expecting a different lock serial makes the same reply fail with 2.
        Assert.Equal(2, sol.Unpack_Packet(TypConvertierungen.ByteArrayToHexString(reply), command, info))
        sol.RTI_iDstDeviceSNr = &H12AB34
        ' Flipping one bit in the reply makes its check fail with 3.
        reply(20) = reply(20) Xor CByte(1)
        Assert.Equal(3, sol.Unpack_Packet(TypConvertierungen.ByteArrayToHexString(reply), command, info))
        ' Two bytes are too short to be a packet and give 1.
        Assert.Equal(1, sol.Unpack_Packet("0102", command, info))
    End Sub

End Class
