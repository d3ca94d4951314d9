' Collects general helpers for a larger program: text escaping and decoding, substring extraction,
' file and folder access, HTTP downloads, registry access, process control and progress
' arithmetic. Most file helpers return an empty string on success and the exception text on
' failure instead of throwing, and the substring helpers return NA when a bound is missing, so
' callers must test return values. The GET download helpers share one pattern: they can append a
' random query pair so no cache can answer, they send no-cache headers, and on an error they wait
' INTERNET_RETRY milliseconds and try again until INTERNET_TIMEOUT seconds have passed since the
' first error. Downloaded text is decoded with the encoding the helper names and is often handed
' to WriteTextFile or its UTF-8 and code-page variants. Shell32_FileOperation is the only caller
' of SHFileOperationA.
Imports System.IO
Imports System.Xml
Imports System.Web
Imports System.Xml.XPath
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Threading
Imports System.Drawing

Module Common

    'Text Constants
    Public Const VBQUOTE As String = """"
    ''' <summary>
    ''' Sentinel that GetSubString returns when a bound is not found; its variants and StripAnyHTML
    ''' compare against it, so a real substring that reads "N/A" cannot be told apart from a miss.
    ''' </summary>
    Public Const NA As String = "N/A"

    ''' <summary>
    ''' Milliseconds to sleep between download retries; HttpFileSize also uses it as the per-request
    ''' timeout.
    ''' </summary>
    Private Const INTERNET_RETRY As Integer = 3000
    ''' <summary>
    ''' Seconds a download helper keeps retrying, counted from its first error;
    ''' SaveWebPageToFile_XML2 passes the same 30 to waitForResponse.
    ''' </summary>
    Private Const INTERNET_TIMEOUT As Integer = 30

    'Shell32 Functions
    Private Declare Ansi Function Shell32_SHFileOperationA Lib "shell32.dll" Alias "SHFileOperationA" (ByRef lpFileOp As SHFILEOPSTRUCT) As Integer

    'Shell32 Structures
    Private Structure SHFILEOPSTRUCT
        ''' <summary>
        ''' The fields are laid out in this order and with these types for SHFileOperationA, and the
        ''' Ansi Declare passes the String fields as ANSI text; hWnd, fAnyOperationsAborted,
        ''' hNameMappings and lpszProgressTitle are never set here and stay zero or Nothing.
        ''' </summary>
        Dim hWnd As Integer
        Dim wFunc As Integer
        ''' <summary>
        ''' Holds a list of paths, each ended by a null character, with one more null closing the
        ''' list, as built in Shell32_FileOperation.
        ''' </summary>
        Dim pFrom As String
        Dim pTo As String
        Dim fFlags As Short
        Dim fAnyOperationsAborted As Integer
        Dim hNameMappings As Integer
        Dim lpszProgressTitle As String
    End Structure


    ''' <summary>
    ''' Returns True once GetCommandLineArgs has run without an exception; the array it returns is
    ''' not used, so the call serves only as a probe.
    ''' </summary>
    Public Function DotNetValid() As Boolean
        Try
            Dim CmdLine() As String
            CmdLine = Environment.GetCommandLineArgs()
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function


    'this function replaces all retarded characters that we need to escape for DOS to handle a path
    Public Function CleanUpFileName(ByVal filename As String) As String
        ' Removes, rather than escapes, each character Windows forbids in a file name, so "a/b:c"
        ' becomes "abc"; the order of the removals does not matter because none of them adds
        ' characters.
        filename = Replace(filename, "\", "")
        filename = Replace(filename, "/", "")
        filename = Replace(filename, ":", "")
        filename = Replace(filename, "*", "")
        filename = Replace(filename, "?", "")
        filename = Replace(filename, """", "")
        filename = Replace(filename, "<", "")
        filename = Replace(filename, ">", "")
        filename = Replace(filename, "|", "")
        ' This check turns a Nothing result from Replace into an empty string, so callers get a
        ' String they can append to; the other CleanUp functions end the same way.
        If filename Is Nothing Then
            Return ""
        Else
            Return filename
        End If
    End Function

    'this function decodes most of the html url escape codes
    Public Function CleanUpHTMLURL(ByVal url As String) As String
        ' Each escape is one %XX code turned into the single character with that code, as "%E9" to
        ' é; multi-byte UTF-8 escapes and any %XX not listed stay as they are.
        url = Replace(url, "%2B", "+")
        url = Replace(url, "%27", "'")
        url = Replace(url, "%22", """")
        url = Replace(url, "%3E", ">")
        url = Replace(url, "%3C", "<")
        url = Replace(url, "%C8", "È")
        url = Replace(url, "%26", "&")
        url = Replace(url, "%2C", ",")
        url = Replace(url, "%3A", ":")
        url = Replace(url, "%C1", "Á")
        url = Replace(url, "%DC", "Ü")
        url = Replace(url, "%DF", "ß")
        url = Replace(url, "%E0", "à")
        url = Replace(url, "%E1", "á")
        url = Replace(url, "%E7", "ç")
        url = Replace(url, "%E8", "è")
        url = Replace(url, "%E9", "é")
        url = Replace(url, "%EE", "î")
        url = Replace(url, "%EC", "ì")
        url = Replace(url, "%F1", "ñ")
        url = Replace(url, "%F6", "ö")
        url = Replace(url, "%F2", "ò")
        url = Replace(url, "%F8", "ø")
        url = Replace(url, "%F9", "ù")
        url = Replace(url, "%FC", "ü")
        url = Replace(url, "%2F", "/")
        url = Replace(url, "%3D", "=")
        url = Replace(url, "%3F", "?")


        url = Replace(url, "%E3", "ã")
        url = Replace(url, "%F5", "õ")
        url = Replace(url, "%FC", "ü")

        ' Plus signs are not turned into spaces, so a query encoded by CleanUpURL with search set
        ' keeps its "+" characters.
        url = Replace(url, "%20", " ")

        If url Is Nothing Then
            Return ""
        Else
            Return url
        End If
    End Function

    ''' <summary>
    ''' Encodes one URL component rather than a whole address: ":" and "/" are escaped too, so "a/b
    ''' c" gives "a%2Fb%20c". "%" itself is not escaped, so a literal "%" passes through unchanged.
    ''' </summary>
    Public Function CleanUpURL(ByVal url As String, Optional ByVal search As Boolean = False) As String
        ' Plus signs are escaped first and spaces become "+" only at the end in search mode, so a
        ' literal plus ("%2B") and a space ("+") stay distinct.
        url = Replace(url, "+", "%2B")
        url = Replace(url, "'", "%27")
        url = Replace(url, """", "%22")
        url = Replace(url, ">", "%3E")
        url = Replace(url, "<", "%3C")
        url = Replace(url, "È", "%C8")
        url = Replace(url, "&", "%26")
        url = Replace(url, ",", "%2C")
        url = Replace(url, ":", "%3A")
        url = Replace(url, "Á", "%C1")
        url = Replace(url, "Ü", "%DC")
        url = Replace(url, "ß", "%DF")
        url = Replace(url, "à", "%E0")
        url = Replace(url, "á", "%E1")
        url = Replace(url, "ç", "%E7")
        url = Replace(url, "è", "%E8")
        url = Replace(url, "é", "%E9")
        url = Replace(url, "î", "%EE")
        url = Replace(url, "ì", "%EC")
        url = Replace(url, "ñ", "%F1")
        url = Replace(url, "ö", "%F6")
        url = Replace(url, "ò", "%F2")
        url = Replace(url, "ó", "%F3")
        url = Replace(url, "ø", "%F8")
        url = Replace(url, "ù", "%F9")
        url = Replace(url, "ü", "%FC")
        url = Replace(url, "/", "%2F")

        url = Replace(url, "ã", "%E3")
        url = Replace(url, "ñ", "%F1")
        url = Replace(url, "õ", "%F5")
        url = Replace(url, "ü", "%FC")

        ' The bullet is replaced with a hyphen instead of being escaped.
        url = Replace(url, "•", "-")

        ' With search True, "a b" becomes "a+b", the form style used in query strings; otherwise
        ' it becomes "a%20b".
        If search = True Then
            url = Replace(url, " ", "+")
        Else
            url = Replace(url, " ", "%20")
        End If

        If url Is Nothing Then
            Return ""
        Else
            Return url
        End If
    End Function


    'this function decodes most of the html escape codes
    Public Function CleanUpHtmlText(ByVal htmltext As String) As String
        ' Named entities are decoded first, then the listed decimal forms; a numeric entity not in
        ' the list, or one in hexadecimal form such as "&#xE9;", stays in the text.
        htmltext = Replace(htmltext, "&auml;", "ä")
        htmltext = Replace(htmltext, "&eacute;", "é")
        htmltext = Replace(htmltext, "&egrave;", "è")
        htmltext = Replace(htmltext, "&nbsp;", " ")
        htmltext = Replace(htmltext, "&ouml;", "ö")
        htmltext = Replace(htmltext, "&quot;", """")
        htmltext = Replace(htmltext, "&uuml;", "ü")

        htmltext = Replace(htmltext, "&agrave;", "à")
        htmltext = Replace(htmltext, "&aacute;", "á")
        htmltext = Replace(htmltext, "&ograve;", "ò")
        htmltext = Replace(htmltext, "&igrave;", "ì")

        htmltext = Replace(htmltext, "&lt;", "<")
        htmltext = Replace(htmltext, "&gt;", ">")

        'ordinal  values
        htmltext = Replace(htmltext, "&#20;", " ")
        htmltext = Replace(htmltext, "&#33;", "!")
        htmltext = Replace(htmltext, "&#34;", """")
        htmltext = Replace(htmltext, "&#39;", "'")
        htmltext = Replace(htmltext, "&#40;", "(")
        htmltext = Replace(htmltext, "&#41;", ")")
        htmltext = Replace(htmltext, "&#44;", ",")
        htmltext = Replace(htmltext, "&#45;", "-")
        htmltext = Replace(htmltext, "&#46;", ".")
        htmltext = Replace(htmltext, "&#47;", "/")
        htmltext = Replace(htmltext, "&#58;", ":")
        htmltext = Replace(htmltext, "&#59;", ";")
        htmltext = Replace(htmltext, "&#60;", "<")
        htmltext = Replace(htmltext, "&#62;", ">")
        htmltext = Replace(htmltext, "&#63;", "?")

        htmltext = Replace(htmltext, "&#193;", "Á")
        htmltext = Replace(htmltext, "&#200;", "È")
        htmltext = Replace(htmltext, "&#220;", "Ü")
        htmltext = Replace(htmltext, "&#223;", "ß")

        htmltext = Replace(htmltext, "&#224;", "à")
        htmltext = Replace(htmltext, "&#225;", "á")
        htmltext = Replace(htmltext, "&#231;", "ç")
        htmltext = Replace(htmltext, "&#232;", "è")
        htmltext = Replace(htmltext, "&#233;", "é")
        htmltext = Replace(htmltext, "&#236;", "ì")
        htmltext = Replace(htmltext, "&#237;", "í")
        htmltext = Replace(htmltext, "&#238;", "î")

        htmltext = Replace(htmltext, "&#241;", "ñ")
        htmltext = Replace(htmltext, "&#242;", "ò")
        htmltext = Replace(htmltext, "&#243;", "ó")

        htmltext = Replace(htmltext, "&#246;", "ö")
        htmltext = Replace(htmltext, "&#248;", "ø")
        htmltext = Replace(htmltext, "&#249;", "ù")
        htmltext = Replace(htmltext, "&#250;", "ú")
        htmltext = Replace(htmltext, "&#252;", "ü")
        ' &amp; comes last, so an escaped entity such as "&amp;lt;" ends as the text "&lt;".
        htmltext = Replace(htmltext, "&amp;", "&")
        If htmltext Is Nothing Then
            Return ""
        Else
            Return htmltext
        End If
    End Function

    'this function encodes most xml text
    Public Function CleanUpXmlText(ByVal xmltext As String) As String
        ' Only an ampersand followed by a space is escaped. Existing entities such as "&lt;" are
        ' left alone, and an ampersand directly before other text is not escaped.
        xmltext = Replace(xmltext, "& ", "&amp; ")
        ' Quotes and apostrophes are not escaped.
        xmltext = Replace(xmltext, "<", "&lt;")
        xmltext = Replace(xmltext, ">", "&gt;")
        If xmltext Is Nothing Then
            Return ""
        Else
            Return xmltext
        End If
    End Function

    'this function look for numbers in a string
    Public Function ContainsDigits(ByVal text As String) As Boolean
        ' True when at least one ASCII digit appears anywhere, so "abc1" gives True and "abc"
        ' False; a Nothing argument makes IsMatch throw an ArgumentNullException.
        Dim re As New System.Text.RegularExpressions.Regex("[0-9]+")
        If re.IsMatch(text) = True Then
            Return True
        Else
            Return False
        End If
    End Function

    'this function returns a substring with left and right boundaries
    Public Function GetSubString(ByVal text As String, ByVal leftbound As String, ByVal rightbound As String) As String
        ' Positions are 1-based and bounds match case-insensitively. For "a[bc]d" with "[" and
        ' "]", indexL is 2, indexStart is 3 and indexR is 5, so Mid returns the 2 characters "bc".
        ' An empty bound means the start or the end of text.
        Dim indexL, indexR As Integer
        If leftbound = "" Then
            indexL = 1
        Else
            indexL = InStr(text, leftbound, CompareMethod.Text)
        End If
        Dim indexStart As Integer = indexL + Len(leftbound)
        If rightbound = "" Then
            indexR = Len(text) + 1
        Else
            ' The right bound is searched only after the end of the left bound, so in "]a[b]" with
            ' "[" and "]" the first "]" is skipped and the result is "b".
            indexR = InStr(indexStart, text, rightbound, CompareMethod.Text)
        End If

        ' A missing left bound makes indexL 0 and a missing right bound makes indexR 0; either
        ' case returns NA.
        If indexL > 0 And indexR > 0 Then
            Return (Mid(text, indexStart, indexR - indexStart))
        Else
            Return (NA)
        End If
    End Function


    ''' <summary>
    ''' Keeps the text between the first leftbound and the last rightbound. The second step reverses
    ''' text and bound so that the first match in the reversed text is the last one in the original:
    ''' for "&lt;a&gt;&lt;b&gt;" with "&lt;" and "&gt;", the first step gives "a&gt;&lt;b&gt;", the
    ''' reversed search gives "b&lt;&gt;a", and reversing back gives "a&gt;&lt;b".
    ''' </summary>
    Public Function GetSubStringFirstLast(ByVal text As String, ByVal leftbound As String, ByVal rightbound As String) As String
        text = GetSubString(text, leftbound, "")
        If text = NA Then GoTo done
        text = GetSubString(StrReverse(text), StrReverse(rightbound), "")
        If text = NA Then GoTo done
        text = StrReverse(text)
done:   Return text
    End Function

    ''' <summary>
    ''' Keeps the text between the last leftbound and the first rightbound after it: cutting the
    ''' reversed text before the first reversed leftbound yields everything after the last
    ''' leftbound. For "&lt;a&gt;&lt;b&gt;" this gives "b&gt;" and then "b"; a missing rightbound in
    ''' the second step gives NA.
    ''' </summary>
    Public Function GetSubStringLastFirst(ByVal text As String, ByVal leftbound As String, ByVal rightbound As String) As String
        text = GetSubString(StrReverse(text), "", StrReverse(leftbound))
        If text = NA Then GoTo done
        text = StrReverse(text)
        text = GetSubString(text, "", rightbound)
done:   Return text
    End Function

    ''' <summary>
    ''' Keeps the text between the last leftbound and the last rightbound by using the reversed
    ''' search on both sides: for "x&lt;a&gt;b&gt;y" with "&lt;" and "&gt;", the first step gives
    ''' "a&gt;b&gt;y" and the second gives "a&gt;b". NA from either step is returned as is.
    ''' </summary>
    Public Function GetSubStringLastLast(ByVal text As String, ByVal leftbound As String, ByVal rightbound As String) As String
        text = GetSubString(StrReverse(text), "", StrReverse(leftbound))
        If text = NA Then GoTo done
        text = StrReverse(text)
        text = GetSubString(StrReverse(text), StrReverse(rightbound), "")
        If text = NA Then GoTo done
        text = StrReverse(text)
done:   Return text
    End Function

    ''' <summary>
    ''' Replaces the text between the first leftbound and the following rightbound with value and
    ''' keeps both bounds; "x=[1];y=[1]" with "[", "]" and "2" gives "x=[2];y=[1]" because Replace
    ''' is limited to one change. The bounds are found case-insensitively but Replace compares
    ''' exactly, so text comes back unchanged when the matched bounds differ in case from those
    ''' passed in.
    ''' </summary>
    Public Function SwitchSubString(ByVal text As String, ByVal leftbound As String, ByVal rightbound As String, ByVal value As String) As String
        Return (Replace(text, leftbound & GetSubString(text, leftbound, rightbound) & rightbound, leftbound & value & rightbound, 1, 1, CompareMethod.Binary))
    End Function

    ''' <summary>
    ''' Uses the text after the last leftbound, but Replace still searches from the start, so an
    ''' identical bounded piece that appears earlier is the one that changes.
    ''' </summary>
    Public Function SwitchSubStringLastFirst(ByVal text As String, ByVal leftbound As String, ByVal rightbound As String, ByVal value As String) As String
        Return (Replace(text, leftbound & GetSubStringLastFirst(text, leftbound, rightbound) & rightbound, leftbound & value & rightbound, 1, 1, CompareMethod.Binary))
    End Function

    'this functions remove all html tags (keeping a tag with arguments would just generate the next while loop)
    Public Function StripAnyHTML(ByVal htmltext As String) As String
        ' Each pass takes the first "<...>" and removes every exact copy of it, so "<b>x</b><b>y"
        ' loses both "<b>" tags in the first pass and "</b>" in the second, giving "xy". The loop
        ' ends once no "<" has a ">" after it, and a lone "<" with no later ">" stays in the text.
        While GetSubString(htmltext, "<", ">") <> NA
            htmltext = Replace(htmltext, "<" & GetSubString(htmltext, "<", ">") & ">", "")
        End While
        Return (htmltext)
    End Function

    'this functions searches inside an array, returning the index of the first match or -1
    Public Function ArraySearch(ByRef a As Array, ByRef value As Object) As Object
        ' Compares with VB's late-bound = on Object values; the first matching position is
        ' returned as an Object, and -1 when a is Nothing or nothing matches.
        If Not a Is Nothing Then
            Dim index As Object
            For index = 0 To UBound(a)
                If a(index) = value Then Return index
            Next
        End If
        Return -1
    End Function

    'this functions return -1 instead of an error when the array is empty or not dimmed
    Public Function UpBound(ByRef a As Array, Optional ByVal rank As Integer = 1) As Object
        ' A zero-length array also yields -1, because UBound of an empty array is -1; the download
        ' helpers rely on this to skip writing when DownloadData returns no bytes. rank selects
        ' the dimension, with 1 for the first.
        If a Is Nothing Then
            Return -1
        Else
            Return UBound(a, rank)
        End If

    End Function

    'this function checks house without exceptions handling
    Public Function FolderExists(ByVal folderpath As String) As Boolean
        ' Directory.Exists returns False instead of throwing for a bad or inaccessible path.
        Return (IO.Directory.Exists(folderpath))
    End Function

    'this function checks the ability to write to a Folder
    Public Function CanWriteToFolder(ByVal folderpath As String) As Boolean
        ' Adds a trailing backslash so the probe file lands inside the folder: "C:\data" leads to
        ' "C:\data\CanWriteToFolder.tmp".
        If Right(folderpath, 1) <> "\" Then folderpath = folderpath & "\"

        'create file
        WriteTextFile(folderpath & "CanWriteToFolder.tmp", True, "")

        ' WriteTextFile reports failure through its return text, which is ignored here, so whether
        ' the probe file now exists decides the answer. A file of that name already in the folder
        ' is overwritten with empty text and then deleted.
        If FileExists(folderpath & "CanWriteToFolder.tmp") = False Then
            Return (False)
        Else
            'delete file
            DeleteFileSpec(folderpath & "CanWriteToFolder.tmp")
            Return (True)
        End If

    End Function

    'this function checks house without exceptions handling
    Public Function FileExists(ByVal filepath As String) As Boolean
        Return (IO.File.Exists(filepath))
    End Function

    'this function checks the ability to write to a file
    Public Function CanWriteToFile(ByVal filepath As String) As Boolean
        ' An existing file is opened for appending and closed with nothing written, so its
        ' contents stay the same; a file that does not exist is created empty, checked and deleted
        ' again.
        If FileExists(filepath) = True Then
            'we try to write to an existing file
            Try
                Dim fileinfo As New IO.StreamWriter(filepath, True, System.Text.Encoding.Default)
                fileinfo.Close()
            Catch ex As Exception
                Return (False)
            End Try
        Else
            'we create and delete a temp file

            'create file
            WriteTextFile(filepath, True, "")

            If FileExists(filepath) = False Then
                Return (False)
            Else
                'delete file
                DeleteFileSpec(filepath)
                Return (True)
            End If
        End If

        Return (True)
    End Function

    'this function checks house the exception handling
    Public Function CreateFolder(ByVal folderpath As String) As String
        ' Returns an empty string on success and the full exception text otherwise;
        ' CreateDirectory also succeeds when the folder already exists, and it creates missing
        ' parent folders.
        Dim retv As String = ""
        Try
            IO.Directory.CreateDirectory(folderpath)
        Catch ex As Exception
            retv = ex.ToString
        End Try
        Return (retv)
    End Function

    'this function checks house the exception handling
    Public Function DeleteFolder(ByVal folderpath As String) As String
        Dim retv As String = ""
        Try
            ' Directory.Delete without the recursive flag fails on a folder that still holds files
            ' or subfolders, and that failure comes back as the exception text.
            IO.Directory.Delete(folderpath)
        Catch ex As Exception
            retv = ex.ToString
        End Try
        Return (retv)
    End Function

    'this function translates dumb relative paths to absolute paths
    Public Function GetAbsolutePathName(ByVal filepath As String) As String
        ' Resolves a relative path against the process's current directory, so the result depends
        ' on that directory at the time of the call.
        Return (IO.Path.GetFullPath(filepath))
    End Function

    'this function checks house the exception handling
    Public Function FileSize(ByVal filepath As String) As Long
        ' FileInfo.Length raises FileNotFoundException for a missing file and there is no Try
        ' here, so the exception reaches the caller; ReadBinaryAsTextFile calls this only after
        ' checking that the file exists.
        Dim fileinfo As New IO.FileInfo(filepath)
        Dim file_size As Long = fileinfo.Length
        fileinfo = Nothing
        Return (file_size)
    End Function

    'this function checks house the exception handling
    Public Function CopyFile(ByVal source_filepath As String, ByVal dest_filepath As String) As String
        Dim retv As String = ""
        Try
            ' File.Copy is called without overwrite, so an existing dest_filepath makes it fail
            ' and the exception text is returned.
            IO.File.Copy(source_filepath, dest_filepath)
        Catch ex As Exception
            retv = ex.ToString
        End Try
        Return (retv)
    End Function

    'this function checks house the exception handling
    Public Function CopyFiles_Status(ByVal source_filepaths() As String, ByVal dest_filepath As String, Optional ByVal show_filepaths As Boolean = True) As String
        ' Copies through the shell operation in Shell32_FileOperation, so dest_filepath must be an
        ' existing folder; the returned text is empty on success.
        Return (Shell32_FileOperation("C"c, source_filepaths, dest_filepath, show_filepaths))
    End Function

    Public Function MoveRenameFile(ByVal before_filepath As String, ByVal after_filepath As String) As String
        Dim retv As String = ""
        Try
            ' The move fails, and the exception text is returned, when after_filepath already
            ' exists.
            IO.File.Move(before_filepath, after_filepath)
        Catch ex As Exception
            retv = ex.ToString
        End Try
        Return (retv)
    End Function

    'this function checks house the exception handling
    Public Function DeleteFileSpec(ByVal filespec As String) As String

        Dim file As String
        Dim fileinfo As IO.FileInfo
        ' filespec is split at its last backslash or slash into a folder and a wildcard pattern. For
        ' example, "C:\tmp\*.log" gives the folder "C:\tmp\" and the pattern "*.log".
        Dim nSplit As Integer = Math.Max(InStrRev(filespec, "\"), InStrRev(filespec, "/"))
        ' GetFiles is outside any Try, so a missing folder or an empty folder part raises its
        ' exception to the caller; a pattern that matches nothing gives an empty array and no
        ' deletions.
        Dim filecollection As String() = IO.Directory.GetFiles(Left(filespec, nSplit), Mid(filespec, nSplit + 1))

        ' retv stays Nothing when every deletion succeeds, and VB's = treats Nothing as equal to
        ' ""; when several deletions fail, only the last exception text is returned.
        Dim retv As String
        For Each file In filecollection
            fileinfo = New IO.FileInfo(file)

            Try
                fileinfo.Delete()
            Catch ex As Exception
                retv = ex.ToString
            End Try
        Next
        fileinfo = Nothing

        Return (retv)
    End Function

    Public Function ReadTextFile(ByVal filepath As String) As String
        ' A missing file gives an empty string, the same as an empty file. Encoding.Default is the
        ' system ANSI code page, but this StreamReader constructor still honours a byte order
        ' mark, so a file that starts with a UTF-8 or UTF-16 BOM is read in that encoding.
        If FileExists(filepath) = True Then
            Dim sr As New IO.StreamReader(filepath, System.Text.Encoding.Default)
            Dim str As String = sr.ReadToEnd
            sr.Close()
            Return (str)
        Else
            Return ("")
        End If
    End Function


    Public Function ReadTextFileCodePage(ByVal filepath As String, ByVal codepage As String) As String 'READ ANSI
        If FileExists(filepath) = True Then
            ' codepage goes to the String overload of GetEncoding, so it must be an encoding name
            ' such as "windows-1252"; an unknown name raises an exception to the caller.
            Dim sr As New IO.StreamReader(filepath, System.Text.Encoding.GetEncoding(codepage))
            Dim str As String = sr.ReadToEnd
            sr.Close()
            Return (str)
        Else
            Return ("")
        End If
    End Function

    Public Function ReadTextFileUTF8(ByVal filepath As String) As String 'READ UTF8-NO-BOM
        If FileExists(filepath) = True Then
            ' Encoding.UTF8 is used when no byte order mark is present; a file that starts with a
            ' BOM is decoded according to that BOM.
            Dim sr As New IO.StreamReader(filepath, System.Text.Encoding.UTF8)
            Dim str As String = sr.ReadToEnd
            sr.Close()
            Return (str)
        Else
            Return ("")
        End If
    End Function

    Public Function ReadBinaryAsTextFile(ByVal filepath As String) As String
        If FileExists(filepath) = True Then
            Dim br As IO.BinaryReader
            Dim bytArr() As Byte
            Dim str As String
            ' Unlike ReadTextFile, this decodes every byte, including any byte order mark, with
            ' Encoding.Default, so a BOM appears as characters at the start of the result.
            Dim filestream As New IO.FileStream(filepath, IO.FileMode.Open, IO.FileAccess.Read)

            br = New IO.BinaryReader(filestream)
            ' Reads as many bytes as FileSize reports; ReadBytes returns fewer only if the stream
            ' ends first.
            bytArr = br.ReadBytes(FileSize(filepath))
            str = System.Text.Encoding.Default.GetString(bytArr)
            br.Close()
            filestream.Close()
            Return (str)
        Else
            Return ("")
        End If
    End Function


    Public Function WriteTextFile(ByVal filepath As String, ByVal overwrite As Boolean, ByVal text As String) As String
        Dim retv As String = ""
        Try
            ' The second StreamWriter argument means append, so overwrite True gives append False
            ' (create or truncate) and overwrite False adds to the end of an existing file; a
            ' missing file is created either way.
            Dim fileinfo As New IO.StreamWriter(filepath, Not overwrite, System.Text.Encoding.Default)
            fileinfo.Write(text)
            fileinfo.Flush()
            fileinfo.Close()
        Catch ex As Exception
            retv = ex.ToString
        End Try
        Return (retv)
    End Function

    Public Function WriteTextFileCodePage(ByVal filepath As String, ByVal overwrite As Boolean, ByVal text As String, ByVal codepage As String) As String
        Dim retv As String = ""
        Try
            ' Same append rule as WriteTextFile; because GetEncoding runs inside the Try, an
            ' unknown codepage name comes back as the exception text.
            Dim fileinfo As New IO.StreamWriter(filepath, Not overwrite, System.Text.Encoding.GetEncoding(codepage))
            fileinfo.Write(text)
            fileinfo.Flush()
            fileinfo.Close()
        Catch ex As Exception
            retv = ex.ToString
        End Try
        Return (retv)
    End Function

    Public Function WriteTextFileUTF8(ByVal filepath As String, ByVal overwrite As Boolean, ByVal text As String) As String
        Dim retv As String = ""
        Try
            ' Encoding.UTF8 writes a byte order mark when the file starts empty, so a new or
            ' truncated file begins with one, while appending to a non-empty file adds none.
            Dim fileinfo As New IO.StreamWriter(filepath, Not overwrite, System.Text.Encoding.UTF8)
            fileinfo.Write(text)
            fileinfo.Flush()
            fileinfo.Close()
        Catch ex As Exception
            retv = ex.ToString
        End Try
        Return (retv)
    End Function

    'this functions run a File Operation
    Private Function Shell32_FileOperation(ByVal cFileOp As Char, ByVal saFileNames() As String, ByVal sDestination As String, Optional ByVal bShowNames As Boolean = True) As String
        Dim lNumFiles As Long
        Dim sNames As String
        Dim wFunc As Integer
        Dim sDest As String
        Dim fFlags As Short
        Dim shf As SHFILEOPSTRUCT
        Dim ex As Exception
        Dim errmsg As String
        ' The letter, in either case, selects the operation code stored in wFunc; any other letter
        ' returns a message without calling the shell.
        Select Case UCase(cFileOp)
            Case "C"c
                wFunc = 2
            Case "D"c
                wFunc = 3
            Case "M"c
                wFunc = 1
            Case "R"c
                wFunc = 4
            Case Else
                Return "Invalid File Operation Code"
        End Select

        ' pFrom becomes the paths, each followed by a null character, plus one closing null:
        ' {"a.txt", "b.txt"} becomes "a.txt", null, "b.txt", null, null. A Nothing or empty array
        ' returns "No Source Files Specified".
        If UpBound(saFileNames) >= 0 Then
            For lNumFiles = 0 To UpBound(saFileNames)
                sNames = sNames & saFileNames(lNumFiles) & vbNullChar
            Next lNumFiles
            sNames = sNames & vbNullChar
        Else
            Return "No Source Files Specified"
        End If

        ' The destination must be an existing folder; pTo then ends with two null characters in
        ' the same list form.
        If FolderExists(sDestination) Then
            sDest = sDestination & vbNullChar & vbNullChar
        Else
            Return "Destination Does Not Exist"
        End If

        ' Flags start at 528, and bShowNames False ORs in 256, giving 784; the value goes to the
        ' API unchanged.
        fFlags = 528

        If bShowNames = False Then
            fFlags = fFlags Or 256
        End If

        With shf
            .wFunc = wFunc
            .pFrom = sNames
            .pTo = sDest
            .fFlags = fFlags
        End With

        Try
            ' A nonzero return from SHFileOperationA gives a fixed failure message, an exception
            ' from the call gives its full text, and success gives an empty string.
            If Shell32_SHFileOperationA(shf) <> 0 Then
                Return "File Operation Failed"
            End If
        Catch ex
            errmsg = ex.ToString
            Return (errmsg)
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' With bypass True, a random name=value pair makes each request address new so no cache can
    ''' answer it: a Rnd() of 0.7055475 gives "7055475", so "a?x=1" becomes
    ''' "a?x=1&amp;7055475=7055475" and "a" becomes "a?7055475=7055475". A URL that already ends in
    ''' "&amp;" gets the pair without another "&amp;".
    ''' </summary>
    Public Sub SaveWebPageToFile(ByVal filepath As String, ByVal url As String, Optional ByVal bypass As Boolean = True)
        If bypass = True Then
            Randomize()
            Dim s As String = Replace(Rnd(), "0.", "")
            If InStr(url, "?") <> 0 Then
                If Right(url, 1) <> "&" Then
                    url = url & "&" & s & "=" & s
                Else
                    url = url & s & "=" & s
                End If
            Else
                url = url & "?" & s & "=" & s
            End If
        End If

        Dim wc As New System.Net.WebClient

        'is this relly working?
        wc.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "no-store, no-cache, must-revalidate")
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "post-check=0, pre-check=0")
        wc.Headers.Add(System.Net.HttpRequestHeader.Pragma, "no-cache")

        ' Any error in the download jumps to retry, where Resume runs DownloadData again with the
        ' same client and URL.
        On Error GoTo retry

        Dim b As Byte()
        b = wc.DownloadData(url)
        On Error GoTo 0
        ' A zero-length response gives an UpBound of -1 and writes nothing; otherwise the bytes
        ' are decoded with Encoding.Default and the file is overwritten.
        If UpBound(b) >= 0 Then
            Dim html As String = System.Text.Encoding.Default.GetString(b)
            WriteTextFile(filepath, True, html)
        End If

        wc = Nothing
        Exit Sub
retry:
        ' An error message that contains "(404)" after its first character, such as a WebException
        ' gives for a missing page, ends the call at once with no file written.
        If Err.Description.IndexOf("(404)") > 0 Then
            Exit Sub
        End If

        ' stime keeps its value across passes through this handler within one call, because a
        ' local Dim without an initializer is not reset; the first error sets it and later errors
        ' measure from it. Once more than INTERNET_TIMEOUT seconds have passed, the handler falls
        ' through to End Sub and the call returns without a file and without an error.
        Dim stime As Date
        If stime = Nothing Then
            stime = Now()
        End If
        ' When failures return at once, there are about eleven retries, one every 3 seconds,
        ' before DateDiff exceeds 30.
        If DateDiff("s", stime, Now) <= INTERNET_TIMEOUT Then
            Thread.Sleep(INTERNET_RETRY)
            Resume
        End If
    End Sub

    'this function write a html file to disk the http post method
    Public Sub SaveWebPageToFileWithPost(ByVal filepath As String, ByVal url As String, ByVal postData As String, Optional ByVal referer As String = "", Optional ByVal ExtraHeader As String = "")
        Dim byteData() As Byte

        Dim encAscii As New System.Text.ASCIIEncoding
        Dim myWebRequest As System.Net.HttpWebRequest

        ' ASCIIEncoding turns each non-ASCII character into "?", so postData must already be
        ' URL-encoded ASCII.
        byteData = encAscii.GetBytes(postData)
        Dim requestUri As Uri = New Uri(url)
        ' Each retry resumes here, so it sends a new request; a spent one cannot be sent again.
sendrequest:
        myWebRequest = System.Net.WebRequest.Create(requestUri)
        myWebRequest.Method = "POST"
        myWebRequest.ContentType = "application/x-www-form-urlencoded"
        myWebRequest.Referer = referer

        'is this working?
        myWebRequest.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
        myWebRequest.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "no-store, no-cache, must-revalidate")
        myWebRequest.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "post-check=0, pre-check=0")
        myWebRequest.Headers.Add(System.Net.HttpRequestHeader.Pragma, "no-cache")

        ' The single-string Add expects one header in "Name: value" form, such as "X-Test: 1";
        ' text without a colon makes Add throw, and because no error handler is set yet, the
        ' exception reaches the caller.
        If ExtraHeader <> "" Then     'Add Extra Headers
            myWebRequest.Headers.Add(ExtraHeader)
        End If

        ' ContentLength has to equal the bytes written below, so it comes from the same array.
        myWebRequest.ContentLength = byteData.Length

        ' Errors while opening or writing the request stream, and later while getting or reading
        ' the response, jump to retry, which returns to sendrequest. Unlike the GET helpers there
        ' is no 404 test, so an HTTP error status is retried until the time window runs out.
        On Error GoTo retry
        Dim postStream As Stream = myWebRequest.GetRequestStream()
        postStream.Write(byteData, 0, byteData.Length)
        On Error GoTo 0        'this disables errors in the following code


        If Not postStream Is Nothing Then
            postStream.Close()

            Dim html
            html = ""

            On Error GoTo retry

            Dim myWebResponse As System.Net.HttpWebResponse = myWebRequest.GetResponse()
            Dim responseStream As Stream = myWebResponse.GetResponseStream()
            ' The response is read as code page 1252 and written as UTF-8, so non-ASCII bytes are
            ' re-encoded: byte E9 is read as é and written as the two bytes C3 A9.
            Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
            Dim responseStreamReader As StreamReader = New StreamReader(responseStream, encoding)
            html = responseStreamReader.ReadToEnd
            On Error GoTo 0

            If html <> "" Then  'writes to disk only the final page
                WriteTextFileUTF8(filepath, True, html)
            End If

            myWebResponse.Close()
        End If

        myWebRequest = Nothing
        Exit Sub

