' Stand-in for ADODB.Recordset: Open reads every row of the query at once, as a static cursor
' does, so RecordCount is the number of rows and BOF and EOF are both True when there are none.
Imports Mono.Data.Sqlite

Public Class Recordset
    Friend Names As List(Of String)
    Friend Rows As List(Of Object())
    Friend Position As Integer
    Friend Const NoCurrentRecord As String = "Either BOF or EOF is True, or the current record has been deleted."

    Public ReadOnly Property State As Integer
        Get
            Return If(Rows Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
        End Get
    End Property

    ''' <summary>
    ''' cursorType and lockType are ignored in this stub, where ADO opens the cursor and lock they
    ''' name; ADO's own defaults are forward-only and read-only.
    ''' </summary>
    Public Sub Open(ByVal source As String, ByVal activeConnection As Connection, Optional ByVal cursorType As CursorTypeEnum = CursorTypeEnum.adOpenDynamic, Optional ByVal lockType As LockTypeEnum = LockTypeEnum.adLockUnspecified)
        Rows = Nothing
        Dim read As New List(Of Object())
        Using cmd As SqliteCommand = activeConnection.Command(source), reader As SqliteDataReader = cmd.ExecuteReader()
            Names = Enumerable.Range(0, reader.FieldCount).Select(AddressOf reader.GetName).ToList()
            While reader.Read()
                Dim row(reader.FieldCount - 1) As Object
                reader.GetValues(row)
                read.Add(row)
            End While
        End Using
        Position = 0
        Rows = read
    End Sub

    Public Sub Close()
        Rows = Nothing
    End Sub

    Public ReadOnly Property RecordCount As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    Public ReadOnly Property BOF As Boolean
        Get
            Return Rows.Count = 0
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            Return Position >= Rows.Count
        End Get
    End Property

    Public Sub MoveFirst()
        Position = 0
    End Sub

    Public Sub MoveNext()
        If EOF Then Throw New InvalidOperationException(NoCurrentRecord)
        Position += 1
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            If Rows Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Return New Fields(Me)
        End Get
    End Property
End Class
