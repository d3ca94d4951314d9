' Shared helpers for slicing text between delimiter pairs, escaping text for file names, URLs,
' HTML and XML, file and folder operations, web downloads with time-bounded retries, registry
' access, and process control. The GetSubString family is the core text tool. Its variants reverse
' the text and the bounds so that a front-to-back search finds the last occurrence, and every one
' of them returns NA when a bound is missing. Most file helpers return "" on success and the
' exception text on failure, where a bare .NET call would throw. The download routines share
' INTERNET_RETRY and INTERNET_TIMEOUT: they sleep between attempts and give up once the time since
' the first failure is too long.
Imports Microsoft.Win32 'for Registry
Imports System.IO 'for File
Imports System.Text 'for Encoding
Imports System.Net 'for WebClient, WebRequest, HttpWebResponse
Imports System.Threading 'for Thread
Imports System.Text.RegularExpressions 'for Regex

Module Common

	Public Const VBQUOTE As String = ControlChars.Quote
	''' <summary>
	''' Sentinel returned by the GetSubString family when a bound is not found; callers compare
	''' against it, so real text equal to "N/A" looks the same as a miss.
	''' </summary>
	Public Const NA As String = "N/A"

	''' <summary>
	''' Passed by reference to SHFileOperationA; pFrom and pTo are lists of paths, each ended by a
	''' null, with one extra null closing the list.
	''' </summary>
	Private Structure SHFILEOPSTRUCT
		Dim hWnd As Integer
		Dim wFunc As Integer '1=Move 2=Copy 3=Delete 4=Rename
		Dim pFrom As String 'pass a DOUBLE null terminated string
		Dim pTo As String
		Dim fFlags As Short
		Dim fAnyOperationsAborted As Integer
		Dim hNameMappings As Integer
		Dim lpszProgressTitle As String
	End Structure
	''' <summary>
	''' ANSI entry point of the shell file operation; a return of 0 means success.
	''' </summary>
	Private Declare Function Shell32_SHFileOperationA Lib "shell32.dll" Alias "SHFileOperationA" (ByRef lpFileOp As SHFILEOPSTRUCT) As Integer

	''' <summary>
	''' Milliseconds slept between retries, also used as the per-request timeout for HttpWebRequest.
	''' </summary>
	Private Const INTERNET_RETRY As Integer = 5000
	''' <summary>
	''' Seconds; retry loops stop once the time since the first failure exceeds this, and
	''' SaveWebPageToFile_XML2 passes it to waitForResponse.
	''' </summary>
	Private Const INTERNET_TIMEOUT As Integer = 15

	''' <summary>
	''' Returns True when reading the command-line arguments through the runtime does not throw; the
	''' arguments themselves are discarded.
	''' </summary>
	Function DotNetValid() As Boolean
		Try
			Dim cla As String() = System.Environment.GetCommandLineArgs()
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Removes each character Windows forbids in a file name, so "a:b?.txt" becomes "ab.txt";
	''' separators are removed too, so the result is a bare name, never a path.
	''' </summary>
	Function CleanUpFileName(ByVal filename As String) As String
		filename = Replace(filename, "\", "")
		filename = Replace(filename, "/", "")
		filename = Replace(filename, ":", "")
		filename = Replace(filename, "*", "")
		filename = Replace(filename, "?", "")
		filename = Replace(filename, ControlChars.Quote, "")
		filename = Replace(filename, "<", "")
		filename = Replace(filename, ">", "")
		filename = Replace(filename, "|", "")
		Return filename
	End Function

	''' <summary>
	''' Escapes only the listed characters, and accented letters map to their single-byte Latin-1
	''' code, so "Café" becomes "Caf%E9"; "%" is left alone, so existing escapes pass through
	''' unchanged.
	''' </summary>
	Function CleanUpURL(ByVal url As String) As String 'replace all special characters in HREF with URL escape codes
		url = Replace(url, " ", "%20")
		url = Replace(url, ControlChars.Quote, "%22")
		url = Replace(url, "&", "%26")
		url = Replace(url, ",", "%2C")
		url = Replace(url, ":", "%3A")
		url = Replace(url, "Á", "%C1")
		url = Replace(url, "Ü", "%DC")
		url = Replace(url, "ß", "%DF")
		url = Replace(url, "á", "%E1")
		url = Replace(url, "ç", "%E7")
		url = Replace(url, "è", "%E8")
		url = Replace(url, "é", "%E9")
		url = Replace(url, "î", "%EE")
		url = Replace(url, "ñ", "%F1")
		url = Replace(url, "ö", "%F6")
		url = Replace(url, "ø", "%F8")
		url = Replace(url, "ü", "%FC")
		Return url
	End Function

	''' <summary>
	''' Decodes only this fixed set of named and numeric entities; others, such as "&amp;lt;", are
	''' left as they are.
	''' </summary>
	Function CleanUpHtmlText(ByVal htmltext As String) As String 'replace HTML character codes with plain text characters
		htmltext = Replace(htmltext, "&nbsp;", " ")
		htmltext = Replace(htmltext, "&quot;", ControlChars.Quote)
		htmltext = Replace(htmltext, "&#34;", ControlChars.Quote)
		htmltext = Replace(htmltext, "&#60;", "<")
		htmltext = Replace(htmltext, "&#62;", ">")
		htmltext = Replace(htmltext, "&#193;", "Á")
		htmltext = Replace(htmltext, "&#220;", "Ü")
		htmltext = Replace(htmltext, "&#223;", "ß")
		htmltext = Replace(htmltext, "&#225;", "á")
		htmltext = Replace(htmltext, "&#231;", "ç")
		htmltext = Replace(htmltext, "&#232;", "è")
		htmltext = Replace(htmltext, "&#233;", "é")
		htmltext = Replace(htmltext, "&#238;", "î")
		htmltext = Replace(htmltext, "&#241;", "ñ")
		htmltext = Replace(htmltext, "&#246;", "ö")
		htmltext = Replace(htmltext, "&#248;", "ø")
		htmltext = Replace(htmltext, "&#252;", "ü")
		' &amp; is decoded after the other entities, so "&amp;quot;" ends as "&quot;" rather than
		' a quote mark.
		htmltext = Replace(htmltext, "&amp;", "&")
		Return htmltext
	End Function

	''' <summary>
	''' Escapes "&amp;" only when a space follows, so "A &amp; B" becomes "A &amp;amp; B" while an
	''' entity such as "&amp;amp;" is kept; every "&lt;" is escaped.
	''' </summary>
	Function CleanUpXmlText(ByVal xmltext As String) As String
		xmltext = Replace(xmltext, "& ", "&amp; ")
		xmltext = Replace(xmltext, "<", "&lt;")
		Return xmltext
	End Function

	''' <summary>
	''' True when any digit 0-9 appears anywhere in text.
	''' </summary>
	Function ContainsDigits(ByVal text As String) As Boolean
		Dim r As New Regex("[0-9]+")
		If r.IsMatch(text) Then Return True
		Return False
	End Function

	''' <summary>
	''' Returns the text between the first leftbound and the first rightbound after it, or NA. An
	''' empty leftbound means the start and an empty rightbound the end. Example: "a[bc]d" with "["
	''' and "]" gives instr_left 2, substring_first 3, instr_right 5, then Mid(text, 3, 2) = "bc".
	''' </summary>
	Function GetSubString(ByVal text As String, ByVal leftbound As String, ByVal rightbound As String) As String
		Dim instr_left, instr_right, substring_first
		If leftbound = "" Then instr_left = 1 Else instr_left = InStr(text, leftbound)
		substring_first = instr_left + Len(leftbound)
		' The search starts at substring_first, so a rightbound that appears before the leftbound
		' is ignored.
		If rightbound = "" Then instr_right = Len(text) + 1 Else instr_right = InStr(substring_first, text, rightbound)
		' InStr gives 0 for a missing bound, so either one missing yields NA.
		If (instr_left > 0) And (instr_right > 0) Then Return Mid(text, substring_first, instr_right - substring_first)
		Return NA
	End Function

	''' <summary>
	''' Text between the first leftbound and the last rightbound: it cuts up to the first leftbound,
	''' then searches the reversed rest for the reversed rightbound. Example: "x(a)b)y" with "(" and
	''' ")" gives "a)b)y", reversed "y)b)a", after the first ")" that is "b)a", and reversed back
	''' "a)b".
	''' </summary>
	Function GetSubStringFirstLast(ByVal text As String, ByVal leftbound As String, ByVal rightbound As String) As String
		text = GetSubString(text, leftbound, "")
		If text <> NA Then
			text = GetSubString(StrReverse(text), StrReverse(rightbound), "")
			If text <> NA Then text = StrReverse(text)
		End If
		Return text
	End Function

	''' <summary>
	''' Text between the last leftbound and the next rightbound: in the reversed text, everything
	''' before the first reversed leftbound is the tail after the last leftbound. Example:
	''' "[a][b]c]" gives the tail "b]c]", and up to the first "]" that is "b".
	''' </summary>
	Function GetSubStringLastFirst(ByVal text As String, ByVal leftbound As String, ByVal rightbound As String) As String
		text = GetSubString(StrReverse(text), "", StrReverse(leftbound))
		If text <> NA Then
			text = StrReverse(text)
			text = GetSubString(text, "", rightbound)
		End If
		Return text
	End Function

	''' <summary>
	''' Text between the last leftbound and the last rightbound after it. Example: "[a][b]c]" gives
	''' the tail "b]c]", and up to its last "]" that is "b]c".
	''' </summary>
	Function GetSubStringLastLast(ByVal text As String, ByVal leftbound As String, ByVal rightbound As String) As String
		text = GetSubString(StrReverse(text), "", StrReverse(leftbound))
		If text <> NA Then
			text = StrReverse(text)
			text = GetSubString(StrReverse(text), StrReverse(rightbound), "")
			If text <> NA Then text = StrReverse(text)
		End If
		Return text
	End Function

	''' <summary>
	''' Replaces only the first occurrence of leftbound, the current content and rightbound with
	''' leftbound, value and rightbound, so "&lt;b&gt;1&lt;/b&gt;" with value "2" gives
	''' "&lt;b&gt;2&lt;/b&gt;". When a bound is missing, the search string has "N/A" between the
	''' bounds, so text comes back unchanged unless it literally contains that.
	''' </summary>
	Function SwitchSubString(ByVal text As String, ByVal leftbound As String, ByVal rightbound As String, ByVal value As String) As String
		Return Replace(text, leftbound & GetSubString(text, leftbound, rightbound) & rightbound, leftbound & value & rightbound, , 1)
	End Function

	''' <summary>
	''' Same as SwitchSubString, but rewrites the segment after the last leftbound.
	''' </summary>
	Function SwitchSubStringLastFirst(ByVal text As String, ByVal leftbound As String, ByVal rightbound As String, ByVal value As String) As String
		Return Replace(text, leftbound & GetSubStringLastFirst(text, leftbound, rightbound) & rightbound, leftbound & value & rightbound, , 1)
	End Function

	''' <summary>
	''' Each pass takes the first "&lt;...&gt;" and removes every copy of that exact tag text; the
	''' loop ends when no "&lt;" has a later "&gt;". Any text between a stray "&lt;" and a later
	''' "&gt;" is removed as well.
	''' </summary>
	Function StripAnyHTML(ByVal htmltext As String) As String
		Do Until GetSubString(htmltext, "<", ">") = NA
			htmltext = Replace(htmltext, "<" & GetSubString(htmltext, "<", ">") & ">", "")
		Loop
		Return htmltext
	End Function

	''' <summary>
	''' Scans from index 0 and returns the first index whose element equals value under VB "=", or
	''' -1 when a is Nothing or nothing matches.
	''' </summary>
	Function ArraySearch(ByRef a As System.Array, ByRef value As Object) 'returns index of array matching value
		ArraySearch = -1
		If a Is Nothing Then Exit Function
		Dim i
		For i = 0 To UBound(a)
			If a(i) = value Then
				ArraySearch = i
				Exit Function
			End If
		Next
	End Function

	''' <summary>
	''' Like UBound, but returns -1 for Nothing as well as for an empty array, so "UpBound(x) &gt;=
	''' 0" means the array has elements.
	''' </summary>
	Function UpBound(ByRef a As System.Array, Optional ByVal rank As Integer = 1) As Object
		UpBound = -1
		If a Is Nothing Then Exit Function
		UpBound = UBound(a, rank)
	End Function

	Function FolderExists(ByVal folderpath As String) As Boolean
		Return Directory.Exists(folderpath)
	End Function

	Function FileExists(ByVal filepath As String) As Boolean
		Return File.Exists(filepath)
	End Function

	''' <summary>
	''' Directory.CreateDirectory also creates missing parent folders and succeeds when the folder
	''' already exists.
	''' </summary>
	Function CreateFolder(ByVal folderpath As String) As String
		CreateFolder = ""
		Try
			Directory.CreateDirectory(folderpath)
		Catch ex As Exception
			CreateFolder = ex.ToString
		End Try
	End Function

	''' <summary>
	''' Non-recursive delete: a folder that is not empty makes it fail and return the exception
	''' text.
	''' </summary>
	Function DeleteFolder(ByVal folderpath As String) As String
		DeleteFolder = ""
		Try
			Directory.Delete(folderpath)
		Catch ex As Exception
			DeleteFolder = ex.ToString
		End Try
	End Function

	Function GetAbsolutePathName(ByVal filepath As String) As String
		Return Path.GetFullPath(filepath)
	End Function

	''' <summary>
	''' Length in bytes from FileInfo; a missing file makes FileInfo.Length throw.
	''' </summary>
	Function FileSize(ByVal filepath As String) As Long
		Dim myfilesize = New FileInfo(filepath)
		FileSize = myfilesize.Length 'byte count
		myfilesize = Nothing
	End Function

	''' <summary>
	''' File.Copy without overwrite, so an existing destination file makes it fail and return the
	''' exception text.
	''' </summary>
	Function CopyFile(ByVal source_filepath As String, ByVal dest_filepath As String) As String
		CopyFile = ""
		Try
			System.IO.File.Copy(source_filepath, dest_filepath)
		Catch ex As Exception
			CopyFile = ex.ToString
		End Try
	End Function

	''' <summary>
	''' Copies all the sources in one shell call; the destination must be an existing folder, and
	''' the result is "" or an error message.
	''' </summary>
	Function CopyFiles_Status(ByVal source_filepaths As String(), ByVal dest_filepath As String, Optional ByVal show_filepaths As Boolean = True) As String
		CopyFiles_Status = Shell32_FileOperation("C"c, source_filepaths, dest_filepath, show_filepaths)
	End Function

	''' <summary>
	''' File.Move fails, returning the exception text, when after_filepath already exists.
	''' </summary>
	Function MoveRenameFile(ByVal before_filepath As String, ByVal after_filepath As String) As String
		MoveRenameFile = ""
		Try
			System.IO.File.Move(before_filepath, after_filepath)
		Catch ex As Exception
			MoveRenameFile = ex.ToString
		End Try
	End Function

	''' <summary>
	''' Deletes the files matching a folder-plus-pattern spec: "C:\tmp\*.log" splits into folder
	''' "C:\tmp\" and pattern "*.log". Each failed delete overwrites the result with its exception
	''' text, so the last failure is returned; when no delete fails, the result is never assigned.
	''' </summary>
	Function DeleteFileSpec(ByVal filespec As String) As String
		Dim oFileInfo As System.IO.FileInfo
		For Each curFile In Directory.GetFiles(GetSubStringFirstLast(filespec, "", "\") & "\", GetSubStringLastFirst(filespec, "\", ""))
			oFileInfo = New FileInfo(curFile)
			Try
				oFileInfo.Delete()
			Catch ex As Exception
				DeleteFileSpec = ex.ToString
			End Try
		Next
		oFileInfo = Nothing
	End Function

	''' <summary>
	''' Decodes with Encoding.Default; StreamReader still honours a byte-order mark. A missing file
	''' gives "".
	''' </summary>
	Function ReadTextFile(ByVal filepath As String) As String
		If FileExists(filepath) Then
			Dim mytextinfo As New StreamReader(filepath, System.Text.Encoding.Default)
			ReadTextFile = mytextinfo.ReadToEnd
			mytextinfo.Close()
		Else
			ReadTextFile = ""
		End If
	End Function

	''' <summary>
	''' Reads the whole file as raw bytes and decodes them with Encoding.Default, with no
	''' byte-order-mark detection, unlike ReadTextFile.
	''' </summary>
	Function ReadBinaryAsTextFile(ByVal filepath As String) As String
		If FileExists(filepath) Then
			Dim myfileinfo = New System.IO.FileStream(filepath, FileMode.Open, FileAccess.Read)
			Dim mybinaryinfo = New BinaryReader(myfileinfo)
			Dim bytes As Byte() = mybinaryinfo.ReadBytes(FileSize(filepath))
			ReadBinaryAsTextFile = System.Text.Encoding.Default.GetString(bytes)
			mybinaryinfo.Close()
			myfileinfo.Close()
		Else
			ReadBinaryAsTextFile = ""
		End If
	End Function

	''' <summary>
	''' The second StreamWriter argument is append, so overwrite True truncates the file and False
	''' appends to it.
	''' </summary>
	Function WriteTextFile(ByVal filepath As String, ByVal overwrite As Boolean, ByVal text As String) As String
		WriteTextFile = ""
		Try
			Dim mytextfile As New StreamWriter(filepath, Not overwrite, System.Text.Encoding.Default)
			mytextfile.Write(text)
			mytextfile.Flush()
			mytextfile.Close()
		Catch ex As Exception
			WriteTextFile = ex.ToString
		End Try
	End Function

	''' <summary>
	''' Maps the letter code C, D, M or R, in any case, to the shell's wFunc value, builds the
	''' null-delimited path lists and calls SHFileOperationA. It returns "" on success, otherwise a
	''' short message or the exception text.
	''' </summary>
	Private Function Shell32_FileOperation(ByVal cFileOp As Char, ByVal saFileNames As String(), ByVal sDestination As String, Optional ByVal bShowNames As Boolean = True) As String
		Dim sfo As SHFILEOPSTRUCT
		Dim iFileOp As Integer
		Select Case UCase(cFileOp)
			Case "C"c
				iFileOp = 2
			Case "D"c
				iFileOp = 3
			Case "M"c
				iFileOp = 1
			Case "R"c
				iFileOp = 4
			Case Else
				Shell32_FileOperation = "Invalid File Operation Code"
				Exit Function
		End Select
		Dim sFiles As String
		' A Nothing or empty source array ends the call before the shell is invoked.
		If UpBound(saFileNames) >= 0 Then
			Dim file As Long
			For file = 0 To UpBound(saFileNames)
				sFiles = sFiles & saFileNames(file) & ControlChars.NullChar 'delimit each element with NULL
			Next
			' Example: {"a.txt","b.txt"} becomes "a.txt", null, "b.txt", null, null.
			sFiles = sFiles & ControlChars.NullChar 'double null-terminate the string
		Else
			Shell32_FileOperation = "No Source Files Specified"
			Exit Function
		End If
		Dim sDest As String
		' This check applies to every operation code, delete included.
		If FolderExists(sDestination) Then 'the destination must be an existing folder path
			sDest = sDestination & ControlChars.NullChar & ControlChars.NullChar
		Else
			Shell32_FileOperation = "Destination Does Not Exist"
			Exit Function
		End If
		Dim vFlags As Short = 16 + 512 'bypass the confirmation prompts and also convert the DESTINATION path to an absolute value
		' 256 makes the progress dialog show no file names.
		If Not bShowNames Then vFlags = vFlags Or 256
		With sfo
			.wFunc = iFileOp
			.pFrom = sFiles
			.pTo = sDest
			.fFlags = vFlags
		End With
		Try
			If Shell32_SHFileOperationA(sfo) <> 0 Then
				Shell32_FileOperation = "File Operation Failed"
				Exit Function
			End If
		Catch ex As Exception
			Shell32_FileOperation = ex.ToString
			Exit Function
		End Try
		Return ""
	End Function

	Sub SaveWebPageToFile(ByVal filepath As String, ByVal url As String, Optional ByVal bypass As Boolean = True)
		Dim thispageinfo As WebClient
		Dim pagebytes As Byte()
		Dim starttime As Date
		Dim pagetext As String
		Dim bypass_id As String
		If bypass Then
			Randomize()
			bypass_id = Replace(Rnd(), "0.", "")
			If InStr(url, "?") Then
				If Right(url, 1) <> "&" Then url = url & "&" & bypass_id & "=" & bypass_id Else url = url & bypass_id & "=" & bypass_id
			Else
				url = url & "?" & bypass_id & "=" & bypass_id
			End If
		End If
		thispageinfo = New WebClient
		' A failed DownloadData jumps to tryagain, and Resume re-runs that same line.
		On Error GoTo tryagain
		pagebytes = thispageinfo.DownloadData(url)
		On Error GoTo 0
		' An empty response writes nothing, so any existing file is left as it was.
		If UpBound(pagebytes) >= 0 Then
			pagetext = System.Text.Encoding.Default.GetString(pagebytes)
			Call WriteTextFile(filepath, True, pagetext)
		End If
		thispageinfo = Nothing
		Exit Sub
tryagain:
		' starttime holds the Date default until the first failure, so the clock starts at the
		' first error, not at the call.
		If starttime = Nothing Then starttime = Now
		' DateDiff counts whole seconds; with 5-second sleeps and fast failures this allows about
		' four retries, then the sub exits without writing.
		If DateDiff("s", starttime, Now) > INTERNET_TIMEOUT Then Exit Sub
		Thread.Sleep(INTERNET_RETRY)
		Resume
	End Sub

	''' <summary>
	''' Same retry scheme, but each attempt sends a new HttpWebRequest with the given user agent and
	''' a 5000 ms timeout, and overwrite is passed on to WriteTextFile. When it gives up, it closes
	''' any open reader and response and deletes filepath if present, including a file left from
	''' earlier.
	''' </summary>
	Sub SaveWebPageToFile_UserAgent(ByVal filepath As String, ByVal url As String, ByVal useragent As String, Optional ByVal overwrite As Boolean = True)
		On Error GoTo tryagain
		Dim starttime As Date
' Each retry resumes here, so it sends a new request; a spent one cannot be sent again.
sendrequest:
		Dim headobj As HttpWebRequest = HttpWebRequest.Create(url)
		headobj.Timeout = INTERNET_RETRY
		headobj.UserAgent = useragent
		Dim respobj As HttpWebResponse = headobj.GetResponse
		' False turns off byte-order-mark detection, so the body is always decoded with
		' Encoding.Default.
		Dim bodystream As New StreamReader(respobj.GetResponseStream(), System.Text.Encoding.Default, False)
		Dim pagetext As String = bodystream.ReadToEnd
		Call WriteTextFile(filepath, overwrite, pagetext)
		bodystream.Close()
		respobj.Close()
		On Error GoTo 0
		Exit Sub
tryagain:
		If starttime = Nothing Then starttime = Now
		If DateDiff("s", starttime, Now) > INTERNET_TIMEOUT Then
			If bodystream IsNot Nothing Then bodystream.Close()
			If respobj IsNot Nothing Then respobj.Close()
			If FileExists(filepath) Then Call DeleteFileSpec(filepath)
			Exit Sub
		End If
		Thread.Sleep(INTERNET_RETRY)
		Resume sendrequest
	End Sub

	''' <summary>
	''' Reports whether the ServerXMLHTTP COM class can be created, which SaveWebPageToFile_XML2
	''' depends on.
	''' </summary>
	Function SaveWebPageToFile_XML2_Valid() As Boolean
		Try
			Dim myobj = CreateObject("MSXML2.ServerXMLHTTP")
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Uses the same URL change as SaveWebPageToFile, but makes a single asynchronous attempt with
	''' no retry loop. Under Resume Next, any failure leaves pagebytes as Nothing, so UpBound gives
	''' -1 and nothing is written.
	''' </summary>
	Sub SaveWebPageToFile_XML2(ByVal filepath As String, ByVal url As String, Optional ByVal bypass As Boolean = True)
		Dim pagebytes As Byte() = Nothing
		Dim pagetext As String
		Dim myobj
		Dim bypass_id As String
		If bypass Then
			Randomize()
			bypass_id = Replace(Rnd(), "0.", "")
			If InStr(url, "?") Then
				If Right(url, 1) <> "&" Then url = url & "&" & bypass_id & "=" & bypass_id Else url = url & bypass_id & "=" & bypass_id
			Else
				url = url & "?" & bypass_id & "=" & bypass_id
			End If
		End If
		On Error Resume Next
		myobj = CreateObject("MSXML2.ServerXMLHTTP")
		myobj.open("GET", url, True)
		myobj.send()
		' waitForResponse takes seconds here, so the wait is bounded by INTERNET_TIMEOUT.
		If myobj.readyState <> 4 Then myobj.waitForResponse(INTERNET_TIMEOUT)
		' The body is kept only for a completed request (readyState 4) with status 200 and no
		' error raised.
		If (Err.Number = 0) And (myobj.readyState = 4) And (myobj.Status = 200) Then pagebytes = myobj.responseBody
		On Error GoTo 0
		If UpBound(pagebytes) >= 0 Then
			pagetext = System.Text.Encoding.Default.GetString(pagebytes)
			Call WriteTextFile(filepath, True, pagetext)
		End If
		myobj = Nothing
	End Sub

	''' <summary>
	''' DownloadFile writes straight to filepath; Resume repeats it after each sleep, and after the
	''' timeout the sub exits without reporting failure.
	''' </summary>
	Sub SaveWebBinaryToFile(ByVal filepath As String, ByVal url As String)
		Dim starttime As Date
		Dim thispageinfo As New WebClient
		On Error GoTo tryagain
		thispageinfo.DownloadFile(url, filepath)
		On Error GoTo 0
		thispageinfo = Nothing
		Exit Sub
tryagain:
		If starttime = Nothing Then starttime = Now
		If DateDiff("s", starttime, Now) > INTERNET_TIMEOUT Then Exit Sub
		Thread.Sleep(INTERNET_RETRY)
		Resume
	End Sub

	''' <summary>
	''' Returns the ContentLength of a GET response without reading the body, or -1 when retries
	''' time out; HttpWebResponse also reports -1 when the header is absent.
	''' </summary>
	Function HttpFileSize(ByVal url As String) As Long
		On Error GoTo tryagain
		Dim starttime As Date
' Each retry resumes here, so it sends a new request; a spent one cannot be sent again.
sendrequest:
		Dim headobj As HttpWebRequest = HttpWebRequest.Create(url)
		headobj.Timeout = INTERNET_RETRY
		Dim respobj As HttpWebResponse = headobj.GetResponse
		HttpFileSize = respobj.ContentLength
		On Error GoTo 0
		respobj.Close()
		headobj = Nothing
		Exit Function
tryagain:
		If starttime = Nothing Then starttime = Now
		If DateDiff("s", starttime, Now) > INTERNET_TIMEOUT Then Return -1
		Thread.Sleep(INTERNET_RETRY)
		Resume sendrequest
	End Function

	Function GetRegKeyLM(ByVal tree As String, ByVal key As String) As String
		' OpenSubKey with one argument opens the key read-only; the value is converted to String
		' on assignment.
		Dim myregkey = Registry.LocalMachine.OpenSubKey(tree)
		GetRegKeyLM = myregkey.GetValue(key)
		myregkey.Close()
		myregkey = Nothing
	End Function

	Sub SetRegKeyCU(ByVal tree As String, ByVal key As String, ByVal value As Object)
		' CreateSubKey opens the key for writing, or creates it and any missing parents under
		' HKEY_CURRENT_USER.
		Dim myregkey = Registry.CurrentUser.CreateSubKey(tree)
		myregkey.SetValue(key, value) 'overwrite or create
		myregkey.Close()
		myregkey = Nothing
	End Sub

	''' <summary>
	''' Expands %VAR% references in both path and parameters, and runs the program only when the
	''' expanded path exists; Shell is called with Wait False, so it returns at once.
	''' </summary>
	Sub RunProgramFile(ByVal filepath As String, ByVal parameters As String, ByVal showprogram As Boolean)
		filepath = Environment.ExpandEnvironmentVariables(filepath)
		parameters = Environment.ExpandEnvironmentVariables(parameters)
		If FileExists(filepath) Then
			If showprogram Then
				Shell(filepath & " " & parameters, AppWinStyle.NormalFocus, False)
			Else
				Shell(filepath & " " & parameters, AppWinStyle.Hide, False)
			End If
		End If
	End Sub

	''' <summary>
	''' ProcessName has no extension, so the target is lower-cased and ".exe" is removed before
	''' comparing: "Notepad.EXE" matches "notepad".
	''' </summary>
	Function ProcessRunning(ByVal targetprocess As String) As Boolean
		Dim myprocess As Process
		Dim myprocesslist() As Process
		ProcessRunning = False
		myprocesslist = Process.GetProcesses()
		For Each myprocess In myprocesslist
			If LCase(myprocess.ProcessName) = Replace(LCase(targetprocess), ".exe", "") Then
				ProcessRunning = True
				Exit For
			End If
		Next
	End Function

	''' <summary>
	''' Uses the same name matching as ProcessRunning, but kills only the first matching process.
	''' </summary>
	Sub ProcessStop(ByVal targetprocess As String)
		Dim myprocess As Process
		Dim myprocesslist() As Process
		myprocesslist = Process.GetProcesses()
		For Each myprocess In myprocesslist
			If LCase(myprocess.ProcessName) = Replace(LCase(targetprocess), ".exe", "") Then
				myprocess.Kill()
				Exit For
			End If
		Next
	End Sub

	''' <summary>
	''' Reads the raw WMI counters for the named instance, then again after each one-second sleep.
	''' It returns the change in processor time divided by the change in timestamp, times 100, for
	''' the last interval only. Example: a counter rise of 5,000,000 over a timestamp rise of
	''' 10,000,000 gives 50.
	''' </summary>
	Function ProcessCpuUsage(ByVal targetprocess As String) As Integer
		Dim percent
		Dim seconds = 1
		Dim thissampletimestamp, thissamplepercent, lastsampletimestamp, lastsamplepercent, subsamplecount
		Dim wmiService, targetservices, targetservice
		wmiService = GetObject("winmgmts:\\.\root\cimv2")
		Dim targetquery As String = "Win32_PerfRawData_PerfProc_Process.Name=" & VBQUOTE & targetprocess & VBQUOTE
		targetservices = wmiService.get(targetquery)
		lastsamplepercent = targetservices.PercentProcessorTime
		lastsampletimestamp = targetservices.TimeStamp_Sys100NS 'UTC TimeSpan specified as the number of "100 nanosecond" intervals since 1601-1-1 00:00:00
		For subsamplecount = 1 To seconds
			Thread.Sleep(1000)
			targetservice = wmiService.get(targetquery)
			thissamplepercent = targetservice.PercentProcessorTime
			thissampletimestamp = targetservice.TimeStamp_Sys100NS 'UTC TimeSpan specified as the number of "100 nanosecond" intervals since 1601-1-1 00:00:00
			' Equal timestamps would divide by zero, so that interval gives 0.
			If thissampletimestamp - lastsampletimestamp = 0 Then
				ProcessCpuUsage = 0
			Else
				percent = (((thissamplepercent - lastsamplepercent) / (thissampletimestamp - lastsampletimestamp)) * 100)
				ProcessCpuUsage = percent
			End If
			lastsamplepercent = thissamplepercent
			lastsampletimestamp = thissampletimestamp
		Next
		targetservice = Nothing
		targetservices = Nothing
		targetquery = Nothing
		wmiService = Nothing
	End Function

	''' <summary>
	''' Each outer step x of 0..max_x is worth 100/(max_x+1), and the optional inner y splits one
	''' step into max_y parts. Int truncates the result. Example: x=2, max_x=4, y=3, max_y=4 gives
	''' 20 per step and 5 per part, so 40+15 = 55.
	''' </summary>
	Function PercentComplete(ByVal x As Integer, ByVal max_x As Integer, Optional ByVal y As Integer = 0, Optional ByVal max_y As Integer = 0) As Integer
		Dim percent_x As Single
		' A max_x of 0 or less makes each outer step worth 100.
		If max_x > 0 Then percent_x = 100 / (max_x + 1) Else percent_x = 100
		Dim percent_y As Single
		If max_y <> 0 Then percent_y = percent_x / max_y 'travel percent_x proportionally inside each iteration
		PercentComplete = Int((x * percent_x) + (y * percent_y))
	End Function

End Module
