''' <summary>
''' The sounds list kept through cXMLSounds and its typed DataSet.
''' </summary>
Public Class SoundsTests

    <Fact>
    Public Sub SoundsAreAddedFoundAndRemovedThroughTheFile()
        ' A new GUID name per run means no earlier run wrote this file, so the zero count checked
        ' next comes from an empty list.
        Dim FileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        Dim Sounds As New cXMLSounds
        Sounds.Open(FileName)
        Assert.Equal(0, Sounds.RecordCount())
        Sounds.NewRecord("Name", "Chime")
        Sounds.SetField("Filename", "chime.wav")
        Sounds.Update()
        Sounds.NewRecord("Name", "Bell")
        Sounds.SetField("Filename", "bell.wav")
        Sounds.Update()

        ' A second instance reading the same path shows that both Update calls reached the file.
        Sounds = New cXMLSounds
        Sounds.Open(FileName)
        Assert.Equal(2, Sounds.RecordCount())
        Assert.True(Sounds.Seek("Name", "Chime"))
        Assert.Equal("chime.wav", Sounds.GetField("Filename"))
        Sounds.Remove("Name", "Chime")

        ' Reopening the path checks that Remove wrote its change back to the file.
        Sounds.Open(FileName)
        Assert.False(Sounds.Seek("Name", "Chime"))
        Assert.True(Sounds.Seek("Name", "Bell"))
    End Sub

End Class
