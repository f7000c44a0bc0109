' On load, clears the serial and version fields, sets the baud rate and loads the program table;
' the write button disables its controls, programs, waits 500 ms, then resets.
Option Explicit On

Partial Friend Class frmIFP
    Inherits System.Windows.Forms.Form

    Private Sub frmIFP_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Serial = Space(30)
        txtSerial.Text = ""
        txtVer.Text = ""
        txtRefver.Text = ""
        Baud_rate = 256000
        Ack_flag = False
        Prg_table_load()
        Me.Show()
        btnWrite.Enabled = False
    End Sub


    Private Sub btnWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWrite.Click
        btnWrite.Enabled = False
        cmdIOcheck.Enabled = False
        Prog_refrigerant_internal()
        Delay_ms(500)
        cmdResetSystem()

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Count_st = 0
    End Sub

    Private Sub Delay_ms(ByVal value As Integer)
        Timer1.Enabled = False
        ' Minus one means still waiting; the next Timer1 tick sets it to 0.
        Count_st = -1
        Timer1.Interval = value
        Timer1.Enabled = True
        Do While Count_st = -1
            ' Pumping messages lets that tick run; without it this loop never ends.
            System.Windows.Forms.Application.DoEvents()
        Loop
    End Sub
End Class
