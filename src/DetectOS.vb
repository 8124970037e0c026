Module DetectOS
    ''' <summary>
    ''' Returns True for NT 5.1 and above, and for any platform that is neither Win9x nor NT. Every
    ''' Win9x release and NT before 5.1 gives False.
    ''' </summary>
    Public Function RunningXPorNewer() As Boolean
        ' The version is read fresh on each call and is not cached between calls.
        Dim myOS As OperatingSystem = Environment.OSVersion
        With myOS
            Select Case .Platform
                Case PlatformID.Win32Windows 'Win9x family (and WinME)
                    Select Case .Version.Minor
                        Case 0   '9x version 4.0 (95)
                            Return False
                        Case 10  'Windows 98
                            Select Case .Version.Revision.ToString
                                Case "2222A"
                                    Return False
                                Case Else
                                    Return False
                            End Select

                        Case 90  'Windows ME
                            Return False
                    End Select

                Case PlatformID.Win32NT 'NT family: don't use Else here, Win32S is obsolete
                    Select Case .Version.Major
                        Case 3
                            Return False 'NT 3.5
                        Case 4
                            Return False 'NT 4.0
                        Case 5
                            ' Minor 0 is 5.0. Any higher minor counts as XP or newer, so 5.1 and
                            ' 5.2 both return True.
                            If .Version.Minor = 0 Then
                                Return False
                            Else
                                Return True '2003 = 5.2 on Server 2003, 5.2 is Win XP x64
                            End If
                        ' Major 6 and above lands here and returns True.
                        Case Else
                            'any other number is presently Vista, 7 or server 2008 or SBS09
                            'assume OK for now (Win 7 will get here)
                            Return True
                    End Select

                Case Else
                    'If we get here, it's not win9x or any NT or higher product
                    Return True
            End Select
        End With
    End Function 'RunningXPorNewer()


    ''' <summary>
    ''' True only for NT major 6 and for platforms outside Win9x and NT.
    ''' </summary>
    Public Function RunningVista() As Boolean
        Dim myOS As OperatingSystem = Environment.OSVersion
        With myOS
            Select Case .Platform
                Case PlatformID.Win32Windows 'Win9x family (and WinME)
                    Select Case .Version.Minor
                        Case 0   '9x version 4.0 (95)
                            Return False
                        Case 10  'Windows 98
                            Select Case .Version.Revision.ToString
                                Case "2222A"
                                    Return False
                                Case Else
                                    Return False
                            End Select

                        Case 90  'Windows ME
                            Return False
                    End Select

                Case PlatformID.Win32NT 'NT family: don't use Else here, Win32S is obsolete
                    Select Case .Version.Major
                        Case 3
                            Return False 'NT 3.5
                        Case 4
                            Return False 'NT 4.0
                        Case 5
                            If .Version.Minor = 0 Then
                                Return False
                            Else
                                Return False '2003 = 5.2 on Server 2003, 5.2 is Win XP x64
                            End If
                        ' The minor version is not checked, so 6.0 and 6.1 both return True.
                        Case 6
                            Return True
                        Case Else
                    End Select

                ' Unknown platforms follow the same rule as in RunningXPorNewer and return True.
                Case Else
                    'If we get here, it's not win9x or any NT or higher product
                    Return True
            End Select
        End With
    End Function 'RunningVista()

End Module
