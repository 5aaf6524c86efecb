''' <summary>
''' Holds one pending zone activation request and decides when it is retried. Each Tick call returns
''' WAIT, SUBMIT or REMOVE from private tick and attempt counters, and sets Abandoned on REMOVE. The
''' public fields carry what the caller needs to send the request: BACnet routing through IsBacnet
''' and BACnetDeviceCode, or an OPC tag otherwise. RequestEndTime is the time after which the caller
''' drops the entry.
''' </summary>
Public Class RetryRequest

    Public RetryFrequency As Short = 4
    Public RetryLimit As Integer = 5  '' Changed this from 30 to 5.  Less attemtps will help reset stuck jace devices.
    Public Const SUBMIT As Integer = 1
    Public Const REMOVE As Integer = 0
    Public Const WAIT As Integer = 2

    Public fPK As String
    Private attempts As Long
    Private ticks As Short
    Private retryInterval As Short

    Public OPCtag As String = ""
    Public Address As Integer
    Public InstanceNum As Integer
    Public Duration As Double
    Public ObjectCode As String
    Public Attribute As String
    Public Type As Integer
    Public ZoneNumber As Integer
    Public ZoneName As String

    Public IsBacnet As Boolean
    Public BACnetDeviceCode As Integer

    Public RequestEndTime As Date

    Public Priority As Integer

    Public Activated As Boolean = False
    Public Abandoned As Boolean = False

    Public Sub New(ByVal PrimaryKey As String, ByVal _OPCtag As String, ByVal _Address As Integer, ByVal _InstanceNum As Integer, _
                   ByVal _Duration As Double, ByVal _ObjectCode As String, ByVal _Attribute As String, ByVal _Type As Integer, _
                   ByVal _ZoneNumber As Integer, ByVal _ZoneName As String, ByVal _IsBacnet As Boolean, ByVal _BacnetDevCode As Integer, _
                   ByVal _RequestEndTime As Date, ByVal _Priority As Integer)

        fPK = PrimaryKey
        ' The interval is fixed here from RetryFrequency, while RetryLimit is read on each Tick.
        retryInterval = RetryFrequency
        ticks = 0
        attempts = 0

        OPCtag = _OPCtag
        Address = _Address
        InstanceNum = _InstanceNum
        Duration = _Duration
        ObjectCode = _ObjectCode
        Attribute = _Attribute
        Type = _Type
        ZoneName = _ZoneName
        ZoneNumber = _ZoneNumber

        IsBacnet = _IsBacnet
        BACnetDeviceCode = _BacnetDevCode

        RequestEndTime = _RequestEndTime

        Priority = _Priority
        Activated = False

    End Sub

    Public Function Tick(ByVal PrimaryKey As String) As Integer
        ' Keeps ticks += 1 from overflowing the Short.
        If ticks = Short.MaxValue Then ticks = 0

        ticks += 1
        If ticks >= retryInterval Then

            ticks = 0
            ' Attempts are checked before they are counted. With the defaults (interval 4, limit
            ' 5), SUBMIT comes on ticks 4, 8, 12, 16 and 20, and tick 24 returns REMOVE. Ticks
            ' restart at 0 on both paths, so after that every fourth call returns REMOVE.
            If attempts >= RetryLimit Then

                Abandoned = True
                Return REMOVE  ''  ABANDON
            Else
                attempts += 1
                Return SUBMIT '' RETRY 
            End If
        Else
            Return WAIT
        End If
    End Function
End Class
