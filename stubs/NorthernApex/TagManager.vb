' Stand-in for the maker's tag manager (NorthernApex.GalaxyTrack.Customer.Core), which cannot be had.
Namespace GalaxyTrack.Customer.Core

    ''' <summary>
    ''' The tags seen at one portal, for its duplicate rules.
    ''' </summary>
    Public Class TagManager
        Inherits Threading.ThreadManager

        Public Enum TagStatus
            [New]
            ClearTimeExpired
            Duplicate
        End Enum

        Private Class TagTimes
            Public LastSeen As DateTime
            Public LastReported As DateTime
        End Class

        Private ReadOnly mTags As New Dictionary(Of String, TagTimes)
        Private ReadOnly mId As Integer
        Private ReadOnly mRemoveFromList_ms As Integer
        Private ReadOnly mDuplicateReadTime_ms As Integer
        Private ReadOnly mCleanup_ms As Integer

        Public Sub New(Id As Integer, RemoveFromList_ms As Integer, DuplicateReadTime_ms As Integer, Cleanup_ms As Integer)
            mId = Id
            mRemoveFromList_ms = RemoveFromList_ms
            mDuplicateReadTime_ms = DuplicateReadTime_ms
            mCleanup_ms = Cleanup_ms
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "TagManager " & mId
            End Get
        End Property

        ''' <summary>
        ''' New for a tag not held; ClearTimeExpired once it was last reported more than the
        ''' duplicate read time ago (that time then starts again); Duplicate otherwise.
        ''' </summary>
        Public Function AddTag(EPC As String) As TagStatus
            Dim Now = DateTime.Now
            Dim Times As TagTimes = Nothing
            SyncLock mTags
                If Not mTags.TryGetValue(EPC, Times) Then
                    mTags(EPC) = New TagTimes With {.LastSeen = Now, .LastReported = Now}
                    Return TagStatus.New
                End If
                Times.LastSeen = Now
                If (Now - Times.LastReported).TotalMilliseconds <= mDuplicateReadTime_ms Then Return TagStatus.Duplicate
                Times.LastReported = Now
                Return TagStatus.ClearTimeExpired
            End SyncLock
        End Function

        ''' <summary>
        ''' Every cleanup interval, drops the tags unseen for the remove-from-list time.
        ''' </summary>
        Protected Overrides Sub ThreadMain()
            While Not ShutdownEvent.WaitOne(mCleanup_ms)
                SyncLock mTags
                    For Each Gone In mTags.Where(Function(T) (DateTime.Now - T.Value.LastSeen).TotalMilliseconds > mRemoveFromList_ms).ToList()
                        mTags.Remove(Gone.Key)
                    Next
                End SyncLock
            End While
        End Sub
    End Class

End Namespace
