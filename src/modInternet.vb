' Fetches pages and files through the single shared Chilkat Http object, which Init must create
' before any request. OpenURL and DownloadFile copy their arguments into module fields and set
' timeouts and proxy. They then start ThreadOpenURL or ThreadDownloadFile, which read those fields
' and write their results back. Meanwhile the caller pumps the message loop until the worker sets
' HTTPDone. Because the URL, results and done flag are shared fields, requests must run one at a
' time.
Imports System.IO
Imports Chilkat

Module modInternet
    ''' <summary>
    ''' Declared without a type, so every member access on HTTP is late-bound.
    ''' </summary>
    Public HTTP

    Private HTML As String
    Private HTTPDone As Boolean
    Private HTTPLastErrorText As String
    Private HTTPLastStatus As String
    Private HTTPLastResponseHeader As String
    Private URL As String
    Private OutFile As String
    Private CookieUserID As String
    ''' <summary>
    ''' Any non-empty page from the probe counts as connected. Busy state is cleared afterwards only
    ''' if it was not already set, so an outer busy caller keeps it.
    ''' </summary>
    Public Function IsConnected() As Boolean
        Dim WasBusy As Boolean = Globals.BusyFlag

        GUI.SetBusy(True)
        Dim strIOResult As String = OpenURL("http://www.google.com")

        If WasBusy = False Then GUI.SetBusy(False)

        If strIOResult = "" Then
            Return False
        Else
            Return True
        End If
    End Function
    Sub Init()
        InitChilkat()
    End Sub
    Sub InitChilkat()
        HTTP = New Chilkat.Http

        ' A failed unlock only shows a message, and setup continues.
        If HTTP.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE") = False Then
            MsgBox("Failed to unlock HTTP component")
        End If

        ' Caching is off in both directions, so every fetch goes to the network.
        HTTP.UpdateCache = False
        HTTP.FetchFromCache = False
        HTTP.mimicfirefox = True
    End Sub

    Public Sub CheckCookies(UserID As String)
        If UserID = "Dutch" Then
            ' Dutch is special!
        ElseIf File.Exists(AppDomain.CurrentDomain.BaseDirectory & "Cookies\" & MakeSafeFilename(UserID) & "\ebay_com.xml") = False Then
            Ebay.SignIn(UserID, False)
        End If
    End Sub
    Private Sub ProxySettings()
        ' When the proxy is disabled, nothing here clears a previously set ProxyDomain. Val turns
        ' a non-numeric port into 0.
        If Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("UseProxyServer") = True Then
            HTTP.ProxyDomain = Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("ProxyAddress")
            HTTP.ProxyPort = Val(Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("ProxyPort"))
        End If
    End Sub
    Private Sub ThreadOpenURL()
        Dim Attempts As Integer
        Dim RedirectHack As Boolean

        ' Each user gets a cookie folder named through MakeSafeFilename, created on first use.
        ' With no user, cookies are neither saved nor sent.
        If CookieUserID <> "" Then
            If Not (New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory & "Cookies\" & MakeSafeFilename(CookieUserID))).Exists Then
                Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "Cookies\" & MakeSafeFilename(CookieUserID))
            End If
            HTTP.CookieDir = AppDomain.CurrentDomain.BaseDirectory & "Cookies\" & MakeSafeFilename(CookieUserID)
            HTTP.SaveCookies = True
            HTTP.SendCookies = True
        Else
            HTTP.SaveCookies = False
            HTTP.SendCookies = False
        End If
        Do
            HTTP.FollowRedirects = True

            HTML = HTTP.QuickGetStr(URL)

            ' A Nothing result is retried once, and a second Nothing becomes "". An empty body
            ' with a reported redirect is refetched once from FinalRedirectUrl, with RedirectHack
            ' limiting this to a single hop. After the switch URL holds the redirect target, which
            ' is the URL OpenURL then sees.
            If HTML Is Nothing Then
                Attempts = Attempts + 1
                If Attempts < 2 Then
                    Continue Do
                Else
                    HTML = ""
                End If
            End If
            If HTTP.FinalRedirectUrl <> "" And HTML = "" And RedirectHack = False Then
                RedirectHack = True
                URL = HTTP.FinalRedirectUrl
            Else
                Exit Do
            End If
        Loop

        HTML = Replace(HTML, Chr(160), " ")         ' Whitespace kills performance
        HTML = Replace(HTML, "&#160;", " ")         ' Whitespace kills performance

        ' These are copied before HTTPDone is set, so OpenURL reads finished values.
        HTTPLastErrorText = HTTP.LastErrorText
        HTTPLastStatus = HTTP.LastStatus
        HTTPLastResponseHeader = HTTP.LastResponseHeader

        ' Must stay last, because OpenURL's wait ends the moment this becomes True.
        HTTPDone = True
    End Sub
    Public Function OpenURL(sURL As String, Optional sCookieUserID As String = "") As String
        Dim Thread As Threading.Thread
        Dim LineIndex As Integer
        Dim ErrorLines() As String

        ' Reset
        HTML = ""
        URL = ""
        HTTPLastStatus = ""

        ' Only the probe address, matched whole and case-insensitively, gets the short timeouts of
        ' 10 and 20. Every other URL gets 60 and 90.
        If sURL.ToLower = "http://www.google.com" Then
            ' Short-wait
            HTTP.ConnectTimeout = 10
            HTTP.ReadTimeout = 20
        Else
            ' Long-wait
            HTTP.ConnectTimeout = 60
            HTTP.ReadTimeout = 90
        End If
        ' Start Thread
        HTTPDone = False

        URL = sURL

        CookieUserID = sCookieUserID
        ProxySettings()
        Thread = New Threading.Thread(AddressOf ThreadOpenURL)
        Thread.Start()

        ' DoEvents keeps the UI responsive while waiting, but the loop spins without sleeping.
        Do
            Application.DoEvents()
        Loop While HTTPDone = False

        If HTML = "" Then
            ' A warning is logged only for an empty page whose status is not 404 and whose URL
            ' contains neither excluded host. Each non-empty line of the error text is then logged
            ' indented.
            If HTTPLastStatus <> "404" And InStr(1, URL.ToLower, "http://www.vendor.example") <= 0 And InStr(1, URL.ToLower, "http://www.google.com") <= 0 Then
                Log.StatusLog("An internet problem has occured while communicating with eBay.", cLog.colorWarning, -1)
                Log.StatusLog("If this problem continues please check your firewall settings.  The reported reason was:", cLog.colorWarning, -1)
                ErrorLines = Split(HTTPLastErrorText, vbCrLf)
                For LineIndex = 0 To UBound(ErrorLines)
                    If ErrorLines(LineIndex) <> "" Then
                        Log.StatusLog("    " & ErrorLines(LineIndex), cLog.colorWarning, -1)
                    End If
                Next
                Log.BlankLine()
            End If
        End If

        If InStr(1, HTML, "<title>Error</title>") Then
        End If

        Return HTML
    End Function
    Private Sub ThreadDownloadFile()
        Dim Attempts As Integer

        Do
            Dim abImageData() As Byte = HTTP.QuickGet(URL)
            ' Same rule as for pages: an empty or Nothing result is retried once, then abandoned
            ' without writing a file.
            If abImageData Is Nothing OrElse abImageData.Length = 0 Then
                Attempts = Attempts + 1
                If Attempts < 2 Then
                    Continue Do
                End If
            Else
                ' CreateNew requires that OutFile does not exist yet. An existing file is kept and a
                ' failed write is dropped, so the wait in DownloadFile still ends.
                Try
                    Dim FS As FileStream = New FileStream(OutFile, IO.FileMode.CreateNew)
                    Dim BW As BinaryWriter = New BinaryWriter(FS)
                    BW.Write(abImageData)
                    BW.Close()
                    FS.Close()
                Catch
                End Try
            End If
            Exit Do
        Loop

        HTTPDone = True
    End Sub
    ''' <summary>
    ''' Works like OpenURL but touches no cookie settings, so whatever the last OpenURL set still
    ''' applies. Nothing is returned, so a caller must check whether sOutfile now exists.
    ''' </summary>
    Public Sub DownloadFile(sURL As String, sOutfile As String)
        Dim Thread As Threading.Thread

        If sURL.ToLower = "http://www.google.com" Then
            ' Short-wait
            HTTP.ConnectTimeout = 10
            HTTP.ReadTimeout = 20
        Else
            ' Long-wait
            HTTP.ConnectTimeout = 60
            HTTP.ReadTimeout = 90
        End If
        ' Start Thread
        HTTPDone = False

        URL = sURL
        OutFile = sOutfile

        ProxySettings()
        Thread = New Threading.Thread(AddressOf ThreadDownloadFile)
        Thread.Start()

        Do
            Application.DoEvents()
        Loop While HTTPDone = False
    End Sub
End Module
