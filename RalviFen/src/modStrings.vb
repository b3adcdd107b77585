Imports System.Runtime.InteropServices

''' <summary>
''' String helpers for the kernel32 calls and the ATA identify data in modDiskMonitor.
''' </summary>
Module modStrings

    ''' <summary>
    ''' The string last handed out by StrPtr stays pinned until the next call, so its characters
    ''' keep their address while the API call that got the pointer fills them.
    ''' </summary>
    Private hPinnedString As GCHandle

    ''' <summary>
    ''' Returns the address of the string's own first character, as the declared W calls take it.
    ''' Throws OverflowException when the address does not fit in an Integer (a 64-bit process).
    ''' </summary>
    Public Function StrPtr(ByVal sString As String) As Integer
        If hPinnedString.IsAllocated Then hPinnedString.Free()
        hPinnedString = GCHandle.Alloc(sString, GCHandleType.Pinned)
        Return hPinnedString.AddrOfPinnedObject().ToInt32()
    End Function

    ''' <summary>
    ''' The text before the first null character, or all of it.
    ''' </summary>
    Public Function StripNulls(ByVal sString As String) As String
        If InStr(sString, vbNullChar) Then Return Left(sString, InStr(sString, vbNullChar) - 1)
        Return sString
    End Function

    ''' <summary>
    ''' The text without one trailing backslash.
    ''' </summary>
    Public Function RemSlash(ByVal sString As String) As String
        If Right(sString, 1) = "\" Then Return Left(sString, Len(sString) - 1)
        Return sString
    End Function

    ''' <summary>
    ''' Swaps the characters of each pair. Example: "aBcD" gives "BaDc".
    ''' </summary>
    Public Function SwapChars(ByVal cChars() As Char) As String
        Dim sResult As New System.Text.StringBuilder(cChars.Length)
        For iChar = 0 To cChars.Length - 2 Step 2
            sResult.Append(cChars(iChar + 1)).Append(cChars(iChar))
        Next iChar
        If cChars.Length Mod 2 = 1 Then sResult.Append(cChars(cChars.Length - 1))
        Return sResult.ToString()
    End Function

    ''' <summary>
    ''' Keeps only the ASCII letters A to Z and a to z.
    ''' </summary>
    Public Function RemoveNotASCIILetters(ByVal sString As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(sString & "", "[^A-Za-z]", "")
    End Function

    Public Function BooleanToDWORD(ByVal bValue As Boolean) As Integer
        If bValue Then Return 1
        Return 0
    End Function

End Module
