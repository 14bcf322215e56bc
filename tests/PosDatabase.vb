Imports System.IO

''' <summary>
''' A database of its own for one test, made from src/Schema.sql on the server that POS_TEST_DB
''' names (by default the private server that run-tests.sh starts), and dropped afterwards.
''' </summary>
Public Class PosDatabase
    Implements IDisposable

    Public ReadOnly Cnn As MySqlConnection
    Public ReadOnly DbUtil As New CDBUtil
    ''' <summary>
    ''' The name is t_ plus 20 hex digits of a new GUID. The N format has no dashes, so the name
    ''' goes unquoted into CREATE and DROP DATABASE, and tests running side by side get distinct
    ''' databases.
    ''' </summary>
    Private ReadOnly name As String = "t_" & Guid.NewGuid().ToString("N").Substring(0, 20)

    Public Shared Function ServerConnectionString() As String
        Dim setting As String = Environment.GetEnvironmentVariable("POS_TEST_DB")
        If String.IsNullOrEmpty(setting) Then
            Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            ' Climbs from the test binaries' folder toward the root, stopping at the first folder
            ' that holds .mariadb/port. Past the root, dir becomes Nothing.
            Do Until dir Is Nothing OrElse File.Exists(Path.Combine(dir.FullName, ".mariadb", "port"))
                dir = dir.Parent
            Loop
            If dir Is Nothing Then Throw New InvalidOperationException("Set POS_TEST_DB or start the server with run-tests.sh")
            setting = "server=127.0.0.1;port=" & File.ReadAllText(Path.Combine(dir.FullName, ".mariadb", "port")).Trim() & ";user id=root;password=;"
        End If
        ' Trailing semicolons are trimmed first, so a setting with or without one gives a single
        ' separator. The result always ends in a semicolon, so database= can be appended.
        Return setting.TrimEnd(";"c) & ";SslMode=None;"
    End Function

    Public Sub New()
        Using admin As New MySqlConnection(ServerConnectionString())
            admin.Open()
            Using cmd As New MySqlCommand("CREATE DATABASE " & name, admin)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' A second connection names the new database in its string, so every later statement on
        ' Cnn runs inside it.
        Cnn = New MySqlConnection(ServerConnectionString() & "database=" & name & ";")
        Cnn.Open()
        ' Schema.sql is read from the output folder, so it has to be copied next to the test
        ' binaries.
        Exec(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")))
    End Sub

    Public Sub Exec(ByVal sql As String)
        DbUtil.sqlExecute(sql, Cnn)
    End Sub

    Public Function Rows(ByVal sql As String) As DataTable
        Return DbUtil.List(sql, Cnn)
    End Function

    Public Function Scalar(ByVal sql As String) As Object
        Dim dt As DataTable = Rows(sql)
        ' An empty result gives Nothing. Count never hits this case, because COUNT(*) without
        ' grouping returns one row.
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)(0)
    End Function

    Public Function Count(ByVal table As String, Optional ByVal where As String = "1 = 1") As Integer
        Return CInt(Scalar("Select Count(*) From " & table & " Where " & where))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The drop runs on Cnn before Cnn is disposed. Since each test holds the database in
        ' Using, the drop also runs when an assertion fails.
        Using cmd As New MySqlCommand("DROP DATABASE " & name, Cnn)
            cmd.ExecuteNonQuery()
        End Using
        Cnn.Dispose()
    End Sub

End Class
