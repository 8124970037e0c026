''' <summary>
''' Encodes text as numbers, one per character, each preceded by a random capital letter, and
''' decodes that form back. Both directions take an add value and a multiply value from keyvalue,
''' which derives them from the constant k. Encrypt maps each character code c to (c + add) *
''' multiply. Decrypt splits the numbers at the letters and reverses that mapping.
''' </summary>
Public Class cSecurity
    Const k As String = "ENCRYPTION_KEY_PLACEHOLDER"

    Public Function Encrypt(ByVal txt As String) As String
        Dim n, i As Integer
        Dim [Char], EncChar As String
        Dim EKey() As String
        Dim EncTxt As String

        If txt = "" Then
            Return ""
        End If

        EncTxt = ""
        EKey = Split(keyvalue(), "/")
        For n = 0 To Len(txt)
            [Char] = Mid(txt, n + 1)
            [Char] = Left([Char], 1)
            If [Char] <> "" Then
                EncChar = CStr(Asc([Char]))
                ' Example with add 10 and multiply 3: "A" (65) gives (65 + 10) * 3 = 225, written
                ' as a random letter followed by "225". The letter only marks where a number
                ' starts.
                EncChar = CStr(Int(Int(EncChar) + Int(EKey(0))))
                EncChar = CStr(Int(Int(EncChar) * Int(EKey(1))))
                Randomize()
                i = Int((90 - 65 + 1) * Rnd() + 65)
                EncTxt = EncTxt & Chr(i) & EncChar
            End If
        Next n
        Return EncTxt
    End Function

    Public Function Decrypt(ByVal txt As String) As String
        Dim n As Integer
        Dim Key() As String
        Dim DecTxt As String
        Dim DecChar As String

        If txt = "" Then
            Return ""
        End If

        Key = Split(keyvalue(), "/")
        DecTxt = ""
        DecChar = ""
        For n = 1 To Len(txt)
            If Left(Mid(txt, n), 1) <> "" Then
                ' Letters A to Z (codes 65 to 90) end the digits gathered so far; the first letter
                ' has no digits before it. The last group has no letter after it, so it is decoded
                ' after the loop, outside the Try, and a bad final group raises to the caller.
                If Asc(Left(Mid(txt, n), 1)) > 64 And Asc(Left(Mid(txt, n), 1)) < 91 Then
                    If DecChar <> "" Then
                        DecChar = CStr(Int(DecChar / Int(Key(1))))
                        DecChar = CStr(Int(DecChar - Int(Key(0))))
                        Try
                            DecTxt = DecTxt + Chr(CInt(DecChar))
                        Catch
                            Debug.Print("Error decrypt " + DecChar)
                        End Try
                        DecChar = ""
                    End If
                Else
                    DecChar = DecChar & Left(Mid(txt, n), 1)
                End If
            End If
        Next n
        DecChar = CStr(Int(DecChar / Int(Key(1))))
        DecChar = CStr(Int(DecChar - Int(Key(0))))
        DecTxt = DecTxt + Chr(CInt(DecChar))
        Return DecTxt
    End Function


    ''' <summary>
    ''' The add value is the sum of the character codes of k from its second character on, since Mid
    ''' starts at I + 1. The multiply value is Len(k).
    ''' </summary>
    Private Function keyvalue() As String
        Dim I As Integer
        Dim intMultiplyValue, intAddValue As Integer
        Dim c As String

        intAddValue = 0
        intMultiplyValue = 0
        For I = 1 To Len(k)
            c = Mid(k, I + 1)
            c = Left(c, 1)
            If c <> "" Then
                c = CStr(Asc(c))
                intAddValue = Int(intAddValue + CDbl(c))
                intMultiplyValue = Len(k)
            End If
        Next I
        Return CStr(intAddValue) + "/" + CStr(intMultiplyValue)
    End Function
End Class
