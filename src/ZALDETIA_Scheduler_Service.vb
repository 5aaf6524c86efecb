' Runs as a Windows service that repeatedly reads due zone override requests from a Jet database
' through ADODB, sends each one to its control device either through an OPC automation server or
' by running the bacwp.exe command-line tool, and writes the outcome back. OnStart loads the debug
' flags and starts a System.Threading.Timer. Each TimerFireEvent pass opens the shared connection,
' activates due overrides, batches the executed and retry-count updates and hands work to
' RetryRequests. It then deactivates expired BACnet overrides, calls RetryDeactivations and queues
' notification rows. The log file name, the debug flags, the OPC Server and the one-slot OPC
' arrays are Shared, so the skipProcessing guard that keeps passes from overlapping also keeps the
' pass's own OPC sends from overlapping.
#Region " Imports "

Imports OPCAutomation
Imports Scripting
Imports System
Imports System.Threading
Imports System.ComponentModel
Imports System.ServiceProcess

Imports ADODB

#End Region

''' <summary>
''' Hosts the scheduler as a ServiceBase. Instance members such as activeConn, Notifications and the
''' timer belong to the one object that Main creates. The device helpers are Shared and reach only
''' the shared log name, the debug flags and the OPC state.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class ZALDETIA_Scheduler_Service
	Inherits System.ServiceProcess.ServiceBase

#Region " Declarations "

	''' <summary>
	''' Folder for the daily log. The trailing backslash is needed because file names are appended
	''' to it directly. File.AppendAllText creates the file but not the folder, so a missing folder
	''' makes every log write throw.
	''' </summary>
	Private LogFilePath As String = "C:\ZoneDial\Logs\"
	''' <summary>
	''' Shared so that the Shared device helpers can test them. OnStart replaces five of these from
	''' tbl_Debug (fDetail, fMilestones, fDatabase, fOPC, fOther). DEBUG_MODE_FIRE_EVENT,
	''' DEBUG_MODE_CURTAILMENT and DEBUG_MODE_RETRYLIST keep the values set here.
	''' </summary>
	Private Shared DEBUG_MODE_FIRE_EVENT As Boolean = False
	Private Shared DEBUG_MODE_KEY_MILESTONES As Boolean = False
	Private Shared DEBUG_MODE_CURTAILMENT As Boolean = False
	Private Shared DEBUG_MODE_LINE_DETAIL As Boolean = True
	Public Shared DEBUG_MODE_RETRYLIST As Boolean = True
	Private Shared DEBUG_MODE_OPC As Boolean = False
	Private Shared DEBUG_MODE_TIMER_FIRE As Boolean = False
	Private Shared DEBUG_MODE_DB As Boolean = False
	''' <summary>
	''' Set by OnStart and rebuilt at the start of every pass, so a pass that runs after midnight
	''' writes to the new day's file. Every AppendAllText in the class uses it, the Shared helpers
	''' included.
	''' </summary>
	Public Shared LogFileName As String = ""

	Public both_Web_and_Telephone_Required As Boolean = False
	Public bDoingSMTPNotifications As Boolean = False

	Private notifyEngineering As Boolean = True
	Private ENG_NOTIFY_LEAD_TIME As Integer = 60

	Private notify_engineering_list() As String = {"notify.one@mail.example", "notify.two@mail.example"}

	Private bCheckForPhoneModule As Boolean = True

	''' <summary>
	''' The first three match fObjectCode for Delta devices. The last three are the fType values.
	''' </summary>
	Public Const BACNET_BINARY_OUTPUT As Integer = 4
	Public Const BACNET_BINARY_VALUE As Integer = 5
	Public Const BOTH_BINARY_OUTPUT_AND_VALUE As Integer = 9
	''' <summary>
	''' These are the fType values. The main query orders by fType, so within a pass scheduled (0)
	''' and immediate (1) rows are handled before curtailments (2). The curtailment branch relies on
	''' that order when it strips its zone from ActiveZonePKs.
	''' </summary>
	Public Const SCHEDULED_OVERRIDE As Integer = 0
	Public Const IMMEDIATE_OVERRIDE As Integer = 1
	Public Const CURTAIL_OVERRIDE As Integer = 2


	Private DataSourceName As String
	Private CompactDB_History As New Collection
	Private DB_Compaction_Log As New Hashtable
	Private fso As New FileSystemObject

	Private AppClosed As Boolean = False
	Private tempFireCount As Integer = 1

	''' <summary>
	''' The single connection used by the passes, ConflictOnThisZone and updateCurtailedRequest.
	''' OpenDB_Connection opens it and each pass closes it in its Finally. Between passes it is
	''' therefore closed, and a caller outside a pass must open it first.
	''' </summary>
	Private activeConn As New ADODB.Connection

    Private LogsFolder As System.IO.DirectoryInfo
#End Region

#Region " Methods "

	Private lastMaintenanceDate As Date = #3/21/2008#

    ''' <summary>
    ''' Created or replaced by getOPCServer, and also replaced in the RPC-failure path of
    ''' SendOverrideRequest_to_ControlSystem. It survives between passes, so later sends reuse the
    ''' same connection.
    ''' </summary>
    Private Shared Server As OPCServer
    ' Declare some variables specific to the OPCAutoServer

    Private Const OPC_WRITE_RETRY_COUNT As Integer = 2
    Private Const OPC_READ_RETRY_COUNT As Integer = 1

    ''' <summary>
    ''' Used three ways. Rows with fExecuteTryCount above 5 drop out of the main query, FailedPKs
    ''' gets slots 0 to 6, and a failing row whose stored count plus one reaches 5 is handed to
    ''' RetryRequests.
    ''' </summary>
    Public MAX_RETRY_COUNT As Short = 5


