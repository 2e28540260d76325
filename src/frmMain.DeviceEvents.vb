' Handles events from the shift manager, the host client and the RFID reader, and refreshes this
' form's status labels and its tag-initialization view. Each handler checks InvokeRequired and,
' when called off the UI thread, posts itself back through BeginInvoke using the event source's
' own delegate type, so all control updates run on the form's thread. Exceptions are caught and
' logged instead of being passed back to the thread that raised the event. ShowNextTag puts the
' tag manager's current tag into the controls chosen by _runMode, then calls ShowCountStatus and
' sets the write button. _runMode also decides which reads and write responses are acted on.
Imports NorthernApex.CabineTRACK.CWS.Comm
Imports NorthernApex.Logger
Imports NorthernApex.RFID.ThingMagic
Imports NorthernApex.Windows.Forms
Imports NorthernApex.Web
Imports NorthernApex.CabineTRACK.AWC

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Member variables"
    ' Validators

#End Region

    ''' <summary>
    ''' Refreshes the tag-initialization display from _tagManager.CurrentTag. OnShiftChanged calls
    ''' it once the form validator accepts the input.
    ''' </summary>
    Private Sub ShowNextTag()

        ' These locals stay Nothing until the Select binds them, and every other branch returns,
        ' so the code after the Select always has all four controls set.
        Dim nextTagLabel As Label = Nothing
        Dim messageLabel As Label = Nothing
        Dim tagCountLabel As Label = Nothing
        Dim writeButton As Button = Nothing

        ' Only TagInitialization binds the device labels and write button; any other mode, Idle
        ' included, leaves the form untouched.
        Select Case _runMode
            Case RunModes.Idle
                Return
            Case RunModes.TagInitialization

                nextTagLabel = NextTagIdValueLabel
                messageLabel = MessageValueLabel
                tagCountLabel = CountStatusLabel
                writeButton = WriteTagButton

            Case Else
                Return
        End Select

        ' The write button stays disabled unless a selected tag was found and its EPC reached the
        ' next tag label without an exception.
        Dim writeButtonEnabled As Boolean = False
        ' An exception from reading the current tag or setting the labels is shown in red in the
        ' message label rather than thrown. The count and button updates after the Try still run.
        Try
            Dim tag As IAWCTag = _tagManager.CurrentTag

            If Not tag Is Nothing Then
                Dim newEPC As String = tag.EPC

                If IsStarted Then
                    newEPC = newEPC.Replace("", "")
                End If

                nextTagLabel.Text = newEPC
                writeButtonEnabled = True
                messageLabel.Text = Nothing
            Else
                messageLabel.Text = "No tags available"
            End If
            ' Resetting the colour to black on success or on the no-tag path clears the red left
            ' by an earlier error.
            messageLabel.ForeColor = Color.Black

        Catch ex As Exception
            messageLabel.Text = ex.Message
            messageLabel.ForeColor = Color.Red
        End Try

        ' Can't configure unless there is at least one tag
        ShowCountStatus(tagCountLabel)
        ' This is set after the Try, so an exception thrown before the EPC reached the label
        ' leaves the button disabled.
        writeButton.Enabled = writeButtonEnabled

    End Sub

    ''' <summary>
    ''' Example: TagsToWrite 10 and TagsWritten 4 show the processing text with 4, 10 and 6
    ''' remaining. Once TagsWritten reaches TagsToWrite the selection-change text is shown, and with
    ''' nothing to write only TagsWritten is reported.
    ''' </summary>
    Private Sub ShowCountStatus(ByVal statusLabel As Label)

        ' When TagsToWrite is zero or negative, the plain count branch is used.
        If TagsToWrite > 0 Then
            If TagsWritten < TagsToWrite Then
                statusLabel.Text = String.Format(StringsEn.WriteEPCProcessingTags, TagsWritten, TagsToWrite,
                                               (TagsToWrite - TagsWritten))
            Else
                ' This branch is also taken when TagsWritten goes past TagsToWrite. For example,
                ' 12 written of 10 shows the selection-change text with 12 and 10.
                statusLabel.Text = String.Format(StringsEn.TagSelectionChange, TagsWritten, TagsToWrite)
            End If
        Else
            statusLabel.Text = String.Format(StringsEn.ActionTagCount, TagsWritten)
        End If
    End Sub

    ''' <summary>
    ''' The shift manager may raise this from another thread. BeginInvoke returns at once, so the
    ''' manager does not wait for the form to redraw.
    ''' </summary>
    Private Sub OnShiftChanged(ByVal manager As ShiftManager)

        Try
            If Me.InvokeRequired Then
                BeginInvoke(New ShiftManager.OnShiftChangeDelegate(AddressOf OnShiftChanged), manager)
            Else

                UpdateShiftLabel()

                ' The shift label is always updated, but the next tag is refreshed only when the
                ' form validator accepts the current input.
                If _formValidator.IsValid(validEx) Then
                    ShowNextTag()
                End If
            End If
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "Error OnShiftChanged {0}", ex)
        End Try

    End Sub

#Region "Device Control: Event Handlers"


    ''' <summary>
    ''' Connection changes, sent observations and stored observations all lead to the same
    ''' UpdateHostStatus refresh. Their client, status and total arguments are used only to post the
    ''' call back to the UI thread.
    ''' </summary>
    Private Sub OnClientConnectionChanged(client As CoreClientControl, status As Boolean)
        Try
            If Me.InvokeRequired Then
                BeginInvoke(New CoreClientControl.ConnectionStatusChangedDelegate(AddressOf OnClientConnectionChanged),
                            client, status)
            Else
                UpdateHostStatus()
            End If
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "Error OnConnectionStatus {0}", ex)
        End Try
    End Sub

    Private Sub OnTagObservationSent(client As CoreClientControl, total As Integer)
        Try
            If Me.InvokeRequired Then
                BeginInvoke(New CoreClientControl.TagObservationSentDelegate(AddressOf OnTagObservationSent), client,
                            total)
            Else
                UpdateHostStatus()
            End If
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "Error OnTagObservationSent {0}", ex)
        End Try
    End Sub

    Private Sub OnTagObservationStored(client As CoreClientControl, total As Integer)
        Try
            If Me.InvokeRequired Then
                BeginInvoke(New CoreClientControl.TagObservationStoredDelegate(AddressOf OnTagObservationStored),
                            client, total)
            Else
                UpdateHostStatus()
            End If
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "Error OnTagObservationStored {0}", ex)
        End Try
    End Sub

