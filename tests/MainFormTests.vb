Imports System.IO
Imports System.Reflection
Imports NorthernApex.CabineTRACK.AWC
Imports NorthernApex.RFID.EPCglobal.TDS

''' <summary>
''' Drives the main window as the program starts it, with the reader M5E001 and the core server
''' folder in the scratch folder. Modal dialogs are answered from a timer tick inside their loop.
''' </summary>
Public Class MainFormTests

    ''' <summary>
    ''' The tests use this folder as the server: CreateStation names it as the core endpoint and
    ''' fills runs.csv, and observations.csv in it is read back as what the program reported.
    ''' </summary>
    Private Const Core As String = "netTcp_Core_bvrfid"
    Private mForm As frmMain
    ''' <summary>
    ''' Being a WinForms timer, its ticks run on the UI thread and keep coming while a modal dialog
    ''' runs its own message loop, so a dialog waits at most about 100 ms for its answer.
    ''' </summary>
    Private ReadOnly mDialogTimer As New Timer() With {.Interval = 100}
    ''' <summary>
    ''' Tests replace this to choose how each modal dialog is answered; setup and teardown put back
    ''' the Yes answer.
    ''' </summary>
    Private mAnswer As Action(Of Form)
    ''' <summary>
    ''' Type names of the dialogs answered, in order; a dialog still open at the next tick is listed
    ''' again.
    ''' </summary>
    Private mDialogs As List(Of String)

    <SetUp>
    Public Sub CreateStation()
        ' runs.csv holds a header and the single run 100234 for item 204518 with quantity 3, which
        ' the run-lookup and tag-writing tests depend on.
        Directory.CreateDirectory(Core)
        File.WriteAllLines(Path.Combine(Core, "runs.csv"), {"run,warehouse,item,quantity,width,length", "100234,WH1,204518,3,18.5,24.0"})
        ' Removing the observations file makes every test start from zero reported observations.
        File.Delete(Path.Combine(Core, "observations.csv"))
        ' The reader M5E001 starts with one blank tag, numbered 1, in its field.
        Scratch.WriteField("M5E001", Scratch.BlankTag(1))
        App.Configuration.RG900_SerialNumber = "M5E001"
        App.Configuration.CoreEndpointName = Core
        mDialogs = New List(Of String)
        mAnswer = Sub(dialog) dialog.DialogResult = DialogResult.Yes
        ' The handler is added here and removed in CloseStation, so each test has exactly one
        ' handler bound.
        AddHandler mDialogTimer.Tick, AddressOf AnswerDialogs
        mDialogTimer.Start()
    End Sub

    <TearDown>
    Public Sub CloseStation()
        ' Close may ask for confirmation while a mode runs, and a No left over from a test would
        ' keep the window open.
        mAnswer = Sub(dialog) dialog.DialogResult = DialogResult.Yes
        If mForm IsNot Nothing Then
            mForm.Close()
            mForm.Dispose()
            mForm = Nothing
        End If
        mDialogTimer.Stop()
        RemoveHandler mDialogTimer.Tick, AddressOf AnswerDialogs
    End Sub

    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        ' The list is a snapshot because answering a dialog can close it and change OpenForms
        ' during the loop.
        For Each dialog As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If dialog IsNot mForm AndAlso dialog.Visible AndAlso dialog.Modal Then
                mDialogs.Add(dialog.GetType().Name)
                mAnswer(dialog)
            End If
        Next
    End Sub

    Private Sub StartStation(Optional ByVal readerConnects As Boolean = True)
        mForm = New frmMain()
        mForm.Show()
        ' An enabled Start / Stop button is taken as the sign that the reader has connected;
        ' stations started without a reader skip this wait.
        If readerConnects Then Assert.That(Scratch.WaitFor(Function() mForm.TagInitStartStopButton.Enabled), [Is].True, "the reader connects")
    End Sub

    Private Sub EnterRun(ByVal run As String)
        mForm.RunNumberTextBox.Text = run
        ' ValidateChildren raises the Validating events that the form's validators run on, so the
        ' run is looked up without moving focus.
        mForm.ValidateChildren()
    End Sub

    ''' <summary>
    ''' The EPC of the tag in the field; while the reader is saving the field, a text that no label shows.
    ''' </summary>
    Private Function FieldEpc() As String
        Try
            ' Each field line has three comma-separated fields with the EPC second; fewer fields
            ' means the line is still being written.
            Dim fields As String() = Scratch.ReadField("M5E001")(0).Split(","c)
            Return If(fields.Length = 3, fields(1), "(field being saved)")
        Catch ex As Exception When TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is IOException
            Return "(field being saved)"
        End Try
    End Function

    Private Function Observations() As String()
        Dim file As String = Path.Combine(Core, "observations.csv")
        ' A missing file means nothing has been reported yet, which counts as zero lines.
        Return If(IO.File.Exists(file), IO.File.ReadAllLines(file), New String() {})
    End Function

    Private Function Field(Of T)(ByVal name As String) As T
        ' The private instance field is found by name, so renaming it in frmMain makes GetField
        ' return Nothing and the test fail at run time.
        Return CType(GetType(frmMain).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(mForm), T)
    End Function

    ''' <summary>
    ''' Writes the tag in the field and waits until the program reports it written.
    ''' </summary>
    Private Function NextTagWritten() As AWC96
        Dim written As String = Nothing
        Assert.That(Scratch.WaitFor(Function()
                                        written = mForm.LastTagIdValueLabel.Text
                                        ' The label is captured on every poll, so the value
                                        ' returned is the one that matched the field's EPC.
                                        Return written = FieldEpc()
                                    End Function), [Is].True, "the tag is written and verified")
        ' DirectCast throws if the written EPC does not decode as AWC96.
        Return DirectCast(EPCEncoding.FromHex(written), AWC96)
    End Function

    <Test>
    Public Sub RunLookupShowsTheRunOrRefusesIt()
        StartStation()
        EnterRun("100234")
        Assert.That({mForm.ItemNumberValueLabel.Text, mForm.QtyValueLabel.Text}, [Is].EqualTo({"204518", "3"}))
        Assert.That(mForm.PanelSizeValueLabel.Text, [Is].Not.Empty)
        Dim ex As Exception = Nothing
        ' 999999 is numeric but not in runs.csv, while 12a fails the numeric check; both must
        ' leave the item and quantity labels empty.
        For Each run As String In {"999999", "12a"}
            EnterRun(run)
            Assert.That(Field(Of NorthernApex.Windows.Forms.FormValidator)("_formValidator").IsValid(ex), [Is].False, run)
            Assert.That(mForm.ItemNumberValueLabel.Text & mForm.QtyValueLabel.Text, [Is].Empty, run)
        Next
        ' IsValid resets ex on each call, so after the loop ex holds the failure from 12a, the
        ' last run, which is the numeric check's message.
        Assert.That(ex.Message, [Is].EqualTo(ResourceStringLookup.GetString(3385)), "the numeric check's message")
    End Sub

    <Test>
    Public Sub TagInitializationWritesTheRunsQuantityThenAsks()
        StartStation()
        EnterRun("100234")
        ' No answers the question asked once the run's quantity is reached.
        mAnswer = Sub(dialog) dialog.DialogResult = DialogResult.No
        mForm.TagInitStartStopButton.PerformClick()
        Dim serials As New List(Of Integer)
        ' Tag 1 is already in the field, so the pass with number 2 covers tag 1 and then puts
        ' blank tag 2 in the field, 3 covers tag 2, and 4 covers tag 3 without adding another:
        ' three writes, the run's quantity of 3.
        For number As Integer = 2 To 4
            Dim tag As AWC96 = NextTagWritten()
            ' Item, station and shift must come from the run, the settings and the form's current
            ' shift.
            Assert.That({tag.ItemNumber, CStr(tag.StationId), CStr(tag.Shift)}, [Is].EqualTo({"204518", CStr(App.Configuration.AWC96_StationId), CStr(Field(Of ShiftManager)("_shiftManager").CurrentShift)}))
            serials.Add(tag.SerialNumber)
            If number < 4 Then Scratch.WriteField("M5E001", Scratch.BlankTag(number))
        Next
        Assert.That(Scratch.WaitFor(Function() mDialogs.Count = 1 AndAlso mForm.MenuInitTagButton.Enabled), [Is].True, "asked at the run's quantity, then idle")
        ' Serial numbers are consecutive, for example 41, 42 and 43.
        Assert.That(serials, [Is].EqualTo({serials(0), serials(0) + 1, serials(0) + 2}))
        Assert.That(Scratch.WaitFor(Function() Observations().Length = 3), [Is].True, "each tag written is reported")
        Assert.That(mForm.RunNumberTextBox.Text, [Is].Empty)
    End Sub

    <Test>
    Public Sub TagAlreadyWrittenIsShownAndNotCounted()
        StartStation()
        EnterRun("100234")
        mForm.TagInitStartStopButton.PerformClick()
        ' The written tag stays in the field, so the next read finds an AWC tag that is already
        ' coded.
        NextTagWritten()
        Assert.That(Scratch.WaitFor(Function() mForm.ResultValueLabel.Text = "Tag already written"), [Is].True)
        ' The tag seen again must not be reported a second time.
        Assert.That(Observations().Length, [Is].EqualTo(1))
        mForm.TagInitStartStopButton.PerformClick()
        Assert.That(mForm.MenuInitTagButton.Enabled, [Is].True, "stop returns to Idle")
    End Sub

    <Test>
    Public Sub ObservationsWaitWhileTheServerIsAway()
        StartStation()
        EnterRun("100234")
        ' Moving the folder away makes the server unreachable while the tag is still written.
        Directory.Move(Core, Core & ".away")
        mForm.TagInitStartStopButton.PerformClick()
        Dim tag As AWC96 = NextTagWritten()
        Assert.That(Scratch.WaitFor(Function() mForm.HostStatusLabel.BackColor <> Color.LightGreen), [Is].True, "the host status shows the server away")
        Directory.Move(Core & ".away", Core)
        Assert.That(Scratch.WaitFor(Function() Observations().Length = 1), [Is].True, "the stored observation is sent")
        ' The stored observation carries both the run number and the EPC of the written tag.
        Assert.That(Observations()(0), Does.Contain("100234").And.Contain(tag.ToString()))
    End Sub

    <Test>
    Public Sub ReadTagsListsTheFieldAndClearEmptiesIt()
        Scratch.WriteField("M5E001", Scratch.BlankTag(1), Scratch.BlankTag(2))
        StartStation()
        mForm.MenuReadTagButton.PerformClick()
        Assert.That(mForm.ModesTabControl.SelectedTab, [Is].SameAs(mForm.ReadTagsTabPage))
        ' Bounds are compared with the page's client area, so each control must lie fully inside
        ' the page.
        Assert.That({mForm.ReadTagsStartStopButton, mForm.ClearInventoryButton, mForm.CountLabel}.All(Function(c) mForm.ReadTagsTabPage.ClientRectangle.Contains(c.Bounds)), [Is].True,
                    "Start / Stop, Clear and the count lie inside the page")
        mForm.ReadTagsStartStopButton.PerformClick()
        ' The third column of both rows must reach a number of at least 2 before the count is
        ' checked.
        Assert.That(Scratch.WaitFor(Function() mForm.InventoryListView.Items.Count = 2 AndAlso
                                        mForm.InventoryListView.Items.Cast(Of ListViewItem).All(Function(item) CInt(item.SubItems(2).Text) >= 2)), [Is].True)
        Assert.That(mForm.CountLabel.Text, [Is].EqualTo("2"))
        mForm.ReadTagsStartStopButton.PerformClick()
        Assert.That(mForm.MenuReadTagButton.Enabled, [Is].True, "stop returns to Idle")
        mForm.ClearInventoryButton.PerformClick()
        Assert.That({mForm.InventoryListView.Items.Count.ToString(), mForm.CountLabel.Text}, [Is].EqualTo({"0", "0"}))
    End Sub

    <Test>
    Public Sub ModesDoNotStartWithoutRunOrReader()
        StartStation()
        mForm.TagInitStartStopButton.PerformClick()
        Assert.That(mForm.MenuInitTagButton.Enabled, [Is].True, "no run: still idle")
        ' This first window was made without a run; it is closed so the second station starts
        ' without a connected reader.
        mForm.Close()
        mForm.Dispose()
        App.Configuration.RG900_SerialNumber = "NONE"
        StartStation(readerConnects:=False)
        EnterRun("100234")
        ' Each pair selects a mode from the menu and then presses that mode's Start / Stop button.
        For Each mode As Button() In {({mForm.MenuInitTagButton, mForm.TagInitStartStopButton}), ({mForm.MenuReadTagButton, mForm.ReadTagsStartStopButton})}
            mode(0).PerformClick()
            mode(1).PerformClick()
            ' A condition that never holds makes WaitFor wait its whole span, which gives the form
            ' time to react before the check.
            Scratch.WaitFor(Function() False, 1)
            ' An empty next-tag label shows that no tag initialization began.
            Assert.That(mForm.MenuInitTagButton.Enabled AndAlso mForm.NextTagIdValueLabel.Text = "", [Is].True, "no reader: still idle")
        Next
    End Sub

    <Test>
    Public Sub ClosingWhileAModeRunsAsksFirst()
        StartStation()
        mForm.MenuReadTagButton.PerformClick()
        mForm.ReadTagsStartStopButton.PerformClick()
        ' A mode is running, so Close must ask first; No has to cancel the close.
        mAnswer = Sub(dialog) dialog.DialogResult = DialogResult.No
        mForm.Close()
        Assert.That({mDialogs.Count, mForm.Visible}, [Is].EqualTo({1, True}), "No keeps the window open")
        mAnswer = Sub(dialog) dialog.DialogResult = DialogResult.Yes
        mForm.Close()
        ' Closing a form shown with Show disposes it, so either disposed or hidden counts as
        ' closed.
        Assert.That({mDialogs.Count, mForm.IsDisposed OrElse Not mForm.Visible}, [Is].EqualTo({2, True}), "Yes closes it")
    End Sub

    ''' <summary>
    ''' Opens Menu, Options... and answers the password and options dialogs with the actions given.
    ''' </summary>
    Private Sub OpenOptions(ByVal password As String, ByVal edit As Action(Of frmOptions))
        ' One answer covers the whole chain: password, then options, then any other dialog such as
        ' a message box, which is accepted with OK.
        mAnswer = Sub(dialog)
                      If TypeOf dialog Is frmEnterPassword Then
                          DirectCast(dialog, frmEnterPassword).PasswordTextBox.Text = password
                          dialog.DialogResult = DialogResult.OK
                      ElseIf TypeOf dialog Is frmOptions Then
                          edit(DirectCast(dialog, frmOptions))
                          ' Clicking the accept button runs the options form's own apply path; the
                          ' test relies on that form having an AcceptButton set.
                          dialog.AcceptButton.PerformClick()
                      Else
                          dialog.DialogResult = DialogResult.OK
                      End If
                  End Sub
        ' PerformClick runs the menu handler synchronously, and its modal dialogs are answered
        ' from timer ticks, so the call returns only after they have closed.
        mForm.OptionsMenuItem.PerformClick()
    End Sub

    <Test>
    Public Sub OptionsOpenWithThePasswordAndApplyTheReader()
        ' An empty serial number leaves the station without a reader until the options give it
        ' M5E002.
        App.Configuration.RG900_SerialNumber = ""
        Scratch.WriteField("M5E002", Scratch.BlankTag(7))
        StartStation(readerConnects:=False)
        Dim shifts As ShiftManager = Field(Of ShiftManager)("_shiftManager")
        OpenOptions(App.Configuration.SQLPassword, Sub(options)
                                                       options.SerialNumberTextBox.Text = "M5E002"
                                                       options.ShiftTextBoxes(0).Text = "05:30"
                                                   End Sub)
        Assert.That(mDialogs, [Is].EqualTo({"frmEnterPassword", "frmOptions"}))
        Assert.That(App.Configuration.RG900_SerialNumber, [Is].EqualTo("M5E002"))
        Assert.That(Scratch.WaitFor(Function() mForm.TagInitStartStopButton.Enabled), [Is].True, "the reader connects to M5E002")
        ' Applying new shift times must replace the manager instance, not change the old one.
        Assert.That(Field(Of ShiftManager)("_shiftManager"), [Is].Not.SameAs(shifts), "new shift times, new shift manager")
        ' Today plus 5.75 hours is 05:45, fifteen minutes after the new 05:30 start in the first
        ' shift box, so shift 1 is expected.
        Assert.That(Field(Of ShiftManager)("_shiftManager").ShiftAt(DateTime.Today.AddHours(5.75)), [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub WrongPasswordLeavesTheOptionsClosed()
        StartStation()
        OpenOptions("wrong", Sub(options) options.SerialNumberTextBox.Text = "M5E002")
        ' A wrong password is answered with a message box, and the options form is never shown.
        Assert.That(mDialogs, [Is].EqualTo({"frmEnterPassword", "MessageBoxForm"}))
        Assert.That(App.Configuration.RG900_SerialNumber, [Is].EqualTo("M5E001"))
    End Sub

End Class
