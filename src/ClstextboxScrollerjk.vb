''' <summary>
''' Rolls the marquee text up through a RichTextBox one line at each tick of t. At the last line,
''' which repeats the first entry, t stops and tt, after a short hold, brings the view back to the
''' top and starts t again. The caret is moved rather than Windows messages sent, so it also
''' scrolls under Mono.
''' </summary>
Public Class ClstextboxScrollerjk
    Public WithEvents t As New System.Windows.Forms.Timer With {.Interval = 2000}
    Public WithEvents tt As New System.Windows.Forms.Timer With {.Interval = 3000}
    Private box As RichTextBox
    Private currentLine As Integer

    Public Sub Main(ByVal box As RichTextBox)
        Me.box = box
        ShowLine(0)
        t.Enabled = True
    End Sub

    Public Sub DetachFromRichTextBox()
        t.Enabled = False
        tt.Enabled = False
        box = Nothing
    End Sub

    ' The caret goes to the end first, so that ScrollToCaret brings the line up to the top rather
    ' than only into view.
    Private Sub ShowLine(ByVal line As Integer)
        currentLine = line
        box.SelectionStart = box.TextLength
        box.ScrollToCaret()
        box.SelectionStart = box.GetFirstCharIndexFromLine(line)
        box.ScrollToCaret()
    End Sub

    Private Sub t_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles t.Tick
        If box Is Nothing OrElse box.IsDisposed Then
            t.Enabled = False
            Return
        End If
        If currentLine + 1 < box.Lines.Length Then ShowLine(currentLine + 1)
        If currentLine + 1 >= box.Lines.Length Then
            t.Enabled = False
            tt.Enabled = True
        End If
    End Sub

    Private Sub tt_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tt.Tick
        tt.Enabled = False
        If box Is Nothing OrElse box.IsDisposed Then Return
        ShowLine(0)
        t.Enabled = True
    End Sub
End Class
