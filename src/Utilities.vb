' Gathers helpers shared across the service: a process lookup, a Win32 Sleep import, device and
' override constants, and predicates that classify a device-type code. The predicates take Object
' so they accept database values directly. They answer False for DBNull and otherwise compare the
' value, converted with CLng, against fixed codes.
Imports System
Imports System.Runtime.InteropServices
Imports System.Diagnostics.Process
Imports System.Diagnostics

Public Module Utilities

    Private proc As System.Diagnostics.Process
    Private processes() As System.Diagnostics.Process

    Public Const NOT_FOUND As Integer = -1

    ''' <summary>
    ''' Win32 Sleep from kernel32, which blocks the calling thread for dwDelay milliseconds.
    ''' </summary>
    Public Declare Sub Sleep Lib "kernel32.dll" (ByVal dwDelay As Integer)

    ''' <summary>
    ''' Returns the Id of the first process that GetProcessesByName yields for the name, or 0 when
    ''' none is running. The result set includes the calling process if it has that name. The lookup
    ''' is left behind in the module fields processes and proc.
    ''' </summary>
    Friend Function findOtherInstanceByName(ByVal processName As String) As Integer
        Dim foundID As Integer = 0

        ' see if we've got another instance running.
        processes = System.Diagnostics.Process.GetProcessesByName(processName)
        For Each proc In processes
            foundID = proc.Id
            Exit For
        Next
        Return foundID

    End Function


    Public Const DEFAULT_ASIC1_SCHEDULE_STATE As Integer = 5

    Public Const OVERRIDE_UNOCCUPIED As Integer = 0

    Public Const OVERRIDE_ASIC1_TO_OCCUPIED As Integer = 2

    Public Const OVERRIDE_ASIC3_TO_OCCUPIED As Double = 1.0

    Public Const OVERRIDE_BACIQ_TO_OCCUPIED As Integer = 1

    Public Const MAX_RETRY_COUNT As Short = 5
    Public Const MAX_DEACTIVATE_TRY_COUNT As Short = 50

    Public Const DVC_JCI_FX_PCV As Integer = 4
    Public Const DVC_SIMPLYVAV_8X As Integer = 5
    Public Const DVC_BACIQ As Integer = 6
    Public Const DVC_JACE_8000 As Integer = 7
    Public Const DVC_DELTA_ENTELLIWEB As Integer = 8

    Public Const DB_BOOLEAN_FALSE As Integer = 0


    ''' <summary>
    ''' Only code 1 matches. A value that CLng cannot convert, such as a non-numeric string, throws
    ''' InvalidCastException instead of returning False.
    ''' </summary>
    Public Function isASIC1Device(ByVal iCode As Object) As Boolean

        If IsDBNull(iCode) Then
            Return False
        Else
            Return CLng(iCode) = 1
        End If
    End Function

    ''' <summary>
    ''' Both 2 and 3 count as ASIC3 codes.
    ''' </summary>
    Public Function isASIC3Device(ByVal iCode As Object) As Boolean

        If IsDBNull(iCode) Then
            Return False
        Else
            Select Case CLng(iCode)
                Case 2, 3
                    Return True
                Case Else
                    Return False
            End Select
        End If
    End Function

    Public Function isDeltaEntelliweb(ByVal iCode As Object) As Boolean

        If IsDBNull(iCode) Then
            Return False
        Else
            Return CLng(iCode) = DVC_DELTA_ENTELLIWEB
        End If

    End Function

    Public Function isJACEDevice(ByVal iCode As Object) As Boolean

        If IsDBNull(iCode) Then
            Return False
        Else
            Return CLng(iCode) = DVC_JACE_8000
        End If
    End Function

    ''' <summary>
    ''' Uses the same DBNull-then-compare test as the other predicates, written with an early return
    ''' instead of Else.
    ''' </summary>
    Public Function isBACiQDevice(ByVal iCode As Object) As Boolean

        If IsDBNull(iCode) Then
            Return False

        End If
        Return CLng(iCode) = DVC_BACIQ

    End Function

End Module
