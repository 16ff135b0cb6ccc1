' Shared helpers for text formatting (durations, phone numbers, street addresses), path splitting,
' registry reads and writes, file and stream saving, hashing and hex conversion, a base-33 serial
' alphabet, and a subnet ping sweep. Many helpers pass their input through GStr first, so Nothing
' and DBNull act as empty text. ParseDuration relies on IsInStr to choose a unit and on
' GetNumberBefore and GVal to read its number. The registry readers map a RegistryHive to a root
' key, open the subkey and return an empty default on a missing value. InitializePartialNetwork
' creates Host objects and waits for HostResults to grow, so GetARPCache reads a complete sweep
' only after it returns.
Imports System.IO
Imports Microsoft
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Text.RegularExpressions
Partial Public Module General

    ''' <summary>
    ''' Replaces any existing file with the text. On failure it returns False, and the caller sees
    ''' the exception message only when it passes a variable for ErrInfo.
    ''' </summary>
    Friend Function SaveTextToFile(ByVal strData As String, ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As Boolean
        Dim bAns As Boolean = False
        Try
            Dim objReader As System.IO.StreamWriter
            objReader = New System.IO.StreamWriter(FullPath)
            objReader.Write(strData)
            objReader.Close()
            ' The flag is set only after Close, so an error while the writer flushes also gives
            ' False.
            bAns = True
        Catch Ex As Exception
            ErrInfo = Ex.Message
        End Try
        Return bAns
    End Function

    ''' <summary>
    ''' Builds a list such as "1 Day, 2 Hours, 5 Seconds" from the span's own components and skips
    ''' any part that is zero. A negative span has negative parts, so none of them pass the tests
    ''' and it shows as "0 Seconds".
    ''' </summary>
    Friend Function TimeSpanToString(ByVal Input As TimeSpan) As String
        Dim Days As Integer = Input.Days
        Dim Hours As Integer = Input.Hours
        Dim Milliseconds As Integer
        Dim Minutes As Integer = Input.Minutes
        Dim Seconds As Integer = Input.Seconds
        Milliseconds = Input.Milliseconds
        Dim strAns As String = ""

        If Days = 1 Then
            strAns = strAns & CStr(Days) & " Day, "
        ElseIf Days > 1 Then
            strAns = strAns & CStr(Days) & " Days, "
        End If
        If Hours = 1 Then
            strAns = strAns & CStr(Hours) & " Hour, "
        ElseIf Hours > 1 Then
            strAns = strAns & CStr(Hours) & " Hours, "
        End If
        If Minutes = 1 Then
            strAns = strAns & CStr(Minutes) & " Minute, "
        ElseIf Minutes > 1 Then
            strAns = strAns & CStr(Minutes) & " Minutes, "
        End If
        If Seconds = 1 Then
            strAns = strAns & CStr(Seconds) & " Second, "
        ElseIf Seconds > 1 Then
            strAns = strAns & CStr(Seconds) & " Seconds, "
        End If
        ' Cuts the trailing ", ". For example, "3 Minutes, " is 11 characters long and keeps its
        ' first 9, giving "3 Minutes".
        If strAns.Trim.Length > 0 Then
            strAns = Mid(strAns, 1, Len(strAns) - 2)
        Else
            ' Any span shorter than one second, such as 500 ms, lands here.
            strAns = "0 Seconds"
        End If
        Return strAns
    End Function

    ''' <summary>
    ''' Checks each unit group in turn. Within a group it takes the first spelling found in the
    ''' listed order and adds the number that sits directly before that spelling. The groups are
    ''' independent, so "2 hr 30 min" gives 2 hours 30 minutes.
    ''' </summary>
    Friend Function ParseDuration(ByVal Input As String) As TimeSpan
        Dim Deltas As TimeSpan
        Dim Unit As TimeSpan
        Dim tmp As String
        ' Upper-casing matters because the regex in GetNumberBefore is case-sensitive, even though
        ' IsInStr is not.
        tmp = UCase(Input)
        Deltas = New TimeSpan
        If IsInStr(tmp, "HR") Then
            ' A spelling found inside another word, with no number and space right before it, adds
            ' 0. For example, "1 MONTH" enters the "H" branch here but adds nothing, and the month
            ' group below then adds 30 days.
            Deltas = Deltas.Add(TimeSpan.FromHours(GetNumberBefore(tmp, "HR")))
        ElseIf IsInStr(tmp, "HOURS") Then
            Deltas = Deltas.Add(TimeSpan.FromHours(GetNumberBefore(tmp, "HOURS")))
        ElseIf IsInStr(tmp, "HOUR") Then
            Deltas = Deltas.Add(TimeSpan.FromHours(GetNumberBefore(tmp, "HOUR")))
        ElseIf IsInStr(tmp, "H") Then
            Deltas = Deltas.Add(TimeSpan.FromHours(GetNumberBefore(tmp, "H")))
        End If
        If IsInStr(tmp, "MIN") Then
            Deltas = Deltas.Add(TimeSpan.FromMinutes(GetNumberBefore(tmp, "MIN")))
        ElseIf IsInStr(tmp, "MINUTES") Then
            Deltas = Deltas.Add(TimeSpan.FromMinutes(GetNumberBefore(tmp, "MINUTES")))
        ElseIf IsInStr(tmp, "M") And Not IsInStr(tmp, "MONTH") Then
            Deltas = Deltas.Add(TimeSpan.FromMinutes(GetNumberBefore(tmp, "M")))
        ElseIf IsInStr(tmp, "MINS") Then
            Deltas = Deltas.Add(TimeSpan.FromMinutes(GetNumberBefore(tmp, "MINS")))
        End If
        If IsInStr(tmp, " S") Then
            Deltas = Deltas.Add(TimeSpan.FromSeconds(GetNumberBefore(tmp, "S")))
        ElseIf IsInStr(tmp, "SEC") Then
            Deltas = Deltas.Add(TimeSpan.FromSeconds(GetNumberBefore(tmp, "SEC")))
        ElseIf IsInStr(tmp, "SECOND") Then
            Deltas = Deltas.Add(TimeSpan.FromSeconds(GetNumberBefore(tmp, "SECOND")))
        ElseIf IsInStr(tmp, "SECONDS") Then
            Deltas = Deltas.Add(TimeSpan.FromSeconds(GetNumberBefore(tmp, "SECONDS")))
        End If
        If IsInStr(tmp, "D") Then
            Deltas = Deltas.Add(TimeSpan.FromDays(GetNumberBefore(tmp, "D")))
        ElseIf IsInStr(tmp, "DAY") Then
            Deltas = Deltas.Add(TimeSpan.FromDays(GetNumberBefore(tmp, "DAY")))
        ElseIf IsInStr(tmp, "DAYS") Then
            Deltas = Deltas.Add(TimeSpan.FromDays(GetNumberBefore(tmp, "DAYS")))
        End If
        If IsInStr(tmp, "W") Then
            Deltas = Deltas.Add(TimeSpan.FromDays(GetNumberBefore(tmp, "W") * 7))
        ElseIf IsInStr(tmp, "WK") Then
            Deltas = Deltas.Add(TimeSpan.FromDays(GetNumberBefore(tmp, "WK") * 7))
        ElseIf IsInStr(tmp, "WEEK") Then
            Deltas = Deltas.Add(TimeSpan.FromDays(GetNumberBefore(tmp, "WEEK") * 7))
        ElseIf IsInStr(tmp, "WEEKS") Then
            Deltas = Deltas.Add(TimeSpan.FromDays(GetNumberBefore(tmp, "WEEKS") * 7))
        End If
        If IsInStr(tmp, "MONTH") Then
            Deltas = Deltas.Add(TimeSpan.FromDays(GetNumberBefore(tmp, "MONTH") * 30))
        ElseIf IsInStr(tmp, "MONTHS") Then
            Deltas = Deltas.Add(TimeSpan.FromDays(GetNumberBefore(tmp, "MONTHS") * 30))
        End If
        Dim RightNow As DateTime = Now
        ' The year unit is the length of the year that ends now, so it is 366 days when that year
        ' contains a 29 February and 365 days otherwise.
        Unit = TimeSpan.FromTicks(RightNow.Ticks - Now.AddYears(-1).Ticks)
        If IsInStr(tmp, "YEAR") Then
            Deltas = Deltas.Add(TimeSpan.FromTicks(GetNumberBefore(tmp, "YEAR") * Unit.Ticks))
        ElseIf IsInStr(tmp, "YEARS") Then
            Deltas = Deltas.Add(TimeSpan.FromTicks(GetNumberBefore(tmp, "YEARS") * Unit.Ticks))
        End If
        Return Deltas
    End Function

    ''' <summary>
    ''' Trim applied to each single character turns every space into an empty string, so spaces are
    ''' removed from anywhere in the text.
    ''' </summary>
    Friend Function NoSpaces(ByVal Input As String) As String
        Dim i As Integer
        Dim strAns As String = ""
        For i = 1 To Len(Input)
            strAns = strAns & Trim(Mid(Input, i, 1))
        Next
        Return strAns
    End Function

    ''' <summary>
    ''' The regex needs digits, dots or commas, then one space, then Needle. The whole match (for
    ''' example "30 MIN") goes to GVal, which reads the leading 30. Only the first match counts.
    ''' With no match the group is empty and gives 0, and a comma stops Val, so "1,5 HR" reads as 1.
    ''' </summary>
    Friend Function GetNumberBefore(ByVal Input As String, ByVal Needle As String) As Double
        If IsInStr(Input, Needle) Then
            Dim dblAns As Double
            ' Needle is placed into the pattern as it is, so any regex characters in it act as
            ' pattern syntax.
            Dim MyRegex As New System.Text.RegularExpressions.Regex("([0-9.,]+\x20){1}" & Needle)
            dblAns = GVal(MyRegex.Match(Input).Groups(0).ToString.Trim())
            Return dblAns
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Walks backwards from the position before StartWhere, which arrives as text and is converted
    ''' to a number, and skips digits and whitespace. It returns the 1-based position of the first
    ''' other character, or 1 if there is none. For "AB 12" with StartWhere "6", it passes over "2",
    ''' "1" and the space and returns 2.
    ''' </summary>
    Friend Function FindPreviousLetter(ByVal Input As String, ByVal StartWhere As String) As Integer
        For index As Integer = StartWhere - 1 To 1 Step -1
            If Char.IsDigit(Mid(Input, index, 1), 0) Or Char.IsWhiteSpace(Mid(Input, index, 1), 0) Then

            Else
                Return index
            End If
        Next
        Return 1
    End Function

    Public Function IsInStr(ByVal Haystack As String, ByVal Needle As String) As Boolean
        Return IsInStr(Haystack, Needle, 1)
    End Function

    Public Function IsInStr(ByVal Haystack As String, ByVal Needle As String, ByVal NumberOfInstances As Integer) As Boolean
        If NumberOfInstances <= 1 Then
            ' InStr with text comparison gives a nonzero position when the needle is found,
            ' ignoring case, and a Nothing or DBNull haystack searches as empty text.
            Return InStr(GStr(Haystack), Needle, CompareMethod.Text)
        ElseIf NumberOfInstances > 1 Then
            Dim numSearches As Integer = 0
            ' This count works by removal, and Replace compares exactly, so here case matters. For
            ' example, "a-b-c" with "-" leaves "abc", and (5 - 3) / 1 = 2 occurrences.
            Dim cleaned As String = Haystack.Replace(Needle, "")
            numSearches = CInt((Haystack.Length - cleaned.Length) / Needle.Length)
            If numSearches >= NumberOfInstances Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' True as soon as any one needle is found, ignoring case. An empty array gives False.
    ''' </summary>
    Public Function IsInStr(ByVal Haystack As String, ByVal Needle As String()) As Boolean
        Dim bAns As Boolean = False
        For i As Integer = 0 To Needle.Length - 1
            bAns = InStr(GStr(Haystack), Needle(i), CompareMethod.Text)
            If bAns = True Then Exit For
        Next
        Return bAns
    End Function

    ''' <summary>
    ''' Splits the needle on single spaces and requires every word to appear somewhere in the
    ''' haystack, in any order, ignoring case. For example, "main st" matches "St. Main". Doubled
    ''' spaces make empty words, and InStr counts an empty word as found.
    ''' </summary>
    Friend Function IsInStrLoose(ByVal Haystack As String, ByVal Needle As String) As Boolean
        Dim colNeedle() As String = Needle.Split(" "c)
        Dim bAns As Boolean = True
        For i As Integer = 0 To colNeedle.Length - 1
            If InStr(GStr(Haystack), colNeedle(i), CompareMethod.Text) Then
                Continue For
            Else
                bAns = False
                Exit For
            End If
        Next
        Return bAns
    End Function

    Friend Function FixPhone(ByVal Phone As Object) As String
        'Takes any input returns on (XXX) XXX-XXXX format.
        'Keeps only the digits, so a phone # with an extension will become totally bogus.
        'That makes this totally NOT useful outside of USA/CAN.
        Dim Ans As String = ""
        Dim i As Integer
        If TypeOf Phone Is DBNull Then Phone = ""
        For i = 1 To Len(Phone)
            ' Keeps only the ASCII digits 0 to 9.
            If Asc(Mid(Phone, i, 1)) >= Asc("0") And Asc(Mid(Phone, i, 1)) <= Asc("9") Then
                Ans = Ans & Mid(Phone, i, 1)
            End If
        Next
        ' An 11-digit number drops its first digit, so "12345678901" becomes "(234) 567-8901". A
        ' 7-digit number becomes "555-1234". Any other length comes back as the bare digits.
        If Len(Ans) = 10 Then
            Ans = "(" & Mid(Ans, 1, 3) & ") " & Mid(Ans, 4, 3) & "-" & Mid(Ans, 7, 4)
        ElseIf Len(Ans) = 7 Then
            Ans = Mid(Ans, 1, 3) & "-" & Mid(Ans, 4, 4)
        ElseIf Len(Ans) = 11 Then
            Ans = "(" & Mid(Ans, 2, 3) & ") " & Mid(Ans, 5, 3) & "-" & Mid(Ans, 8, 4)
        End If
        Return Ans
    End Function

    ''' <summary>
    ''' The text is lowered first because ToTitleCase leaves words that are all capitals as they
    ''' are. An empty or Nothing input gives "".
    ''' </summary>
    Friend Function ICase(ByVal Input As String) As String
        On Error Resume Next
        If Len(Input) = 0 Then Return ""
        Dim d As New CultureInfo("en-us")
        Return d.TextInfo.ToTitleCase(LCase(Input))
    End Function

    ''' <summary>
    ''' Title-cases the input, then undoes the casing that suits words but not addresses: ordinal
    ''' suffixes, compass points and "PO", which the replacements below catch only when a space
    ''' follows. It then handles a compass point at the very end, doubled letters before a digit,
    ''' and the "Mc" prefix.
    ''' </summary>
    Friend Function ProperSpecial(ByVal Input As String) As String
        Dim strAns As String = ICase(Input)
        strAns = Replace(strAns, "Th ", "th ")
        strAns = Replace(strAns, "Nd ", "nd ")
        strAns = Replace(strAns, "1St ", "1st ")
        strAns = Replace(strAns, "3Rd ", "3rd ")
        strAns = Replace(strAns, "Ne ", "NE ")
        strAns = Replace(strAns, "Nw ", "NW ")
        strAns = Replace(strAns, "Sw ", "SW ")
        strAns = Replace(strAns, "Se ", "SE ")
        strAns = Replace(strAns, "Po ", "PO ")
        Try
            ' Looks at the last three characters. For text shorter than three characters the start
            ' position falls below 1 and Mid throws, and the empty Catch leaves the text
            ' unchanged. For example, "Main St Nw" ends in " Nw" and becomes "Main St NW".
            Select Case Mid(strAns, Len(strAns) - 2, 3)
                Case Is = " Ne"
                    strAns = Mid(strAns, 1, Len(strAns) - 3) & " NE"
                Case Is = " Nw"
                    strAns = Mid(strAns, 1, Len(strAns) - 3) & " NW"
                Case Is = " Se"
                    strAns = Mid(strAns, 1, Len(strAns) - 3) & " SE"
                Case Is = " Sw"
                    strAns = Mid(strAns, 1, Len(strAns) - 3) & " SW"
            End Select
        Catch ex As Exception
        End Try
        strAns = FixAptNumbers(strAns)
        ' Case-insensitive match of "mc" followed by one character from the listed class.
        Dim Rx As New Regex("mc[b,c,d,e,f,g,h,j,k,l,m,n,p,q,r,s,t,v,w,x,y,z]{1}", RegexOptions.IgnoreCase)
        Try
            ' Works from the last match to the first, so each splice leaves the positions of
            ' earlier matches unchanged, and the matches are found again on every pass. For
            ' "Mcdonald" the match is at index 0, so the text is "" & "Mc" & "D" & "onald", giving
            ' "McDonald".
            For i As Integer = Rx.Matches(strAns).Count - 1 To 0 Step -1
                Try
                    Dim match As Match = Rx.Matches(strAns)(i)
                    strAns = Mid(strAns, 1, match.Index) & "Mc" & match.Value.Substring(2, 1).ToUpper & Mid(strAns, match.Index + 4, Len(strAns))
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
        Return strAns
    End Function

    ''' <summary>
    ''' Title-casing turns "bb2" into "Bb2". This restores a capital letter followed by its own
    ''' lowercase form and a digit to two capitals, so "Bb2" becomes "BB2". Other letter pairs are
    ''' left alone.
    ''' </summary>
    Private Function FixAptNumbers(ByVal Input As String) As String
        Try
            For Letter As Integer = 65 To 91
                For Digit As Integer = 0 To 9
                    Dim TitleCased As String = Chr(Letter) & LCase(Chr(Letter)) & CStr(Digit)
                    Dim Doubled As String = Chr(Letter) & Chr(Letter) & CStr(Digit)
                    Input = Replace(Input, TitleCased, Doubled)
                Next
            Next
            Return Input
        Catch ex As Exception
            Return Input
        End Try

    End Function

    Friend Function Proper(ByVal Input As String) As String
        Return ICase(Input)
    End Function

    Friend Function JustTheFilename(ByVal FullPath As String) As String
        ' Forward slashes count as separators here, so "a/b.txt" also gives "b.txt". Blank input
        ' gives "".
        If Trim(OnlyBackSlashes(FullPath)) <> "" Then
            FullPath = OnlyBackSlashes(FullPath)
            ' For "C:\a\b.txt" the last "\" is at position 5, so the name starts at 6, giving
            ' "b.txt". With no "\" the whole text is the name.
            Return Mid(FullPath, InStrRev(FullPath, "\", , CompareMethod.Text) + 1, Len(FullPath))
        Else
            Return ""
        End If
    End Function

    Friend Function JustTheFolder(ByVal FullPath As String) As String
        If Trim(FullPath) <> "" Then
            ' Reversing the text makes InStr find the last "\" counted from the end, and that many
            ' characters are cut off. For "C:\a\b.txt" (10 characters) the reversed text has its
            ' first "\" at 6, and 10 - 6 = 4 gives "C:\a", without a trailing separator. With no
            ' "\" the whole text comes back. Forward slashes are not treated as separators.
            Return Mid(FullPath, 1, Len(FullPath) - (InStr(strrev(FullPath), "\", CompareMethod.Text)))
        Else
            Return ""
        End If
    End Function

    Friend Function JustTheExtension(ByVal FullPath As String) As String
        Try
            If Trim(GStr(FullPath)) <> "" Then
                Dim found As Integer
                Dim flipped As String = strrev(FullPath)
                found = InStr(flipped, ".")
                ' For "b.txt" the reversed text has its dot at 4, so the start is 5 - 2 = 3 and
                ' the length is 3, giving "txt". With no dot the length is -1, Mid throws, and the
                ' Catch returns "".
                Return Mid(FullPath, Len(FullPath) - (found - 2), found - 1)
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Creates the target folder if it is missing, truncates or creates the file, and copies the
    ''' stream into it in 4096-byte chunks.
    ''' </summary>
    Friend Sub SaveStreamToFile(ByVal Path As String, ByVal Stream As System.IO.Stream)
        Const bufferSize As Integer = 4096
        Dim buffer() As Byte = New Byte(bufferSize - 1) {}
        Dim bytesRead As Integer = 0

        If Not IO.Directory.Exists(IO.Path.GetDirectoryName(Path)) Then IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Path))
        Dim f As New FileStream(Path, FileMode.Create)

        bytesRead = Stream.Read(buffer, 0, bufferSize)
        While (bytesRead > 0)
            f.Write(buffer, 0, bytesRead)
            Try
                ' The copy runs until a read returns no bytes, so a short read does not end it.
                bytesRead = Stream.Read(buffer, 0, bufferSize)
            Catch ex As Exception
                ' A failed read closes the file and passes the error on.
                f.Close()
                Throw
            End Try

        End While

        f.Close()
        ' The source stream is closed too, so the caller can't read from it again.
        Stream.Close()
    End Sub

    Private Function OnlyBackSlashes(ByVal Input As String) As String
        Input = Input.Replace("/", "\")
        Return Input
    End Function

    Friend Function strrev(ByVal Input As String) As String
        Dim Index As Integer
        Dim Ans As String = ""
        For Index = 0 To Input.Length - 1
            ' Copies characters from last to first. For example, "abc" becomes "cba".
            Ans = Ans & Mid(Input, Input.Length - Index, 1)
        Next
        Return Ans
    End Function

    Friend Function strstr(ByVal Item As String, ByVal Times As Integer) As String
        Dim Index As Integer
        Dim Ans As String = ""
        ' Times of zero or less give "".
        For Index = 1 To Times
            Ans = Ans & Item
        Next
        Return Ans
    End Function

    Friend Function MD5(ByVal Seed As String) As String
        ' ASCII encoding changes each non-ASCII character to "?" before hashing, so different
        ' strings of that kind can give the same hash.
        Dim SeedBytes() As Byte = Encoding.ASCII.GetBytes(Seed)
        Dim HashFunc As New MD5CryptoServiceProvider
        Dim MD5Hash() As Byte = HashFunc.ComputeHash(SeedBytes)

        ' Convert it to string
        Dim RegStyleHash As New System.Text.StringBuilder(MD5Hash.Length)
        For i As Integer = 0 To MD5Hash.Length - 1
            ' Two lowercase hex digits per byte give 32 characters. ByteArrayToHexString, by
            ' contrast, writes capitals.
            RegStyleHash.Append(MD5Hash(i).ToString("x2"))
        Next
        Return RegStyleHash.ToString
    End Function

    ''' <summary>
    ''' Opens the key read-only. A missing key or value gives "", as does any error, including a
    ''' hive value that matches no case and leaves Root as Nothing.
    ''' </summary>
    Friend Function ReadRegStr(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String) As String
        Dim Root As RegistryKey = Nothing
        Dim SubKey As RegistryKey = Nothing
        Dim ErrInfo As String
        Dim strRes As String = ""
        ErrInfo = ""

        Select Case Hive
            Case RegistryHive.ClassesRoot
                Root = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                Root = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                Root = Registry.CurrentUser
            Case RegistryHive.DynData
                ' DynData is read from the PerformanceData root.
                Root = Registry.PerformanceData
            Case RegistryHive.LocalMachine
                Root = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                Root = Registry.PerformanceData
            Case RegistryHive.Users
                Root = Registry.Users
        End Select
        Try
            SubKey = Root.OpenSubKey(Key, False)
            If SubKey IsNot Nothing Then
                ' CType converts a number held in the value to text. A value that can't become a
                ' string throws, and the Catch returns "".
                strRes = CType(SubKey.GetValue(ValueName), String)
            End If
            If strRes Is Nothing Then
                strRes = ""
            End If
        Catch Ex As Exception
            ErrInfo = Ex.Message
        End Try
        Return strRes
    End Function

    Friend Function ReadRegDWORD(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String) As Integer
        Dim Root As RegistryKey = Nothing
        Dim SubKey As RegistryKey = Nothing
        Dim ErrInfo As String
        Dim intRes As Integer = 0
        ErrInfo = ""

        Select Case Hive
            Case RegistryHive.ClassesRoot
                Root = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                Root = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                Root = Registry.CurrentUser
            Case RegistryHive.DynData
                Root = Registry.PerformanceData
            Case RegistryHive.LocalMachine
                Root = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                Root = Registry.PerformanceData
            Case RegistryHive.Users
                Root = Registry.Users
        End Select
        Try
            SubKey = Root.OpenSubKey(Key)
            If SubKey IsNot Nothing Then
                ' A missing value is Nothing, and CInt turns that into 0. A text value converts
                ' only if it is numeric, and otherwise the error is caught and 0 is returned.
                intRes = CInt(SubKey.GetValue(ValueName))
            End If
            ' Nothing stands for 0 for an Integer, so this test is a comparison with 0.
            If intRes = Nothing Then
                intRes = 0
            End If
        Catch Ex As Exception
            ErrInfo = Ex.Message
        End Try
        Return intRes
    End Function

    ''' <summary>
    ''' A missing key or value gives an empty array. A failure, for example a value that is not a
    ''' byte array, leaves Nothing, so callers have to handle both results.
    ''' </summary>
    Friend Function ReadRegBinary(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String) As Byte()
        Dim Root As RegistryKey = Nothing
        Dim SubKey As RegistryKey = Nothing
        Dim ErrInfo As String
        Dim bRes() As Byte = Nothing
        ErrInfo = ""

        Select Case Hive
            Case RegistryHive.ClassesRoot
                Root = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                Root = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                Root = Registry.CurrentUser
            Case RegistryHive.DynData
                Root = Registry.PerformanceData
            Case RegistryHive.LocalMachine
                Root = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                Root = Registry.PerformanceData
            Case RegistryHive.Users
                Root = Registry.Users
        End Select
        Try
            SubKey = Root.OpenSubKey(Key)

            If SubKey IsNot Nothing Then
                bRes = CType(SubKey.GetValue(ValueName), Byte())
            End If
            If bRes Is Nothing Then
                bRes = {}
            End If
        Catch Ex As Exception
            ErrInfo = Ex.Message
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Walks the parts of Key one level at a time. It creates each level, reopens it writable and
    ''' closes the parent once the child is open, so only the deepest key remains open for SetValue.
    ''' For "Software\X" it creates "Software", opens it, creates "X" under it, opens "X" and closes
    ''' "Software". Errors are swallowed and no result is returned.
    ''' </summary>
    Friend Sub WriteRegBinary(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, ByVal Value() As Byte)
        Dim Root As RegistryKey = Nothing
        Dim SubKey As RegistryKey = Nothing
        Dim ErrInfo As String
        Dim bRes() As Byte = Nothing
        ErrInfo = ""

        Select Case Hive
            Case RegistryHive.ClassesRoot
                Root = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                Root = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                Root = Registry.CurrentUser
            Case RegistryHive.DynData
                Root = Registry.PerformanceData
            Case RegistryHive.LocalMachine
                Root = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                Root = Registry.PerformanceData
            Case RegistryHive.Users
                Root = Registry.Users
        End Select

        Try
            Dim colTmp() As String = Split(Key, "\", -1, CompareMethod.Text)
            For Index As Integer = 0 To colTmp.Length - 1
                If SubKey Is Nothing Then
                    Root.CreateSubKey(colTmp(Index)).Close()
                    SubKey = Root.OpenSubKey(colTmp(Index), True)
                Else
                    SubKey.CreateSubKey(colTmp(Index)).Close()
                    Dim objParent As RegistryKey = SubKey
                    SubKey = SubKey.OpenSubKey(colTmp(Index), True)
                    objParent.Close()
                End If
            Next
            ' A Byte array is stored as a binary registry value.
            SubKey.SetValue(ValueName, Value)
            SubKey.Close()
        Catch Ex As Exception
            ErrInfo = Ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Writes an application manifest named after EXEName that declares a dependency on version 6
    ''' of the platform's common-controls assembly. Description is escaped for XML and used both as
    ''' the assembly name and as the description.
    ''' </summary>
    Friend Sub CreateManifest(ByVal EXEName As String, ByVal Path As String, ByVal Description As String)
        Dim strAns As String = ""
        strAns = strAns & "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>"
        strAns = strAns & "<assembly xmlns=""urn:schemas-microsoft-com:asm.v1"" manifestVersion=""1.0"">"
        strAns = strAns & "<assemblyIdentity"
        strAns = strAns & "   version=""1.0.0.0"""
        strAns = strAns & "   processorArchitecture=""X86"""
        strAns = strAns & "   name=""" & System.Security.SecurityElement.Escape(Description) & """"
        strAns = strAns & "   type=""win32"""
        strAns = strAns & "/>"
        strAns = strAns & "<description>" & System.Security.SecurityElement.Escape(Description) & "</description>"
        strAns = strAns & "<dependency>"
        strAns = strAns & "   <dependentAssembly>"
        strAns = strAns & "     <assemblyIdentity"
        strAns = strAns & "       type=""win32"""
        strAns = strAns & "       name=""Microsoft.Windows.Common-Controls"""
        strAns = strAns & "       version=""6.0.0.0"""
        strAns = strAns & "       processorArchitecture=""X86"""
        strAns = strAns & "       publicKeyToken=""6595b64144ccf1df"""
        strAns = strAns & "       language=""*"""
        strAns = strAns & "     />"
        strAns = strAns & "   </dependentAssembly>"
        strAns = strAns & "</dependency>"
        strAns = strAns & "</assembly>"
        ' Adds the separator so the folder and file name join correctly.
        If Mid(Path, Len(Path), 1) <> "\" Then Path = Path & "\"
        ' An existing manifest is never replaced.
        If File.Exists(Path & EXEName & ".manifest") = False Then
            Dim SW As StreamWriter = File.CreateText(Path & EXEName & ".manifest")
            SW.Write(strAns)
            SW.Close()
        End If
    End Sub

    Private Const INTERNET_RAS_INSTALLED As Long = &H10

    ''' <summary>
    ''' Asks the platform's connected-state call for its flags. It returns True when the call
    ''' succeeds and any one of the tested flag bits is set. A success with none of them set falls
    ''' through to the final False.
    ''' </summary>
    Friend Function IsOnline() As Boolean
        Dim b As Boolean
        Dim Flags As Integer

        b = InternetGetConnectedState(Flags, 0)

        If b = True Then
            If (Flags And INTERNET_CONNECTION_LAN) <> 0 Then
                Return True
            ElseIf (Flags And INTERNET_CONNECTION_MODEM) <> 0 Then
                Return True
            ElseIf (Flags And 4) <> 0 Then
                Return True
            ElseIf (Flags And INTERNET_RAS_INSTALLED) <> 0 Then
                Return True
            End If
        Else
            Return False
        End If
        Return False
    End Function

    Friend Function IsConnected() As Boolean
        Return IsOnline()
    End Function

    ''' <summary>
    ''' Besides Nothing and DBNull, values go through CStr, which formats numbers and dates using
    ''' the current culture.
    ''' </summary>
    Public Function GStr(ByVal Input As Object) As String
        If Input Is Nothing OrElse TypeOf Input Is DBNull Then Return ""
        Return CStr(Input)
    End Function

    ''' <summary>
    ''' Reads the leading number as Val does, so "2 HR" gives 2. Blank, Nothing and DBNull give 0.
    ''' </summary>
    Public Function GVal(ByVal Input As Object) As Double
        Return Val(GStr(Input))
    End Function

    ''' <summary>
    ''' "True", "Yes", "Y", "On" and any nonzero number give True, ignoring case; anything else
    ''' gives False.
    ''' </summary>
    Public Function GBool(ByVal Input As Object) As Boolean
        Dim strInput As String = GStr(Input).Trim.ToUpper
        ' The numeric test runs first, so "0" and "0.0" give False and "2" gives True before the
        ' word list is checked.
        If IsNumeric(strInput) Then Return GVal(strInput) <> 0
        Return strInput = "TRUE" OrElse strInput = "YES" OrElse strInput = "Y" OrElse strInput = "ON"
    End Function

    ''' <summary>
    ''' A date as it is, or text read as a date; anything else throws.
    ''' </summary>
    Public Function GDate(ByVal Input As Object) As Date
        If TypeOf Input Is Date Then Return CDate(Input)
        Return CDate(GStr(Input))
    End Function

    ''' <summary>
    ''' A single generator shared by the whole module. Random is not thread-safe, so GRand locks on
    ''' it.
    ''' </summary>
    Private objRandom As New Random

    ''' <summary>
    ''' A random whole number from Min to Max, both included.
    ''' </summary>
    Friend Function GRand(ByVal Min As Integer, ByVal Max As Integer) As Integer
        ' Max + 1 has to fit in an Integer, so Max must be below Integer.MaxValue, and Min greater
        ' than Max makes Next throw.
        SyncLock objRandom
            Return objRandom.Next(Min, Max + 1)
        End SyncLock
    End Function

    ''' <summary>
    ''' Puts the platform's separator in place of backslashes and slashes and drops doubled
    ''' separators, keeping the two that lead a UNC path.
    ''' </summary>
    Friend Function SafePath(ByVal Path As String) As String
        Dim sep As String = IO.Path.DirectorySeparatorChar
        Dim strAns As String = GStr(Path).Replace("\", sep).Replace("/", sep)
        ' The leading pair is noted before the collapse and added back afterwards, so a UNC path
        ' keeps its two separators.
        Dim strLead As String = If(strAns.StartsWith(sep & sep), sep, "")
        ' A single Replace pass turns four separators into two, which is why it loops. On Windows,
        ' "//srv\share\\a" collapses to "\srv\share\a", and the saved lead makes it
        ' "\\srv\share\a".
        Do While strAns.Contains(sep & sep)
            strAns = strAns.Replace(sep & sep, sep)
        Loop
        Return strLead & strAns
    End Function

    ''' <summary>
    ''' Writes to the event log under Source; where there is no event log it goes to the debug
    ''' output.
    ''' </summary>
    Friend Sub CreateEventLog(ByVal Source As String, ByVal Message As String, ByVal EntryType As EventLogEntryType)
        Try
            ' Registers the source under the Application log the first time. When that lacks
            ' rights, or any other step fails, the message goes to Debug.WriteLine, which release
            ' builds leave out.
            If Not EventLog.SourceExists(Source) Then EventLog.CreateEventSource(Source, "Application")
            EventLog.WriteEntry(Source, Message, EntryType)
        Catch ex As Exception
            Debug.WriteLine(Source & ": " & Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a string value. With CreateKey the missing keys on the way are made; without it a
    ''' missing key gives False, and so does any failure.
    ''' </summary>
    Friend Function WriteRegStr(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, ByVal Value As String, Optional ByVal CreateKey As Boolean = True) As Boolean
        Try
            Dim Root As RegistryKey = RegistryKey.OpenBaseKey(Hive, RegistryView.Default)
            Dim SubKey As RegistryKey
            If CreateKey Then
                ' CreateSubKey builds every missing level in one call and opens the key writable.
                SubKey = Root.CreateSubKey(Key)
            Else
                SubKey = Root.OpenSubKey(Key, True)
            End If
            If SubKey Is Nothing Then Return False
            SubKey.SetValue(ValueName, Value, RegistryValueKind.String)
            SubKey.Close()
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Friend Function StringToStream(ByVal Input As String) As Stream
        ' GetBytes adds no byte-order mark. StreamToString reads the bytes back as UTF-8, so the
        ' two functions round-trip.
        Return New MemoryStream(Encoding.UTF8.GetBytes(GStr(Input)))
    End Function

    ''' <summary>
    ''' Reads the whole stream from its start.
    ''' </summary>
    Friend Function StreamToString(ByVal Input As Stream) As String
        ' Rewinds first, so the stream must be seekable. The reader is not closed, so Input stays
        ' open for the caller.
        Input.Position = 0
        Return New StreamReader(Input).ReadToEnd()
    End Function

    Friend Function StringToByteArray(ByVal Input As String) As Byte()
        ' Encoding.Default is the system ANSI code page on .NET Framework and UTF-8 on .NET Core.
        ' Characters the code page can't hold are lost, and DecodeHex decodes with the same
        ' encoding.
        Return Encoding.Default.GetBytes(GStr(Input))
    End Function

    Friend Function NoDashes(ByVal Input As String) As String
        Return GStr(Input).Replace("-", "")
    End Function

    ''' <summary>
    ''' Groups of four joined by dashes: a 20-character serial shows as 24 characters.
    ''' </summary>
    Friend Function PutDashes(ByVal Input As String) As String
        Dim strAns As String = NoDashes(Input)
        ' Inserts from the back so earlier positions stay valid. For 20 characters the loop starts
        ' at (19 \ 4) * 4 = 16 and inserts at 16, 12, 8 and 4. For four or fewer characters the
        ' loop doesn't run, and no dash is added.
        For i As Integer = ((strAns.Length - 1) \ 4) * 4 To 4 Step -4
            strAns = strAns.Insert(i, "-")
        Next
        Return strAns
    End Function

    ''' <summary>
    ''' The serial's alphabet, as GetRandVal draws it: "0" is the zero digit, and I, O and 1 are
    ''' left out. Numbers are written with it in base 33, so one character holds up to 32 and two
    ''' hold up to 1088.
    ''' </summary>
    Private Const SerialDigits As String = "0ABCDEFGHJKLMNPQRSTUVWXYZ23456789"

    ''' <summary>
    ''' The loop body runs at least once, so 0 gives "0". For example, 34 gives remainder 1 ("A")
    ''' and quotient 1 ("A"), so the result is "AA". A negative number makes a negative index and
    ''' throws.
    ''' </summary>
    Friend Function NumToStr(ByVal Number As Integer) As String
        Dim strAns As String = ""
        Do
            strAns = SerialDigits.Chars(Number Mod SerialDigits.Length) & strAns
            Number = Number \ SerialDigits.Length
        Loop While Number > 0
        Return strAns
    End Function

    ''' <summary>
    ''' The inverse of NumToStr; a character outside the alphabet counts as 0.
    ''' </summary>
    Friend Function StrToNum(ByVal Input As String) As Integer
        Dim intAns As Integer = 0
        For Each c As Char In GStr(Input).ToUpper
            ' Upper-casing lets lowercase input decode. "AA" gives 1 * 33 + 1 = 34. Six characters
            ' stay within Integer because 33 to the 6th power is about 1.29 billion, but longer
            ' inputs can overflow and throw.
            intAns = intAns * SerialDigits.Length + Math.Max(SerialDigits.IndexOf(c), 0)
        Next
        Return intAns
    End Function

    ''' <summary>
    ''' Each character's byte in the default code page as two hex digits.
    ''' </summary>
    Friend Function EncodeHex(ByVal Input As String) As String
        Return ByteArrayToHexString(StringToByteArray(Input))
    End Function

    Friend Function DecodeHex(ByVal Input As String) As String
        ' The array length is the text length divided by 2, so an odd final digit is ignored and
        ' empty text gives "". A pair that isn't hex throws a FormatException.
        Dim bytes(GStr(Input).Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(Input.Substring(i * 2, 2), 16)
        Next
        Return Encoding.Default.GetString(bytes)
    End Function

    Friend Function ByteArrayToHexString(ByVal Input() As Byte) As String
        Dim sb As New StringBuilder(Input.Length * 2)
        For Each b As Byte In Input
            sb.Append(b.ToString("X2"))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' True when the file exists and cannot be opened for this process alone.
    ''' </summary>
    Friend Function IsFileInUse(ByVal Path As String) As Boolean
        If Not File.Exists(Path) Then Return False
        Try
            ' Opening with FileShare.None fails with an IOException while another handle holds the
            ' file. Other errors, such as being denied access, are not caught here.
            Using f As New FileStream(Path, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
            Return False
        Catch ex As IOException
            Return True
        End Try
    End Function

    ''' <summary>
    ''' The vendor's own machines are not known to this library, so no machine counts as one.
    ''' </summary>
    Friend Function IsDR1Machine() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Pings running now, and what each finished ping found (a Host with Alive set).
    ''' </summary>
    Friend ActiveWorkers As Integer = 0
    ''' <summary>
    ''' The synchronized wrapper serializes adds that come from several threads.
    ''' </summary>
    Friend HostResults As ArrayList = ArrayList.Synchronized(New ArrayList)

    Friend Function SendPing(ByVal IP As String, ByVal Timeout As Integer) As Boolean
        Try
            Using objPing As New Net.NetworkInformation.Ping
                ' The timeout is in milliseconds. A bad address or any other exception counts as
                ' no reply.
                Return objPing.Send(IP, Timeout).Status = Net.NetworkInformation.IPStatus.Success
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Pings every address 1 to 254 of Address's network (its first three bytes), each through a
    ''' Host, and waits until each ping has come back or timed out.
    ''' </summary>
    Friend Sub InitializePartialNetwork(ByVal Address As System.Net.IPAddress)
        Dim bytes() As Byte = Address.GetAddressBytes
        ' Rewraps the list if it was replaced by one that is not synchronized.
        If Not HostResults.IsSynchronized Then HostResults = ArrayList.Synchronized(HostResults)
        ' Results that were already in the list before this sweep don't count towards its 254.
        Dim intStart As Integer = HostResults.Count
        For i As Integer = 1 To 254
            ' Replaces the last of the four address bytes, keeping the first three.
            bytes(3) = CByte(i)
            ' No reference to the Host is kept, so this sweep reads its results only through
            ' HostResults.
            Dim objHost As New Host(New System.Net.IPAddress(bytes).ToString, Guid.NewGuid)
        Next
        Dim dtLimit As Date = Now.AddSeconds(30)
        ' Polls every 20 ms and stops once 254 new results have arrived or 30 seconds have passed,
        ' whichever comes first.
        Do While HostResults.Count - intStart < 254 And Now < dtLimit
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Lists the IP of each live host in HostResults and counts them.
    ''' </summary>
    Friend Sub GetARPCache(ByRef Computers As ArrayList, ByRef Count As Integer)
        ' ToArray takes a snapshot, so results added during the loop don't disturb the For Each.
        ' Computers must already exist, and Count includes any items it held before.
        For Each objHost As Host In HostResults.ToArray
            If objHost.Alive Then Computers.Add(objHost.IP)
        Next
        Count = Computers.Count
    End Sub

    ''' <summary>
    ''' Settings of the lab client: where logs are gathered, whose logs they are, and whether this
    ''' station runs in synchronous mode, in which it copies no logs.
    ''' </summary>
    Friend TempLocation As String = IO.Path.GetTempPath
    Friend CredentialsID As String = Environment.UserName
    Friend Synchronous As Boolean = False

    ''' <summary>
    ''' The path to reach Path by from other machines. Without mapped drive letters, as here, that
    ''' is the path itself.
    ''' </summary>
    Friend Function UNCPath(ByVal Path As String) As String
        Return Path
    End Function

End Module
