' Builds, for one city, parallel arrays of theater names and their relative page URLs from the
' site's home page, which is downloaded into the temp folder once and reused when present. The
' constructor does all the parsing, the getters return the inherited arrays, and Dispose deletes
' the theater-list temp files.
Imports System.Web

Public Class FlicksNZTheaterList
	Inherits Flicks_NZ_Common_Declarations
	Implements IDisposable

	'***************************************************************
	Public Sub New(ByVal CityLocation As String, ByVal TempFolderPath As String)
		sCityLocation = CityLocation
		sTempFolderPath = TempFolderPath
		CreateTheaterList()
	End Sub
	'---------------------------------------------------------------
	Private Sub CreateTheaterList()
		Dim vTemp1
		Dim vTemp2
		Dim vUrlId

        ' The home page is cached as "FlicksNZ-TheaterList-.tmp", which the Dispose wildcard also
        ' matches.
        If Not FileExists(sTempFolderPath & "FlicksNZ-TheaterList-" & ".tmp") Then
            SaveWebPageToFile(sTempFolderPath & "FlicksNZ-TheaterList-" & ".tmp", "http://www.flicks.co.nz", True)
        End If

        vTemp1 = ReadTextFile(sTempFolderPath & "FlicksNZ-TheaterList-" & ".tmp")
        ' Keeps only the city's drawer section up to its first closing div; when it is not found
        ' nothing is parsed and the arrays stay unset.
        vTemp1 = GetSubString(vTemp1, "<a class=""drawer-handle "">" & sCityLocation, "</div")

        If vTemp1 <> "N/A" Then
            Do
                ' Each pass advances past the next list item; the theater name is the link text
                ' and vUrlId is the link's href.
                vTemp1 = GetSubString(vTemp1, "<li", "")
                vTemp2 = GetSubString(vTemp1, ">", "</li>")

                vUrlId = GetSubString(vTemp2, "<a href=""", """")

                vTemp2 = GetSubString(vTemp2, """>", "<")
                ' "&nbsp;" is replaced before the duplicate check, so names differing only by it
                ' count as equal.
                vTemp2 = Replace(vTemp2, "&nbsp;", " ")

                ' A missing link text gives "N/A", which is not added and also ends the loop.
                If vTemp2 <> "N/A" Then
                    If Not asTheaterList Is Nothing Then
                        ' Names are compared after HTML cleanup; a duplicate's URL is dropped with
                        ' it, so both arrays stay the same length.
                        If ArraySearch(asTheaterList, CleanUpHtmlText(vTemp2)) = -1 Then
                            ReDim Preserve asTheaterList(UpBound(asTheaterList, 1) + 1)
                            asTheaterList(UpBound(asTheaterList, 1)) = CleanUpHtmlText(vTemp2)

                            ReDim Preserve asTheaterCodeList(UpBound(asTheaterCodeList, 1) + 1)
                            asTheaterCodeList(UpBound(asTheaterCodeList, 1)) = vUrlId
                        End If
                    Else
                        ' The first theater is added without a search, since the list is still
                        ' Nothing.
                        ReDim Preserve asTheaterList(UpBound(asTheaterList, 1) + 1)
                        asTheaterList(UpBound(asTheaterList, 1)) = CleanUpHtmlText(vTemp2)

                        ReDim Preserve asTheaterCodeList(UpBound(asTheaterCodeList, 1) + 1)
                        asTheaterCodeList(UpBound(asTheaterCodeList, 1)) = vUrlId
                    End If
                End If
            Loop Until vTemp2 = "N/A"
        End If
    End Sub
	'---------------------------------------------------------------
	Function GetTheaterList() As String()
		Return asTheaterList
	End Function
    '---------------------------------------------------------------
    Public Function GetTheaterCodeList() As String()
        Return asTheaterCodeList
    End Function
    '---------------------------------------------------------------
    Public Sub Dispose() Implements System.IDisposable.Dispose
        DeleteFileSpec(sTempFolderPath & "FlicksNZ-TheaterList-*.tmp")
    End Sub
End Class
