Module Globals
    Public Const ProgramVer As String = "2.2.52"
    Public Const TrialVersion As Boolean = True
#Region "*** LOCK FLAG FOR ASYNC CONTENT POPULATION ***"
    Public BusyFlag As Boolean '- used for lock flag for asynchronous content population
    Public Searching As Boolean '- used for searching flag
    Public dataSounds As New cXMLSounds
    ''' <summary>
    ''' Created when Globals is first used, so every caller shares this single main window instance.
    ''' </summary>
    Public fMain As New frmMain
    Public Log As New cLog
    Public Alerts As New cAlert
    Public OSExit As Boolean = False
    Public Cipher As New cSecurity
    ''' <summary>
    ''' Stays Nothing until assigned, since unlike its neighbours it has no New.
    ''' </summary>
    Public search_lvs As ListViewSorter
    '---- AUCRION SEARCH ENGING ----'
    Public SearchingAuctions As Boolean
    Public AutomaticSearch As Boolean
#End Region
End Module
