' Shared helpers for the application: error and diagnostic logging to fixed files, string and path
' utilities, and a settings store. LoadSettings must run first. It sets the user and machine XML
' file paths and loads each file into an in-memory dbPacket. GetSetting, SaveSetting,
' RemoveSetting and MergeSettings route a name to a store by its leading User\ or Machine\
' segment, and use the user store for any other name. Every call that changes settings rewrites
' the whole XML file of the store it touched. Most routines trap errors with On Error, pass the
' message to DealError and return their current value.
Imports System.IO
Imports UCClient
Imports System.Text
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Module Common

	Public gAppDisplayName As String = ""
	''' <summary>
	''' Set by LoadSettings from the display name with spaces removed, and used as the folder name
	''' under the common and per-user application data folders.
	''' </summary>
	Public gAppName As String = ""

	''' <summary>
	''' Both packets are replaced by LoadSettings. Before that call they hold only empty packets,
	''' and the file paths below are unset.
	''' </summary>
	Public xMachineSettings As New dbPacket
	Public xUserSettings As New dbPacket

	Public gMachineFile As String
	Public gUserFile As String

	''' <summary>
	''' Lock object that serializes DiagnosticsOutput across threads.
	''' </summary>
	Private mrDebug As New Object


	''' <summary>
	''' Logging must never raise, so On Error Resume Next swallows any failure here, including a
	''' locked or unwritable log file.
	''' </summary>
	Public Sub DealError(ByVal errl As String)

		On Error Resume Next
		' The log is bounded by deleting it once it passes 1,000,000 bytes, so older entries are
		' lost rather than trimmed.
		If System.IO.File.Exists("c:\uc.log") Then If FileLen("c:\uc.log") > 1000000 Then Kill("c:\uc.log")
		Dim oWriter As New StreamWriter("c:\uc.log", True)
		oWriter.WriteLine(Now() & "  " & errl)
		oWriter.Close()

	End Sub
	''' <summary>
	''' With bRaw the hyphens are removed, giving 32 lowercase hex characters instead of the
	''' 36-character hyphenated form.
	''' </summary>
	Public Function GetGuid(Optional ByVal bRaw As Boolean = False) As String

		On Error GoTo DealError
		If bRaw Then
			GetGuid = Replace(System.Guid.NewGuid.ToString.ToLower, "-", "")
		Else
			GetGuid = System.Guid.NewGuid.ToString.ToLower

		End If
		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.GetGuid")
		Exit Function
	End Function

	''' <summary>
	''' The match ignores case because of UCase. Any other text, including an empty one, falls out
	''' of the Select and returns the Boolean default False.
	''' </summary>
	Public Function IsTrue(ByVal txt As String) As Boolean

		On Error GoTo DealError
		Select Case UCase(txt)
			Case "1", "YES", "TRUE", "ON", "Y"
				Return True
		End Select
		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.IsTrue")
		Exit Function
	End Function
	''' <summary>
	''' Returns the opposite of IsTrue, except that an error makes both return False.
	''' </summary>
	Public Function IsFalse(ByVal txt As String) As Boolean

		On Error GoTo DealError
		Select Case UCase(txt)
			Case "1", "YES", "TRUE", "ON", "Y"
				Return False
		End Select
		Return True
		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.IsFalse")
		Exit Function
	End Function

	''' <summary>
	''' Hashes the UTF-16 little-endian bytes of the text with MD5 and returns 32 uppercase hex
	''' digits. Empty text gives an empty string instead of a hash.
	''' </summary>
	Public Function EncodeHash(ByVal sText As String) As String

		On Error GoTo DealError
		Dim iEncoder As Encoder
		Dim iCSP As MD5CryptoServiceProvider
		Dim aBytesIn() As Byte
		Dim aBytesOut() As Byte
		Dim stBuilder As New StringBuilder
		Dim i As Integer

		If Len(sText) = 0 Then Return ""

		iEncoder = System.Text.Encoding.Unicode.GetEncoder()
		iCSP = New MD5CryptoServiceProvider()

		' The array gets 2n+1 bytes while the encoder fills 2n, so the hash covers one trailing
		' zero byte as well. Changing this size changes every hash produced.
		ReDim aBytesIn(sText.Length * 2)
		iEncoder.GetBytes(sText.ToCharArray, 0, sText.Length, aBytesIn, 0, True)

		aBytesOut = iCSP.ComputeHash(aBytesIn)

		For i = 0 To aBytesOut.Length - 1
			stBuilder.Append(aBytesOut(i).ToString("X2"))
		Next
		EncodeHash = stBuilder.ToString()
		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.EncodeHash")
		Exit Function
	End Function
	Public Function Proper(ByVal st As String, Optional ByVal SentencesOnly As Boolean = False) As String

		On Error GoTo DealError
		Dim x As Integer
		Dim t As String

		If InStr(st, "|") > 0 Then st = Mid(st, InStr(st, "|") + 1)
		Proper = ""
		For x = 1 To Len(st)
			t = Mid(st, x, 1)
			' A character is upper-cased when the previous output character is in the set, or when
			' it is first. Right("." & Proper, 1) yields "." for an empty result. "ab cd-ef" gives
			' "Ab Cd-Ef". With SentencesOnly, "ab. cd" gives "Ab. cd", because only the character
			' right after the period is raised.
			If InStr(IIf(SentencesOnly, "", " -") & ".{", Right("." & Proper, 1)) Then Proper = Proper & UCase(t) Else Proper = Proper & LCase(t)

		Next
		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.Proper")
		Exit Function
	End Function
	Public Function Occur(ByVal sString1 As String, ByVal sString2 As String) As Integer

		On Error GoTo DealError
		' sString2 is a regular expression, not literal text, so "a.c" also counts "abc". An
		' invalid pattern is logged and gives 0.
		Return Regex.Matches(sString1, sString2).Count
		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.Occur")
		Exit Function
	End Function

	''' <summary>
	''' Collects characters from the end until the last backslash. "c:\a\b.txt" gives "b.txt", and a
	''' name without a backslash comes back whole. Forward slashes are not treated as separators.
	''' </summary>
	Public Function FileEnd(ByVal FName As String) As String

		On Error GoTo DealError
		Dim x As Integer
		Dim c As String

		FileEnd = ""
		For x = 1 To Len(FName)
			c = Mid(FName, Len(FName) - x + 1, 1)
			If c = "\" Then Exit For
			FileEnd = c & FileEnd
		Next
		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.FileEnd")
		Exit Function
	End Function
	Public Function FilePath(ByVal FName As String) As String

		On Error GoTo DealError
		Dim x As Integer


		FilePath = ""
		If Len(Trim(FName)) = 0 Then Return FilePath
		For x = Len(FName) To 1 Step -1
			If Mid(FName, x, 1) = "\" Then Exit For

		Next
		' Returns the folder without a trailing backslash, so "c:\a\b.txt" gives "c:\a". With no
		' backslash the loop leaves x at 0, Left raises, and the error path returns "".
		FilePath = Left(FName, x - 1)
		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.FilePath")
		Exit Function

	End Function

	Public Sub LoadSettings(ByVal sAppName As String)

		On Error GoTo DealError
		Dim sText As String

		' An empty name falls back to the assembly name, which then names both settings folders.
		If Len(sAppName) = 0 Then sAppName = My.Application.Info.AssemblyName

		gAppDisplayName = sAppName
		gAppName = Replace(sAppName, " ", "")

		gMachineFile = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & gAppName & "\Settings.xml"
		If System.IO.File.Exists(gMachineFile) Then
			sText = My.Computer.FileSystem.ReadAllText(gMachineFile)
			xMachineSettings = UCDatabase.StringToPacket(sText)

		Else
			' A missing file only creates its folder, so a later save can write Settings.xml
			' there.
			System.IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & gAppName)

		End If
		' A packet with no entries, whether from a missing file or an empty parse, is replaced by
		' a fresh root packet named MachineSettings.
		If xMachineSettings.Count = 0 Then xMachineSettings = New dbPacket("MachineSettings")

		gUserFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & gAppName & "\Settings.xml"
		If System.IO.File.Exists(gUserFile) Then
			sText = My.Computer.FileSystem.ReadAllText(gUserFile)
			xUserSettings = UCDatabase.StringToPacket(sText)

		Else
			System.IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & gAppName)

		End If
		If xUserSettings.Count = 0 Then xUserSettings = New dbPacket("UserSettings")

		Exit Sub


