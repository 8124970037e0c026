Imports System.Collections.Concurrent
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs test code on the one thread that owns the program's windows, starts the program once,
''' and holds the eBay stand-in server that the program reaches through its proxy setting.
''' </summary>
Public Module TestHost
    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private Worker As Thread
    Public Server As EbayStandIn.StandInServer
    Public ServerPort As Integer
    ''' <summary>What the first start left: the settings file and the log lines.</summary>
    Public StartSettingsFile As String
    Public StartLogLines As List(Of String)

    Public ReadOnly Property Folder As String
        Get
            Return AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property

    Public Sub Run(ByVal Action As Action)
        If Worker Is Nothing Then
            Worker = New Thread(Sub()
                                    For Each Item As Action In Work.GetConsumingEnumerable()
                                        Item()
                                    Next
                                End Sub) With {.IsBackground = True}
            Worker.SetApartmentState(ApartmentState.STA)
            Worker.Start()
        End If
        Dim Failure As Exception = Nothing
        Dim Done As New ManualResetEventSlim
        Work.Add(Sub()
                     Try
                         Action()
                     Catch ex As Exception
                         Failure = ex
                     Finally
                         Done.Set()
                     End Try
                 End Sub)
        If Not Done.Wait(TimeSpan.FromMinutes(3)) Then Throw New TimeoutException("The UI thread did not finish.")
        If Failure IsNot Nothing Then Throw New Exception(Failure.GetType().Name & ": " & Failure.Message, Failure)
    End Sub

    ''' <summary>
    ''' On the UI thread, before a call that opens a window: answers the first open form that
    ''' Match picks, from a timer that runs inside that window's own message loop.
    ''' </summary>
    Public Sub WhenShown(ByVal Match As Func(Of Form, Boolean), ByVal Answer As Action(Of Form), Optional ByVal Interval As Integer = 100)
        Dim Poll As New Windows.Forms.Timer With {.Interval = Interval}
        AddHandler Poll.Tick, Sub()
                                  For Each Open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                      If Match(Open) Then
                                          Poll.Stop()
                                          Answer(Open)
                                          Exit For
                                      End If
                                  Next
                              End Sub
        Poll.Start()
    End Sub

    Public Function IsMessageBox(ByVal Open As Form) As Boolean
        Return Open.GetType().Name = "MessageBoxForm"
    End Function

    Public Sub Pump(Optional ByVal Milliseconds As Integer = 300)
        Dim Until As DateTime = DateTime.Now.AddMilliseconds(Milliseconds)
        Do
            Application.DoEvents()
            Thread.Sleep(10)
        Loop While DateTime.Now < Until
    End Sub

    ''' <summary>
    ''' The first call starts the program as it starts itself, from no settings file; every call
    ''' then points it at the stand-in server.
    ''' </summary>
    Public Sub Started()
        If Server Is Nothing Then
            Server = New EbayStandIn.StandInServer(Folder & "StandInData.txt")
            ServerPort = Server.Start(0)
            For Each Name As String In {"JustDeals.xml", "Log.txt"}
                File.Delete(Folder & Name)
            Next
            For Each Name As String In {"Logs", "Auctions", "Cookies"}
                If Directory.Exists(Folder & Name) Then Directory.Delete(Folder & Name, True)
            Next
            Run(Sub()
                    WhenShown(AddressOf IsMessageBox, Sub(Box) Box.Close())
                    fMain.Show()
                    Pump()
                    StartSettingsFile = File.ReadAllText(Folder & "JustDeals.xml")
                    StartLogLines = fMain.lstLog.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).ToList()
                End Sub)
        End If
        Run(AddressOf PointAtServer)
    End Sub

    ''' <summary>On the UI thread: the program's proxy setting names the stand-in server.</summary>
    Private Sub PointAtServer()
        Settings("UseProxyServer") = True
        Settings("ProxyAddress") = "127.0.0.1"
        Settings("ProxyPort") = ServerPort.ToString()
    End Sub

    ''' <summary>
    ''' A new settings file with the defaults and a new stand-in server with its own data, the
    ''' window showing the one default tab.
    ''' </summary>
    Public Sub Fresh()
        Started()
        Server = New EbayStandIn.StandInServer(Folder & "StandInData.txt")
        ServerPort = Server.Start(0)
        Run(Sub()
                File.Delete(Folder & "JustDeals.xml")
                For Each Name As String In {"Auctions", "Cookies"}
                    If Directory.Exists(Folder & Name) Then Directory.Delete(Folder & Name, True)
                Next
                Directory.CreateDirectory(Folder & "Auctions")
                OpenDatabase()
                PointAtServer()
                fMain.lstSearches.Items.Clear()
                SelectedTab = "Auctions"
                ShowTabs()
                ShowColumns()
                LoadGrid()
            End Sub)
    End Sub

    ''' <summary>Adds a search as Import Keywords does; Change may set its other columns.</summary>
    Public Function NewSearch(ByVal Keyword As String, Optional ByVal Change As Action(Of DataRow) = Nothing) As String
        Dim Key As String = AddSearch(Keyword)
        If Change IsNot Nothing Then Change(SearchRow(Key))
        LoadGrid()
        Return Key
    End Function

    ''' <summary>Runs one search as the Search menu does.</summary>
    Public Sub SearchNow(ByVal Key As String)
        SetSearchingAuctions(True)
        Search(Key)
        SetSearchingAuctions(False)
    End Sub

    Public Function ResultsOf(ByVal Key As String) As List(Of DataRow)
        Return JustDealsDataset.Tables("Results").Rows.Cast(Of DataRow).Where(Function(r) r("SearchKey") = Key).ToList()
    End Function

    Public Function SearchRow(ByVal Key As String) As DataRow
        Return JustDealsDataset.Tables("Searches").Rows(SeekRecord("Searches", "Key", Key))
    End Function

    Public Function LogText() As String
        Return String.Join(vbLf, fMain.lstLog.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
    End Function

    Public Function Settings() As DataRow
        Return JustDealsDataset.Tables("Settings").Rows(0)
    End Function
End Module