#Region " Service Stuff "

    ''' <summary>
    ''' Due time used whenever the timer is re-armed, so 15 seconds pass between the end of one pass
    ''' and the start of the next.
    ''' </summary>
    Private Const TIMER_INTERVAL As Integer = 15000 'milliseconds
    Private Const HEARTBEAT_INTERVAL As Integer = 15000 'milliseconds

    ''' <summary>
    ''' Set as a pass begins and cleared in its Finally. That Finally also runs after the early Exit
    ''' Sub when the database cannot be opened, so every exit path of a pass clears it.
    ''' </summary>
    Private skipProcessing As Boolean = False
    ' Set while the service is paused or stopped, so a running pass does not re-arm the timer.
    Private bTimerStopped As Boolean = False
    Private curHeartBeatLineNumber As Short = -1
    ''' <summary>
    ''' Upper bound for Unique_ClientHandle. Once the counter passes it, it goes back to 1, so it
    ''' stays within Integer range.
    ''' </summary>
    Private Const MAX_CLIENT_HANDLE As Integer = 2000000000

    ''' <summary>
    ''' Filled by AddItems and reused by SyncRead, SyncWrite, the item Read and Remove. They are
    ''' Shared so that printOPC_Error can show Errors(1) and serverHandles(1). Only index 1 is used.
    ''' </summary>
    Private Shared serverHandles As System.Array
    Private Shared Errors As System.Array

    Private timerThread As Thread
    Private Timer1 As New System.Timers.Timer
    Private bCheckPhoneModule As Boolean = True

    Private evlMain As New EventLog

	Private tDelegate As System.Threading.TimerCallback
	''' <summary>
	''' Kept in a field so the timer stays referenced for the life of the service; a
	''' System.Threading.Timer with no live reference can be collected and stop firing. OnPause,
	''' OnContinue, OnStop and each pass all reach the timer through this field.
	''' </summary>
	Private oTimer As System.Threading.Timer

	''' <summary>
	''' Built fresh by each pass. Slot 0 is never filled: each success is appended at index
	''' Notifications.Length, so the first lands at 1 and the sending loop starts at 1. Each entry
	''' has seven "~"-separated parts: user PK, zone name, zone number, start, end, type flag and
	''' action text, e.g. "U7~Lobby~12~...~...~1~is active until". A "~" inside a zone name would
	''' shift the parts.
	''' </summary>
	Private Notifications(0) As String

	''' <summary>
	''' Writes a start entry to the event log, names the day's log file, records the assembly
	''' version, loads the debug flags from the first tbl_Debug row, then starts the timer. The
	''' debug read has its own Try, so a missing table or a bad value keeps the defaults and the
	''' timer still starts. Anything else that throws goes to the outer Catch, which writes to the
	''' event log and leaves the timer unstarted.
	''' </summary>
	Protected Overrides Sub OnStart(ByVal args() As String)
		Try
			Try
				' Kept in its own Try so that an event-log failure does not stop the start.
				EventLog.WriteEntry("ZALDETIA ZoneDial Scheduler started")
			Catch evEx As Exception
			End Try

			' The name has the pattern Scheduler_Log_MM_dd_yyyy.log inside LogFilePath, giving one
			' file per day.
			LogFileName = LogFilePath & "Scheduler_Log" & Format(Now(), "_MM_dd_yyyy") & ".log"
			Dim cv As System.Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
			' The value logged as the working directory is the path of the executing assembly
			' file, not the process's current directory.
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Version = " & cv.ToString() & "  Working directory = " & System.Reflection.Assembly.GetExecutingAssembly().Location & vbCrLf)
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Started service " & vbCrLf)


			' If the database cannot be opened, the compiled debug defaults stay and start-up goes
			' on to the timer. Each pass tries the connection again itself.
			If (OpenDB_Connection()) Then
				Try
					Dim theD_rs As ADODB.Recordset = activeConn.Execute("SELECT fDetail, fMilestones, fDatabase, fOPC, fOther from tbl_Debug")
					If Not theD_rs.EOF Then
						' A null column leaves the matching flag at its compiled value. A non-null
						' value goes through CBool, so 0 becomes False and any other number True.
						If Not IsDBNull(theD_rs.Fields("fDetail").Value) Then
							DEBUG_MODE_LINE_DETAIL = CBool(theD_rs.Fields("fDetail").Value)
						End If
						If Not IsDBNull(theD_rs.Fields("fMilestones").Value) Then
							DEBUG_MODE_KEY_MILESTONES = CBool(theD_rs.Fields("fMilestones").Value)
						End If
						If Not IsDBNull(theD_rs.Fields("fDatabase").Value) Then
							DEBUG_MODE_DB = CBool(theD_rs.Fields("fDatabase").Value)
						End If
						If Not IsDBNull(theD_rs.Fields("fOPC").Value) Then
							DEBUG_MODE_OPC = CBool(theD_rs.Fields("fOPC").Value)
						End If
						If Not IsDBNull(theD_rs.Fields("fOther").Value) Then
							DEBUG_MODE_TIMER_FIRE = CBool(theD_rs.Fields("fOther").Value)
						End If

						' Fields are read by position in SELECT order, so this line must follow
						' the column list above.
						System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Debug= " & theD_rs.Fields(0).Value & ", " & theD_rs.Fields(1).Value & ", " & theD_rs.Fields(2).Value & ", " & theD_rs.Fields(3).Value & ", " & theD_rs.Fields(4).Value & Environment.NewLine)
					End If
					' Only the recordset is closed and the connection stays open. The first pass
					' reuses it, because OpenDB_Connection opens only a closed connection, and
					' that pass then closes it.
					theD_rs.Close()
				Catch ex As Exception
					'swallow this error
				End Try
			End If

			tDelegate = New TimerCallback(AddressOf TimerFireEvent)
			' The first callback runs at once on a thread-pool thread, once the debug flags above
			' are loaded and this thread no longer writes to the log or uses the connection. The
			' timer is created stopped and started once oTimer holds it, so that pass finds it.
			oTimer = New System.Threading.Timer(tDelegate, Me, System.Threading.Timeout.Infinite, TIMER_INTERVAL)
			oTimer.Change(0, TIMER_INTERVAL)
		Catch ex As Exception
			' All four writes share one Try. If one of them throws, the writes after it are
			' skipped and the error is dropped.
			Try
				EventLog.WriteEntry("ZALDETIA ZoneDial Scheduler failure during start")
				EventLog.WriteEntry(ex.Message)
				EventLog.WriteEntry(ex.InnerException.ToString)
				EventLog.WriteEntry(ex.StackTrace)
			Catch evEx As Exception
			End Try
		End Try
	End Sub

	''' <summary>
	''' Private, so only Main creates the instance. CanPauseAndContinue must be True for the service
	''' controller to deliver OnPause and OnContinue.
	''' </summary>
	Private Sub New()

		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

		Me.CanPauseAndContinue = True

	End Sub

	''' <summary>
	''' bTimerStopped is set before the timer is disabled. A pass already running therefore sees it
	''' in its Finally and does not re-arm the timer after the pause. A failure here, such as oTimer
	''' not yet existing, is swallowed.
	''' </summary>
	Protected Overrides Sub OnPause()
		MyBase.OnPause()
		Try
			EventLog.WriteEntry("ZALDETIA ZoneDial Scheduler paused")

			bTimerStopped = True
			oTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite) 'disable timer
		Catch evEx As Exception
		End Try
	End Sub


	''' <summary>
	''' Re-arms with a 15-second due time rather than 0. Unlike after OnStart, the first pass after
	''' a continue starts only after one interval.
	''' </summary>
	Protected Overrides Sub OnContinue()
		MyBase.OnContinue()
		Try
			EventLog.WriteEntry("ZALDETIA ZoneDial Scheduler continuing")

			bTimerStopped = False
			oTimer.Change(TIMER_INTERVAL, TIMER_INTERVAL)  ' enable timer
		Catch evEx As Exception
		End Try


	End Sub

	''' <summary>
	''' Does not wait for a running pass. That pass finishes its work, and its Finally sees
	''' bTimerStopped and leaves the timer disabled. Timer1 is disabled outside the Try, so that
	''' step runs even if the event log or oTimer throws.
	''' </summary>
	Protected Overrides Sub OnStop()
		Try
			EventLog.WriteEntry("ZALDETIA ZoneDial Scheduler stopped")
			bTimerStopped = True
			oTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite) 'disable timer
		Catch evEx As Exception
		End Try
		Me.Timer1.Enabled = False
	End Sub

	''' <summary>
	''' One scheduling pass, run on a thread-pool thread; sender is the service object given when
	''' the timer was made. The pass (1) activates each due, unexecuted override and batches the
	''' fExecuted and fExecuteTryCount updates, (2) moves curtailed requests' end times, (3) calls
	''' RetryRequests, (4) deactivates expired BACnet overrides and calls RetryDeactivations, and
	''' (5) inserts tbl_Notifications rows. An exception in steps 1 to 3 ends the pass before the
	''' batched updates not yet run, so those rows can be picked up again next pass. Steps 4 and 5
	''' have their own Catch.
	''' </summary>
	Public Sub TimerFireEvent(ByVal sender As Object)
		Dim sSQL As String
		Dim sSQL2 As String = ""
		Dim rsX As ADODB.Recordset = Nothing
		Dim rsPoints As ADODB.Recordset
		Dim successCount As Short = 0
		Dim failCount As Short = 0
		Dim SuccessfulPKs As String = ""
		' Buckets of failing PKs, indexed by the row's new try count, with slots 0 to
		' MAX_RETRY_COUNT + 1. Each bucket is a comma-separated list of quoted PKs, so one UPDATE
		' per count covers it. For example, two first-time failures and one third failure give
		' FailedPKs(1) = "'A', 'B'" and FailedPKs(3) = "'C'".
		Dim FailedPKs(MAX_RETRY_COUNT + 1) As String
		Dim DeactivatedPKs As String = ""
		Dim ActiveZonePKs As String = ""
		' The same bucket scheme for failed deactivations, indexed by the new fDeactivateTryCount.
		' Its size comes from Utilities.MAX_DEACTIVATE_TRY_COUNT.
		Dim FailedDeactivatePKs(Utilities.MAX_DEACTIVATE_TRY_COUNT + 1) As String
		Dim ActiveZoneFilter As String = ""
		Dim sExecTime As String = ""
		Dim sExecDate As String = ""
		Dim rsOpen As Boolean = False
		Dim curtailCount As Integer = 0
		' Curtailment results, 1-based in step with curtailCount. Each array grows with ReDim
		' Preserve as a curtailment succeeds. The end-date and end-time arrays hold the same
		' DateTime, formatted differently when written.
		Dim curtailedPKs() As String = Nothing
		Dim curtailEndDates() As DateTime = Nothing
		Dim curtailEndTimes() As DateTime = Nothing
		Dim bSuccess As Boolean

		' A pass that finds this flag set returns without processing. It returns before the Try, so
		' it leaves the running pass's notifications, connection, flag and timer alone.
		If skipProcessing Then Exit Sub
		skipProcessing = True

		Try
			Dim today As Date
			Dim oneMinuteAhead As DateTime
			Dim sOneMinuteAheadTime As String
			Dim lookBack As DateTime
			Dim sLookBackDate As String
			Dim sLookBackTime As String
			Dim finishTime As DateTime

			' Every bucket starts with a known value, so the later checks and the "&=" appends
			' behave the same for each slot.
			For idx As Integer = 0 To FailedPKs.Length - 1
				FailedPKs(idx) = ""
			Next
			' Shrinks the shared notification list back to its unused slot 0, so a pass only sends
			' what it produced itself.
			ReDim Notifications(0)

			If oTimer Is Nothing Then
				If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " remote timer = nothing" & vbCrLf)
			Else
				If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " remote timer found" & vbCrLf)
			End If
			If DEBUG_MODE_FIRE_EVENT Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Timer fired event" & vbCrLf)
			If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " start processing " & vbCrLf)
			If DEBUG_MODE_TIMER_FIRE Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " ENTER " & vbCrLf)

			' This pass stops the timer. The Finally block clears the flag and, unless the service
			' is paused or stopped, re-arms the timer with TIMER_INTERVAL as its due time, so the
			' next pass starts 15 seconds after this one ends, not on a fixed beat.
			oTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite) 'disable timer
			If DEBUG_MODE_TIMER_FIRE Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " timer reset " & vbCrLf)

			' Recomputed on every pass, so the log file changes at midnight without a restart.
			LogFileName = LogFilePath & "Scheduler_Log" & Format(Now(), "_MM_dd_yyyy") & ".log"

			' Two attempts are made. If both fail, Exit Sub still runs the Finally, which clears
			' skipProcessing and re-arms the timer, so the next try comes one interval later.
			If Not OpenDB_Connection() Then
				If Not OpenDB_Connection() Then
					System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " open Database failed" & vbCrLf)
					Exit Sub
				End If
			End If

			Try
				' Stamps the status row with this pass's time and date whether or not anything is
				' due. A failure here is logged and the pass goes on.
				activeConn.Execute("UPDATE tbl_Status SET fSchedulerLastTime = #" & Format(DateTime.Now, "hh:mm:ss tt") & "#,  fSchedulerLastDate = #" & DateTime.Now & "# WHERE fPK = '18000000000000000000'")
			Catch ex As Exception
				System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.Message & vbCrLf)
				System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.ToString & vbCrLf)
				System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.StackTrace & vbCrLf)
			End Try

			If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Entering timer handler" & vbCrLf)

			' These are the window bounds. Rows must start by one minute from now and, through
			' sLookBackDate and sLookBackTime, no earlier than nine hours back. When the nine-hour
			' mark falls on an earlier date than oneMinuteAhead, the time bound drops to midnight.
			' At 03:00, lookBack is 18:00 the day before, so the date bound is yesterday and the
			' time bound 12:00:00 AM. At 14:30 both bounds come from 05:30 today.
			today = Now.Date
			oneMinuteAhead = DateAdd(DateInterval.Minute, 1, DateTime.Now)
			' ToString("T") and ToString("d") follow the service account's culture. The SQL below
			' embeds them in Jet # # literals, so they must be formats that Jet can read.
			sOneMinuteAheadTime = oneMinuteAhead.ToString("T")
			lookBack = DateAdd(DateInterval.Hour, -9, DateTime.Now)
			sLookBackDate = lookBack.Date.ToString("d")
			If lookBack.Date < oneMinuteAhead.Date Then
				sLookBackTime = "12:00:00 AM"
			Else
				sLookBackTime = lookBack.ToString("T")
			End If

			If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Building SQL query" & vbCrLf)
			If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " temp table built" & vbCrLf)

			' TEO is each override, joined to its zone (TZ) and, through rCurtailedRequest, to the
			' override it curtails (TEC). The first branch keeps uncancelled rows with at most
			' MAX_RETRY_COUNT tries that start within the window and end after one minute from
			' now. In the second branch AND binds before OR, so it adds curtailments starting
			' today and any row ending today, within the try limit. The loop below filters both
			' again. The unaliased TEO and TEC end columns are read later by their qualified
			' names.
			sSQL = "SELECT TEO.fEndTime , TEO.fEndDate , TZ.fName AS ZoneName, TZ.*, TEO.fType, TEO.rCurtailedRequest,  TEO.fTimeDuration,  TEO.fDurationMinutes, TEO.fStartDate, TEO.fStartTime, TEO.rRequestingUser, " & _
				" TEO.fCallConfirmedTime, TEO.fCallConfirmedDate,   TEO.fExecuteTryCount, TEO.fPK as fPK, TZ.fPK as ZonePK, TEO.fExecuted, TEC.fEndDate, TEC.fEndTime, TEO.fCancelled " & _
				" FROM (tbl_Executed_Overrides TEO INNER JOIN tbl_Zone TZ ON TEO.rZone = TZ.fPK) LEFT OUTER JOIN tbl_Executed_Overrides TEC ON TEO.rCurtailedRequest = TEC.fPK " & _
				" WHERE (((TEO.fCancelled IS NULL OR TEO.fCancelled = 0) AND " & _
				" (TEO.fExecuteTryCount IS NULL OR TEO.fExecuteTryCount <= " & MAX_RETRY_COUNT & ") AND " & _
				" ((TEO.fStartDate < #" & today & "#) OR (TEO.fStartDate = #" & today & "# AND TEO.fStartTime <= #" & sOneMinuteAheadTime & "#)) AND " & _
				" TEO.fStartDate >= #" & sLookBackDate & "# AND TEO.fStartTime >= #" & sLookBackTime & "# AND " & _
				" ((TEO.fEndTime > #" & sOneMinuteAheadTime & "# AND TEO.fEndDate = #" & today & "#) OR " & _
				" (TEO.fEndDate > #" & today & "#)))) " & _
				" OR ((TEO.fType = 2 AND TEO.fStartDate = #" & today & "# OR TEO.fEndDate = #" & today & "#) AND (TEO.fExecuteTryCount IS NULL OR TEO.fExecuteTryCount <= " & MAX_RETRY_COUNT & ")) " & _
				" ORDER BY TEO.fType, TEO.fStartDate, TEO.fStartTime, TEO.fTimeDuration DESC, TEO.fDurationMinutes DESC"
			If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " sSQL =" & sSQL & vbCrLf)

			rsX = activeConn.Execute(sSQL)
			' Tells the Finally that there is a recordset to close.
			rsOpen = True

			Dim startDate, startTime, startDateTime, endDate, endTime, endDateTime As DateTime
			Dim hoursObj, minutesObj As Object
			Dim durationMinutes As Double
			Dim elapsed As Long
			Dim curtailedEnd As DateTime
			Dim objectCode, priority As Integer
			Dim notification As String
			Dim notifyIndex As Integer
			Dim newEnd As DateTime
			Dim deviceCode As Integer
			Dim requestedTime, msg As String

			Do While Not rsX.EOF
				' The second WHERE branch does not test fCancelled, so cancelled rows are dropped
				' here.
				If Not IsDBNull(rsX.Fields("fCancelled").Value) AndAlso rsX.Fields("fCancelled").Value <> Utilities.DB_BOOLEAN_FALSE Then
					rsX.MoveNext()
					Continue Do
				End If

				' The date comes from the date column and the hour and minute from the time
				' column, with seconds dropped. A start time of 08:15:42 on day D becomes D
				' 08:15:00.
				startDate = CDate(rsX.Fields("fStartDate").Value)
				startTime = CDate(rsX.Fields("fStartTime").Value)
				endDate = CDate(rsX.Fields("TEO.fEndDate").Value)
				endTime = CDate(rsX.Fields("TEO.fEndTime").Value)
				startDateTime = New DateTime(startDate.Year, startDate.Month, startDate.Day, startTime.Hour, startTime.Minute, 0)
				endDateTime = New DateTime(endDate.Year, endDate.Month, endDate.Day, endTime.Hour, endTime.Minute, 0)

				' The query admits rows starting up to a minute ahead. Those that have not yet
				' started are left for a later pass.
				If startDateTime > Now Then
					rsX.MoveNext()
					Continue Do
				End If

				' Any non-curtailment row running right now, executed or not, adds its zone to
				' ActiveZonePKs. The fExecuted test comes later, so overrides already sent still
				' shield their zones from the deactivation query. The list is a ready-made SQL IN
				' body, e.g. "'Z1','Z2'".
				If Now >= startDateTime And Now <= endDateTime And rsX.Fields("fType").Value <> CURTAIL_OVERRIDE Then
					If ActiveZonePKs.Trim.Length = 0 Then
						ActiveZonePKs = "'" & rsX.Fields("ZonePK").Value & "'"
					Else
						ActiveZonePKs &= ",'" & rsX.Fields("ZonePK").Value & "'"
					End If
					If ActiveZoneFilter.Trim.Length = 0 Then
						ActiveZoneFilter = " (fDeviceAddress = " & rsX.Fields("fDeviceAddress").Value & " AND fInstanceNumber = " & rsX.Fields("fInstanceNumber").Value & " AND fOPCTagName = '" & rsX.Fields("fOPCTagName").Value & "' AND fAttribute = '" & rsX.Fields("fAttribute").Value & "') "
					Else
						ActiveZoneFilter = " OR (fDeviceAddress = " & rsX.Fields("fDeviceAddress").Value & " AND fInstanceNumber = " & rsX.Fields("fInstanceNumber").Value & " AND fOPCTagName = '" & rsX.Fields("fOPCTagName").Value & "' AND fAttribute = '" & rsX.Fields("fAttribute").Value & "') "
					End If
				ElseIf rsX.Fields("fType").Value = CURTAIL_OVERRIDE Then
					' A curtailment that already ran is skipped. Otherwise its zone PK text is cut
					' out of ActiveZonePKs so that the deactivation query may reach that zone;
					' thanks to the fType ordering, the zone's activations were added first. Only
					' the PK text is removed and the quotes stay: removing Z2 from "'Z1','Z2'"
					' leaves "'Z1',''".
					If Not IsDBNull(rsX.Fields("fExecuted").Value) AndAlso Not (rsX.Fields("fExecuted").Value = Utilities.DB_BOOLEAN_FALSE) Then
						rsX.MoveNext()
						Continue Do
					End If
					Dim curtailZoneNumber As Integer = CInt(rsX.Fields("fZoneNumber").Value)
					ActiveZonePKs = ActiveZonePKs.Replace(CStr(rsX.Fields("ZonePK").Value), "")
				ElseIf Not (rsX.Fields("fExecuted").Value = Utilities.DB_BOOLEAN_FALSE And Now < endDateTime) Then
					rsX.MoveNext()
					Continue Do
				End If

				' Rows already sent reach this point only to register their zone above; they are
				' not sent again.
				If rsX.Fields("fExecuted").Value <> Utilities.DB_BOOLEAN_FALSE Then
					rsX.MoveNext()
					Continue Do
				End If

				' Remaining minutes are hours * 60 + minutes, less the whole minutes since the
				' start, and never below 1. Null columns count as 0. With fTimeDuration 2 and
				' fDurationMinutes 30 the request is 150: 40 minutes after the start 110 is sent,
				' and 200 minutes after it Math.Max gives 1. DateDiff counts minute boundaries
				' crossed, so 59 seconds can count as one minute.
				hoursObj = 0
				If Not IsDBNull(rsX.Fields("fTimeDuration").Value) Then hoursObj = rsX.Fields("fTimeDuration").Value
				minutesObj = 0
				If Not IsDBNull(rsX.Fields("fDurationMinutes").Value) Then minutesObj = rsX.Fields("fDurationMinutes").Value
				durationMinutes = hoursObj * 60 + minutesObj
				elapsed = DateDiff(DateInterval.Minute, startDateTime, DateTime.Now)
				durationMinutes = Math.Max(1, durationMinutes - elapsed)

				If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " processing " & rsX.Fields("fPK").Value & vbCrLf)

				' When fBACnet is false the override is sent through OPC. When it is true, a
				' bacwp.exe helper is picked by fBACnetDeviceCode.
				If rsX.Fields("fBACnet").Value = Utilities.DB_BOOLEAN_FALSE Then
					If rsX.Fields("fType").Value = CURTAIL_OVERRIDE AndAlso Not IsDBNull(rsX.Fields("TEC.fEndTime").Value) Then
						' The curtailed request's end time is placed on today's date. If that time
						' has passed, there is nothing to cut short. The row is left unexecuted
						' and is looked at again next pass. A curtailment without a curtailed
						' request is written as it stands.
						curtailedEnd = CDate(rsX.Fields("TEC.fEndTime").Value)
						curtailedEnd = New DateTime(Now.Year, Now.Month, Now.Day, curtailedEnd.Hour, curtailedEnd.Minute, curtailedEnd.Second)
						If curtailedEnd < Now Then
							rsX.MoveNext()
							Continue Do
						End If
					End If
					' The remaining minutes are the value written. fType is passed so that a
					' curtailment skips the pre-write read.
					bSuccess = SendOverrideRequest_to_ControlSystem(CStr(rsX.Fields("fOPCTagName").Value), CInt(rsX.Fields("fDeviceAddress").Value), CInt(rsX.Fields("fInstanceNumber").Value), CInt(durationMinutes), CStr(rsX.Fields("fObjectCode").Value), CStr(rsX.Fields("fAttribute").Value), CInt(rsX.Fields("fType").Value))
				ElseIf durationMinutes > 0 Then
					' A BACnet curtailment sends 0. updateASIC3BACnetDevice and
					' updateDeltaEntelliweb treat 0 as a release through releaseOverride. The JACE
					' and generic helpers write 0 as the last argument. The ASIC1 and BACiQ
					' activate calls take no duration.
					If rsX.Fields("fType").Value = CURTAIL_OVERRIDE Then durationMinutes = 0
					objectCode = -1
					' A non-numeric fObjectCode leaves -1, which matches no Case below. For that
					' device type only the extra points are then written, with object type -1.
					If IsNumeric(rsX.Fields("fObjectCode").Value) Then objectCode = CInt(rsX.Fields("fObjectCode").Value)
					' CInt on a null fPriority throws, which ends the pass through the outer
					' Catch.
					priority = CInt(rsX.Fields("fPriority").Value)
					If Utilities.isASIC1Device(rsX.Fields("fBACnetDeviceCode").Value) Then
						bSuccess = activateASIC1BACnetDevice(CLng(rsX.Fields("fDeviceAddress").Value))
					ElseIf Utilities.isASIC3Device(rsX.Fields("fBACnetDeviceCode").Value) Then
						bSuccess = updateASIC3BACnetDevice(CLng(rsX.Fields("fDeviceAddress").Value), CInt(rsX.Fields("fInstanceNumber").Value), CInt(durationMinutes), objectCode, priority)
					ElseIf Utilities.isBACiQDevice(rsX.Fields("fBACnetDeviceCode").Value) Then
						bSuccess = activateBACiQDevice(CLng(rsX.Fields("fDeviceAddress").Value))
					ElseIf Utilities.isJACEDevice(rsX.Fields("fBACnetDeviceCode").Value) Then
						bSuccess = activateJACEDevice(CLng(rsX.Fields("fDeviceAddress").Value), CInt(rsX.Fields("fInstanceNumber").Value), CInt(durationMinutes))
					ElseIf Utilities.isDeltaEntelliweb(rsX.Fields("fBACnetDeviceCode").Value) Then
						' bSuccess keeps only the last write's result, because after the Select
						' each extra point from tbl_ZoneBACnetPoints overwrites it.
						Select Case objectCode
							Case BACNET_BINARY_OUTPUT
								bSuccess = activateDeltaEntelliweb(CLng(rsX.Fields("fDeviceAddress").Value), CInt(rsX.Fields("fInstanceNumber").Value), CInt(durationMinutes), objectCode, priority)
							Case BACNET_BINARY_VALUE
								bSuccess = activateDeltaEntelliweb(CLng(rsX.Fields("fDeviceAddress").Value), CInt(rsX.Fields("fInstanceNumber").Value), CInt(durationMinutes), objectCode, priority)
							Case BOTH_BINARY_OUTPUT_AND_VALUE
								bSuccess = activateDeltaEntelliweb(CLng(rsX.Fields("fDeviceAddress").Value), CInt(rsX.Fields("fInstanceNumber").Value), CInt(durationMinutes), objectCode, priority)
								bSuccess = activateDeltaEntelliweb(CLng(rsX.Fields("fDeviceAddress").Value), CInt(rsX.Fields("fInstanceNumber").Value), CInt(durationMinutes), objectCode, priority)
						End Select
						' The extra points are the tbl_ZoneBACnetPoints rows rooted at this zone's
						' instance with fBACnetDeviceCode 8. They are written in instance order
						' with the same duration, object type and priority.
						sSQL2 = "SELECT fRootInstance, fInstanceNumber, fBACnetDeviceCode FROM tbl_ZoneBACnetPoints WHERE fRootInstance = " & rsX.Fields("fInstanceNumber").Value & " AND fBACnetDeviceCode = 8 ORDER BY fInstanceNumber"
						rsPoints = activeConn.Execute(sSQL2)
						Do While Not rsPoints.EOF
							bSuccess = activateDeltaEntelliweb(CLng(rsX.Fields("fDeviceAddress").Value), CInt(rsPoints.Fields("fInstanceNumber").Value), CInt(durationMinutes), objectCode, priority)
							rsPoints.MoveNext()
						Loop
					Else
						' Device codes not matched above use the generic write, with the duration
						' as its value.
						bSuccess = activateBACnetDevice(CLng(rsX.Fields("fDeviceAddress").Value), CInt(rsX.Fields("fInstanceNumber").Value), CInt(durationMinutes))
					End If
				End If

				If bSuccess Then
					System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " OK " & rsX.Fields("fPK").Value & vbCrLf)
					' The notification entry is "~"-separated. Start and end use "MM/dd/yyyy
					' HH.mm.s", and since both were built with zero seconds, the seconds part is
					' always "0".
					notification = CStr(rsX.Fields("rRequestingUser").Value)
					notification &= "~" & rsX.Fields("ZoneName").Value
					notification &= "~" & rsX.Fields("fZoneNumber").Value
					notification &= "~" & startDateTime.ToString("MM/dd/yyyy HH.mm.s")
					notification &= "~" & endDateTime.ToString("MM/dd/yyyy HH.mm.s")
					If rsX.Fields("fType").Value = CURTAIL_OVERRIDE Then
						' For a BACnet curtailment durationMinutes is now 0, so the curtailed
						' request's new end is this moment. An OPC curtailment keeps its remaining
						' minutes, so with 25 minutes left the new end is 25 minutes from now.
						newEnd = DateAdd(DateInterval.Minute, durationMinutes, DateTime.Now)
						curtailCount += 1
						' Each array is resized to curtailCount + 1, one slot beyond the one used.
						' The first curtailment gives slots 0 to 2 and fills slot 1.
						ReDim Preserve curtailedPKs(curtailCount + 1)
						ReDim Preserve curtailEndDates(curtailCount + 1)
						ReDim Preserve curtailEndTimes(curtailCount + 1)
						If Not IsDBNull(rsX.Fields("rCurtailedRequest").Value) Then
							curtailedPKs(curtailCount) = CStr(rsX.Fields("rCurtailedRequest").Value)
						Else
							' "UNK" marks a curtailment that has no target request. The update
							' loop below only logs such entries.
							curtailedPKs(curtailCount) = "UNK"
						End If
						curtailEndDates(curtailCount) = newEnd
						curtailEndTimes(curtailCount) = newEnd
						notification &= "~0~is being deactivated at"
					Else
						notification &= "~1~is active until"
					End If
					If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " ins= " & notification & vbCrLf)
					RetryRequests.Remove(CStr(rsX.Fields("fPK").Value))
					' Notifications.Length is the next free index, so ReDim Preserve grows the
					' array by one and the entry lands at the end.
					notifyIndex = Notifications.Length
					ReDim Preserve Notifications(notifyIndex)
					Notifications(notifyIndex) = notification
				Else
					System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " FAIL " & rsX.Fields("fPK").Value & vbCrLf)
					' Only rows with a stored try count whose next count reaches MAX_RETRY_COUNT
					' go to RetryRequests; a null count never does. With the limit at 5, a stored
					' 4 becomes 5 and qualifies. A stored 5 becomes 6, is written as 6 below and
					' no longer matches the query's "<= 5", so that is its last pass here. CInt or
					' CBool on a null field in the Add call throws into the outer Catch.
					If Not IsDBNull(rsX.Fields("fExecuteTryCount").Value) AndAlso rsX.Fields("fExecuteTryCount").Value + 1 >= MAX_RETRY_COUNT Then
						deviceCode = 0
						If Not IsDBNull(rsX.Fields("fBACnetDeviceCode").Value) Then deviceCode = CInt(rsX.Fields("fBACnetDeviceCode").Value)
						RetryRequests.Add(New RetryRequest(CStr(rsX.Fields("fPK").Value), CStr(rsX.Fields("fOPCTagName").Value), CInt(rsX.Fields("fDeviceAddress").Value), CInt(rsX.Fields("fInstanceNumber").Value), durationMinutes, CStr(rsX.Fields("fObjectCode").Value), CStr(rsX.Fields("fAttribute").Value), CInt(rsX.Fields("fType").Value), CInt(rsX.Fields("fZoneNumber").Value), CStr(rsX.Fields("ZoneName").Value), CBool(rsX.Fields("fBACnet").Value), deviceCode, endDateTime, CInt(rsX.Fields("fPriority").Value)))
					End If
				End If

				If bSuccess Then
					' Built from the original hours and minutes, so the log shows what was
					' requested rather than what was sent.
					requestedTime = getTimeString(hoursObj, minutesObj)
					If rsX.Fields("fType").Value = CURTAIL_OVERRIDE Then
						' For a BACnet curtailment durationMinutes is 0, so this message reads "in
						' 0 hours, 0 minutes".
						msg = "[" & DateTime.Now.ToLongTimeString & "] CURTAILED Zone #" & rsX.Fields("fZoneNumber").Value & " in " & getHoursMins(CLng(durationMinutes)) & " (" & rsX.Fields("ZoneName").Value & ")."
						AddTextToList(msg, False)
					Else
						msg = "[" & DateTime.Now.ToLongTimeString & "] ACTIVATED Zone #" & rsX.Fields("fZoneNumber").Value & " - " & getHoursMins(CLng(durationMinutes)) & " (" & rsX.Fields("ZoneName").Value & "). User requested " & requestedTime & " starting at " & rsX.Fields("fStartTime").Value & " on " & rsX.Fields("fStartDate").Value
						AddTextToList(msg, False)
					End If
					' SuccessfulPKs becomes one quoted, comma-separated list, used by a single IN
					' update after the loop.
					If successCount = 0 Then
						SuccessfulPKs = "'" & rsX.Fields("fPK").Value & "'"
						successCount += 1
					Else
						SuccessfulPKs = SuccessfulPKs & ", '" & rsX.Fields("fPK").Value & "'"
						successCount += 1
					End If
				Else
					msg = "[" & DateTime.Now.ToLongTimeString & "] FAIL - RETRY Zone #" & rsX.Fields("fZoneNumber").Value & " (" & rsX.Fields("ZoneName").Value & ")  DUMP = " & rsX.Fields("fOPCTagName").Value & " || " & rsX.Fields("fDeviceAddress").Value & " || " & rsX.Fields("fInstanceNumber").Value & " || " & rsX.Fields("fTimeDuration").Value & " || " & rsX.Fields("fObjectCode").Value & " || " & rsX.Fields("fAttribute").Value & " || " & rsX.Fields("fPK").Value
					AddTextToList(msg, False)
					' These stamps are replaced after the loop by the finish time, which the
					' batched updates use.
					Dim failTime As DateTime = Now
					sExecTime = "#" & failTime.ToString("T") & "#"
					sExecDate = "#" & failTime.ToString("d") & "#"
					' The new count is the stored count plus one, or 1 when the stored count is
					' null, and it picks the bucket. Counts beyond the last slot are left out of
					' the updates.
					Dim tryCount As Integer = 1
					If Not IsDBNull(rsX.Fields("fExecuteTryCount").Value) Then tryCount = CInt(rsX.Fields("fExecuteTryCount").Value + 1)
					If tryCount < FailedPKs.Length Then
						If FailedPKs(tryCount) = "" Then
							FailedPKs(tryCount) = "'" & rsX.Fields("fPK").Value & "'"
							failCount += 1
						Else
							FailedPKs(tryCount) &= ", '" & rsX.Fields("fPK").Value & "'"
							failCount += 1
						End If
					End If
				End If
				rsX.MoveNext()
			Loop

			' All batched updates of this pass share this finish time and date.
			finishTime = Now
			sExecTime = "#" & finishTime.ToString("T") & "#"
			sExecDate = "#" & finishTime.ToString("d") & "#"

			' Each curtailed request's end is moved to the time worked out above, and the
			' statement is logged before it runs. A failure here ends the pass before the
			' fExecuted update, so the curtailments themselves stay unexecuted and can be picked
			' up again.
			If curtailCount > 0 Then
				For idx As Integer = 1 To curtailCount
					If curtailedPKs(idx) <> "UNK" Then
						System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " UPDATE tbl_Executed_Overrides SET  fEndTime = #" & curtailEndTimes(idx).ToString("hh:mm:ss tt") & "#, fEndDate = #" & curtailEndDates(idx).ToString("MM/dd/yyyy") & "#, [eventend] = #" & curtailEndDates(idx).ToString("MM/dd/yyyy HH.mm") & "# WHERE fPK = '" & curtailedPKs(idx) & "'" & vbCrLf)
						activeConn.Execute("UPDATE tbl_Executed_Overrides SET  fEndTime = #" & curtailEndTimes(idx).ToString("hh:mm:ss tt") & "#, fEndDate = #" & curtailEndDates(idx).ToString("MM/dd/yyyy") & "#, [eventend] = #" & curtailEndDates(idx).ToString("MM/dd/yyyy HH.mm") & "# WHERE fPK = '" & curtailedPKs(idx) & "'")
					Else
						System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " unknown rCurtail PK " & vbCrLf)
					End If
				Next
			End If

			If successCount > 0 Then
				If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " SuccessfulPKs = " & SuccessfulPKs & vbCrLf)
				' Setting fExecuted = 1 stops the main loop from sending these rows again. It also
				' lets the deactivation query find the BACnet rows once they end.
				activeConn.Execute("UPDATE tbl_Executed_Overrides SET fExecuted = 1,  fSchedulerExecuteTime = " & sExecTime & ", fSchedulerExecuteDate = " & sExecDate & " WHERE fPK IN (" & SuccessfulPKs & ")")
			End If

			If failCount > 0 Then
				' One UPDATE runs per bucket, and the bucket index is written as the row's new
				' fExecuteTryCount.
				For idx As Integer = 1 To FailedPKs.Length - 1
					If FailedPKs(idx) <> "" Then
						If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " FailedPKs(" & idx & ") = " & FailedPKs(idx) & vbCrLf)
						activeConn.Execute("UPDATE tbl_Executed_Overrides SET fExecuteTryCount = " & idx & ", fSchedulerExecuteTime = " & sExecTime & ", fSchedulerExecuteDate = " & sExecDate & " WHERE fPK IN (" & FailedPKs(idx) & ")")
					End If
				Next
			End If

			' A bare timestamp line marks the end of the activation phase.
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & vbCrLf)

			' Called after this pass's own updates, with the open connection and the finish
			' stamps.
			RetryRequests.RetryAll(activeConn, sExecTime, sExecDate)

			' This phase has its own Try, so a failure from here on is logged as a deactivation
			' error. The activation updates above are already written by then.
			Try
				Dim yesterday As DateTime = DateAdd(DateInterval.Day, -1, Now)
				' Picks executed BACnet overrides that are not yet deactivated, have fewer than 50
				' deactivation tries, and ended within the last 24 hours. That means they ended
				' earlier today, or ended yesterday at or after the current time of day. At 08:00
				' this covers today before 08:00 and yesterday from 08:00 on.
				sSQL = "SELECT DISTINCT fEndTime, fEndDate, fType, rCurtailedRequest,  fTimeDuration, fDurationMinutes, fStartDate, fStartTime, rRequestingUser, " & _
					" fCallConfirmedTime, fCallConfirmedDate, fExecuteTryCount, tbl_Executed_Overrides.fPK as fPK, " & _
					" fDeviceAddress, fBACnetDeviceCode, fInstanceNumber, fZoneNumber, fName, fDeactivateTryCount, fPriority, fObjectCode  " & _
					" FROM tbl_Executed_Overrides INNER JOIN tbl_Zone ON tbl_Executed_Overrides.rZone = tbl_Zone.fPK  " & _
					" WHERE fBACnet <> 0 AND fExecuted = 1 AND fDeactivatedTime IS NULL AND " & _
					" (fDeactivateTryCount IS NULL or (fDeactivateTryCount < 50)) AND " & _
					" ((fEndTime < #" & Now.ToString("T") & "# AND fEndDate = #" & today & "#) OR (fEndDate = #" & yesterday.ToString("MM/dd/yyyy") & "# AND fEndTime >= #" & Now.ToString("T") & "# ))"
				' Zones that another override keeps running right now are left out, so one request
				' ending does not switch off a zone still held by another. A curtailment removed
				' its zone from this list earlier in the pass.
				If ActiveZonePKs.Trim.Length > 0 Then
					sSQL = sSQL & " AND rZone NOT IN (" & ActiveZonePKs & ")"
				End If

				Dim deactivateFailed As Boolean
				For idx As Integer = 0 To FailedDeactivatePKs.Length - 1
					FailedDeactivatePKs(idx) = ""
				Next

				If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " sSQL (deac bac all) =" & sSQL & vbCrLf)

				rsX = activeConn.Execute(sSQL)
				rsOpen = True
				deactivateFailed = False

				Dim userPK, zoneName As String
				Dim zoneNumber As Integer
				Dim startStr, endStr As String
				Dim notifyType As Integer
				Dim action, userName, userEmail As String
				Dim rsUser As ADODB.Recordset

				If Not rsX.EOF Then
					rsX.MoveFirst()
					Do While Not rsX.EOF
						Dim devAddress As Long = CLng(rsX.Fields("fDeviceAddress").Value)
						Dim deactivateTryCount As Integer = 0
						If Not IsDBNull(rsX.Fields("fDeactivateTryCount").Value) Then deactivateTryCount = CInt(rsX.Fields("fDeactivateTryCount").Value)

						' Uses the same device-code dispatch as activation. Unlike that path, the
						' ASIC3 call converts fObjectCode with CInt directly, so a non-numeric
						' code throws and ends the deactivation phase.
						If Utilities.isASIC1Device(rsX.Fields("fBACnetDeviceCode").Value) Then
							bSuccess = deactivateASIC1BACnetDevice(devAddress)
						ElseIf Utilities.isASIC3Device(rsX.Fields("fBACnetDeviceCode").Value) Then
							bSuccess = deactivateASIC3BACnetDevice(devAddress, CInt(rsX.Fields("fInstanceNumber").Value), CInt(rsX.Fields("fObjectCode").Value), CInt(rsX.Fields("fPriority").Value))
						ElseIf Utilities.isBACiQDevice(rsX.Fields("fBACnetDeviceCode").Value) Then
							bSuccess = deactivateBACiQDevice(devAddress)
						ElseIf Utilities.isJACEDevice(rsX.Fields("fBACnetDeviceCode").Value) Then
							bSuccess = deactivateJACEDevice(devAddress, CInt(rsX.Fields("fInstanceNumber").Value))
						ElseIf Utilities.isDeltaEntelliweb(rsX.Fields("fBACnetDeviceCode").Value) Then
							Dim deltaObjectCode As Integer = -1
							If IsNumeric(rsX.Fields("fObjectCode").Value) Then deltaObjectCode = CInt(rsX.Fields("fObjectCode").Value)
							Dim deltaPriority As Integer = CInt(rsX.Fields("fPriority").Value)
							' As in activation, bSuccess ends up holding the last point's result
							' when extra points exist.
							bSuccess = deactivateDeltaEntelliweb(devAddress, CInt(rsX.Fields("fInstanceNumber").Value), deltaObjectCode, deltaPriority)
							sSQL2 = "SELECT fRootInstance, fInstanceNumber, fBACnetDeviceCode FROM tbl_ZoneBACnetPoints WHERE fRootInstance = " & rsX.Fields("fInstanceNumber").Value & " AND fBACnetDeviceCode = 8 ORDER BY fInstanceNumber"
							rsPoints = activeConn.Execute(sSQL2)
							If Not rsPoints.EOF Then
								Do While Not rsPoints.EOF
									bSuccess = deactivateDeltaEntelliweb(devAddress, CInt(rsPoints.Fields("fInstanceNumber").Value), deltaObjectCode, deltaPriority)
									rsPoints.MoveNext()
								Loop
							End If
						Else
							bSuccess = deactivateBACnetDevice(devAddress, CInt(rsX.Fields("fInstanceNumber").Value))
						End If

						If bSuccess Then
							msg = "[" & DateTime.Now.ToLongTimeString & "] DEACTIVATED Zone #" & rsX.Fields("fZoneNumber").Value & " - (" & rsX.Fields("fName").Value & ")"
							AddTextToList(msg, False)
							' Uses the same quoted-list scheme, feeding one fDeactivatedTime
							' update below.
							If DeactivatedPKs.Trim.Length = 0 Then
								DeactivatedPKs = "'" & rsX.Fields("fPK").Value & "'"
							Else
								DeactivatedPKs &= ", '" & rsX.Fields("fPK").Value & "'"
							End If
						Else
							deactivateFailed = True
							' The new try count picks the bucket.
							deactivateTryCount += 1
							msg = "[" & DateTime.Now.ToLongTimeString & "] Deactivation FAILED Zone #" & rsX.Fields("fZoneNumber").Value & " - (" & rsX.Fields("fName").Value & ")"
							AddTextToList(msg, False)
							' These stamps are passed on to RetryDeactivations below. After a
							' failure they therefore hold the last failure's time rather than the
							' pass finish time.
							sExecTime = "#" & Now.ToString("T") & "#"
							sExecDate = "#" & Now.ToString("d") & "#"
							If FailedDeactivatePKs(deactivateTryCount) = "" Then
								FailedDeactivatePKs(deactivateTryCount) = "'" & rsX.Fields("fPK").Value & "'"
							Else
								FailedDeactivatePKs(deactivateTryCount) &= ", '" & rsX.Fields("fPK").Value & "'"
							End If
							' As with activations, a row goes to RetryDeactivations only when its
							' stored count plus one reaches Utilities.MAX_DEACTIVATE_TRY_COUNT. A
							' null count never does.
							If Not IsDBNull(rsX.Fields("fDeactivateTryCount").Value) AndAlso CInt(rsX.Fields("fDeactivateTryCount").Value) + 1 >= Utilities.MAX_DEACTIVATE_TRY_COUNT Then
								RetryDeactivations.Add(New RetryDeactivation(CStr(rsX.Fields("fPK").Value), CInt(rsX.Fields("fDeviceAddress").Value), CInt(rsX.Fields("fInstanceNumber").Value), CInt(rsX.Fields("fBACnetDeviceCode").Value), CInt(rsX.Fields("fType").Value), CInt(rsX.Fields("fZoneNumber").Value), CStr(rsX.Fields("fName").Value), CInt(rsX.Fields("fPriority").Value)) With {.ObjectCode = CStr(rsX.Fields("fObjectCode").Value)})
							End If
						End If
						rsX.MoveNext()
					Loop
				End If
				rsX.Close()

				If DeactivatedPKs.Trim.Length > 0 Then
					' Setting fDeactivatedTime drops these rows from the deactivation query on
					' later passes.
					sSQL = "UPDATE tbl_Executed_Overrides SET  fDeactivatedTime = #" & Now.ToString("MM/dd/yyyy hh:mm tt") & "# WHERE fPK IN (" & DeactivatedPKs & ")"
					activeConn.Execute(sSQL)
					If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " sSQL (deac bac inst) =" & sSQL & vbCrLf)
				End If

				If deactivateFailed Then
					For idx As Integer = 1 To FailedDeactivatePKs.Length - 1
						If FailedDeactivatePKs(idx).Trim.Length > 0 Then
							' The stored count rises with each failure, and at 50 the query stops
							' returning the row.
							sSQL = "UPDATE tbl_Executed_Overrides SET  fDeactivateTryCount = " & idx & " WHERE fPK IN (" & FailedDeactivatePKs(idx) & ")"
							activeConn.Execute(sSQL)
							If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " sSQL (deac bac failed[" & idx & "]) =" & sSQL & vbCrLf)
						End If
					Next
				End If

				' Runs after this pass's deactivation updates, using the same open connection.
				RetryDeactivations.RetryAllDeactivations(activeConn, sExecTime, sExecDate)

				' Entries start at index 1. Each is split back into its seven parts and the user
				' is looked up. Only users with a non-null fEmail get a tbl_Notifications row,
				' written as unsent (fSent 0) with a "92"-prefixed key. Users that are not found
				' or have no e-mail get nothing.
				If Notifications.Length > 1 Then
					For idx As Integer = 1 To Notifications.Length - 1
						Dim parts() As String = Notifications(idx).Split("~"c)
						userPK = parts(0)
						zoneName = parts(1)
						zoneNumber = CInt(parts(2))
						startStr = parts(3)
						endStr = parts(4)
						notifyType = CInt(parts(5))
						action = parts(6)
						userName = ""
						userEmail = ""
						rsUser = activeConn.Execute("SELECT fFirstName, fLastName, fEmail FROM tbl_USER WHERE fPK = '" & Replace(userPK, "'", "''") & "'")
						If Not rsUser.EOF Then
							rsUser.MoveFirst()
							' The name is the first and last name joined by a space.
							userName = rsUser.Fields(0).Value & " " & rsUser.Fields(1).Value
							If Not IsDBNull(rsUser.Fields("fEmail").Value) Then
								userEmail = CStr(rsUser.Fields("fEmail").Value)
								rsUser.Close()
								activeConn.Execute("INSERT INTO tbl_Notifications (fPK, fEmail, fUser, fStartTime, fEndTime, fZone, fAction, fType, fZoneNumber, fSent) " & _
									" VALUES ('" & CreatePrimaryKey("92") & "','" & Replace(userEmail, "'", "''") & "','" & Replace(userName, "'", "''") & "',#" & startStr & "#,#" & endStr & "#,'" & Replace(zoneName, "'", "''") & "','" & Replace(action, "'", "''") & "'," & notifyType & "," & zoneNumber & ",0)")
							End If
						End If
					Next
				End If
			Catch ex As Exception
				System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Error in Deactivation Logic" & vbCrLf)
				System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.ToString & vbCrLf)
			End Try
		Catch ex As Exception
			' Errors raised before the deactivation phase land here. The Finally still closes up
			' and re-arms the timer.
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Error in TimerFireEvent" & vbCrLf)
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.ToString & vbCrLf)
		Finally
			Try
				' rsX may already have been closed by the deactivation phase. The error from
				' closing it again is swallowed.
				If rsOpen Then rsX.Close()
			Catch ex As Exception
			End Try
			Try
				' The connection is closed after every pass, so OpenDB_Connection reopens it next
				' time.
				activeConn.Close()
			Catch ex As Exception
			End Try
			' Cleared before re-arming so that the next callback is not turned away.
			skipProcessing = False
			If Not bTimerStopped Then oTimer.Change(TIMER_INTERVAL, TIMER_INTERVAL)  ' enable timer
			If DEBUG_MODE_TIMER_FIRE Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " EXIT " & vbCrLf)
		End Try
	End Sub

