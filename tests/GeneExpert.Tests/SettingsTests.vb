Imports System.Net.Sockets
Imports Xunit

Public Class SettingsTests
    <Fact>
    Public Sub StartFillsConnectionFieldsFromOptionsAndListens()
        Dim form = OpenForm()
        Try
            Assert.Equal("127.0.0.1", form.txtGeneExpertLocalIPAddress.Text)
            Assert.Equal("15001", form.txtGeneExpertLocalPort.Text)
            Assert.Equal("127.0.0.1", form.txtGeneExpertRemoteIPAddress.Text)
            Assert.Equal("15002", form.txtGeneExpertRemotePort.Text)
            Assert.Equal("127.0.0.1", form.txtAllowConnection.Text)
            ' A plain connect to 15001 succeeding shows the form started listening.
            Using probe As New TcpClient()
                probe.Connect("127.0.0.1", 15001)
                Assert.True(probe.Connected)
            End Using
        Finally
            CloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub RemotePortAboveTheRangeIsClampedOnStart()
        ' Written before the form opens so start-up reads it; 70000 is above the TCP maximum and
        ' must show as 65535.
        OptionSettings.SaveOptionSetting("GeneExpertRemotePortB", "70000")
        Dim form = OpenForm()
        Try
            Assert.Equal("65535", form.txtGeneExpertRemotePort.Text)
        Finally
            CloseForm(form)
            ' Restored because the database is shared by the whole run and other tests expect
            ' 15002.
            OptionSettings.SaveOptionSetting("GeneExpertRemotePortB", "15002")
        End Try
    End Sub

    <Fact>
    Public Sub SaveSettingsWritesTheFiveOptionsAndTheNextStartShowsThem()
        Dim form = OpenForm()
        Try
            ' An empty local address and a host name in place of an IP are saved as typed.
            form.txtGeneExpertLocalIPAddress.Text = ""
            form.txtGeneExpertLocalPort.Text = "15011"
            form.txtGeneExpertRemoteIPAddress.Text = "localhost"
            form.txtGeneExpertRemotePort.Text = "15012"
            form.txtAllowConnection.Text = "127.0.0.2"
            ' Answers the dialog the save raises, which would otherwise hold PerformClick.
            AnswerNextDialog("", True)
            form.mnuSaveSettings.PerformClick()
            CloseForm(form)
            form = OpenForm()
            Assert.Equal("", form.txtGeneExpertLocalIPAddress.Text)
            Assert.Equal("15011", form.txtGeneExpertLocalPort.Text)
            Assert.Equal("localhost", form.txtGeneExpertRemoteIPAddress.Text)
            Assert.Equal("15012", form.txtGeneExpertRemotePort.Text)
            Assert.Equal("127.0.0.2", form.txtAllowConnection.Text)
        Finally
            CloseForm(form)
            For Each setting In {"LocalIPAddressB|127.0.0.1", "LocalPortB|15001", "RemoteIPAddressB|127.0.0.1", "RemotePortB|15002", "AllowConnectionFromB|127.0.0.1"}
                ' Each entry splits into a suffix and a value, so "LocalPortB|15001" restores
                ' GeneExpertLocalPortB to 15001.
                OptionSettings.SaveOptionSetting("GeneExpert" & setting.Split("|"c)(0), setting.Split("|"c)(1))
            Next
        End Try
    End Sub

    <Fact>
    Public Sub GetOptionSettingFallsBackToTheDefaultWhenNoRowMatches()
        ' Runs the program's start-up once so the database is up before the static calls.
        CloseForm(OpenForm())
        Assert.Equal("fallback", OptionSettings.GetOptionSetting("NoSuchSetting", "fallback"))
        ' The key exists for the default user only, so asking for SomeUser falls back.
        Assert.Equal("fallback", OptionSettings.GetOptionSetting("GeneExpertLocalPortB", "fallback", "SomeUser"))
    End Sub

    <Fact>
    Public Sub SaveOptionSettingUpdatesAnExistingRowAndInsertsANewOne()
        CloseForm(OpenForm())
        OptionSettings.SaveOptionSetting("TestSetting", "first")
        ' Saving the same key twice must leave the later value.
        OptionSettings.SaveOptionSetting("TestSetting", "second")
        Assert.Equal("second", OptionSettings.GetOptionSetting("TestSetting", ""))
        ' A per-user row is kept apart from the default one, and the apostrophe checks that a
        ' quote survives the round trip.
        OptionSettings.SaveOptionSetting("TestSetting", "user's", "Tester")
        Assert.Equal("user's", OptionSettings.GetOptionSetting("TestSetting", "", "Tester"))
        Assert.Equal("second", OptionSettings.GetOptionSetting("TestSetting", ""))
    End Sub
End Class
