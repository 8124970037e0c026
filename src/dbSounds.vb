''' <summary>
''' The sounds listed for notices: one table, Sounds, of Name and Filename (a file of the Sounds
''' folder, as Settings.NotifySoundFilename names one).
''' </summary>
Public Class dbSounds
    Inherits DataSet

    Public Sub New()
        MyBase.New("dbSounds")
        Dim Sounds As New DataTable("Sounds")
        Sounds.Columns.Add("Name", GetType(String))
        Sounds.Columns.Add("Filename", GetType(String))
        Tables.Add(Sounds)
    End Sub
End Class
