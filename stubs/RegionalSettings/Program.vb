' Stand-in for the regional settings Windows keeps in its registry. Mono's own registry starts
' without HKCU\Control Panel\International, which Ebay.CleanPrice and ConvertPrice read; this
' seeds the currency separators a US Windows holds there.
Module Program
    Sub Main()
        Using International As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Control Panel\International")
            International.SetValue("sMonDecimalSep", ".")
            International.SetValue("sMonThousandSep", ",")
        End Using
    End Sub
End Module
