' Keeps one shared list of RetryDeactivation entries, keyed by fPK, and retries their
' deactivations. Add, FindIndex and Remove grow, search and shrink the array one slot at a time.
' Each call to RetryAllDeactivations advances every entry by one tick and resends the deactivation
' for entries that are due. It then marks all successes as executed with a single UPDATE of
' tbl_Executed_Overrides. Finally it drops every entry that is deactivated or abandoned.
Imports System.IO
Imports ADODB

Public Class RetryDeactivations

    Private Const RETRY_LIMIT As Short = 50
    ''' <summary>
    ''' Nothing stands for an empty list, and Remove sets it back to Nothing when the last entry
    ''' goes.
    ''' </summary>
    Private Shared RetryDeacList() As RetryDeactivation

    ''' <summary>
    ''' The first Add creates a one-slot array, and later ones grow it by one with ReDim Preserve. A
    ''' request whose fPK is already listed is ignored, so the existing entry keeps its tick and
    ''' attempt counts.
    ''' </summary>
    Public Shared Sub Add(ByVal newRequest As RetryDeactivation)
        Dim index As Integer = 0
        If RetryDeacList Is Nothing Then
            ReDim RetryDeacList(index)
        Else
            If FindIndex(newRequest.fPK) = Utilities.NOT_FOUND Then
                index = RetryDeacList.Length
                ReDim Preserve RetryDeacList(index)
            Else
                Exit Sub
            End If
        End If

        RetryDeacList(index) = newRequest
    End Sub

    ''' <summary>
    ''' Scans in order and returns the first slot whose fPK matches. It returns NOT_FOUND (-1) when
    ''' the list is Nothing or holds no match.
    ''' </summary>
    Public Shared Function FindIndex(ByVal PK As String) As Integer
        Dim index As Integer = Utilities.NOT_FOUND
        If Not RetryDeacList Is Nothing Then
            For i = 0 To RetryDeacList.Length - 1
                If RetryDeacList(i).fPK = PK Then
                    Return i
                End If
            Next
        End If
        Return index
    End Function

    ''' <summary>
    ''' Each call is one tick for every entry, so with the default RetryFrequency of 4 an
    ''' undelivered deactivation is resent on every fourth call.
    ''' </summary>
    Public Shared Sub RetryAllDeactivations(ByRef activeConn As ADODB.Connection, ByVal timeSQL As String, ByVal dateSQL As String)
        Dim successCount As Integer = 0
        Dim successfulPKs As String = ""
        Dim failurePKs As String = ""

        Try

            If Not RetryDeacList Is Nothing Then

                For index As Short = 0 To RetryDeacList.Length - 1
                    Try
                        If Not RetryDeacList(index) Is Nothing Then
                            With RetryDeacList(index)
                                Select Case .Tick(.fPK)
                                    Case RetryDeactivation.SUBMIT
                                        Dim msg As String
                                        ' An entry that is already Deactivated is not sent again.
                                        ' If it is still listed, for example because the UPDATE
                                        ' threw and the cleanup loop was skipped, it counts as a
                                        ' success again on its next SUBMIT.
                                        If Not .Deactivated Then
                                            msg = " RETRY DEACTIVATE Zone #" & .ZoneNumber & " (" & .ZoneName & ")."
                                            ZALDETIA_Scheduler_Service.AddTextToList(msg, False)
                                            ' The device type picks the call. A type that none of
                                            ' the checks match gets the generic
                                            ' deactivateBACnetDevice with only address and
                                            ' instance. The call's Boolean result becomes
                                            ' Deactivated.
                                            If Utilities.isASIC1Device(.DeviceType) Then
                                                .Deactivated = ZALDETIA_Scheduler_Service.deactivateASIC1BACnetDevice(.Address)

                                            ElseIf Utilities.isBACiQDevice(.DeviceType) Then
                                                .Deactivated = ZALDETIA_Scheduler_Service.deactivateBACiQDevice(.Address)

                                            ElseIf Utilities.isASIC3Device(.DeviceType) Then
                                                .Deactivated = ZALDETIA_Scheduler_Service.deactivateASIC3BACnetDevice(.Address, .InstanceNum, .ObjectCode, .Priority)

                                            ElseIf Utilities.isJACEDevice(.DeviceType) Then
                                                .Deactivated = ZALDETIA_Scheduler_Service.deactivateJACEDevice(.Address, .InstanceNum)

                                            ElseIf Utilities.isDeltaEntelliweb(.DeviceType) Then
                                                .Deactivated = ZALDETIA_Scheduler_Service.deactivateDeltaEntelliweb(.Address, .InstanceNum, .ObjectCode, .Priority)

                                            Else
                                                .Deactivated = ZALDETIA_Scheduler_Service.deactivateBACnetDevice(.Address, .InstanceNum)

                                            End If
                                        End If

                                        If .Deactivated Then
                                            If .DeactivationType = ZALDETIA_Scheduler_Service.CURTAIL_OVERRIDE Then
                                                msg = " CURTAILING Zone #" & .ZoneNumber & " (" & .ZoneName & ")."
                                                ZALDETIA_Scheduler_Service.AddTextToList(msg, False)
                                            Else
                                                msg = " DEACTIVATED Zone #" & .ZoneNumber & " (" & .ZoneName & ")."
                                                ZALDETIA_Scheduler_Service.AddTextToList(msg, False)
                                            End If

                                            ' Keys are single-quoted, with embedded apostrophes
                                            ' doubled, and joined by ", ". For example, keys 12
                                            ' and O'K give '12', 'O''K' for the IN list of the
                                            ' UPDATE below.
                                            If successCount = 0 Then
                                                successfulPKs = "'" & Replace(.fPK, "'", "''") & "'"
                                                successCount += 1
                                            Else
                                                successfulPKs &= ", '" & Replace(.fPK, "'", "''") & "'"
                                                successCount += 1
                                            End If
                                        End If
                                    Case RetryDeactivation.REMOVE
                                        If failurePKs = "" Then
                                            failurePKs = "'" & .fPK & "'"
                                        Else
                                            failurePKs &= ", '" & .fPK & "'"
                                        End If
                                End Select
                            End With
                        End If
                    Catch x As Exception
                        ' A failure on one entry is logged as message, full text and stack trace,
                        ' and the loop goes on with the next entry.
                        File.AppendAllText(ZALDETIA_Scheduler_Service.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & x.Message & vbNewLine)
                        File.AppendAllText(ZALDETIA_Scheduler_Service.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & x.ToString & vbNewLine)
                        File.AppendAllText(ZALDETIA_Scheduler_Service.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & x.StackTrace & vbNewLine)

                    End Try
                Next

                ' The UPDATE runs only when at least one key was collected, so its IN list is
                ' never empty. timeSQL and dateSQL are spliced in as ready-made SQL expressions.
                If successCount > 0 Then

                    If ZALDETIA_Scheduler_Service.DEBUG_MODE_RETRYLIST Then
                        File.AppendAllText(ZALDETIA_Scheduler_Service.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": SuccessfulPKs = " & successfulPKs & vbNewLine)
                    End If

                    'Respective fields to be updated for Executed Requests
                    activeConn.Execute("UPDATE tbl_Executed_Overrides SET fExecuted = 1, " & _
                                      " fSchedulerExecuteTime = " & timeSQL & ", fSchedulerExecuteDate = " & dateSQL & _
                                       " WHERE fPK IN (" & successfulPKs & ")")

                End If

                ' Walks backwards because Remove shifts later entries down and shrinks the array,
                ' so the indexes still to visit stay valid. Example: with [A,B,C] where A and C
                ' are done, index 2 drops C, index 1 keeps B and index 0 drops A, leaving [B].
                For index As Short = RetryDeacList.Length - 1 To 0 Step -1
                    With RetryDeacList(index)
                        If .Deactivated Or .Abandoned Then Remove(.fPK)
                    End With
                Next
            End If

        Catch ex As Exception
            ' Errors outside the per-entry handler, such as a failing UPDATE, are logged and end
            ' the pass before the cleanup loop runs.
            File.AppendAllText(ZALDETIA_Scheduler_Service.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & ex.ToString & vbNewLine)
        End Try
    End Sub

    ''' <summary>
    ''' Shifts every entry after the found index down one slot, then ReDim Preserve cuts off the
    ''' last slot. For example, removing B from [A,B,C] copies C into slot 1 and leaves [A,C]. A
    ''' one-entry list is set back to Nothing.
    ''' </summary>
    Public Shared Sub Remove(ByVal PK As String)
        If Not RetryDeacList Is Nothing Then
            Dim index As Integer = FindIndex(PK)
            If RetryDeacList.Length > 1 Then
                For i As Short = index To RetryDeacList.Length - 2
                    RetryDeacList(i) = RetryDeacList(i + 1)
                Next
                ReDim Preserve RetryDeacList(RetryDeacList.Length - 2)
            Else
                RetryDeacList = Nothing
            End If
        End If
    End Sub
End Class
