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
End Class
