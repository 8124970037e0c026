' Shows a desktop popup on the main form with the given text, color scheme and display time,
' unless the first row of the Settings table turns desktop alerts off. Color codes 1 to 3 pick
' red, yellow or green; any other value leaves the popup's current color scheme.
Imports System.Drawing

Imports System.Windows.Forms
Imports DevelopedComponents.DesktopPopup

Public Class cAlert

    Public Const alertRed = 1
    Public alertYellow As Integer = 2
    Public alertGreen As Integer = 3

    Public Sub ShowAlert(ByVal Text As String, ByVal Color As Integer, Optional ByVal Delay As Integer = 8000)
        If Databases.JustDealsDataset.Tables("Settings").Rows(0)("UseDesktopAlerts") = False Then Exit Sub

        fMain.DesktopPopup.Text = Text
        ' Delay arrives in milliseconds and is turned into whole seconds: the default 8000 gives
        ' 8, and 2500 gives 2 because CInt rounds halves to even.
        fMain.DesktopPopup.Delay = CInt(Delay / 1000)
        ' Places the popup 10 pixels in from the right and bottom edges of the working area.
        fMain.DesktopPopup.PopupLocation = New Point(SystemInformation.WorkingArea.Width - fMain.DesktopPopup.PopupSize.Width - 10, SystemInformation.WorkingArea.Height - fMain.DesktopPopup.PopupSize.Height - 10)
        fMain.DesktopPopup.Position = Position.BottomRight

        If DetectOS.RunningXPorNewer Then fMain.DesktopPopup.Shadow = True ' display a shadow left and bottom of the popup

        Select Case Color
            Case alertRed
                fMain.DesktopPopup.ColorScheme = ColorScheme.Red
            Case alertYellow
                fMain.DesktopPopup.ColorScheme = ColorScheme.Yellow
            Case alertGreen
                fMain.DesktopPopup.ColorScheme = ColorScheme.Green
        End Select


        fMain.DesktopPopup.Show()
    End Sub
End Class
