''' <summary>
''' Collects the device command codes as short string constants, a lookup that turns a numeric
''' command byte into a readable name, and small helpers for hex parsing, hex and byte formatting,
''' epoch-based time counts and integer min and max. The functions share no state and can be called
''' in any order, since each one works only on its arguments. The hex parsers swallow conversion
''' errors and return 0. The formatters pad and truncate to a fixed digit count. The time helpers
''' count from 1970-01-01 00:00:00 and clamp earlier dates to 0.
''' </summary>
Module CONSTS_FCTS

#Region "command constants"
    '**********************************************************************
    'Kommandos an das Gerät
    '**********************************************************************
    Public Const DC_CMD_GETVERSION = "U"
    ''' <summary>
    ''' Get and Set variants of one setting usually share the second character and differ in the
    ''' first, as with B4/A4 for the EPROM or D4/C4 for date and time.
    ''' </summary>
    Public Const DC_CMD_GETDOMPRODDATA = "Q"
    Public Const DC_CMD_PRO_SETVEPROM = "("
    Public Const DC_CMD_PRO_GETVEPROM = ")"
    Public Const DC_CMD_SETEPROM = "A4"
    Public Const DC_CMD_GETEPROM = "B4"
    Public Const DC_CMD_SETPERMANENTOPEN = "H6"
    Public Const DC_CMD_SETPERMANENTCLOSED = "I6"
    Public Const DC_CMD_OPENDOOR = "G6"
    Public Const DC_CMD_SOFTRESET = "T6"
    Public Const DC_CMD_SETEVENTS_ALL = "]4"
    Public Const DC_CMD_GETEVENTCNT = "Z4"
    Public Const DC_CMD_GETEVENTS = "[4"
    Public Const DC_CMD_GETEVENTBLOCK = "\4"
    Public Const DC_CMD_GETDATETIME = "D4"
    Public Const DC_CMD_SETDATETIME = "C4"
    Public Const DC_CMD_GETBATTERYDATA = "Q6"
    Public Const DC_CMD_GETBATTERYVOLTAGE = "R6"
    Public Const DC_CMD_GETBATTERYTEMPERATURE = "S6"
    Public Const DC_CMD_GETEVTXMODE = "_4"
    Public Const DC_CMD_SETEVTXMODE = "^4"
    Public Const DC_CMD_GETSFTIMES = "N6"
    Public Const DC_CMD_SETSFTIMES = "M6"
    Public Const DC_CMD_GETDEVICECONFIG = "P6"
    Public Const DC_CMD_SETDEVICECONFIG = "O6"
    Public Const DC_CMD_GETRFNMDEVIOCFG = "DA"
    Public Const DC_CMD_SETRFNMDEVIOCFG = "CA"
    Public Const DC_CMD_GETRFNMCFGX = "FA"
    Public Const DC_CMD_SETRFNMCFGX = "EA"
    Public Const DC_CMD_PRO_GETEEPARAMS = "BA"
    Public Const DC_CMD_PRO_SETEEPARAMS = "AA"
    Public Const DC_CMD_GETFERIEN = "V4"
    Public Const DC_CMD_SETFERIEN = "U4"
    Public Const DC_CMD_DELFERIEN = "W4"
    Public Const DC_CMD_DELFERIENALL = "X4"
    Public Const DC_CMD_GETFERIENCOUNT = "Y4"
    Public Const DC_CMD_GETMIFARECOMKEY16 = "Y6"
    Public Const DC_CMD_SETMIFARECOMKEY16 = "X6"
    Public Const DC_CMD_GETMIFAREKEY24 = "W6"
    Public Const DC_CMD_SETMIFAREKEY24 = "V6"
    Public Const DC_CMD_GETMIFARECONFIG = "[6"
    Public Const DC_CMD_SETMIFARECONFIG = "Z6"
    Public Const DC_CMD_GETMIFARETRSP = "IA"
    Public Const DC_CMD_GETDESFIREFILEDATA = "JA"
    Public Const DC_CMD_SETDESFIREFILEDATA = "KA"
    Public Const DC_CMD_GETCLASSICSECTORDATA = "PA"
    Public Const DC_CMD_SETCLASSICSECTORDATA = "LA"
    ''' <summary>
    ''' X6 and Y6 here are the same strings as DC_CMD_SETMIFARECOMKEY16 and
    ''' DC_CMD_GETMIFARECOMKEY16, so a code compared against these constants matches both names.
    ''' </summary>
    Public Const DC_CMD_CREATEOBJECTAPP = "X6"
    Public Const DC_CMD_CREATEOBJECTFILE = "Y6"
    Public Const DC_CMD_CREATEDESFIREAPP = "WA"
    Public Const DC_CMD_FORMATDESFIRE = "SA"
    Public Const DC_CMD_CREATEDESFIREFILE = "QA"
    Public Const DC_CMD_ONLINE_CONFIG = "J6"
    ''' <summary>
    ''' CA and DA likewise repeat the strings of DC_CMD_SETRFNMDEVIOCFG and DC_CMD_GETRFNMDEVIOCFG.
    ''' </summary>
    Public Const DC_CMD_ONLINE_TERMINAL_DATA_WRITE = "CA"
    Public Const DC_CMD_ONLINE_TERMINAL_DATA_READ = "DA"
    Public Const DC_CMD_GETSFWOPLAN = "B6"
    Public Const DC_CMD_SETSFWOPLAN = "A6"
    Public Const DC_CMD_DELSFWOPLAN = "C6"
    Public Const DC_CMD_GETSFDIV = "E6"
    Public Const DC_CMD_SETSFDIV = "D6"
    Public Const DC_CMD_GETSFSTATE = "F6"
    Public Const DC_CMD_GETSPECIALTRSP = "]6"
    Public Const DC_CMD_SETSPECIALTRSP = "\6"
    Public Const DC_CMD_DELSPECIALTRSPTYP = "_6"
    Public Const DC_CMD_DELSPECIALTRSP = "^6"
    Public Const DC_CMD_GETRTCCONFIG = "HA"
    Public Const DC_CMD_SETRTCCONFIG = "GA"
    Public Const DC_CMD_GETTRSPAUTHX = "J4"
    Public Const DC_CMD_GETTRSPAUTHCNT = "I4"
    Public Const DC_CMD_GETTRSPAUTH = "F4"
    Public Const DC_CMD_SETTRSPAUTH = "E4"
    Public Const DC_CMD_DELTRSPAUTH = "G4"
    Public Const DC_CMD_DELTRSPAUTHALL = "H4"
    Public Const DC_CMD_GETTAGPLANCNT = "T4"
    Public Const DC_CMD_GETTAGPLAN = "Q4"
    Public Const DC_CMD_SETTAGPLAN = "P4"
    Public Const DC_CMD_DELTAGPLAN = "R4"
    Public Const DC_CMD_DELTAGPLANALL = "S4"
    Public Const DC_CMD_GETWOPLANCNT = "O4"
    Public Const DC_CMD_GETWOPLAN = "L4"
    Public Const DC_CMD_SETWOPLAN = "K4"
    Public Const DC_CMD_DELWOPLAN = "M4"
    Public Const DC_CMD_DELWOPLANALL = "N4"
    Public Const DC_CMD_DEVICELOGIN = "K6"
    Public Const DC_CMD_DEVICELOGOUT = "L6"
    Public Const DC_CMD_GETROUTING = "L2"
    Public Const DC_CMD_SETROUTING = "K2"
    Public Const DC_CMD_DELROUTING = "M2"
    Public Const DC_CMD_ALIVE_REQUEST = "B2"
    Public Const DC_CMD_SETDELIVERSTATE2 = "N8"
    Public Const DC_CMD_GETDEVICEREADER = "YA"
    Public Const DC_CMD_SETDEVICEREADER = "XA"
    Public Const DC_CMD_GETEVENTS_F5 = "UA"
    Public Const DC_CMD_GETEVENT_PTR_F6 = "VA"
    Public Const DC_CMD_GETFLASHDATA = "#"

#End Region
    ''' <summary>
    ''' Maps a command byte to a display name through a fixed Select Case. The cases test numeric
    ''' byte values, not the string constants above. Their order has no effect, since each value
    ''' appears only once.
    ''' </summary>
    Public Function DC_CommandDesc(ByVal bCommand As Byte) As String
        Select Case bCommand
            Case 35
                DC_CommandDesc = "GetFlashData"
            Case 81
                DC_CommandDesc = "GetSoltedorProdData"
            Case 85
                DC_CommandDesc = "GetVersion"
            Case 98
                DC_CommandDesc = "GetAliveRequest"
            Case 107
                DC_CommandDesc = "SetRoutingEntry"
            Case 109
                DC_CommandDesc = "DelRoutingEntry"
            Case 131
                DC_CommandDesc = "SetDateTime"
            Case 132
                DC_CommandDesc = "GetDateTime"
            Case 133
                DC_CommandDesc = "SetTrspAuth"
            Case 134
                DC_CommandDesc = "GetTrspAuth"
            Case 135
                DC_CommandDesc = "DelTrspAuth"
            Case 136
                DC_CommandDesc = "DelTrspAuthAll"
            Case 139
                DC_CommandDesc = "SetWoPlan"
            Case 140
                DC_CommandDesc = "GetWoPlan"
            Case 141
                DC_CommandDesc = "DelWoPlan"
            Case 142
                DC_CommandDesc = "DelWoPlanAll"
            Case 144
                DC_CommandDesc = "SetTagPlan"
            Case 145
                DC_CommandDesc = "GetTagPlan"
            Case 146
                DC_CommandDesc = "DelTagPlan"
            Case 147
                DC_CommandDesc = "DelTagPlanAll"
            Case 149
                DC_CommandDesc = "SetFerien"
            Case 152
                DC_CommandDesc = "DelFerienAll"
            Case 155
                DC_CommandDesc = "GetEvents"
            Case 159
                DC_CommandDesc = "GetEvtxMode"
            Case 161
                DC_CommandDesc = "SetSfWoPlan"
            Case 162
                DC_CommandDesc = "GetSfWoPlan"
            Case 164
                DC_CommandDesc = "SetSfDiv"
            Case 165
                DC_CommandDesc = "GetSfDiv"
            Case 166
                DC_CommandDesc = "GetSfState"
            Case 167
                DC_CommandDesc = "OpenDoor"
            Case 170
                DC_CommandDesc = "ConfigOnline"
            Case 173
                DC_CommandDesc = "SetSfTimes"
            Case 174
                DC_CommandDesc = "GetSfTimes"
            Case 175
                DC_CommandDesc = "SetDeviceConfig"
            Case 176
                DC_CommandDesc = "GetDeviceCconfig"
            Case 177
                DC_CommandDesc = "GetBatteryData"
            Case 226
                DC_CommandDesc = "GetEEParams"
            Case 231
                DC_CommandDesc = "SetRtcConfig"
            Case 182
                DC_CommandDesc = "SetMifareKey24"
            Case 183
                DC_CommandDesc = "GetMifareKey24"
            Case 186
                DC_CommandDesc = "SetMifareConfig"
            Case 187
                DC_CommandDesc = "GetMifareConfig"
            Case 188
                DC_CommandDesc = "SetSpecialTrsp"
            Case 189
                DC_CommandDesc = "GetSpecialTrsp"
            Case 191
                DC_CommandDesc = "DelSpecialTrspTyp"
            Case 206
                DC_CommandDesc = "SetDeliverState2"
            Case 232
                DC_CommandDesc = "GetRtcConfig"
            Case 245
                DC_CommandDesc = "GetEvents_F5"
            Case 246
                DC_CommandDesc = "GetEvent_Ptr_F6"
            Case 248
                DC_CommandDesc = "SetDeviceReader"
            Case 249
                DC_CommandDesc = "GetDeviceReader"
            ' Any byte without a case, including 0, yields the placeholder n.a. rather than an
            ' error.
            Case Else
                DC_CommandDesc = "n.a."
        End Select
    End Function

