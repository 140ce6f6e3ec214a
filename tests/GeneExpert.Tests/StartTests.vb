Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Public Class StartTests
    <Fact>
    Public Sub MainFormOpensWithTitleAndVersion()
        Dim form = OpenForm()
        Try
            Assert.True(form.Visible)
            Assert.Equal("NetAcquire - GeneExpert Interface - Version 1.0.0", form.Text)
        Finally
            CloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub AStartThatCannotOpenTheDatabaseSaysSo()
        EnsureDatabase()
        Dim ini = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "INI.xml")
        Dim settings = File.ReadAllText(ini)
        File.WriteAllText(ini, Regex.Replace(settings, ",\d+<", ",1<"))
        ' Armed before OpenForm since the error dialog is modal; a stopped timer means a dialog
        ' was shown and answered.
        Dim answer = AnswerNextDialog("", True)
        Dim told = False
        Dim form As frmMain = Nothing
        Try
            form = OpenForm()
        Finally
            told = Not answer.Enabled
            answer.Stop()
            File.WriteAllText(ini, settings)
            If form IsNot Nothing Then CloseForm(form)
        End Try
        Assert.True(told)
        ' The failed start must leave the shared connection closed.
        Assert.Equal(ConnectionState.Closed, modINI.Connection.State)
    End Sub
End Class
