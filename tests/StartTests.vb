Public Class StartTests

    Public Sub New()
        ResetSettings()
    End Sub

    <Fact>
    Public Sub Start_LoadRunsToItsEnd()
        Dim Run As FormRun = FormRun.Run()

        Assert.Equal("3.10.260601", Run.Form.ObnoRioVersionTextBox.Text)
        Assert.Equal("3.10.261201", Run.Form.LastVersionTextBox.Text)
        Assert.True(Run.Closed)
    End Sub

End Class