retry:
        ' Same time window as in SaveWebPageToFile: stime is set on the first error only, and
        ' after INTERNET_TIMEOUT seconds the handler falls through to End Sub without writing a
        ' file.
        Dim stime As Date
        If stime = Nothing Then
            stime = Now()
        End If
        If DateDiff("s", stime, Now) <= INTERNET_TIMEOUT Then
            Thread.Sleep(INTERNET_RETRY)
            Resume sendrequest
        End If
    End Sub

    'this function reads a url to a string the http post method
    Public Function SaveWebPageToStringWithPost(ByVal url As String, ByVal postData As String, Optional ByVal referer As String = "") As String
        ' Builds the same POST request as SaveWebPageToFileWithPost, without the extra header, and
        ' returns the body decoded as code page 1252 instead of writing it. html is an untyped
        ' Object converted to String on return; when the retries run out, the handler falls
        ' through to End Function and the caller gets Nothing.
        Dim html
        Dim byteData() As Byte

        Dim encAscii As New System.Text.ASCIIEncoding
        Dim myWebRequest As System.Net.HttpWebRequest

        byteData = encAscii.GetBytes(postData)
        Dim requestUri As Uri = New Uri(url)
        ' Each retry resumes here, so it sends a new request; a spent one cannot be sent again.
