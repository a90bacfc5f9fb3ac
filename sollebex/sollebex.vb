Option Explicit On
''' <summary>
''' Builds command packets on top of dalbevio. Addressing, counter and timeout come from the RTI_
''' properties. A timeout set through RTI_bPkt_Timeout is cleared by any builder that reads it as a
''' minimum and lasts for one packet only. The rest pass it through and leave it set.
''' </summary>
Public Class sollebex
#Region "Structures"
    ''' <summary>
    ''' This is a value type that wraps a reference. Copies made after the first Add or Count share
    ''' one list. A copy taken before the list exists creates its own list on its first Add or
    ''' Count, and the original never sees those entries. The same applies to the other array
    ''' structures below.
    ''' </summary>
    Public Structure TagesplanArrayStructure
        ''' <summary>
        ''' Starts as Nothing and is created by the first Add or Count, while Clear sets it back to
        ''' Nothing. Items and Set_IntervalData index this list directly and never create it. They
        ''' therefore need at least one Add on the same list first, and their Index must be a value
        ''' that Add returned.
        ''' </summary>
        Friend TagesplanArrayList As ArrayList

        ''' <summary>
        ''' Numbers must lie in 2-254 (error 10001) and be unique in the list (error 10002). The
        ''' return value is the list index used by Set_IntervalData.
        ''' </summary>
        Public Function Add(ByVal Tagesplan As TagesplanStructure) As Integer
            ' The list is created before the checks below. An Add that then raises 10001 or 10002
            ' still leaves an empty list in place, and copies of the structure taken after that
            ' point share it.
            If TagesplanArrayList Is Nothing Then
                TagesplanArrayList = New ArrayList
            End If
            ' The range check runs before the duplicate scan, so an out-of-range number never
            ' reaches the scan. Example: 1 and 255 raise 10001, while 2 and 254 go on to be
            ' compared with the stored entries.
            If Tagesplan.iTagesplanNr < 2 OrElse Tagesplan.iTagesplanNr > 254 Then
                Err.Raise(10001, , "Valid range for TagesplanNr: 2-254")
            End If
            ' The scan compares only the plan number and visits every stored entry. Uniqueness
            ' therefore holds across all Adds made through any copy that shares this list, and
            ' sorting by number later gives one fixed order.
            For i As Integer = 0 To TagesplanArrayList.Count - 1
                If CType(TagesplanArrayList(i), TagesplanStructure).iTagesplanNr = Tagesplan.iTagesplanNr Then
                    Err.Raise(10002, , "Duplicate error (TagesplanNr: " & Tagesplan.iTagesplanNr & ")")
                End If
            Next
            ' ArrayList.Add returns the new entry's position, which equals the count before the
            ' call. Entries are never removed one at a time, only all together by Clear, so a
            ' returned index stays valid until Clear. The list stores a boxed copy of Tagesplan,
            ' and later edits to the caller's variable do not reach the stored entry.
            Return TagesplanArrayList.Add(Tagesplan)
        End Function

        ''' <summary>
        ''' Because the list is created here, a structure that was never added to reports 0 instead
        ''' of failing. The array builders rely on this to treat an untouched structure as empty.
        ''' </summary>
        Public Function Count() As Integer
            If TagesplanArrayList Is Nothing Then
                TagesplanArrayList = New ArrayList
            End If
            Return TagesplanArrayList.Count
        End Function

        ''' <summary>
        ''' Returns an unboxed copy of the stored entry, so changing its fields does not change the
        ''' list. An Index outside 0 to Count-1 raises the ArgumentOutOfRangeException of the
        ''' ArrayList indexer.
        ''' </summary>
        Friend Function Items(ByVal Index As Integer) As TagesplanStructure
            Return CType(TagesplanArrayList(Index), TagesplanStructure)
        End Function

        ''' <summary>
        ''' The shared list is emptied before the reference is dropped. Every other copy that shares
        ''' it therefore also sees zero entries, while this copy gets a new, unshared list on its
        ''' next Add or Count.
        ''' </summary>
        Public Sub Clear()
            If TagesplanArrayList IsNot Nothing Then TagesplanArrayList.Clear()
            TagesplanArrayList = Nothing
        End Sub

        ''' <summary>
        ''' Packs 96 flags into the 12 interval bytes of the entry at Index, where Index is the
        ''' value Add returned. bInterval96 needs at least 96 entries, and any non-zero entry counts
        ''' as set. Flag 8*i+k lands in byte i at bit 7-k, so the first flag of each group is the
        ''' high bit. Example: only entries 0 and 7 non-zero gives byte 0 = &amp;H81 and the other
        ''' eleven bytes 0.
        ''' </summary>
        Public Sub Set_IntervalData(ByVal Index As Integer, ByVal bInterval96 As Byte())
            ' Starting from the stored copy keeps iTagesplanNr. Only the twelve interval fields
            ' are replaced below.
            Dim Tagesplan As TagesplanStructure
            Tagesplan = CType(TagesplanArrayList(Index), TagesplanStructure)
            Dim i As Integer = 0
            Dim xI As Integer = 0
            Dim xXI As Integer
            Dim bTmp As Integer
            ' i is the target byte, and xI is the position of the first flag in its group of
            ' eight. The loop runs for xI = 0, 8, ..., 88, which is twelve passes, and stops once
            ' xI reaches 96.
            Do
                bTmp = 0
                For xXI = 0 To 7
                    ' Reads entries xI to xI+7, so the whole call reads indices 0 to 95. A shorter
                    ' array raises IndexOutOfRangeException inside the loop. That happens before
                    ' the write-back at the end, so the stored entry is left as it was.
                    If bInterval96(xI + xXI) <> 0 Then
                        ' Position k in the group sets mask &H80 shifted right by k. Example: a
                        ' group with only positions 1 and 6 non-zero gives &H40 Or &H2 = &H42.
                        Select Case xXI
                            Case 0 : bTmp = bTmp Or &H80
                            Case 1 : bTmp = bTmp Or &H40
                            Case 2 : bTmp = bTmp Or &H20
                            Case 3 : bTmp = bTmp Or &H10
                            Case 4 : bTmp = bTmp Or &H8
                            Case 5 : bTmp = bTmp Or &H4
                            Case 6 : bTmp = bTmp Or &H2
                            Case Else : bTmp = bTmp Or &H1
                        End Select
                    End If
                Next
                ' Byte i goes to the i-th interval field in declaration order. i only takes the
                ' values 0 to 11 here, so each case runs exactly once per call.
                Select Case i
                    ' bTmp is at most &HFF because only eight masks are ORed into it. The And &HFF
                    ' keeps CByte in range and does not change the value.
                    Case 0 : Tagesplan.bIntv0_0001 = CByte(bTmp And &HFF)
                    Case 1 : Tagesplan.bIntv1_0203 = CByte(bTmp And &HFF)
                    Case 2 : Tagesplan.bIntv2_0405 = CByte(bTmp And &HFF)
                    Case 3 : Tagesplan.bIntv3_0607 = CByte(bTmp And &HFF)
                    Case 4 : Tagesplan.bIntv4_0809 = CByte(bTmp And &HFF)
                    Case 5 : Tagesplan.bIntv5_1011 = CByte(bTmp And &HFF)
                    Case 6 : Tagesplan.bIntv6_1213 = CByte(bTmp And &HFF)
                    Case 7 : Tagesplan.bIntv7_1415 = CByte(bTmp And &HFF)
                    Case 8 : Tagesplan.bIntv8_1617 = CByte(bTmp And &HFF)
                    Case 9 : Tagesplan.bIntv9_1819 = CByte(bTmp And &HFF)
                    Case 10 : Tagesplan.bIntvA_2021 = CByte(bTmp And &HFF)
                    Case 11 : Tagesplan.bIntvB_2223 = CByte(bTmp And &HFF)
                End Select
                i += 1
                xI += 8
            Loop Until xI > 95
            ' Items in the ArrayList are boxed copies of the structure. The changed copy has to be
            ' stored back here, or the packed interval bytes are lost.
            TagesplanArrayList(Index) = Tagesplan
        End Sub
    End Structure
    ''' <summary>
    ''' Follows the same lazy, shared-list pattern as TagesplanArrayStructure. The list is created
    ''' on the first Add or Count, shared by copies made after that, and emptied for all sharers by
    ''' Clear.
    ''' </summary>
    Public Structure WochenplanArrayStructure
        Friend WochenplanArrayList As ArrayList

        ''' <summary>
        ''' Same rules as the day-plan list: numbers 2-254 (error 10001), no duplicates (error
        ''' 10002). The returned index is what Set_TagPlan expects.
        ''' </summary>
        Public Function Add(ByVal Wochenplan As WochenplanStructure) As Integer
            ' As in the day-plan list, the list exists from this point on even if the checks below
            ' raise.
            If WochenplanArrayList Is Nothing Then
                WochenplanArrayList = New ArrayList
            End If
            If Wochenplan.iWochenplanNr < 2 OrElse Wochenplan.iWochenplanNr > 254 Then
                Err.Raise(10001, , "Valid range for WochenplanNr: 2-254")
            End If
            ' Duplicates are judged by iWochenplanNr only. Two entries with different day bytes
            ' but the same number are rejected.
            For i As Integer = 0 To WochenplanArrayList.Count - 1
                If CType(WochenplanArrayList(i), WochenplanStructure).iWochenplanNr = Wochenplan.iWochenplanNr Then
                    Err.Raise(10002, , "Duplicate error (WochenplanNr: " & Wochenplan.iWochenplanNr & ")")
                End If
            Next
            ' Stores a boxed copy. The returned position is the Index that Set_TagPlan expects,
            ' and it stays valid until Clear.
            Return WochenplanArrayList.Add(Wochenplan)
        End Function

        Public Function Count() As Integer
            If WochenplanArrayList Is Nothing Then
                WochenplanArrayList = New ArrayList
            End If
            Return WochenplanArrayList.Count
        End Function

        ''' <summary>
        ''' Returns a copy. Edits to the result reach the list only through Set_TagPlan, which
        ''' writes the entry back.
        ''' </summary>
        Friend Function Items(ByVal Index As Integer) As WochenplanStructure
            Return CType(WochenplanArrayList(Index), WochenplanStructure)
        End Function

        ''' <summary>
        ''' Empties the list for every copy that shares it, then detaches this copy so its next Add
        ''' or Count starts a new list.
        ''' </summary>
        Public Sub Clear()
            If WochenplanArrayList IsNot Nothing Then WochenplanArrayList.Clear()
            WochenplanArrayList = Nothing
        End Sub

        ''' <summary>
        ''' bTagPlan10 needs at least 10 bytes, in the order of the fields below: seven weekdays,
        ''' then three special days.
        ''' </summary>
        Public Sub Set_TagPlan(ByVal Index As Integer, ByVal bTagPlan10 As Byte())
            ' The New instance is replaced at once by the stored copy. iWochenplanNr is therefore
            ' kept, and all ten day fields are overwritten below.
            Dim Wochenplan As New WochenplanStructure
            Wochenplan = CType(WochenplanArrayList(Index), WochenplanStructure)
            ' The bytes are copied as given, with no range check. Indices 0 to 6 go to the seven
            ' weekday fields and 7 to 9 to the three special-day fields. An array shorter than 10
            ' raises before the write-back, which leaves the stored entry unchanged.
            Wochenplan.bTag0_Mo = bTagPlan10(0)
            Wochenplan.bTag1_Di = bTagPlan10(1)
            Wochenplan.bTag2_Mi = bTagPlan10(2)
            Wochenplan.bTag3_Do = bTagPlan10(3)
            Wochenplan.bTag4_Fr = bTagPlan10(4)
            Wochenplan.bTag5_Sa = bTagPlan10(5)
            Wochenplan.bTag6_So = bTagPlan10(6)
            Wochenplan.bTag7_S1 = bTagPlan10(7)
            Wochenplan.bTag8_S2 = bTagPlan10(8)
            Wochenplan.bTag9_S3 = bTagPlan10(9)
            ' Same rule as Set_IntervalData: the list holds boxed copies, so the edited structure
            ' must be written back into its slot or the change is lost.
            WochenplanArrayList(Index) = Wochenplan
        End Sub
    End Structure
    ''' <summary>
    ''' Unlike the plan lists, Add checks nothing here. Overlapping or repeated holiday entries are
    ''' all stored and later sent as separate entries. The order of Add does not matter, because
    ''' Build_FerienArrayWriteData sorts by start date before packing.
    ''' </summary>
    Public Structure FerienArrayStructure
        Friend FerienArrayList As ArrayList

        Public Function Add(ByVal Ferien As FerienStructure) As Integer
            If FerienArrayList Is Nothing Then
                FerienArrayList = New ArrayList
            End If
            Return FerienArrayList.Add(Ferien)
        End Function

        Public Function Count() As Integer
            If FerienArrayList Is Nothing Then
                FerienArrayList = New ArrayList
            End If
            Return FerienArrayList.Count
        End Function

        Friend Function Items(ByVal Index As Integer) As FerienStructure
            Return CType(FerienArrayList(Index), FerienStructure)
        End Function

        Public Sub Clear()
            If FerienArrayList IsNot Nothing Then FerienArrayList.Clear()
            FerienArrayList = Nothing
        End Sub
    End Structure
    ''' <summary>
    ''' Add checks nothing here either. Entries keep their Add order, which is the order both access
    ''' builders send them in, and the same type and id added twice is sent twice.
    ''' </summary>
    Public Structure BerechtigungArrayStructure
        Friend BerechtigungArrayList As ArrayList

        Public Function Add(ByVal Berechtigung As BerechtigungStructure) As Integer
            If BerechtigungArrayList Is Nothing Then
                BerechtigungArrayList = New ArrayList
            End If
            Return BerechtigungArrayList.Add(Berechtigung)
        End Function

        Public Function Count() As Integer
            If BerechtigungArrayList Is Nothing Then
                BerechtigungArrayList = New ArrayList
            End If
            Return BerechtigungArrayList.Count
        End Function

        Friend Function Items(ByVal Index As Integer) As BerechtigungStructure
            Return CType(BerechtigungArrayList(Index), BerechtigungStructure)
        End Function

        Public Sub Clear()
            If BerechtigungArrayList IsNot Nothing Then BerechtigungArrayList.Clear()
            BerechtigungArrayList = Nothing
        End Sub
    End Structure
    ''' <summary>
    ''' Input for the structure overload of Build_Online_AA_Config. T01_Update becomes the first
    ''' data byte and T02_Config the remaining 103 bytes of the 104-byte block.
    ''' </summary>
    Public Structure TReq
        Public T01_Update As Byte
        Public T02_Config As TOnlineConfig

        ''' <summary>
        ''' Fields are appended in declaration order. C01 is one byte and the MAC six bytes. C03 to
        ''' C07 take four bytes each, the name 64 bytes, and C09 to C11 four bytes each.
        ''' </summary>
        Public Structure TOnlineConfig
            Public C01_Disable As Byte
            ''' <summary>
            ''' Accepted as empty, as 12 hex characters, or as 17 characters with a separator after
            ''' every pair. Any other length raises 10003 in the builder.
            ''' </summary>
            Public C02_MAC_17 As String
            Public C03_Dev_IP As Integer
            Public C04_Dev_SNM As Integer
            Public C05_Dev_Gateway As Integer
            Public C06_DNS_IP As Integer
            Public C07_SL_IP As Integer
            ''' <summary>
            ''' At most 64 characters. Shorter names are padded with NUL characters to exactly 64,
            ''' but only in the builder's own copy.
            ''' </summary>
            Public C08_SL_NAME_64 As String
            Public C09_ARP_CheckTime As Integer
            Public C10_DHCP_CheckTime As Integer
            Public C11_DNS_CheckTime As Integer
        End Structure
    End Structure
    ''' <summary>
    ''' One access entry. The write builder sends every field, while the delete builder reads only
    ''' bTTyp and lTUid. lTUid is written as 14 hex digits, that is 7 bytes, and each date becomes 3
    ''' bytes through Set_DateTimeM5_1970.
    ''' </summary>
    Public Structure BerechtigungStructure
        Public bTAuth As Byte
        Public bTTyp As Byte
        Public lTUid As Long
        Public dtGUvon As Date
        Public dtGUbis As Date
        Public bWoPlan As Byte
        Public bSFByte As Byte
        Public bSPSByte As Byte
    End Structure
    ''' <summary>
    ''' Each holiday becomes 8 bytes on the wire: its position in start-date order, the begin date
    ''' as 3 bytes, the end date as 3 bytes, and iFerienLevel written as two hex digits.
    ''' </summary>
    Public Structure FerienStructure
        Public dtFerienBeginn As Date
        Public dtFerienEnde As Date
        Public iFerienLevel As Integer
    End Structure
    ''' <summary>
    ''' The interval fields are Friend, so callers outside the assembly fill them only through
    ''' Set_IntervalData. Build_TagesplanArrayWriteData reads them in declaration order, field 0
    ''' first.
    ''' </summary>
    Public Structure TagesplanStructure
        Public iTagesplanNr As Integer
        Friend bIntv0_0001 As Byte
        Friend bIntv1_0203 As Byte
        Friend bIntv2_0405 As Byte
        Friend bIntv3_0607 As Byte
        Friend bIntv4_0809 As Byte
        Friend bIntv5_1011 As Byte
        Friend bIntv6_1213 As Byte
        Friend bIntv7_1415 As Byte
        Friend bIntv8_1617 As Byte
        Friend bIntv9_1819 As Byte
        Friend bIntvA_2021 As Byte
        Friend bIntvB_2223 As Byte
    End Structure
    ''' <summary>
    ''' The day bytes are Friend and are set through Set_TagPlan. Build_WochenplanArrayWriteData
    ''' sends them in declaration order after the plan number.
    ''' </summary>
    Public Structure WochenplanStructure
        Public iWochenplanNr As Integer
        Friend bTag0_Mo As Byte 'Wochentag 1
        Friend bTag1_Di As Byte 'Wochentag 2
        Friend bTag2_Mi As Byte 'Wochentag 3
        Friend bTag3_Do As Byte 'Wochentag 4
        Friend bTag4_Fr As Byte 'Wochentag 5
        Friend bTag5_Sa As Byte 'Wochentag 6
        Friend bTag6_So As Byte 'Wochentag 7
        Friend bTag7_S1 As Byte 'Sonder 1
        Friend bTag8_S2 As Byte 'Sonder 2
        Friend bTag9_S3 As Byte 'Sonder 3
    End Structure
