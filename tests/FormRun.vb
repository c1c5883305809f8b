''' <summary>
''' Runs the program's form as the start does, a new LorraNorForm shown in a message loop, here
''' on a thread of its own. Each message box it shows is answered and its text kept.
''' </summary>
Public Class FormRun

    Public ReadOnly Messages As New List(Of String)
    Public Form As LorraNor.LorraNorForm
    Public WasShown As Boolean

    Private ReadOnly Settled As New ManualResetEventSlim()
    Private ReadOnly Answered As New HashSet(Of Form)
    Private Shared ReadOnly MessageText As FieldInfo =
        GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic).GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)

    ''' <summary>
    ''' Starts the form and waits until Load has closed it or it is shown. When shown, WhileOpen
    ''' runs on the calling thread, then the form is closed if it is still open.
    ''' </summary>
    Public Shared Function Run(Optional ByVal WhileOpen As Action(Of FormRun) = Nothing) As FormRun
        Dim Result As New FormRun()
        Dim UI As New Thread(AddressOf Result.MessageLoop)
        UI.SetApartmentState(ApartmentState.STA)
        UI.Start()
        Result.Settled.Wait()
        If Result.WasShown Then
            If WhileOpen IsNot Nothing Then WhileOpen(Result)
            If Not Result.Closed Then Result.Form.Invoke(New Action(AddressOf Result.Form.Close))
        End If
        UI.Join()
        ' The program ends with its window; here the next run goes on in the same process, so
        ' a form that Load closed before it enabled notifications stops receiving them.
        RemoveHandler CBIOS4NET.LocalCBManager.CBIOSNotify, AddressOf Result.Form.LocalCBManager_CBIOSNotify
        Return Result
    End Function

    Public ReadOnly Property Closed As Boolean
        Get
            Return Form.IsDisposed
        End Get
    End Property

    ' Load runs inside Show. A form that Load closed ends here; an open one runs the loop until
    ' it is closed.
    Private Sub MessageLoop()
        Dim Answer As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler Answer.Tick, AddressOf AnswerMessageBoxes
        Answer.Start()
        Form = New LorraNor.LorraNorForm()
        Form.Show()
        If Not Form.IsDisposed Then
            WasShown = True
            Settled.Set()
            Do Until Form.IsDisposed
                Application.DoEvents()
                Thread.Sleep(10)
            Loop
        End If
        Answer.Dispose()
        Settled.Set()
    End Sub

    Private Sub AnswerMessageBoxes(sender As Object, e As EventArgs)
        For Each Box As Form In Application.OpenForms.Cast(Of Form).ToList()
            If MessageText.DeclaringType.IsInstanceOfType(Box) AndAlso Box.Visible AndAlso Answered.Add(Box) Then
                Messages.Add(CStr(MessageText.GetValue(Box)))
                Box.Close()
            End If
        Next
    End Sub

End Class
