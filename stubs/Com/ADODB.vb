' Stand-in for the COM servers ADODB.Connection and ADODB.Recordset. Jet and ACE can't be had here:
' the database named by "data source" is a SQLite file, opened through Mono.Data.Sqlite.
Imports System.Runtime.InteropServices
Imports Mono.Data.Sqlite

<ProgId("ADODB.Connection")>
Public Class Connection
    Friend Database As SqliteConnection

    ''' <summary>Opens the file named by the connection string's "data source", an error when it is missing; the provider and the other keys are not needed by SQLite.</summary>
    Public Sub Open(ConnectionString As String)
        Dim keys As New Data.Common.DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
        Database = New SqliteConnection("Data Source=" & CStr(keys("data source")) & ";FailIfMissing=True")
        Database.Open()
    End Sub

    Public Sub Close()
        Database.Close()
    End Sub
End Class

<ProgId("ADODB.Recordset")>
Public Class Recordset
    Private ReadOnly Rows As New Data.DataTable

    ''' <summary>Runs the SQL on the open connection; the cursor and lock types make no difference here.</summary>
    Public Sub Open(Source As String, ActiveConnection As Connection, Optional CursorType As Object = Nothing, Optional LockType As Object = Nothing)
        Using command As New SqliteCommand(Source, ActiveConnection.Database), reader = command.ExecuteReader()
            Rows.Load(reader)
        End Using
    End Sub

    ''' <summary>The named field of the current (first) row; an error when there is no row, as at EOF.</summary>
    Public ReadOnly Property Fields(Index As String) As Field
        Get
            Return New Field With {.Value = Rows.Rows(0)(Index)}
        End Get
    End Property

    Public Sub Close()
        Rows.Clear()
    End Sub
End Class

Public Class Field
    Public Property Value As Object
End Class
