''' <summary>
''' A panel that repaints without flicker, redraws fully on resize, and never takes keyboard focus.
''' </summary>
Public Class MarqueeDisplayPanel
    
    Inherits Panel

    
    Public Sub New()
        MyBase.New()
        
        ' Painting into an off-screen buffer first prevents flicker on frequent redraws.
        Me.DoubleBuffered = True
        Me.ResizeRedraw = True
        Me.Margin = Padding.Empty
        TabStop = False
    End Sub
End Class
