' Stand-in for System.Data.OleDb, which Mono lacks (its constructor throws): hands the program's Jet
' statements to SQLite through Mono.Data.Sqlite. Data Source comes from the Jet connection string
' with its backslashes turned into slashes (a zero-byte .mdb is an empty SQLite database); a bare
' table name that starts with a digit, which SQLite would read as a number, is bracketed.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim oSource As Match = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase)
            Inner = New SqliteConnection("Data Source=" & oSource.Groups(1).Value.Trim().Replace("\", "/"))
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly oInner As SqliteCommand
        Public ReadOnly Property Parameters As OleDbParameterCollection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            oInner = New SqliteCommand(Regex.Replace(cmdText, "\b(FROM|TABLE|INTO)\s+([0-9]\w*)", "$1 [$2]", RegexOptions.IgnoreCase), connection.Inner)
            Parameters = New OleDbParameterCollection(oInner)
        End Sub

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Return New OleDbDataReader(oInner.ExecuteReader(behavior))
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return oInner.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            oInner.Dispose()
        End Sub
    End Class

    ''' <summary>Positional "?" parameters, in the order they are added.</summary>
    Public Class OleDbParameterCollection
        Private ReadOnly oCommand As SqliteCommand

        Friend Sub New(ByVal command As SqliteCommand)
            oCommand = command
        End Sub

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As SqliteParameter
            Dim oParameter As New SqliteParameter()
            oParameter.Value = value
            oCommand.Parameters.Add(oParameter)
            Return oParameter
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly oInner As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            oInner = reader
        End Sub

        Public Function Read() As Boolean
            Return oInner.Read()
        End Function

        Public Sub Close()
            oInner.Close()
        End Sub
    End Class

End Namespace
