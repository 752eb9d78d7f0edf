' Stand-in for ADODB.Connection with the Access provider: it opens the SQLite file that the
' connection string's Data Source names, or the one that ADODB_DATA_SOURCE names when it is set.
' Provider, password and the other Jet keys are ignored.
Imports Mono.Data.Sqlite

Public Class Connection
    Public Property ConnectionString As String = ""
    Friend Db As SqliteConnection

    Public ReadOnly Property State As Integer
        Get
            If Db IsNot Nothing AndAlso Db.State = Data.ConnectionState.Open Then Return ObjectStateEnum.adStateOpen
            Return ObjectStateEnum.adStateClosed
        End Get
    End Property

    Public Sub Open()
        Dim file As String = Environment.GetEnvironmentVariable("ADODB_DATA_SOURCE")
        If String.IsNullOrEmpty(file) Then
            For Each part As String In ConnectionString.Split(";"c)
                Dim pair() As String = part.Split(New Char() {"="c}, 2)
                If pair.Length = 2 AndAlso String.Equals(pair(0).Trim(), "Data Source", StringComparison.OrdinalIgnoreCase) Then file = pair(1).Trim()
            Next
        End If
        Db = New SqliteConnection("Data Source=" & file & ";FailIfMissing=True")
        Db.Open()
    End Sub

    Public Sub Close()
        If Db IsNot Nothing Then Db.Close()
    End Sub

    Public Sub Execute(ByVal sql As String)
        Using cmd As SqliteCommand = Command(sql)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' SQL goes to SQLite as it is, but for Jet's #MM-dd-yyyy# date literal, which becomes the
    ''' 'yyyy-MM-dd' text that DATE columns hold.
    ''' </summary>
    Friend Function Command(ByVal sql As String) As SqliteCommand
        Dim cmd As SqliteCommand = Db.CreateCommand()
        cmd.CommandText = Text.RegularExpressions.Regex.Replace(sql, "#(\d\d)-(\d\d)-(\d{4})#", "'$3-$1-$2'")
        Return cmd
    End Function
End Class
