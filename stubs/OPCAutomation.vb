' Stand-in for the COM library OPC Automation and the OPC server behind it
' (ZALDETIAControls.LinkOPC.1), which are not to be had here. It holds each item's value by item ID
' for the life of the process: an item never written reads 0. The arrays that it fills are used from
' index 1, as OPC Automation's are.
Namespace OPCAutomation

    Public Enum OPCDataSource
        OPCCache = 1
        OPCDevice = 2
    End Enum

    Public Class OPCServer
        Public ReadOnly OPCGroups As New OPCGroups

        ''' <summary>
        ''' Connect here does nothing and ignores ProgID and Node, so any ProgID works; OPC
        ''' Automation's Connect attaches to the named server and raises an error when it cannot.
        ''' </summary>
        Public Sub Connect(ByVal ProgID As String, Optional ByVal Node As Object = Nothing)
        End Sub
    End Class

    Public Class OPCServerClass
        Inherits OPCServer
    End Class

    Public Class OPCGroups
        Public DefaultGroupUpdateRate As Integer
        Private ReadOnly groups As New List(Of OPCGroup)

        Public Function Add(Optional ByVal Name As Object = Nothing) As OPCGroup
            Dim group As New OPCGroup With {.Name = CStr(Name), .UpdateRate = DefaultGroupUpdateRate}
            groups.Add(group)
            Return group
        End Function

        Public Function Item(ByVal ItemSpecifier As Object) As OPCGroup
            Return groups.Find(Function(g) g.Name = CStr(ItemSpecifier))
        End Function

        Public Sub RemoveAll()
            groups.Clear()
        End Sub
    End Class

    Public Class OPCGroup
        Friend Name As String
        Public UpdateRate As Integer
        Public IsActive As Boolean
        Public IsSubscribed As Boolean
        Public ReadOnly OPCItems As New OPCItems

        ''' <summary>
        ''' Source is ignored here, every read comes from the store kept in the process, and Errors
        ''' is always all zeros; OPC Automation reads the cache or the device as Source asks and
        ''' fills Errors with each item's own result.
        ''' </summary>
        Public Sub SyncRead(ByVal Source As Short, ByVal NumItems As Integer, ByRef ServerHandles As Array, ByRef Values As Array, ByRef Errors As Array)
            Dim read(NumItems) As Object
            For i As Integer = 1 To NumItems
                OPCItems.ByHandle(ServerHandles.GetValue(i)).Read(Source, read(i))
            Next
            Values = read
            Errors = New Integer(NumItems) {}
        End Sub

        Public Sub SyncWrite(ByVal NumItems As Integer, ByVal ServerHandles As Array, ByVal Values As Array, ByRef Errors As Array)
            For i As Integer = 1 To NumItems
                OPCItem.Store(OPCItems.ByHandle(ServerHandles.GetValue(i)).ItemID) = Values.GetValue(i)
            Next
            Errors = New Integer(NumItems) {}
        End Sub
    End Class

    Public Class OPCItems
        Public Const OPC_E_INVALIDITEMID As Integer = &HC0040008
        Private Shared lastHandle As Integer
        Private ReadOnly items As New List(Of OPCItem)

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        ''' <summary>
        ''' An item ID names a device before ".@"; one that does not gets OPC_E_INVALIDITEMID and
        ''' server handle 0.
        ''' </summary>
        Public Sub AddItems(ByVal NumItems As Integer, ByVal ItemIDs As Array, ByVal ClientHandles As Array, ByRef ServerHandles As Array, ByRef Errors As Array, Optional ByVal RequestedDataTypes As Object = Nothing, Optional ByVal AccessPaths As Object = Nothing)
            Dim assigned(NumItems) As Integer
            Dim failures(NumItems) As Integer
            For i As Integer = 1 To NumItems
                Dim id As String = CStr(ItemIDs.GetValue(i))
                If id.IndexOf(".@") < 1 Then
                    failures(i) = OPC_E_INVALIDITEMID
                Else
                    lastHandle += 1
                    items.Add(New OPCItem With {.ItemID = id, .ServerHandle = lastHandle})
                    assigned(i) = lastHandle
                End If
            Next
            ServerHandles = assigned
            Errors = failures
        End Sub

        Public Function Item(ByVal ItemSpecifier As Object) As OPCItem
            Return items(CInt(ItemSpecifier) - 1)
        End Function

        Friend Function ByHandle(ByVal ServerHandle As Integer) As OPCItem
            Return items.Find(Function(x) x.ServerHandle = ServerHandle)
        End Function

        Public Sub Remove(ByVal NumItems As Integer, ByVal ServerHandles As Array, ByRef Errors As Array)
            For i As Integer = 1 To NumItems
                items.Remove(ByHandle(ServerHandles.GetValue(i)))
            Next
            Errors = New Integer(NumItems) {}
        End Sub
    End Class

    Public Class OPCItem
        Friend Shared ReadOnly Store As New Dictionary(Of String, Object)
        Friend ItemID As String
        Friend ServerHandle As Integer

        Public Sub Read(ByVal Source As Short, Optional ByRef Value As Object = Nothing)
            If Not Store.TryGetValue(ItemID, Value) Then Value = 0
        End Sub
    End Class

End Namespace
