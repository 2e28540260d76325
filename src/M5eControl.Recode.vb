' Recodes AWC tags in the field from one item number and process code to another, over repeated
' passes. HandleRecodeTags runs once each time the controller loop finds the recode event set, and
' reads the TID of every tag present. It hands tags not seen before to ValidateTagRecodeStatus,
' which checks them, makes the first write and stores a record in mRecodeTagMgr. Tags already
' known move on from their stored status: a failed write is retried, and a written tag is verified
' against its read-back EPC and counted complete. RecodeTagRequest holds the target values and the
' counts that limit how many tags are written and that end the run through StopWriteTag.
Imports NorthernApex.Utility
Imports NorthernApex.CabineTRACK.AWC
Imports NorthernApex.RFID.EPCglobal.TDS
Imports NorthernApex.RFID.ThingMagic
Imports NorthernApex.RFID.ThingMagic.C1G2
Imports NorthernApex.Logger

Partial Public Class M5eControl

    ''' <summary>
    ''' Parameters for a finish-recode run; FinishRecodeList maps an item reference to its
    ''' replacement and is read by TryGetItemCrossRefId.
    ''' </summary>
    Public Class FinishTagRequest
        Public IsUnRecode As Boolean = False
        Public IsGlaze As Boolean = False
        Public IsSPCCHRChange As Boolean = False
        Public NumTagsToProcess As Integer
        Public ColorCode As String

        Public FinishRecodeList As SortedList(Of String, String)

        Public Sub New(ByVal NumTagsToProcess As Integer, ByVal IsGlaze As Boolean, ByVal IsUnRecode As Boolean, ByVal IsSPCCHRChange As Boolean)
            Me.NumTagsToProcess = NumTagsToProcess
            Me.IsGlaze = IsGlaze
            Me.IsUnRecode = IsUnRecode
            Me.IsSPCCHRChange = IsSPCCHRChange

            Me.FinishRecodeList = New SortedList(Of String, String)
        End Sub
    End Class

    ''' <summary>
    ''' Target values and progress counts for one recode run; a tag counts as in process from its
    ''' first write attempt until its read-back verifies, and as completed after that.
    ''' </summary>
    Public Class RecodeTagRequest
        Public CurrentItemNumber As String
        Public NewItemNumber As String
        Public NewProcessCode As ProcessCodes
        Public NumberTagsToRecode As Integer = 0
        Private mTagsInProcess As Integer = 0
        Private mTagsCompleted As Integer = 0

        Public Sub New(ByVal CurrentItemNumber As String, ByVal NewItemNumber As String, _
                       ByVal NewProcessCode As ProcessCodes, ByVal NumberTagsToRecode As Integer)
            Me.CurrentItemNumber = CurrentItemNumber
            Me.NewItemNumber = NewItemNumber
            Me.NewProcessCode = NewProcessCode
            Me.NumberTagsToRecode = NumberTagsToRecode
            Me.mTagsInProcess = 0
            Me.mTagsCompleted = 0
        End Sub

        ''' <summary>
        ''' Copies every field, both counts included; HandleRecodeTagStart uses it so the counts
        ''' updated on the controller thread live in an object apart from the one given to
        ''' StartRecodeTag.
        ''' </summary>
        Public Sub New(ByVal NewValue As RecodeTagRequest)
            Me.CurrentItemNumber = NewValue.CurrentItemNumber
            Me.NewItemNumber = NewValue.NewItemNumber
            Me.NewProcessCode = NewValue.NewProcessCode
            Me.NumberTagsToRecode = NewValue.NumberTagsToRecode
            Me.mTagsCompleted = NewValue.mTagsCompleted
            Me.mTagsInProcess = NewValue.mTagsInProcess
        End Sub

        ''' <summary>
        ''' Moves one tag from in process to completed, so the sum checked by CanProcessMoreTags is
        ''' unchanged.
        ''' </summary>
        Public Sub IncrementTagsComplete()
            mTagsInProcess -= 1
            mTagsCompleted += 1
        End Sub

        Public Sub IncrementTagsInProcess()
            mTagsInProcess += 1
        End Sub

        ''' <summary>
        ''' True once completed reaches the requested count, for example 2 of 2; with a requested
        ''' count of 0 it is true at once, which is why HandleRecodeTags also checks that the count
        ''' is above 0.
        ''' </summary>
        Public Function IsComplete() As Boolean
            Return (mTagsCompleted < NumberTagsToRecode) = False
        End Function

        ''' <summary>
        ''' Counts both finished and unfinished tags, so with 2 requested, one completed and one in
        ''' process, a third new tag gets 1 + 1 &lt; 2 = False and is ignored; a request of 0 turns
        ''' away every new tag.
        ''' </summary>
        Public Function CanProcessMoreTags() As Boolean
            Return (mTagsCompleted + mTagsInProcess) < NumberTagsToRecode
        End Function
    End Class

    ''' <summary>
    ''' One recode pass reads 6 TID words per tag with a 500 ms timeout and leaves the recode event
    ''' set, so the controller loop calls it again until a stop or a timeout resets that event.
    ''' </summary>
    Private Sub HandleRecodeTags()
        Dim TagList As List(Of RFIDTag) = Nothing

        Try
            If ReadTagData(6, 500, TagList) Then
                If TagList.Count = 0 Then
                    RaiseEvent RecodeResponse(Me, False, Nothing, "")
                    Return
                End If

                For Each MemTag As RFIDTag In TagList
                    ' A tag is judged only on its first sighting; later passes act on the status
                    ' stored for it.
                    If Not mRecodeTagMgr.TagExists(MemTag.TagId) Then
                        Dim FailedValidation As Boolean = ValidateTagRecodeStatus(MemTag)
                    Else
                        Dim TagRecode As WriteTagRecord = mRecodeTagMgr.GetTag(MemTag.TagId)
                        Select Case TagRecode.Status
                            ' A failed retry raises a failure response again, so a tag left in the
                            ' field can report several failures.
                            Case WriteTagRecord.TagStatus.NotProcessed, WriteTagRecord.TagStatus.WriteFailed
                                If WriteRecodeData(TagRecode) Then
                                    TagRecode.FailureMsg = Nothing
                                    TagRecode.ErrorCode = WriteTagRecord.TagError.None
                                    TagRecode.Status = WriteTagRecord.TagStatus.Written
                                Else
                                    TagRecode.Status = WriteTagRecord.TagStatus.WriteFailed
                                    TagRecode.FailureMsg = "Tag write failed"
                                    RaiseEvent RecodeResponse(Me, False, TagRecode, TagRecode.FailureMsg)
                                End If

                            Case WriteTagRecord.TagStatus.Written
                                ' The read-back EPC differs from the target, so the tag goes back
                                ' to NotProcessed and is written again in this same pass.
                                If Not MemTag.EPCData.Equals(TagRecode.NewTag) Then
                                    Log(LogLevel.Warning, "Controller - Recoded tag did not verify")
                                    TagRecode.Status = WriteTagRecord.TagStatus.NotProcessed
                                    If WriteRecodeData(TagRecode) Then
                                        TagRecode.FailureMsg = Nothing
                                        TagRecode.ErrorCode = WriteTagRecord.TagError.None
                                        TagRecode.Status = WriteTagRecord.TagStatus.Written
                                    Else
                                        TagRecode.Status = WriteTagRecord.TagStatus.WriteFailed
                                        TagRecode.FailureMsg = "Tag write failed"
                                        RaiseEvent RecodeResponse(Me, False, TagRecode, TagRecode.FailureMsg)
                                    End If
                                Else
                                    ' Only here is a tag counted complete and a successful
                                    ' response raised.
                                    TagRecode.Status = WriteTagRecord.TagStatus.OK
                                    TagRecode.ErrorCode = WriteTagRecord.TagError.None
                                    TagRecode.FailureMsg = Nothing
                                    RaiseEvent RecodeResponse(Me, True, TagRecode, Nothing)
                                    mRecodeTagReq.IncrementTagsComplete()
                                    ' StopWriteTag queues a WriteTagStop, whose handling resets
                                    ' the recode event and disarms the timeout timer; the Return
                                    ' skips the remaining tags of this pass.
                                    If mRecodeTagReq.NumberTagsToRecode > 0 And mRecodeTagReq.IsComplete() Then
                                        StopWriteTag()
                                        Return
                                    End If
                                End If

                            Case WriteTagRecord.TagStatus.CorruptData, WriteTagRecord.TagStatus.OK, _
                                 WriteTagRecord.TagStatus.Ignored
                                'Nothing to do
                        End Select
                        ' Stores the status changes made above, so the next pass sees them.
                        mRecodeTagMgr.UpdateTag(TagRecode)
                    End If
                Next
            End If

        Catch ex As Exception
            Log(LogLevel.Error, "Controller - Recode failed - %s", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the new EPC words from EPC bank word 2, selecting the tag by its TID. An AWC128 takes
    ''' the first 8 words (128 bits) of the new tag and an AWC96 the first 6 (96 bits); any other
    ''' tag type leaves Success at False.
    ''' </summary>
    Private Function WriteRecodeData(ByVal TagRecord As WriteTagRecord) As Boolean
        Dim Success As Boolean
        If TypeOf TagRecord.Tag Is AWC128 Then
            Success = WriteToTag(TagRecord.TagDataBytes, 1000, ArrayEx.GetSubset(Of UShort)(TagRecord.NewTag.Words, 0, 8))
        ElseIf TypeOf TagRecord.Tag Is AWC96 Then
            Success = WriteToTag(TagRecord.TagDataBytes, 1000, ArrayEx.GetSubset(Of UShort)(TagRecord.NewTag.Words, 0, 6))
        End If
        Return Success
    End Function

    ''' <summary>
    ''' Returns True when the tag fails validation, not on success; every path stores the record in
    ''' mRecodeTagMgr, so the tag is not judged again in this run.
    ''' </summary>
    Private Function ValidateTagRecodeStatus(ByVal NewTag As RFIDTag) As Boolean
        Dim FailValidation As Boolean = False
        Dim TagRecode As WriteTagRecord
        Dim IAWC As IAWCTag = TryCast(NewTag.EPCData, IAWCTag)

        If IAWC Is Nothing Then
            TagRecode = WriteTagRecord.Create(NewTag.EPCData, NewTag.TagData)
            TagRecode.Status = WriteTagRecord.TagStatus.CorruptData
            TagRecode.FailureMsg = "Not an AWC Tag"
            FailValidation = True
            RaiseEvent RecodeResponse(Me, False, TagRecode, TagRecode.FailureMsg)
        ElseIf IAWC.ItemNumber <> mRecodeTagReq.CurrentItemNumber Then
            TagRecode = WriteTagRecord.Create(DirectCast(IAWC, EPCEncoding), NewTag.TagData)
            TagRecode.Status = WriteTagRecord.TagStatus.Ignored
            TagRecode.FailureMsg = "Wrong Item Number"
            FailValidation = True
            RaiseEvent RecodeResponse(Me, False, TagRecode, TagRecode.FailureMsg)
        Else
            ' The target is a clone of the tag as read, with only the process code and item number
            ' replaced, so all other fields keep their values.
            Dim NewIAWC As IAWCTag = Nothing
            If TypeOf IAWC Is AWC128 Then
                NewIAWC = DirectCast(IAWC, AWC128).Clone
            ElseIf TypeOf IAWC Is AWC96 Then
                NewIAWC = DirectCast(IAWC, AWC96).Clone
            End If

            NewIAWC.ProcessCode = mRecodeTagReq.NewProcessCode
            NewIAWC.ItemNumber = mRecodeTagReq.NewItemNumber

            TagRecode = WriteTagRecord.Create(DirectCast(IAWC, EPCEncoding), NewTag.TagData, DirectCast(NewIAWC, EPCEncoding))
            RaiseEvent RFIDTagRead(Me, IAWC)
        End If

        If Not FailValidation Then
            ' Once completed plus in-process tags reach the requested count, further new tags are
            ' recorded as Ignored and not written.
            If Not mRecodeTagReq.CanProcessMoreTags() Then
                TagRecode.Status = WriteTagRecord.TagStatus.Ignored
                TagRecode.FailureMsg = "Requested number of tags already recoded"
                RaiseEvent RecodeResponse(Me, False, TagRecode, TagRecode.FailureMsg)
            ElseIf EPCMemory.Compare(DirectCast(IAWC, EPCMemory), TagRecode.NewTag) <> 0 Then
                Dim CanProcess As Boolean = mRecodeTagReq.CanProcessMoreTags()
                ' Counted before the write, so a failed write still holds its place; the retry in
                ' HandleRecodeTags does not count it again.
                mRecodeTagReq.IncrementTagsInProcess()
                If WriteRecodeData(TagRecode) Then
                    TagRecode.FailureMsg = Nothing
                    TagRecode.ErrorCode = WriteTagRecord.TagError.None
                    TagRecode.Status = WriteTagRecord.TagStatus.Written
                Else
                    TagRecode.FailureMsg = "Tag write failed"
                    TagRecode.Status = WriteTagRecord.TagStatus.WriteFailed
                    RaiseEvent RecodeResponse(Me, False, TagRecode, TagRecode.FailureMsg)
                End If
            Else
                TagRecode.Status = WriteTagRecord.TagStatus.OK
            End If
        End If

        mRecodeTagMgr.AddTag(TagRecode.TagId, TagRecode)
        Return FailValidation
    End Function
End Class