#End Region

#Region "Internal Declarations"
    ''' <summary>
    ''' Created in Initialize_Class and set to Nothing by CleanUp. Nothing in the class creates it
    ''' again except the constructor, so an instance cannot be revived after CleanUp. WriteLogFile
    ''' tests it for Nothing.
    ''' </summary>
    Private dalbevio5 As dalbevio5.dalbevio

    ''' <summary>
    ''' The serial log port. It stays Nothing until WriteLogFile2 opens it on the first serial log
    ''' line, and CleanUp closes it and sets it back to Nothing.
    ''' </summary>
    Dim xcomm As IO.Ports.SerialPort

    ''' <summary>
    ''' Destination type and serial. They are kept only here and passed on every Build_CommandData
    ''' and Unpack_PacketData call. Unlike the source pair, setting them does not call into
    ''' dalbevio5.
    ''' </summary>
    Private _RTI_dstDeviceTyp As Byte
    Private _RTI_dstDeviceSNr As Integer
    ''' <summary>
    ''' The source fields start at 0, even though Initialize_Class sends 255 and -1 to dalbevio5.
    ''' The getters therefore report 0 until a setter runs, and the first setter sends its own value
    ''' together with the other field's current value.
    ''' </summary>
    Private _RTI_srcDeviceTyp As Byte
    Private _RTI_srcDeviceSNr As Integer
    ''' <summary>
    ''' Advanced through dalbevio5.IncrIntUInt just before each Build_CommandData when
    ''' auto-increment is on. Otherwise every packet carries the value last set.
    ''' </summary>
    Private _RTI_pkt_counter As Integer
    ''' <summary>
    ''' A Byte, so any timeout passed on, whether stored or computed as a minimum, is at most 255
    ''' units.
    ''' </summary>
    Private _RTI_pkt_timeout As Byte
    Private _RTI_pkt_type As Byte
    ''' <summary>
    ''' False by default, so the counter stays where RTI_iPkt_Counter left it unless this is
    ''' switched on.
    ''' </summary>
    Private _RTI_AutoIncrPktCounter As Boolean
    ''' <summary>
    ''' Read by Build_TimezoneInfoWriteData and Build_RtcDateTimeWriteData. It is set from the
    ''' environment at construction and later only through TZI_SetLocalAsUTC.
    ''' </summary>
    Private _TZI_LocalIsUTC As Boolean

    ''' <summary>
    ''' The master switch for logging. It is set once in Initialize_Class and turned off for the
    ''' rest of the instance's life by the first failed write in WriteLogFile2.
    ''' </summary>
    Private LogDllData As Boolean
    ''' <summary>
    ''' In file mode this holds the log file path, which is chosen on the first write when empty. In
    ''' serial mode it holds the upper-cased port name.
    ''' </summary>
    Private Logfile As String
    Private LogSerialPort As Boolean

    ''' <summary>
    ''' Fixed at construction from the current directory. It decides whether file logging may start
    ''' at all and whether serial errors show a message box.
    ''' </summary>
    Private IsInetSrv As Boolean

    Private TRequest As TReq

#End Region

#Region "Main Declarations"

    ''' <summary>
    ''' All setup is done in Initialize_Class. A new instance writes one log line when logging is
    ''' on.
    ''' </summary>
    Public Sub New()
        Initialize_Class()
    End Sub

    Private Sub Initialize_Class()
        ' DLL_Mode is set to 1 before any other call on the new dalbevio5 instance.
        dalbevio5 = New dalbevio5.dalbevio
        dalbevio5.DLL_Mode = 1

        ' The source pair sent here is 255 and -1, the same values the destination fields receive
        ' just below.
        dalbevio5.Set_SourceDevice(255, -1)
        ' The destination defaults to type 255 and serial -1 until the RTI_ properties are set.
        _RTI_dstDeviceTyp = 255
        _RTI_dstDeviceSNr = -1

        ' Only "1" or "true", in any case, switches local-as-UTC on.
        Dim envval = Environ("DC51_USE_LOCAL_AS_UTC")
        ' Any other value, including an empty one or an unset variable, leaves the flag False.
        ' TZI_SetLocalAsUTC can still change it later.
        If envval IsNot Nothing Then
            Select Case LCase(envval)
                Case "1", "true"
                    _TZI_LocalIsUTC = True
            End Select
        End If

        LogDllData = False
        Logfile = ""
        LogSerialPort = False
        xcomm = Nothing
        ' The directory is read only once, here. Changing the current directory later does not
        ' change IsInetSrv.
        Dim x1 As String = My.Computer.FileSystem.CurrentDirectory
        ' The current directory ending in "inetsrv", compared case-insensitively, marks a server
        ' process. That turns off text-file logging and serial-port message boxes.
        IsInetSrv = (LCase(Right(x1, 7)) = "inetsrv")

        ' A value starting with "txt" selects the log file. One starting with "com" selects a
        ' serial port named by the whole value upper-cased, so "com3" becomes "COM3". Any other
        ' value leaves logging off.
        Dim s As String = Environ("DC51_LOG_DLL_DATA")
        If s IsNot Nothing Then
            ' Only the first three characters decide the mode, and they are compared in lower
            ' case. Example: txtlog, TXT and Txt all select file mode.
            Select Case LCase(Mid(s, 1, 3))
                Case "txt"
                    ' In file mode the rest of the value after txt is not used. Logfile stays
                    ' empty here, so WriteLogFile2 picks the default path. Inside inetsrv, file
                    ' logging stays off entirely.
                    If IsInetSrv = False Then
                        LogDllData = True
                    End If
                Case "com"
                    ' Serial logging is enabled even inside inetsrv. Only its error message box is
                    ' suppressed there.
                    LogDllData = True
                    LogSerialPort = True
                    Logfile = UCase(s)
            End Select
        End If

        ' The first logged line. With serial logging, this is also the write that opens the port.
        If LogDllData = True Then
            WriteLogFile("Initialze")
        End If
    End Sub

    ''' <summary>
    ''' Closes the serial log port if one was opened. Afterwards every method that logs raises error
    ''' 5 through WriteLogFile, and that includes a second CleanUp call.
    ''' </summary>
    Public Sub CleanUp()
        ' Logging comes first so that this line still reaches an open serial port before the port
        ' is closed below.
        WriteLogFile("CleanUp")
        If LogSerialPort = True Then
            If xcomm IsNot Nothing Then
                ' Errors from IsOpen or Close are ignored, and xcomm is dropped either way.
                Try
                    If xcomm.IsOpen = True Then
                        xcomm.Close()
                    End If
                Catch ex As Exception
                End Try
                xcomm = Nothing
            End If
        End If
        dalbevio5 = Nothing
    End Sub

    ''' <summary>
    ''' Also acts as the initialisation guard: it raises error 5 once CleanUp has cleared dalbevio5.
    ''' Passing "" runs only the guard.
    ''' </summary>
    Private Sub WriteLogFile(ByVal txt As String)
        ' Tested on every call, including calls with empty text. This is why several builders call
        ' WriteLogFile with "" before they assemble a log line that is only built when logging is
        ' on.
        If dalbevio5 Is Nothing Then
            Dim txt1 As String = "sollebex not initialzed.!"
            ' The message is written through WriteLogFile2 before raising, so it reaches the log
            ' while logging is still on.
            WriteLogFile2(txt1)
            Err.Raise(5, , txt1)
        End If
        ' Empty text means the guard runs and nothing is written.
        If txt <> "" Then
            WriteLogFile2(txt)
        End If
    End Sub

    ''' <summary>
    ''' Any write error turns logging off for the life of the instance. File errors always show a
    ''' message box; serial errors show one only outside inetsrv.
    ''' </summary>
    Private Sub WriteLogFile2(ByVal txt As String)
        ' When logging is off, or was turned off by an earlier write error, the call does nothing.
        If LogDllData = True Then
            ' TimeString carries only the time of day and no date. Each line ends with CRLF.
            Dim txt2= TimeString & " " & txt & vbCrLf
            If LogSerialPort = False Then
                ' Logfile
                If Logfile Is Nothing OrElse Logfile = "" Then
                    ' The default file sits in the application directory. The path is chosen on
                    ' the first write and kept.
                    Logfile = My.Application.Info.DirectoryPath & "\sollebex_LogDllData.txt"
                End If
                Try
                    ' Each line opens, appends and closes the file, so no handle is kept between
                    ' calls. OpenShare.Shared lets other readers open the file in the meantime.
                    Dim F As Integer = FreeFile()
                    FileOpen(F, Logfile, OpenMode.Append, OpenAccess.Write, OpenShare.Shared)
                    Print(F, txt2)
                    FileClose(F)
                Catch ex As Exception
                    ' File mode never starts inside inetsrv, so this box can only appear outside
                    ' it. Clearing LogDllData stops all later lines, so the box shows at most once
                    ' per instance.
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                    LogDllData = False
                End Try
            Else
                ' Serial Port
                Try
                    ' The port is created and opened only once, and later lines reuse it until
                    ' CleanUp.
                    If xcomm Is Nothing Then
                        ' The port named by DC51_LOG_DLL_DATA is opened on the first log line at
                        ' 9600 baud, 8N1, no handshake. It stays open until CleanUp.
                        xcomm = New System.IO.Ports.SerialPort(Logfile, 9600, System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One)
                        xcomm.RtsEnable = False
                        xcomm.DtrEnable = False
                        xcomm.Handshake = System.IO.Ports.Handshake.None
                        xcomm.Open()
                    End If
                    ' The count passed is the number of characters in txt2. The write therefore
                    ' assumes StringToByteArray produces one byte per character.
                    xcomm.Write(CONSTS_FCTS.StringToByteArray(txt2), 0, txt2.Length)
                Catch ex As Exception
                    If IsInetSrv = False Then
                        MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                    End If
                    ' After the first serial error, all later lines are dropped silently.
                    LogDllData = False
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds no packet and leaves the counter and the stored timeout alone. It only returns the
    ''' 64-character zone string and sets DisplayName, and the string is meant as the input to
    ''' Build_RtcTZConfigWriteData.
    ''' </summary>
    Public Function Build_TimezoneInfoWriteData(ByVal Id As String, ByRef DisplayName As String) As String
        WriteLogFile("Build_TimezoneInfoWriteData - Id = """ & Id & """")
        ' With TZI_SetLocalAsUTC on, the Id passed in is ignored and both the data and DisplayName
        ' come from "UTC".
        If _TZI_LocalIsUTC = True Then Id = "UTC"
        Dim tzinfo As TimeZoneInfo = Nothing
        ' An empty Id selects the current zone. Otherwise the match is case-insensitive, and an
        ' unknown Id raises error 5.
        If Id = "" Then
            tzinfo = TimeZoneInfo.CurrentTimeZone
        Else
            ' Every zone is checked in turn, and the first one whose Id matches wins.
            Dim tzinfos = TimeZoneInfo.GetTimeZones
            tzinfo = Nothing
            For Each tz As TimeZoneInfo In tzinfos
                ' Both sides are lower-cased, so "utc" and "UTC" select the same zone.
                If LCase(tz.Id) = LCase(Id) Then
                    tzinfo = tz
                    Exit For
                End If
            Next
            ' DisplayName is left untouched when this raises.
            If tzinfo Is Nothing Then
                Err.Raise(5, , "Timezone Id: """ & Id & """ not found.!")
            End If
        End If

        ' Transitions are encoded for the current year of the zone and the two years after it.
        Dim datetimes(0 To 2) As System.Globalization.DaylightTime
        ' The year is taken from tzinfo.CurrentTime. The three lookups use that year, the next one
        ' and the one after.
        Dim year As Integer = tzinfo.CurrentTime.Year
        datetimes(0) = tzinfo.GetDaylightChanges(year + 0)
        datetimes(1) = tzinfo.GetDaylightChanges(year + 1)
        datetimes(2) = tzinfo.GetDaylightChanges(year + 2)

        ' Offsets stay in seconds as Double and are cut to Integer by CInt only when they are
        ' written.
        Dim utcstd As Double = tzinfo.StandardUtcOffset.TotalSeconds
        ' Delta is the daylight shift of the current year, for example 3600 for a one-hour shift.
        Dim utcd0 As Double = datetimes(0).Delta.TotalSeconds
        ' The delta of the current year is reused for the end times of all three years.
        Dim utcsd0 As Double = utcstd + utcd0

        ' The layout is eight fields of 8 hex digits each: standard offset in seconds, delta in
        ' seconds, then one start/end pair per year. That is 64 characters, the exact length
        ' Build_RtcTZConfigWriteData accepts.
        Dim s As String
        ' The first field is the standard offset and the second is the daylight delta. Each is
        ' written with hex0LoHi at width 8, as are all six transition fields after them.
        s = CONSTS_FCTS.hex0LoHi(CInt(utcstd), 8)
        s += CONSTS_FCTS.hex0LoHi(CInt(utcd0), 8)

        Dim i As Integer
        ' When the start returned for a year does not fall in that year, the pair is written as 16
        ' zeros. The field count stays at eight either way.
        If datetimes(0).Start.Year = year Then
            ' The start instant is turned into UTC by subtracting only the standard offset, and
            ' the end instant by subtracting standard offset plus delta. Example: standard offset
            ' 3600 and delta 3600 give utcsd0 = 7200, so a start at 02:00 becomes 01:00 UTC and an
            ' end at 03:00 also becomes 01:00 UTC.
            i = CONSTS_FCTS.Set_DateTimeS_1970(DateAdd(DateInterval.Second, -utcstd, datetimes(0).Start))
            ' Set_DateTimeS_1970 turns the adjusted instant into the Integer written as the next
            ' field. Within each pair the start comes before the end.
            s += CONSTS_FCTS.hex0LoHi(i, 8)
            i = CONSTS_FCTS.Set_DateTimeS_1970(DateAdd(DateInterval.Second, -utcsd0, datetimes(0).End))
            s += CONSTS_FCTS.hex0LoHi(i, 8)
        Else
            s += CONSTS_FCTS.StringS("0", 16)
        End If
        ' The same encoding is applied for year + 1. A start in any other year writes zeros for
        ' this pair only, and the next pair is still checked on its own.
        If datetimes(1).Start.Year = year + 1 Then
            i = CONSTS_FCTS.Set_DateTimeS_1970(DateAdd(DateInterval.Second, -utcstd, datetimes(1).Start))
            s += CONSTS_FCTS.hex0LoHi(i, 8)
            i = CONSTS_FCTS.Set_DateTimeS_1970(DateAdd(DateInterval.Second, -utcsd0, datetimes(1).End))
            s += CONSTS_FCTS.hex0LoHi(i, 8)
        Else
            s += CONSTS_FCTS.StringS("0", 16)
        End If
        ' The third pair, for year + 2, follows the same rule. The three pairs are independent, so
        ' zeros can appear in the middle of the string.
        If datetimes(2).Start.Year = year + 2 Then
            i = CONSTS_FCTS.Set_DateTimeS_1970(DateAdd(DateInterval.Second, -utcstd, datetimes(2).Start))
            s += CONSTS_FCTS.hex0LoHi(i, 8)
            i = CONSTS_FCTS.Set_DateTimeS_1970(DateAdd(DateInterval.Second, -utcsd0, datetimes(2).End))
            s += CONSTS_FCTS.hex0LoHi(i, 8)
        Else
            s += CONSTS_FCTS.StringS("0", 16)
        End If
        ' All three branches append 16 characters, so any other length means the layout above was
        ' broken.
        If s.Length <> 8 * 8 Then
            Err.Raise(5, , "<Internal error (StringLength) in sollebex.!>")
        End If

        ' Reached only when the string has the expected length. A raise anywhere above therefore
        ' leaves DisplayName as the caller passed it.
        DisplayName = tzinfo.DisplayName
        Return s
    End Function

    ''' <summary>
    ''' A change affects only later calls of Build_RtcDateTimeWriteData and
    ''' Build_TimezoneInfoWriteData. Packets and strings built earlier keep the values they were
    ''' built with.
    ''' </summary>
    Public Property TZI_SetLocalAsUTC() As Boolean
        Get
            Return _TZI_LocalIsUTC
        End Get
        Set(ByVal value As Boolean)
            WriteLogFile("TZI_SetLocalAsUTC = " & value)
            _TZI_LocalIsUTC = value
        End Set
    End Property

    ''' <summary>
    ''' The private key is never logged. Only the first 16 characters of the resulting public key
    ''' are.
    ''' </summary>
    Public Function Create_PublicFromPrivateKey(ByVal sPrivateKey As String) As String
        ' The guard runs first, so after CleanUp this raises error 5 before dalbevio5 is touched.
        WriteLogFile("Create_PublicFromPrivateKey")
        Dim s = dalbevio5.Create_PublicFromPrivateKey(sPrivateKey)
        If LogDllData = True Then
            ' Mid returns the whole key when it is shorter than 16 characters.
            Dim pub16 = Mid(s, 1, 16)
            Dim txt As String = "  (Prv)***... -> (Pub)" & pub16 & "..."
            WriteLogFile(txt)
        End If
        Return s
    End Function

    ''' <summary>
    ''' The log shows 16 characters of the public key and masks both the private and the shared key.
    ''' </summary>
    Public Function Create_SharedFromPublicAndPrivateKey(ByVal sPublicKey As String, ByVal sPrivateKey As String) As String
        WriteLogFile("Create_SharedFromPublicAndPrivateKey")
        Dim s = dalbevio5.Create_SharedFromPublicAndPrivateKey(sPublicKey, sPrivateKey)
        If LogDllData = True Then
            ' Only part of the public key is shown. The shared key that comes back is never
            ' written.
            Dim pub16 = Mid(sPublicKey, 1, 16)
            Dim txt As String = "  (Prv)***... + (Pub)" & pub16 & "... -> (Shr)***..."
            WriteLogFile(txt)
        End If
        Return s
    End Function

    ''' <summary>
    ''' Used by every builder and by both Unpack_Packet overloads. Setting it does not reach
    ''' dalbevio5, so it takes effect only at the next call that passes it.
    ''' </summary>
    Public Property RTI_bDstDeviceTyp() As Byte
        Get
            Return _RTI_dstDeviceTyp
        End Get
        Set(ByVal value As Byte)
            WriteLogFile("RTI_bDstDeviceTyp = 0x" & CONSTS_FCTS.hex0(value, 2))
            _RTI_dstDeviceTyp = value
        End Set
    End Property

    Public Property RTI_iDstDeviceSNr() As Integer
        Get
            Return _RTI_dstDeviceSNr
        End Get
        Set(ByVal value As Integer)
            WriteLogFile("RTI_iDstDeviceSNr = 0x" & CONSTS_FCTS.hex0(value, 8))
            _RTI_dstDeviceSNr = value
        End Set
    End Property

    Public Property RTI_bSrcDeviceTyp() As Byte
        Get
            Return _RTI_srcDeviceTyp
        End Get
        Set(ByVal value As Byte)
            WriteLogFile("RTI_bSrcDeviceTyp = 0x" & CONSTS_FCTS.hex0(value, 2))
            _RTI_srcDeviceTyp = value
            ' Each source setter pushes both source values, so dalbevio5 always holds the current
            ' type/serial pair.
            dalbevio5.Set_SourceDevice(_RTI_srcDeviceTyp, _RTI_srcDeviceSNr)
        End Set
    End Property

    Public Property RTI_iSrcDeviceSNr() As Integer
        Get
            Return _RTI_srcDeviceSNr
        End Get
        Set(ByVal value As Integer)
            WriteLogFile("RTI_iSrcDeviceSNr = 0x" & CONSTS_FCTS.hex0(value, 8))
            _RTI_srcDeviceSNr = value
            dalbevio5.Set_SourceDevice(_RTI_srcDeviceTyp, _RTI_srcDeviceSNr)
        End Set
    End Property

    ''' <summary>
    ''' With auto-increment on, the next packet carries IncrIntUInt of the value set here rather
    ''' than the value itself.
    ''' </summary>
    Public Property RTI_iPkt_Counter() As Integer
        Get
            Return _RTI_pkt_counter
        End Get
        Set(ByVal value As Integer)
            WriteLogFile("RTI_iPkt_Counter = " & value)
            _RTI_pkt_counter = value
        End Set
    End Property

    ''' <summary>
    ''' A builder that takes the stored timeout as a minimum resets it to 0, so reading it
    ''' afterwards returns 0.
    ''' </summary>
    Public Property RTI_bPkt_Timeout() As Byte
        Get
            Return _RTI_pkt_timeout
        End Get
        Set(ByVal value As Byte)
            WriteLogFile("RTI_bPkt_Timeout = " & value)
            _RTI_pkt_timeout = value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to every Build_CommandData call, and no builder changes it.
    ''' </summary>
    Public Property RTI_bPkt_Type() As Byte
        Get
            Return _RTI_pkt_type
        End Get
        Set(ByVal value As Byte)
            WriteLogFile("RTI_bPktType = 0x" & CONSTS_FCTS.hex0(value, 2))
            _RTI_pkt_type = value
        End Set
    End Property

    ''' <summary>
    ''' This property and the following ones up to RTI_NonceEnabled keep no copy in this class. Each
    ''' setter writes into dalbevio5 and each getter reads back from it.
    ''' </summary>
    Public Property RTI_iAliveTime() As Integer
        Get
            Return dalbevio5.RTI_AliveTime
        End Get
        Set(ByVal value As Integer)
            WriteLogFile("RTI_iAliveTime = " & value)
            dalbevio5.RTI_AliveTime = value
        End Set
    End Property

    Public Property RTI_bCrypto() As Byte
        Get
            Return dalbevio5.RTI_Crypto
        End Get
        Set(ByVal value As Byte)
            WriteLogFile("RTI_bCrypto = 0x" & CONSTS_FCTS.hex0(value, 2))
            dalbevio5.RTI_Crypto = value
        End Set
    End Property

    Public Property RTI_bSignature() As Byte
        Get
            Return dalbevio5.RTI_Signature
        End Get
        Set(ByVal value As Byte)
            WriteLogFile("RTI_bSignature = 0x" & CONSTS_FCTS.hex0(value, 2))
            dalbevio5.RTI_Signature = value
        End Set
    End Property

    Public Property RTI_bInterface() As Byte
        Get
            Return dalbevio5.RTI_Interface
        End Get
        Set(ByVal value As Byte)
            WriteLogFile("RTI_bInterface = 0x" & CONSTS_FCTS.hex0(value, 2))
            dalbevio5.RTI_Interface = value
        End Set
    End Property

    Public Property RTI_sInterfaceData6() As String
        Get
            Return dalbevio5.RTI_InterfaceData6
        End Get
        Set(ByVal value As String)
            WriteLogFile("RTI_sInterfaceData6 = " & value)
            dalbevio5.RTI_InterfaceData6 = value
        End Set
    End Property

    Public Property RTI_sSharedKey32() As String
        Get
            Return dalbevio5.RTI_SharedKey32
        End Get
        Set(ByVal value As String)
            ' The key value is never written to the log.
            WriteLogFile("RTI_sSharedKey32 = ***")
            dalbevio5.RTI_SharedKey32 = value
        End Set
    End Property

    Public Property RTI_sPublicKey32() As String
        Get
            Return dalbevio5.RTI_PublicKey32
        End Get
        Set(ByVal value As String)
            WriteLogFile("RTI_sPublicKey32 = " & value)
            ' Unlike the shared key, the public key is written to the log in full.
            dalbevio5.RTI_PublicKey32 = value
        End Set
    End Property

    Public Property RTI_NonceEnabled() As Boolean
        Get
            Return dalbevio5.RTI_NonceEnabled
        End Get
        Set(ByVal value As Boolean)
            WriteLogFile("RTI_NonceEnabled = " & value)
            dalbevio5.RTI_NonceEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' When on, every builder advances the counter once per packet. An array builder that produces
    ''' n packets therefore advances it n times, plus once more for a delete-all packet in front.
    ''' </summary>
    Public Property RTI_AutoIncrPktCounter() As Boolean
        Get
            Return _RTI_AutoIncrPktCounter
        End Get
        Set(ByVal value As Boolean)
            WriteLogFile("RTI_AutoIncrPktCounter = " & value)
            _RTI_AutoIncrPktCounter = value
        End Set
    End Property

#End Region

#Region "Data Interface"

    ''' <summary>
    ''' The number is not range-checked here, unlike Build_TagesplanWriteData. It is sent as one
    ''' byte after a count of 01.
    ''' </summary>
    Public Function Build_TagesplanDelData(ByVal iTagesplanNr As Integer) As Byte()
        ' Stays Nothing on every failure path, and that is what the caller receives when the build
        ' fails.
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        WriteLogFile("Build_TagesplanDelData - iTagesplanNr = " & iTagesplanNr)
        Dim sData As String
        ' Two data bytes: the count 01 and the plan number as two hex digits.
        sData = "01" & CONSTS_FCTS.hex0(iTagesplanNr, 2)
        ' 2 matches the two bytes placed in sData.
        dalbevio5.Set_DataAddr(2)
        dalbevio5.Set_DataHexBuf(sData)
        ' The counter is advanced before the build, so this packet carries the new value. Packets
        ' whose build then fails still consumed a number.
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "R4", _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        ' rdata is treated as one character per byte, which is how the copy below reads it.
        Dim xLen As Integer = Len(rdata)
        If xLen < 2 Then
            Return bPacket
        End If
        ' The first character of rdata is skipped. Characters 2..n become bytes, low 8 bits each,
        ' so an rdata of 10 characters gives 9 bytes. Nothing is returned when the build fails or
        ' rdata is shorter than 2. Every packet builder below copies its result the same way.
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    Public Function Build_TagesplanDelAllData() As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        WriteLogFile("Build_TagesplanDelAllData")
        ' The default timeout is 30*60\50 = 36 units. A larger value set through RTI_bPkt_Timeout
        ' wins. The stored timeout is then cleared, so a caller-set timeout applies to one packet
        ' only.
        Dim ToV As Byte = CByte((30 * 60 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        ' No data follows the command, so no hex buffer is set for this packet.
        dalbevio5.Set_DataAddr(0)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        ' ToV, not the stored field, is passed. The packet therefore gets at least 36 units even
        ' though the field has just been cleared.
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "S4", _RTI_pkt_counter, ToV, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        Dim xLen As Integer = Len(rdata)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Encodes one day plan with the same bit order as TagesplanArrayStructure.Set_IntervalData:
    ''' flag 8*i+k goes to bit 7-k of byte i. bInterval96 needs at least 96 entries. The data is a
    ''' count of 01, the plan number as one byte, then the 12 bytes.
    ''' </summary>
    Public Function Build_TagesplanWriteData(ByVal iTagesplanNr As Integer, ByVal bInterval96 As Byte()) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""

        ' Holds the twelve packed bytes before they are turned into hex text.
        Dim bData(0 To 11) As Byte
        WriteLogFile("Build_TagesplanWriteData - iTagesplanNr = " & iTagesplanNr)
        ' The check runs after the log line, so a rejected number still appears in the log. It
        ' also runs before any counter change.
        If iTagesplanNr < 2 OrElse iTagesplanNr > 254 Then
            Err.Raise(10001, , "Valid range for TagesplanNr: 2-254")
        End If
        Dim i As Integer = 0
        Dim xI As Integer = 0
        Dim xXI As Integer
        Dim bTmp As Integer
        ' The same packing loop as Set_IntervalData, but it writes to bData(i) instead of the plan
        ' fields.
        Do
            bTmp = 0
            For xXI = 0 To 7
                If bInterval96(xI + xXI) <> 0 Then
                    Select Case xXI
                        Case 0 : bTmp = bTmp Or &H80
                        Case 1 : bTmp = bTmp Or &H40
                        Case 2 : bTmp = bTmp Or &H20
                        Case 3 : bTmp = bTmp Or &H10
                        Case 4 : bTmp = bTmp Or &H8
                        Case 5 : bTmp = bTmp Or &H4
                        Case 6 : bTmp = bTmp Or &H2
                        Case Else : bTmp = bTmp Or &H1
                    End Select
                End If
            Next
            bData(i) = CByte(bTmp And &HFF)
            i += 1
            xI += 8
        Loop Until xI > 95
        Dim sData As String
        ' Layout: count 01, the plan number, then the twelve bytes, which is 28 hex characters in
        ' all.
        sData = "01"
        sData &= CONSTS_FCTS.hex0(iTagesplanNr, 2)
        For i = 0 To 11
            sData &= CONSTS_FCTS.hex0(bData(i), 2)
        Next
        ' The byte length goes to Set_DataAddr: 2 header bytes plus 12 interval bytes = 14.
        Dim xLen As Integer = Len(sData) \ 2
        dalbevio5.Set_DataAddr(CByte(xLen And &HFF))
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "P4", _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        xLen = Len(rdata)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Returns one hex packet per array element, in the order the packets must be sent.
    ''' </summary>
    Public Function Build_TagesplanArrayWriteData(ByVal TagesplanArray As TagesplanArrayStructure, ByVal DeleteAllTagesplanBefore As Boolean) As String()
        ' Data holds one packet's hex text at a time, and Refs1 collects all packets separated by
        ' tabs.
        Dim Data As String = ""
        Dim rdata As String = ""
        Dim bData(0 To 11) As Byte
        Dim Refs1 As System.Text.StringBuilder = New System.Text.StringBuilder

        ' The delete-all step writes its own log line before this method's line.
        If DeleteAllTagesplanBefore = True Then
            ' A delete-all packet goes first when requested. It also clears the stored timeout, so
            ' the plan packets after it are built with timeout 0.
            Dim bPacket2 As Byte() = Build_TagesplanDelAllData()
            ' A failed delete returns Nothing without building any plan packet.
            If bPacket2 Is Nothing Then
                Return Nothing
            End If
            ' The delete packet is turned into hex text with ByteArrayToHexAscii, while the plan
            ' packets below are built byte by byte with hex0.
            Dim ResultData2 As String = CONSTS_FCTS.ByteArrayToHexAscii(bPacket2, False)
            Refs1.Append(ResultData2)
        End If

        WriteLogFile("Build_TagesplanArrayWriteData")
        ' TagesplanArray is a copy. If the caller's structure had no list yet, Count creates one
        ' only in this copy and returns 0.
        Dim zCount As Integer = TagesplanArray.Count()
        If zCount <> 0 Then
            ' IntArraysort1 holds list positions and IntArraysort2 holds plan numbers. Sorting
            ' with the numbers as keys carries the positions along with them.
            Dim IntArraysort1(0 To zCount - 1) As Integer
            Dim IntArraysort2(0 To zCount - 1) As Integer
            For n As Integer = 0 To zCount - 1
                ' Array.Sort is not stable, but Add keeps plan numbers unique, so the resulting
                ' order is fully determined.
                IntArraysort1(n) = n
                IntArraysort2(n) = TagesplanArray.Items(n).iTagesplanNr
            Next
            ' The index array is sorted by plan number, so packets go out in ascending number
            ' order whatever the order of Add.
            Array.Sort(IntArraysort2, IntArraysort1)
            ' The cap is applied after sorting, so only the highest numbers would be dropped. The
            ' 2-254 range admits at most 253 distinct plans anyway.
            If zCount > 253 Then zCount = 253

            Dim CountDevices As String
            Dim yCount, i, xi, xCount As Integer

            ' yCount counts the plans still waiting to be packed.
            yCount = zCount
            ' Up to 12 plans per packet at 13 bytes each (number plus 12 interval bytes), giving
            ' at most 1 + 12*13 = 157 data bytes. Example: 30 plans give packets of 12, 12 and 6.
            For zindex As Integer = 0 To zCount - 1 Step 12
                If yCount >= 12 Then
                    yCount = yCount - 12
                    xCount = 12
                    ' "0C" is the count byte for a full packet of 12. A partial packet writes its
                    ' own count.
                    CountDevices = "0C"
                Else
                    xCount = yCount
                    ' Example: 30 plans leave 6 for the last packet, whose count byte is written
                    ' as 06.
                    CountDevices = hex0(yCount, 2)
                End If

                Data = CountDevices
                ' Sorted positions zindex to zindex+xCount-1 go into this packet.
                For xindex As Integer = zindex To zindex + (xCount - 1)
                    i = IntArraysort1(xindex)
                    ' Each Items call unboxes a fresh copy, and all the fields read here come from
                    ' the same stored entry i.
                    xi = TagesplanArray.Items(i).iTagesplanNr
                    bData(0) = TagesplanArray.Items(i).bIntv0_0001
                    bData(1) = TagesplanArray.Items(i).bIntv1_0203
                    bData(2) = TagesplanArray.Items(i).bIntv2_0405
                    bData(3) = TagesplanArray.Items(i).bIntv3_0607
                    bData(4) = TagesplanArray.Items(i).bIntv4_0809
                    bData(5) = TagesplanArray.Items(i).bIntv5_1011
                    bData(6) = TagesplanArray.Items(i).bIntv6_1213
                    bData(7) = TagesplanArray.Items(i).bIntv7_1415
                    bData(8) = TagesplanArray.Items(i).bIntv8_1617
                    bData(9) = TagesplanArray.Items(i).bIntv9_1819
                    bData(10) = TagesplanArray.Items(i).bIntvA_2021
                    bData(11) = TagesplanArray.Items(i).bIntvB_2223
                    ' Each plan adds its number and then its twelve interval bytes, 13 bytes in
                    ' all.
                    Data &= CONSTS_FCTS.hex0(xi, 2)
                    For x As Integer = 0 To 11
                        Data &= CONSTS_FCTS.hex0(bData(x), 2)
                    Next
                Next
                ' For a full packet this is 1 + 12*13 = 157, which fits in the byte passed to
                ' Set_DataAddr.
                Dim xLen As Integer = Len(Data) \ 2
                dalbevio5.Set_DataAddr(CByte(xLen And &HFF))
                dalbevio5.Set_DataHexBuf(Data)
                If _RTI_AutoIncrPktCounter = True Then
                    _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
                End If
                ' The data of every chunk is logged in hex before the build.
                WriteLogFile("  Data = " & Data)
                If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "P4", _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, rdata) = False Then
                    ' A failure in any chunk discards all packets built so far, including the
                    ' delete-all packet. Counter increments already made stay.
                    Return Nothing
                End If
                xLen = Len(rdata)
                If xLen < 2 Then 'Command + Status
                    Return Nothing
                End If
                ' Each packet becomes hex text, and packets are separated by tabs. The final Split
                ' yields one array element per packet. With no plans and no delete requested, the
                ' function returns Nothing.
                If Refs1.Length > 0 Then
                    Refs1.Append(vbTab)
                End If
                Dim j As Integer = -1
                ' Each byte of rdata after the first becomes two hex digits.
                For k As Integer = 2 To xLen
                    j += 1
                    Dim xByte As Byte = CByte(Asc(Mid(rdata, k, 1)) And &HFF)
                    Refs1.Append(CONSTS_FCTS.hex0(xByte, 2))
                Next
            Next
        End If

        If Refs1.Length > 0 Then
            ' Split returns one element per packet, in the order they were built, with the
            ' delete-all packet first when it was requested.
            Return Split(Refs1.ToString, vbTab)
        End If
    End Function

    ''' <summary>
    ''' As Build_TagesplanDelData: no range check, a count of 01, then the number as one byte.
    ''' </summary>
    Public Function Build_WochenplanDelData(ByVal iWochenplanNr As Integer) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        WriteLogFile("Build_WochenplanDelData - iWochenplanNr = " & iWochenplanNr)
        Dim sData As String
        ' Two data bytes: the count 01 and the week plan number.
        sData = "01" & CONSTS_FCTS.hex0(iWochenplanNr, 2)
        dalbevio5.Set_DataAddr(2)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        ' The same shape as Build_TagesplanDelData, with command code M4.
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "M4", _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        Dim xLen As Integer = Len(rdata)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Mirrors Build_TagesplanDelAllData, with command code N4 and the same minimum timeout of 36
    ''' units.
    ''' </summary>
    Public Function Build_WochenplanDelAllData() As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        WriteLogFile("Build_WochenplanDelAllData")
        Dim ToV As Byte = CByte((30 * 60 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        dalbevio5.Set_DataAddr(0)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "N4", _RTI_pkt_counter, ToV, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        Dim xLen As Integer = Len(rdata)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' bTagPlan needs at least 10 bytes, in the same order as Set_TagPlan. The number must lie in
    ''' 2-254.
    ''' </summary>
    Public Function Build_WochenplanWriteData(ByVal iWochenplanNr As Integer, ByVal bTagPlan As Byte()) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""

        WriteLogFile("Build_WochenplanWriteData - iWochenplanNr = " & iWochenplanNr)
        ' The number is checked before any data is built. The bytes in bTagPlan are not checked.
        If iWochenplanNr < 2 OrElse iWochenplanNr > 254 Then
            Err.Raise(10001, , "Valid range for WochenplanNr: 2-254")
        End If
        Dim sData As String
        Dim i As Integer
        sData = "01"
        sData &= CONSTS_FCTS.hex0(iWochenplanNr, 2)
        ' Reads bTagPlan(0) to bTagPlan(9). A shorter array raises here, before the counter is
        ' advanced.
        For i = 0 To 9
            sData &= CONSTS_FCTS.hex0(bTagPlan(i), 2)
        Next
        ' 1 + 1 + 10 = 12 bytes.
        Dim xLen As Integer = Len(sData) \ 2
        dalbevio5.Set_DataAddr(CByte(xLen And &HFF))
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        ' K4 is the same command code the array builder uses for each chunk.
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "K4", _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        xLen = Len(rdata)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Follows Build_TagesplanArrayWriteData step by step, but with week plans, chunks of 16 and
    ''' command code K4.
    ''' </summary>
    Public Function Build_WochenplanArrayWriteData(ByVal WochenplanArray As WochenplanArrayStructure, ByVal DeleteAllWochenplanBefore As Boolean) As String()
        Dim Data As String = ""
        Dim rdata As String = ""
        Dim bData(0 To 9) As Byte
        Dim Refs1 As System.Text.StringBuilder = New System.Text.StringBuilder

        If DeleteAllWochenplanBefore = True Then
            ' A failed delete-all returns Nothing before any week-plan packet is built.
            Dim bPacket2 As Byte() = Build_WochenplanDelAllData()
            If bPacket2 Is Nothing Then
                Return Nothing
            End If
            Dim ResultData2 As String = CONSTS_FCTS.ByteArrayToHexAscii(bPacket2, False)
            Refs1.Append(ResultData2)
        End If

        WriteLogFile("Build_WochenplanArrayWriteData")
        ' As with day plans, an untouched structure counts as 0 here.
        Dim zCount As Integer = WochenplanArray.Count()
        If zCount <> 0 Then
            Dim IntArraysort1(0 To zCount - 1) As Integer
            Dim IntArraysort2(0 To zCount - 1) As Integer
            For n As Integer = 0 To zCount - 1
                IntArraysort1(n) = n
                IntArraysort2(n) = WochenplanArray.Items(n).iWochenplanNr
            Next
            ' Same ordering as day plans: ascending plan number, cap of 253 applied afterwards.
            Array.Sort(IntArraysort2, IntArraysort1)
            If zCount > 253 Then zCount = 253

            Dim CountDevices As String
            Dim yCount, i, xi, xCount As Integer

            yCount = zCount
            ' Up to 16 week plans per packet at 11 bytes each (number plus 10 day bytes), giving
            ' at most 1 + 16*11 = 177 data bytes. "10" is the count byte for 16.
            For zindex As Integer = 0 To zCount - 1 Step 16
                If yCount >= 16 Then
                    yCount = yCount - 16
                    xCount = 16
                    CountDevices = "10"
                Else
                    xCount = yCount
                    ' Example: 20 week plans give one full packet of 16 and a last packet with
                    ' count 04.
                    CountDevices = hex0(yCount, 2)
                End If

                Data = CountDevices
                ' Each plan adds its number and its ten day bytes, 11 bytes in all.
                For xindex As Integer = zindex To zindex + (xCount - 1)
                    i = IntArraysort1(xindex)
                    xi = WochenplanArray.Items(i).iWochenplanNr
                    bData(0) = WochenplanArray.Items(i).bTag0_Mo
                    bData(1) = WochenplanArray.Items(i).bTag1_Di
                    bData(2) = WochenplanArray.Items(i).bTag2_Mi
                    bData(3) = WochenplanArray.Items(i).bTag3_Do
                    bData(4) = WochenplanArray.Items(i).bTag4_Fr
                    bData(5) = WochenplanArray.Items(i).bTag5_Sa
                    bData(6) = WochenplanArray.Items(i).bTag6_So
                    bData(7) = WochenplanArray.Items(i).bTag7_S1
                    bData(8) = WochenplanArray.Items(i).bTag8_S2
                    bData(9) = WochenplanArray.Items(i).bTag9_S3
                    Data &= CONSTS_FCTS.hex0(xi, 2)
                    For x As Integer = 0 To 9
                        Data &= CONSTS_FCTS.hex0(bData(x), 2)
                    Next
                Next
                Dim xLen As Integer = Len(Data) \ 2
                dalbevio5.Set_DataAddr(CByte(xLen And &HFF))
                dalbevio5.Set_DataHexBuf(Data)
                If _RTI_AutoIncrPktCounter = True Then
                    _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
                End If
                WriteLogFile("  Data = " & Data)
                If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "K4", _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, rdata) = False Then
                    Return Nothing
                End If
                xLen = Len(rdata)
                If xLen < 2 Then 'Command + Status
                    Return Nothing
                End If
                ' Tabs go only between packets, never before the first one.
                If Refs1.Length > 0 Then
                    Refs1.Append(vbTab)
                End If
                Dim j As Integer = -1
                For k As Integer = 2 To xLen
                    j += 1
                    Dim xByte As Byte = CByte(Asc(Mid(rdata, k, 1)) And &HFF)
                    Refs1.Append(CONSTS_FCTS.hex0(xByte, 2))
                Next
            Next
        End If

        If Refs1.Length > 0 Then
            Return Split(Refs1.ToString, vbTab)
        End If
    End Function

    ''' <summary>
    ''' Private. Only Build_FerienArrayWriteData uses it, which is why every holiday write begins
    ''' with a delete.
    ''' </summary>
    Private Function Build_FerienDelAllData() As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        WriteLogFile("Build_FerienDelAllData")
        ' Timeout 40*50\50 = 40 units, or the larger stored value.
        Dim ToV As Byte = CByte((40 * 50 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        dalbevio5.Set_DataAddr(0)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        ' Command code X4, and the packet carries no data.
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "X4", _RTI_pkt_counter, ToV, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        Dim xLen As Integer = Len(rdata)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Returns the delete packet followed by the holiday packets, each as hex text.
    ''' </summary>
    Public Function Build_FerienArrayWriteData(ByVal FerienArray As FerienArrayStructure) As String()
        Dim Data As String = ""
        Dim rdata As String = ""
        Dim Refs1 As System.Text.StringBuilder = New System.Text.StringBuilder

        ' A holiday write always starts with delete-all, so the device table is replaced as a
        ' whole. An empty array yields only the delete packet.
        Dim bPacket2 As Byte() = Build_FerienDelAllData()
        ' No holiday packet is built when the delete fails.
        If bPacket2 Is Nothing Then
            Return Nothing
        End If
        Dim ResultData2 As String = CONSTS_FCTS.ByteArrayToHexAscii(bPacket2, False)
        Refs1.Append(ResultData2)

        WriteLogFile("Build_FerienArrayWriteData")
        Dim zCount As Integer = FerienArray.Count()
        If zCount <> 0 Then
            Dim IntArraysort1(0 To zCount - 1) As Integer
            ' Start dates are the sort keys. Array.Sort is not stable, so holidays with the same
            ' start date may come out in any order relative to each other.
            Dim DateArraysort1(0 To zCount - 1) As Date
            For n As Integer = 0 To zCount - 1
                DateArraysort1(n) = FerienArray.Items(n).dtFerienBeginn
                IntArraysort1(n) = n
            Next
            ' Holidays are ordered by start date before packing.
            Array.Sort(DateArraysort1, IntArraysort1)
            ' The cap of 256 keeps the one-byte entry index within 0-255.
            If zCount > 256 Then zCount = 256

            Dim CountDevices As String
            Dim yCount, i, xCount As Integer

            yCount = zCount
            ' Up to 22 entries per packet at 8 bytes each: index, 3-byte begin, 3-byte end, level.
            ' That gives at most 1 + 22*8 = 177 data bytes, and "16" is the count byte for 22.
            For zindex As Integer = 0 To zCount - 1 Step 22
                If yCount >= 22 Then
                    yCount = yCount - 22
                    xCount = 22
                    CountDevices = "16"
                Else
                    xCount = yCount
                    ' Example: 50 holidays give packets of 22, 22 and 6.
                    CountDevices = hex0(yCount, 2)
                End If

                Data = CountDevices
                For xindex As Integer = zindex To zindex + (xCount - 1)
                    i = IntArraysort1(xindex)
                    Dim dtB As Date = FerienArray.Items(i).dtFerienBeginn
                    Dim dtE As Date = FerienArray.Items(i).dtFerienEnde
                    Dim xLevel As Integer = FerienArray.Items(i).iFerienLevel
                    ' Begin and end are each written as 6 hex digits, that is 3 bytes, through
                    ' Set_DateTimeM5_1970 and hex0LoHi.
                    Dim dtBs As String = CONSTS_FCTS.hex0LoHi(CONSTS_FCTS.Set_DateTimeM5_1970(dtB), 6)
                    Dim dtEs As String = CONSTS_FCTS.hex0LoHi(CONSTS_FCTS.Set_DateTimeM5_1970(dtE), 6)
                    ' The index written is the position in date order and keeps counting across
                    ' packets. The second packet starts at &H16, not 0.
                    Data &= CONSTS_FCTS.hex0(xindex, 2) & dtBs & dtEs & CONSTS_FCTS.hex0(xLevel, 2)
                Next
                Dim xLen As Integer = Len(Data) \ 2
                dalbevio5.Set_DataAddr(CByte(xLen And &HFF))
                dalbevio5.Set_DataHexBuf(Data)
                If _RTI_AutoIncrPktCounter = True Then
                    _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
                End If
                WriteLogFile("  Data = " & Data)
                ' Command code U4. The delete packet cleared the stored timeout, so these packets
                ' pass 0.
                If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "U4", _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, rdata) = False Then
                    Return Nothing
                End If
                xLen = Len(rdata)
                If xLen < 2 Then
                    Return Nothing
                End If
                If Refs1.Length > 0 Then
                    Refs1.Append(vbTab)
                End If
                Dim j As Integer = -1
                For k As Integer = 2 To xLen
                    j += 1
                    Dim xByte As Byte = CByte(Asc(Mid(rdata, k, 1)) And &HFF)
                    Refs1.Append(CONSTS_FCTS.hex0(xByte, 2))
                Next
            Next
        End If

        If Refs1.Length > 0 Then
            Return Split(Refs1.ToString, vbTab)
        End If
    End Function

    ''' <summary>
    ''' Builds a single card read packet with command code IA from three parameter bytes and a
    ''' 16-byte key.
    ''' </summary>
    Public Function Build_TransponderReadData(ByVal bReadTime As Byte, ByVal bKeyUse As Byte, ByVal bAppUse As Byte, ByVal bKey16 As Byte()) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""

        ' The key is masked in the log, and only the three parameter bytes are shown.
        WriteLogFile("Build_TransponderReadData - bReadTime = 0x" & CONSTS_FCTS.hex0(bReadTime, 2) & " - bKeyUse = 0x" & CONSTS_FCTS.hex0(bKeyUse, 2) & " - bAppUse = 0x" & CONSTS_FCTS.hex0(bAppUse, 2) & " - bKey16 = ***")

        ' Timeout 60*60\50 = 72 units for the card commands, or the larger stored value. It is
        ' consumed by this packet.
        Dim ToV As Byte = CByte((60 * 60 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        Dim sData As String
        ' Layout: read time, key use, app use, then the key, in that order.
        sData = CONSTS_FCTS.hex0(bReadTime, 2)
        sData &= CONSTS_FCTS.hex0(bKeyUse, 2)
        sData &= CONSTS_FCTS.hex0(bAppUse, 2)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bKey16, False)
        ' 1 + 1 + 1 + 16 = 19, so bKey16 must be exactly 16 bytes.
        Dim xLen As Byte = CByte((sData.Length \ 2) And &HFF)
        ' The stored timeout was already cleared above, so a call that raises here has still used
        ' up a caller-set timeout.
        If xLen <> 19 Then
            Err.Raise(10003, , "Valid data length for GETMIFARETRSP is 19 and not " & xLen)
        End If
        ' The literal 19 equals xLen once the check has passed.
        dalbevio5.Set_DataAddr(19)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "IA", _RTI_pkt_counter, ToV, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        Dim xToCheck As Integer = Len(rdata)
        If xToCheck < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Builds a file read packet with command code JA from separate fields. The overload below
    ''' takes the same 49 bytes as one block.
    ''' </summary>
    Public Function Build_TransponderFileReadData(ByVal bAID3 As Byte(), ByVal bFileNr As Byte, ByVal iFileOfs As Integer, ByVal bBytesToRead As Byte, ByVal bTTyp As Byte, ByVal lTUid As Long, ByVal bKeyUse As Byte, ByVal bKeyNr As Byte, ByVal bKey16 As Byte(), ByVal bAes16 As Byte()) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim data As String = ""

        ' An empty text runs only the guard in WriteLogFile. The detailed line is built only when
        ' logging is on.
        WriteLogFile("")
        ' The log line lists file, offset, count, type, id and key selectors, but no key material.
        If LogDllData = True Then
            WriteLogFile("Build_TransponderFileReadData" & _
                         " - bFileNr = 0x" & CONSTS_FCTS.hex0(bFileNr, 2) & _
                         " - bFileOfs = 0x" & CONSTS_FCTS.hex0(iFileOfs, 4) & _
                         " - bBytesToRead = 0x" & CONSTS_FCTS.hex0(bBytesToRead, 2) & _
                         " - TTypSNr = " & CONSTS_FCTS.hex0(bTTyp, 2) & "." & CONSTS_FCTS.hex0(lTUid, 14) & _
                         " - bKeyUse = 0x" & CONSTS_FCTS.hex0(bKeyUse, 2) & _
                         " - bKeyNr = 0x" & CONSTS_FCTS.hex0(bKeyNr, 2))
        End If
        
        Dim ToV As Byte = CByte((60 * 60 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        Dim sData As String
        ' Only the total length is checked below. Each array must therefore have its stated size
        ' for the fields to line up: 3 bytes for bAID3 and 16 bytes each for bKey16 and bAes16.
        sData = CONSTS_FCTS.ByteArrayToHexAscii(bAID3, False)
        sData &= CONSTS_FCTS.hex0(bFileNr, 2)
        ' The offset is written with hex0LoHi at width 4, two bytes, while the logged form above
        ' uses hex0.
        sData &= CONSTS_FCTS.hex0LoHi(iFileOfs, 4)
        sData &= CONSTS_FCTS.hex0(bBytesToRead, 2)
        sData &= CONSTS_FCTS.hex0(bTTyp, 2)
        ' The id is written as 14 hex digits, that is 7 bytes.
        sData &= CONSTS_FCTS.hex0(lTUid, 14)
        sData &= CONSTS_FCTS.hex0(bKeyUse, 2)
        sData &= CONSTS_FCTS.hex0(bKeyNr, 2)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bKey16, False)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bAes16, False)
        ' 49 = AID 3 + file 1 + offset 2 + count 1 + type 1 + id 7 + key use 1 + key number 1 +
        ' key 16 + AES 16.
        Dim xLen As Byte = CByte((sData.Length \ 2) And &HFF)
        If xLen <> 49 Then
            Err.Raise(10003, , "Valid data length for GETDESFIREFILEDATA is 49 and not " & xLen)
        End If
        If LogDllData = True Then
            ' The first 34 characters are the first 17 bytes, from AID through key number. The key
            ' and AES block fill bytes 18 to 49, characters 35 to 98, and are replaced by ***. Mid
            ' from 99 is empty for a read.
            WriteLogFile("  Data = " & Left(sData, 34) & "***" & Mid(sData, 99))
        End If
        ' xLen is 49 at this point.
        dalbevio5.Set_DataAddr(xLen)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "JA", _RTI_pkt_counter, ToV, _RTI_pkt_type, data) = False Then
            Return bPacket
        End If
        Dim xToCheck As Integer = Len(data)
        If xToCheck < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(data, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Takes the already assembled 49-byte block laid out as in the overload above.
    ''' </summary>
    Public Function Build_TransponderFileReadData(ByVal bFileReadData As Byte()) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim data As String = ""

        ' Logs only the name. The block content is logged, masked, after the length check.
        WriteLogFile("Build_TransponderFileReadData")

        Dim ToV As Byte = CByte((60 * 60 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        Dim sData As String
        sData = CONSTS_FCTS.ByteArrayToHexAscii(bFileReadData, False)
        Dim xLen As Byte = CByte((sData.Length \ 2) And &HFF)
        If xLen <> 49 Then
            Err.Raise(10003, , "Valid data length for GETDESFIREFILEDATA is 49 and not " & xLen)
        End If
        ' Unlike in the field overload, this data line is built whether or not logging is on.
        ' WriteLogFile writes it only when logging is on.
        WriteLogFile("  Data = " & Left(sData, 34) & "***" & Mid(sData, 99))
        dalbevio5.Set_DataAddr(xLen)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "JA", _RTI_pkt_counter, ToV, _RTI_pkt_type, data) = False Then
            Return bPacket
        End If
        Dim xToCheck As Integer = Len(data)
        If xToCheck < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(data, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Builds a file write packet with command code KA: the same 49-byte header as the read,
    ''' followed by the file data.
    ''' </summary>
    Public Function Build_TransponderFileWriteData(ByVal bAID3 As Byte(), ByVal bFileNr As Byte, ByVal iFileOfs As Integer, ByVal bBytesToWrite As Byte, ByVal bTTyp As Byte, ByVal lTUid As Long, ByVal bKeyUse As Byte, ByVal bKeyNr As Byte, ByVal bKey16 As Byte(), ByVal bAes16 As Byte(), ByVal bFileWriteData As Byte()) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim data As String = ""

        WriteLogFile("")
        If LogDllData = True Then
            WriteLogFile("Build_TransponderFileWriteData" & _
                         " - bFileNr = 0x" & CONSTS_FCTS.hex0(bFileNr, 2) & _
                         " - bFileOfs = 0x" & CONSTS_FCTS.hex0(iFileOfs, 4) & _
                         " - bBytesToWrite = 0x" & CONSTS_FCTS.hex0(bBytesToWrite, 2) & _
                         " - TTypSNr = " & CONSTS_FCTS.hex0(bTTyp, 2) & "." & CONSTS_FCTS.hex0(lTUid, 14) & _
                         " - bKeyUse = 0x" & CONSTS_FCTS.hex0(bKeyUse, 2) & _
                         " - bKeyNr = 0x" & CONSTS_FCTS.hex0(bKeyNr, 2))
        End If
        Dim ToV As Byte = CByte((60 * 60 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        Dim sData As String
        sData = CONSTS_FCTS.ByteArrayToHexAscii(bAID3, False)
        sData &= CONSTS_FCTS.hex0(bFileNr, 2)
        sData &= CONSTS_FCTS.hex0LoHi(iFileOfs, 4)
        sData &= CONSTS_FCTS.hex0(bBytesToWrite, 2)
        sData &= CONSTS_FCTS.hex0(bTTyp, 2)
        sData &= CONSTS_FCTS.hex0(lTUid, 14)
        sData &= CONSTS_FCTS.hex0(bKeyUse, 2)
        sData &= CONSTS_FCTS.hex0(bKeyNr, 2)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bKey16, False)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bAes16, False)
        ' The file data comes last, after the masked key block.
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bFileWriteData, False)
        ' xLen is the byte count modulo 256, so 49 + bBytesToWrite must stay at most 255. That
        ' limits bBytesToWrite to 206, and larger values raise at the second check. bFileWriteData
        ' must be exactly bBytesToWrite bytes.
        Dim xLen As Byte = CByte((sData.Length \ 2) And &HFF)
        ' At least one data byte is required, because the 49 header bytes alone give 49 and raise.
        If xLen < 50 Then
            Err.Raise(10003, , "Valid data length for SETDESFIREFILEDATA is >49 and not " & xLen)
        End If
        ' Example: bBytesToWrite = 10 expects 59 bytes, so bFileWriteData must be exactly 10 bytes
        ' long.
        Dim xLen2 As Integer = 49 + bBytesToWrite
        If xLen <> xLen2 Then
            Err.Raise(10003, , "Valid data length for SETDESFIREFILEDATA is " & xLen2 & " and not " & xLen)
        End If
        If LogDllData = True Then
            ' For a write, Mid from character 99 shows the file data, while the key block stays
            ' masked.
            WriteLogFile("  Data = " & Left(sData, 34) & "***" & Mid(sData, 99))
        End If
        dalbevio5.Set_DataAddr(xLen)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "KA", _RTI_pkt_counter, ToV, _RTI_pkt_type, data) = False Then
            Return bPacket
        End If
        Dim xToCheck As Integer = Len(data)
        If xToCheck < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(data, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Takes the already assembled header and data as one block, with command code KA.
    ''' </summary>
    Public Function Build_TransponderFileWriteData(ByVal bFileWriteData As Byte()) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim data As String = ""

        WriteLogFile("Build_TransponderFileWriteData")

        Dim ToV As Byte = CByte((60 * 60 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        Dim sData As String
        sData = CONSTS_FCTS.ByteArrayToHexAscii(bFileWriteData, False)
        Dim xLen As Byte = CByte((sData.Length \ 2) And &HFF)
        ' This overload checks only the lower bound. The byte count is still taken modulo 256.
        If xLen < 50 Then
            Err.Raise(10003, , "Valid data length for SETDESFIREFILEDATA is >49 and not " & xLen)
        End If
        ' Logged with the same mask as the field overload: the first 17 bytes are shown, the key
        ' block is hidden, and the file data is shown.
        WriteLogFile("  Data = " & Left(sData, 34) & "***" & Mid(sData, 99))
        dalbevio5.Set_DataAddr(xLen)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "KA", _RTI_pkt_counter, ToV, _RTI_pkt_type, data) = False Then
            Return bPacket
        End If
        Dim xToCheck As Integer = Len(data)
        If xToCheck < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(data, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Builds a sector read packet with command code PA. Here the key is 6 bytes and the AID 2
    ''' bytes.
    ''' </summary>
    Public Function Build_TransponderSectorReadData(ByVal bSectorNr As Byte, ByVal bAID2 As Byte(), ByVal bFileNr As Byte, ByVal bBlockOfs As Byte, ByVal bBlocksToRead As Byte, ByVal bTTyp As Byte, ByVal lTUid As Long, ByVal bKeyUse As Byte, ByVal bUseKeyB As Byte, ByVal bKey6 As Byte(), ByVal bAes16 As Byte()) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim data As String = ""

        WriteLogFile("")
        If LogDllData = True Then
            WriteLogFile("Build_TransponderSectorReadData" & _
                         " - bSectorNr = 0x" & CONSTS_FCTS.hex0(bSectorNr, 2) & _
                         " - bBlocksToRead = 0x" & CONSTS_FCTS.hex0(bBlocksToRead, 2) & _
                         " - TTypSNr = " & CONSTS_FCTS.hex0(bTTyp, 2) & "." & CONSTS_FCTS.hex0(lTUid, 14) & _
                         " - bKeyUse = 0x" & CONSTS_FCTS.hex0(bKeyUse, 2))
        End If
        Dim ToV As Byte = CByte((60 * 60 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        Dim sData As String
        ' Layout: sector, AID, file, block offset, block count, type, id, key use, key B flag,
        ' key, then AES.
        sData = CONSTS_FCTS.hex0(bSectorNr, 2)
        Dim i As Integer
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bAID2, False)
        sData &= CONSTS_FCTS.hex0(bFileNr, 2)
        sData &= CONSTS_FCTS.hex0(bBlockOfs, 2)
        sData &= CONSTS_FCTS.hex0(bBlocksToRead, 2)
        sData &= CONSTS_FCTS.hex0(bTTyp, 2)
        sData &= CONSTS_FCTS.hex0(lTUid, 14)
        sData &= CONSTS_FCTS.hex0(bKeyUse, 2)
        sData &= CONSTS_FCTS.hex0(bUseKeyB, 2)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bKey6, False)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bAes16, False)
        ' 38 = sector 1 + AID 2 + file 1 + block offset 1 + block count 1 + type 1 + id 7 + key
        ' use 1 + key B flag 1 + key 6 + AES 16.
        Dim xLen As Byte = CByte((sData.Length \ 2) And &HFF)
        If xLen <> 38 Then
            Err.Raise(10003, , "Valid data length for GETCLASSICSECTORDATA is 38 and not " & xLen)
        End If
        If LogDllData = True Then
            ' The first 32 characters are the first 16 bytes, from sector through key B flag. The
            ' key and AES, bytes 17 to 38, are hidden. Mid from 77 is empty for a read.
            WriteLogFile("  Data = " & Left(sData, 32) & "***" & Mid(sData, 77))
        End If
        dalbevio5.Set_DataAddr(xLen)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "PA", _RTI_pkt_counter, ToV, _RTI_pkt_type, data) = False Then
            Return bPacket
        End If
        Dim xToCheck As Integer = Len(data)
        If xToCheck < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(data, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' A sector write with command code LA: the 38-byte header of the sector read, followed by the
    ''' block data.
    ''' </summary>
    Public Function Build_TransponderSectorWriteData(ByVal bSectorNr As Byte, ByVal bAID2 As Byte(), ByVal bFileNr As Byte, ByVal bBlockOfs As Byte, ByVal bBlocksToWrite As Byte, ByVal bTTyp As Byte, ByVal lTUid As Long, ByVal bKeyUse As Byte, ByVal bUseKeyB As Byte, ByVal bKey6 As Byte(), ByVal bAes16 As Byte(), ByVal bSectorWriteData As Byte()) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim data As String = ""

        WriteLogFile("")
        If LogDllData = True Then
            WriteLogFile("Build_TransponderSectorWriteData" & _
                         " - bSectorNr = 0x" & CONSTS_FCTS.hex0(bSectorNr, 2) & _
                         " - bBlocksToRead = 0x" & CONSTS_FCTS.hex0(bBlocksToWrite, 2) & _
                         " - TTypSNr = " & CONSTS_FCTS.hex0(bTTyp, 2) & "." & CONSTS_FCTS.hex0(lTUid, 14) & _
                         " - bKeyUse = 0x" & CONSTS_FCTS.hex0(bKeyUse, 2))
        End If

        Dim ToV As Byte = CByte((60 * 60 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        Dim sData As String
        sData = CONSTS_FCTS.hex0(bSectorNr, 2)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bAID2, False)
        sData &= CONSTS_FCTS.hex0(bFileNr, 2)
        sData &= CONSTS_FCTS.hex0(bBlockOfs, 2)
        sData &= CONSTS_FCTS.hex0(bBlocksToWrite, 2)
        sData &= CONSTS_FCTS.hex0(bTTyp, 2)
        sData &= CONSTS_FCTS.hex0(lTUid, 14)
        sData &= CONSTS_FCTS.hex0(bKeyUse, 2)
        sData &= CONSTS_FCTS.hex0(bUseKeyB, 2)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bKey6, False)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bAes16, False)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bSectorWriteData, False)
        Dim xLen As Byte = CByte((sData.Length \ 2) And &HFF)
        ' At least one data byte must follow the 38-byte header.
        If xLen < 39 Then
            Err.Raise(10003, , "Valid data length for SETCLASSICSECTORDATA is >38 and not " & xLen)
        End If
        ' Each block is 16 bytes, and xLen is modulo 256. That makes 13 the largest block count
        ' (38 + 208 = 246). With 14 blocks the 262 bytes read as 6 and raise.
        Dim xLen2 As Integer = 38 + bBlocksToWrite * 16
        ' Example: 2 blocks expect 38 + 32 = 70 bytes, so bSectorWriteData must be 32 bytes.
        If xLen <> xLen2 Then
            Err.Raise(10003, , "Valid data length for SETCLASSICSECTORDATA is " & xLen2 & " and not " & xLen)
        End If
        If LogDllData = True Then
            ' For a write, Mid from 77 shows the block data.
            WriteLogFile("  Data = " & Left(sData, 32) & "***" & Mid(sData, 77))
        End If
        dalbevio5.Set_DataAddr(xLen)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "LA", _RTI_pkt_counter, ToV, _RTI_pkt_type, data) = False Then
            Return bPacket
        End If
        Dim xToCheck As Integer = Len(data)
        If xToCheck < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(data, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Does not log and does not run the guard. The checksum comes straight from
    ''' dalbevio5.CRC16_DataOnTrsp.
    ''' </summary>
    Public Function CRC16_DataOnTransponder(ByVal bData As Byte()) As Short
        Return dalbevio5.CRC16_DataOnTrsp(bData)
    End Function

    ''' <summary>
    ''' Command code X6. CryptoType and PiccKey are optional, and PiccKey is only read when
    ''' CryptoType is above 0.
    ''' </summary>
    Public Function Build_Transponder_B8_CreateObjectApp(ByVal bTTyp As Byte, ByVal lTUid As Long, ByVal bAID3 As Byte(), Optional ByVal CryptoType As Byte = 0, Optional ByVal PiccKey As Byte() = Nothing) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim data As String = ""

        WriteLogFile("Build_Transponder_B8_CreateObjectApp - bTTyp = 0x" & CONSTS_FCTS.hex0(bTTyp, 2) & " - lTUid = 0x" & CONSTS_FCTS.hex0(lTUid, 14) & " - bAID3 = " & CONSTS_FCTS.ByteArrayToHexAscii(bAID3, True))

        ' A minimum timeout of 40 units, the same as for the other object commands below.
        Dim ToV As Byte = CByte((40 * 50 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        Dim sData As String
        sData = CONSTS_FCTS.hex0(bTTyp, 2)
        sData &= CONSTS_FCTS.hex0(lTUid, 14)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bAID3, False)

        If CryptoType > 0 Then
            sData &= CONSTS_FCTS.hex0(CryptoType, 2)
            sData &= CONSTS_FCTS.ByteArrayToHexAscii(PiccKey, False)
        End If

        Dim xLen As Byte = CByte((sData.Length \ 2) And &HFF)
        ' 11 = type 1 + id 7 + AID 3. With CryptoType above 0, its byte plus PiccKey must reach
        ' 36, so PiccKey is 24 bytes. With CryptoType 0, PiccKey is ignored.
        If xLen <> 11 And xLen <> 36 Then
            Err.Raise(10003, , "Valid data length for CREATEOBJECTAPP is 11 or 36 and not " & xLen)
        End If
        dalbevio5.Set_DataAddr(xLen)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "X6", _RTI_pkt_counter, ToV, _RTI_pkt_type, data) = False Then
            Return bPacket
        End If
        Dim xToCheck As Integer = Len(data)
        If xToCheck < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(data, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Command code Y6. All inputs are logged except the classic key.
    ''' </summary>
    Public Function Build_Transponder_B9_CreateObjectFile(ByVal bTTyp As Byte, ByVal lTUid As Long, ByVal bAID3 As Byte(), ByVal bFileNr As Byte, ByVal iDataLen As Integer, ByVal bSectorNrClassic As Byte, ByVal bKeyUseClassic As Byte, ByVal bKeyClassic6 As Byte()) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim data As String = ""

        WriteLogFile("Build_Transponder_B9_CreateObjectFile - bTTyp = 0x" & CONSTS_FCTS.hex0(bTTyp, 2) & " - lTUid = 0x" & CONSTS_FCTS.hex0(lTUid, 14) & " - bAID3 = " & CONSTS_FCTS.ByteArrayToHexAscii(bAID3, True) & " - bFileNr = " & bFileNr & " - iDataLen = " & iDataLen & " - bSectorNrClassic = " & bSectorNrClassic & " - bKeyUseClassic = 0x" & CONSTS_FCTS.hex0(bKeyUseClassic, 2) & " - bKeyClassic6 = ***")

        Dim ToV As Byte = CByte((40 * 50 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        Dim sData As String
        sData = CONSTS_FCTS.hex0(bTTyp, 2)
        sData &= CONSTS_FCTS.hex0(lTUid, 14)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bAID3, False)
        sData &= CONSTS_FCTS.hex0(bFileNr, 2)
        ' The data length is written with hex0LoHi at width 4, two bytes.
        sData &= CONSTS_FCTS.hex0LoHi(iDataLen, 4)
        sData &= CONSTS_FCTS.hex0(bSectorNrClassic, 2)
        sData &= CONSTS_FCTS.hex0(bKeyUseClassic, 2)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bKeyClassic6, False)
        ' 22 = type 1 + id 7 + AID 3 + file 1 + length 2 + sector 1 + key use 1 + key 6.
        Dim xLen As Byte = CByte((sData.Length \ 2) And &HFF)
        If xLen <> 22 Then
            Err.Raise(10003, , "Valid data length for CREATEOBJECTFILE is 22 and not " & xLen)
        End If
        dalbevio5.Set_DataAddr(xLen)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "Y6", _RTI_pkt_counter, ToV, _RTI_pkt_type, data) = False Then
            Return bPacket
        End If
        Dim xToCheck As Integer = Len(data)
        If xToCheck < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(data, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Command code QA. The four size and settings values are each two bytes through hex0LoHi, and
    ''' the 24-byte key is masked in the log.
    ''' </summary>
    Public Function Build_Transponder_F1_CreateDesfireFile(ByVal bTTyp As Byte, ByVal lTUid As Long, ByVal bAID3 As Byte(), ByVal bFileNr As Byte, ByVal bFileType As Byte, ByVal iFileSize As Integer, ByVal iFileRecSize As Integer, ByVal iFileMaxRecords As Integer, ByVal iFileAccessSettings As Integer, ByVal bAMKPara As Byte, ByVal bAMK24 As Byte()) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim data As String = ""

        WriteLogFile("Build_Transponder_F1_CreateDesfireFile - bTTyp = 0x" & CONSTS_FCTS.hex0(bTTyp, 2) & " - lTUid = 0x" & CONSTS_FCTS.hex0(lTUid, 14) & " - bAID3 = " & CONSTS_FCTS.ByteArrayToHexAscii(bAID3, True) & " - bFileNr = " & bFileNr & " - bFileType = " & bFileType & " - iFileSize = " & iFileSize & " - iFileRecSize = " & iFileRecSize & " - iFileMaxRecords = " & iFileMaxRecords & " - iFileAccessSettings = 0x" & CONSTS_FCTS.hex0(iFileAccessSettings, 4) & " -  bAMKPara = 0x" & CONSTS_FCTS.hex0(bAMKPara, 2) & " - bAMK24 = ***")

        Dim ToV As Byte = CByte((40 * 50 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        Dim sData As String
        sData = CONSTS_FCTS.hex0(bTTyp, 2)
        sData &= CONSTS_FCTS.hex0(lTUid, 14)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bAID3, False)
        sData &= CONSTS_FCTS.hex0(bFileNr, 2)
        sData &= CONSTS_FCTS.hex0(bFileType, 2)
        sData &= CONSTS_FCTS.hex0LoHi(iFileSize, 4)
        sData &= CONSTS_FCTS.hex0LoHi(iFileRecSize, 4)
        sData &= CONSTS_FCTS.hex0LoHi(iFileMaxRecords, 4)
        sData &= CONSTS_FCTS.hex0LoHi(iFileAccessSettings, 4)
        sData &= CONSTS_FCTS.hex0(bAMKPara, 2)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bAMK24, False)
        ' 46 = type 1 + id 7 + AID 3 + file 1 + file type 1 + four 2-byte values + AMK parameter 1
        ' + bAMK24 24.
        Dim xLen As Byte = CByte((sData.Length \ 2) And &HFF)

        If xLen <> 46 Then
            Err.Raise(10003, , "Valid data length for CREATEDESFIREFILE is 46 and not " & xLen)
        End If
        dalbevio5.Set_DataAddr(xLen)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "QA", _RTI_pkt_counter, ToV, _RTI_pkt_type, data) = False Then
            Return bPacket
        End If
        Dim xToCheck As Integer = Len(data)
        If xToCheck < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(data, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Command code SA with a minimum timeout of 40 units. bPicc24 must be 24 bytes for the length
    ''' check to pass.
    ''' </summary>
    Public Function Build_Transponder_F3_FormatDesfire(ByVal bTTyp As Byte, ByVal lTUid As Long, ByVal bCommMode As Byte, ByVal bPicc24 As Byte()) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim data As String = ""

        WriteLogFile("Build_Transponder_F3_FormatDesfire - bTTyp = 0x" & CONSTS_FCTS.hex0(bTTyp, 2) & " - lTUid = 0x" & CONSTS_FCTS.hex0(lTUid, 14) & " - bCommMode = 0x" & CONSTS_FCTS.hex0(bCommMode, 2) & " - bPicc24 = ***")

        Dim ToV As Byte = CByte((40 * 50 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        Dim sData As String
        sData = CONSTS_FCTS.hex0(bTTyp, 2)
        sData &= CONSTS_FCTS.hex0(lTUid, 14)
        sData &= CONSTS_FCTS.hex0(bCommMode, 2)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bPicc24, False)
        ' 33 = type 1 + id 7 + mode 1 + bPicc24 24.
        Dim xLen As Byte = CByte((sData.Length \ 2) And &HFF)
        If xLen <> 33 Then
            Err.Raise(10003, , "Valid data length for FORMATDESFIRE is 33 and not " & xLen)
        End If
        dalbevio5.Set_DataAddr(xLen)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "SA", _RTI_pkt_counter, ToV, _RTI_pkt_type, data) = False Then
            Return bPacket
        End If
        Dim xToCheck As Integer = Len(data)
        If xToCheck < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(data, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Command code WA. bKey1 and bKey2 are single bytes and are logged in full.
    ''' </summary>
    Public Function Build_Transponder_F7_CreateDesfireApp(ByVal bTTyp As Byte, ByVal lTUid As Long, ByVal bAID3 As Byte(), ByVal bKey1 As Byte, ByVal bKey2 As Byte) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim data As String = ""

        WriteLogFile("Build_Transponder_F7_CreateDesfireApp - bTTyp = 0x" & CONSTS_FCTS.hex0(bTTyp, 2) & " - lTUid = 0x" & CONSTS_FCTS.hex0(lTUid, 14) & " - bAID3 = " & CONSTS_FCTS.ByteArrayToHexAscii(bAID3, True) & " - bKey1 = 0x" & CONSTS_FCTS.hex0(bKey1, 2) & " - bKey2 = 0x" & CONSTS_FCTS.hex0(bKey2, 2))

        Dim ToV As Byte = CByte((40 * 50 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        Dim sData As String
        sData = CONSTS_FCTS.hex0(bTTyp, 2)
        sData &= CONSTS_FCTS.hex0(lTUid, 14)
        sData &= CONSTS_FCTS.ByteArrayToHexAscii(bAID3, False)
        sData &= CONSTS_FCTS.hex0(bKey1, 2)
        sData &= CONSTS_FCTS.hex0(bKey2, 2)
        ' 13 = type 1 + id 7 + AID 3 + two key bytes.
        Dim xLen As Byte = CByte((sData.Length \ 2) And &HFF)
        If xLen <> 13 Then
            Err.Raise(10003, , "Valid data length for CREATEDESFIREAPP is 13 and not " & xLen)
        End If
        dalbevio5.Set_DataAddr(xLen)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "WA", _RTI_pkt_counter, ToV, _RTI_pkt_type, data) = False Then
            Return bPacket
        End If
        Dim xToCheck As Integer = Len(data)
        If xToCheck < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(data, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Command code [4 with no data bytes.
    ''' </summary>
    Public Function Build_EreignisseReadData() As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        WriteLogFile("Build_EreignisseReadData")

        dalbevio5.Set_DataAddr(0)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "[4", _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        Dim xLen As Integer = Len(rdata)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Read commands without caller data. Only the listed commands are accepted, and any other
    ''' raises error 5.
    ''' </summary>
    Public Function Build_DeviceRequestReadData(ByVal bCommand As Byte) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        Dim xData As String = ""
        WriteLogFile("Build_DeviceRequestReadData - bCommand = 0x" & CONSTS_FCTS.hex0(bCommand, 2) & " (" & CONSTS_FCTS.DC_CommandDesc(bCommand) & ")")
        Dim sCmd2 As String
        Dim bDataLen As Byte = 0
        ' Each accepted command byte maps to the code passed to Build_CommandData. Most codes are
        ' two characters, but a few are one.
        Select Case bCommand

            Case &H51 : sCmd2 = "Q" 'GETDEVICEID
            Case &H55 : sCmd2 = "U" 'GETREQUESTDATA
            Case &H84 : sCmd2 = "D4" 'GETHOLIDAYDATA
            Case &H9F : sCmd2 = "_4" 'GETLOGABO

            Case &HA2 : sCmd2 = "B6" 'GETTIMEANDDATE
            Case &HA5 : sCmd2 = "E6" 'GETTIMEZONEDATA
            Case &HA6 : sCmd2 = "F6" 'CLEARLOGDATA
            Case &HAE : sCmd2 = "N6" 'GETTIMEPROVIDERDATA
            Case &HB0 : sCmd2 = "P6" 'GETDEVICECONFIG
            ' GETBATTERYDATA is the one read here that sends data, a fixed byte 01. The write
            ' variant lets the caller choose that byte.
            Case &HB1 : sCmd2 = "Q6" : xData = "01" : bDataLen = 1 'GETBATTERYDATA
            Case &HBB : sCmd2 = "[6" 'GETMIFARECONFIG
            Case &HE2 : sCmd2 = "BA" 'GETDESFIRERTTI
            Case &HE8 : sCmd2 = "HA" 'GETCLASSICRTTI
            Case &HF6 : sCmd2 = "VA" 'GETSTATISTICREQUEST
            Case &HF9 : sCmd2 = "YA" 'GETDEFAULTREADER

            ' Err.Raise throws, so an unlisted command never reaches the counter or
            ' Build_CommandData.
            Case Else : sCmd2 = "" : Err.Raise(&H5, , "Command: 0x" & CONSTS_FCTS.hex0(bCommand, 2) & " is not allowed for read (without parameters).!")
        End Select

        ' 0 for every command except GETBATTERYDATA, which sends one byte.
        dalbevio5.Set_DataAddr(bDataLen)
        dalbevio5.Set_DataHexBuf(xData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, sCmd2, _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        Dim xLen As Integer = Len(rdata)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Goes through the full write path. It therefore logs, advances the counter, uses the stored
    ''' timeout like any OPENDOOR request and clears it afterwards.
    ''' </summary>
    Public Function Build_DeviceOpenDoorData() As Byte()
        ' OPENDOOR requires exactly one data byte, so a single zero byte is sent.
        Return Build_DeviceRequestWriteData(&HA7, New Byte(0) {})
    End Function

    ''' <summary>
    ''' Sends any two-character command with the given data. An empty array is allowed and sends no
    ''' data; only Nothing raises.
    ''' </summary>
    Public Function Build_AnyPacketData(ByVal cmd2 As String, ByVal bSendData As Byte(), Optional ByVal timeout As Integer = 0) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        Dim xData As String = ""
        ' The guard runs first, and the detailed lines are built only when logging is on.
        WriteLogFile("")
        If LogDllData = True Then
            WriteLogFile("Build_AnyPacketData - " & _
                         "cmd2 = " & cmd2)
            WriteLogFile("  Data = " & CONSTS_FCTS.ByteArrayToHexAscii(bSendData, False))
        End If
        If bSendData Is Nothing Then
            Err.Raise(&H5, , "Command: " & cmd2 & " (bSendData is Nothing.!)")
        End If
        ' The length given to Set_DataAddr is taken modulo 256, so 256 bytes give 0 and 300 bytes
        ' give 44.
        Dim sDataLen As Integer = bSendData.Length
        If sDataLen > 0 Then
            xData = CONSTS_FCTS.ByteArrayToHexAscii(bSendData, False)
        End If
        dalbevio5.Set_DataAddr(CByte(sDataLen And &HFF))
        dalbevio5.Set_DataHexBuf(xData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        Dim bToV As Byte
        ' timeout is divided by 50 like the built-in defaults, so 1000 gives 20, and a larger
        ' stored value still wins. 0 or less keeps the stored timeout.
        If timeout > 0 Then
            bToV = CByte((timeout \ 50) And &HFF)
            If bToV < _RTI_pkt_timeout Then bToV = _RTI_pkt_timeout
        Else
            bToV = _RTI_pkt_timeout
        End If
        ' The stored timeout is cleared even when timeout is 0 or less, so this call always uses
        ' it up.
        _RTI_pkt_timeout = 0
        ' cmd2 is passed unchanged, and nothing here checks it against a list of codes.
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, cmd2, _RTI_pkt_counter, bToV, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        Dim xLen As Integer = Len(rdata)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Write commands carry caller data. Each accepted command checks the exact length it needs and
    ''' raises &amp;H2713 otherwise. Unlisted commands raise error 5.
    ''' </summary>
    Public Function Build_DeviceRequestWriteData(ByVal bCommand As Byte, ByVal bSendData As Byte()) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        Dim sCmd2 As String = ""
        Dim xData As String = ""
        ' The guard runs first. The logged data line shows bSendData in full.
        WriteLogFile("")
        If LogDllData = True Then
            WriteLogFile("Build_DeviceRequestWriteData - " & _
                         "bCommand = 0x" & CONSTS_FCTS.hex0(bCommand, 2) & " (" & CONSTS_FCTS.DC_CommandDesc(bCommand) & ")")
            WriteLogFile("  Data = " & CONSTS_FCTS.ByteArrayToHexAscii(bSendData, False))
        End If

        ' Nothing or an empty array raises error 5 before any command is looked at. The
        ' per-command length rules below therefore always see at least one byte.
        If bSendData Is Nothing OrElse bSendData.Length = 0 Then
            Err.Raise(&H5, , "Command: 0x" & CONSTS_FCTS.hex0(bCommand, 2) & " is not allowed for write without data.!")
        End If

        ' sDataLen is at least 1 from here on.
        Dim sDataLen As Integer = bSendData.Length
        xData = CONSTS_FCTS.ByteArrayToHexAscii(bSendData, False)
        ' Stays 0 for commands that have no minimum timeout of their own.
        Dim iToV As Integer = 0
        Select Case bCommand
            Case &H23 '#
                sCmd2 = "#"
                If sDataLen <> 8 Then Err.Raise(&H2713, , "Valid data length for GETFLASHDATA is 8 and not " & sDataLen)
            Case &H28 '(
                sCmd2 = "("
                ' The length field sits in bytes 8..11 and is read with byte 11 as most
                ' significant. The total must be 12 plus that value. Example: bytes 8..11 = 10 00
                ' 00 00 give 16, so 28 bytes are expected. bSendData needs at least 12 bytes
                ' before this reads it.
                Dim xlen1 As Integer = CONSTS_FCTS.valHexStrI(CONSTS_FCTS.hex0(bSendData(11), 2) & CONSTS_FCTS.hex0(bSendData(10), 2) & CONSTS_FCTS.hex0(bSendData(9), 2) & CONSTS_FCTS.hex0(bSendData(8), 2))
                Dim xlen2 As Integer = 12 + xlen1
                If sDataLen <> xlen2 Then Err.Raise(&H2713, , "Valid data length for PRO_SETVEPROM_LABEL is " & xlen2 & " and not " & sDataLen)
            Case &H29 ')
                sCmd2 = ")"
                Dim xlen2 As Integer = 8
                If sDataLen <> xlen2 Then Err.Raise(&H2713, , "Valid data length for PRO_GETVEPROM_LABEL is " & xlen2 & " and not " & sDataLen)
            Case &H62 'b
                sCmd2 = "B2"
                ' An exact length of 18, with a minimum of 1400 before division.
                If sDataLen <> 18 Then Err.Raise(&H2713, , "Valid data length for GETALIVEREQUEST is 18 and not " & sDataLen)
                iToV = 1400
            Case &H6B 'k
                sCmd2 = "K2"
                If sDataLen <> 93 Then Err.Raise(&H2713, , "Valid data length for SETROUTING is 93 and not " & sDataLen)
                iToV = 3600
            Case &H6C 'l
                sCmd2 = "L2"
                If sDataLen <> 1 Then Err.Raise(&H2713, , "Valid data length for GETROUTING is 1 and not " & sDataLen)
            Case &H6D 'm
                sCmd2 = "M2"
                If sDataLen <> 6 Then Err.Raise(&H2713, , "Valid data length for DELROUTING is 6 and not " & sDataLen)
                iToV = 2500
            Case &H81 : sCmd2 = "A4" 'SETEPROM    
                ' Byte 0 is read as a value from 0 to 255.
                Dim xLen1 As Integer = bSendData(0)
                ' The expected length is 5 plus byte 0, with byte 0 counted at most 184. Byte 0 =
                ' 20 expects 25; byte 0 = 200 expects 189.
                Dim xLen2 As Integer = 5 + CONSTS_FCTS.MinI(xLen1, 184)
                If sDataLen <> xLen2 Then Err.Raise(&H2713, , "Valid data length for SETEPROM is " & xLen2 & " and not " & sDataLen)
            Case &H82 : sCmd2 = "B4" 'GETEPROM   
                Dim xLen2 As Integer = 5
                If sDataLen <> xLen2 Then Err.Raise(&H2713, , "Valid data length for GETEPROM is " & xLen2 & " and not " & sDataLen)
            Case &HA1 : sCmd2 = "A6" 'SETSFWOPLAN
                If sDataLen <> 12 Then Err.Raise(&H2713, , "Valid data length for SETSFWOPLAN is 12 and not " & sDataLen)
            Case &HA4 : sCmd2 = "D6" 'SETSFDIV
                If sDataLen <> 25 Then Err.Raise(&H2713, , "Valid data length for SETSFDIV is 25 and not " & sDataLen)
            Case &HA7 : sCmd2 = "G6" 'OPENDOOR
                If sDataLen <> 1 Then Err.Raise(&H2713, , "Valid data length for OPENDOOR is 1 and not " & sDataLen)
            Case &HAD : sCmd2 = "M6" 'SETSFTIMES
                If sDataLen <> 12 Then Err.Raise(&H2713, , "Valid data length for SETSFTIMES is 12 and not " & sDataLen)
            Case &HAF : sCmd2 = "O6" 'SETDEVICECONFIG
                If sDataLen <> 12 Then Err.Raise(&H2713, , "Valid data length for SETDEVICECONFIG is 12 and not " & sDataLen)
            Case &HB1 : sCmd2 = "Q6" 'GETBATTERYDATA
                If sDataLen <> 1 Then Err.Raise(&H2713, , "Valid data length for GETBATTERYDATA is 1 and not " & sDataLen)
            Case &HB6 : sCmd2 = "V6" 'SETMIFAREKEY24
                Dim xLen1 As Integer = bSendData(0)
                ' The expected length is 1 + min(byte 0, 7) * 25. Two keys expect 51 bytes.
                Dim xLen2 As Integer = 1 + CONSTS_FCTS.MinI(xLen1, 7) * 25
                ' Example: byte 0 = 9 is counted as 7, so 176 bytes are expected.
                If sDataLen <> xLen2 Then Err.Raise(&H2713, , "Valid data length for SETMIFAREKEY24 is " & xLen2 & " and not " & sDataLen)
                iToV = 1500
            Case &HB7 : sCmd2 = "W6" 'GETMIFAREKEY24
                Dim xLen1 As Integer = bSendData(0)
                ' A fixed length of 2, whatever byte 0 holds.
                Dim xLen2 As Integer = 2
                If sDataLen <> xLen2 Then Err.Raise(&H2713, , "Valid data length for GETMIFAREKEY24 is " & xLen2 & " and not " & sDataLen)
            Case &HBA : sCmd2 = "Z6" 'SETMIFARECONFIG
                If sDataLen <> 24 Then Err.Raise(&H2713, , "Valid data length for SETMIFARECONFIG is 24 and not " & sDataLen)
            Case &HBC : sCmd2 = "\6" 'SETSPECIALTRSP
                Dim xLen2 As Integer
                Dim xLen1 As Integer = bSendData(0)
                ' The expected length is 1 + byte 0 * 10. Three entries expect 31 bytes.
                xLen2 = 1 + xLen1 * 10
                ' Example: byte 0 = 0 expects a single byte.
                If sDataLen <> xLen2 Then Err.Raise(&H2713, , "Valid data length for SETSPECIALTRSP is " & xLen2 & " and not " & sDataLen)
                iToV = 1800
            Case &HBD : sCmd2 = "]6" 'GETSPECIALTRSP
                If sDataLen <> 1 Then Err.Raise(&H2713, , "Valid data length for GETSPECIALTRSP is 1 and not " & sDataLen)
            Case &HBF : sCmd2 = "_6" 'DELSPECIALTRSP
                If sDataLen <> 1 Then Err.Raise(&H2713, , "Valid data length for DELSPECIALTRSP is 1 and not " & sDataLen)
                iToV = 1800
            Case &HCE : sCmd2 = "N8" 'SETDELIVERSTATE2
                If sDataLen <> 18 Then Err.Raise(&H2713, , "Valid data length for SETDELIVERSTATE2 is 18 and not " & sDataLen)
                iToV = 2000
            Case &HF5 : sCmd2 = "UA" 'GETEVENTS
                If sDataLen <> 8 Then Err.Raise(&H2713, , "Valid data length for GETEVENTS is 8 and not " & sDataLen)
            Case &HF8 : sCmd2 = "XA" 'SETDEVICEREADER
                Dim xLen1 As Integer = bSendData(0)
                ' The expected length is 1 + byte 0 * 5.
                Dim xLen2 As Integer = 1 + xLen1 * 5
                ' Example: byte 0 = 2 expects 11 bytes.
                If sDataLen <> xLen2 Then Err.Raise(&H2713, , "Valid data length for SETDEVICEREADER is " & xLen2 & " and not " & sDataLen)

            Case Else : sCmd2 = "" : Err.Raise(&H5, , "Command: 0x" & CONSTS_FCTS.hex0(bCommand, 2) & " is not allowed for write or write/read.!")
        End Select
        ' The length is taken modulo 256. This matters only for commands whose expected length
        ' grows with byte 0 or with a length field in the data.
        dalbevio5.Set_DataAddr(CByte(sDataLen And &HFF))
        dalbevio5.Set_DataHexBuf(xData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        ' The per-command values are divided by 50 like the other defaults: 1400 gives 28, 1500
        ' gives 30, 1800 gives 36, 2000 gives 40, 2500 gives 50, 3600 gives 72. Commands without a
        ' value use the stored timeout as is. Either way the stored timeout is cleared afterwards.
        Dim bToV As Byte
        If iToV > 0 Then
            bToV = CByte((iToV \ 50) And &HFF)
            If bToV < _RTI_pkt_timeout Then bToV = _RTI_pkt_timeout
        Else
            bToV = _RTI_pkt_timeout
        End If
        _RTI_pkt_timeout = 0
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, sCmd2, _RTI_pkt_counter, bToV, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        Dim xLen As Integer = Len(rdata)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Command code C4 with four data bytes holding the clock value at build time.
    ''' </summary>
    Public Function Build_RtcDateTimeWriteData() As Byte()
        Dim bPacket As Byte() = Nothing
        Dim data As String = ""

        WriteLogFile("Build_RtcDateTimeWriteData - LocalIsUTC = " & _TZI_LocalIsUTC)
        Dim sData As String
        ' The two switches move together. With LocalIsUTC the clock is set from local time, and
        ' Build_TimezoneInfoWriteData encodes "UTC". Without it the clock gets real UTC and the
        ' zone data carries the offsets.
        If _TZI_LocalIsUTC = True Then
            ' The time is read when the packet is built, so any delay before sending shows up as
            ' the same delay on the device clock.
            sData = CONSTS_FCTS.hex0LoHi(CONSTS_FCTS.Set_DateTimeS_1970(Date.Now), 8)
        Else
            sData = CONSTS_FCTS.hex0LoHi(CONSTS_FCTS.Set_DateTimeS_1970(Date.UtcNow), 8)
        End If
        ' 4 data bytes: the seconds value from Set_DateTimeS_1970 as 8 hex digits.
        dalbevio5.Set_DataAddr(4)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "C4", _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, data) = False Then
            Return bPacket
        End If
        Dim xLen As Integer = Len(data)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(data, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Command code GA. It takes the string produced by Build_TimezoneInfoWriteData.
    ''' </summary>
    Public Function Build_RtcTZConfigWriteData(ByVal sTZCfgData32 As String) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim data As String = ""
        WriteLogFile("Build_RtcTZConfigWriteData - sTZCfgData32 = " & sTZCfgData32)
        ' 64 hex characters = 32 data bytes, the exact output of Build_TimezoneInfoWriteData.
        If Len(sTZCfgData32) <> 8 * 8 Then
            ' Only the length is checked, and the content is passed to Set_DataHexBuf as given.
            Err.Raise(10003, , "Valid string length for TZCfgData: 64")
        End If
        dalbevio5.Set_DataAddr(32)
        dalbevio5.Set_DataHexBuf(sTZCfgData32)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "GA", _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, data) = False Then
            Return bPacket
        End If
        Dim xLen As Integer = Len(data)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(data, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Command code I4 with no data.
    ''' </summary>
    Public Function Build_BerechtigungenReadCount() As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        WriteLogFile("Build_BerechtigungenReadCount")
        dalbevio5.Set_DataAddr(0)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "I4", _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        Dim xLen As Integer = Len(rdata)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Command code F4 with three data bytes.
    ''' </summary>
    Public Function Build_BerechtigungenReadData(ByVal IsInit As Boolean) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        WriteLogFile("Build_BerechtigungenReadData - IsInit = " & IsInit)
        Dim data As String
        ' The initial request and the follow-up request differ only in the second data byte, 00 or
        ' 01.
        If IsInit Then
            data = "0A0080"
        Else
            data = "0A0180"
        End If
        ' 3 matches the six hex characters above.
        dalbevio5.Set_DataAddr(3)
        dalbevio5.Set_DataHexBuf(data)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "F4", _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        Dim xLen As Integer = Len(rdata)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Private. It is used only when Build_BerechtigungArrayWriteData is asked to delete first.
    ''' </summary>
    Private Function Build_BerechtigungDelAllData() As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        WriteLogFile("Build_BerechtigungDelAllData")
        ' Timeout 2200\50 = 44 units, or the larger stored value.
        Dim ToV As Byte = CByte((2200 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        dalbevio5.Set_DataAddr(0)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        ' Command code H4 with no data.
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "H4", _RTI_pkt_counter, ToV, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        Dim xLen As Integer = Len(rdata)
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Deletes the listed ids in batches. Only the type and id of each entry are used.
    ''' </summary>
    Public Function Build_BerechtigungArrayDelData(ByVal BerechtigungArray As BerechtigungArrayStructure) As String()
        Dim Data As String = ""
        Dim rdata As String = ""

        WriteLogFile("Build_BerechtigungArrayDelData")
        Dim Refs1 As System.Text.StringBuilder = New System.Text.StringBuilder

        Dim zCount As Integer = BerechtigungArray.Count()
        ' An empty list returns Nothing before any packet or counter change.
        If zCount = 0 Then
            Return Nothing
        End If

        ' Entries beyond 5000 are not sent. The cap applies in list order, so the last entries are
        ' the ones left out.
        If zCount > 5000 Then zCount = 5000
        Dim yCount, xCount As Integer
        Dim bTTyp As Byte
        Dim CountDevices As String
        Dim lTUid As Long

        yCount = zCount
        ' Up to 20 ids per packet at 8 bytes each (type plus 7-byte id). With the leading "00" and
        ' the count byte, a full packet is 2 + 160 = 162 bytes. Entries go in list order, capped
        ' at 5000.
        For zindex As Integer = 0 To zCount - 1 Step 20
            ' Example: 45 ids give packets of 20, 20 and 5.
            If yCount >= 20 Then
                yCount = yCount - 20
                xCount = 20
                ' 14 is the count byte for 20.
                CountDevices = "14"
            Else
                xCount = yCount
                CountDevices = hex0(yCount, 2)
            End If
            ' Here the fixed byte 00 comes before the count, unlike the write packets, where the
            ' count comes first.
            Data = "00" & CountDevices
            For xindex As Integer = zindex To zindex + (xCount - 1)
                bTTyp = BerechtigungArray.Items(xindex).bTTyp
                lTUid = BerechtigungArray.Items(xindex).lTUid
                Data &= CONSTS_FCTS.hex0(bTTyp, 2) & CONSTS_FCTS.hex0(lTUid, 14)
            Next

            Dim xLen As Integer = Len(Data) \ 2
            dalbevio5.Set_DataAddr(CByte(xLen And &HFF))
            dalbevio5.Set_DataHexBuf(Data)
            If _RTI_AutoIncrPktCounter = True Then
                _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
            End If
            WriteLogFile("  Data = " & Data)
            ' Command code G4. The stored timeout is passed to every chunk and never cleared here,
            ' so a caller-set timeout applies to all of them.
            If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "G4", _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, rdata) = False Then
                Return Nothing
            End If
            xLen = Len(rdata)
            If xLen < 2 Then
                Return Nothing
            End If
            If Refs1.Length > 0 Then
                Refs1.Append(vbTab)
            End If
            Dim j As Integer = -1
            For k As Integer = 2 To xLen
                j += 1
                Dim xByte As Byte = CByte(Asc(Mid(rdata, k, 1)) And &HFF)
                Refs1.Append(CONSTS_FCTS.hex0(xByte, 2))
            Next
        Next
        If Refs1.Length > 0 Then
            Return Split(Refs1.ToString, vbTab)
        End If
    End Function

    ''' <summary>
    ''' Returns one hex packet per array element. When requested, the first element is the
    ''' delete-all packet.
    ''' </summary>
    Public Function Build_BerechtigungArrayWriteData(ByVal BerechtigungArray As BerechtigungArrayStructure, ByVal DeleteAllBerechtigungBefore As Boolean) As String()
        Dim Data As String = ""
        Dim rdata As String = ""

        Dim Refs1 As System.Text.StringBuilder = New System.Text.StringBuilder

        If DeleteAllBerechtigungBefore = True Then
            ' Its minimum timeout of 44 units and its clearing of the stored timeout affect the
            ' entry packets below, which then pass 0.
            Dim bPacket2 As Byte() = Build_BerechtigungDelAllData()
            If bPacket2 Is Nothing Then
                Return Nothing
            End If
            Dim ResultData2 As String = CONSTS_FCTS.ByteArrayToHexAscii(bPacket2, False)
            Refs1.Append(ResultData2)
        End If

        WriteLogFile("Build_BerechtigungArrayWriteData")
        Dim zCount As Integer = BerechtigungArray.Count()
        If zCount <> 0 Then
            ' Entries are taken in list order without sorting. The cap of 5000 means at most 500
            ' packets.
            If zCount > 5000 Then zCount = 5000
            Dim yCount, xCount As Integer
            Dim bTAuth As Byte
            Dim bTTyp As Byte
            Dim lTUid As Long
            Dim dtGUvon As Date
            Dim dtGUbis As Date
            Dim bWoPlan As Byte
            Dim bSFByte As Byte
            Dim bSPSByte As Byte
            Dim CountDevices As String

            ' PreData1 is the same two bytes in every packet, while PreData2 to PreData5 are reset
            ' for each entry.
            Dim PreData1 As String = "0080"
            Dim PreData2 As String = ""
            Dim PreData3 As String = ""
            Dim PreData4 As Integer
            Dim PreData5 As Integer
            yCount = zCount
            ' Up to 10 entries per packet. Each entry is 18 bytes: type 1, id 7, auth 1, from 3,
            ' to 3, week plan 1, SF 1, SPS 1. With the count byte and the two fixed bytes "0080",
            ' a full packet is 3 + 180 = 183 bytes.
            For zindex As Integer = 0 To zCount - 1 Step 10
                If yCount >= 10 Then
                    yCount = yCount - 10
                    xCount = 10
                    ' 0A is the count byte for 10.
                    CountDevices = "0A"
                Else
                    xCount = yCount
                    ' Example: 25 entries give packets of 10, 10 and 5.
                    CountDevices = hex0(yCount, 2)
                End If
                ' Each packet starts with the count, followed by the fixed bytes in PreData1.
                Data = CountDevices & PreData1
                For xindex As Integer = zindex To zindex + (xCount - 1)
                    ' Items is called once per field, and each call unboxes a copy of the same
                    ' entry.
                    bTAuth = BerechtigungArray.Items(xindex).bTAuth
                    bTTyp = BerechtigungArray.Items(xindex).bTTyp
                    lTUid = BerechtigungArray.Items(xindex).lTUid
                    dtGUvon = BerechtigungArray.Items(xindex).dtGUvon
                    dtGUbis = BerechtigungArray.Items(xindex).dtGUbis
                    bWoPlan = BerechtigungArray.Items(xindex).bWoPlan
                    bSFByte = BerechtigungArray.Items(xindex).bSFByte
                    bSPSByte = BerechtigungArray.Items(xindex).bSPSByte
                    ' Both dates go through Set_DateTimeM5_1970, and each result is written as 6
                    ' hex digits.
                    PreData4 = CONSTS_FCTS.Set_DateTimeM5_1970(dtGUvon)
                    PreData5 = CONSTS_FCTS.Set_DateTimeM5_1970(dtGUbis)
                    ' When the conversion yields 0, the from field is sent as "010000" and the to
                    ' field as "FFFFFF" instead of a zero date.
                    If PreData4 = 0 Then
                        PreData2 = "010000"
                    Else
                        PreData2 = CONSTS_FCTS.hex0LoHi(PreData4, 6)
                    End If
                    If PreData5 = 0 Then
                        PreData3 = "FFFFFF"
                    Else
                        PreData3 = CONSTS_FCTS.hex0LoHi(PreData5, 6)
                    End If
                    ' The wire order of an entry is type, id, then bTAuth, which differs from the
                    ' field order of BerechtigungStructure.
                    Data &= CONSTS_FCTS.hex0(bTTyp, 2) & CONSTS_FCTS.hex0(lTUid, 14) & CONSTS_FCTS.hex0(bTAuth, 2)
                    ' Then come the from date, the to date, the week plan, SF and SPS bytes, for
                    ' 18 bytes per entry.
                    Data &= PreData2 & PreData3 & CONSTS_FCTS.hex0(bWoPlan, 2) & CONSTS_FCTS.hex0(bSFByte, 2) & CONSTS_FCTS.hex0(bSPSByte, 2)
                Next
                Dim xLen As Integer = Len(Data) \ 2
                dalbevio5.Set_DataAddr(CByte(xLen And &HFF))
                dalbevio5.Set_DataHexBuf(Data)
                If _RTI_AutoIncrPktCounter = True Then
                    _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
                End If
                WriteLogFile(" Data = " & Data)
                ' Command code E4.
                If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "E4", _RTI_pkt_counter, _RTI_pkt_timeout, _RTI_pkt_type, rdata) = False Then
                    Return Nothing
                End If
                xLen = Len(rdata)
                If xLen < 2 Then 'Command + Status
                    Return Nothing
                End If
                If Refs1.Length > 0 Then
                    Refs1.Append(vbTab)
                End If
                Dim j As Integer = -1
                For k As Integer = 2 To xLen
                    j += 1
                    Dim xByte As Byte = CByte(Asc(Mid(rdata, k, 1)) And &HFF)
                    Refs1.Append(CONSTS_FCTS.hex0(xByte, 2))
                Next
            Next
        End If
        If Refs1.Length > 0 Then
            Return Split(Refs1.ToString, vbTab)
        End If
    End Function

    ''' <summary>
    ''' Command code DA with no data and a minimum timeout of 40 units.
    ''' </summary>
    Public Function Build_Online_E4_TerminalDataRead() As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        WriteLogFile("Build_Online_E4_TerminalDataRead")
        Dim ToV As Byte = CByte((40 * 50 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        dalbevio5.Set_DataAddr(0)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "DA", _RTI_pkt_counter, ToV, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        Dim xLen As Integer = rdata.Length
        If xLen < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xLen - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xLen
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' Content becomes the first byte. Data198 is appended as hex text and must be exactly 198
    ''' characters.
    ''' </summary>
    Public Function Build_Online_E3_TerminalDataWrite(ByVal Content As Byte, ByVal Data198 As String) As Byte()
        ' Command code CA with 100 data bytes and a minimum timeout of 40 units.
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        WriteLogFile("Build_Online_E3_TerminalDataWrite")
        ' Nothing is treated as empty and therefore fails the length check.
        If Data198 Is Nothing Then Data198 = ""
        ' Only the length is checked, and the characters are passed to Set_DataHexBuf as given.
        If Data198.Length <> 198 Then
            Err.Raise(10003, , "Valid data length for Data198 is 198 and not " & Data198.Length)
        End If
        Dim ToV As Byte = CByte((40 * 50 \ 50) And &HFF)
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0
        Dim sData As String
        Dim i As Integer
        sData = CONSTS_FCTS.hex0(Content, 2)
        sData &= Data198
        ' 1 + 99 = 100 bytes: Data198 is taken as 198 hex digits.
        Dim xLen As Byte = CByte((sData.Length \ 2) And &HFF)
        ' With Data198 at 198 characters, the 200 characters in sData always give 100.
        If xLen <> 100 Then
            Err.Raise(10003, , "Valid data length for BUILD_ONLINE_E3_TERMINALWRITEDATA is 100 and not " & xLen)
        End If
        dalbevio5.Set_DataAddr(xLen)
        dalbevio5.Set_DataHexBuf(sData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If
        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "CA", _RTI_pkt_counter, ToV, _RTI_pkt_type, rdata) = False Then
            Return bPacket
        End If
        Dim xToCheck As Integer = rdata.Length
        If xToCheck < 2 Then
            Return bPacket
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next
        Return bPacket
    End Function

    ''' <summary>
    ''' TRequest is passed by value. Replacing Nothing and padding the name therefore change only
    ''' this copy, and the caller's strings stay as they were.
    ''' </summary>
    Public Function Build_Online_AA_Config(ByVal TRequest As TReq) As Byte()
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        WriteLogFile("Build_Online_AA_Config")
        Dim ToV As Byte
        Dim xmac As String
        ' Nothing is treated as an empty MAC, which is sent as twelve zeros.
        If TRequest.T02_Config.C02_MAC_17 Is Nothing Then TRequest.T02_Config.C02_MAC_17 = ""
        If TRequest.T02_Config.C02_MAC_17 Is Nothing OrElse (TRequest.T02_Config.C02_MAC_17.Length <> 0 And TRequest.T02_Config.C02_MAC_17.Length <> 12 And TRequest.T02_Config.C02_MAC_17.Length <> 17) Then
            Err.Raise(10003, , "Valid data length for TRequest.T02_Config.C02_MAC_17 is 0, 12 or 17 and not " & TRequest.T02_Config.C02_MAC_17.Length)
        Else
            Select Case TRequest.T02_Config.C02_MAC_17.Length
                Case 0
                    xmac = "000000000000"
                Case 12
                    ' The 12-character form is taken as given, without the hex check that the
                    ' 17-character form gets.
                    xmac = TRequest.T02_Config.C02_MAC_17
                Case Else
                    ' The 17-character form takes two characters out of every three. The
                    ' separators at positions 3, 6, 9, 12 and 15 are skipped without being
                    ' checked. Example: "00-1A-2B-3C-4D-5E" becomes "001A2B3C4D5E". IsNumeric with
                    ' the &H prefix rejects non-hex digits.
                    xmac = Mid(TRequest.T02_Config.C02_MAC_17, 1, 2) & Mid(TRequest.T02_Config.C02_MAC_17, 4, 2) & Mid(TRequest.T02_Config.C02_MAC_17, 7, 2) & Mid(TRequest.T02_Config.C02_MAC_17, 10, 2) & Mid(TRequest.T02_Config.C02_MAC_17, 13, 2) & Mid(TRequest.T02_Config.C02_MAC_17, 16, 2)
                    If Not IsNumeric("&H" & xmac) Then Err.Raise(10003, , "Invalid data for TRequest.T02_Config.C02_MAC_17 (" & TRequest.T02_Config.C02_MAC_17 & ")")
            End Select
        End If
        Dim xData, sTmp As String
        If TRequest.T02_Config.C08_SL_NAME_64 Is Nothing Then TRequest.T02_Config.C08_SL_NAME_64 = ""
        If TRequest.T02_Config.C08_SL_NAME_64.Length > 64 Then Err.Raise(10003, , "Valid data length for TRequest.T02_Config.C10_SL_NAME_64 is max. 64 and not " & TRequest.T02_Config.C08_SL_NAME_64.Length)
        ' The name is padded with NUL characters to exactly 64. Longer names raise error 10003
        ' just above.
        Do While TRequest.T02_Config.C08_SL_NAME_64.Length < 64
            TRequest.T02_Config.C08_SL_NAME_64 &= vbNullChar
        Loop
        ' bPacket is reused here to hold the 64 name bytes, and it is replaced by the answer
        ' packet at the end.
        bPacket = CONSTS_FCTS.StringToByteArray(TRequest.T02_Config.C08_SL_NAME_64)
        sTmp = CONSTS_FCTS.ByteArrayToHexAscii(bPacket, False)

        ' Timeout 2000\50 = 40 units, or the larger stored value.
        ToV = CByte((2000 \ 50))
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0


        ' The first byte is T01_Update.
        xData = hex0(TRequest.T01_Update, 2)
        With TRequest.T02_Config
            xData = xData & hex0(.C01_Disable, 2)
            xData = xData & xmac
            ' The five addresses use hex0 at width 8, four bytes each.
            xData = xData & hex0(.C03_Dev_IP, 8)
            xData = xData & hex0(.C04_Dev_SNM, 8)
            xData = xData & hex0(.C05_Dev_Gateway, 8)
            xData = xData & hex0(.C06_DNS_IP, 8)
            xData = xData & hex0(.C07_SL_IP, 8)
            xData = xData & sTmp
            ' The check times go through hex0LoHi, unlike the address fields above, which use
            ' hex0.
            xData = xData & hex0LoHi(.C09_ARP_CheckTime, 8)
            xData = xData & hex0LoHi(.C10_DHCP_CheckTime, 8)
            xData = xData & hex0LoHi(.C11_DNS_CheckTime, 8)
        End With

        ' 104 = update 1 + disable 1 + MAC 6 + five 4-byte addresses + name 64 + three 4-byte
        ' check times.
        Dim xLen As Byte = CByte((xData.Length \ 2) And &HFF)
        ' Catches any field that did not come out at its width, for example a name that did not
        ' convert to 64 bytes.
        If xLen <> (104) Then
            Err.Raise(10003, , "Valid data length for BUILD_ONLINE_AA_CONFIG is 104 and not " & xLen)
        End If
        dalbevio5.Set_DataAddr(xLen)
        dalbevio5.Set_DataHexBuf(xData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If


        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "J6", _RTI_pkt_counter, ToV, _RTI_pkt_type, rdata) = False Then
            Return Nothing
        End If


        Dim xToCheck As Integer = rdata.Length
        If xToCheck < 2 Then
            Return Nothing
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next

        Return bPacket
    End Function

    ''' <summary>
    ''' Takes the whole 104-byte configuration as a 208-character string instead of a TReq. Both the
    ''' string length and the converted byte count are checked.
    ''' </summary>
    Public Function Build_Online_AA_Config(ByVal Data208 As String) As Byte()
        ' Command code J6, the same packet as the structure overload.
        Dim bPacket As Byte() = Nothing
        Dim rdata As String = ""
        WriteLogFile("Build_Online_AA")
        Dim ToV As Byte
        Dim xData As String
        xData = Data208
        If xData Is Nothing Then xData = ""
        ' Nothing becomes empty and fails this check.
        If xData.Length <> 208 Then
            Err.Raise(10003, , "Valid data length for Data208 is 208 and not " & xData.Length)
        End If
        ' 104 bytes for 208 characters.
        ReDim bPacket(xData.Length \ 2 - 1)
        For i As Integer = 0 To bPacket.Length - 1
            ' Each pair of characters is parsed with valHexStrB, and the bytes are then encoded
            ' again with ByteArrayToHexAscii. The hex text sent is therefore the re-encoded form
            ' of the input.
            bPacket(i) = CONSTS_FCTS.valHexStrB(Mid(xData, 2 * i + 1, 2))
        Next
        xData = ByteArrayToHexAscii(bPacket, False)

        ToV = CByte((2000 \ 50))
        If ToV < _RTI_pkt_timeout Then ToV = _RTI_pkt_timeout
        _RTI_pkt_timeout = 0

        Dim xLen As Byte = CByte((xData.Length \ 2) And &HFF)
        ' Always 104 once the input has 208 characters, and the check matches the one in the
        ' structure overload.
        If xLen <> (104) Then
            Err.Raise(10003, , "Valid data length for BUILD_ONLINE_AA_CONFIG is 104 and not " & xLen)
        End If
        dalbevio5.Set_DataAddr(xLen)
        dalbevio5.Set_DataHexBuf(xData)
        If _RTI_AutoIncrPktCounter = True Then
            _RTI_pkt_counter = dalbevio5.IncrIntUInt(_RTI_pkt_counter)
        End If


        If dalbevio5.Build_CommandData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, "J6", _RTI_pkt_counter, ToV, _RTI_pkt_type, rdata) = False Then
            Return Nothing
        End If


        Dim xToCheck As Integer = rdata.Length
        If xToCheck < 2 Then
            Return Nothing
        End If
        ReDim bPacket(0 To xToCheck - 2)
        Dim j As Integer = -1
        For i As Integer = 2 To xToCheck
            j += 1
            bPacket(j) = CByte(Asc(Mid(rdata, i, 1)) And &HFF)
        Next

        Return bPacket
    End Function

#End Region

#Region "Unpack data"

    ''' <summary>
    ''' This overload does not return the status byte.
    ''' </summary>
    Public Function Unpack_Packet(ByVal sHexData As String, ByRef bCommand As Byte, ByRef sRetinfo As String) As Integer
        ' Set_DataAddr(0) is called before unpacking, as in the builders that send no data.
        dalbevio5.Set_DataAddr(0)
        ' sRetinfo is cleared first, so a caller never gets text from an earlier call back.
        sRetinfo = ""
        ' The destination type and serial number are those set at call time, not necessarily those
        ' used when the request was built.
        Dim ret As Integer = dalbevio5.Unpack_PacketData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, sHexData, bCommand, sRetinfo)
        ' Logging happens after unpacking, so the log shows the return code and the command that
        ' was found.
        WriteLogFile("Unpack_Packet - rc = " & ret & " - bCommand = 0x" & CONSTS_FCTS.hex0(bCommand, 2) & " (" & CONSTS_FCTS.DC_CommandDesc(bCommand) & ")")
        Return ret
    End Function

    ''' <summary>
    ''' The same as the overload above, but it also returns bStat from Unpack_PacketData.
    ''' </summary>
    Public Function Unpack_Packet(ByVal sHexData As String, ByRef bCommand As Byte, ByRef bStat As Byte, ByRef sRetinfo As String) As Integer
        dalbevio5.Set_DataAddr(0)
        sRetinfo = ""
        Dim ret As Integer = dalbevio5.Unpack_PacketData(_RTI_dstDeviceTyp, _RTI_dstDeviceSNr, sHexData, bCommand, bStat, sRetinfo)
        WriteLogFile("Unpack_Packet - rc = " & ret & " - bCommand = 0x" & CONSTS_FCTS.hex0(bCommand, 2) & " (" & CONSTS_FCTS.DC_CommandDesc(bCommand) & ")")
        Return ret
    End Function

#End Region

#Region "Other commands"

    ''' <summary>
    ''' Does not log and does not use dalbevio5, so it also works after CleanUp.
    ''' </summary>
    Public Function Get_Version() As Byte()
        Dim ReValue(0 To 1) As Byte

        ' Reads the file version of the assembly that this code runs from.
        Dim FileVersionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)

        Dim BuildPart As Integer = FileVersionInfo.FileBuildPart
        Dim PrivatePart As Integer = FileVersionInfo.FilePrivatePart

        ' Only the low 8 bits of each part are kept. Example: build part 300 gives 44, since 300
        ' And &HFF = 44.
        ReValue(0) = CByte(BuildPart And &HFF)
        ReValue(1) = CByte(PrivatePart And &HFF)

        Return ReValue
    End Function

#End Region

End Class
