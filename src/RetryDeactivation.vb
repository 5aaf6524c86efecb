''' <summary>
''' Holds one pending zone deactivation and paces its retries. The caller invokes Tick once per pass
''' and gets WAIT, SUBMIT or REMOVE, based on private tick and attempt counters. The public fields
''' carry what the caller needs to send and log the deactivation. Deactivated and Abandoned tell the
''' caller when to drop the entry.
''' </summary>
Public Class RetryDeactivation
    Public RetryFrequency As Short = 4
    Public RetryLimit As Integer = 50
    Public Const SUBMIT As Integer = 1
    Public Const REMOVE As Integer = 0
    Public Const WAIT As Integer = 2

    Public fPK As String
    Private attempts As Short
    Private ticks As Short
    Private retryInterval As Short

    Public OPCtag As String = ""
    Public Address As Integer
    Public InstanceNum As Integer
    Public Duration As Double
    Public ObjectCode As String
    Public Attribute As String
    Public DeviceType As Integer
    Public ZoneNumber As Integer
    Public ZoneName As String
    Public DeactivationType As Integer
    Public Priority As Integer

    Public Deactivated As Boolean = False
    Public Abandoned As Boolean = False

    Public Sub New(ByVal PrimaryKey As String, ByVal _Address As Integer, ByVal _InstanceNum As Integer, ByVal _DevTypeIndex As Integer, ByVal _DeactivationType As Integer, _
                   ByVal _ZoneNumber As Integer, ByVal _ZoneName As String, ByVal _Priority As Integer)

        fPK = PrimaryKey
        ' The interval is copied once here, so changing RetryFrequency after construction has no
        ' effect, while RetryLimit is read on every Tick.
        retryInterval = RetryFrequency
        ticks = 0
        attempts = 0

        Address = _Address
        InstanceNum = _InstanceNum
        DeviceType = _DevTypeIndex
        DeactivationType = _DeactivationType
        ZoneName = _ZoneName
        ZoneNumber = _ZoneNumber
        Priority = _Priority

        Deactivated = False

    End Sub

    ''' <summary>
    ''' With the defaults (interval 4, limit 50), SUBMIT comes on ticks 4, 8, ... 200, and tick 204
    ''' makes attempts 51 and returns REMOVE. Ticks is not reset on that path, so every later call
    ''' also returns REMOVE.
    ''' </summary>
    Public Function Tick(ByVal PrimaryKey As String) As Integer
        ticks += 1
        If ticks >= retryInterval Then
            attempts += 1
            If attempts <= RetryLimit Then
                ticks = 0
                Return SUBMIT  '' RETRY
            Else
                Abandoned = True
                Return REMOVE  ''  ABANDON
            End If
        Else
            Return WAIT
        End If
    End Function
End Class