#End Region '#Region " Service stuff "

	''' <summary>
	''' One-element work arrays for the OPC calls in SendOverrideRequest_to_ControlSystem, of which
	''' only index 1 is used. Being Shared, they hold one request at a time; calls made by the pass
	''' are kept apart by skipProcessing.
	''' </summary>
	Private Shared ItemIDs(1) As String
	Private Shared accessPaths(1) As String
	Private Shared ClientHandles(1) As Integer
	Private Shared DataTypes(1) As Short
	Private Shared Int32Values(1) As Integer
	Private Shared Values(1) As Object
	''' <summary>
	''' A per-call counter. It names the OPC group and becomes the item's client handle, then
	''' advances.
	''' </summary>
	Private Shared Unique_ClientHandle As Integer = 1

	''' <summary>
	''' Each bacwp.exe helper follows this pattern: run the tool from the tools folder with no
	''' window, read all of standard output, then wait for exit. Reading to the end before
	''' WaitForExit keeps a full output pipe from blocking the tool. The result is True only if the
	''' output contains "Acknowledged!". On an exception the error is logged and the function
	''' returns its default, False. Here address 1001 and instance 3 give " 1001 2 3 85 1 -1 2 0".
	''' </summary>
	Public Shared Function deactivateBACnetDevice(ByVal devAddress As Long, ByVal devInstance As Integer) As Boolean
		Dim p As New Process
		Dim theWorkingFolder As New IO.DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")

		Try
			p.StartInfo.WorkingDirectory = theWorkingFolder.FullName
			p.StartInfo.UseShellExecute = False
			p.StartInfo.RedirectStandardOutput = True
			p.StartInfo.CreateNoWindow = True
			p.StartInfo.Arguments = " " & CStr(devAddress) & " 2 " & CStr(devInstance) & " 85 1 -1 2 0"
			p.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
			p.Start()
			Dim res As String
			Dim sr As IO.StreamReader

			sr = p.StandardOutput
			res = sr.ReadToEnd()
			deactivateBACnetDevice = res.IndexOf("Acknowledged!") > -1
			If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & "  BACnet deactivate (" & CStr(devAddress) & "): " & res & vbCrLf)
			p.WaitForExit()
			p.Close()
		Catch ex As Exception
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Error: " & ex.Message & vbCrLf)
		End Try
	End Function

	''' <summary>
	''' Writes Utilities.DEFAULT_ASIC1_SCHEDULE_STATE. The instance is fixed in the argument line,
	''' so only the address varies.
	''' </summary>
	Public Shared Function deactivateASIC1BACnetDevice(ByVal devAddress As Long) As Boolean
		Dim p As New Process
		Dim theWorkingFolder As New IO.DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")

		Try
			p.StartInfo.WorkingDirectory = theWorkingFolder.FullName
			p.StartInfo.UseShellExecute = False
			p.StartInfo.RedirectStandardOutput = True
			p.StartInfo.CreateNoWindow = True
			p.StartInfo.Arguments = " " & CStr(devAddress) & " 19 2 85 1 -1 2 " & CStr(Utilities.DEFAULT_ASIC1_SCHEDULE_STATE)
			p.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
			p.Start()
			Dim res As String
			Dim sr As IO.StreamReader

			sr = p.StandardOutput
			res = sr.ReadToEnd()
			deactivateASIC1BACnetDevice = res.IndexOf("Acknowledged!") > -1
			If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower() & "  ASIC1 deactivate (" & CStr(devAddress) & "): " & res & vbCrLf)
			p.WaitForExit()
			p.Close()
		Catch ex As Exception
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Error: " & ex.Message & vbCrLf)
		End Try
	End Function

	''' <summary>
	''' Passes duration 0 to updateJACEDevice, which writes 0 as the last argument.
	''' </summary>
	Public Shared Function deactivateJACEDevice(ByVal devAddress As Long, ByVal devInstance As Integer) As Boolean
		Return updateJACEDevice(devAddress, devInstance, 0)
	End Function

	''' <summary>
	''' Duration 0 makes updateDeltaEntelliweb return releaseOverride's result instead of writing.
	''' </summary>
	Public Shared Function deactivateDeltaEntelliweb(ByVal devAddress As Long, ByVal devInstance As Integer, ByVal objectType As Integer, ByVal priority As Integer) As Boolean
		Return updateDeltaEntelliweb(devAddress, devInstance, 0, objectType, priority)
	End Function

	Public Shared Function activateJACEDevice(ByVal devAddress As Long, ByVal devInstance As Integer, ByVal duration As Integer) As Boolean
		Return updateJACEDevice(devAddress, devInstance, duration)
	End Function

	Public Shared Function activateDeltaEntelliweb(ByVal devAddress As Long, ByVal devInstance As Integer, ByVal duration As Integer, ByVal objectType As Integer, ByVal priority As Integer) As Boolean
		Return updateDeltaEntelliweb(devAddress, devInstance, duration, objectType, priority)
	End Function


	''' <summary>
	''' A zero duration returns releaseOverride's result before the process starts. Any other
	''' duration writes the same fixed value 1 with the given object type and priority. The duration
	''' itself is not sent, so 30 and 300 produce the same command. The arguments are logged on
	''' every call that gets this far.
	''' </summary>
	Public Shared Function updateDeltaEntelliweb(ByVal devAddress As Long, ByVal devInstance As Integer, ByVal duration As Integer, ByVal objectType As Integer, ByVal priority As Integer) As Boolean

		Dim p As New Process
		Dim theWorkingFolder As New IO.DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")

		Try
			p.StartInfo.WorkingDirectory = theWorkingFolder.FullName
			p.StartInfo.UseShellExecute = False
			p.StartInfo.RedirectStandardOutput = True
			p.StartInfo.CreateNoWindow = True
			If duration = 0 Then
				Return releaseOverride(devAddress, devInstance, objectType, priority)
			Else
				p.StartInfo.Arguments = " " & CStr(devAddress) & " " & CStr(objectType) & " " & CStr(devInstance) & " 85 " & CStr(priority) & " -1 9 1"
			End If
			p.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
			p.Start()
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " bacwp " & p.StartInfo.Arguments & vbCrLf)

			Dim res As String
			Dim sr As IO.StreamReader

			sr = p.StandardOutput
			res = sr.ReadToEnd()
			updateDeltaEntelliweb = res.IndexOf("Acknowledged!") > -1
			p.WaitForExit()
			p.Close()
		Catch ex As Exception
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Error: " & ex.Message & vbCrLf)
		End Try
	End Function

	''' <summary>
	''' Uses the same argument layout as the updateDeltaEntelliweb and updateASIC3BACnetDevice
	''' writes, but ends in "0 0" instead of a value. The outcome test is the same "Acknowledged!"
	''' check.
	''' </summary>
	Public Shared Function releaseOverride(ByVal devAddress As Long, ByVal devInstance As Integer, ByVal thisObject As Integer, ByVal thisPriority As Integer) As Boolean
		Dim p As New Process
		Dim theWorkingFolder As New System.IO.DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")

		Try
			p.StartInfo.WorkingDirectory = theWorkingFolder.FullName
			p.StartInfo.UseShellExecute = False
			p.StartInfo.RedirectStandardOutput = True
			p.StartInfo.CreateNoWindow = True
			p.StartInfo.Arguments = " " & CStr(devAddress) & " " & CStr(thisObject) & " " & CStr(devInstance) & " 85 " & CStr(thisPriority) & " -1 0 0"
			p.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
			p.Start()
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " bacwp " & p.StartInfo.Arguments & vbCrLf)

			Dim res As String
			Dim sr As IO.StreamReader

			sr = p.StandardOutput
			res = sr.ReadToEnd()
			releaseOverride = res.IndexOf("Acknowledged!") > -1
			p.WaitForExit()
			p.Close()
		Catch ex As Exception
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Error: " & ex.Message & vbCrLf)
		End Try
	End Function


	''' <summary>
	''' The duration is sent as text in the last argument. Address 1001, instance 3 and 110 minutes
	''' give " 1001 2 3 85 6 -1 4 110".
	''' </summary>
	Public Shared Function updateJACEDevice(ByVal devAddress As Long, ByVal devInstance As Integer, ByVal duration As Double) As Boolean
		Dim p As New Process
		Dim theWorkingFolder As New IO.DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")

		Try
			p.StartInfo.WorkingDirectory = theWorkingFolder.FullName
			p.StartInfo.UseShellExecute = False
			p.StartInfo.RedirectStandardOutput = True
			p.StartInfo.CreateNoWindow = True
			p.StartInfo.Arguments = " " & CStr(devAddress) & " 2 " & CStr(devInstance) & " 85 6 -1 4 " & CStr(duration)
			p.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
			p.Start()
			Dim res As String
			Dim sr As IO.StreamReader

			sr = p.StandardOutput
			res = sr.ReadToEnd()
			updateJACEDevice = res.IndexOf("Acknowledged!") > -1
			If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & "  BACnet activate (" & CStr(devAddress) & "): " & res & vbCrLf)
			p.WaitForExit()
			p.Close()
		Catch ex As Exception
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Error: " & ex.Message & vbCrLf)
		End Try
	End Function

	''' <summary>
	''' The activate and deactivate calls differ only in the Utilities value they write.
	''' </summary>
	Public Shared Function activateBACiQDevice(ByVal devAddress As Long) As Boolean
		Return updateBACiQDeviceStatus(devAddress, Utilities.OVERRIDE_BACIQ_TO_OCCUPIED)
	End Function

	Public Shared Function deactivateBACiQDevice(ByVal devAddress As Long) As Boolean
		Return updateBACiQDeviceStatus(devAddress, Utilities.OVERRIDE_UNOCCUPIED)
	End Function

	''' <summary>
	''' Any positive duration writes Utilities.OVERRIDE_ASIC3_TO_OCCUPIED, and the minutes
	''' themselves are not sent. Zero or less returns releaseOverride's result without starting a
	''' process.
	''' </summary>
	Public Shared Function updateASIC3BACnetDevice(ByVal devAddress As Long, ByVal devInstance As Integer, ByVal duration As Integer, ByVal BACnetObjectType As Integer, ByVal BACnetPriority As Integer) As Boolean
		Dim p As New Process
		Dim theWorkingFolder As New IO.DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")
		Dim active As Integer = 0


		Try
			p.StartInfo.WorkingDirectory = theWorkingFolder.FullName
			p.StartInfo.UseShellExecute = False
			p.StartInfo.RedirectStandardOutput = True
			p.StartInfo.CreateNoWindow = True
			If duration > 0 Then
				active = Utilities.OVERRIDE_ASIC3_TO_OCCUPIED
				p.StartInfo.Arguments = " " & CStr(devAddress) & " " & CStr(BACnetObjectType) & " " & CStr(devInstance) & " 85 " & CStr(BACnetPriority) & " -1 9 " & CStr(active)
			Else
				Return releaseOverride(devAddress, devInstance, BACnetObjectType, BACnetPriority)
			End If
			p.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
			p.Start()
			Dim res As String
			Dim sr As IO.StreamReader

			sr = p.StandardOutput
			res = sr.ReadToEnd()
			updateASIC3BACnetDevice = res.IndexOf("Acknowledged!") > -1
			' The arguments are logged after the output is read, so they appear whether or not the
			' device acknowledged.
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " bacwp " & p.StartInfo.Arguments & vbCrLf)

			If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & "  ASIC3 update (" & CStr(devAddress) & "): " & res & vbCrLf)
			p.WaitForExit()
			p.Close()
		Catch ex As Exception
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Error: " & ex.Message & vbCrLf)
		End Try
	End Function

	''' <summary>
	''' Writes Utilities.OVERRIDE_ASIC1_TO_OCCUPIED with no duration argument. Ending the override
	''' is left to deactivateASIC1BACnetDevice.
	''' </summary>
	Public Shared Function activateASIC1BACnetDevice(ByVal devAddress As Long) As Boolean
		Dim p As New Process
		Dim theWorkingFolder As New IO.DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")

		Try
			p.StartInfo.WorkingDirectory = theWorkingFolder.FullName
			p.StartInfo.UseShellExecute = False
			p.StartInfo.RedirectStandardOutput = True
			p.StartInfo.CreateNoWindow = True
			p.StartInfo.Arguments = " " & CStr(devAddress) & " 19 2 85 1 -1 2 " & CStr(Utilities.OVERRIDE_ASIC1_TO_OCCUPIED)
			p.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
			p.Start()
			Dim res As String
			Dim sr As IO.StreamReader

			sr = p.StandardOutput
			res = sr.ReadToEnd()
			activateASIC1BACnetDevice = res.IndexOf("Acknowledged!") > -1
			If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & "  ASIC1 activate (" & CStr(devAddress) & "): " & res & vbCrLf)
			p.WaitForExit()
			p.Close()
		Catch ex As Exception
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Error: " & ex.Message & vbCrLf)
		End Try
	End Function

	''' <summary>
	''' The log label is "deactivate" only when writeValue equals Utilities.OVERRIDE_UNOCCUPIED.
	''' </summary>
	Public Shared Function updateBACiQDeviceStatus(ByVal devAddress As Long, ByVal writeValue As Integer) As Boolean
		Dim p As New Process
		Dim theWorkingFolder As New IO.DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")

		Try
			p.StartInfo.WorkingDirectory = theWorkingFolder.FullName
			p.StartInfo.UseShellExecute = False
			p.StartInfo.RedirectStandardOutput = True
			p.StartInfo.CreateNoWindow = True
			p.StartInfo.Arguments = " " & CStr(devAddress) & " 5 1 85 1 -1 9 " & CStr(writeValue)
			p.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
			p.Start()
			Dim res As String
			Dim sr As IO.StreamReader
			Dim logString As String

			sr = p.StandardOutput
			res = sr.ReadToEnd()
			updateBACiQDeviceStatus = res.IndexOf("Acknowledged!") > -1
			logString = If(writeValue = Utilities.OVERRIDE_UNOCCUPIED, "deactivate", "activate")
			If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & "  BACiQ " & logString & " (" & CStr(devAddress) & "): " & res & vbCrLf)
			p.WaitForExit()
			p.Close()
		Catch ex As Exception
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Error: " & ex.Message & vbCrLf)
		End Try
	End Function

	''' <summary>
	''' The duration is the last argument. Address 1001, instance 3 and 110 minutes give " 1001 2 3
	''' 85 1 -1 2 110". The generic deactivate uses the same layout with 0.
	''' </summary>
	Public Shared Function activateBACnetDevice(ByVal devAddress As Long, ByVal devInstance As Integer, ByVal duration As Integer) As Boolean
		Dim p As New Process
		Dim theWorkingFolder As New IO.DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")

		Try
			p.StartInfo.WorkingDirectory = theWorkingFolder.FullName
			p.StartInfo.UseShellExecute = False
			p.StartInfo.RedirectStandardOutput = True
			p.StartInfo.CreateNoWindow = True
			p.StartInfo.Arguments = " " & CStr(devAddress) & " 2 " & CStr(devInstance) & " 85 1 -1 2 " & CStr(duration)
			p.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
			p.Start()
			Dim res As String
			Dim sr As IO.StreamReader

			sr = p.StandardOutput
			res = sr.ReadToEnd()
			activateBACnetDevice = res.IndexOf("Acknowledged!") > -1
			If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & "  BACnet activate (" & CStr(devAddress) & "): " & res & vbCrLf)
			p.WaitForExit()
			p.Close()
		Catch ex As Exception
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Error: " & ex.Message & vbCrLf)
		End Try
	End Function

	''' <summary>
	''' Duration 0 routes through updateASIC3BACnetDevice to releaseOverride.
	''' </summary>
	Public Shared Function deactivateASIC3BACnetDevice(ByVal devAddress As Long, ByVal devInstance As Integer, ByVal BACnetObjectCode As Integer, ByVal BACnetPriority As Integer) As Boolean
		Return updateASIC3BACnetDevice(devAddress, devInstance, 0, BACnetObjectCode, BACnetPriority)
	End Function

	''' <summary>
	''' Works out the end of the proposed request and looks for executed overrides by other users on
	''' the same zone that end later than that. It uses activeConn, which is closed between passes.
	''' Example: a start of 22:30 with 120 minutes ends at 00:30 the next day, so rows ending on
	''' that date after 00:30, or on any later date, match.
	''' </summary>
	Public Function ConflictOnThisZone(ByVal scheduledStartDateTime As DateTime, ByVal newDuration As Integer, ByVal sZonePK As String, ByVal sUserPK As String) As Boolean
		'see if this zone conflicts 

		ConflictOnThisZone = False

		Dim conflictDT As DateTime = DateAdd(DateInterval.Minute, newDuration, scheduledStartDateTime)
		Dim conflictD As New DateTime(conflictDT.Year, conflictDT.Month, conflictDT.Day)

		Dim conRS As ADODB.Recordset = activeConn.Execute("SELECT TEO.fPK, rTenant FROM tbl_Executed_Overrides TEO INNER JOIN tbl_User TU on TEO.rRequestingUser = TU.fPK " & _
			" WHERE rZone = '" & Replace(sZonePK, "'", "''") & "' " & _
			" AND rRequestingUser <> '" & Replace(sUserPK, "'", "''") & "' " & _
			" AND fExecuted = 1 AND ((fEndTime > #" & conflictDT.ToString("T") & "# AND fEndDate = #" & conflictD.ToString("d") & "#) " & _
			"                                   OR (fEndDate > #" & conflictD.ToString("d") & "#))")
		' Logs the query text, without the quote doubling, only when DEBUG_MODE_CURTAILMENT is on.
		If DEBUG_MODE_CURTAILMENT Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " SELECT fPK FROM tbl_Executed_Overrides WHERE rZone = '" & sZonePK & "' " & _
			" AND rRequestingUser <> '" & sUserPK & "' AND fExecuted = 1 AND ((fEndTime > #" & conflictDT.ToString("T") & "# AND fEndDate = #" & conflictD.ToString("d") & "#) " & _
			"  OR (fEndDate > #" & conflictD.ToString("d") & "#))")
	End Function

	''' <summary>
	''' Moves a request's end to now plus newMinutes: 45 minutes at 14:10 gives 02:55 PM today. The
	''' time is written as "hh:mm tt", without seconds. Returns True after the update runs and False
	''' if it throws. Needs activeConn open.
	''' </summary>
	Public Function updateCurtailedRequest(ByVal theCurtailedRequestPK As String, ByVal newMinutes As Integer) As Boolean
		Try
			Dim newEnd As DateTime = DateAdd(DateInterval.Minute, newMinutes, DateTime.Now)
			activeConn.Execute("UPDATE tbl_Executed_Overrides SET " & _
							" fEndTime = #" & newEnd.ToString("hh:mm tt") & "#, " & _
							"fEndDate = #" & newEnd.ToString("MM/dd/yyyy") & "# " & _
							"WHERE fPK = '" & Replace(theCurtailedRequestPK, "'", "''") & "'")
			updateCurtailedRequest = True
		Catch ex As Exception
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.Message & vbCrLf)
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.ToString & vbCrLf)
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.StackTrace & vbCrLf)
		End Try
	End Function


	''' <summary>
	''' Sends one override through OPC. It connects through getOPCServer, adds a new uniquely named
	''' group and one item, and for non-curtailments first reads the device value. If the device
	''' already holds at least the requested minutes, the job counts as done without a write.
	''' Otherwise it writes up to OPC_WRITE_RETRY_COUNT times, then reads once to verify. The
	''' Finally removes the item and every group, so groups do not build up between calls. Any path
	''' that does not reach a success assignment returns False.
	''' </summary>
	Public Shared Function SendOverrideRequest_to_ControlSystem(ByVal OPCDevice As String, ByVal OPCAddress As Integer, ByVal InstanceNum As Integer, ByVal RequestedTime As Integer, ByVal ObjectType As String, ByVal ObjectAttribute As String, ByVal requestType As Integer) As Boolean
		Dim theGroup As OPCGroup
		Dim Success As Boolean = False
		Dim loop_cnt As Integer = 0
		Dim prevLine As Integer = 1
		Dim tryAgain As Boolean = False
		' Passed as the force flag when the server is rebuilt in the Catch, so getOPCServer
		' connects the new instance on its first loop.
		Dim alreadyTriedToCreateNewOPCInstance As Boolean = True
		' Taken from the counter before this call advances it, so consecutive calls use different
		' group names, e.g. AfterHours41 then AfterHours42.
		Dim groupName As String = "AfterHours" & CStr(Unique_ClientHandle)

		Try
			If DEBUG_MODE_OPC Or DEBUG_MODE_KEY_MILESTONES Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Entering send_OPC subroutine" & vbCrLf)
			' tryAgain is False here, so an existing Server is reused rather than reconnected.
			If getOPCServer(Server, tryAgain) = False Then
				If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " (Line=" & prevLine & ") Could not connect to OPC Server" & vbCrLf)
				' Jumps to the end of the Try. The Finally still runs and the result stays False.
				GoTo QuitThisFunction
			End If

			If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " adding group """ & groupName & """ (Line=" & prevLine & ") " & vbCrLf)
			prevLine += 1
			theGroup = Server.OPCGroups.Add(groupName)
			If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " (Line=" & prevLine & ") " & vbCrLf)
			prevLine += 1
			Server.OPCGroups.Item(groupName).UpdateRate = 1000
			If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " (Line=" & prevLine & ") " & vbCrLf)
			prevLine += 1
			Server.OPCGroups.Item(groupName).IsActive = True
			If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " (Line=" & prevLine & ") " & vbCrLf)
			prevLine += 1
			' IsSubscribed follows the group's IsActive, which was set True just before.
			Server.OPCGroups.Item(groupName).IsSubscribed = theGroup.IsActive
			If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " (Line=" & prevLine & ") " & vbCrLf)
			prevLine += 1
			Dim theOPCItems As OPCItems = theGroup.OPCItems
			If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " (Line=" & prevLine & ") " & vbCrLf)
			prevLine += 1

			ItemIDs(1) = OPCDevice & ".@" & CStr(OPCAddress) & "." & ObjectType & "." & ObjectAttribute & "#" & CStr(InstanceNum)

			If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " (Line=" & prevLine & ") " & vbCrLf)
			prevLine += 1
			' The remaining minutes serve both as the written value and as the threshold for the
			' reads below.
			Int32Values(1) = RequestedTime
			If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " (Line=" & prevLine & ") " & vbCrLf)
			prevLine += 1
			Values(1) = Int32Values(1)
			If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " (Line=" & prevLine & ") " & vbCrLf)
			prevLine += 1
			DataTypes(1) = VariantType.Short
			If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " (Line=" & prevLine & ") " & vbCrLf)
			prevLine += 1
			ClientHandles(1) = Unique_ClientHandle
			Unique_ClientHandle = Unique_ClientHandle + 1
			' Wraps after MAX_CLIENT_HANDLE so that the Integer counter never overflows.
			If Unique_ClientHandle > MAX_CLIENT_HANDLE Then Unique_ClientHandle = 1
			accessPaths(1) = ""
			If DEBUG_MODE_KEY_MILESTONES Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " About to send data in send_OPC" & vbCrLf)

			Dim ValueRead As Object
			Dim readSource As Short
			Dim loop_cnt2 As Integer
			Dim readValues As System.Array

			' AddItems fills serverHandles and Errors. Errors(1) = 0 means the item was accepted.
			Server.OPCGroups.Item(groupName).OPCItems.AddItems(1, ItemIDs, ClientHandles, serverHandles, Errors, DataTypes, accessPaths)
			readSource = OPCDataSource.OPCDevice
			loop_cnt2 = 0
			If Errors(1) = 0 Then
				If DEBUG_MODE_KEY_MILESTONES Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Errors(1) is zero in send_OPC" & vbCrLf)
				' Skipped for curtailments, so they always write. The Exit Do at the end makes
				' this loop run at most once, whatever OPC_READ_RETRY_COUNT is.
				Do While loop_cnt2 < OPC_READ_RETRY_COUNT And Not (requestType = CURTAIL_OVERRIDE) 'only do this one time
					Server.OPCGroups.Item(groupName).SyncRead(readSource, 1, serverHandles, readValues, Errors)
					ValueRead = readValues(1)
					' A read that returns Nothing fails the send without writing. The row then
					' follows the normal failure and retry path.
					If IsNothing(ValueRead) Then
						loop_cnt2 += 1
						If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " SendOR: OPC read is *nothing*, request = " & CStr(RequestedTime) & vbCrLf)
						printOPC_Error()
						'VERY IMPORTANT: Make this NOT go to ERROR if ValueRead Is nothing!
						'This will force a retry of the write which will force reset of the gain
						SendOverrideRequest_to_ControlSystem = False
						Success = False
						GoTo QuitThisFunction
					End If
					If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " SendOR: found value = " & ValueRead & ", request = " & RequestedTime & vbCrLf)
					If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " SendOR: source = " & readSource & ", tag = " & ItemIDs(1) & vbCrLf)
					If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " SendOR: svh = " & serverHandles(1) & ", tag = " & ItemIDs(1) & vbCrLf)
					' If the device already holds enough time, no write is made: a read of 120
					' with 110 requested returns True at once.
					If ValueRead >= RequestedTime Then
						SendOverrideRequest_to_ControlSystem = True
						Success = True
						GoTo QuitThisFunction
					End If
					Exit Do
				Loop

				'changed for 3.0.6, curtailment goes straight to ERROR
				If DEBUG_MODE_KEY_MILESTONES Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Between read and write events in send_OPC" & vbCrLf)

				' Ends on the first write with Errors(1) = 0, with at most two attempts in all.
				' Any of the three listed codes ends the retries at once. printOPC_Error logs only
				' when the retries are given up.
				Do While Not Success And loop_cnt < OPC_WRITE_RETRY_COUNT
					Server.OPCGroups.Item(groupName).SyncWrite(1, serverHandles, Values, Errors)

					If Errors(1) = 0 Then
						Success = True
					Else
						loop_cnt += 1
						' E_FAIL, OPC_E_INVALIDITEMID, CO_E_SERVER_EXEC_FAILURE
						If Errors(1) = &H80004005 Or Errors(1) = &HC0040008 Or Errors(1) = &H80080005 Then loop_cnt = OPC_WRITE_RETRY_COUNT
						If loop_cnt = OPC_WRITE_RETRY_COUNT Then printOPC_Error()
					End If
				Loop
			Else
				' The item was rejected, so the error is logged and the function returns False
				' without writing.
				printOPC_Error()
			End If
			If DEBUG_MODE_KEY_MILESTONES Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " About to verify in send_OPC" & vbCrLf)

			readSource = OPCDataSource.OPCDevice
			loop_cnt2 = 0
			' Verification read from the device. A value one below the request still passes: with
			' 110 requested, 109 gives True and 108 gives False. If the read returns Nothing, the
			' result stays False even though the write succeeded.
			While (loop_cnt2 < OPC_READ_RETRY_COUNT And Success)
				Server.OPCGroups.Item(groupName).OPCItems.Item(1).Read(readSource, ValueRead)
				loop_cnt2 += 1
				If Not IsNothing(ValueRead) Then
					If ValueRead < RequestedTime - 1 Then
						If DEBUG_MODE_OPC Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " Write= FALSE (" & RequestedTime & "), read value = " & ValueRead & vbCrLf)
						SendOverrideRequest_to_ControlSystem = False
					Else
						SendOverrideRequest_to_ControlSystem = True
						Exit While
					End If
				End If
			End While
			If DEBUG_MODE_KEY_MILESTONES Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " All done in send_OPC" & vbCrLf)
QuitThisFunction:

		Catch ex As Exception
			SendOverrideRequest_to_ControlSystem = False
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " sendOverride: catch EX as exception" & vbCrLf)

			' On an "RPC server is unavailable" message, a fresh server object is made and
			' connected with the force flag. This call still returns False; the new Server is used
			' by the next call.
			If ex.Message.ToLower.Contains("rpc server is unavailable") Then
				'try to spawn oOPC server again
				Try
					System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " attempting to reinitialize OPC Server" & vbCrLf)
					Server = New OPCServerClass
					If getOPCServer(Server, alreadyTriedToCreateNewOPCInstance) Then
						System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " SUCCEEDED" & vbCrLf)
					Else
						System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " FAILED" & vbCrLf)
					End If
				Catch ex2 As Exception
					'already have an exception - don't need to see what happened when I retried
				End Try
			Else
				System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " *not RPC" & vbCrLf)
			End If
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.Message & vbCrLf)
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.ToString & vbCrLf)
			System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.StackTrace & vbCrLf)
			Exit Function
		Finally
			Try
				Try  'it just doesn't get removed - so wind it up
					' The first Remove argument is the item count, so the item just added is
					' removed. RemoveAll then removes the group along with all others. Each step
					' swallows its own error, so one failing does not skip the other.
					Server.OPCGroups.Item(groupName).OPCItems.Remove(Server.OPCGroups.Item(groupName).OPCItems.Count, serverHandles, Errors)
				Catch removeEx As Exception
					'swallow
				End Try
				Try
					Server.OPCGroups.RemoveAll()
				Catch removeAllEx As Exception
					'swallow
				End Try
			Catch cleanupEx As Exception
				System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & cleanupEx.Message & vbCrLf)
				System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & cleanupEx.ToString & vbCrLf)
				System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & cleanupEx.StackTrace & vbCrLf)
			End Try
		End Try
	End Function

    ''' <summary>
    ''' Reads the shared Errors, ItemIDs, ClientHandles, serverHandles, DataTypes and accessPaths,
    ''' so its output is meaningful only after AddItems in SendOverrideRequest_to_ControlSystem has
    ''' filled them. Three known codes get a named message, and any other code is logged as its
    ''' number.
    ''' </summary>
    Public Shared Sub printOPC_Error()
        Select Case Errors(1)
            Case &HC0040008
                System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & DateTime.Now.TimeOfDay.ToString & " OPC failure, error = OPC_E_INVALIDITEMID (C0040008): the item ID does not conform to the server's syntax." & vbCrLf)
            Case &H80080005
                System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & DateTime.Now.TimeOfDay.ToString & " OPC failure, error = CO_E_SERVER_EXEC_FAILURE (80080005)" & vbCrLf)
            Case &H80004005
                System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & DateTime.Now.TimeOfDay.ToString & " OPC failure, error = E_FAIL (80004005)" & vbCrLf)
            Case Else
                System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & DateTime.Now.TimeOfDay.ToString & " OPC failure, error =" & Errors(1) & vbCrLf)
        End Select
        ' Dumps the item setup of the failed call on one line.
        System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ItemIDs(1).ToString & ", " & ClientHandles(1).ToString & ", " & serverHandles(1).ToString & ", " & Errors(1).ToString & ", " & DataTypes(1).ToString & ", " & accessPaths(1).ToString & vbCrLf)
    End Sub

#Region " Text / Time "
    ''' <summary>
    ''' Appends a message to the day's log, using rawText when given and filteredTxt otherwise. A
    ''' message of exactly "." goes to file number 1 through Write instead of the log. A failure is
    ''' written to the log file itself.
    ''' </summary>
    Public Shared Sub AddTextToList(ByRef filteredTxt As String, ByVal bIsHeartbeatMessage As Boolean, Optional ByVal rawText As String = "")
        Try
            If rawText = "" Then rawText = filteredTxt
            If rawText = "." Then
                Write(1, ".")
            Else
                System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & rawText & vbCrLf)
            End If
        Catch ex As Exception
            System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.Message & vbCrLf)
            System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.ToString & vbCrLf)
            System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.StackTrace & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' Late-bound on Objects so that database values can be passed directly. 2 and 30 give "2
    ''' hours, 30 minutes"; 1 and 0 give "1 hour"; 0 and 45 give "45 minutes"; 0 and 1 give "1
    ''' minutes"; 0 and 0 give an empty string.
    ''' </summary>
    Public Function getTimeString(ByRef xHours As Object, ByRef xMinutes As Object) As String
        Dim tStr As String = ""

        If xHours > 0 Then
            If xHours > 1 Then
                tStr = xHours & " hours"
            Else
                tStr = xHours & " hour"
            End If
            If xMinutes > 0 Then
                tStr = tStr & ", " & xMinutes & " minutes"
            End If
        Else
            If xMinutes > 0 Then
                tStr = xMinutes & " minutes"
            End If
        End If
        Return tStr
    End Function

	''' <summary>
	''' Splits minutes into hours and a remainder: 110 gives 1 and 50, so "1 hour, 50 minutes", and
	''' 60 gives "1 hour". Only 0 produces the "0 hours, 0 minutes" text.
	''' </summary>
	Public Function getHoursMins(ByVal aTimeValue As Long) As String

		If aTimeValue = 0 Then Return "0 hours, 0 minutes"

		Dim h As Integer = Math.Floor(aTimeValue / 60)
		Dim m As Integer = aTimeValue - (h * 60)

		Return getTimeString(h, m)

	End Function

#End Region


#Region " OPC "
#End Region

#Region " Database "

	''' <summary>
	''' When activeConn is closed, opens it with the Jet 4.0 OLE DB provider on the fixed database
	''' file; in any other state it is left alone. The result is whether the connection is open
	''' afterwards, so an already-open connection returns True and one still connecting returns
	''' False. Exceptions are logged and the function returns False.
	''' </summary>
	Public Function OpenDB_Connection() As Boolean
		Try
			OpenDB_Connection = False
            If activeConn.State = ADODB.ObjectStateEnum.adStateClosed Then
                activeConn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\ZoneDial\DB\ZoneDial.mdb;Jet OLEDB:Engine Type=5;"
                activeConn.Open()
                If DEBUG_MODE_DB Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " DB open" & vbCrLf)
                OpenDB_Connection = True
            Else
                If DEBUG_MODE_DB Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " DB = " & activeConn.State & vbCrLf)
            End If
            Return activeConn.State = ADODB.ObjectStateEnum.adStateOpen
        Catch ex As Exception
            System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.Message & vbCrLf)
            System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.ToString & vbCrLf)
            System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.StackTrace & vbCrLf)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Looks for a running instance through Utilities.findOtherInstanceByName and, when that
    ''' returns 0, starts the Windows service named in the ServiceController. The result is just
    ''' whether thisServer is not Nothing. If Start throws, for instance because the service is
    ''' already running, that assignment is skipped and False is returned, which makes getOPCServer
    ''' reconnect.
    ''' </summary>
    Public Shared Function OPCServer_isAvailable(ByRef thisServer As OPCAutomation.OPCServer) As Boolean
        Dim LinkOPCPID As Integer
        Try
            OPCServer_isAvailable = False
			LinkOPCPID = Utilities.findOtherInstanceByName("LinkOPC") 'info returned by this call not really useful
            Dim clientController As New ServiceProcess.ServiceController("LinkOPCsvc")
            If LinkOPCPID = 0 Then
                clientController.Start()
            End If

            OPCServer_isAvailable = Not IsNothing(thisServer) 'just return is this is NOT NOTHING
            If OPCServer_isAvailable Then
                If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " server available !" & vbCrLf)
            End If
        Catch ex As Exception
            System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.Message & vbCrLf)
            System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.ToString & vbCrLf)
            System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " " & ex.StackTrace & vbCrLf)
        Finally

            If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " server available = " & OPCServer_isAvailable & " LinkProcID = " & LinkOPCPID & vbCrLf)
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when an availability check passes. Each failed check, and the first loop
    ''' when bForceNewInstance is True, creates a new server object, connects it and raises
    ''' loop_limit. With Server Nothing and no force, loop 1 connects and loop 2 finds it available
    ''' and returns True. If a second connect happens, the loop ends at loop_limit 3 without another
    ''' check and returns False. A Connect that throws is logged and returns False.
    ''' </summary>
    Public Shared Function getOPCServer(ByRef thisServer As OPCAutomation.OPCServer, ByVal bForceNewInstance As Boolean) As Boolean
        Dim loop_limit As Integer = 1
        Try
            getOPCServer = False
            While loop_limit < 3
                'give it a couple of shots to spawn
                If OPCServer_isAvailable(thisServer) = False Or (bForceNewInstance = True And loop_limit = 1) Then
                    loop_limit += 1
                    thisServer = New OPCServerClass
                    thisServer.Connect("ZALDETIAControls.LinkOPC.1", "")
                    thisServer.OPCGroups.DefaultGroupUpdateRate = 1000
                Else
                    getOPCServer = True
                    If DEBUG_MODE_LINE_DETAIL Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " getOPCServer() OK" & vbCrLf)
                    Exit While
                End If
            End While
        Catch ex As Exception
            System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " getOPCServer() -> " & ex.Message & vbCrLf)
            System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " getOPCServer() -> " & ex.ToString & vbCrLf)
            System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " getOPCServer() -> " & ex.StackTrace & vbCrLf)
        End Try
    End Function

#End Region '#Region " Methods "

	''' <summary>
	''' True only from 01:30 up to but not including 01:35 local time on Monday, Wednesday and
	''' Friday.
	''' </summary>
	Public Function inMaintenanceWindow() As Boolean
		inMaintenanceWindow = False
		Dim rightNow As DateTime = Date.Now
		If rightNow.Hour = 1 And rightNow.Minute >= 30 And rightNow.Minute < 35 Then
			Select Case rightNow.DayOfWeek
				Case DayOfWeek.Monday, DayOfWeek.Wednesday, DayOfWeek.Friday
					inMaintenanceWindow = True
			End Select
		End If
	End Function

	''' <summary>
	''' Queues a reset for the given address as a tbl_Etherlink_Events row tied to the override
	''' sRequestPK, with a "25"-prefixed key and the current time. It uses the connection passed in,
	''' not activeConn. A String argument is never DBNull, so the IsDBNull check passes for any
	''' value, Nothing included. Errors are logged and swallowed.
	''' </summary>
	Public Sub setupEtherlinkReset(ByVal thisDBConn As Connection, ByVal thisZonePK As String, ByVal thisEtherlinkIPAddress As String, ByVal sRequestPK As String)
		If DEBUG_MODE_KEY_MILESTONES Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " setup Reset(), URL = (" & thisEtherlinkIPAddress & ") " & vbCrLf)
        If IsDBNull(thisEtherlinkIPAddress) = False Then
            Try
                Dim sSQL As String = "INSERT INTO tbl_Etherlink_Events (fPK, fIP_Address, fCreated, rOverride) " & _
                    " VALUES ('" & CreatePrimaryKey("25") & "','" & Replace(thisEtherlinkIPAddress, "'", "''") & "',#" & DateTime.Now & "#, '" & Replace(sRequestPK, "'", "''") & "')"
                If DEBUG_MODE_KEY_MILESTONES Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " about to insert (" & sSQL & ")" & vbCrLf)
                thisDBConn.Execute(sSQL)
                If DEBUG_MODE_KEY_MILESTONES Then System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " done insert " & vbCrLf)
            Catch ex As Exception
                System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " setupEtherlinkReset() -> " & ex.Message & vbCrLf)
                System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " setupEtherlinkReset() -> " & ex.ToString & vbCrLf)
                System.IO.File.AppendAllText(LogFileName, Format(Now(), "H:mm:ss").ToLower & " setupEtherlinkReset() -> " & ex.StackTrace & vbCrLf)
            End Try
        End If
	End Sub

	''' <summary>
	''' A unique primary key generator
	''' </summary> 
	''' <param name="sTablePrefix">The first two digits of the table.</param> 
	''' <returns>returns a 20 digit Unique Primary key with table prefix</returns> 
	''' <remarks></remarks> 
	Friend Function CreatePrimaryKey(ByVal sTablePrefix As String) As String
		' Get a random number from (0-65534, 16 bits) 
		Dim rndNum As Double = 65534 * Rnd() + 0.123456789
		' Create time stamp (in ms) 
		Dim CurTime As Double = (Now.ToOADate - (New DateTime(1970, 1, 1).ToOADate)) * 24 * 60 * 60 * 1000
		' Combine random number and timestamp 
		CurTime *= rndNum
		' The key text is the prefix, then Hex of the random number, then Hex of the product; Hex
		' rounds each Double to a whole number. With prefix "92", a random part near 1000 gives
		' "3E8". A 13-digit hex product would then make 18 characters, so PadRight adds two zeros
		' at the end. Longer results are cut to the first 20 characters.
		Dim uKey As String = sTablePrefix & Hex(rndNum) & Hex(CurTime)
		' Make sure uKey is 20 digits 
		If Len(uKey) < 20 Then
			' Null is fewer than 20, so pad additional '0's in front of any other characters 
			uKey = uKey.PadRight(20, "0"c)
		ElseIf Len(uKey) > 20 Then
			' Null is greater than 20 digits, so return the first 20 digits 
			uKey = uKey.Substring(0, 20)
		End If
		Return uKey
	End Function


#Region " Component Designer generated code "
	'Required by the Component Designer
	Private components As System.ComponentModel.IContainer

	'Required by the Component Designer
	'Do not modify it using the code editor.

	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		' Standard dispose: releases the designer container, then always calls the base class.
		Try
			If disposing Then
				If Not (components Is Nothing) Then
					components.Dispose()
				End If

			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub


	' NOTE: The following procedure is required by the Component Designer
	' It can be modified using the Component Designer.  
	' Do not modify it using the code editor.
	' The main entry point for the process
	<MTAThread()> _
	<System.Diagnostics.DebuggerNonUserCode()> _
	Public Shared Sub Main()
		' Registers the single service object with the service control manager. ServiceBase.Run
		' blocks until the service stops.
		Dim ServicesToRun() As System.ServiceProcess.ServiceBase

		' More than one NT Service may run within the same process. To add
		' another service to this process, change the following line to
		' create a second service object. For example,
		'
		'   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
		'
		ServicesToRun = New System.ServiceProcess.ServiceBase() {New ZALDETIA_Scheduler_Service}

		System.ServiceProcess.ServiceBase.Run(ServicesToRun)

	End Sub

	'Required by the Component Designer
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		components = New System.ComponentModel.Container
		Me.ServiceName = "Service1"
	End Sub

#End Region


End Class
