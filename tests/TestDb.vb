Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A new SQLite file made from src/schema.sql, holding the parameter and company rows that every
''' job reads; each test inserts its own rows with parameterised SQL.
''' </summary>
Public Class TestDb
    Public ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "cyvaNix-" & Guid.NewGuid().ToString("N") & ".db")
    Public Const CompanyLine As String = "Demo Traders,12 Market Road,Civil Lines,Nagpur."

    Public Sub New(Optional ByVal scrolldata As Integer = 1)
        Environment.SetEnvironmentVariable("ADODB_DATA_SOURCE", Nothing)
        Run(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        Run("INSERT INTO parameter VALUES (1, 5, ?, 90, 30, 4)", scrolldata)
        Run("INSERT INTO company VALUES ('Demo Traders', '12 Market Road', 'Civil Lines', 'Nagpur', ?, ?, 'DT')", Day(-60), Day(300))
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            Return "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Path & ";Jet OLEDB:Database Password=x;"
        End Get
    End Property

    Public Shared Function Day(ByVal offset As Integer) As String
        Return Date.Today.AddDays(offset).ToString("yyyy-MM-dd")
    End Function

    Public Sub Run(ByVal sql As String, ParamArray values() As Object)
        Using con As New SqliteConnection("Data Source=" & Path), cmd As SqliteCommand = con.CreateCommand()
            con.Open()
            cmd.CommandText = sql
            For Each value As Object In values
                cmd.Parameters.Add(New SqliteParameter With {.Value = value})
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs the marquee as Form1 does and returns the text written to jkpath.</summary>
    Public Function Build(ByVal marquee As ExpiryMarquee, Optional ByVal loginOperator As String = "Programmer") As String
        marquee.Main(ConnectionString, loginOperator)
        Assert.True(marquee.JK_extractExpMarqueeFile())
        Return IO.File.ReadAllText(jkpath)
    End Function

    ''' <summary>Opens G_Con on this file, as the builders do before the module's calculations.</summary>
    Public Function OpenGlobalConnection() As ADODB.Connection
        jkconStr = ConnectionString
        G_Con = New ADODB.Connection
        G_Con.ConnectionString = ConnectionString
        G_Con.Open()
        Return G_Con
    End Function
End Class
