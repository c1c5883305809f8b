''' <summary>
''' Start-up jobs through the program's form: language, connection, logical date, installed and
''' latest version, Cancel.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' The version that the stub update server is expected to report, newer than the 3.10.260601
    ''' that ResetSettings stores.
    ''' </summary>
    Private Const LatestVersion As String = "3.10.261201"

    ''' <summary>
    ''' ResetSettings removes any stored Langue, so every run here is in English unless a test
    ''' stores Langue "0" for French.
    ''' </summary>
    Public Sub New()
        ResetSettings()
    End Sub

    <Fact>
    Public Sub Start_LoadRunsToItsEndInEnglish()
        Dim Run As FormRun = FormRun.Run()

        Assert.Equal("ObnoRio Update", Run.Form.Text)
        Assert.Equal("User name", Run.Form.UsrNameLabel.Text)
        Assert.Equal("Latest version", Run.Form.VersionRécenteLabel.Text)
        Assert.Equal("Update", Run.Form.MAJBtn.Text)
        Assert.Equal("Cancel", Run.Form.CancelBtn.Text)
        Assert.Equal(LatestVersion, Run.Form.LastVersionTextBox.Text)
    End Sub

    <Fact>
    Public Sub Start_StoredFrenchKeepsTheFrenchTexts()
        SaveSetting("ObnoRio", "Config", "Langue", "0")

        Dim Run As FormRun = FormRun.Run()

        Assert.Equal("Nom de l' utilisateur connecté :", Run.Form.UsrNameLabel.Text)
        Assert.Equal("Version la plus récente :", Run.Form.VersionRécenteLabel.Text)
        Assert.Equal("MAJ", Run.Form.MAJBtn.Text)
    End Sub

    <Fact>
    Public Sub Connection_UnreachablePingHostGivesItsMessageAndCloses()
        ' Disconnect points the ping host at host.invalid, a reserved name that never resolves.
        Disconnect()
        Dim English As FormRun = FormRun.Run()
        ' The second run is expected to pick up the language stored between the two runs, so the
        ' same failure is checked in both languages.
        SaveSetting("ObnoRio", "Config", "Langue", "0")
        Dim French As FormRun = FormRun.Run()

        Assert.Equal("No internet connection was detected. The update cannot be performed.", English.Messages(0))
        Assert.Equal("Aucune connexion internet n'a été détectée. La mise à jour ne peut pas être effectuée.", French.Messages(0))
        Assert.True(English.Closed)
        ' WasShown is False because the form closes during loading, before it is ever shown.
        Assert.False(English.WasShown)
    End Sub

    <Fact>
    Public Sub LogicalDate_AsksTheTimeServerOnlyWhenConnected()
        ' TimeServer is shared by every test, so only the increase over this starting count is
        ' checked, never an absolute number.
        Dim Asked As Integer = TimeServer.Connections
        Dim Run As FormRun = FormRun.Run()
        Assert.Equal(Asked + 1, TimeServer.Connections)
        Assert.DoesNotContain("No internet connection was detected. The update cannot be performed.", Run.Messages)
        ' The date read is floored at the start date made from the stored version.
        Assert.Equal("<PREFIX>260601", LorraNor.General.TodayDate)

        ' Once disconnected, GetLogicalDate must return the same floored date while the connection
        ' count stays at Asked + 1, so the time server is asked only when a connection exists.
        Disconnect()
        Assert.Equal("<PREFIX>260601", LorraNor.General.GetLogicalDate())
        Assert.Equal(Asked + 1, TimeServer.Connections)
    End Sub

    <Fact>
    Public Sub InstalledVersion_IsTheFileVersionCutAtItsEighthCharacter()
        Dim Run As FormRun = FormRun.Run()

        Assert.Equal("3.10.260601", Run.Form.ObnoRioVersionTextBox.Text)
    End Sub

    <Fact>
    Public Sub LatestVersion_NewerButNotCoveredBySupportLeavesUpdateDisabled()
        ' With two boxes no licence source is read, so Load leaves the window open.
        WithBoxes({CBIOS4NET.BoxTypeInfo.Hermes, CBIOS4NET.BoxTypeInfo.Hermes},
            Sub(Boxes)
                Dim Run As FormRun = FormRun.Run()

                Assert.True(Run.WasShown)
                Assert.Equal(LatestVersion, Run.Form.LastVersionTextBox.Text)
                ' No licence source is read, so no end of support is known, and the update stays
                ' disabled even though 3.10.261201 is newer than the installed version.
                Assert.Equal("", Run.Form.FinSoutienTechTextBox.Text)
                Assert.False(Run.Form.MAJBtn.Enabled)
            End Sub)
    End Sub

    <Fact>
    Public Sub LatestVersion_UnreachableUpdateServerGivesItsMessageAndCloses()
        ' The secondary server now points at port 8089, where nothing listens, so both servers
        ' fail and the failure is expected as the last message.
        SaveSetting("ObnoRio", "Config", "SecondaryServer", UnreachableServer)

        Dim Run As FormRun = FormRun.Run()

        Assert.Equal("Updating server can't be reached !", Run.Messages.Last())
        Assert.Equal("", Run.Form.LastVersionTextBox.Text)
        Assert.True(Run.Closed)
    End Sub

    <Fact>
    Public Sub Cancel_ClosesTheWindow()
        WithBoxes({CBIOS4NET.BoxTypeInfo.Hermes, CBIOS4NET.BoxTypeInfo.HV2},
            Sub(Boxes)
                Dim Closed As Boolean
                FormRun.Run(Sub(Run)
                                ' Invoke runs the click on the thread that owns the form's handle,
                                ' as Windows Forms requires for calls on its controls.
                                Run.Form.Invoke(New Action(AddressOf Run.Form.CancelBtn.PerformClick))
                                Closed = Run.Closed
                            End Sub)

                Assert.True(Closed)
            End Sub)
    End Sub

End Class