#End Region

#Region "M5e Objects: Event Handlers"

    ''' <summary>
    ''' On the UI thread this runs three steps in sequence: refresh the reader status, handle the
    ''' device disconnect, then rebuild the run-mode controls. The status argument is used only for
    ''' the re-post.
    ''' </summary>
    Private Sub OnM5eConnectionChanged(status As Boolean)
        Try
            If Me.InvokeRequired Then
                BeginInvoke(New M5eControl.ConnectionStatusChangedDelegate(AddressOf OnM5eConnectionChanged), status)
            Else
                UpdateReaderStatus()
                DeviceDisconnectedSafe()
                SetRunModeControls()
            End If
        Catch ex As Exception
            ' The reader handlers log only the exception message, while the host handlers above
            ' pass the whole exception to the logger.
            Logger.Log(LogLevel.Error, "Error OnStatusChange {0}", ex.Message)
        End Try
    End Sub

    Private Sub OnReaderStatusChanged(client As M5eControl, status As M5eControl.CtrlState)
        Try
            If Me.InvokeRequired Then
                BeginInvoke(New M5eControl.StatusChangeDelegate(AddressOf OnReaderStatusChanged), client, status)
            Else
                ' Every reader state change refreshes the reader status.
                UpdateReaderStatus()
            End If
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "Error OnStatusChange {0}", ex.Message)
        End Try
    End Sub

    Private Sub OnReaderInformationChanged(client As M5eControl, readerInfo As ReaderInformation)
        Try
            If Me.InvokeRequired Then
                BeginInvoke(New M5eControl.ReaderInformationChangeDelegate(AddressOf OnReaderInformationChanged),
                            client, readerInfo)
            End If
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "Error OnStatusChange {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The tag list read by the reader is passed unchanged through BeginInvoke, and AddTagsToList
    ''' consumes it on the UI thread.
    ''' </summary>
    Private Sub OnRfidTagsRead(client As M5eControl, tags As List(Of C1G2.RFIDTag))
        Try
            If Me.InvokeRequired Then
                BeginInvoke(New M5eControl.RFIDTagsReadDelegate(AddressOf OnRfidTagsRead), client, tags)
            Else

                ' Tags read while idle are dropped, as are reads in any mode other than
                ' ReadTags.
                Select Case _runMode
                    Case RunModes.Idle
                        Return
                    Case RunModes.ReadTags
                        AddTagsToList(tags)
                End Select

            End If
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "Error OnTagsRead {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Here client is typed as Object, and the response is posted back using M5eControl's
    ''' TagWriteResponseDelegate.
    ''' </summary>
    Private Sub OnTagWriteResponse(client As Object, status As WriteTagRecord)
        Try
            If Me.InvokeRequired Then
                BeginInvoke(New M5eControl.TagWriteResponseDelegate(AddressOf OnTagWriteResponse), client, status)
            Else

                ' A write result is applied only in TagInitialization mode while IsActive is set; any other
                ' response is discarded.
                Select Case _runMode
                    Case RunModes.TagInitialization
                        If IsActive Then
                            ' HandleWriteTagResult receives the WriteTagRecord only after both
                            ' checks pass: the run mode is TagInitialization and IsActive is set.
                            HandleWriteTagResult(status)
                        End If
                End Select

            End If

        Catch ex As Exception
            Logger.Log(LogLevel.Error, "Error OnTagWriteResponse {0}", ex.Message)
        End Try
    End Sub

#End Region

End Class
