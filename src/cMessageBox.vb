<Flags()> Public Enum Buttons
    YesNo = &H4
End Enum

<Flags()> Public Enum Style
    Information = &H40
End Enum

Public Enum Results
    NoButton
    Yes
    No
End Enum

''' <summary>
''' A message window that does not block: Display shows it and returns at once, and Results reads
''' NoButton until one of its buttons is clicked.
''' </summary>
Public Class cMessageBox
    Inherits Form

    Public Results As Results = Results.NoButton

    ''' <summary>
    ''' Flags combines Buttons and Style values with Or. Options is accepted as callers pass it and
    ''' has no effect.
    ''' </summary>
    Public Sub Display(ByVal Text As String, ByVal Options As Integer, ByVal Caption As String, ByVal Flags As Integer)
        Me.Text = Caption
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(420, 130)

        If (Flags And Style.Information) <> 0 Then
            Controls.Add(New PictureBox With {.Image = SystemIcons.Information.ToBitmap(), .Location = New Point(12, 12), .Size = New Size(32, 32)})
        End If
        Controls.Add(New Label With {.Text = Text, .Location = New Point(56, 12), .Size = New Size(352, 72)})

        If (Flags And Buttons.YesNo) <> 0 Then
            AddButton("&Yes", Results.Yes, 240)
            AddButton("&No", Results.No, 330)
        End If

        Show()
    End Sub

    Private Sub AddButton(ByVal Caption As String, ByVal Answer As Results, ByVal Left As Integer)
        Dim NewButton As New Button With {.Text = Caption, .Name = "btn" & Answer.ToString(), .Location = New Point(Left, 94), .Size = New Size(78, 26)}
        AddHandler NewButton.Click, Sub()
                                        Results = Answer
                                        Close()
                                    End Sub
        Controls.Add(NewButton)
    End Sub
End Class
