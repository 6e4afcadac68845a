' Stand-in, not the framework's class: the serial line with an LF reader on it, for building and running
' off Windows, where Mono's SerialPort raises neither DataReceived nor PinChanged and no reader exists.
' It plays the plainest reader that answers BTLF's commands. RTS powers it and CTS says it is on. The
' tag in its field is read from BTLF_TAG = "TYPE UID [CRC]" when the port opens; unset means no tag.
Namespace Global.System.IO.Ports

    Public Class SerialPort
        Private fOpen As Boolean
        Private fRts As Boolean
        Private Received As String = ""
        Private ReceivedLock As New Object
        Private Shared ReadOnly LineEnds() As Char = {ChrW(13), ChrW(10)}
        Private Written As String = ""
        Private TagType As Integer
        Private TitanPassword As String
        Private Blocks As New Collections.Generic.Dictionary(Of Integer, String)
        Private Crcs As New Collections.Generic.Dictionary(Of Integer, String)

        Public Event DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
        Public Event PinChanged(ByVal sender As Object, ByVal e As SerialPinChangedEventArgs)

        Public Property PortName As String
        Public Property BaudRate As Integer
        Public Property DataBits As Integer
        Public Property Parity As Parity
        Public Property StopBits As StopBits
        Public Property ReadTimeout As Integer
        Public Property WriteTimeout As Integer
        Public Property DtrEnable As Boolean
        ''' <summary>
        ''' In this stub CDHolding is always False and never throws, whereas the framework's reads
        ''' the carrier-detect pin and throws InvalidOperationException on a closed port.
        ''' </summary>
        Public ReadOnly Property CDHolding As Boolean

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return fOpen
            End Get
        End Property

        ' Like the framework's, it throws on a closed port.
        Public ReadOnly Property CtsHolding As Boolean
            Get
                If Not fOpen Then Throw New InvalidOperationException("The port is closed.")
                Return fRts
            End Get
        End Property

        Public ReadOnly Property DsrHolding As Boolean
            Get
                ' In this stub DSR simply mirrors DtrEnable while open and gives False when
                ' closed, unlike the framework, which reads the DSR pin and throws
                ' InvalidOperationException on a closed port.
                Return fOpen AndAlso DtrEnable
            End Get
        End Property

        Public Property RtsEnable As Boolean
            Get
                Return fRts
            End Get
            Set(ByVal Value As Boolean)
                Dim Cts As Boolean = fOpen AndAlso fRts
                fRts = Value
                CheckCts(Cts)
            End Set
        End Property

        ''' <summary>
        ''' In this stub PortName and the line settings are ignored and opening always succeeds,
        ''' unlike the framework, which opens the named device and throws when it does not exist.
        ''' </summary>
        Public Sub Open()
            If fOpen Then Throw New InvalidOperationException("The port is already open.")
            fOpen = True
            TagType = -1
            TitanPassword = "00000000"
            Blocks.Clear()
            Crcs.Clear()
            Dim Setting() As String = (Environment.GetEnvironmentVariable("BTLF_TAG") & "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If Setting.Length >= 2 Then
                TagType = CInt(Setting(0))
                Dim UidBlock As Integer = If(TagType = 7, 32, 0)
                Blocks(UidBlock) = Setting(1).ToUpperInvariant()
                If Setting.Length >= 3 Then Crcs(UidBlock) = Setting(2).ToUpperInvariant()
                If TagType = 5 Then Blocks(1) = "4D494B52"
            End If
            CheckCts(False)
        End Sub

        Public Sub Close()
            fOpen = False
        End Sub

        ''' <summary>
        ''' In this stub a closed port yields whatever was left buffered, unlike the framework,
        ''' which throws InvalidOperationException.
        ''' </summary>
        Public Function ReadExisting() As String
            SyncLock ReceivedLock
                ReadExisting = Received
                Received = ""
            End SyncLock
        End Function

        ''' <summary>
        ''' Takes every whole line written so far. Each "@" command gets its answer line, ended by
        ''' CR, a few ms later on another thread, one after another, while the reader is powered.
        ''' </summary>
        Public Sub WriteLine(ByVal Text As String)
            If Not fOpen Then Throw New InvalidOperationException("The port is closed.")
            Written &= Text & vbLf
            Dim Answers As New Collections.Generic.List(Of String)
            Dim EndOfLine As Integer = Written.IndexOfAny(LineEnds)
            While EndOfLine >= 0
                Dim Line As String = Written.Substring(0, EndOfLine)
                Written = Written.Substring(EndOfLine + 1)
                If Line.StartsWith("@") AndAlso CtsHolding Then
                    Dim Answer As String = Reply(Line.Substring(1))
                    If Answer IsNot Nothing Then Answers.Add(Answer & vbCr)
                End If
                EndOfLine = Written.IndexOfAny(LineEnds)
            End While
            If Answers.Count > 0 Then Later(Sub() Answers.ForEach(AddressOf Receive))
        End Sub

        Private Function Reply(ByVal Command As String) As String
            Dim Parts As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Command, "^([A-Za-z]+)\s*(.*)$")
            Dim Verb As String = Parts.Groups(1).Value
            Dim Args() As String = Parts.Groups(2).Value.Replace("0x", "").ToUpperInvariant().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim Block As Integer = If(Args.Length > 0 AndAlso IsNumeric(Args(0)), CInt(Args(0)), 0)
            Dim Family As Integer
            Select Case Verb
                Case "sv"
                    Return "LF reader stand-in V1.0"
                Case "ru"
                    Family = 0
                Case "hv", "hS", "hr", "hw"
                    Family = 1
                Case "rz"
                    Family = 2
                Case "qr", "qw"
                    Family = 3
                Case "xmr", "xmg", "xmp"
                    Family = 4
                Case "kap", "kr", "kw"
                    Family = 5
                Case "vr", "vw"
                    Family = 6
                Case "tl", "ts", "tr", "tw"
                    Family = 7
                Case Else
                    Return Nothing
            End Select
            If Family <> TagType Then Return "- 1"

            Select Case Verb
                Case "hv"
                    Return Read(0)
                Case "ru", "hS", "rz"
                    Return "+ " & Read(0)
                Case "xmr", "xmg"
                    If Verb = "xmr" Then Block = 0
                    Return "+ r " & Read(Block) & " " & If(Crcs.ContainsKey(Block), Crcs(Block), "0000")
                Case "kap"
                    If Args(0) <> Read(1) Then Return "- 1"
                    Return "+ " & Read(0)
                Case "tl"
                    Return If(Args(0) = TitanPassword, "+", "- 1")
                Case "ts"
                    If Args(0) <> TitanPassword Then Return "- 1"
                    TitanPassword = Args(1)
                    Return "+"
                Case "xmp"
                    Crcs(Block) = Args(2)
                    Blocks(Block) = Args(1)
                    Return "+"
                Case "hw", "qw", "kw", "vw", "tw"
                    Blocks(Block) = Args(1)
                    Return "+"
                Case Else
                    Return "+ " & Read(Block)
            End Select
        End Function

        Private Function Read(ByVal Block As Integer) As String
            If Blocks.ContainsKey(Block) Then Return Blocks(Block)
            Return New String("0"c, If(TagType = 4, 16, 8))
        End Function

        Private Sub Receive(ByVal Answer As String)
            SyncLock ReceivedLock
                Received &= Answer
            End SyncLock
            RaiseEvent DataReceived(Me, New SerialDataReceivedEventArgs())
        End Sub

        Private Sub CheckCts(ByVal Before As Boolean)
            If (fOpen AndAlso fRts) <> Before Then Later(Sub() RaiseEvent PinChanged(Me, New SerialPinChangedEventArgs(SerialPinChange.CtsChanged)))
        End Sub

        ' Raises an event as a real port does: on a thread-pool thread, a few ms on, and only while open.
        Private Sub Later(ByVal Raise As Action)
            Threading.ThreadPool.QueueUserWorkItem(Sub(State)
                                                       Threading.Thread.Sleep(5)
                                                       If fOpen Then Raise()
                                                   End Sub)
        End Sub
    End Class

    ''' <summary>
    ''' In this stub the class has no EventType property, unlike the framework's, which reports
    ''' Chars or Eof.
    ''' </summary>
    Public Class SerialDataReceivedEventArgs
        Inherits EventArgs
    End Class

    Public Class SerialPinChangedEventArgs
        Inherits EventArgs

        Public Sub New(ByVal EventType As SerialPinChange)
            Me.EventType = EventType
        End Sub

        Public ReadOnly Property EventType As SerialPinChange
    End Class

End Namespace
