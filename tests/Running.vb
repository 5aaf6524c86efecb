Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The service as mono-service drives it, in the working folder that "./start --layout" lays out:
''' created through its private constructor, started with OnStart, paused and stopped at the end.
''' </summary>
Friend Class Running
    Implements IDisposable

    Public Const Database As String = "C:/ZoneDial/DB/ZoneDial.mdb"
    Public Const Tools As String = "C:/ZALDETIA Controls/BACnetTools/"
    Public ReadOnly Service As ZALDETIA_Scheduler_Service

    ''' <summary>
    ''' Starts the service and waits for the pass that OnStart's timer runs at once.
    ''' </summary>
    Public Sub New()
        Service = CType(Activator.CreateInstance(GetType(ZALDETIA_Scheduler_Service), True), ZALDETIA_Scheduler_Service)
        Host("OnStart", New Object() {New String() {}})
        WaitForPasses(1)
    End Sub

    Public Sub Host(ByVal method As String, Optional ByVal args() As Object = Nothing)
        GetType(ZALDETIA_Scheduler_Service).GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Service, args)
    End Sub

    ''' <summary>
    ''' One more pass, as the timer runs it.
    ''' </summary>
    Public Sub Pass()
        Service.TimerFireEvent(Service)
    End Sub

    ''' <summary>
    ''' The passes ended so far: each writes " EXIT " last, with DEBUG_MODE_TIMER_FIRE on.
    ''' </summary>
    Public Shared Function Passes() As Integer
        Return Log().Split({vbCrLf}, StringSplitOptions.None).Count(Function(l) l.EndsWith(" EXIT "))
    End Function

    Public Sub WaitForPasses(ByVal count As Integer)
        Dim deadline As DateTime = Now.AddSeconds(30)
        Do Until Passes() >= count
            If Now > deadline Then Throw New TimeoutException("pass " & count & " did not end")
            Thread.Sleep(100)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Host("OnPause")
        Host("OnStop")
    End Sub

    ''' <summary>
    ''' A database made from the shipped schema, an empty log folder, only these devices listed to
    ''' the bacwp stand-in and no writes, no retries queued, the debug flags as compiled but for
    ''' DEBUG_MODE_TIMER_FIRE, on, so that each pass ends with " EXIT ". Starts inside a minute that
    ''' the test's first passes can finish in, so that the minutes sent are exact.
    ''' </summary>
    Public Shared Sub Reset(ByVal ParamArray devices() As String)
        If Now.Second >= 50 Then Thread.Sleep((61 - Now.Second) * 1000)
        File.Delete(Database)
        Query(File.ReadAllText("../../../../src/ZoneDial.sql"))
        For Each f As String In Directory.GetFiles("C:/ZoneDial/Logs")
            File.Delete(f)
        Next
        Running.Devices(devices)
        File.Delete(Tools & "writes")
        GetType(RetryRequests).GetField("RetryList", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Nothing)
        GetType(RetryDeactivations).GetField("RetryDeacList", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Nothing)
        For Each flag As String In {"DEBUG_MODE_KEY_MILESTONES", "DEBUG_MODE_DB", "DEBUG_MODE_OPC", "DEBUG_MODE_LINE_DETAIL", "DEBUG_MODE_TIMER_FIRE"}
            GetType(ZALDETIA_Scheduler_Service).GetField(flag, BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, flag.EndsWith("DETAIL") Or flag.EndsWith("FIRE"))
        Next
    End Sub

    Public Shared Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using c As New SqliteConnection("Data Source=" & Database), cmd As New SqliteCommand(sql, c)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            c.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Shared Function Column(ByVal request As String, ByVal name As String) As Object
        Return Query("SELECT " & name & " FROM tbl_Executed_Overrides WHERE fPK = @p0", request)
    End Function

    ''' <summary>
    ''' A zone named "Zone number".
    ''' </summary>
    Public Shared Sub Zone(ByVal pk As String, ByVal number As Integer, ByVal bacnet As Integer, ByVal deviceCode As Integer, ByVal address As Integer, ByVal instance As Integer,
                           Optional ByVal objectCode As String = "4", Optional ByVal priority As Integer = 8, Optional ByVal tag As String = "", Optional ByVal attribute As String = "PV")
        Query("INSERT INTO tbl_Zone VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
              pk, "Zone " & number, number, bacnet, deviceCode, address, instance, objectCode, priority, tag, attribute)
    End Sub

    ''' <summary>
    ''' A request that started this many minutes ago and ends this many minutes from now, its
    ''' length in fDurationMinutes.
    ''' </summary>
    Public Shared Sub Request(ByVal pk As String, ByVal zone As String, ByVal type As Integer, ByVal started As Integer, ByVal ends As Integer,
                              Optional ByVal executed As Integer = 0, Optional ByVal tries As Object = Nothing, Optional ByVal deactivateTries As Object = Nothing,
                              Optional ByVal curtailed As String = Nothing, Optional ByVal user As String = "U0")
        Dim startAt As DateTime = Now.AddMinutes(-started)
        Dim endAt As DateTime = Now.AddMinutes(ends)
        Query("INSERT INTO tbl_Executed_Overrides (fPK, rZone, fType, fStartDate, fStartTime, fEndDate, fEndTime, fTimeDuration, fDurationMinutes, " &
              "fExecuted, fExecuteTryCount, fDeactivateTryCount, rCurtailedRequest, rRequestingUser) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 0, @p7, @p8, @p9, @p10, @p11, @p12)",
              pk, zone, type, startAt.ToString("yyyy-MM-dd 00:00:00"), startAt.ToString("1899-12-30 HH:mm:ss"), endAt.ToString("yyyy-MM-dd 00:00:00"),
              endAt.ToString("1899-12-30 HH:mm:ss"), started + ends, executed, tries, deactivateTries, curtailed, user)
    End Sub

    ''' <summary>
    ''' The request's end, fEndDate with fEndTime's time of day.
    ''' </summary>
    Public Shared Function EndOf(ByVal request As String) As DateTime
        Return CDate(Column(request, "fEndDate")).Add(CDate(Column(request, "fEndTime")).TimeOfDay)
    End Function

    Public Shared Sub Devices(ByVal ParamArray listed() As String)
        File.WriteAllLines(Tools & "devices", listed)
    End Sub

    ''' <summary>
    ''' The writes that the bacwp stand-in acknowledged, a line each.
    ''' </summary>
    Public Shared Function Writes() As String()
        Return If(File.Exists(Tools & "writes"), File.ReadAllLines(Tools & "writes"), New String() {})
    End Function

    ''' <summary>
    ''' The day's log, read by another process: Mono refuses the service's appends while this
    ''' process holds the file open.
    ''' </summary>
    Public Shared Function Log() As String
        Dim path As String = ZALDETIA_Scheduler_Service.LogFileName.Replace("\"c, "/"c)
        If Not File.Exists(path) Then Return ""
        Using cat As Process = Process.Start(New ProcessStartInfo("cat", path) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return cat.StandardOutput.ReadToEnd()
        End Using
    End Function
End Class