sendrequest:
        myWebRequest = System.Net.WebRequest.Create(requestUri)
        myWebRequest.Method = "POST"
        myWebRequest.ContentType = "application/x-www-form-urlencoded"
        myWebRequest.Referer = referer

        'is this working?
        myWebRequest.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
        myWebRequest.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "no-store, no-cache, must-revalidate")
        myWebRequest.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "post-check=0, pre-check=0")
        myWebRequest.Headers.Add(System.Net.HttpRequestHeader.Pragma, "no-cache")

        myWebRequest.ContentLength = byteData.Length

        On Error GoTo retry
        Dim postStream As Stream = myWebRequest.GetRequestStream()
        postStream.Write(byteData, 0, byteData.Length)
        On Error GoTo 0        'this disables errors in the following code

        If Not postStream Is Nothing Then
            postStream.Close()

            html = ""

            On Error GoTo retry

            Dim myWebResponse As System.Net.HttpWebResponse = myWebRequest.GetResponse()
            Dim responseStream As Stream = myWebResponse.GetResponseStream()
            Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
            Dim responseStreamReader As StreamReader = New StreamReader(responseStream, encoding)
            html = responseStreamReader.ReadToEnd
            On Error GoTo 0

            myWebResponse.Close()
        End If

        myWebRequest = Nothing
        Return (html)

