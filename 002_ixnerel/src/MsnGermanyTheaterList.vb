''' <summary>
''' Builds a list of cinemas for one city and date from a paged web listing, then parses the cinema
''' drop-down into two parallel arrays of names and option values. All downloading and parsing
''' happen in the constructor, so GetTheaterList and GetTheaterCodeList only return arrays already
''' filled. A temp file named from city and date serves as a cache, and Dispose deletes such files.
''' </summary>
Public Class MsnGermanyTheaterList
	Inherits Msn_Germany_Common_Declarations
	Implements IDisposable

	''' <summary>
	''' Sends the target date as eight digits, day first, in the query string.
	''' </summary>
	Const DATE_URL_FORMAT = "ddMMyyyy"

	Sub New(ByVal CityLocation As String, ByVal TargetDate As Date, ByVal TempFolderPath As String)
		sCityLocation = CityLocation
		dTargetDate = TargetDate
		sTempFolderPath = TempFolderPath

		CreateTheaterList()

	End Sub

	Private Sub CreateTheaterList()
		Dim sTempString, sContents, sNextPageFlag, iPageIndex, sOption

		'Get the list of theaters from the HTML web site
		If Common.FileExists(sTempFolderPath & THEATER_TEMP_NAME & sCityLocation & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT) = False Then
			Common.SaveWebPageToFileUTF8(sTempFolderPath & THEATER_TEMP_NAME & sCityLocation & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, _
				 "http://film.unterhaltung.msn.de/film/kinotimer/?cinema=&film=&genre=&output_by=cinema&date=" & _
				 Format(dTargetDate, DATE_URL_FORMAT) & "&city=" & sCityLocation, True)
			sContents = Common.ReadTextFileUTF8(sTempFolderPath & THEATER_TEMP_NAME & sCityLocation & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)

			sNextPageFlag = sContents
			sNextPageFlag = Common.GetSubString(sNextPageFlag, "          weiter", "</a")
			iPageIndex = 2

			' Each later page is fetched into the same file, overwriting it; a "weiter" link marks
			' a further page, and GetSubString returning "N/A" ends the loop.
			Do While sNextPageFlag <> "N/A"
				Common.SaveWebPageToFileUTF8(sTempFolderPath & THEATER_TEMP_NAME & sCityLocation & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, _
					 ("http://film.unterhaltung.msn.de/film/kinotimer/?cinema=&film=&genre=&output_by=cinema&date=" & _
					 Format(dTargetDate, DATE_URL_FORMAT)) & "&city=" & sCityLocation & "&page=" & iPageIndex, True)

				sNextPageFlag = Common.ReadTextFileUTF8(sTempFolderPath & THEATER_TEMP_NAME & sCityLocation & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)

				sContents = sContents & sNextPageFlag
				sNextPageFlag = Common.GetSubString(sNextPageFlag, "          weiter", "</a")
				iPageIndex = iPageIndex + 1
			Loop

			' Replaces the last single-page file with all pages joined, which is what the read
			' below parses.
			Common.WriteTextFileUTF8(sTempFolderPath & THEATER_TEMP_NAME & sCityLocation & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, True, sContents)
		End If

		sContents = Common.ReadTextFileUTF8(sTempFolderPath & THEATER_TEMP_NAME & sCityLocation & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
		' Limits parsing to the select list that follows the "alle Kinos" entry.
		sContents = Common.GetSubString(sContents, "alle Kinos", "</select")

		Do
			sTempString = Common.GetSubString(sContents, "<option", "</option")

			sOption = sTempString

			If sTempString <> "N/A" Then
				' Removing the option just read lets the next pass find the following one; Replace
				' drops every identical copy, so a repeated option is read once.
				sContents = Replace(sContents, "<option" & Common.GetSubString(sContents, "<option", "</option") & "</option", "")
			End If

			' Keeps the text after the tag's closing bracket, which is the visible cinema name.
			sTempString = Common.GetSubString(sTempString, ">", "")
			sTempString = Replace(sTempString, "&nbsp;", "")

			If sTempString <> "N/A" Then
				ReDim Preserve asTheaterList(Common.UpBound(asTheaterList, 1) + 1)
				asTheaterList(Common.UpBound(asTheaterList, 1)) = Common.CleanUpHtmlText(sTempString)

				' The value attribute is stored at the same index as the name, keeping both arrays
				' aligned.
				sOption = Common.GetSubString(sOption, "value=""", """")

				ReDim Preserve asTheaterCodeList(Common.UpBound(asTheaterCodeList, 1) + 1)
				asTheaterCodeList(Common.UpBound(asTheaterCodeList, 1)) = sOption
			End If

		Loop While sTempString <> "N/A"

	End Sub

	Public Function GetTheaterList() As String()
		Return (asTheaterList)

	End Function

	Public Function GetTheaterCodeList() As String()
		Return (asTheaterCodeList)

	End Function

	Public Sub Dispose() Implements System.IDisposable.Dispose
		' Deletes every file in the temp folder matching the pattern, not only this instance's
		' cache.
		Common.DeleteFileSpec(sTempFolderPath & "MsnGermany-*.tmp")
	End Sub

End Class
