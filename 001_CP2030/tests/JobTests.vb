Imports System.IO

''' <summary>One test a job of the program, each through the real window against the meter stand-in.</summary>
Public Class JobTests

    <Fact>
    Public Sub StartConnectAndShowTheReading()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            Assert.Equal("47.00", form.TextBox1.Text)
            Assert.Equal("nF", form.LB_unit1.Text)
            Assert.Equal("Stand-in E128B, S/N: 00000001", form.xxxxx.Text)
            Assert.True(h.Logged("< CAL:MOD?;LLO"))
        End Using
    End Sub

    <Fact>
    Public Sub ClearAsksAndEmptiesTheList()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            form.BN_Manual.PerformClick()
            Assert.Equal(1, form.ListView1.Items.Count)
            Assert.Equal("Clear Data?", h.Answering("No", Sub() form.BN_Clear.PerformClick()))
            Assert.Equal(0, form.ListView1.Items.Count)
            Assert.Equal("-----", form.MAX_LAB.Text)
        End Using
    End Sub
End Class