retry:
        Dim stime As Date
        If stime = Nothing Then
            stime = Now()
        End If
        If DateDiff("s", stime, Now) <= INTERNET_TIMEOUT Then
            Thread.Sleep(INTERNET_RETRY)
            Resume sendrequest
        End If
    End Function

    ''' <summary>
    ''' Follows SaveWebPageToFile, but decodes with the named code page and writes the file with
    ''' that same code page.
    ''' </summary>
    Public Sub SaveWebPageToFileCodePage(ByVal filepath As String, ByVal url As String, ByVal codepage As String, Optional ByVal bypass As Boolean = True)
        If bypass = True Then
            Randomize()
            Dim s As String = Replace(Rnd(), "0.", "")
            If InStr(url, "?") <> 0 Then
                If Right(url, 1) <> "&" Then
                    url = url & "&" & s & "=" & s
                Else
                    url = url & s & "=" & s
                End If
            Else
                url = url & "?" & s & "=" & s
            End If
        End If

        Dim wc As New System.Net.WebClient

        'is this working?
        wc.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "no-store, no-cache, must-revalidate")
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "post-check=0, pre-check=0")
        wc.Headers.Add(System.Net.HttpRequestHeader.Pragma, "no-cache")

        On Error GoTo retry

        Dim b As Byte()
        b = wc.DownloadData(url)
        ' From here on, errors are not retried: an unknown codepage name raises its exception from
        ' GetEncoding to the caller.
        On Error GoTo 0

        If UpBound(b) >= 0 Then
            Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(codepage)
            Dim html As String = encoding.GetString(b)
            WriteTextFileCodePage(filepath, True, html, codepage)
        End If

        wc = Nothing
        Exit Sub
