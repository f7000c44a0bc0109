' Drives a device over a serial port from a Windows Forms window: it finds the device by probing
' COM ports, reads its serial number and two version strings, and writes the "@" records loaded
' from REF_data.txt into its flash, reading each one back to compare. Each exchange builds a frame
' of STX, a length byte, a two-letter command and ETX, sends it through TX_out, then waits in
' Ack_chk for up to four seconds. Meanwhile Receiver, on the DataReceived event, appends incoming
' text to Rx_buff and raises Ack_flag once a chunk ends in ACK or ETX. Link_flag gates every
' command and a failed exchange clears it. Rx_buff must be cleared between commands because
' Receiver's end latch stays set until Rx_buff_clr runs.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.FileIO.FileSystem

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmIFP
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        Try
            If Disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(Disposing)
        End Try
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents cmdIOcheck As System.Windows.Forms.Button
    Friend WithEvents btnWrite As System.Windows.Forms.Button
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents txtInfo As System.Windows.Forms.Label
    Friend WithEvents txtSerial As System.Windows.Forms.TextBox
    Friend WithEvents txtVer As System.Windows.Forms.TextBox
    Friend WithEvents txtRefver As System.Windows.Forms.TextBox
    Friend WithEvents prgBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lblRefver As System.Windows.Forms.Label
    Friend WithEvents lblVer As System.Windows.Forms.Label
    Friend WithEvents lblSerial As System.Windows.Forms.Label
    Friend WithEvents txtProgress As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.cmdIOcheck = New System.Windows.Forms.Button
        Me.btnWrite = New System.Windows.Forms.Button
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.txtInfo = New System.Windows.Forms.Label
        Me.txtSerial = New System.Windows.Forms.TextBox
        Me.txtVer = New System.Windows.Forms.TextBox
        Me.txtRefver = New System.Windows.Forms.TextBox
        Me.prgBar1 = New System.Windows.Forms.ProgressBar
        Me.lblRefver = New System.Windows.Forms.Label
        Me.lblVer = New System.Windows.Forms.Label
        Me.lblSerial = New System.Windows.Forms.Label
        Me.txtProgress = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'cmdIOcheck
        '
        Me.cmdIOcheck.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdIOcheck.Location = New System.Drawing.Point(216, 135)
        Me.cmdIOcheck.Name = "cmdIOcheck"
        Me.cmdIOcheck.Size = New System.Drawing.Size(136, 30)
        Me.cmdIOcheck.TabIndex = 0
        Me.cmdIOcheck.Text = "Connect"
        Me.cmdIOcheck.UseVisualStyleBackColor = True
        '
        'btnWrite
        '
        Me.btnWrite.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnWrite.ForeColor = System.Drawing.Color.DarkRed
        Me.btnWrite.Location = New System.Drawing.Point(12, 136)
        Me.btnWrite.Name = "btnWrite"
        Me.btnWrite.Size = New System.Drawing.Size(136, 29)
        Me.btnWrite.TabIndex = 1
        Me.btnWrite.Text = "Program"
        Me.btnWrite.UseVisualStyleBackColor = True
        '
        'SerialPort1
        '
        '
        'txtInfo
        '
        Me.txtInfo.AutoSize = True
        Me.txtInfo.Location = New System.Drawing.Point(24, 174)
        Me.txtInfo.Name = "txtInfo"
        Me.txtInfo.Size = New System.Drawing.Size(0, 13)
        Me.txtInfo.TabIndex = 3
        '
        'txtSerial
        '
        Me.txtSerial.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtSerial.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSerial.Location = New System.Drawing.Point(12, 26)
        Me.txtSerial.Name = "txtSerial"
        Me.txtSerial.ReadOnly = True
        Me.txtSerial.Size = New System.Drawing.Size(132, 20)
        Me.txtSerial.TabIndex = 7
        Me.txtSerial.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtVer
        '
        Me.txtVer.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtVer.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtVer.Location = New System.Drawing.Point(180, 26)
        Me.txtVer.Name = "txtVer"
        Me.txtVer.ReadOnly = True
        Me.txtVer.Size = New System.Drawing.Size(70, 20)
        Me.txtVer.TabIndex = 5
        Me.txtVer.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtRefver
        '
        Me.txtRefver.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtRefver.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRefver.Location = New System.Drawing.Point(282, 26)
        Me.txtRefver.Name = "txtRefver"
        Me.txtRefver.ReadOnly = True
        Me.txtRefver.Size = New System.Drawing.Size(70, 20)
        Me.txtRefver.TabIndex = 6
        Me.txtRefver.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'prgBar1
        '
        Me.prgBar1.Location = New System.Drawing.Point(12, 107)
        Me.prgBar1.Name = "prgBar1"
        Me.prgBar1.Size = New System.Drawing.Size(340, 14)
        Me.prgBar1.TabIndex = 4
        '
        'lblRefver
        '
        Me.lblRefver.AutoSize = True
        Me.lblRefver.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRefver.Location = New System.Drawing.Point(299, 9)
        Me.lblRefver.Name = "lblRefver"
        Me.lblRefver.Size = New System.Drawing.Size(38, 14)
        Me.lblRefver.TabIndex = 8
        Me.lblRefver.Text = "Ver. B"
        '
        'lblVer
        '
        Me.lblVer.AutoSize = True
        Me.lblVer.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVer.Location = New System.Drawing.Point(195, 9)
        Me.lblVer.Name = "lblVer"
        Me.lblVer.Size = New System.Drawing.Size(39, 14)
        Me.lblVer.TabIndex = 9
        Me.lblVer.Text = "Ver. A"
        '
        'lblSerial
        '
        Me.lblSerial.AutoSize = True
        Me.lblSerial.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSerial.Location = New System.Drawing.Point(12, 9)
        Me.lblSerial.Name = "lblSerial"
        Me.lblSerial.Size = New System.Drawing.Size(85, 14)
        Me.lblSerial.TabIndex = 10
        Me.lblSerial.Text = "Serial number"
        '
        'txtProgress
        '
        Me.txtProgress.BackColor = System.Drawing.Color.White
        Me.txtProgress.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtProgress.Location = New System.Drawing.Point(12, 72)
        Me.txtProgress.Name = "txtProgress"
        Me.txtProgress.ReadOnly = True
        Me.txtProgress.Size = New System.Drawing.Size(129, 20)
        Me.txtProgress.TabIndex = 11
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 55)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 14)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Progress"
        '
        'Timer1
        '
        '
        'frmIFP
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(367, 187)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtProgress)
        Me.Controls.Add(Me.lblSerial)
        Me.Controls.Add(Me.lblVer)
        Me.Controls.Add(Me.lblRefver)
        Me.Controls.Add(Me.prgBar1)
        Me.Controls.Add(Me.txtRefver)
        Me.Controls.Add(Me.txtVer)
        Me.Controls.Add(Me.txtSerial)
        Me.Controls.Add(Me.txtInfo)
        Me.Controls.Add(Me.btnWrite)
        Me.Controls.Add(Me.cmdIOcheck)
        Me.MaximizeBox = False
        Me.Name = "frmIFP"
        Me.Text = "IFP 1.11 (In-circuit Flash Programmer)"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region

    Dim EVmsg, ERmsg As String
    Dim Serial As String

    Private Rx_buff As String
    Private Rx_cnt As Short
    ''' <summary>
    ''' Latched to 1 by Receiver on the first chunk ending in ACK or ETX; only Rx_buff_clr resets
    ''' it.
    ''' </summary>
    Private Rx_end As Short
    ''' <summary>
    ''' Written by Receiver and polled by Ack_chk; callers test it right after Ack_chk to decide
    ''' success.
    ''' </summary>
    Private Ack_flag As Boolean
    ''' <summary>
    ''' Gates every device command; each failed exchange sets it False.
    ''' </summary>
    Private Link_flag As Boolean
    Private File_trans As Boolean
    Private LIve_flag As Boolean

    Dim Baud_rate As Integer
    Dim Tx_buff As String
    Dim Rx As String
    Dim Rx_last As String
    Dim Count_st As Integer

    Private REF_data_table(1024) As String
    Private Ref_data_table_no As Integer

    ''' <summary>
    ''' Reads the whole file and drops CR, so CRLF and LF endings split into the same lines, then
    ''' copies lines until one equals "*". The file must contain that line within 1025 entries, or
    ''' the indexing runs out of range. prgBar1.Maximum ends as the index of the last "@" line,
    ''' matching the prgBar1.Value = i written for that line while programming.
    ''' </summary>
    Private Sub Prg_table_load()
        ' REF_data.txt: one entry a line, "@" records up to the "*" line that ends the table.
        Dim Lines() As String = ReadAllText("REF_data.txt").Replace(vbCr, "").Split(vbLf)
        Ref_data_table_no = 0
        Do While Lines(Ref_data_table_no) <> "*"
            REF_data_table(Ref_data_table_no) = Lines(Ref_data_table_no)
            If Strings.Left(Lines(Ref_data_table_no), 1) = "@" Then prgBar1.Maximum = Ref_data_table_no
            Ref_data_table_no += 1
        Loop
        REF_data_table(Ref_data_table_no) = "*"
    End Sub

    ''' <summary>
    ''' While offline, this runs the port probe, then the serial number, then both versions, then
    ''' two "Cn" exchanges half a second apart, stopping as soon as any step clears Link_flag. While
    ''' linked, the same button disconnects.
    ''' </summary>
    Private Sub cmdIOcheck_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdIOcheck.Click
        If Link_flag = False Then
            Open_port()
            AddHandler SerialPort1.DataReceived, COMDelegate
            If Link_flag = False Then Exit Sub
            Getinfo()
            Read_ver()
            Delay_ms(500)
            Connect()
            If Link_flag = False Then Exit Sub
            Delay_ms(500)
            Connect()
            If Link_flag = False Then Exit Sub
            btnWrite.Enabled = True
        Else
            cmdResetSystem()
        End If
    End Sub

    ''' <summary>
    ''' Sends Tx_buff and empties it. On a write exception Link_flag is cleared before
    ''' cmdResetSystem runs, so the reset takes its off-line branch and closes the port instead of
    ''' sending "Rs" through this same path again.
    ''' </summary>
    Private Sub TX_out()
        On Error GoTo TX_out_Error

        SerialPort1.Write(Tx_buff)
        Tx_buff = ""
        Exit Sub

TX_out_Error:
        MsgBox("USB port error.", MsgBoxStyle.Exclamation, "System Analyzer")
        If SerialPort1.IsOpen = True Then
            Link_flag = False
            File_trans = False
            cmdResetSystem()
        End If
    End Sub

    ''' <summary>
    ''' Sends "Rs" only while linked, and Link_flag becomes False only on an acknowledged restart.
    ''' In every case it then clears the receive buffer, restores the Connect button, disables
    ''' Program, blanks the three info boxes and closes the port.
    ''' </summary>
    Private Sub cmdResetSystem()
        If Link_flag Then        'Off line
            File_trans_on()
            Tx_buff = Chr(2) & Chr(5) & "Rs" & Chr(3)
            TX_out()
            Ack_chk()
            If Ack_flag = True Then
                txtProgress.Text = "System restart."
                Link_flag = False
            Else
                txtProgress.Text = "Time out."
            End If
        Else
            txtProgress.Text = "Off line."
            Beep()
        End If
        Rx_buff_clr()
        cmdIOcheck.Text = "Connect"
        cmdIOcheck.Enabled = True
        btnWrite.Enabled = False        'Program
        txtSerial.Text = ""
        txtRefver.Text = ""
        txtVer.Text = ""
        If SerialPort1.IsOpen = True Then SerialPort1.Close()
        File_trans = False
    End Sub

    ''' <summary>
    ''' Rx_end must be reset here: Receiver keeps it at 1 after the first terminator, so until this
    ''' runs every later chunk sets Ack_flag again.
    ''' </summary>
    Private Sub Rx_buff_clr()
        Rx_buff = ""
        Rx_cnt = 0
        Rx_end = 0
    End Sub


    ''' <summary>
    ''' Sends "Cn" and drops the link on time-out; File_trans_off runs whether or not the link was
    ''' up.
    ''' </summary>
    Private Sub Connect()
        If Link_flag Then
            File_trans_on()
            Tx_buff = Chr(2) & Chr(5) & "Cn" & Chr(3)
            TX_out()
            Ack_chk()
            If Ack_flag = False Then
                txtProgress.Text = "Time out."
                Link_flag = False
            End If
            Rx_buff_clr()
        End If
        File_trans_off()
    End Sub

    Private Sub Getinfo()
        If Link_flag Then
            Dim count As Int16
            File_trans_on()
            Tx_buff = Chr(2) & Chr(5) & "Sn" & Chr(3)                'Command
            TX_out()
            Ack_chk()                   'NO Ack
            If Ack_flag Then
                ' A reply longer than 20 characters, appended " Ack" included, is treated as a
                ' failed receive.
                If Len(Rx_buff) > 20 Then
                    txtProgress.Text = "Data receive failed."
                    Link_flag = False
                Else
                    ' The second reply byte minus 5 is the payload length, with the payload
                    ' starting at byte 5. A second byte of Chr(13) gives count 8, so characters 5
                    ' to 12 become the serial number.
                    count = Asc(Mid(Rx_buff, 2, 1)) - 5
                    txtSerial.Text = Mid(Rx_buff, 5, count)
                End If
            Else
                txtProgress.Text = "Data receive failed."
                Link_flag = False
            End If
            Rx_buff_clr()
        End If
        File_trans_off()
    End Sub

    Private Sub Read_ver()
        Dim count As Int16
        If Link_flag Then
            File_trans_on()                 'Version A
            ' Repeats "Va" until an acknowledged reply starts with STX. An acknowledged reply with
            ' any other first character is discarded and the command resent, while a time-out ends
            ' the loop and drops the link.
            Do
                Tx_buff = Chr(2) & Chr(5) & "Va" & Chr(3)                'Command
                TX_out()
                Ack_chk()                   'Ack
                If Ack_flag Then
                    If Strings.Left(Rx_buff, 1) = Chr(2) Then
                        count = Asc(Mid(Rx_buff, 2, 1)) - 5         'Count
                        txtVer.Text = Mid(Rx_buff, 5, count)
                        Rx_buff_clr()
                        Exit Do
                    End If
                Else
                    txtProgress.Text = "Data receive failed."
                    Rx_buff_clr()
                    Link_flag = False
                    Exit Do
                End If
                Rx_buff_clr()
                Ack_flag = False
            Loop
            ' Same exchange for "Vb", whose payload fills txtRefver; on success the buffer is left
            ' for the Rx_buff_clr after both loops.
            Do
                Tx_buff = Chr(2) & Chr(5) & "Vb" & Chr(3)
                TX_out()
                Ack_chk()
                If Ack_flag Then
                    If Strings.Left(Rx_buff, 1) = Chr(2) Then
                        count = Asc(Mid(Rx_buff, 2, 1)) - 5
                        txtRefver.Text = Mid(Rx_buff, 5, count)
                        Exit Do
                    End If
                Else
                    txtProgress.Text = "Data receive failed."
                    Link_flag = False
                    Exit Do
                End If
                Rx_buff_clr()
                Ack_flag = False
            Loop
        Else
            txtProgress.Text = "Off line."
            Beep()
        End If
        Rx_buff_clr()
        File_trans_off()
    End Sub

    Private Sub Ack_chk()
        Dim T As Double = Timer
        Ack_flag = False
        ' Timer counts seconds since midnight, so adding 86400 and taking the remainder keeps the
        ' elapsed time right across midnight: a start of 86399 and a reading of 1 give (1 - 86399
        ' + 86400) Mod 86400 = 2. The wait ends early once Ack_flag is set, and DoEvents keeps the
        ' window responsive meanwhile.
        While (Timer - T + 86400) Mod 86400 < 4
            If Ack_flag Then Exit Sub
            ' Mono's SerialPort raises no DataReceived: hand waiting bytes to Receiver here.
            If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso SerialPort1.IsOpen AndAlso SerialPort1.BytesToRead > 0 Then Receiver(SerialPort1, Nothing)
            Application.DoEvents()
        End While
    End Sub


    Public WithEvents COMPort As New IO.Ports.SerialPort
    Dim COMDelegate As New IO.Ports.SerialDataReceivedEventHandler(AddressOf Receiver)

    Private Sub Receiver(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived

        On Error GoTo ErrorHandler
        Rx = SerialPort1.ReadExisting
        Rx_last = Strings.Right(Rx, 1)

        Rx_buff = Rx_buff + Rx

        ' Cleared on every chunk and set again only while Rx_end is latched, so Ack_chk sees True
        ' after a chunk whose last character is ACK or ETX, or any chunk after one.
        Ack_flag = False
        If Rx_last = Chr(6) Then Rx_end = 1
        If Rx_last = Chr(3) Then Rx_end = 1
        If Rx_end = 1 Then
            If Rx_last = Chr(6) Then         'End of transmission
                ' A trailing ACK is replaced by the text " Ack", so a reply "xy" followed by ACK
                ' is stored as "xy Ack".
                Rx_buff = Strings.Left(Rx_buff, Len(Rx_buff) - 1) & " Ack"
                Ack_flag = True
            End If
            Ack_flag = True
        End If
        Exit Sub
' On a read failure the port is closed, the link dropped and the button re-enabled for a new
' Connect.
ErrorHandler:
        MsgBox ("Err No : " + Str(Err.Number) + vbCr + ErrorToString())
        SerialPort1.Close()
        cmdIOcheck.Text = "Connect"
        cmdIOcheck.Enabled = True
        Link_flag = False
        Exit Sub

    End Sub

    Private Sub Open_port()
        ' A port that fails to open is simply skipped: IsOpen stays False and the loop moves on to
        ' the next number.
        On Error Resume Next
        RemoveHandler SerialPort1.DataReceived, COMDelegate     'The probe below reads the reply itself.
        txtProgress.Text = ""
        prgBar1.Value = 0
        Dim Pt_str As String
        Dim i, ii As Short

        For i = 3 To 255
            Pt_str = Str(i)
            ' Str(7) yields " 7" with a leading space, which is cut to give "COM7".
            Pt_str = "COM" & Strings.Right(Pt_str, Len(Pt_str) - 1)
            SerialPort1.Close()
            SerialPort1.BaudRate = Baud_rate
            SerialPort1.Parity = IO.Ports.Parity.None
            SerialPort1.DataBits = 8
            SerialPort1.PortName = Pt_str
            SerialPort1.ReadTimeout = 2000
            SerialPort1.WriteTimeout = 2000
            SerialPort1.ReceivedBytesThreshold = 1
            SerialPort1.ReadBufferSize = 9600
            SerialPort1.Open()
            If SerialPort1.IsOpen Then
                Tx_buff = Chr(2) & Chr(5) & "Lk" & Chr(3)
                TX_out()
                Dim check_re As String = ""
                ' Polls up to 10000 reads, checking only the last character of each. ACK (6) marks
                ' the device found and sets Link_flag; NAK (21) means it answered but refused. Any
                ' other port is closed at the top of the next pass.
                For ii = 1 To 10000
                    check_re = SerialPort1.ReadExisting
                    check_re = Strings.Right(check_re, 1)
                    If check_re = Chr(6) Then    '1.Found System analyzer.
                        Rx_buff_clr()
                        Link_flag = True
                        MsgBox("Found System Analyzer at port " & Pt_str, vbInformation, "System Analyzer")
                        btnWrite.Enabled = True                                      'Program
                        cmdIOcheck.Text = "Disconnect"
                        Exit Sub
                    End If

                    If check_re = Chr(21) Then
                        MsgBox("System Analyzer not in Main menu.", vbExclamation, "System Analyzer")
                        SerialPort1.Close()
                        btnWrite.Enabled = False                                     'Program
                        cmdIOcheck.Text = "Connect"
                        Exit Sub
                    End If
                Next
            End If
        Next
        MsgBox("Can't find System Analyzer." & vbCrLf & "Check connection.", vbExclamation, "System Analyzer")
        cmdIOcheck.Text = "Connect"
        btnWrite.Enabled = False                                             'Program
        Link_flag = False
        Exit Sub
    End Sub

    Private Sub File_trans_off()
        File_trans = False
    End Sub

    Private Sub File_trans_on()
        Rx_buff_clr()
        File_trans = True
    End Sub


    ''' <summary>
    ''' Leaves Ack_flag as Ack_chk set it so the caller can test it, and does not call
    ''' File_trans_off.
    ''' </summary>
    Private Sub Erase_flash()
        If Link_flag = True Then
            File_trans_on()
            Tx_buff = Chr(2) & Chr(5) & "Ef" & Chr(3)                'Command
            TX_out()
            txtProgress.Text = "Erasing..."
            Ack_chk()                   'NO Ack
            If Ack_flag Then
                txtProgress.Text = "Erase ok."
            Else
                txtProgress.Text = "Time out."
            End If
        Else
            txtProgress.Text = "Off line."
            Beep()
        End If
        Rx_buff_clr()
    End Sub

    Private Sub btnErase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Erase_flash()
    End Sub

    Private Sub Prog_refrigerant_internal()
        On Error GoTo ErrorHandler
        If Link_flag = False Then
            txtProgress.Text = "Off line."
            Beep()
            Exit Sub
        End If
        Dim Res As MsgBoxResult
        Res = MsgBox("Please allow to upload completely before using any other windows applications." & vbCrLf & vbCrLf & "System analyzer will restart after upgrade complete." & vbCrLf & vbCrLf & "Would you like to continue?", vbOKCancel, "Warning!")
        If Res = vbCancel Then Exit Sub
        Dim i As Int16
        Dim Tmp_data As String
        File_trans_on()
        ' The erase must be acknowledged before any record is written; otherwise the link is
        ' dropped with nothing sent.
        Erase_flash()
        If Ack_flag = False Then
            cmdIOcheck.Enabled = True
            Link_flag = False
            Exit Sub
        End If
        Delay_ms(200)
        Rx_buff_clr()
        txtProgress.Text = "Writing..."
        ' Scans at most the 1025 table slots, stopping at "*"; only lines starting with "@" are
        ' sent, and all others are skipped.
        For i = 0 To 1024
            Tmp_data = REF_data_table(i)
            If Tmp_data = "*" Then Exit For
            If Mid(Tmp_data, 1, 1) = "@" Then
                ' The record is framed as STX, "PSf", the record and ETX. In Tmp_data the "@"
                ' therefore sits at character 5, and characters 6 to 9 are the four that go into
                ' the "Rp" read-back request.
                Tmp_data = Chr(2) & "PSf" & Tmp_data & Chr(3)
                Tx_buff = Tmp_data
                TX_out()
                Ack_chk()
                If Ack_flag = False Then
                    txtProgress.Text = "Writing error."
                    Rx_buff_clr()
                    cmdIOcheck.Enabled = True
                    Link_flag = False
                    Exit Sub
                End If
                Rx_buff_clr()
                Tx_buff = Chr(2) & vbTab & "Rp" & Mid(Tmp_data, 6, 4) & Chr(3)
                TX_out()
                Ack_chk()
                If Ack_flag = False Then
                    txtProgress.Text = "Writing error."
                    Rx_buff_clr()
                    cmdIOcheck.Enabled = True
                    Link_flag = False
                    Exit Sub
                End If
                Dim j As Int16
                ' The read-back reply is compared character by character with the unframed record
                ' over its first 517 characters. Positions past the end of both strings compare as
                ' empty and pass.
                For j = 1 To 517
                    If Mid(Rx_buff, j, 1) <> Mid(REF_data_table(i), j, 1) Then
                        txtProgress.Text = "Writing error."
                        Rx_buff_clr()
                        cmdIOcheck.Enabled = True
                        Link_flag = False
                        Exit Sub
                    End If
                Next
                ' The progress value is the table index, which Prg_table_load bounded by setting
                ' Maximum to the last "@" index.
                prgBar1.Value = i

            End If      '    Select data type...
        Next        ' For I = 0 To 1024
        Beep()
        txtProgress.Text = "Upgrade complete."
        File_trans_off()
        Exit Sub
' Any runtime error in the write sequence lands here and drops the link.
ErrorHandler:
        MsgBox("Err No : " + Str(Err.Number) + vbCr + ErrorToString())
        txtProgress.Text = "Writing error."
        cmdIOcheck.Enabled = True
        Link_flag = False
    End Sub

End Class
