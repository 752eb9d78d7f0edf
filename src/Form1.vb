''' <summary>
''' On a button click, sets an ADODB connection string for a local Access file, passes it to a new
''' ExpiryMarquee, then calls its extract and refresh methods to fill RichTextBox1.
''' </summary>
Public Class Form1

    Private Sub btncheck_Click(sender As System.Object, e As System.EventArgs) Handles btncheck.Click
        G_Con = New ADODB.Connection
        G_Con.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;User ID=Admin;Data Source=C:\Work\DorlelioCollection\Utility\cyvaNix\bin\Debug\dorlelio124.accdb;Mode=Share Deny None;Jet OLEDB:System database="";Jet OLEDB:Registry Path="";Jet OLEDB:Database Password=<DatabasePassword>;"
        Dim t2 As New ExpiryMarquee

        t2.Main(G_Con.ConnectionString, "Programmer")
        t2.JK_extractExpMarqueeFile()
        t2.RefreshMarquee(RichTextBox1, False)
    End Sub
End Class
