' Stand-in for ADODB.Fields and ADODB.Field: the columns of a Recordset, found by index or by
' name (case-insensitive, as in ADO), and their values at the current row.
Public Class Fields
    Implements IEnumerable

    Private ReadOnly owner As Recordset

    Friend Sub New(ByVal owner As Recordset)
        Me.owner = owner
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return owner.Names.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Object) As Field
        Get
            Dim i As Integer = If(TypeOf index Is String, owner.Names.FindIndex(Function(n) String.Equals(n, CStr(index), StringComparison.OrdinalIgnoreCase)), CInt(index))
            ' A name or ordinal that is not found throws IndexOutOfRangeException in this stub,
            ' where ADO raises a COM error instead.
            If i < 0 OrElse i >= Count Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
            Return New Field(owner, i)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim all As New List(Of Field)
        For i As Integer = 0 To Count - 1
            all.Add(New Field(owner, i))
        Next
        Return all.GetEnumerator()
    End Function
End Class

Public Class Field
    Private ReadOnly owner As Recordset
    Private ReadOnly index As Integer

    Friend Sub New(ByVal owner As Recordset, ByVal index As Integer)
        Me.owner = owner
        Me.index = index
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return owner.Names(index)
        End Get
    End Property

    Public ReadOnly Property Value As Object
        Get
            If owner.BOF OrElse owner.EOF Then Throw New InvalidOperationException(Recordset.NoCurrentRecord)
            Return owner.Rows(owner.Position)(index)
        End Get
    End Property
End Class