retry:
        If Err.Description.IndexOf("(404)") > 0 Then
            Exit Sub
        End If

        Dim stime As Date
        If stime = Nothing Then
            stime = Now()
        End If
        If DateDiff("s", stime, Now) <= INTERNET_TIMEOUT Then
            Thread.Sleep(INTERNET_RETRY)
            Resume
        End If
    End Sub

    ''' <summary>
    ''' Returns the page decoded with the named code page, "" for an empty response or a 404, and
    ''' Nothing when the retries run out, because the handler then falls through to End Function.
    ''' </summary>
    Public Function SaveWebPageToStringCodePage(ByVal url As String, ByVal codepage As String, Optional ByVal bypass As Boolean = True) As String
        Dim html As String = ""

        If bypass = True Then
            Randomize()
            Dim s As String = Replace(Rnd(), "0.", "")
            If InStr(url, "?") <> 0 Then
                If Right(url, 1) <> "&" Then
                    url = url & "&" & s & "=" & s
                Else
                    url = url & s & "=" & s
                End If
            Else
                url = url & "?" & s & "=" & s
            End If
        End If

        Dim wc As New System.Net.WebClient

        'is this working?
        wc.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "no-store, no-cache, must-revalidate")
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "post-check=0, pre-check=0")
        wc.Headers.Add(System.Net.HttpRequestHeader.Pragma, "no-cache")

        On Error GoTo retry

        Dim b As Byte()
        b = wc.DownloadData(url)
        On Error GoTo 0

        If UpBound(b) >= 0 Then
            Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(codepage)
            html = encoding.GetString(b)
        End If

        wc = Nothing
        Return (html)
