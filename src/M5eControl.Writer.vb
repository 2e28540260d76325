' Writes a new EPC to a single AWC tag held in the reader field, and kills tags. HandleTagWrite
' runs once each time the controller loop finds the write event set. It requires exactly one tag
' and follows that tag's TID in mCurrentTagId across passes. The first write goes through
' HandleTagWriteNewTag; later passes retry, verify the read-back EPC and finally report through
' RaiseTagWriteResponse, which ends the run. mTagRewrite decides which tags qualify: a plain write
' takes only tags not yet encoded as AWC, and a rewrite only tags that are, keeping their fixed
' fields. KillTag sets the kill password and then kills one named tag at the reader's full power.
Imports NorthernApex.Utility
Imports NorthernApex.Utility.StringUtils
Imports NorthernApex.CabineTRACK.AWC
Imports NorthernApex.Logger
Imports NorthernApex.RFID.EPCglobal.TDS
Imports NorthernApex.RFID.ThingMagic
Imports NorthernApex.RFID.ThingMagic.C1G2

Partial Public Class M5eControl

    ''' <summary>
    ''' Ends a write run with its final record: resetting the write event stops further
    ''' HandleTagWrite passes, and the timer change cancels the pending process timeout.
    ''' </summary>
    Private Sub RaiseTagWriteResponse(ByVal TagRec As WriteTagRecord)
        RaiseEvent TagWriteResponse(Me, TagRec)
        mWriteTagEvent.Reset()
        mProcessTimeOutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
        SetState(CtrlState.Gen2WriteEPC)
    End Sub

    ''' <summary>
    ''' One write pass. It returns False when the pass ended on no tag, several tags, a swapped tag
    ''' or an exception, and True otherwise, including when the TID read itself failed.
    ''' </summary>
    Private Function HandleTagWrite() As Boolean
        Dim Processed As Boolean = True
        Dim IsNewTag As Boolean = False
        Dim AWCTagList As List(Of RFIDTag) = Nothing

        Try
            If ReadTagData(6, 500, AWCTagList) Then
                ' Raised directly rather than through RaiseTagWriteResponse, so the write event
                ' stays set and the next pass looks again until a tag arrives or the process
                ' timeout fires.
                If AWCTagList.Count = 0 Then
                    RaiseEvent TagWriteResponse(Me, WriteTagRecord.Create("No tag found in field", WriteTagRecord.TagError.NoTagFound))
                    Return False
                End If

                ' More than one tag ends the run; the failure goes on the stored record of the tag
                ' being written when there is one, else on a new record holding only the message.
                If AWCTagList.Count > 1 Then
                    Dim FailedTagRec As WriteTagRecord = Nothing
                    If Not String.IsNullOrEmpty(mCurrentTagId) AndAlso mWriteTagMgr.TagExists(mCurrentTagId) Then
                        FailedTagRec = mWriteTagMgr.GetTag(mCurrentTagId)
                        FailedTagRec.FailureMsg = "Multiple tags found - " & AWCTagList.Count.ToString
                        FailedTagRec.ErrorCode = WriteTagRecord.TagError.MultipleTags
                    Else
                        FailedTagRec = WriteTagRecord.Create("Multiple tags found - " & AWCTagList.Count.ToString, _
                                                             WriteTagRecord.TagError.MultipleTags)
                    End If
                    mCurrentTagId = Nothing
                    RaiseTagWriteResponse(FailedTagRec)
                    Return False
                End If

                Dim TagInField As RFIDTag = AWCTagList.Item(0)
                Dim TempWriteTagRec As WriteTagRecord = Nothing

                ' A TID other than the one taken on earlier passes means the tag was swapped
                ' mid-run; the run ends with a WrongTag record for the expected tag.
                If Not IsEmptyString(mCurrentTagId) AndAlso mCurrentTagId <> TagInField.TagId Then
                    Log(LogLevel.Warning, "Controller - Expected tag %s but found tag %s", mCurrentTagId, TagInField.TagId)
                    If mWriteTagMgr.TagExists(mCurrentTagId) Then
                        TempWriteTagRec = mWriteTagMgr.GetTag(mCurrentTagId)
                        TempWriteTagRec.ErrorCode = WriteTagRecord.TagError.WrongTag
                        TempWriteTagRec.FailureMsg = "Tag " & TempWriteTagRec.TagId & " was replaced by " & TagInField.TagId
                    Else
                        TempWriteTagRec = WriteTagRecord.Create("Expected tag " & mCurrentTagId & " was replaced by " & TagInField.TagId, _
                                                                WriteTagRecord.TagError.WrongTag)
                    End If
                    mCurrentTagId = Nothing
                    RaiseTagWriteResponse(TempWriteTagRec)
                    Return False
                End If

                ' HandleTagWriteNewTag stores a record on every path, so the GetTag below finds
                ' one; IsNewTag skips the status handling, so the read-back check waits for the
                ' next pass.
                If Not mWriteTagMgr.TagExists(TagInField.TagId) Then
                    Dim NewTagFailed As Boolean = HandleTagWriteNewTag(TagInField)
                    IsNewTag = True
                End If

                TempWriteTagRec = mWriteTagMgr.GetTag(TagInField.TagId)
                mCurrentTagId = TagInField.TagId

                If Not IsNewTag Then
                    Select Case TempWriteTagRec.Status
                        ' Retries a write that failed or has not happened yet; UpdateTag stores
                        ' the new status and the next pass checks it again.
                        Case WriteTagRecord.TagStatus.NotProcessed, WriteTagRecord.TagStatus.WriteFailed
                            If WriteToTag(TempWriteTagRec.TagDataBytes, TempWriteTagRec.NewTag.Words) Then
                                TempWriteTagRec.Status = WriteTagRecord.TagStatus.Written
                            Else
                                TempWriteTagRec.Status = WriteTagRecord.TagStatus.WriteFailed
                            End If

                        Case WriteTagRecord.TagStatus.Written
                            ' The EPC read in this pass is compared with the target, and a
                            ' mismatch is written again rather than reported as a failure.
                            If Not TagInField.EPCData.Equals(TempWriteTagRec.NewTag) Then
                                TempWriteTagRec.Status = WriteTagRecord.TagStatus.NotProcessed
                                If WriteToTag(TempWriteTagRec.TagDataBytes, TempWriteTagRec.NewTag.Words) Then
                                    TempWriteTagRec.Status = WriteTagRecord.TagStatus.Written
                                Else
                                    TempWriteTagRec.Status = WriteTagRecord.TagStatus.WriteFailed
                                End If
                            Else
                                ' Verified: the record is reported OK and the run ends.
                                Dim WriteReset As Boolean = mWriteTagEvent.Reset()
                                TempWriteTagRec.Status = WriteTagRecord.TagStatus.OK
                                TempWriteTagRec.ErrorCode = WriteTagRecord.TagError.None
                                mCurrentTagId = Nothing
                                RaiseTagWriteResponse(TempWriteTagRec)
                            End If

                        Case WriteTagRecord.TagStatus.CorruptData
                            TempWriteTagRec.FailureMsg = "Tag data is corrupt"
                            TempWriteTagRec.ErrorCode = WriteTagRecord.TagError.CorruptData
                            mCurrentTagId = Nothing
                            RaiseTagWriteResponse(TempWriteTagRec)

                        ' Settled records end the run on the pass after the first sighting; for
                        ' example, a tag HandleTagWriteNewTag turned away as already written is
                        ' reported on the next pass.
                        Case WriteTagRecord.TagStatus.OK, WriteTagRecord.TagStatus.Ignored
                            mCurrentTagId = Nothing
                            RaiseTagWriteResponse(TempWriteTagRec)
                    End Select
                End If

                ' Runs even after a response, so the record stays in mWriteTagMgr until
                ' ClearWriteTagBuffer replaces the manager.
                mWriteTagMgr.UpdateTag(TempWriteTagRec)
            End If

            'Return the process completed or not or an error occured
            Return Processed
        Catch ex As Exception
            ' An exception ends only this pass; unless a response was already raised, the write
            ' event stays set and the next pass tries again.
            Log(LogLevel.Error, "Controller - Tag write failed - %s", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles the first sighting of a tag in a write run and returns True when the tag is turned
    ''' away, not when the write succeeds. A plain write turns away a tag that already reads as AWC,
    ''' and a rewrite one that does not. Turned-away tags are stored as Ignored and reported on the
    ''' next pass.
    ''' </summary>
    Protected Function HandleTagWriteNewTag(ByVal TagInField As RFIDTag) As Boolean
        Dim Success As Boolean = False
        Dim AWCTagRec As WriteTagRecord = WriteTagRecord.Create(TagInField.EPCData, TagInField.TagData, mTagDataToWrite)
        Dim AWCTag As IAWCTag = TryCast(TagInField.EPCData, IAWCTag)
        Dim IsAWCTag As Boolean = AWCTag IsNot Nothing

        If IsAWCTag AndAlso Not mTagRewrite Then
            AWCTagRec.FailureMsg = "Tag already written"
            AWCTagRec.Status = WriteTagRecord.TagStatus.Ignored
            Success = True
        ElseIf Not IsAWCTag AndAlso mTagRewrite Then
            AWCTagRec.FailureMsg = "Not an AWC Tag"
            AWCTagRec.Status = WriteTagRecord.TagStatus.Ignored
            Success = True
        End If

        If Not Success Then                 'Success=True means we failed something
            ' In a rewrite, the antenna data, origin code, product type, shift, testing code and
            ' serial number are copied from the tag as read into the record's target, so the write
            ' keeps them and changes only the other fields.
            If mTagRewrite Then
                Dim NewAWCTag As IAWCTag = DirectCast(AWCTagRec.NewTag, IAWCTag)
                With NewAWCTag
                    .AntennaData = AWCTag.AntennaData
                    .OriginCode = AWCTag.OriginCode
                    .ProductType = AWCTag.ProductType
                    .Shift = AWCTag.Shift
                    .TestingCode = AWCTag.TestingCode
                    .SerialNumber = AWCTag.SerialNumber
                End With
            End If

            ' A tag already equal to the target is marked OK with no write; a tag that is not AWC
            ' is written in every case.
            If AWCTag Is Nothing OrElse Not AWCTag.Equals(AWCTagRec.NewTag) Then
                If WriteToTag(AWCTagRec.TagDataBytes, AWCTagRec.NewTag.Words) Then
                    AWCTagRec.Status = WriteTagRecord.TagStatus.Written
                Else
                    AWCTagRec.Status = WriteTagRecord.TagStatus.WriteFailed
                End If
            Else
                AWCTagRec.Status = WriteTagRecord.TagStatus.OK
            End If
        End If

        'Always add the record that we processed to the queue
        mWriteTagMgr.AddTag(AWCTagRec.TagId, AWCTagRec)

        Return Success
    End Function

    ''' <summary>
    ''' Uses a 1000 ms write timeout.
    ''' </summary>
    Private Function WriteToTag(ByVal TagDataBytes As Byte(), ByVal Words As UShort()) As Boolean
        Return WriteToTag(TagDataBytes, 1000, Words)
    End Function

    ''' <summary>
    ''' Selects the tag by the TID in TagDataBytes, so the write is aimed at that tag, and writes
    ''' Words into the EPC bank from word 2, past the CRC and PC words; any exception becomes False.
    ''' </summary>
    Private Function WriteToTag(ByVal TagDataBytes As Byte(), ByVal Timeout_ms As UInteger, ByVal Words As UShort()) As Boolean
        Try
            Dim Cleared As Boolean = mMercuryComm.ClearTagBuffer()
            Dim Filter As SelectFilter = New SelectFilter(SelectContents.TID, False, False, 0, 64, TagDataBytes)
            Return mMercuryComm.WriteTagData(Timeout_ms, C1G2.MemoryBank.EPC, 2, Filter, Words, 0)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Single-call write. TagRec is first set to an Unknown error record, so the caller gets one on
    ''' every path, and it is replaced by a record for the tag found once exactly one tag is read.
    ''' Unlike WriteToTag, the write call passes no select filter.
    ''' </summary>
    Private Function WriteTag(ByVal NewTag As EPCEncoding, ByRef TagRec As WriteTagRecord, ByRef FailedMsg As String) As Boolean
        Try
            TagRec = WriteTagRecord.Create("Unknown error", WriteTagRecord.TagError.Unknown)
            FailedMsg = Nothing
            Dim Cleared As Boolean = mMercuryComm.ClearTagBuffer()
            Dim AWCTagList As List(Of RFIDTag) = Nothing

            If Not ReadTagData(6, 500, AWCTagList) Then
                FailedMsg = "Unable to read tags"
                TagRec.FailureMsg = FailedMsg
                Return False
            End If

            If AWCTagList Is Nothing OrElse AWCTagList.Count = 0 Then
                FailedMsg = "No tag found"
                TagRec.FailureMsg = FailedMsg
                Return False
            End If

            If AWCTagList.Count > 1 Then
                FailedMsg = "More than one tag found"
                TagRec.FailureMsg = FailedMsg
                Return False
            End If

            ' Uses the same acceptance rules as HandleTagWriteNewTag: a plain write needs a tag
            ' that is not AWC, and a rewrite needs an AWC tag.
            Dim TagEPC As EPCEncoding = AWCTagList.Item(0).EPCData
            Dim AWCTag As IAWCTag = TryCast(TagEPC, IAWCTag)
            Dim IsAWCTag As Boolean = AWCTag IsNot Nothing
            TagRec = WriteTagRecord.Create(TagEPC, AWCTagList.Item(0).TagData, NewTag)

            If IsAWCTag AndAlso Not mTagRewrite Then
                FailedMsg = "Tag already written"
                TagRec.FailureMsg = FailedMsg
                TagRec.Status = WriteTagRecord.TagStatus.Ignored
                Return False
            End If

            If Not IsAWCTag AndAlso mTagRewrite Then
                FailedMsg = "Not an AWC Tag"
                TagRec.FailureMsg = FailedMsg
                TagRec.Status = WriteTagRecord.TagStatus.Ignored
                Return False
            End If

            ' The fixed fields are set on NewTag itself before its words are taken for the write.
            If mTagRewrite Then
                Dim NewAWCTag As IAWCTag = DirectCast(NewTag, IAWCTag)
                With NewAWCTag
                    .AntennaData = AWCTag.AntennaData
                    .OriginCode = AWCTag.OriginCode
                    .ProductType = AWCTag.ProductType
                    .Shift = AWCTag.Shift
                    .TestingCode = AWCTag.TestingCode
                    .SerialNumber = AWCTag.SerialNumber
                End With
            End If

            If Not mMercuryComm.WriteTagData(1000, C1G2.MemoryBank.EPC, 2, NewTag.Words) Then
                FailedMsg = "Tag write failed"
                TagRec.FailureMsg = FailedMsg
                Return False
            End If

            ' Success leaves an empty message; each failure sets one.
            TagRec.FailureMsg = ""
            TagRec.Status = WriteTagRecord.TagStatus.Written
            Return True
        Catch ex As Exception
            FailedMsg = "Unexpected error while writing tag"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes words the caller supplies. It inventories with a plain multi-tag read rather than a
    ''' TID read, requires exactly one tag both in the count and in the buffer, and applies the same
    ''' acceptance rules. Outside a rewrite, NewTag is not read and Words is written as given; in a
    ''' rewrite, Words is replaced by NewTag's words after the fixed fields are copied, and the
    ''' caller sees the change through ByRef.
    ''' </summary>
    Private Function WriteTagWords(ByVal NewTag As EPCEncoding, ByRef Words As UShort(), ByRef FailedMsg As String) As Boolean
        Dim TagCount As Byte
        Try
            FailedMsg = Nothing
            Dim Cleared As Boolean = mMercuryComm.ClearTagBuffer()

            If Not mMercuryComm.ReadTagMultiple(500, TagCount) Then
                FailedMsg = "Unable to read tags"
                Return False
            End If

            If TagCount = 0 Then
                FailedMsg = "No tag found"
                Return False
            End If

            If TagCount > 1 Then
                FailedMsg = "More than one tag found"
                Return False
            End If

            Dim AWCTagList As List(Of RFIDTag) = Nothing
            If Not mMercuryComm.GetTagBuffer(MetaDataFlags.All, AWCTagList) Then
                FailedMsg = "Unable to read the tag buffer"
                Return False
            End If

            If AWCTagList Is Nothing OrElse AWCTagList.Count = 0 Then
                FailedMsg = "No tag in the tag buffer"
                Return False
            End If

            If AWCTagList.Count > 1 Then
                FailedMsg = "More than one tag in the tag buffer"
                Return False
            End If

            Dim AWCTag As IAWCTag = TryCast(AWCTagList.Item(0).EPCData, IAWCTag)
            Dim IsAWCTag As Boolean = AWCTag IsNot Nothing

            If IsAWCTag AndAlso Not mTagRewrite Then
                FailedMsg = "Tag already written"
                Return False
            End If

            If Not IsAWCTag AndAlso mTagRewrite Then
                FailedMsg = "Not an AWC Tag"
                Return False
            End If

            If mTagRewrite Then
                Dim NewAWCTag As IAWCTag = DirectCast(NewTag, IAWCTag)
                With NewAWCTag
                    .AntennaData = AWCTag.AntennaData
                    .OriginCode = AWCTag.OriginCode
                    .ProductType = AWCTag.ProductType
                    .Shift = AWCTag.Shift
                    .TestingCode = AWCTag.TestingCode
                    .SerialNumber = AWCTag.SerialNumber
                End With
                Words = NewTag.Words
            End If

            If Not mMercuryComm.WriteTagData(1000, C1G2.MemoryBank.EPC, 2, Words) Then
                FailedMsg = "Tag write failed"
                Return False
            End If

            Return True
        Catch ex As Exception
            FailedMsg = "Unexpected error while writing tag"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Kills TagToKill only if it is the single tag in the field, matched by TagId; KilledTag
    ''' returns the EPC read from it before the kill.
    ''' </summary>
    Private Function KillTag(ByVal TagToKill As RFIDTag, ByRef KilledTag As EPCEncoding, ByRef FailedMsg As String) As Boolean
        Try
            KilledTag = Nothing
            FailedMsg = Nothing
            Dim KilledTagList As List(Of RFIDTag) = Nothing

            If Not ReadTagData(6, 500, KilledTagList) Then
                FailedMsg = "Unable to read the tag buffer"
                Return False
            End If

            If KilledTagList Is Nothing OrElse KilledTagList.Count = 0 Then
                FailedMsg = "No tag in the tag buffer"
                Return False
            End If

            If KilledTagList.Count > 1 Then
                FailedMsg = "More than one tag in the tag buffer"
                Return False
            End If

            Dim Filter As SelectFilter = Nothing
            Dim FoundTag As RFIDTag = KilledTagList.Item(0)
            If FoundTag.TagId <> TagToKill.TagId Then
                FailedMsg = "Tag to kill not found"
                Return False
            End If

            ' The filter covers the full TID length of the tag to kill, so both the password write
            ' and the kill address that tag.
            Filter = New SelectFilter(SelectContents.TID, False, False, 0, TagToKill.TagDataLength, TagToKill.TagDataBytes)
            ' The two-word kill password goes into Reserved bank word 0, where Gen2 keeps the kill
            ' password that the kill command is checked against.
            If Not mMercuryComm.WriteTagData(1000, C1G2.MemoryBank.Reserved, 0, Filter, KILL_PASSWORD_ARRAY, 0) Then
                FailedMsg = "Unable to write kill password - error " & Hex(mMercuryComm.LastErrorCode)
                Return False
            End If

            ' Power is given in hundredths of a dBm, so 20.5 dBm is sent as 2050. The kill is sent
            ' at the reader's maximum power, and the configured mTxPower_dBm is set back on both
            ' the failure and the success path.
            mMercuryComm.SetReadTxPower(CUShort(mMercuryComm.MaxTxPower_dBm * 100))
            If Not mMercuryComm.KillTag(1000, Filter) Then
                mMercuryComm.SetReadTxPower(CUShort(mTxPower_dBm * 100))
                FailedMsg = "Unable to kill tag - error " & Hex(mMercuryComm.LastErrorCode)
                Return False
            End If

            Dim PowerRestored As Boolean = mMercuryComm.SetReadTxPower(CUShort(mTxPower_dBm * 100))
            KilledTag = FoundTag.EPCData
            Return True
        Catch ex As Exception
            FailedMsg = "Unexpected error while killing tag"
            Return False
        End Try
    End Function
End Class
