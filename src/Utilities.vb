' Helpers for a Windows Forms program. They stripe and search list and tree views, build a tree
' from a tab-indented text file, and provide small string helpers for URLs, file names, HTML tags
' and plurals. They also run two online checks. CheckForUpdates downloads a "version:date" text
' and compares it with ProgramVer through IsNewVersionAvailable. It asks the user through a
' message box, opens a page through RunProgram, and on failure saves the downloaded text through
' SaveHTMLDebugFile. CheckForNews fills a news form's rich text box with downloaded stories that
' are newer than the LastNewsCheck setting.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Module Utilities

    ''' <summary>
    ''' Even indexes (0, 2, 4…) get the lightest system control colour and odd ones a pale blue, so
    ''' row 3 is blue.
    ''' </summary>
    Public Sub SetBackground(ByVal lstGrid As Windows.Forms.ListView)
        If lstGrid.Items.Count = 0 Then Exit Sub

        Dim j As Integer
        Dim c As Color

        For j = 0 To lstGrid.Items.Count - 1
            If j Mod 2 = 0 Then
                c = SystemColors.ControlLightLight
            Else
                c = Color.FromArgb(255, 237, 243, 254)
            End If
            lstGrid.Items.Item(j).BackColor = c
        Next
    End Sub
    ''' <summary>
    ''' Only the file name is returned, not the Logs folder path. The timestamp uses dots and a
    ''' 12-hour clock with AM/PM because colons are not allowed in Windows file names. The name is
    ''' returned even when writing fails, since the Catch swallows the error.
    ''' </summary>
    Public Function SaveHTMLDebugFile(ByVal filename As String, ByVal html As String) As String
        Dim fullPath As String = Format(Now, "yyyy MMM dd (hh.mm.ss tt)") & " " & filename & ".htm"

        Try
            html = Ebay.ConvertToAscii(html)
            ' The file goes in a Logs folder beside the executable, and FileMode.Create overwrites
            ' a file with the same name from the same second.
            Dim fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "Logs\" & fullPath, FileMode.Create, FileAccess.Write)
            Dim sw As New StreamWriter(fs)
            sw.Write(html)
            sw.Close()
            fs.Close()
        Catch ex As Exception

        End Try

        Return fullPath
    End Function
    ''' <summary>
    ''' Returns True only after a newer version has been reported to the user. It returns False
    ''' while the program is busy, when nothing newer exists, or when any step throws.
    ''' </summary>
    Public Function CheckForUpdates() As Boolean
        If Globals.BusyFlag Then Return False
        If Not modInternet.IsConnected Then Exit Function

        Dim html As String
        Dim dateError As String
        Dim days As Integer
        Dim colonLoc As Integer
        Dim date_ As String
        Dim version As String

        Try
            GUI.SetBusy(True)

            ' The reply is expected as "version:date". The text before the first colon must parse
            ' as a System.Version, and the rest must be a date that DateDiff accepts.
            html = modInternet.OpenURL("http://www.vendor.example/justdeals/currentversion2.txt", "")
            colonLoc = InStr(1, html, ":")  'checks for end of version
            If colonLoc = 0 Then GUI.SetBusy(False) : Exit Function

            version = Left(html, colonLoc - 1)
            date_ = Mid(html, colonLoc + 1)

            ' ProgramVer is the version treated as installed, so a newer value on the site
            ' only counts if it is above it.
            If IsNewVersionAvailable(version, ProgramVer) Then
                ' DateDiff with "d" counts calendar-day boundaries from the posted date to now, so
                ' a post made yesterday gives 1 and "1 day ago". A negative count matches no
                ' branch and leaves dateError empty.
                days = DateDiff("d", date_, Now)
                If days = 0 Then
                    dateError = "today"
                ElseIf days = 1 Then
                    dateError = "1 day ago"
                ElseIf days > 1 Then
                    dateError = days & " days ago"
                End If

                ' a new version is found
                Dim cb As New cMessageBox
                cb.Display("JustDeals has found that a new version, v" & version & ", has become available " & dateError & ".  Would you like to goto the web page for more details?", _
                4, "New Update Found", Buttons.YesNo Or Style.Information)
                ' DoEvents keeps pumping window messages until the box's Results moves off
                ' NoButton, so this method waits for the user's answer while the interface stays
                ' responsive.
                Do
                    Application.DoEvents()
                Loop Until cb.Results <> Results.NoButton
                If cb.Results = Results.Yes Then
                    RunProgram("http://www.vendor.example/justdeals/downloads.htm")
                End If
                GUI.SetBusy(False)
                Return True
            End If
            GUI.SetBusy(False)
            Return False
        Catch ex As Exception
            ' dateError is reused here to hold the debug file name, which the next log lines point
            ' to under Logs.
            dateError = SaveHTMLDebugFile("CheckForUpdates", html)
            Globals.Log.StatusLog("JustDeals was unable to check for new updates.", LogType.Warning, -1)
            Globals.Log.StatusLog("The reason has been saved at Logs\" & dateError, LogType.Warning, -1)
            Globals.Log.BlankLine()
            GUI.SetBusy(False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each listed character becomes "%" plus its hex code, so a space (32) becomes %20 and "&amp;"
    ''' (38) becomes %26. Every other character is appended unchanged.
    ''' </summary>
    Public Function URLEncode(ByVal s As String) As String
        'make sure the str/string does not have any of these characters in it
        Const sSpecialChars As String = "?% +/#*!^|~&"
        Dim c As String

        Dim i As Long
        For i = 1 To Len(s)
            c = Mid$(s, i, 1)
            If InStr(sSpecialChars, c) > 0 Then
                c = "%" + Hex$(Asc(c))
            End If
            URLEncode = URLEncode + c
        Next i
    End Function
    ''' <summary>
    ''' Returns the index of the first selected item. With nothing selected the loop ends and the
    ''' Integer default of 0 is returned.
    ''' </summary>
    Public Function GetListViewSelected(ByVal lv As ListView) As Integer
        Dim find As Integer

        For find = 0 To lv.Items.Count - 1
            If lv.Items(find).Selected Then Return find
        Next
    End Function
    ''' <summary>
    ''' Returns "s" for any count other than 1, so 0 and 2 both give "s". For 1 it returns Nothing,
    ''' which concatenates as empty text.
    ''' </summary>
    Public Function S(ByVal value As Integer) As String
        If value <> 1 Then Return "s"
    End Function
    ''' <summary>
    ''' The String is compared with the number 1, so VB converts it to a number first and "1" gives
    ''' "was".
    ''' </summary>
    Public Function WasWere(ByVal value As String) As String
        If value = 1 Then Return "was" Else Return "were"
    End Function
    ''' <summary>
    ''' The news text is split into stanzas. Each stanza has a date line, a header line and one or
    ''' more text lines, and ends with a "#" line. Stanzas repeat until a blank line or the end of
    ''' the text.
    ''' </summary>
    Public Sub CheckForNews()
        Dim i As Integer
        Dim hasNews As Boolean
        Dim html As String

        Dim fNews As New cNews
        html = modInternet.OpenURL("http://www.vendor.example/justdeals/news.txt", "")
        ' A reply of "none" means there is nothing to show.
        If html = "" Or html = "none" Then Exit Sub
        Dim lines() As String = Split(html, vbLf)

        fNews.txtNews.Clear()
        Do
            Dim date_ As Date = lines(i)
            i += 1
            ' Reaching the last array index before a stanza is complete ends the method without
            ' showing anything.
            If i = UBound(lines) Then Exit Sub
            Dim header As String = lines(i)

            i += 1
            If i = UBound(lines) Then Exit Sub

            Dim newStory As String
            Dim text As String = ""

            ' Collects text lines up to the closing "#", ending early if the text runs out.
            Do
                newStory = lines(i)
                i += 1
                If newStory <> "#" Then
                    text += newStory & vbNewLine
                    If i > UBound(lines) Then Exit Do
                End If
            Loop Until newStory = "#"

            ' Only stories dated after the first Settings row's LastNewsCheck value are added.
            ' This method reads that setting but does not change it.
            If date_ > Databases.JustDealsDataset.Tables("Settings").Rows(0)("LastNewsCheck") Then
                ' After the first shown story, a blank line separates it from the next one.
                If hasNews Then fNews.txtNews.SelectedText = vbNewLine

                Dim time As String = Format(date_, "MMMM dd, yyyy h:mm tt")
                ' Formatting gives a trailing "AM" or "PM". The branch swaps it to lowercase, so
                ' the posted line ends in "am" or "pm".
                If Right(time, 2) = "AM" Then
                    time = Left(time, Len(time) - 2) & "am"
                Else
                    time = Left(time, Len(time) - 2) & "pm"
                End If

                'header
                fNews.txtNews.SelectionFont = New Font("Microsoft Sans Serif", 10, FontStyle.Bold)
                fNews.txtNews.SelectionColor = Color.Black
                fNews.txtNews.SelectedText = header & vbNewLine

                'posted
                fNews.txtNews.SelectionFont = New Font("Microsoft Sans Serif", 8.25)
                fNews.txtNews.SelectionColor = Color.Gray
                fNews.txtNews.SelectedText = time & vbNewLine & vbNewLine

                'point text
                fNews.txtNews.SelectionFont = New Font("Microsoft Sans Serif", 8.25)
                fNews.txtNews.SelectionColor = Color.Black
                fNews.txtNews.SelectedText = text

                hasNews = True
            End If
        Loop While i <= UBound(lines) AndAlso lines(i) <> ""

        'hasnews and news is current, Doitt!
        If Not hasNews Then Exit Sub

        ' Setting TopMost on and then off brings the form to the front without keeping it above
        ' other windows.
        fNews.Show()
        fNews.TopMost = True
        fNews.TopMost = False

        ' The sound plays only if a news.wav file sits beside the executable.
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "news.wav") Then
            GUI.PlaySound(AppDomain.CurrentDomain.BaseDirectory & "news.wav")
        End If
    End Sub

    ''' <summary>
    ''' Removes the first "&lt;…&gt;" span on each pass, so "a&lt;b&gt;c&lt;/b&gt;" becomes "ac". An
    ''' unclosed "&lt;" stops the loop and returns the text with it still inside.
    ''' </summary>
    Function StripTags(ByVal text As String) As String
        Dim i, j As Integer

        Do
            i = InStr(1, text, "<", vbBinaryCompare)
            If i > 0 Then
                j = InStr(i, text, ">", vbBinaryCompare)
                If j > 0 Then text = Left(text, i - 1) & Mid(text, j + 1)
                If j = 0 Then Return text
            End If
        Loop Until i = 0

        Return text
    End Function
    ''' <summary>
    ''' For example "abcdef" with Length 3 gives "abc…". The result can be up to three characters
    ''' longer than Length.
    ''' </summary>
    Public Function ShrinkString(ByVal Text As String, ByVal Length As Integer) As String
        If Len(Text) > Length Then Text = Left(Text, Length) & "..."
        Return Text
    End Function
    ''' <summary>
    ''' Each non-blank line becomes a node, and its count of leading tabs gives its depth.
    ''' prev_nodes(n) holds the latest node at depth n, and a node at depth n is added under
    ''' prev_nodes(n - 1). For the lines "A", tab "B", two tabs "C", tab "D", the nodes B and D both
    ''' go under A, and C goes under B.
    ''' </summary>
    Public Sub LoadTreeViewFromFile(ByVal file_name As String, ByVal trv As System.Windows.Forms.TreeView)
        Dim file_reader As System.IO.StreamReader
        file_reader = New System.IO.StreamReader(file_name)
        Dim lines_txt As String = file_reader.ReadToEnd()
        file_reader.Close()

        ' Removing LF characters and then splitting on CR turns CRLF and CR line endings into
        ' single breaks.
        lines_txt = lines_txt.Replace(vbLf, "")

        Dim lines() As String = lines_txt.Split(vbCr)

        Dim pos_char_num As Integer
        Dim prev_pos_char_num As Integer = 0

        Dim prev_nodes(prev_pos_char_num) As TreeNode

        trv.Nodes.Clear()
        For i As Integer = 0 To lines.GetUpperBound(0)
            Dim text As String = lines(i)
            If text.Trim.Length > 0 Then
                ' See if this line is indented further than the
                ' previous line.
                pos_char_num = text.Length - text.TrimStart(vbTab).Length
                If pos_char_num > prev_pos_char_num Then
                    ' This node should be a child of the
                    ' previous node. Increment the previous
                    ' node array's upper bound.
                    prev_pos_char_num = pos_char_num

                    ' Make the previous node array big enough
                    ' to hold the child node.
                    ReDim Preserve prev_nodes(prev_pos_char_num)
                End If

                If pos_char_num = 0 Then
                    ' This node goes in the base Nodes collection.
                    prev_nodes(pos_char_num) = trv.Nodes.Add(text.Trim)
                Else
                    ' This node is a child of the previous node
                    ' at this tree node's indent level.
                    prev_nodes(pos_char_num) = _
                        prev_nodes(pos_char_num - 1) _
                        .Nodes.Add(text.Trim)
                End If
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Searches depth-first, checking each node before its children. It returns the first node
    ''' whose text matches exactly, or Nothing when no node matches.
    ''' </summary>
    Public Function FindNode(ByVal nds As System.Windows.Forms.TreeNodeCollection, ByVal text As String) As System.Windows.Forms.TreeNode
        Dim trvnode As System.Windows.Forms.TreeNode
        Dim result_node As System.Windows.Forms.TreeNode

        For Each trvnode In nds
            If trvnode.Text = text Then Return trvnode

            result_node = FindNode(trvnode.Nodes, text)
            If Not result_node Is Nothing Then Return result_node
        Next
    End Function
    Public Sub RunProgram(ByVal text As String)
        Try
            ' Text starting with "http" or "mailto" in any case goes straight to Process.Start,
            ' which lets the shell choose the handler. Other text does something only if it names
            ' an existing file or folder.
            If Not text.ToLower().StartsWith("http") And Not text.ToLower().StartsWith("mailto") Then
                ' if the text represents a file then take the folder path of the file open that ' in explorer which in turn shows all the files inside of it
                If File.Exists(text) Or Directory.Exists(text) Then
                    ' .chm help files open with their associated viewer. Other files and folders
                    ' are passed to explorer as its argument.
                    If Not text.ToLower().EndsWith(".chm") Then
                        Dim startInfo As New ProcessStartInfo()
                        startInfo.FileName = "explorer"
                        startInfo.Arguments = text
                        Process.Start(startInfo)
                    Else
                        Process.Start(text)
                    End If
                End If
                Return
            Else
                Process.Start(text)
            End If

        Catch ex As Exception
            ' A failure to start anything is written to debug output only, and nothing is shown to
            ' the user.
            Debug.Print("Couldn't shell " & text)

            ' nope, don't do anything if we can't find a program to start opening the browser
        End Try
    End Sub
    ''' <summary>
    ''' Compares the two values as System.Version objects field by field, so "1.10" counts as newer
    ''' than "1.9". A string that fails to parse, or a Nothing current version, gives False.
    ''' </summary>
    Public Function IsNewVersionAvailable(ByVal strNewestVersion As String, ByVal strCurrentVersion As String) As Boolean
        Dim intComparison As Integer
        Dim verCurrent As System.Version
        Dim verNewest As System.Version

        If strNewestVersion Is Nothing Then     ' security issues / unable to access web page
            Return False
        End If

        Try
            verCurrent = New System.Version(strCurrentVersion)
            verNewest = New System.Version(strNewestVersion)

            intComparison = verCurrent.CompareTo(verNewest)

            If intComparison < 0 Then       ' Installed version is older than ver on site.
                Return True
            ElseIf intComparison = 0 Then   ' Installed version is the same as ver on site.
                Return False
            ElseIf intComparison > 0 Then   ' Installed version is newer than ver on site.
                Return False
            End If

        Catch
            Return False
        End Try
    End Function
    Public Function MakeSafeFilename(ByVal strAny As String) As String
        Dim strDirty As String
        ' The pattern is treated as a list of single characters, not a regex. Every character in
        ' it, including the brackets and backslashes, is replaced with "_", so "a:b" becomes
        ' "a_b". The doubled quote in the literal stands for one quote character.
        strDirty = "[\/\\\:\*\?\""\<\>\|]"
        Dim strClean As String = strAny
        For i As Integer = 1 To strDirty.Length
            strClean = Replace(strClean, Mid$(strDirty, i, 1), "_")
        Next
        Return strClean
    End Function
End Module