retry:
        If Err.Description.IndexOf("(404)") > 0 Then
            Return ("")
        End If

        Dim stime As Date
        If stime = Nothing Then
            stime = Now()
        End If
        If DateDiff("s", stime, Now) <= INTERNET_TIMEOUT Then
            Thread.Sleep(INTERNET_RETRY)
            Resume
        End If
    End Function

    ''' <summary>
    ''' Same flow as SaveWebPageToFile, except that the bytes are decoded as UTF-8 and written
    ''' through WriteTextFileUTF8, which starts the file with a byte order mark.
    ''' </summary>
    Public Sub SaveWebPageToFileUTF8(ByVal filepath As String, ByVal url As String, Optional ByVal bypass As Boolean = True)
        If bypass = True Then
            Randomize()
            Dim s As String = Replace(Rnd(), "0.", "")
            If InStr(url, "?") <> 0 Then
                If Right(url, 1) <> "&" Then
                    url = url & "&" & s & "=" & s
                Else
                    url = url & s & "=" & s
                End If
            Else
                url = url & "?" & s & "=" & s
            End If
        End If

        Dim wc As New System.Net.WebClient

        'is this working?
        wc.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "no-store, no-cache, must-revalidate")
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "post-check=0, pre-check=0")
        wc.Headers.Add(System.Net.HttpRequestHeader.Pragma, "no-cache")

        On Error GoTo retry

        Dim b As Byte()
        b = wc.DownloadData(url)
        On Error GoTo 0

        If UpBound(b) >= 0 Then
            Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
            Dim html As String = encoding.GetString(b)
            WriteTextFileUTF8(filepath, True, html)
        End If

        wc = Nothing
        Exit Sub
retry:
        If Err.Description.IndexOf("(404)") > 0 Then
            Exit Sub
        End If

        Dim stime As Date
        If stime = Nothing Then
            stime = Now()
        End If
        If DateDiff("s", stime, Now) <= INTERNET_TIMEOUT Then
            Thread.Sleep(INTERNET_RETRY)
            Resume
        End If
    End Sub

    'this function reads a url to a string assuming UTF8 character encoding
    Public Function SaveWebPageToStringUTF8(ByVal url As String, Optional ByVal bypass As Boolean = True) As String
        ' Returns the body decoded as UTF-8, "" for an empty response or a 404, and Nothing once
        ' the retry window has passed.
        Dim html As String = ""

        If bypass = True Then
            Randomize()
            Dim s As String = Replace(Rnd(), "0.", "")
            If InStr(url, "?") <> 0 Then
                If Right(url, 1) <> "&" Then
                    url = url & "&" & s & "=" & s
                Else
                    url = url & s & "=" & s
                End If
            Else
                url = url & "?" & s & "=" & s
            End If
        End If

        Dim wc As New System.Net.WebClient

        'is this working?
        wc.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "no-store, no-cache, must-revalidate")
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "post-check=0, pre-check=0")
        wc.Headers.Add(System.Net.HttpRequestHeader.Pragma, "no-cache")

        On Error GoTo retry

        Dim b As Byte()
        b = wc.DownloadData(url)
        On Error GoTo 0

        If UpBound(b) >= 0 Then
            Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
            html = encoding.GetString(b)
        End If

        wc = Nothing
        Return (html)
retry:
        If Err.Description.IndexOf("(404)") > 0 Then
            Return ("")
        End If

        Dim stime As Date
        If stime = Nothing Then
            stime = Now()
        End If
        If DateDiff("s", stime, Now) <= INTERNET_TIMEOUT Then
            Thread.Sleep(INTERNET_RETRY)
            Resume
        End If
    End Function

    'this function reads a utf url to a sting, assuming a char byte per utf character
    Public Function SaveWebPageToString(ByVal url As String, Optional ByVal bypass As Boolean = True) As String
        ' Same flow as SaveWebPageToStringUTF8, but decoded with Encoding.Default, the system ANSI
        ' code page.
        Dim html As String = ""

        If bypass = True Then
            Randomize()
            Dim s As String = Replace(Rnd(), "0.", "")
            If InStr(url, "?") <> 0 Then
                If Right(url, 1) <> "&" Then
                    url = url & "&" & s & "=" & s
                Else
                    url = url & s & "=" & s
                End If
            Else
                url = url & "?" & s & "=" & s
            End If
        End If

        Dim wc As New System.Net.WebClient

        'is this working?
        wc.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "no-store, no-cache, must-revalidate")
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "post-check=0, pre-check=0")
        wc.Headers.Add(System.Net.HttpRequestHeader.Pragma, "no-cache")

        On Error GoTo retry

        Dim b As Byte()
        b = wc.DownloadData(url)
        On Error GoTo 0

        If UpBound(b) >= 0 Then
            html = System.Text.Encoding.Default.GetString(b)
        End If

        wc = Nothing
        Return (html)
retry:
        If Err.Description.IndexOf("(404)") > 0 Then
            Return ("")
        End If

        Dim stime As Date
        If stime = Nothing Then
            stime = Now()
        End If
        If DateDiff("s", stime, Now) <= INTERNET_TIMEOUT Then
            Thread.Sleep(INTERNET_RETRY)
            Resume
        End If
    End Function

    'this function write a html file to disk specifying a mime like user agent (this doesn't work very well)
    Public Function SaveWebPageToFile_UserAgent(ByVal filepath As String, ByVal url As String, ByVal useragent As String, Optional ByVal overwrite As Boolean = True) As Boolean
        ' Each retry comes back here, so it sends a new request; a spent one cannot be sent again.
sendrequest:
        Dim httpWebRequest As Net.HttpWebRequest = DirectCast(System.Net.WebRequest.Create(url), Net.HttpWebRequest)

        'is this working?
        httpWebRequest.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
        httpWebRequest.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "no-store, no-cache, must-revalidate")
        httpWebRequest.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "post-check=0, pre-check=0")
        httpWebRequest.Headers.Add(System.Net.HttpRequestHeader.Pragma, "no-cache")

        ' Each attempt may wait 30000 milliseconds before timing out; the INTERNET_TIMEOUT retry
        ' window runs in addition to that.
        httpWebRequest.Timeout = 30000
        httpWebRequest.UserAgent = useragent

        Dim httpWebResponse As Net.HttpWebResponse
        Dim responseStreamReader As IO.StreamReader
        Dim httpresult As String
        Dim ex As Net.WebException

        Dim sTime As Date
        Dim retrying As Boolean
        ' The loop body runs once per request: a retry leaves it through GoTo sendrequest, and
        ' every path that reaches Loop While has set retrying to False. The result starts as True
        ' and is set to False on any failure.
        Do
            Try
                retrying = False
                SaveWebPageToFile_UserAgent = True

                httpWebResponse = httpWebRequest.GetResponse()

            Catch ex
                ' ProtocolError means the server answered with an error status such as 404 or 500;
                ' that ends the call with no retry and no file written.
                If ex.Status = Net.WebExceptionStatus.ProtocolError Then
                    retrying = False
                    SaveWebPageToFile_UserAgent = False
                Else
                    ' Other failures, such as timeouts or refused connections, are retried every
                    ' INTERNET_RETRY milliseconds; going back to sendrequest does not reset sTime,
                    ' so the window counts from the first failure.
                    If sTime = Nothing Then
                        sTime = Now()
                    End If
                    If DateDiff("s", sTime, Now) <= INTERNET_TIMEOUT Then
                        retrying = True
                        Thread.Sleep(INTERNET_RETRY)
                        GoTo sendrequest
                    Else
                        retrying = False
                        SaveWebPageToFile_UserAgent = False

                        ' When the window runs out, a file already at filepath is deleted, so no
                        ' earlier copy remains at that path.
                        If FileExists(filepath) Then DeleteFileSpec(filepath)
                    End If
                End If
            End Try
        Loop While retrying = True

        If Not httpWebResponse Is Nothing Then
            Try
                ' The body is read with Encoding.Default and with BOM detection off; a read error
                ' makes the result False and leaves httpresult Nothing, so nothing is written.
                ' overwrite False appends the body to an existing file.
                responseStreamReader = New IO.StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.Default, False)
                httpresult = responseStreamReader.ReadToEnd
            Catch ex2 As Exception
                SaveWebPageToFile_UserAgent = False
            End Try
            If Not httpresult Is Nothing Then
                WriteTextFile(filepath, overwrite, httpresult)
            End If
        End If

        ' The reader and the response are closed only if they were created; on the ProtocolError
        ' path both stay Nothing.
        If Not responseStreamReader Is Nothing Then
            responseStreamReader.Close()
        End If
        If Not httpWebResponse Is Nothing Then
            httpWebResponse.Close()
        End If

        If Not httpWebRequest Is Nothing Then
            httpWebRequest = Nothing
        End If
    End Function

    'this function reads a utf url to a sting with cookie, assuming a char byte per utf character
    Public Function SaveWebPageToString_Cookie(ByVal url As String, ByVal cookie As String, Optional ByVal bypass As Boolean = False) As String
        ' Unlike the other GET helpers, bypass defaults to False here. The cookie text is sent as
        ' the raw Cookie header, as in "a=1; b=2", and the body is decoded as UTF-8. There is no
        ' 404 test, so every error is retried until the window passes, after which the caller gets
        ' Nothing.
        Dim html As String = ""

        If bypass = True Then
            Randomize()
            Dim s As String = Replace(Rnd(), "0.", "")
            If InStr(url, "?") <> 0 Then
                If Right(url, 1) <> "&" Then
                    url = url & "&" & s & "=" & s
                Else
                    url = url & s & "=" & s
                End If
            Else
                url = url & "?" & s & "=" & s
            End If
        End If

        Dim wc As New System.Net.WebClient

        'is this working?
        wc.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "no-store, no-cache, must-revalidate")
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "post-check=0, pre-check=0")
        wc.Headers.Add(System.Net.HttpRequestHeader.Pragma, "no-cache")
        wc.Headers.Add(System.Net.HttpRequestHeader.Cookie, cookie)

        On Error GoTo retry

        Dim b As Byte()
        b = wc.DownloadData(url)
        On Error GoTo 0

        If UpBound(b) >= 0 Then
            Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
            html = encoding.GetString(b)
        End If

        wc = Nothing
        Return (html)

