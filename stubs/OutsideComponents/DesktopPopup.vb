' Stand-in for DevelopedComponents.DesktopPopup, an outside desktop notification component that is
' not to be had here. Show() puts a small borderless, top-most window with the text at
' PopupLocation that closes by itself after Delay seconds, or when clicked.
Imports System.ComponentModel

Namespace DevelopedComponents.DesktopPopup

    Public Enum Position
        BottomRight
    End Enum

    Public Enum ColorScheme
        Red
        Yellow
        Green
    End Enum

    Public Class DesktopPopup
        Inherits Component

        Public Property Text As String = ""
        Public Property Delay As Integer = 8
        Public Property PopupLocation As Point
        Public Property PopupSize As Size = New Size(250, 90)
        Public Property Position As Position = Position.BottomRight
        Public Property Shadow As Boolean
        Public Property ColorScheme As ColorScheme = ColorScheme.Yellow

        Public Sub Show()
            Dim Popup As New Form With {.FormBorderStyle = FormBorderStyle.None, .TopMost = True, .ShowInTaskbar = False,
                .StartPosition = FormStartPosition.Manual, .Location = PopupLocation, .Size = PopupSize}
            Select Case ColorScheme
                Case ColorScheme.Red
                    Popup.BackColor = Color.MistyRose
                Case ColorScheme.Green
                    Popup.BackColor = Color.Honeydew
                Case Else
                    Popup.BackColor = Color.LightYellow
            End Select
            Dim Message As New Label With {.Text = Text, .Dock = DockStyle.Fill, .Padding = New Padding(8)}
            Popup.Controls.Add(Message)
            If Shadow Then
                Popup.Padding = New Padding(0, 0, 3, 3)
                Popup.Controls.Add(New Panel With {.BackColor = Color.DimGray, .Dock = DockStyle.Right, .Width = 3})
                Popup.Controls.Add(New Panel With {.BackColor = Color.DimGray, .Dock = DockStyle.Bottom, .Height = 3})
            End If
            Dim CloseTimer As New Timer With {.Interval = Math.Max(1, Delay) * 1000}
            AddHandler CloseTimer.Tick, Sub() Popup.Close()
            AddHandler Message.Click, Sub() Popup.Close()
            AddHandler Popup.FormClosed, Sub() CloseTimer.Dispose()
            Popup.Show()
            CloseTimer.Start()
        End Sub

    End Class

End Namespace
