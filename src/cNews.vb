''' <summary>
''' The window CheckForNews writes the vendor's news items into.
''' </summary>
Public Class cNews
    Inherits Form

    Public WithEvents txtNews As New RichTextBox

    Public Sub New()
        Text = "News"
        ClientSize = New Size(480, 360)
        txtNews.Dock = DockStyle.Fill
        txtNews.ReadOnly = True
        txtNews.BackColor = SystemColors.Window
        Controls.Add(txtNews)
    End Sub
End Class