retry:
        Dim stime As Date
        If stime = Nothing Then
            stime = Now()
        End If
        If DateDiff("s", stime, Now) <= INTERNET_TIMEOUT Then
            Thread.Sleep(INTERNET_RETRY)
            Resume
        End If
    End Function

    'this Function checks whether MSXML2.ServerXMLHTTP can be created
    Public Function SaveWebPageToFile_XML2_Valid() As Boolean
        ' CreateObject succeeds only when the COM class is registered on this machine; True means
        ' SaveWebPageToFile_XML2 can create its object.
        Dim obj As Object
        Try
            obj = CreateObject("MSXML2.ServerXMLHTTP")

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function



    'this function write a html file to disk tru XMLHTTP, (supports https)
    Public Sub SaveWebPageToFile_XML2(ByVal filepath As String, ByVal url As String, Optional ByVal bypass As Boolean = True)
        Dim b As Byte() = Nothing

        If bypass = True Then
            Randomize()
            Dim s As String = Replace(Rnd(), "0.", "")
            If InStr(url, "?") <> 0 Then
                If Right(url, 1) <> "&" Then
                    url = url & "&" & s & "=" & s
                Else
                    url = url & s & "=" & s
                End If
            Else
                url = url & "?" & s & "=" & s
            End If
        End If

        ' On Error Resume Next skips each failing call; the later test on Err.Number then rejects
        ' the download if any step failed, and b stays Nothing.
        On Error Resume Next
        Dim http As Object = CreateObject("MSXML2.ServerXMLHTTP")

        ' The request is opened asynchronously, so send returns at once, and waitForResponse then
        ' waits up to INTERNET_TIMEOUT seconds for readyState 4, which marks a finished request.
        http.open("GET", url, True)
        http.send()

        If http.readyState <> 4 Then
            http.waitForResponse(INTERNET_TIMEOUT)
        End If

        ' Only a finished request with status 200 and no earlier error supplies responseBody;
        ' unlike the WebClient helpers, this one makes no retries.
        If Err.Number = 0 And http.readyState = 4 And http.Status = 200 Then
            b = http.responseBody
        End If

        On Error GoTo 0         'this disables errors in the following code

        ' With b still Nothing, UpBound returns -1 and no file is written.
        If UpBound(b) >= 0 Then
            Dim html As String = System.Text.Encoding.Default.GetString(b)
            WriteTextFile(filepath, True, html)
        End If

        http = Nothing
    End Sub

    'this function normalize spaces in text
    Public Function RemoveExtraSpaces(ByVal str As String) As String

        ' Nothing and "" both return "".
        If String.IsNullOrEmpty(str) Then
            Return ""
        End If

        ' A one-character string returns early, because the loop below reads str(i + 1) and needs
        ' at least two characters.
        If str.Length = 1 Then
            Return str.Trim()
        End If

        Dim i As Integer = 0

        Do
            If str(i) = " " AndAlso str(i + 1) = " " Then
                str = str.Substring(0, i) & str.Substring(i + 2)
            Else
                i += 1
            End If
        Loop While (i < str.Length - 1)

        ' Trim removes leading and trailing white space of any kind, not only spaces.
        Return str.Trim()

    End Function

    'this function write a binary file to disk
    Public Sub SaveWebBinaryToFile(ByVal filepath As String, ByVal url As String)
        'don't actually seem to allow to reuse opened connections

        Dim wc As New System.Net.WebClient
        On Error GoTo retry
        ' DownloadFile writes the bytes straight to filepath with no decoding, no cache headers
        ' and no bypass pair; errors follow the same 404 and retry rules as SaveWebPageToFile,
        ' with Resume repeating the DownloadFile call.
        wc.DownloadFile(url, filepath)
        On Error GoTo 0             'this disables errors in the following code

        wc = Nothing
        Exit Sub
retry:
        If Err.Description.IndexOf("(404)") > 0 Then
            Exit Sub
        End If

        Dim stime As Date
        If stime = Nothing Then
            stime = Now()
        End If
        If DateDiff("s", stime, Now) <= INTERNET_TIMEOUT Then
            Thread.Sleep(INTERNET_RETRY)
            Resume
        End If
    End Sub


    'this function returns a binary file as a .Net Image 
    Public Function SaveWebBinaryToImage(ByVal url As String) As System.Drawing.Image
        Dim Dest_Bmp As System.Drawing.Bitmap = Nothing
        'don't actually seem to allow to reuse opened connections

        Dim wc As New System.Net.WebClient
        wc.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "no-store, no-cache, must-revalidate")
        wc.Headers.Add(System.Net.HttpRequestHeader.CacheControl, "post-check=0, pre-check=0")
        wc.Headers.Add(System.Net.HttpRequestHeader.Pragma, "no-cache")

        On Error GoTo retry
        Dim b As Byte()
        b = wc.DownloadData(url)
        On Error GoTo 0             'this disables errors in the following code

        ' Errors from here on, such as bytes that are not an image, reach the caller instead of
        ' being retried.
        If UpBound(b) >= 0 Then
            Dim ms As IO.MemoryStream
            Dim Source_Bmp As Image

            Dim g As Graphics

            ms = New IO.MemoryStream(b)
            Source_Bmp = Image.FromStream(ms)

            ' The result is a strip 280 pixels wide, cut from the source starting at x = 218 at
            ' full height, on a 24-bit RGB bitmap: for a source 600 pixels wide, columns 218 to
            ' 497 are copied to columns 0 to 279.
            Dest_Bmp = New Bitmap(280, Source_Bmp.Height, Imaging.PixelFormat.Format24bppRgb)


            g = Graphics.FromImage(Dest_Bmp)
            g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
            g.DrawImage(Source_Bmp, 0, 0, New Rectangle(218, 0, 280, Source_Bmp.Height), GraphicsUnit.Pixel)
            g.Dispose()

            ' The memory stream is closed only after DrawImage, because an image from
            ' Image.FromStream keeps reading from its stream.
            ms.Close()
        End If

        wc = Nothing
        Return (Dest_Bmp)
retry:
        If Err.Description.IndexOf("(404)") > 0 Then
            Return (Nothing)
        End If

        Dim stime As Date
        If stime = Nothing Then
            stime = Now()
        End If
        If DateDiff("s", stime, Now) <= INTERNET_TIMEOUT Then
            Thread.Sleep(INTERNET_RETRY)
            Resume
        End If
        ' After the retry window, Dest_Bmp is still Nothing, so the caller gets Nothing, as it
        ' does for a 404.
        Return (Dest_Bmp)
    End Function

    ' GetJpegDimension returns True if dimensions are gotten successfully and
    ' False otherwise. It also gets the width and height of the image 
    Public Function GetJpegDimension(ByVal url As String, ByRef width As Integer, ByRef height As Integer) As Boolean
        ' to retrieve width and height
        Dim binReader As System.IO.BinaryReader
        Dim blnFound As Boolean
        Dim blnEOFJPEG As Boolean
        Dim intStartPos As Integer
        Dim intLength As Integer
        Dim bytData As Byte
        Dim bytNextData As Byte
        Dim bytHeader() As Byte

        ' width and height are reset first, so they stay 0 when no frame header is found.
        height = 0
        width = 0

        blnFound = False
        blnEOFJPEG = False

        ' There is no retry and no error handling: a failed request, or a stream that ends before
        ' the header is found, raises its exception to the caller.
        Dim request As HttpWebRequest = WebRequest.Create(url)

        Dim webResponse As HttpWebResponse = request.GetResponse()
        Dim objStream As System.IO.Stream = webResponse.GetResponseStream()

        binReader = New System.IO.BinaryReader(objStream)

        While (Not blnFound AndAlso Not blnEOFJPEG)
            ' Each marker is two bytes; the first is read and ignored, and the second selects the
            ' case.
            Dim data As Byte = binReader.ReadByte
            bytData = binReader.ReadByte
            Select Case bytData
                Case &HD8, &HD9 'SOI - start of image or EOI - end of image markers
                    intLength = 0
                Case &HDD 'DRI - differential restart interval
                    intLength = 2
                Case Else
                    Dim v1 As Integer = binReader.ReadByte
                    Dim v2 As Integer = binReader.ReadByte
                    ' Segment lengths are big-endian and count their own two bytes, so the bytes
                    ' 00 11 give 17 - 2 = 15 bytes left to read.
                    intLength = (v1 << 8 Or v2) - 2
            End Select

            ' Reaching the end-of-image marker stops the loop with blnFound still False.
            If bytData = &HD9 Then ' EOI - end of image
                blnEOFJPEG = True
            End If

            If intLength > 0 Then
                bytHeader = binReader.ReadBytes(intLength)
                ' In the C0 frame header, byte 0 is the sample precision, bytes 1-2 are the height
                ' and bytes 3-4 are the width, so 01 2C gives a height of 300. Only marker C0 is
                ' recognized.
                If bytData = &HC0 Then ' SOF header. next 4 bytes has the height and width of the image
                    height = bytHeader(1) * 256 + bytHeader(2)
                    width = bytHeader(3) * 256 + bytHeader(4)
                    blnFound = True
                End If
            End If

        End While

        binReader.Close()
        objStream.Close()
        Return (blnFound)
    End Function

    'this function returns the size in bytes of a web resource, or -1 if it fails
    Public Function HttpFileSize(ByVal url As String) As Long
        ' On Error is set before the label, so errors in every attempt jump to retry, and Resume
        ' sendrequest then creates a new request.
        On Error GoTo retry
        Dim httpReq As System.Net.HttpWebRequest
        Dim httpResp As System.Net.HttpWebResponse

        ' Each retry resumes here, so it sends a new request; a spent one cannot be sent again.