DealError:
		DealError(Err.Description & " @ modConfiguration.LoadSettings")
		Exit Sub
	End Sub
	Public Function GetSetting(ByVal sName As String, Optional ByVal oDefault As Object = "") As Object

		On Error GoTo DealError

		If Left(sName, 1) = "\" Then sName = Mid(sName, 2)

		' InStr(sName & "\", "\") - 1 is the length of the first segment. The appended backslash
		' makes it work for names with no separator. "Machine\Ports\Com" reads key "Ports\Com"
		' from the machine store, and "Ports" reads "Ports" from the user store.
		If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
			sName = Mid(sName, InStr(sName & "\", "\") + 1)
			GetSetting = xUserSettings.Value(sName, oDefault)

		ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
			sName = Mid(sName, InStr(sName & "\", "\") + 1)
			GetSetting = xMachineSettings.Value(sName, oDefault)

		Else
			GetSetting = xUserSettings.Value(sName, oDefault)

		End If

		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.GetSetting")
		Exit Function
	End Function

	Public Function GetSettingPacket(ByVal sName As String, Optional ByVal bCanCreate As Boolean = False) As dbPacket

		On Error GoTo DealError

		If Left(sName, 1) = "\" Then sName = Mid(sName, 2)

		If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
			sName = Mid(sName, InStr(sName & "\", "\") + 1)
			' bCanCreate is passed through to SubPacket, so routing here matches GetSetting
			' exactly.
			GetSettingPacket = xUserSettings.SubPacket(sName, bCanCreate)

		ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
			sName = Mid(sName, InStr(sName & "\", "\") + 1)
			GetSettingPacket = xMachineSettings.SubPacket(sName, bCanCreate)
		Else
			GetSettingPacket = xUserSettings.SubPacket(sName, bCanCreate)

		End If

		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.GetSettingPacket")
		Exit Function
	End Function

	Public Sub SaveSetting(ByVal sName As String, ByVal oValue As Object)

		On Error GoTo DealError

		If Left(sName, 1) = "\" Then sName = Mid(sName, 2)
		If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
			sName = Mid(sName, InStr(sName & "\", "\") + 1)
			xUserSettings.Value(sName) = oValue
			' Each save overwrites the whole user file with the packet's XML, so gUserFile must
			' already be set by LoadSettings.
			My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXml, False)

		ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
			sName = Mid(sName, InStr(sName & "\", "\") + 1)
			xMachineSettings.Value(sName) = oValue
			My.Computer.FileSystem.WriteAllText(gMachineFile, xMachineSettings.OuterXml, False)

		Else
			xUserSettings.Value(sName) = oValue
			My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXml, False)

		End If
		Exit Sub

DealError:
		DealError(Err.Description & "  @  Common.SaveSetting")
		Exit Sub
	End Sub

	''' <summary>
	''' Routes names the same way as SaveSetting and rewrites the affected store's file after
	''' removing the entry.
	''' </summary>
	Public Sub RemoveSetting(ByVal sName As String)

		On Error GoTo DealError

		If Left(sName, 1) = "\" Then sName = Mid(sName, 2)
		' A leading User\ or Machine\ selects the store and is stripped. Any other name is removed
		' from the user settings exactly as given, where SaveSetting put it.
		If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
			sName = Mid(sName, InStr(sName & "\", "\") + 1)
			xUserSettings.Remove(sName)
			My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXml, False)

		ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
			sName = Mid(sName, InStr(sName & "\", "\") + 1)
			xMachineSettings.Remove(sName)
			My.Computer.FileSystem.WriteAllText(gMachineFile, xMachineSettings.OuterXml, False)

		Else
			xUserSettings.Remove(sName)
			My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXml, False)

		End If
		Exit Sub

DealError:
		DealError(Err.Description & "  @  Common.RemoveSetting")
		Exit Sub
	End Sub

	Public Sub MergeSettings(ByVal sName As String, ByVal Packet As dbPacket)

		On Error GoTo DealError
		Dim oPacket As dbPacket = Nothing
		Dim bIsUser As Boolean = False

		' The target path is sName plus the packet's own name. With sName "Machine\Devices" and a
		' packet named "Modem", the merge goes into the machine store under "Devices\Modem". With
		' an empty sName, the leading backslash is stripped and "Modem" lands in the user store.
		sName = sName & "\" & Packet.Name

		If Left(sName, 1) = "\" Then sName = Mid(sName, 2)
		If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
			oPacket = xUserSettings
			bIsUser = True
			sName = Mid(sName, InStr(sName & "\", "\") + 1)

		ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
			oPacket = xMachineSettings
			sName = Mid(sName, InStr(sName & "\", "\") + 1)

		Else
			oPacket = xUserSettings
			bIsUser = True

		End If

		' An empty remaining path, as from "User" alone, merges straight into the store's root.
		' Otherwise the sub-packet is created if it is missing.
		If Len(sName) Then oPacket = oPacket.SubPacket(sName, True)
		If oPacket IsNot Nothing Then oPacket.Merge(Packet)

		' The store file is rewritten even when no merge took place.
		If bIsUser Then
			My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXml, False)
		Else
			My.Computer.FileSystem.WriteAllText(gMachineFile, xMachineSettings.OuterXml, False)
		End If

		Exit Sub
DealError:
		DealError(Err.Description & "  @  Common.MergeSettings")
		Exit Sub
	End Sub

	Public Function GetHex(ByVal h As String) As String

		On Error GoTo DealError

		GetHex = ""
		Do While Len(h)
			' Each character becomes its Asc code as two hex digits plus a space, so "AB" gives
			' "41 42 " with a trailing space.
			GetHex = GetHex & Right("0" & Hex(Asc(h)), 2) & " "
			h = Mid(h, 2)
		Loop
		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.GetHex")
		Exit Function
	End Function
    Public Function GetHex(ByVal Bytes() As Byte, Optional ByVal iStart As Integer = 0, Optional ByVal iLength As Integer = 0) As String

        On Error GoTo DealError
        Dim i As Integer

        GetHex = ""
        ' iStart is a zero-based index. With iLength=0 the dump runs from iStart to the last byte,
        ' so the defaults dump the whole array.
        If iLength = 0 Then iLength = UBound(Bytes) + 1 - iStart
        ' An index out of range raises inside the loop. The error path then returns the bytes
        ' dumped so far, because GetHex already holds them.
        For i = iStart To iStart + iLength - 1
            GetHex = GetHex & Right("0" & Hex(Bytes(i)), 2) & " "
        Next
        Exit Function

DealError:
        DealError(Err.Description & "  @  Common.GetHex")
        Exit Function
    End Function
	Public Function Exist(ByVal fn As String) As Boolean

		On Error GoTo DealError
		Exist = False
		Dim ex As Integer = -1

		' This replaces the DealError handler. Any failure in Dir sets ex to 0 and resumes, so the
		' result becomes False instead of being logged.
		On Error GoTo NotFound

		If Len(fn) = 0 Then Exit Function
		' Dir accepts wildcards, so a pattern such as "c:\*.txt" is True when any file matches.
		If Len(Dir(fn)) = 0 Then Exit Function

		Exist = CBool(ex)
		Exit Function

NotFound:
		ex = 0
		Resume Next

DealError:
		DealError(Err.Description & "  @  Common.Exist")
		Exit Function
	End Function

	Public Function NiceDateTime(ByVal dDate As Object) As String

		On Error GoTo DealError
		Dim dDateTime As Date
		Dim dTime As TimeSpan

		If TypeOf dDate Is Date Then
			dDateTime = CDate(dDate)
		Else
			' Nothing or an empty value returns "". Other values must convert through CDate, or
			' the error path returns Nothing.
			If Len(dDate & "") = 0 Then Return ""
			dDateTime = CDate(dDate)
		End If

		dTime = dDateTime.TimeOfDay

		' Today's times come back as the TimeSpan text, for example "14:05:00".
		If dDateTime.Date = Date.Today Then Return dTime.ToString

		If dDateTime.Date = DateAdd(DateInterval.Day, -1, Date.Today) Then Return "Yesterday"

		' Dates two to seven days back get their weekday name. Weekday with Sunday first yields 1
		' to 7, which indexes Choose. Future and older dates fall through to the culture's short
		' date.
		If dDateTime.Date >= DateAdd(DateInterval.Day, -7, Date.Today) And dDateTime.Date <= DateAdd(DateInterval.Day, -2, Date.Today) Then Return Choose(Weekday(dDateTime, FirstDayOfWeek.Sunday), "Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday")

		Return Format(dDateTime, "d")

		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.NiceDateTime")
		Exit Function
	End Function
	Public Function ZTrim(ByVal sText As String) As String

		On Error GoTo DealError
		' Cuts at the first null character and trims spaces. "ab \0xyz" gives "ab". The appended
		' vbNullChar means text without one is kept whole.
		Return Trim(Left(sText, InStr(sText & vbNullChar, vbNullChar) - 1))

		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.ZTrim")
		Exit Function
	End Function
	Public Function CreateNetObject(ByVal sAssembly As String, ByVal sClass As String) As Object

		On Error GoTo DealError
		Dim tAssembly As System.Reflection.Assembly

		tAssembly = System.Reflection.Assembly.Load(sAssembly)
		' The second argument makes the class-name lookup ignore case. CreateInstance returns
		' Nothing when the type is not found, and a failed load is logged and also gives Nothing.
		Return tAssembly.CreateInstance(sClass, True)

		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.CreateNetObject")
		Exit Function
	End Function

	Public Function CreateNetObjectFrom(ByVal sAssembly As String, ByVal sClass As String) As Object

		On Error GoTo DealError
		Dim tAssembly As System.Reflection.Assembly

		' LoadFile takes a file path and throws on a relative one, unlike Load above, which takes
		' an assembly name.
		tAssembly = System.Reflection.Assembly.LoadFile(sAssembly)

		Return tAssembly.CreateInstance(sClass, True)

		Exit Function

DealError:
		DealError(Err.Description & "  @  Common.CreateNetObjectFrom")
        Exit Function
    End Function
    Public Function DigitsOnly(ByVal txt As String, Optional ByVal AllowSpace As Boolean = False) As String

        On Error GoTo DealError

        DigitsOnly = ""
        Do While Len(txt) > 0
            ' Input stops at the first carriage return, so only the first line is scanned.
            If Asc(Left(txt, 1)) = 13 Then Exit Do
            If InStr("0123456789*#", Left(txt, 1)) Then DigitsOnly = DigitsOnly & Left(txt, 1)
            ' With AllowSpace, one of . ( ) + is kept only when the next non-blank character
            ' within ten is a digit. The appended "x" avoids an empty Left. "(555) 123-4567" gives
            ' "(555) 1234567", and without AllowSpace gives "5551234567".
            If AllowSpace And InStr(".()+", Left(txt, 1)) And CBool(InStr("0123456789", Left(Trim(Mid(txt, 2, 10)) & "x", 1))) Then DigitsOnly = DigitsOnly & Left(txt, 1)
            ' A space is added only after a non-space output character, so runs collapse to one
            ' space and the result never starts with a space.
            If AllowSpace And Left(txt, 1) = " " And Right(" " & DigitsOnly, 1) <> " " Then DigitsOnly = DigitsOnly & " "
            txt = Mid(txt, 2)
        Loop

        Exit Function

DealError:
        DealError(Err.Description & " @ basGlobal.DigitsOnly")
        Exit Function
    End Function

    Public Function WordsOnly(ByVal txt As String) As String

        On Error GoTo DealError
        Dim NeedComma As Boolean

        ' Runs of letters and digits are kept and separated by single commas: "ab  cd" gives
        ' "AB,CD" and " x" gives "X".
        WordsOnly = ""
        txt = UCase(txt)
        ' Despite its name, NeedComma is True right after a kept character. A separator clears it,
        ' so a comma is added only when a separator came between two kept runs: "a-b9" gives
        ' "A,B9".
        NeedComma = True
        Do While Len(txt) > 0
            If InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890", Left(txt, 1)) Then
                If Not NeedComma And Len(WordsOnly) > 0 Then WordsOnly = WordsOnly & ","
                WordsOnly = WordsOnly & Left(txt, 1)
                NeedComma = True
            Else
                NeedComma = False
            End If
            txt = Mid(txt, 2)
        Loop

        Exit Function

DealError:
        DealError(Err.Description & " @ basGlobal.WordsOnly")
        Exit Function
    End Function

    Friend Sub DiagnosticsOutput(ByVal sText1 As String, Optional ByVal sText2 As String = "", Optional ByVal sText3 As String = "", Optional ByVal sText4 As String = "")

        On Error Resume Next
        ' Static, so once the sink switches to the temp folder, later calls keep using it.
        Static sLogFile As String = "c:\ucdiag.log"
        Dim oStream As System.IO.StreamWriter = Nothing

        SyncLock (mrDebug)

            ' The file is deleted once it exceeds 20,000,000 bytes, then recreated by the append
            ' below.
            If System.IO.File.Exists(sLogFile) Then If FileLen(sLogFile) > 20 * 1000 * 1000 Then Kill(sLogFile)
            If (oStream Is Nothing) Then
                oStream = New System.IO.StreamWriter(sLogFile, True)
                ' A constructor that throws never yields Nothing. Here, On Error Resume Next skips
                ' the assignment, so oStream stays Nothing and this test sends logging to the temp
                ' folder.
                If oStream Is Nothing Then
                    sLogFile = My.Computer.FileSystem.SpecialDirectories.Temp & "\ucdiag.log"
                    oStream = New System.IO.StreamWriter(sLogFile, True)
                End If
            End If

            If oStream Is Nothing Then Exit Sub

            ' Only non-empty extra parts are joined, each after a tab. The stream is opened and
            ' closed on every call under the lock, so lines from different threads never
            ' interleave.
            If Len(sText2) > 0 Then sText1 = sText1 & vbTab & sText2
            If Len(sText3) > 0 Then sText1 = sText1 & vbTab & sText3
            If Len(sText4) > 0 Then sText1 = sText1 & vbTab & sText4
            oStream.WriteLine(Now() & "  " & sText1)
            oStream.Close()

        End SyncLock

    End Sub
End Module