#Region "value-conversion functions"
    ''' <summary>
    ''' Prefixes &amp;H so that CByte parses v as hex, so "1F" gives 31. A string that is not hex or
    ''' exceeds FF raises an error, and the handler turns that into an exit with the default result
    ''' 0.
    ''' </summary>
    Public Function valHexStrB(ByVal v As String) As Byte
        On Error GoTo L1
        valHexStrB = CByte("&H" & v)
L0:     Exit Function
L1:     Resume L0
    End Function
    ''' <summary>
    ''' Parses v as hex into a Long first, so eight-digit values above Integer.MaxValue can still be
    ''' read. Any parse error jumps to L1 and resumes at L0 with lv still 0, which gives 0.
    ''' </summary>
    Public Function valHexStrI(ByVal v As String) As Integer
        On Error GoTo L1
        Dim t As String = "&H" & v
        Dim lv As Long
        lv = CLng(t)
        ' Values beyond the signed 32-bit range are re-read with Val before the narrowing below.
        If lv > 2147483647 Then
            lv = Val(t)
        End If
' Resume Next here means that if CInt overflows, the function returns its default 0 instead of
' raising.
L0:     On Error Resume Next
        valHexStrI = CInt(lv)
        Exit Function
L1:     Resume L0
    End Function
#End Region

#Region "printable-conversion functions"
    ''' <summary>
    ''' Left-pads the hex text with zeros and keeps the last stellen characters, so higher digits
    ''' are cut off: hex0(255, 4) gives 00FF and hex0(&amp;H12345, 4) gives 2345.
    ''' </summary>
    Public Function hex0(ByVal x As Long, ByVal stellen As Integer) As String
        hex0 = Right(StringS("0", stellen) & Hex(x), stellen)
    End Function
    ''' <summary>
    ''' In this Integer overload, Hex formats a negative x as its 32-bit two's complement, so
    ''' hex0(-1, 4) gives FFFF.
    ''' </summary>
    Public Function hex0(ByVal x As Integer, ByVal stellen As Integer) As String
        hex0 = Right(StringS("0", stellen) & Hex(x), stellen)
    End Function
    ''' <summary>
    ''' Reverses the order of the two-digit byte pairs in the padded hex, low byte first, so
    ''' &amp;H1234 with stellen 4 gives 3412. The loop steps down from the last pair and stops at
    ''' position 1, so with an odd stellen the leading single digit is not emitted: &amp;H123 with
    ''' stellen 3 gives 23.
    ''' </summary>
    Public Function hex0LoHi(ByVal x As Integer, ByVal stellen As Integer) As String
        Dim s As String = Right(StringS("0", stellen) & Hex(x), stellen)
        Dim u As String = ""
        For i As Integer = Len(s) - 1 To 1 Step -2
            u &= Mid(s, i, 2)
        Next
        hex0LoHi = u
    End Function
    ''' <summary>
    ''' Builds count copies of the first character of s; a count of 0 gives an empty string.
    ''' </summary>
    Public Function StringS(ByVal s As String, ByVal count As Integer) As String
        StringS = New String(CChar(s), count)
    End Function
    ''' <summary>
    ''' Counts whole seconds from 1970-01-01 00:00:00 to dt as given, without any time-zone
    ''' adjustment, and returns 0 for earlier dates.
    ''' </summary>
    Public Function Set_DateTimeS_1970(ByVal dt As Date) As Integer
        Dim t As Date = CDate("1970-01-01 00:00:00")
        Dim u As Long = DateDiff(DateInterval.Second, t, dt)
        If u < 0 Then
            Set_DateTimeS_1970 = 0
        Else
            ' Keeps the low 32 bits and reinterprets them as signed. XOR with &H80000000 and then
            ' subtracting it maps 0..&HFFFFFFFF onto Integer's range, so 3000000000 becomes
            ' -1294967296, while values up to 2147483647 pass through unchanged.
            Set_DateTimeS_1970 = CInt(((u And &HFFFFFFFFL) Xor &H80000000L) - &H80000000L)
        End If
    End Function
    ''' <summary>
    ''' Returns the number of complete five-minute steps since 1970-01-01 00:00:00, clamping earlier
    ''' dates to 0.
    ''' </summary>
    Public Function Set_DateTimeM5_1970(ByVal dt As Date) As Integer
        Dim t As Date = CDate("1970-01-01 00:00:00")
        Dim u As Long = DateDiff(DateInterval.Minute, t, dt)
        If u < 0 Then
            Set_DateTimeM5_1970 = 0
        Else
            ' Integer division drops the partial step: 2 hours 7 minutes after the epoch is 127
            ' minutes, which gives 25.
            u = u \ 5
            Set_DateTimeM5_1970 = (u And &HFFFFFFFF)
        End If
    End Function
    ''' <summary>
    ''' Formats each byte as two uppercase hex digits, optionally separated by dots with none after
    ''' the last. So {&amp;H0A, &amp;HFF} gives 0A.FF or 0AFF, and an empty array gives an empty
    ''' string.
    ''' </summary>
    Public Function ByteArrayToHexAscii(ByVal bData() As Byte, ByVal InsertDots As Boolean) As String
        Dim sb As New System.Text.StringBuilder
        Dim ln As Integer = bData.Length
        For i As Integer = 0 To ln - 1
            sb.Append(hex0(bData(i), 2))
            If InsertDots Then
                If i < ln - 1 Then
                    sb.Append(".")
                End If
            End If
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Starts from an empty array so that an empty string returns zero bytes; a nonzero length
    ''' counts as True in the If.
    ''' </summary>
    Public Function StringToByteArray(ByVal s As String) As Byte()
        Dim bytArr(-1) As Byte
        Dim ln As Integer = s.Length
        If ln Then
            ReDim bytArr(ln - 1)
            For i As Integer = 1 To ln
                ' Mid is 1-based, hence the i - 1 index. Each character's Asc code is masked to
                ' its low 8 bits, so "AB" yields {65, 66}.
                bytArr(i - 1) = CByte(Asc(Mid(s, i, 1)) And &HFF)
            Next
        End If
        Return bytArr
    End Function
#End Region

#Region "math functions"
    ''' <summary>
    ''' Ties return b, which is the same value; MaxI below does the same.
    ''' </summary>
    Public Function MinI(ByVal a As Integer, ByVal b As Integer) As Integer
        If a < b Then
            MinI = a
        Else
            MinI = b
        End If
    End Function
    Public Function MaxI(ByVal a As Integer, ByVal b As Integer) As Integer
        If a > b Then
            MaxI = a
        Else
            MaxI = b
        End If
    End Function
#End Region

End Module