sendrequest:
        httpReq = CType(System.Net.HttpWebRequest.Create(url), HttpWebRequest)
        ' INTERNET_RETRY also serves as the request timeout, 3000 milliseconds per attempt.
        httpReq.Timeout = INTERNET_RETRY

        httpResp = httpReq.GetResponse()
        ' ContentLength is -1 when the server sends no Content-Length header, so -1 can also come
        ' from a successful request.
        HttpFileSize = httpResp.ContentLength
        On Error GoTo 0

        httpResp.Close()
        httpReq = Nothing
        Exit Function
retry:
        Dim stime As Date
        If stime = Nothing Then
            stime = Now()
        End If
        If DateDiff("s", stime, Now) <= INTERNET_TIMEOUT Then
            Thread.Sleep(INTERNET_RETRY)
            Resume sendrequest
        End If
        ' Reached only after the retry window has passed.
        Return (-1)
    End Function


    'this function reads values from the Local Machine uaser registry, need tree and key
    Public Function GetRegKeyLM(ByVal tree As String, ByVal key As String) As String
        ' tree is a path under HKEY_LOCAL_MACHINE, opened read-only; OpenSubKey returns Nothing
        ' for a missing key, and the GetValue call on it then raises an exception to the caller.
        Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey(tree)
        Dim value As String = CStr(regKey.GetValue(key))
        regKey.Close()
        regKey = Nothing
        Return (value)
    End Function

    'this function writes values to the current user registry, need name of the value (key), the value and need the handle (tree)
    Public Sub SetRegKeyCU(ByVal tree As String, ByVal key As String, ByVal value As Object)
        ' CreateSubKey opens tree under HKEY_CURRENT_USER for writing and creates it, with any
        ' missing parents, if needed; SetValue picks the registry value kind from the .NET type of
        ' value, such as a String or an Integer.
        Dim regKey As RegistryKey = Registry.CurrentUser.CreateSubKey(tree)
        regKey.SetValue(key, value)
        regKey.Close()
        regKey = Nothing
    End Sub

    'this functions starts a file using its default association and with/without its own window 
    Public Sub RunProgramFile(ByVal filepath As String, ByVal parameters As String, ByVal showprogram As Boolean)
        ' Environment variables such as %TEMP% are expanded in both texts before the existence
        ' check, and nothing runs when the expanded path is not an existing file.
        filepath = Environment.ExpandEnvironmentVariables(filepath)
        parameters = Environment.ExpandEnvironmentVariables(parameters)
        If FileExists(filepath) = True Then
            If showprogram = True Then
                ' Shell receives the path and parameters joined by one space, unquoted, and
                ' returns without waiting for the program to finish.
                Shell(filepath & " " & parameters, AppWinStyle.NormalFocus)
            Else
                Shell(filepath & " " & parameters, AppWinStyle.Hide)
            End If
        End If
    End Sub

    'this function returns true if is running process is found
    Public Function ProcessRunning(ByVal targetprocess As String) As Boolean
        Dim myprocess As System.Diagnostics.Process
        Dim myprocesses As System.Diagnostics.Process()
        ProcessRunning = False
        myprocesses = System.Diagnostics.Process.GetProcesses
        For Each myprocess In myprocesses
            ' ProcessName has no extension, so the target is lowercased and every ".exe" in it is
            ' removed: "Tool.EXE" matches a process named "tool".
            If LCase(myprocess.ProcessName) = Replace(LCase(targetprocess), ".exe", "") Then
                ProcessRunning = True
                Exit For
            End If
        Next
    End Function

    'this function kills the first process found with the same name
    Public Sub ProcessStop(ByVal targetprocess As String)
        Dim myprocess As System.Diagnostics.Process
        Dim myprocesses As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcesses

        For Each myprocess In myprocesses
            ' Only the first match in the order GetProcesses returns them is killed; other
            ' processes with the same name keep running.
            If LCase(myprocess.ProcessName) = Replace(LCase(targetprocess), ".exe", "") Then
                myprocess.Kill()
                Exit For
            End If
        Next
    End Sub

    'this function gets the percent cpu of the first process found with given name. It works on Win2k/XP. Needs a SUD running for a second 
    Public Function ProcessCpuUsage(ByVal targetprocess As String) As Integer
        Dim perfA, perfB, cpu_perc, i
        Dim c1_cur_old, c2_cur_old, tm_cur_old, t_perc_cur_old
        Dim c1_cur_old1, c2_cur_old1, tm_cur_old1, t_perc_cur_old1
        Dim c1_cur_old2, c2_cur_old2, tm_cur_old2, t_perc_cur_old2
        Dim loops = 1


        ' targetprocess is used, inside quotes, as the Name key of the raw performance object in
        ' WMI.
        Dim WMI = GetObject("winmgmts:\\.\root\cimv2")
        Dim objRawProc = WMI.get("Win32_PerfRawData_PerfProc_Process.Name=""" & targetprocess & """")


        ' Two samples one second apart give the share of time the process ran: if
        ' PercentProcessorTime grows by 5,000,000 while TimeStamp_Sys100NS grows by 10,000,000,
        ' the result is 50. With loops at 1, the For body runs once.
        c1_cur_old = objRawProc.PercentProcessorTime
        c2_cur_old = objRawProc.TimeStamp_Sys100NS

        For i = 1 To loops
            Threading.Thread.Sleep(1000)
            objRawProc = WMI.get("Win32_PerfRawData_PerfProc_Process.Name=""" & targetprocess & """")
            c1_cur_old1 = objRawProc.PercentProcessorTime
            c2_cur_old1 = objRawProc.TimeStamp_Sys100NS

            ' A zero timestamp difference would divide by zero, so it yields 0 instead.
            If c2_cur_old1 - c2_cur_old = 0 Then
                cpu_perc = 0
            Else
                cpu_perc = ((c1_cur_old1 - c1_cur_old) / (c2_cur_old1 - c2_cur_old)) * 100
            End If

            c1_cur_old = c1_cur_old1
            c2_cur_old = c2_cur_old1

        Next

        ' cpu_perc is untyped and is converted to Integer on return, which rounds it to a whole
        ' number.
        Return (cpu_perc)
    End Function

    ''' <summary>
    ''' Maps step x of max_x + 1 steps to a percentage, with y as a finer step inside the current x:
    ''' x 4 with max_x 9 gives 100 / 10 * 4 = 40, and adding y 5 with max_y 10 gives 40 + 5 = 45.
    ''' </summary>
    Public Function PercentComplete(ByVal x As Integer, ByVal max_x As Integer, Optional ByVal y As Integer = 0, Optional ByVal max_y As Integer = 0) As Integer
        Dim xdivider As Single
        ' A max_x of 0 or less counts each step as 100.
        If max_x > 0 Then
            xdivider = 100 / (max_x + 1)
        Else
            xdivider = 100
        End If
        Dim ydivider As Single
        ' max_y <> Nothing compares with 0, the default Integer, so when max_y is 0, ydivider
        ' stays 0 and y is ignored.
        If max_y <> Nothing Then
            ydivider = xdivider / max_y
        End If
        ' Int rounds down, so 45.9 becomes 45.
        Return (Int(x * xdivider + y * ydivider))
    End Function
End Module
