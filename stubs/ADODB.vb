' Stand-in for the COM library ADODB (ActiveX Data Objects) and the Jet engine behind it, which are
' not to be had here. It hands the SQL on to SQLite through Mono.Data.Sqlite and behaves as Jet does
' for the SQL that the service sends: Jet's #date# literals, Jet's field names, DBNull for NULL.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace ADODB

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Class Connection
        Public ConnectionString As String = ""
        Private db As SqliteConnection

        Public ReadOnly Property State As Integer
            Get
                Return If(db Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        ''' <summary>
        ''' Opens the file that Data Source names, backslashes read as folder separators, relative to
        ''' the working folder. A missing file fails to open, as with Jet.
        ''' </summary>
        Public Sub Open()
            SyncLock Me
                Dim source As String = Regex.Match(ConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
                Dim c As New SqliteConnection("Data Source=" & source.Replace("\"c, "/"c) & ";FailIfMissing=True")
                c.Open()
                ' A select item written TEO.fEndDate then keeps that name, as Jet names it.
                Using cmd As New SqliteCommand("PRAGMA short_column_names=0", c)
                    cmd.ExecuteNonQuery()
                End Using
                db = c
            End SyncLock
        End Sub

        Public Sub Close()
            SyncLock Me
                If db IsNot Nothing Then db.Dispose()
                db = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' Runs one statement. A query's rows are read at once; an UPDATE or INSERT gives an empty
        ''' recordset.
        ''' </summary>
        Public Function Execute(ByVal CommandText As String) As Recordset
            SyncLock Me
                If db Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
                Using cmd As New SqliteCommand(JetToSqlite(CommandText), db), reader As SqliteDataReader = cmd.ExecuteReader()
                    Return New Recordset(reader)
                End Using
            End SyncLock
        End Function

        Private Shared ReadOnly Literal As New Regex("'(?:[^']|'')*'|#([^#]*)#")
        Private Shared ReadOnly DateText As New Regex("(\d{1,2})[/.-](\d{1,2})[/.-](\d{4})")
        Private Shared ReadOnly TimeText As New Regex("(\d{1,2})[:.](\d{1,2})(?:[:.](\d{1,2}))?\s*([AP])?", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' Turns each #...# outside quoted strings into text that sorts as Jet compares dates:
        ''' yyyy-MM-dd HH:mm:ss. The date is read month first, whatever the culture; a bare time lies
        ''' on 1899-12-30, as Jet stores it, and a bare date is at midnight.
        ''' </summary>
        Friend Shared Function JetToSqlite(ByVal sql As String) As String
            Return Literal.Replace(sql, Function(m) If(m.Groups(1).Success, JetDate(m.Groups(1).Value), m.Value))
        End Function

        Private Shared Function JetDate(ByVal text As String) As String
            Dim d As Match = DateText.Match(text)
            Dim t As Match = TimeText.Match(If(d.Success, text.Substring(d.Index + d.Length), text))
            Dim value As New DateTime(1899, 12, 30)
            If d.Success Then value = New DateTime(CInt(d.Groups(3).Value), CInt(d.Groups(1).Value), CInt(d.Groups(2).Value))
            If t.Success Then
                Dim hour As Integer = CInt(t.Groups(1).Value)
                If t.Groups(4).Success Then hour = hour Mod 12 + If(t.Groups(4).Value.ToUpper = "P", 12, 0)
                value = value.AddHours(hour).AddMinutes(CInt(t.Groups(2).Value))
                If t.Groups(3).Success Then value = value.AddSeconds(CInt(t.Groups(3).Value))
            End If
            Return value.ToString("\'yyyy-MM-dd HH:mm:ss\'")
        End Function
    End Class

    Public Class Recordset
        Private ReadOnly names() As String
        Private ReadOnly rows As New List(Of Object())
        Private position As Integer

        Friend Sub New(ByVal reader As SqliteDataReader)
            ReDim names(reader.FieldCount - 1)
            For i As Integer = 0 To names.Length - 1
                names(i) = reader.GetName(i)
            Next
            While reader.Read()
                Dim row(names.Length - 1) As Object
                reader.GetValues(row)
                rows.Add(row)
            End While
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return position >= rows.Count
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(names, rows(position))
            End Get
        End Property

        Public Sub MoveNext()
            position += 1
        End Sub

        Public Sub MoveFirst()
            position = 0
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class Fields
        Private ReadOnly names() As String
        Private ReadOnly values() As Object

        Friend Sub New(ByVal names() As String, ByVal values() As Object)
            Me.names = names
            Me.values = values
        End Sub

        ''' <summary>
        ''' By position, or by name as Jet names the columns: a name that several columns share
        ''' reads the last of them, as a table's own column (TZ.*) comes before an AS alias of the
        ''' same name in the service's queries and Jet qualifies the former; a bare name such as
        ''' fType reads the one select item qualified with it (TEO.fType).
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                If Not TypeOf Index Is String Then Return New Field(values(CInt(Index)))
                Dim found As Integer = Array.FindLastIndex(names, Function(n) String.Equals(n, Index, StringComparison.OrdinalIgnoreCase))
                If found < 0 Then
                    Dim qualified() As String = Array.FindAll(names, Function(n) n.EndsWith("." & Index, StringComparison.OrdinalIgnoreCase))
                    If qualified.Length = 1 Then found = Array.IndexOf(names, qualified(0))
                End If
                If found < 0 Then Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & Index)
                Return New Field(values(found))
            End Get
        End Property
    End Class

    Public Class Field
        Public ReadOnly Value As Object

        Friend Sub New(ByVal value As Object)
            Me.Value = value
        End Sub
    End Class

End Namespace
