' Stand-in for the System Analyzer device, for running and testing EVREREN without one.
' It makes a pseudo-terminal, links it as COM3 (or the name given) in the folder given, and
' answers the program's frames from its own state: the serial number and both versions from
' its command line, and a flash held in memory.
'   mono SystemAnalyzer.exe FOLDER SERIAL VERSION_A VERSION_B [--port NAME] [--not-in-menu] [--bad-readback] [--no-erase] [--ack-first-va]
' --not-in-menu answers "Lk" with Chr(21); --bad-readback alters each record that "Rp" sends back;
' --no-erase leaves "Ef" unanswered; --ack-first-va answers the first "Va" with a bare Chr(6).
' Each command it handles is printed, and the address of each record it stores.
Module SystemAnalyzer
    Declare Function posix_openpt Lib "libc" (ByVal flags As Integer) As Integer
    Declare Function grantpt Lib "libc" (ByVal fd As Integer) As Integer
    Declare Function unlockpt Lib "libc" (ByVal fd As Integer) As Integer
    Declare Function ptsname Lib "libc" (ByVal fd As Integer) As IntPtr
    Declare Function open_file Lib "libc" Alias "open" (ByVal path As String, ByVal flags As Integer) As Integer
    Declare Function symlink Lib "libc" (ByVal target As String, ByVal link As String) As Integer
    Declare Function read Lib "libc" (ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr
    Declare Function write Lib "libc" (ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr

    Const O_RDWR As Integer = 2, O_NOCTTY As Integer = &H100
    Const STX As Char = ChrW(2), ETX As Char = ChrW(3), ACK As Char = ChrW(6), NAK As Char = ChrW(21)

    Private Master As Integer
    Private ReadOnly Flash As New Dictionary(Of String, String)
    Private NoErase, AckFirstVa As Boolean

    Function Main(ByVal args() As String) As Integer
        Dim Options As New List(Of String)(args)
        Dim NotInMenu As Boolean = Options.Remove("--not-in-menu")
        Dim BadReadback As Boolean = Options.Remove("--bad-readback")
        NoErase = Options.Remove("--no-erase")
        AckFirstVa = Options.Remove("--ack-first-va")
        Dim PortName As String = "COM3"
        Dim At As Integer = Options.IndexOf("--port")
        If At >= 0 Then
            PortName = Options(At + 1)
            Options.RemoveRange(At, 2)
        End If
        If Options.Count <> 4 Then
            Console.Error.WriteLine("usage: SystemAnalyzer.exe FOLDER SERIAL VERSION_A VERSION_B [--port NAME] [--not-in-menu] [--bad-readback] [--no-erase] [--ack-first-va]")
            Return 2
        End If

        Master = posix_openpt(O_RDWR Or O_NOCTTY)
        If Master < 0 OrElse grantpt(Master) <> 0 OrElse unlockpt(Master) <> 0 Then Throw New IOException("no pseudo-terminal")
        Dim SlavePath As String = Marshal.PtrToStringAnsi(ptsname(Master))
        ' Held open here so that the program may close and reopen its port without a hang-up.
        open_file(SlavePath, O_RDWR Or O_NOCTTY)
        Dim Link As String = Path.Combine(Options(0), PortName)
        File.Delete(Link)
        If symlink(SlavePath, Link) <> 0 Then Throw New IOException("cannot link " & Link)
        Console.WriteLine("ready at " & Link)

        Dim Received As String = ""
        Dim Buffer(4095) As Byte
        Do
            Dim Count As Integer = read(Master, Buffer, New IntPtr(Buffer.Length)).ToInt32()
            If Count <= 0 Then Return 1
            For i As Integer = 0 To Count - 1
                Received &= ChrW(Buffer(i))
            Next
            Do
                Dim First As Integer = Received.IndexOf(STX)
                Dim Last As Integer = If(First < 0, -1, Received.IndexOf(ETX, First))
                If Last < 0 Then Exit Do
                Dim Frame As String = Received.Substring(First, Last - First + 1)
                Received = Received.Substring(Last + 1)
                Answer(Frame, NotInMenu, BadReadback, Options)
            Loop
        Loop
    End Function

    ' Frame: STX, a length character, a two-letter command, its payload, ETX.
    Private Sub Answer(ByVal Frame As String, ByVal NotInMenu As Boolean, ByVal BadReadback As Boolean, ByVal Options As List(Of String))
        Dim Command As String = Frame.Substring(2, 2)
        Dim Payload As String = Frame.Substring(4, Frame.Length - 5)
        Console.WriteLine(Command)
        Select Case Command
            Case "Lk"
                Send(If(NotInMenu, NAK, ACK))
            Case "Sn"
                Send(Reply("Sn", Options(1)))
            Case "Va"
                Send(If(AckFirstVa, ACK, Reply("Va", Options(2))))
                AckFirstVa = False
            Case "Vb"
                Send(Reply("Vb", Options(3)))
            Case "Cn"
                Send(ACK)
            Case "Ef"
                If NoErase Then Return
                Flash.Clear()
                Send(ACK)
            Case "Sf"
                Dim Address As String = Payload.Substring(1, 4)
                Flash(Address) = Payload
                Console.WriteLine("stored " & Address)
                Send(ACK)
            Case "Rp"
                Dim Record As String = ""
                Flash.TryGetValue(Payload, Record)
                If BadReadback AndAlso Record <> "" Then Record = Record.Substring(0, Record.Length - 1) & If(Record.EndsWith("0"), "1", "0")
                Send(Record & ACK)
            Case "Rs"
                Send(ACK)
                Console.WriteLine("restarted")
        End Select
    End Sub

    Private Function Reply(ByVal Command As String, ByVal Data As String) As String
        Return STX & ChrW(Data.Length + 5) & Command & Data & ETX
    End Function

    Private Sub Send(ByVal Text As String)
        Dim Bytes() As Byte = Text.Select(Function(c) CByte(AscW(c))).ToArray()
        write(Master, Bytes, New IntPtr(Bytes.Length))
    End Sub
End Module
