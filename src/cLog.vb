''' <summary>
''' Keeps an activity log in fMain.lstLog and mirrors it to Log.txt in the application folder. Each
''' row has a time stamp column and a text column, and its Tag holds the color code; each saved line
''' has the form "time|text|color". StatusLog queues writers through blnBusy and passes each entry
''' to DoStatusLog, which rewrites the file through SaveLog after each live entry. LoadLog trims the
''' file, then replays its lines through StatusLog with Loading set, so saved stamps are kept.
''' CopyToClipboard and ShowInNotepad reformat the saved file for reading.
''' </summary>
Public Class cLog
    Public Const colorNormal As Integer = 1
    Public Const colorInformation As Integer = 2
    Public Const colorWarning As Integer = 3
    Public Const colorHeader As Integer = 4
    Public Const colorWinner As Integer = 5

    ''' <summary>
    ''' True while LoadLog replays the file. DoStatusLog then takes the stamp from TimeStamp instead
    ''' of the clock and skips SaveLog, and StatusLog skips the list refresh.
    ''' </summary>
    Private Loading As Boolean
    ''' <summary>
    ''' Stamp parsed from the current Log.txt line during LoadLog, shown in place of a live time.
    ''' </summary>
    Private TimeStamp As String
    Private blnUpdate As Boolean

    ''' <summary>
    ''' Set while a row or the file is being written or read. Other entry points spin on it with
    ''' Application.DoEvents until it clears, so a call made from an event handler during that wait
    ''' cannot start a second write part-way through the first.
    ''' </summary>
    Private blnBusy As Boolean

    
    ReadOnly Property Busy() As Boolean
        Get
            Return blnBusy
        End Get
    End Property

    Public Sub BeginUpdate()
        blnUpdate = False
    End Sub


    Public Sub EndUpdate()
        blnUpdate = True
    End Sub


    'returns List index of text to add to
    Public Function StatusLog(ByVal text As String, ByVal MyColor As Integer, Optional ByVal ListIndex As Integer = -1) As Integer
        ' Waits for any write already in progress before taking the flag. Pass ListIndex -1 to add
        ' a row, or a value returned earlier to change that row. For example, r =
        ' StatusLog("Checking...", colorNormal) followed by StatusLog(" done", colorNormal, r)
        ' leaves that row reading "Checking... done".
        Do
            Application.DoEvents()
        Loop While blnBusy
        blnBusy = True
        StatusLog = DoStatusLog(text, MyColor, ListIndex)
        blnBusy = False

        ' Skipped while loading because LoadLog holds the list in BeginUpdate and redraws it once
        ' at EndUpdate.
        If Not Loading Then fMain.lstLog.Refresh()
    End Function

    ''' <summary>
    ''' Does the work for StatusLog without waiting on or setting blnBusy, and returns the index of
    ''' the row written, which StatusLog passes back.
    ''' </summary>
    Public Function DoStatusLog(ByVal text As String, ByVal MyColor As Integer, Optional ByVal ListIndex As Integer = -1) As Integer
        Dim timeVal As String
        Dim lstItem As ListViewItem

        ' For a new row, the stamp column is left empty for blank text so BlankLine can recognise
        ' a separator row. Turning off UseItemStyleForSubItems lets the stamp stay gray while the
        ' text column gets its own color.
        If ListIndex = -1 Then
            If Loading Then
                If text = "" Then
                    lstItem = fMain.lstLog.Items.Add("")
                Else
                    lstItem = fMain.lstLog.Items.Add(TimeStamp)
                End If
                lstItem.UseItemStyleForSubItems = False
                lstItem.SubItems.Item(0).ForeColor = Color.Gray
            Else
                ' Gives a month-day prefix followed by a lower-cased 12-hour time such as "3:07:09
                ' pm". Only the time part is lower-cased, because the month is prepended
                ' afterwards.
                timeVal = Format(Now, "h:mm:ss tt")
                timeVal = timeVal.ToLower()
                timeVal = Format(Now, "MMM-dd") & " " & timeVal
                If text = "" Then
                    lstItem = fMain.lstLog.Items.Add("")
                Else
                    lstItem = fMain.lstLog.Items.Add(timeVal)
                End If
                lstItem.UseItemStyleForSubItems = False
                lstItem.SubItems.Item(0).ForeColor = Color.Gray
            End If
            lstItem.SubItems.Add(text)
            ' Rows are only ever appended, so the new row is the last one.
            ListIndex = fMain.lstLog.Items.Count - 1
        Else
            ' For an existing row, a leading "#" replaces the text with the rest of the string,
            ' and anything else is appended. Only the append path clamps an index past the end to
            ' the last row; the replace path uses ListIndex as given.
            If Microsoft.VisualBasic.Left(text, 1) = "#" Then
                fMain.lstLog.Items.Item(ListIndex).SubItems.Item(1).Text = Mid(text, 2)
            Else
                If ListIndex > fMain.lstLog.Items.Count - 1 Then
                    ListIndex = fMain.lstLog.Items.Count - 1
                End If
                fMain.lstLog.Items.Item(ListIndex).SubItems.Item(1).Text = fMain.lstLog.Items.Item(ListIndex).SubItems.Item(1).Text & text
            End If
        End If

        ' Codes 1 to 5 set the text color. Any other code leaves the color unchanged but is still
        ' stored in Tag and saved.
        Select Case MyColor
            Case colorNormal
                fMain.lstLog.Items.Item(ListIndex).SubItems.Item(1).ForeColor = Color.Black
            Case colorInformation
                fMain.lstLog.Items.Item(ListIndex).SubItems.Item(1).ForeColor = Color.Blue
            Case colorWarning
                fMain.lstLog.Items.Item(ListIndex).SubItems.Item(1).ForeColor = Color.Red
            Case colorHeader
                fMain.lstLog.Items.Item(ListIndex).SubItems.Item(1).ForeColor = Color.Navy
            Case colorWinner
                fMain.lstLog.Items.Item(ListIndex).SubItems.Item(1).ForeColor = Color.Green
        End Select

        ' Tag carries the color code so SaveLog can write it as the third field and LoadLog can
        ' restore it.
        fMain.lstLog.Items.Item(ListIndex).Tag = MyColor.ToString()

        ' Scrolls to the newest row even when an earlier row was the one changed.
        fMain.lstLog.EnsureVisible((fMain.lstLog.Items.Count - 1))


        ' Each live entry rewrites the whole file, so Log.txt follows the list after every change.
        If Not Loading Then
            SaveLog()
        End If

        Return (ListIndex)
    End Function

    ''' <summary>
    ''' Rewrites Log.txt from the list, one "stamp|text|colorcode" line per row; FileMode.Create
    ''' truncates the old content. It does nothing for an empty list, so emptying the list alone
    ''' leaves the old file in place. Errors are caught and the stream disposed.
    ''' </summary>
    Public Sub SaveLog()
        Dim Value As Integer
        Dim txtFile As System.IO.StreamWriter
        Dim binFile As System.IO.FileStream

        Try
            If fMain.lstLog.Items.Count = 0 Then
                Exit Sub
            End If
            blnBusy = True
            binFile = New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "Log.txt", IO.FileMode.Create, IO.FileAccess.Write)
            txtFile = New System.IO.StreamWriter(binFile)
            For Value = 0 To fMain.lstLog.Items.Count - 1
                txtFile.WriteLine(fMain.lstLog.Items.Item(Value).SubItems.Item(0).Text & "|" & _
                    fMain.lstLog.Items.Item(Value).SubItems.Item(1).Text & "|" & fMain.lstLog.Items.Item(Value).Tag)
            Next

            blnBusy = False
            txtFile.Close()
            binFile.Close()
        Catch e As Exception
            Try
                If binFile IsNot Nothing Then binFile.Dispose()
            Catch
            End Try
        End Try
    End Sub


    Private Sub TrimLog()
        Dim CurLine As Integer
        Dim iMax As Integer
        Dim Reader As System.IO.StreamReader
        Dim Line As String
        Dim Reader2 As System.IO.StreamReader
        Dim Writer As System.IO.StreamWriter

        If Not System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "Log.txt") Then
            Exit Sub
        End If

        Reader = System.IO.File.OpenText(System.AppDomain.CurrentDomain.BaseDirectory & "Log.txt")
        Line = Reader.ReadToEnd()
        Reader.Close()
        ' The upper bound of the split on LF equals the number of line feeds, which is the line
        ' count because each saved line ends with a newline.
        iMax = Line.Split(Chr(10)).GetUpperBound(0)

        If iMax > 30000 Then
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "Log.tmp") Then
                System.IO.File.Delete(System.AppDomain.CurrentDomain.BaseDirectory & "Log.tmp")
            End If
            System.IO.File.Move(System.AppDomain.CurrentDomain.BaseDirectory & "Log.txt", System.AppDomain.CurrentDomain.BaseDirectory & "Log.tmp")
            Reader2 = System.IO.File.OpenText(System.AppDomain.CurrentDomain.BaseDirectory & "Log.tmp")
            Writer = System.IO.File.AppendText(System.AppDomain.CurrentDomain.BaseDirectory & "Log.txt")
            Do While Reader2.Peek() > -1
                Line = Reader2.ReadLine()
                CurLine = CurLine + 1
                If CurLine > iMax - 25000 Then
                    Writer.WriteLine(Line)
                End If
            Loop
            Reader2.Close()
            Writer.Close()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the list from Log.txt; with no file it only writes the start-up header.
    ''' </summary>
    Public Sub LoadLog()
        Dim Line As String
        Dim Reader As System.IO.StreamReader
        Dim PosData As Integer
        Dim MyData As String
        Dim MyColor As Integer

        TrimLog()

        fMain.lstLog.Items.Clear()

        If Not New System.IO.FileInfo(System.AppDomain.CurrentDomain.BaseDirectory & "Log.txt").Exists Then
            Started()
            Exit Sub
        End If

        Reader = System.IO.File.OpenText(System.AppDomain.CurrentDomain.BaseDirectory & "Log.txt")

        ' Loading makes DoStatusLog use each line's saved stamp and skip SaveLog, so replaying
        ' does not rewrite the file line by line.
        Loading = True
        fMain.lstLog.BeginUpdate()
        Do While Reader.Peek() > -1
            Line = Reader.ReadLine()
            ' The first "|" ends the stamp and the last "|" starts the color code, so message text
            ' containing "|" survives a save and load. Lines lacking either separator are skipped,
            ' and a non-numeric code gives Val 0, which sets no color.
            PosData = InStr(1, Line, "|")
            If PosData > 0 Then 'has to have timestamp
                TimeStamp = Microsoft.VisualBasic.Left(Line, PosData - 1)
                Line = Mid(Line, PosData + 1)
                PosData = InStrRev(Line, "|")
                If PosData > 0 Then
                    MyData = Microsoft.VisualBasic.Left(Line, PosData - 1)
                    MyColor = CInt(Val(Mid(Line, PosData + 1)))
                    StatusLog(MyData, MyColor)
                End If
            End If
        Loop
        fMain.lstLog.EndUpdate()
        Reader.Close()
        ' Started clears Loading before logging the header, so the header gets a live stamp and
        ' its SaveLog rewrites the file from the reloaded rows.
        Started()
        Loading = False
    End Sub


    ''' <summary>
    ''' Adds an empty separator row unless the last row already is one, recognised by its empty
    ''' stamp column. It needs at least one row, which Started checks first.
    ''' </summary>
    Public Sub BlankLine()
        If fMain.lstLog.Items.Item(fMain.lstLog.Items.Count - 1).Text <> "" Then
            Log.StatusLog("", colorNormal)
        End If
    End Sub

    ''' <summary>
    ''' Separates this session from earlier rows, then logs the version header in navy.
    ''' </summary>
    Public Sub Started()
        If fMain.lstLog.Items.Count > 0 Then
            BlankLine()
        End If

        Loading = False
        Log.StatusLog("JustDeals " & ProgramVer & " has started.", colorHeader)
    End Sub


    ''' <summary>
    ''' Deletes Log.txt explicitly because SaveLog ignores an empty list and would leave the old
    ''' file. The new header then recreates the file.
    ''' </summary>
    Public Sub Clear()
        Do
            Application.DoEvents()
        Loop While blnBusy
        If New System.IO.FileInfo(System.AppDomain.CurrentDomain.BaseDirectory & "Log.txt").Exists Then
            System.IO.File.Delete(System.AppDomain.CurrentDomain.BaseDirectory & "Log.txt")
        End If
        fMain.lstLog.Items.Clear()
        Started()
    End Sub

    ''' <summary>
    ''' Copies the saved file rather than the list, so the text matches the last successful SaveLog.
    ''' </summary>
    Public Sub CopyToClipboard()
        Dim data As DataObject
        Dim WholeFile As String
        Dim Reader As System.IO.StreamReader

        data = New DataObject()

        If fMain.lstLog.Items.Count = 0 Then
            Exit Sub
        End If

        Do
            Application.DoEvents()
        Loop While blnBusy
        blnBusy = True

        Try
            Reader = System.IO.File.OpenText(System.AppDomain.CurrentDomain.BaseDirectory & "Log.txt")
            WholeFile = Reader.ReadToEnd()
            Reader.Close()
            ' Removes the color field before turning the remaining separators into three spaces;
            ' replacing "|" first would leave the code on each line. For example, "stamp|Found
            ' 4|2" becomes "stamp   Found 4". Codes outside 1 to 5 remain as trailing text.
            WholeFile = Replace(WholeFile, "|1" & Environment.NewLine, Environment.NewLine)
            WholeFile = Replace(WholeFile, "|2" & Environment.NewLine, Environment.NewLine)
            WholeFile = Replace(WholeFile, "|3" & Environment.NewLine, Environment.NewLine)
            WholeFile = Replace(WholeFile, "|4" & Environment.NewLine, Environment.NewLine)
            WholeFile = Replace(WholeFile, "|5" & Environment.NewLine, Environment.NewLine)
            WholeFile = Replace(WholeFile, "|", "   ")

            data.SetData(DataFormats.Text, WholeFile)
            Clipboard.SetDataObject(data)
        Finally
            blnBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Writes the same readable form as CopyToClipboard to ShowLog.txt, then passes that path to
    ''' RunProgram after blnBusy is released.
    ''' </summary>
    Public Sub ShowInNotepad()
        Dim WholeFile As String
        Dim Reader As System.IO.StreamReader
        Dim objWriter As System.IO.StreamWriter
        Dim binFile As System.IO.FileStream

        If fMain.lstLog.Items.Count = 0 Then
            Exit Sub
        End If

        Do
            Application.DoEvents()
        Loop While blnBusy
        blnBusy = True

        Try
            Reader = System.IO.File.OpenText(System.AppDomain.CurrentDomain.BaseDirectory & "Log.txt")
            WholeFile = Reader.ReadToEnd()
            Reader.Close()
            WholeFile = Replace(WholeFile, "|1" & Environment.NewLine, Environment.NewLine)
            WholeFile = Replace(WholeFile, "|2" & Environment.NewLine, Environment.NewLine)
            WholeFile = Replace(WholeFile, "|3" & Environment.NewLine, Environment.NewLine)
            WholeFile = Replace(WholeFile, "|4" & Environment.NewLine, Environment.NewLine)
            WholeFile = Replace(WholeFile, "|5" & Environment.NewLine, Environment.NewLine)
            WholeFile = Replace(WholeFile, "|", "   ")

            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "ShowLog.txt") Then
                System.IO.File.Delete(System.AppDomain.CurrentDomain.BaseDirectory & "ShowLog.txt")
            End If
            binFile = New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "ShowLog.txt", IO.FileMode.Create, IO.FileAccess.Write)
            objWriter = New System.IO.StreamWriter(binFile)

            objWriter.WriteLine(WholeFile)
            objWriter.Close()
            binFile.Close()
        Finally
            blnBusy = False
        End Try

        Call RunProgram(System.AppDomain.CurrentDomain.BaseDirectory & "ShowLog.txt")
    End Sub

End Class
