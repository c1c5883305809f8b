''' <summary>
''' Licence sources, box and support through the program's form. The licence component, the
''' licence servers and the box stay in force: each run shows them refusing.
''' </summary>
Public Class LicenceTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from the settings that
    ''' ResetSettings leaves: a ping host that answers, the stub update server as secondary and
    ''' nothing listening on the primary.
    ''' </summary>
    Public Sub New()
        ResetSettings()
    End Sub

    <Fact>
    Public Sub BoxDetection_NoBoxHermesBoxAndOtherBox()
        ' No box is plugged here, so the run is expected to report the missing box before anything
        ' else about the licence.
        Dim NoBox As FormRun = FormRun.Run()
        Assert.Contains("No Hermès box was detected on the port. Please check the connection of the box", NoBox.Messages)

        ' WithBoxes unplugs every handle in its Finally, so a failed assertion inside the lambda
        ' still leaves no box plugged for the next test.
        WithBoxes({CBIOS4NET.BoxTypeInfo.Hermes},
            Sub(Boxes)
                Dim Hermes As FormRun = FormRun.Run()
                ' The box is blank, so LireLicenceInfo finds no user name in it.
                Assert.Contains("<hidden string 6130>", Hermes.Messages)
                Assert.Equal("", Hermes.Form.UtilisateurTextBox.Text)
                Assert.True(Hermes.Closed)
            End Sub)

        ' A box of another type is expected to be refused by its type name, and the form closes
        ' instead of carrying on.
        WithBoxes({CBIOS4NET.BoxTypeInfo.HV2},
            Sub(Boxes)
                Dim Other As FormRun = FormRun.Run()
                Assert.Contains("Please connect a Hermès box" & vbCrLf & "This module does not work with a HV2" & vbCrLf &
                                "For more information, contact the PELDARO Technical Service", Other.Messages)
                Assert.True(Other.Closed)
            End Sub)
    End Sub

    <Fact>
    Public Sub LicenceFile_IsRefusedByTheLicenceComponent()
        ' WithFile writes an empty file at this path and deletes it afterwards; the empty licence
        ' file must be refused, and the missing-box message must not appear in that run.
        WithFile("C:\ObnoRio\Licence\Licence.lic",
            Sub()
                Dim Run As FormRun = FormRun.Run()

                Assert.Contains("Please contact ElriRo to obtain a licence for this product.", Run.Messages)
                Assert.DoesNotContain("No Hermès box was detected on the port. Please check the connection of the box", Run.Messages)
                Assert.True(Run.Closed)
            End Sub)
    End Sub

    ' The paths and markers of the purchase mails are hidden strings: each reader ends in its own
    ' failure messages.
    <Fact>
    Public Sub PurchaseMailEml_EndsInItsFailureMessage()
        WithFile("C:\ObnoRio\Licence\Purchase.eml",
            Sub()
                Dim Run As FormRun = FormRun.Run()

                Assert.Contains("<hidden string 5104>", Run.Messages)
                Assert.Contains("<hidden string 5224>", Run.Messages)
                Assert.True(Run.Closed)
            End Sub)
    End Sub

    <Fact>
    Public Sub PurchaseMailTxt_EndsInItsFailureMessage()
        WithFile("C:\ObnoRio\Licence\Achat.txt",
            Sub()
                Dim Run As FormRun = FormRun.Run()

                Assert.Contains("<hidden string 5848>", Run.Messages)
                Assert.True(Run.Closed)
            End Sub)
    End Sub

    <Fact>
    Public Sub AutomaticMethod_ReadsTheLicenceListLeftInIsolatedStorage()
        Dim Store As IO.IsolatedStorage.IsolatedStorageFile = ProgramStore()
        ' Each record is written on its own line in the encoded form that GetEncodateLicenceData
        ' gives, so the run should rebuild a list keyed KEY-1 then KEY-2 with each user name kept.
        Dim Records As LorraNor.LicenceData() = {New LorraNor.LicenceData("KEY-1", "First user"), New LorraNor.LicenceData("KEY-2", "Second user")}
        ' FileMode.Create replaces any file of that name left in the store, and closing the writer
        ' at End Using flushes the lines before the form reads them.
        Using Writer As New IO.StreamWriter(New IO.IsolatedStorage.IsolatedStorageFileStream(CStr(LorraNor.General.IsoEncodFilename), IO.FileMode.Create, Store))
            For Each Record In Records
                Writer.WriteLine(Record.GetEncodateLicenceData())
            Next
        End Using
        ' The Finally deletes the file, because the store is shared and a leftover list would feed
        ' licences to later tests.
        Try
            Dim Run As FormRun = FormRun.Run()

            Assert.Equal({"KEY-1", "KEY-2"}, LorraNor.General.LicenceDataList.Keys)
            Assert.Equal("Second user", LorraNor.General.LicenceDataList("KEY-2").Utilisateur)
            ' No serial was read, so no end of support is looked up.
            Assert.Equal("", Run.Form.FinSoutienTechTextBox.Text)
        Finally
            Store.DeleteFile(CStr(LorraNor.General.IsoEncodFilename))
        End Try
    End Sub

    <Fact>
    Public Sub ManualMethod_SupportSheetServerRefusesSoSupportIsOver()
        ' A stored AutoLicence of False selects the manual method; the expected warning has an
        ' empty name between "to" and "and", since no user name was read.
        SaveSetting("ObnoRio", "Config", "AutoLicence", "False")

        Dim Run As FormRun = FormRun.Run()

        Assert.Contains("Warning: this version is licensed to  and is not entitled any more to technical support.", Run.Messages)
        Assert.True(Run.Closed)
    End Sub

    <Fact>
    Public Sub BoxNotifications_ConnectDeconnectFollowsTheBoxCount()
        ' The callback runs while the form is open and records ConnectDeconnect after each change;
        ' the box counts 2, 1, 0, 1 give True, False, True, False, so the flag flips on every plug
        ' or unplug rather than tracking the count.
        WithBoxes({CBIOS4NET.BoxTypeInfo.Hermes, CBIOS4NET.BoxTypeInfo.Hermes},
            Sub(Boxes)
                Dim States As New List(Of Boolean)
                FormRun.Run(Sub(Run)
                                States.Add(Run.Form.ConnectDeconnect)
                                CBIOS4NET.LocalCBManager.Unplug(Boxes(0))
                                States.Add(Run.Form.ConnectDeconnect)
                                CBIOS4NET.LocalCBManager.Unplug(Boxes(1))
                                States.Add(Run.Form.ConnectDeconnect)
                                ' The new handle replaces Boxes(0), so the Finally in WithBoxes
                                ' unplugs the box that is really plugged.
                                Boxes(0) = CBIOS4NET.LocalCBManager.Plug(CBIOS4NET.BoxTypeInfo.Hermes)
                                States.Add(Run.Form.ConnectDeconnect)
                            End Sub)

                Assert.Equal({True, False, True, False}, States)
            End Sub)
    End Sub

    <Fact>
    Public Sub Closing_LogsOutOfTheBox()
        WithBoxes({CBIOS4NET.BoxTypeInfo.Hermes},
            Sub(Boxes)
                FormRun.Run()

                ' The program still holds the same handle after closing, yet reading its memory
                ' throws, which is how the test sees that the logout happened.
                Assert.Same(Boxes(0), LorraNor.Crypto._cboxObnoRio)
                Assert.Throws(Of InvalidOperationException)(Function() Boxes(0).ReadMemory(CBIOS4NET.RAM.General, 0, 1))
            End Sub)
    End Sub

End Class
