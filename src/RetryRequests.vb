' Keeps one shared list of RetryRequest entries, keyed by fPK, and resends their activations until
' they succeed, run out of attempts or pass their end time. Add, FindIndex and Remove grow, search
' and shrink the array one slot at a time. Each RetryAll call advances every entry by one step,
' sends the activations that are due and records all successes in one UPDATE of
' tbl_Executed_Overrides. It then drops entries that are activated or abandoned. BACnet requests
' are routed by device code, and other requests go through SendOverrideRequest_to_ControlSystem.
Imports System.IO
Imports ADODB


Public Class RetryRequests
    Private Const RETRY_LIMIT As Short = 5
    ''' <summary>
    ''' Nothing stands for an empty list, and Remove sets it back to Nothing when the last entry
    ''' goes.
    ''' </summary>
    Private Shared RetryList() As RetryRequest


    ''' <summary>
    ''' Adds a request unless its fPK is already listed. A duplicate is dropped, so the existing
    ''' entry keeps its counters.
    ''' </summary>
    Public Shared Sub Add(ByVal newRequest As RetryRequest)
        Dim index As Integer = 0
        If RetryList Is Nothing Then
            ReDim RetryList(index)
        Else
            If FindIndex(newRequest.fPK) = Utilities.NOT_FOUND Then
                index = RetryList.Length
                ReDim Preserve RetryList(index)
            Else
                Exit Sub
            End If
        End If

        RetryList(index) = newRequest
    End Sub

    ''' <summary>
    ''' Returns the first slot whose fPK matches, or NOT_FOUND (-1) for an empty list or an unknown
    ''' key. Add and Remove both rely on it.
    ''' </summary>
    Public Shared Function FindIndex(ByVal PK As String) As Integer
        Dim index As Integer = Utilities.NOT_FOUND
        If Not RetryList Is Nothing Then
            For i = 0 To RetryList.Length - 1
                If RetryList(i).fPK = PK Then
                    Return i
                End If
            Next
        End If
        Return index
    End Function

    ''' <summary>
    ''' Each call counts as one tick for every entry, so with the default RetryFrequency of 4 a
    ''' pending request is resent on every fourth call.
    ''' </summary>
    Public Shared Sub RetryAll(ByRef activeConn As ADODB.Connection, ByVal timeSQL As String, ByVal dateSQL As String)

        Dim successCount As Integer = 0
        Dim successfulPKs As String = ""
        Dim failurePKs As String = ""

        Try
            If Not RetryList Is Nothing Then

                For index As Short = 0 To RetryList.Length - 1
                    Try
                        If Not RetryList(index) Is Nothing Then
                            With RetryList(index)
                                Dim tickResult As Integer = RetryRequest.WAIT
                                ' The end time is checked before Tick, so an expired request is
                                ' abandoned without using up an attempt or waiting out its
                                ' interval.
                                If Now > .RequestEndTime Then
                                    '"NULL" is being passed into this field from the database if the request has no end time.  if a valid end time is assigned, its being removed
                                    .Abandoned = True
                                    tickResult = RetryRequest.REMOVE
                                Else
                                    tickResult = .Tick(.fPK)
                                End If

                                ' Only SUBMIT does work here. WAIT leaves the entry untouched, and
                                ' REMOVE is handled after the Select.
                                Select Case tickResult
                                    Case RetryRequest.SUBMIT
                                        If Now > .RequestEndTime Then
                                            '"NULL" is being passed into this field from the database if the request has no end time.  if a valid end time is assigned, its being removed
                                            .Abandoned = True
                                            tickResult = RetryRequest.REMOVE
                                        Else
                                            Dim logString As String

                                            ' An entry that is already Activated is not sent
                                            ' again. If it survived a pass, for example because
                                            ' the UPDATE threw, it is counted as a success again
                                            ' on its next SUBMIT.
                                            If (Not .Activated) And (Not .Abandoned) Then
                                                ' BACnet requests are routed by BACnetDeviceCode. A
                                                ' code that none of the checks match, the JACE code
                                                ' included, gets the generic activateBACnetDevice
                                                ' with address, instance and duration. Each call's
                                                ' Boolean result becomes Activated.
                                                If .IsBacnet Then
                                                    logString = " RETRY Zone #" & .ZoneNumber & " (" & .ZoneName & ")."
                                                    ZALDETIA_Scheduler_Service.AddTextToList(logString, False)


                                                    ' NOTE:
                                                    ' INSTANCE # FOR C3 DEVICES CARRIES THE BACNET DEVICE TYPE
                                                    ' DURATION FIELD CARRIES THE DURATION SELECTED BY THE USER
                                                    ' OBJECT CODE FIELD CARRIES THE BACNET OBJECT CODE FOR THE OBJECT ON THE PARTICULAR GROUP OF VAV UNITS
                                                    ' ATTRIBUTE FIELD CARRIES THE BACNET PROPERTY TO WRITE TO ON THE DEVICE OBJECT

                                                    If Utilities.isASIC1Device(.BACnetDeviceCode) Then
                                                        .Activated = ZALDETIA_Scheduler_Service.activateASIC1BACnetDevice(.Address)

                                                    ElseIf Utilities.isBACiQDevice(.BACnetDeviceCode) Then
                                                        .Activated = ZALDETIA_Scheduler_Service.activateBACiQDevice(.Address)

                                                    ElseIf Utilities.isASIC3Device(.BACnetDeviceCode) Then
                                                        ' CInt rounds Duration to the nearest whole number
                                                        ' with halves going to even, so 2.5 becomes 2 and
                                                        ' 3.5 becomes 4.
                                                        .Activated = ZALDETIA_Scheduler_Service.updateASIC3BACnetDevice(.Address, .InstanceNum, CInt(.Duration), .ObjectCode, .Priority)

                                                    ElseIf Utilities.isDeltaEntelliweb(.BACnetDeviceCode) Then
                                                        .Activated = ZALDETIA_Scheduler_Service.activateDeltaEntelliweb(.Address, .InstanceNum, CInt(.Duration), .ObjectCode, .Priority)

                                                    Else
                                                        .Activated = ZALDETIA_Scheduler_Service.activateBACnetDevice(.Address, .InstanceNum, CInt(.Duration))

                                                    End If

                                                Else
                                                    ' Non-BACnet requests go out through the
                                                    ' control-system path, using OPCtag together with
                                                    ' the address, instance, duration, object code,
                                                    ' attribute and Type fields.
                                                    .Activated = ZALDETIA_Scheduler_Service.SendOverrideRequest_to_ControlSystem(.OPCtag, .Address, .InstanceNum, CInt(.Duration), .ObjectCode, .Attribute, .Type)

                                                End If
                                            End If

                                            If .Activated Then
                                                If .Type = ZALDETIA_Scheduler_Service.CURTAIL_OVERRIDE Then
                                                    logString = " CURTAILING Zone #" & .ZoneNumber & " (" & .ZoneName & ")."
                                                    ZALDETIA_Scheduler_Service.AddTextToList(logString, False)
                                                Else
                                                    logString = " ACTIVATED Zone #" & .ZoneNumber & " (" & .ZoneName & ")."
                                                    ZALDETIA_Scheduler_Service.AddTextToList(logString, False)
                                                End If

                                                ' Keys are single-quoted, with embedded apostrophes
                                                ' doubled, and joined by commas. For example, 7 and
                                                ' O'K give '7', 'O''K' for the IN list of the UPDATE
                                                ' below.
                                                If successCount = 0 Then
                                                    successfulPKs = "'" & Replace(.fPK, "'", "''") & "'"
                                                    successCount += 1
                                                Else
                                                    successfulPKs &= ", '" & Replace(.fPK, "'", "''") & "'"
                                                    successCount += 1
                                                End If
                                            End If
                                        End If
                                End Select

                                ' REMOVE arrives here either from an end-time check or from Tick
                                ' once attempts reach RetryLimit. Every such path has already set
                                ' Abandoned, so the cleanup loop drops the entry.
                                If tickResult = RetryRequest.REMOVE Then
                                    If failurePKs = "" Then
                                        failurePKs = "'" & .fPK & "'"
                                    Else
                                        failurePKs &= ", '" & .fPK & "'"
                                    End If
                                End If

                            End With
                        End If
                    Catch x As Exception
                        ' An exception on one entry is logged as message, full text and stack
                        ' trace. The loop then continues with the next entry and leaves the failed
                        ' entry's flags as they were.
                        File.AppendAllText(ZALDETIA_Scheduler_Service.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & x.Message & vbNewLine)
                        File.AppendAllText(ZALDETIA_Scheduler_Service.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & x.ToString & vbNewLine)
                        File.AppendAllText(ZALDETIA_Scheduler_Service.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & x.StackTrace & vbNewLine)

                    End Try
                Next

                ' The UPDATE runs only when some key was collected, so its IN list is never empty.
                ' timeSQL and dateSQL are spliced in as SQL expressions.
                If successCount > 0 Then

                    If ZALDETIA_Scheduler_Service.DEBUG_MODE_RETRYLIST Then
                        File.AppendAllText(ZALDETIA_Scheduler_Service.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": SuccessfulPKs = " & successfulPKs & vbNewLine)
                    End If

                    'Respective fields to be updated for Executed Requests
                    activeConn.Execute("UPDATE tbl_Executed_Overrides SET fExecuted = 1, " & _
                                      " fSchedulerExecuteTime = " & timeSQL & ", fSchedulerExecuteDate = " & dateSQL & _
                                       " WHERE fPK IN (" & successfulPKs & ")")

                End If

                ' Removes backwards because Remove shifts later entries down and shortens the
                ' array. Walking from the end keeps the indexes still to visit valid.
                For index As Short = RetryList.Length - 1 To 0 Step -1
                    With RetryList(index)
                        If .Activated Or .Abandoned Then Remove(.fPK)
                    End With
                Next
            End If

        Catch ex As Exception
            ' Failures outside the per-entry handler, such as in the UPDATE, are logged and end
            ' the pass before the cleanup loop runs.
            File.AppendAllText(ZALDETIA_Scheduler_Service.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & ex.ToString & vbNewLine)
        End Try
    End Sub

    ''' <summary>
    ''' Shifts later entries down one slot and trims the last slot with ReDim Preserve. For example,
    ''' removing B from [A,B,C] leaves [A,C]. A one-entry list becomes Nothing, and an unknown key
    ''' changes nothing.
    ''' </summary>
    Public Shared Sub Remove(ByVal PK As String)
        If Not RetryList Is Nothing Then
            Dim index As Integer = FindIndex(PK)
            If Not index = Utilities.NOT_FOUND Then
                If RetryList.Length > 1 Then
                    For i As Short = index To RetryList.Length - 2
                        RetryList(i) = RetryList(i + 1)
                    Next
                    ReDim Preserve RetryList(RetryList.Length - 2)
                Else
                    RetryList = Nothing
                End If
            End If
        End If
    End Sub
End Class
