<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests
    <Fact>
    Public Sub StartShowsTheFormReadyToConnectWithTheTableLoaded()
        Using Form As New frmIFP
            Form.Show()
            Assert.Equal("", Form.txtSerial.Text)
            Assert.Equal("", Form.txtVer.Text)
            Assert.Equal("", Form.txtRefver.Text)
            Assert.False(Form.btnWrite.Enabled)
            Assert.True(Form.cmdIOcheck.Enabled)
            ' REF_data.txt holds four records: the last one's index is the bar's end.
            Assert.Equal(3, Form.prgBar1.Maximum)
        End Using
    End Sub
End Class
