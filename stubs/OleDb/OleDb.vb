' Stand-in for the Jet OLE DB provider (Provider=Microsoft.Jet.OLEDB.4.0), which Mono does not
' implement. It holds only the members that DiMoN calls and hands the work on to SQLite: Open
' reads the file named by "Data Source", for this stand-in a plain text file of SQL statements,
' into an in-memory database, where the program's own queries then run unchanged. Their ?
' parameters are bound in order, and a Date parameter is passed as 'yyyy-MM-dd' text, the form in
' which the files keep Datum.
Imports System.Globalization
Imports System.IO
Imports Mono.Data.Sqlite

Public Class OleDbConnection
    Implements IDisposable
    Friend ReadOnly Sqlite As New SqliteConnection("Data Source=:memory:")

    Public Sub New(ByVal strConnect As String)
        DataSource = strConnect.Substring(strConnect.IndexOf("Data Source=") + 12)
    End Sub

    Public ReadOnly Property DataSource As String

    Public Sub Open()
        If Not File.Exists(DataSource) Then Throw New OleDbException("Die Datei '" & DataSource & "' wurde nicht gefunden.")
        Sqlite.Open()
        ' Each statement, ending with ';' at the end of a line, runs on its own: handed the whole
        ' file, SQLite would take each statement from the rest of the text, in a time that grows
        ' with the square of the file's size.
        Dim strStatement As String = ""
        For Each strLine As String In File.ReadLines(DataSource)
            strStatement &= strLine & vbLf
            If Not strLine.TrimEnd().EndsWith(";") Then Continue For
            Using cmdLoad As New SqliteCommand(strStatement, Sqlite)
                cmdLoad.ExecuteNonQuery()
            End Using
            strStatement = ""
        Next
    End Sub

    Public Sub Close()
        Sqlite.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sqlite.Dispose()
    End Sub
End Class

Public Class OleDbCommand
    Implements IDisposable
    Private ReadOnly con As OleDbConnection

    Public Sub New(ByVal strCommand As String, ByVal connection As OleDbConnection)
        CommandText = strCommand
        con = connection
    End Sub

    Public Property CommandText As String
    Public ReadOnly Property Parameters As New OleDbParameterCollection

    Public Function ExecuteScalar() As Object
        Using cmdSqlite As SqliteCommand = toSqlite()
            Return cmdSqlite.ExecuteScalar()
        End Using
    End Function

    Public Function ExecuteReader() As OleDbDataReader
        Return New OleDbDataReader(toSqlite().ExecuteReader())
    End Function

    Private Function toSqlite() As SqliteCommand
        Dim cmdSqlite As New SqliteCommand(CommandText, con.Sqlite)
        For Each par As OleDbParameter In Parameters
            If par.OleDbType = OleDbType.Date Then
                cmdSqlite.Parameters.Add(New SqliteParameter With {.Value = CDate(par.Value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)})
            Else
                cmdSqlite.Parameters.Add(New SqliteParameter With {.Value = par.Value})
            End If
        Next
        Return cmdSqlite
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Enum OleDbType
    [Date]
End Enum

Public Class OleDbParameter
    Friend OleDbType As OleDbType
    Public Value As Object
End Class

Public Class OleDbParameterCollection
    Inherits List(Of OleDbParameter)

    Public Overloads Function Add(ByVal strName As String, ByVal dbType As OleDbType) As OleDbParameter
        Add(New OleDbParameter With {.OleDbType = dbType})
        Return Item(Count - 1)
    End Function
End Class

Public Class OleDbDataReader
    Private ReadOnly rdSqlite As SqliteDataReader

    Friend Sub New(ByVal reader As SqliteDataReader)
        rdSqlite = reader
    End Sub

    Public Function Read() As Boolean
        Return rdSqlite.Read()
    End Function

    Public Function GetDateTime(ByVal i As Integer) As Date
        Return Date.ParseExact(CStr(rdSqlite.GetValue(i)), "yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

    Public Sub Close()
        rdSqlite.Close()
    End Sub
End Class

Public Class OleDbException
    Inherits Exception

    Public Sub New(ByVal strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class
