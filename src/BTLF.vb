''' <summary>
''' Wraps a serial-port RFID reader in a form, so replies can be marshalled onto its UI thread.
''' Every public read, write or select call goes through SendTagString. It sends an "@"-prefixed
''' command, then pumps the message loop until a reply or DelayTimer ends the wait. Received lines
''' are buffered on the port's thread and passed by Invoke to MyDataReceivedAll. ComRecNeu then uses
''' TLMCommand to pick the parser, storing the result in TagString. Two timers watch CTS: PowerTimer
''' lowers RTS after an idle spell when PowerCheck is on, and ShutTimer raises ReadyToShutDown when
''' CTS stays low.
''' </summary>
Public Class BTLF
    Inherits System.Windows.Forms.Form

    Private _DLLVersion = "BT_LF V1.1"

    ''' <summary>
    ''' Selects how ComRecNeu parses the next reply and must be set before SendTagString is called.
    ''' Select codes equal the tag type (0 to 7), reads use ten times the type plus 1 (31 for type
    ''' 3), writes use ten times the type plus 2 (32), 10 is the version query and 99 takes any line
    ''' as it stands.
    ''' </summary>
    Dim TLMCommand As Integer
    Dim TagString As String
    ''' <summary>
    ''' Last complete line, trimmed and without CRs. It is written on the port thread just before
    ''' Invoke. Callers that set TLMCommand 99 read it after SendTagString returns to get the raw
    ''' reply.
    ''' </summary>
    Dim scanline As String
    ''' <summary>
    ''' Partial input collected across DataReceived calls. It is guarded by recbufferlock because
    ''' SendTagString empties it on the UI thread.
    ''' </summary>
    Dim recbuffer As String = ""
    Dim recbufferlock As New Object
    Dim fActive As Boolean
    Dim fComport As Integer
    ''' <summary>
    ''' Set by SelectTag before the port is checked, so it records the last requested type even when
    ''' that select failed or never ran.
    ''' </summary>
    Dim fTagType As Integer
    Dim fPCheck As Boolean
    Dim fShutDownActive As Boolean
    ''' <summary>
    ''' Set only by select parsing in ComRecNeu and cleared at the start of each SelectTag. Reads
    ''' and writes, except the HDX read, return "- 1" while it is False.
    ''' </summary>
    Public IsTagSelect As Boolean
    Public TitanPassword As String = "00000000"
    Public Hitag2Password As String = "4D494B52"
    ''' <summary>
    ''' CRC field of the last HDX select or read reply, or the CRC computed for the last HDX write.
    ''' </summary>
    Public HDXCRC As String
    ''' <summary>
    ''' Raw reply to the Hitag S "hv" command. Command 1 parsing builds the tag ID from its first
    ''' eight characters.
    ''' </summary>
    Dim HitagUID As String
    ''' <summary>
    ''' The two eight-character IDs taken from the Hitag 2 login reply. The "kr 0" reply must match
    ''' one of them for the select to succeed.
    ''' </summary>
    Dim Hitag2UID As String
    Dim Hitag2UID1 As String
    Dim IsDown As Boolean = False
    Friend WithEvents SerialPort1 As New System.IO.Ports.SerialPort
    ''' <summary>
    ''' Its Enabled flag is the wait condition in SendTagString. ComRecNeu clears it on a recognised
    ''' reply, and its own Tick clears it after TimeOut milliseconds.
    ''' </summary>
    Private WithEvents DelayTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Started when CTS drops and stopped when CTS rises. ReadyToShutDown is raised only if CTS
    ''' stays low for the whole interval.
    ''' </summary>
    Private WithEvents ShutTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Idle timer for reader power: its tick lowers RTS. It is stopped while a command is sent and
    ''' restarted on each received line.
    ''' </summary>
    Private WithEvents PowerTimer As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Targets for Me.Invoke, which run the handlers on the form's UI thread. Invoke needs the
    ''' form's window handle to exist.
    ''' </summary>
    Dim MyDataReceived As New DataReceivedDelegate(AddressOf MyDataReceivedAll)
    Dim MyPinChange As New PinChangeDelegate(AddressOf Pinchange)

    Private Delegate Sub DataReceivedDelegate()
    Private Delegate Sub PinChangeDelegate()
    ''' <summary>
    ''' Direction is "&gt;" for a command sent by SendTagString and "&lt;" for a line received from
    ''' the reader.
    ''' </summary>
    Event TLMData(ByVal Sender As Object, ByVal Direction As String, ByVal Data As String)
    Event ReadyToShutDown(ByVal Sender As Object, ByVal ReaderDown As Boolean)
    ''' <summary>
    ''' IsDown is True when CTS is low, which includes a closed port because CTSInfo then returns
    ''' False.
    ''' </summary>
    Event PortDown(ByVal sender As Object, ByVal IsDown As Boolean)

    ReadOnly Property DLLVersion() As String
        Get
            Return _DLLVersion
        End Get
    End Property

    ''' <summary>
    ''' Setting it also starts or stops PowerTimer at once.
    ''' </summary>
    Property PowerCheck() As Boolean
        Set(ByVal Value As Boolean)
            fPCheck = Value
            SetPowerTimer(fPCheck)
        End Set
        Get
            Return fPCheck
        End Get
    End Property

    ''' <summary>
    ''' Milliseconds of quiet after the last reply before RTS is lowered.
    ''' </summary>
    Property PowerOnTime() As Integer
        Set(ByVal Value As Integer)
            PowerTimer.Interval = Value
        End Set
        Get
            PowerOnTime = PowerTimer.Interval
        End Get
    End Property

    ''' <summary>
    ''' Milliseconds SendTagString waits for a usable reply before giving up.
    ''' </summary>
    Property TimeOut() As Integer
        Set(ByVal Value As Integer)
            DelayTimer.Interval = Value
        End Set
        Get
            TimeOut = DelayTimer.Interval
        End Get
    End Property

    ''' <summary>
    ''' Returns False when the port is closed, because the return value is then never assigned.
    ''' CDInfo and DSRInfo behave the same way.
    ''' </summary>
    ReadOnly Property CTSInfo() As Boolean
        Get
            If SerialPort1.IsOpen = True Then
                CTSInfo = SerialPort1.CtsHolding
            End If
        End Get
    End Property

    ReadOnly Property CDInfo() As Boolean
        Get
            If SerialPort1.IsOpen = True Then
                CDInfo = SerialPort1.CDHolding
            End If
        End Get
    End Property

    ReadOnly Property DSRInfo() As Boolean
        Get
            If SerialPort1.IsOpen = True Then
                DSRInfo = SerialPort1.DsrHolding
            End If
        End Get
    End Property

    Property DTR() As Boolean
        Set(ByVal Value As Boolean)
            SerialPort1.DtrEnable = Value
        End Set
        Get
            DTR = SerialPort1.DtrEnable
        End Get
    End Property

    Property RTS() As Boolean
        Set(ByVal Value As Boolean)
            SerialPort1.RtsEnable = Value
        End Set
        Get
            RTS = SerialPort1.RtsEnable
        End Get
    End Property

    Property Comport() As String
        'Immer mit Format COMxy
        Set(ByVal Value As String)
            SerialPort1.PortName = Value
        End Set
        Get
            Comport = SerialPort1.PortName
        End Get
    End Property

    Property WriteTimeOut() As Integer
        Set(ByVal Value As Integer)
            SerialPort1.WriteTimeout = Value
        End Set
        Get
            WriteTimeOut = SerialPort1.WriteTimeout
        End Get
    End Property

    Property ReadTimeOut() As Integer
        Set(ByVal Value As Integer)
            SerialPort1.ReadTimeout = Value
        End Set
        Get
            ReadTimeOut = SerialPort1.ReadTimeout
        End Get
    End Property

    Property Active() As Boolean
        Set(ByVal Value As Boolean)
            If Value = True Then
                ' Opening always resets both timeouts to 1000 ms, so values set with ReadTimeOut
                ' or WriteTimeOut only last if they are set after Active is True.
                SerialPort1.ReadTimeout = 1000
                SerialPort1.WriteTimeout = 1000
                SerialPort1.Open()
                SerialPort1.DtrEnable = True
                SerialPort1.RtsEnable = True
            Else
                ' Lowering DTR and RTS before Close drops the lines the reader sees. Errors from
                ' Close are ignored so that deactivation always finishes.
                SerialPort1.DtrEnable = False
                SerialPort1.RtsEnable = False
                Try
                    SerialPort1.Close()
                Catch ex As Exception

                End Try

            End If

            ' Passes True only when the port is open and PowerCheck is on. In every other case the
            ' power-off timer is stopped or stays off, since SetPowerTimer(True) does nothing
            ' without fPCheck.
            SetPowerTimer(SerialPort1.IsOpen = fPCheck)
            ' Lets listeners know the CTS state straight after the port opens or closes.
            RaiseEvent PortDown(Me, Not CTSInfo)
        End Set
        Get
            Active = SerialPort1.IsOpen
        End Get
    End Property

    ''' <summary>
    ''' Gate for ReadyToShutDown: ShutTimer_Tick raises the event only while this is True.
    ''' </summary>
    Property ShutDownActive() As Boolean
        Set(ByVal Value As Boolean)
            fShutDownActive = Value
        End Set
        Get
            ShutDownActive = fShutDownActive
        End Get
    End Property

    ''' <summary>
    ''' Returns True without contacting the reader when the last select was Hitag S and it is still
    ''' marked selected. Otherwise it sends the version and select commands and checks scanline
    ''' straight after the writes, without waiting for the reply. Types other than 1 return False.
    ''' </summary>
    Private Function CheckTag(ByVal TagType As Integer) As Boolean
        ReaderOnActive(True)
        Select Case TagType
            Case 1 'Hitag S (48 Bit Identifier)
                CheckTag = ((fTagType = 1) And IsTagSelect)
                If CheckTag = False Then
                    scanline = ""
                    SerialPort1.WriteLine("@hv" & vbCr)
                    scanline = ""
                    SerialPort1.WriteLine("@hS" & vbCr)
                    If scanline Like "*+ *" Then
                        IsTagSelect = True
                        fTagType = 1
                        CheckTag = True
                    End If
                End If
            Case 2 'Hitag 1 (Honeywell/Merlin)
            Case Else
        End Select

    End Function

    ''' <summary>
    ''' Runs on the UI thread for each complete line. It reports the line and CTS, parses it, then
    ''' restarts the power-off timer, because a reply shows the reader is awake.
    ''' </summary>
    Private Sub MyDataReceivedAll()
        RaiseEvent TLMData(Me, "<", scanline)
        RaiseEvent PortDown(Me, Not CTSInfo)

        ComRecNeu(scanline)
        SetPowerTimer(True)
    End Sub

    ''' <summary>
    ''' Order matters: mode 99 takes any line, then an "Error: 54" line, then any reply containing
    ''' "- 1" to "- 6" is kept whole as an error code. Only after these does per-command parsing
    ''' run. A line that matches no branch leaves DelayTimer running, so SendTagString waits out
    ''' TimeOut and returns False.
    ''' </summary>
    Private Sub ComRecNeu(ByVal RecBuff As String)
        Dim i As Integer

        If RecBuff.Length > 0 Then
            If TLMCommand = 99 Then
                DelayTimer.Enabled = False
                TagString = RecBuff
            ElseIf RecBuff Like "*Error: 54*" Then
                DelayTimer.Enabled = False
                TagString = Trim(RecBuff)
                Exit Sub
            ElseIf ((RecBuff Like "*- 1*") Or (RecBuff Like "*- 2*") Or (RecBuff Like "*- 3*") Or (RecBuff Like "*- 4*") Or (RecBuff Like "*- 5*") Or (RecBuff Like "*- 6*")) Then
                DelayTimer.Enabled = False
                TagString = RecBuff
            ElseIf TLMCommand = 10 Then
                DelayTimer.Enabled = False
                TagString = RecBuff
            ElseIf TLMCommand = 0 Then  'Alle Titan Tag
                If RecBuff Like "*+ *" Then
                    DelayTimer.Enabled = False
                    ' The ID starts after the first space. For "+ 12345678" the space is at 2, so
                    ' i is 3 and Mid from 3 returns "12345678". Modes 0 and 2 take 10 and 16
                    ' characters the same way.
                    i = InStr(RecBuff, " ", CompareMethod.Binary) + 1
                    TagString = Mid(RecBuff, i, 10)
                    IsTagSelect = True
                End If
            ElseIf TLMCommand = 1 Then  'Hitag
                If RecBuff Like "*+ *" Then
                    DelayTimer.Enabled = False
                    i = InStr(RecBuff, " ", CompareMethod.Binary) + 1
                    ' The reply text is not used here. The ID is the first four byte pairs of the
                    ' saved "hv" reply in reverse order, so "AABBCCDD..." becomes "DDCCBBAA".
                    If HitagUID.Length >= 8 Then
                        TagString = Mid(HitagUID, 7, 2) & Mid(HitagUID, 5, 2) & Mid(HitagUID, 3, 2) & Mid(HitagUID, 1, 2)
                        IsTagSelect = True
                    End If
                End If
            ElseIf TLMCommand = 2 Then
                If RecBuff Like "*+ *" Then
                    DelayTimer.Enabled = False
                    i = InStr(RecBuff, " ", CompareMethod.Binary) + 1
                    TagString = Mid(RecBuff, i, 16)
                    IsTagSelect = True
                End If
            ElseIf TLMCommand = 3 Then
                If RecBuff Like "*+ *" Then
                    DelayTimer.Enabled = False
                    i = InStr(RecBuff, " ", CompareMethod.Binary) + 1
                    TagString = Mid(RecBuff, i, 8)
                    IsTagSelect = True
                End If
            ElseIf TLMCommand = 4 Then
                'HDX
                If ((RecBuff Like "*+ r*") Or (RecBuff Like "*+ m*") Or (RecBuff Like "*+ w*")) Then
                    DelayTimer.Enabled = False
                    ' Assumes the layout "+ r <16 data chars> <4 CRC chars>". Index 2 is the r, m
                    ' or w marker, 4 to 19 are the data and 21 to 24 are the CRC. The marker is
                    ' kept as the first character of the result.
                    TagString = RecBuff.Substring(2, 1) & RecBuff.Substring(4, 16)
                    HDXCRC = RecBuff.Substring(21, 4)
                    IsTagSelect = True
                End If
            ElseIf TLMCommand = 5 Then
                'Hitag2 Select
                Dim HitagSelectID As String
                If RecBuff Like "*+ *" Then
                    DelayTimer.Enabled = False
                    i = InStr(RecBuff, " ", CompareMethod.Binary) + 1
                    ' A "+ " reply shorter than 10 characters stops the wait but leaves TagString
                    ' empty, so the select fails. A reply whose ID matches neither login UID is
                    ' turned into "- 1".
                    If RecBuff.Length >= 10 Then
                        HitagSelectID = RecBuff.Substring(2, 8)
                        If (HitagSelectID = Hitag2UID) Or (HitagSelectID = Hitag2UID1) Then
                            TagString = HitagSelectID
                            IsTagSelect = True
                        Else
                            TagString = "- 1"
                        End If
                    End If
                End If
            ElseIf TLMCommand = 6 Then
                If RecBuff Like "*+ *" Then
                    DelayTimer.Enabled = False
                    i = InStr(RecBuff, " ", CompareMethod.Binary) + 1
                    TagString = Mid(RecBuff, i, 8)
                    IsTagSelect = True
                End If
            ElseIf TLMCommand = 7 Then  'EMBlock
                If RecBuff Like "*+ *" Then
                    DelayTimer.Enabled = False
                    i = InStr(RecBuff, " ", CompareMethod.Binary) + 1
                    TagString = Mid(RecBuff, i, 8)
                    IsTagSelect = True
                ElseIf RecBuff Like "*- 3*" Then
                    DelayTimer.Enabled = False
                    TagString = "- 3"

                End If
            ElseIf TLMCommand = 11 Then
                ' Read replies (modes 11, 31, 41, 51, 61 and 71) set TagString but leave
                ' IsTagSelect as it was.
                If RecBuff Like "*+ *" Then
                    DelayTimer.Enabled = False
                    i = InStr(RecBuff, " ", CompareMethod.Binary) + 1
                    TagString = Mid(RecBuff, i, 8)
                End If
            ElseIf TLMCommand = 31 Then
                If RecBuff Like "*+ *" Then
                    DelayTimer.Enabled = False
                    i = InStr(RecBuff, " ", CompareMethod.Binary) + 1
                    TagString = Mid(RecBuff, i, 8)
                End If
            ElseIf TLMCommand = 41 Then
                'HDX
                If ((RecBuff Like "*+ r*") Or (RecBuff Like "*+ m*")) Then
                    DelayTimer.Enabled = False
                    ' Same layout as mode 4, but without the marker character, so only the 16 data
                    ' characters are returned.
                    TagString = RecBuff.Substring(4, 16)
                    HDXCRC = RecBuff.Substring(21, 4)
                End If
            ElseIf TLMCommand = 51 Then
                If RecBuff Like "*+ *" Then
                    DelayTimer.Enabled = False
                    i = InStr(RecBuff, " ", CompareMethod.Binary) + 1
                    TagString = Mid(RecBuff, i, 8)
                End If
            ElseIf TLMCommand = 61 Then
                If RecBuff Like "*+ *" Then
                    DelayTimer.Enabled = False
                    i = InStr(RecBuff, " ", CompareMethod.Binary) + 1
                    TagString = Mid(RecBuff, i, 8)
                End If
            ElseIf TLMCommand = 71 Then  'EMBlock
                If RecBuff Like "*+ *" Then
                    DelayTimer.Enabled = False
                    i = InStr(RecBuff, " ", CompareMethod.Binary) + 1
                    TagString = Mid(RecBuff, i, 8)
                End If
            ElseIf TLMCommand = 12 Then
                ' Write replies (modes 12 to 72) are returned whole. Callers decide from the text
                ' whether the write succeeded.
                DelayTimer.Enabled = False
                TagString = RecBuff
            ElseIf TLMCommand = 32 Then
                DelayTimer.Enabled = False
                TagString = RecBuff
            ElseIf TLMCommand = 42 Then
                DelayTimer.Enabled = False
                If RecBuff Like "*+*" Then TagString = "+"
                TagString = RecBuff
            ElseIf TLMCommand = 52 Then
                DelayTimer.Enabled = False
                TagString = RecBuff
            ElseIf TLMCommand = 62 Then
                DelayTimer.Enabled = False
                TagString = RecBuff
            ElseIf TLMCommand = 72 Then
                DelayTimer.Enabled = False
                TagString = RecBuff
            End If
        Else
            'Do Nothing
        End If

    End Sub

    ''' <summary>
    ''' Sends "hv" and collects its reply without SendTagString. The reply can only arrive through
    ''' Invoke once the UI thread processes messages, hence DoEvents on both sides of the sleep. It
    ''' then sends "hS" under mode 3 and starts DelayTimer without waiting for the result.
    ''' </summary>
    Private Sub HitagS()
        'Kann direkt nur für HITAG S verwendet werden!

        Try
            ReaderOnActive(True)
            TagString = ""
            HitagUID = ""
            TLMCommand = 99
            scanline = ""
            SerialPort1.WriteLine("@hv" & vbCr)

            Application.DoEvents()
            System.Threading.Thread.Sleep(200)
            Application.DoEvents()
            TagString = scanline
            If TagString <> "" Then
                HitagUID = Trim(TagString)
            End If
            TLMCommand = 3
            scanline = ""
            SerialPort1.WriteLine("@hS" & vbCr)
            DelayTimer.Enabled = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Synchronous command call used by every public operation. DoEvents lets the Invoke from the
    ''' port thread run MyDataReceivedAll, which fills TagString and clears DelayTimer. The result
    ''' is True only if a parsed reply arrived before TimeOut. Because the message loop keeps
    ''' running, UI events can re-enter this class during the wait.
    ''' </summary>
    Private Function SendTagString(ByVal RData As String) As Boolean
        RaiseEvent TLMData(Me, ">", RData)
        ' Power-off is paused so RTS cannot drop while the command is in flight. The reply's
        ' arrival restarts the timer.
        SetPowerTimer(False)

        ReaderOnActive(True)
        ' TagString and scanline are cleared first, so an empty TagString afterwards means no
        ' usable reply came.
        TagString = ""

        scanline = ""
        SyncLock recbufferlock
            recbuffer = ""
        End SyncLock
        ' WriteLine adds SerialPort.NewLine after the vbCr, so the reader receives "@", the
        ' command, CR and then the newline. The receive buffer is cleared first so the reply is not
        ' appended to an earlier line.
        SerialPort1.WriteLine("@" & RData & vbCr)

        ' The wait ends only when DelayTimer is disabled. With TimeOut at 2000 a reader that stays
        ' silent holds this loop for about two seconds.
        DelayTimer.Enabled = True
        While (DelayTimer.Enabled)
            Application.DoEvents()
        End While


        SendTagString = (TagString <> "")
    End Function

    ''' <summary>
    ''' Returns "" unless the input is exactly 16 hex characters. The first eight become the high
    ''' word and the last eight the low word, and the result is four uppercase hex digits.
    ''' </summary>
    Private Function GetHDXCRC(ByVal HDXData As String) As String
        Dim crc As Long
        GetHDXCRC = ""

        If HDXData.Length <> 16 Then
            Exit Function
        End If

        Dim Data1 As String = HDXData.Substring(0, 8)
        Dim Data2 As String = HDXData.Substring(8, 8)

        Dim intData1 As Long
        Dim intData2 As Long

        ' Values from 80000000 up come back negative and are sign-extended into the Long.
        ' compute_crc only reads the low 32 bits of each word, so the result is unchanged.
        intData1 = Convert.ToInt32(Data1, 16)
        intData2 = Convert.ToInt32(Data2, 16)

        crc = compute_crc(intData1, intData2)
        GetHDXCRC = crc.ToString("X4")

    End Function

    ''' <summary>
    ''' CRC-16 with the bit-reversed CCITT polynomial 0x8408 and a start value of 0. Bits are fed
    ''' least significant first: all 32 of lo32, then all 32 of hi32. crc stays within 16 bits and
    ''' non-negative, so the right shifts bring in zeros.
    ''' </summary>
    Private Function compute_crc(ByVal hi32 As Long, ByVal lo32 As Long) As Long
        Dim crc As Long = 0
        Dim i As Integer
        For i = 0 To 31 ' 1st long
            If ((lo32 Xor crc) And &H1) = 1 Then
                crc = crc >> 1
                crc = crc Xor &H8408
            Else
                crc = crc >> 1
            End If
            lo32 = lo32 >> 1
        Next

        For i = 0 To 31 ' 2nd long
            If ((hi32 Xor crc) And &H1) = 1 Then
                crc = crc >> 1
                crc = crc Xor &H8408
            Else
                crc = crc >> 1
            End If
            hi32 = hi32 >> 1
        Next
        compute_crc = crc
    End Function
    ''' <summary>
    ''' Removes the first CR, then the first LF, then the first CRLF left over. For "ab" &amp;
    ''' vbCrLf &amp; vbCrLf the three steps give "ab", LF, CR, LF, then "ab", CR, LF, then "ab".
    ''' </summary>
    Private Function DeleteChars(ByVal Value As String) As String
        Dim index As Integer = Value.IndexOf(Chr(13))
        If (index <> -1) Then
            Value = Value.Remove(index, 1)
        End If
        index = Value.IndexOf(Chr(10))
        If (index <> -1) Then
            Value = Value.Remove(index, 1)
        End If
        index = Value.IndexOf(Chr(13) & Chr(10))
        If (index <> -1) Then
            Value = Value.Remove(index, 2)
        End If
        DeleteChars = Value
    End Function


    ''' <summary>
    ''' Result codes: "- 9" for types 0 and 2, "- 3" when Data is not 8 hex characters (16 for HDX),
    ''' "- 1" when no tag is selected, and "- 2" when no reply came in time. Otherwise it returns
    ''' the reader's raw reply. Type -1 and unknown types return "".
    ''' </summary>
    Function WriteTagData(ByVal TagType As Integer, ByVal Block As String, ByVal Data As String) As String
        WriteTagData = ""

        Select Case TagType
            Case -1
            Case 0
                WriteTagData = "- 9"
            Case 1 'Hitag S (48 Bit Identifier)
                ' TLMCommand is set before the checks, so it changes even when the function
                ' returns early.
                TLMCommand = 12
                If IsTagSelect = True Then
                    If Data.Length <> 8 Then
                        WriteTagData = "- 3"
                        Exit Function
                    End If
                    If SendTagString("hw " & Block & " 0x" & Data) = True Then
                        WriteTagData = TagString
                    Else
                        WriteTagData = "- 2"
                    End If
                Else
                    WriteTagData = "- 1"
                End If
            Case 2 'Hitag 1 (Honeywell/Merlin)
                WriteTagData = "- 9"
            Case 3 'EM2002 Block
                TLMCommand = 32
                If IsTagSelect = True Then
                    If Data.Length <> 8 Then
                        WriteTagData = "- 3"
                        Exit Function
                    End If

                    If SendTagString("qw " & Block & " 0x" & Data) = True Then
                        WriteTagData = TagString
                    Else
                        WriteTagData = "- 2"
                    End If
                Else
                    WriteTagData = "- 1"
                End If
            Case 4 'HDX
                TLMCommand = 42
                If IsTagSelect = True Then
                    If Data.Length <> 16 Then
                        WriteTagData = "- 3"
                        Exit Function
                    End If

                    ' The reader command carries the CRC of the 16 data characters after the data
                    ' itself.
                    HDXCRC = GetHDXCRC(Data)

                    If SendTagString("xmp " & Block & " 0x" & Data & " 0x" & HDXCRC) = True Then
                        WriteTagData = TagString
                    Else
                        WriteTagData = "- 2"
                    End If
                Else
                    WriteTagData = "- 1"
                End If
            Case 5 'Hitag 2
                TLMCommand = 52
                If IsTagSelect = True Then
                    If Data.Length <> 8 Then
                        WriteTagData = "- 3"
                        Exit Function
                    End If
                    If SendTagString("kw " & Block & " 0x" & Data) = True Then
                        WriteTagData = TagString
                    Else
                        WriteTagData = "- 2"
                    End If
                Else
                    WriteTagData = "- 1"
                End If
            Case 6 'HID Block
                TLMCommand = 62
                If IsTagSelect = True Then
                    If Data.Length <> 8 Then
                        WriteTagData = "- 3"
                        Exit Function
                    End If
                    If SendTagString("vw " & Block & " 0x" & Data) = True Then
                        WriteTagData = TagString
                    Else
                        WriteTagData = "- 2"
                    End If
                Else
                    WriteTagData = "- 1"
                End If
            Case 7 'EMBlock
                TLMCommand = 72
                If IsTagSelect = True Then
                    If Data.Length <> 8 Then
                        WriteTagData = "- 3"
                        Exit Function
                    End If
                    If SendTagString("tw " & Block & " 0x" & Data) = True Then
                        WriteTagData = TagString
                    Else
                        WriteTagData = "- 2"
                    End If
                Else
                    WriteTagData = "- 1"
                End If
        End Select
    End Function

    ''' <summary>
    ''' Returns the block value parsed from the reply: 8 characters after the first space, or 16
    ''' data characters for HDX with the CRC stored in HDXCRC. Failures return "- 1" or "- 2" as in
    ''' WriteTagData. Types -1, 0 and 2 return "".
    ''' </summary>
    Function ReadTagData(ByVal TagType As Integer, ByVal Block As String) As String
        ReadTagData = ""
        Select Case TagType
            Case -1
            Case 0
            Case 1 'Hitag S (48 Bit Identifier)
                TLMCommand = 11
                If IsTagSelect = True Then
                    If SendTagString("hr " & Block) = True Then
                        ReadTagData = TagString
                    Else
                        ReadTagData = "- 2"
                    End If
                Else
                    ReadTagData = "- 1"
                End If

            Case 2 'Hitag 1 (Honeywell/Merlin)
            Case 3 'EM2002 Block
                TLMCommand = 31
                If IsTagSelect = True Then
                    If SendTagString("qr " & Block) = True Then
                        ReadTagData = TagString
                    Else
                        ReadTagData = "- 2"
                    End If
                Else
                    ReadTagData = "- 1"
                End If
            Case 4 'HDX
                TLMCommand = 41
                ' The HDX read needs no prior select and returns "- 1" on a timeout.
                If SendTagString("xmg " & Block) = True Then
                    ReadTagData = TagString
                Else
                    ReadTagData = "- 1"
                End If

            Case 5 'Hitag 2
                TLMCommand = 51
                If IsTagSelect = True Then
                    If SendTagString("kr " & Block) = True Then
                        ReadTagData = TagString
                    Else
                        ReadTagData = "- 2"
                    End If
                Else
                    ReadTagData = "- 1"
                End If
            Case 6 'HID Block
                TLMCommand = 61
                If IsTagSelect = True Then
                    If SendTagString("vr " & Block) = True Then
                        ReadTagData = TagString
                    Else
                        ReadTagData = "- 2"
                    End If
                Else
                    ReadTagData = "- 1"
                End If
            Case 7 'EMBlock
                TLMCommand = 71
                If IsTagSelect = True Then
                    If SendTagString("tr " & Block) = True Then
                        ReadTagData = TagString
                    Else
                        ReadTagData = "- 2"
                    End If
                Else
                    ReadTagData = "- 1"
                End If
        End Select

    End Function

    Function SelectTag(ByVal TagType As Integer) As String
        SelectTag = ""
        ' "- 99" is returned when the port is inactive, a command times out or the type is
        ' unknown.
        SelectTag = "- 99"
        IsTagSelect = False

        fTagType = TagType

        If Active = False Then Exit Function

        Select Case fTagType
            Case -1
            Case 0 'Titan (64 Bit Identifier)
                TLMCommand = 0
                TagString = ""
                If SendTagString("ru") = True Then
                    SelectTag = TagString
                    Exit Function
                End If
            Case 1 'Hitag S (48 Bit Identifier)
                TagString = ""
                HitagUID = ""
                TLMCommand = 99
                scanline = ""

                ' Step one, under mode 99: the raw "hv" reply is saved as HitagUID. SendTagString
                ' clears scanline before sending, so scanline now holds this reply.
                If SendTagString("hv") = True Then
                    TagString = scanline
                    If TagString <> "" Then
                        HitagUID = Trim(TagString)
                    Else
                        SelectTag = "- 1"
                        Exit Function
                    End If
                    ' Step two: the "hS" reply is parsed under mode 1, which returns the reordered
                    ' ID and marks the tag selected.
                    TLMCommand = 1
                    If SendTagString("hS") = True Then
                        SelectTag = TagString
                        Exit Function
                    End If
                End If
            Case 2 'Hitag 1 (Honeywell/Merlin)
                TLMCommand = 2
                If SendTagString("rz") = True Then
                    SelectTag = TagString
                    Exit Function
                End If

            Case 3 'EM2002 Block
                TLMCommand = 3
                If SendTagString("qr0") = True Then
                    SelectTag = TagString
                    Exit Function
                End If
            Case 4 'HDX
                TLMCommand = 4
                HDXCRC = ""
                If SendTagString("xmr") = True Then
                    SelectTag = TagString
                    Exit Function
                End If
            Case 5 'Hitag2 (40 Bit Identifier)
                Hitag2UID = ""
                TagString = ""
                TLMCommand = 99
                scanline = ""
                ' The login reply must contain "+". Characters 2 to 9 and 10 to 17 (fewer or none on
                ' a shorter reply) are kept as the two UIDs that the "kr 0 " reply is matched
                ' against under command 5.
                If SendTagString("kap 0x" & Hitag2Password & " 0") = True Then
                    TagString = scanline
                    If (TagString <> "") And (TagString Like "*+*") Then
                        If TagString.Length >= 10 Then
                            Hitag2UID = TagString.Substring(2, 8)
                            Hitag2UID1 = Mid(TagString, 11, 8)
                        End If
                        TLMCommand = 5
                        If SendTagString("kr 0 ") = True Then
                            SelectTag = TagString
                            Exit Function
                        End If
                    Else
                        SelectTag = "- 1"
                        If TagString Like "*Error: 54*" Then
                            SelectTag = TagString
                        End If
                        Exit Function
                    End If
                End If
            Case 6 'HID Block
                TLMCommand = 6
                If SendTagString("vr0") = True Then
                    SelectTag = TagString
                    Exit Function
                End If
                Exit Function
            Case 7 'EMBlock
                TagString = ""
                TLMCommand = 99
                scanline = ""

                ' Logs in with TitanPassword. A "+" reply is followed by a read of block 32, which
                ' selects the tag. Any other login reply is returned unchanged.
                If SendTagString("tl 0x" & TitanPassword) = True Then
                    TagString = scanline
                    If TagString Like "*+*" Then
                        TLMCommand = 7
                        If SendTagString("tr 32 ") = True Then
                            SelectTag = TagString
                            Exit Function
                        End If
                    Else
                        SelectTag = TagString
                        Exit Function
                    End If
                End If

        End Select

    End Function

    ''' <summary>
    ''' Both passwords must be exactly 8 characters, otherwise "" is returned and nothing is sent.
    ''' If the select fails, Hitag2Password stays set to OldPassword.
    ''' </summary>
    Function ChangeHitag2Password(ByVal OldPassword As String, ByVal NewPassword As String) As String
        ChangeHitag2Password = ""

        If OldPassword.Length <> 8 Then
            Exit Function
        End If

        If NewPassword.Length <> 8 Then
            Exit Function
        End If

        ' SelectTag(5) logs in with Hitag2Password, so the old password is the one sent in the
        ' "kap" command.
        Hitag2Password = OldPassword
        ChangeHitag2Password = SelectTag(5)

        ' A select reply containing "-" is returned as it stands. Otherwise the new password is
        ' written to block 1, and later selects log in with it.
        If ChangeHitag2Password Like "*-*" Then
            Exit Function
        Else
            ChangeHitag2Password = WriteTagData(5, "1", NewPassword)
            Hitag2Password = NewPassword
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Both passwords must be exactly 8 characters or "" is returned. It returns the raw "ts" reply
    ''' and leaves TitanPassword unchanged, so later type 7 selects still log in with the stored
    ''' value.
    ''' </summary>
    Function ChangeTitanPassword(ByVal OldPassword As String, ByVal NewPassword As String) As String
        ChangeTitanPassword = ""

        If OldPassword.Length <> 8 Then
            Exit Function
        End If

        If NewPassword.Length <> 8 Then
            Exit Function
        End If

        Dim OldPasswordWithPass As String
        Dim NewPasswordWithPass As String

        OldPasswordWithPass = "0x" & OldPassword
        NewPasswordWithPass = "0x" & NewPassword

        ChangeTitanPassword = SendDataToReader("ts " & OldPasswordWithPass & " " & NewPasswordWithPass)

    End Function

    ''' <summary>
    ''' Appends the hex code of each character without zero padding, so "AB" gives "4142".
    ''' </summary>
    Function ASCIIToHex(ByVal Input As String) As String
        Dim AktHex As String
        Dim i As Integer
        Dim w As Integer
        Dim HexString As String
        ASCIIToHex = ""
        For i = 1 To Len(Input)
            w = Asc(Mid(Input, i, 2))
            AktHex = Hex(w)
            HexString = HexString + AktHex
        Next i
        ASCIIToHex = Trim(HexString)
    End Function

    ''' <summary>
    ''' Reads the input two hex digits at a time and drops zero bytes, so "414200" gives "AB". An
    ''' odd length makes the last step read a single digit.
    ''' </summary>
    Function HexToASCII(ByVal Input As String) As String
        Dim AktDez As Integer
        Dim i As Integer
        Dim AktChar As String
        Dim ASCString As String
        ASCString = ""
        For i = 1 To Len(Input) Step 2
            AktDez = CInt("&H" & Mid(Input, i, 2))
            If Chr(AktDez) <> Chr(0) Then
                AktChar = Chr(AktDez)
                ASCString = ASCString + AktChar
            End If
        Next i
        HexToASCII = ASCString
    End Function

    ''' <summary>
    ''' Returns "" when the port is inactive or the reader gives no reply in time. Otherwise it
    ''' returns the raw "sv" reply without LFs, and without CRs when one appears after the first
    ''' character.
    ''' </summary>
    Function GetVersion() As String
        GetVersion = ""
        If Active = False Then Exit Function
        TLMCommand = 10
        If SendTagString("sv") = True Then
            GetVersion = TagString
            If GetVersion.IndexOf(Chr(10)) > -1 Then
                GetVersion = GetVersion.Replace(Chr(10), "")
            End If
            If GetVersion.IndexOf(Chr(13)) > 0 Then
                GetVersion = GetVersion.Replace(Chr(13), "")
                GetVersion = Trim(GetVersion)
            End If
        End If
    End Function

    ''' <summary>
    ''' Raw pass-through: any reply line ends the wait under mode 99 and is returned whole, or "" on
    ''' a timeout. SendTagString adds the "@" prefix.
    ''' </summary>
    Function SendDataToReader(ByVal Command As String) As String
        SendDataToReader = ""
        TLMCommand = 99
        If SendTagString(Command) = True Then
            SendDataToReader = TagString
        End If
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread and gathers chunks in recbuffer until a CR appears after the
    ''' first character. The buffer is then emptied into scanline, with CRs removed and trimmed,
    ''' and Invoke hands the line to the UI thread. Invoke waits until that thread has handled it.
    ''' </summary>
    Private Sub SerialPort1_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived
        Dim line As String = ""
        SyncLock recbufferlock
            recbuffer = recbuffer & SerialPort1.ReadExisting
            ' A CR at index 0 does not end a line. A chunk made only of a CR stays buffered until
            ' a later chunk brings another CR further on.
            If recbuffer.IndexOf(Chr(13)) > 0 Then
                line = Trim(recbuffer.Replace(Chr(13), ""))
                recbuffer = ""
            End If
        End SyncLock
        If line.Length > 0 Then
            scanline = line
            Me.Invoke(MyDataReceived)
        End If
    End Sub

    ''' <summary>
    ''' Timeout path: disabling the timer ends the wait loop in SendTagString with TagString still
    ''' empty.
    ''' </summary>
    Private Sub DelayTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles DelayTimer.Tick
        DelayTimer.Enabled = False
    End Sub

    ''' <summary>
    ''' Sets the defaults: 9600 baud 8N1 on COM1 with DTR and RTS low, a 2000 ms reply wait, 3000 ms
    ''' of low CTS before shutdown and 2000 ms of idle time before power-off.
    ''' </summary>
    Private Sub Init()
        SerialPort1.BaudRate = 9600
        SerialPort1.DataBits = 8
        SerialPort1.Parity = IO.Ports.Parity.None
        SerialPort1.StopBits = IO.Ports.StopBits.One
        SerialPort1.DtrEnable = False
        SerialPort1.RtsEnable = False
        SerialPort1.PortName = "COM1"
        DelayTimer.Interval = 2000
        ShutTimer.Interval = 3000
        PowerTimer.Interval = 2000
        TLMCommand = 99
        RaiseEvent PortDown(Me, Not CTSInfo)
    End Sub

    ''' <summary>
    ''' Stops all three timers first so no tick runs against a closing port. It then closes through
    ''' Active, which also lowers DTR and RTS.
    ''' </summary>
    Private Sub DeInit()
        DelayTimer.Enabled = False
        ShutTimer.Enabled = False
        PowerTimer.Enabled = False
        Active = False

    End Sub

    ''' <summary>
    ''' Raises ReadyToShutDown only when ShutDownActive is set and CTS is still low at the tick, on
    ''' a port still open.
    ''' </summary>
    Private Sub ShutTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShutTimer.Tick
        ShutTimer.Enabled = False
        If fShutDownActive = True Then
            If SerialPort1.IsOpen AndAlso SerialPort1.CtsHolding = False Then
                RaiseEvent ReadyToShutDown(Me, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after a CTS change. CTS low arms ShutTimer and CTS high cancels it, so
    ''' a short CTS dip raises no shutdown event.
    ''' </summary>
    Private Sub Pinchange()
        If SerialPort1.IsOpen Then
            If SerialPort1.CtsHolding = False Then
                ShutTimer.Enabled = True
            Else
                ShutTimer.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only CTS changes are acted on. The call is sent to the UI thread because the timers it
    ''' touches are Windows Forms timers.
    ''' </summary>
    Private Sub SerialPort1_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs) Handles SerialPort1.PinChanged

        Select Case e.EventType

            Case IO.Ports.SerialPinChange.Break
            Case IO.Ports.SerialPinChange.CDChanged
            Case IO.Ports.SerialPinChange.CtsChanged
                Me.Invoke(MyPinChange)
            Case IO.Ports.SerialPinChange.DsrChanged
            Case IO.Ports.SerialPinChange.Ring
        End Select
    End Sub


    ''' <summary>
    ''' True starts PowerTimer only while PowerCheck is on. False always stops it.
    ''' </summary>
    Private Sub SetPowerTimer(ByVal active As Boolean)
        Try
            If active Then
                If fPCheck Then PowerTimer.Enabled = True
            Else
                PowerTimer.Enabled = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Acts only while PowerCheck is on and the port is open. True wakes the reader by raising RTS,
    ''' waiting 100 ms and sending "."; the power-off timer is armed only if CTS is then high. False
    ''' lowers RTS. Nothing is done if CTS is already high.
    ''' </summary>
    Private Sub ReaderOnActive(ByVal Active As Boolean)
        If Not fPCheck Then Exit Sub

        If Not SerialPort1.IsOpen Then Exit Sub

        If Active Then
            If Not CTSInfo Then
                RTS = True
                System.Threading.Thread.Sleep(100)
                If SerialPort1.IsOpen Then SerialPort1.WriteLine(".")
                If CTSInfo Then SetPowerTimer(True)
            End If
        Else
            RTS = False
        End If
    End Sub

    ''' <summary>
    ''' Fires after PowerOnTime ms without a reply or command. The timer is stopped before RTS is
    ''' lowered, so it fires only once until it is re-armed.
    ''' </summary>
    Private Sub PowerTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles PowerTimer.Tick
        SetPowerTimer(False)
        ReaderOnActive(False)
    End Sub

    ''' <summary>
    ''' Only sets up the port and timers; the port stays closed until Active is set to True.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    ''' <summary>
    ''' DeInit runs only on an explicit Dispose, so the port is closed and the timers are stopped
    ''' before the form releases its resources.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then DeInit()
        MyBase.Dispose(disposing)
    End Sub

End Class
