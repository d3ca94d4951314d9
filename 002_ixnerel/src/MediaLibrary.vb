' Keeps an in-memory media catalogue in a DataSet with two tables. The media table holds rows with
' an auto-numbered id, a name, an alias and any number of string tag columns. The locations table
' holds rows that refer to a media item by its name. A tag column must be added before values can
' be stored in it; writes to unknown rows or columns are silently dropped. Lookups by name fall
' back to the alias and to the stored "&amp;" spelling, and getters turn "&amp;" back into "&".
' The catalogue is saved to and reloaded from an XML file plus a schema file, and tag values can
' be turned into downloaded files or matched against, and pruned from, a media folder.
Option Strict Off
Option Explicit On

Imports System.IO

Imports System.Xml
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Data

Public Class MediaLibrary
Implements IDisposable

    '-----------------------------------------------------------------------------------------
    '  Constants
    '-----------------------------------------------------------------------------------------
    Const SOURCE_LABEL As String = "[MediaLibrary]"
    Const DATASET_NAME As String = "MediaLibrary"
    Const MEDIA_TABLE_NAME As String = "Media"
    ''' <summary>
    ''' Auto-numbered primary key. FindMedia returns it as a string, and AddMediaValue and
    ''' GetMediaValue use that string to find the row again.
    ''' </summary>
    Const MEDIA_ID As String = "MediaID"
    Const MEDIA_NAME As String = "Name"
    Const MEDIA_ALIAS As String = "Alias"
    
    Const LOCATION_TABLE_NAME As String = "Locations"
    Const LOCATION_ID As String = "LocationID"
    Const LOCATION_NAME As String = "Name"
    Const LOCATION_DATE As String = "Date"
    ''' <summary>
    ''' Location rows link to media through this name text, not through MediaID, so renaming a media
    ''' item does not update its locations.
    ''' </summary>
    Const LOCATION_MEDIA As String = "MediaName"

    '-----------------------------------------------------------------------------------------
    '  Private vars
    '-----------------------------------------------------------------------------------------
    Private dsMediaLibrary As DataSet
    ''' <summary>
    ''' Both table fields are replaced by LoadMediaLibraryXML, so nothing may keep references to the
    ''' old tables across a load.
    ''' </summary>
    Private dtMediaTable As DataTable
    Private dtLocationTable As DataTable
    
    '-----------------------------------------------------------------
    '  Constructor
    '-----------------------------------------------------------------
    Public Sub New()
        
        Dim dcColumn As DataColumn
        
        ' Create dataset
        dsMediaLibrary = New DataSet(DATASET_NAME)

        'Create Media table
        dtMediaTable = New DataTable(MEDIA_TABLE_NAME)
        ' With CaseSensitive off, the DataView.Find calls in FindMedia match names and aliases
        ' regardless of case.
        dtMediaTable.CaseSensitive = False

        
        'Create Primary Key
        dcColumn = dtMediaTable.Columns.Add(MEDIA_ID, GetType(System.Int32))
        ' Ids are assigned on Rows.Add, so rows built with NewRow in AddMedia and AddLocation need
        ' no id from the caller.
        dcColumn.AutoIncrement = True
        dtMediaTable.PrimaryKey = New DataColumn() {dcColumn}
        
        ' add default tags 
        AddMediaTag(MEDIA_NAME)
        AddMediaTag(MEDIA_ALIAS)

        ' add Media table to the Media library
        dsMediaLibrary.Tables.Add(dtMediaTable)

        'Create Location Table
        dtLocationTable = New DataTable(LOCATION_TABLE_NAME)
        dtLocationTable.CaseSensitive = False

        'Create Primary Key
        dcColumn = dtLocationTable.Columns.Add(LOCATION_ID, GetType(System.Int32))
        dcColumn.AutoIncrement = True
        dtLocationTable.PrimaryKey = New DataColumn() {dcColumn}

        ' add default tags 
        AddLocationTag(MEDIA_NAME)
        ' The call above adds the "Name" column that AddLocation fills through LOCATION_NAME,
        ' because MEDIA_NAME and LOCATION_NAME are both "Name".
        AddLocationTag(LOCATION_DATE)
        AddLocationTag(LOCATION_MEDIA)

        ' add location table to the Media library
        dsMediaLibrary.Tables.Add(dtLocationTable)

    End Sub


    ''' <summary>
    ''' Every location tag is a string column, and a name that already exists is ignored, so
    ''' repeated calls are harmless.
    ''' </summary>
    Public Sub AddLocationTag(ByVal sColumnName As String)

        If Not dtLocationTable.Columns.Contains(sColumnName) Then
            dtLocationTable.Columns.Add(sColumnName, GetType(System.String))
        End If

    End Sub

    ''' <summary>
    ''' A location is unique by the triple of name, date and media name. Adding a triple that
    ''' already exists does nothing, so no duplicate row appears.
    ''' </summary>
    Public Sub AddLocation(ByVal sLocationName As String, ByVal sDate As String, ByVal sMediaName As String)

        Dim drRow As DataRow

        If Not LocationExists(sLocationName, sDate, sMediaName) Then

            ' Make new Location                
            drRow = dtLocationTable.NewRow
            drRow(LOCATION_NAME) = sLocationName
            drRow(LOCATION_DATE) = sDate
            drRow(LOCATION_MEDIA) = sMediaName
            dtLocationTable.Rows.Add(drRow)

        End If

    End Sub

    ''' <summary>
    ''' FindLocation returns an id, which is non-empty when found, or "", so an empty result means
    ''' the triple is absent.
    ''' </summary>
    Private Function LocationExists(ByVal sLocationName As String, ByVal sDate As String, ByVal sMediaName As String) As Boolean
        If FindLocation(sLocationName, sDate, sMediaName) <> "" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Scans every row in table order and returns the first id whose triple matches. Name and media
    ''' are compared in lower case, while the date must match exactly, so "Paris"/"2020"/"X" matches
    ''' "paris"/"2020"/"x" but not the date "2020 ".
    ''' </summary>
    Private Function FindLocation(ByVal sLocationName As String, ByVal sDate As String, ByVal sMediaName As String) As String

        Dim dvDataView As DataView
        Dim drDataRow As DataRowView

        dvDataView = New DataView(dtLocationTable)

        For Each drDataRow In dvDataView
            If LCase(drDataRow(LOCATION_NAME)) = LCase(sLocationName) AndAlso _
               drDataRow(LOCATION_DATE) = sDate AndAlso _
               LCase(drDataRow(LOCATION_MEDIA)) = LCase(sMediaName) Then

                ' The integer id is returned as text under Option Strict Off, for example 3
                ' becomes "3".
                Return drDataRow(LOCATION_ID)

            End If
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Both conditions are evaluated. The value is written only when the triple exists and the
    ''' column was created with AddLocationTag; otherwise the call does nothing.
    ''' </summary>
    Public Sub AddLocationValue(ByVal sLocationName As String, ByVal sDate As String, ByVal sMediaName As String, ByVal sTagName As String, ByVal sValue As String)

        Dim dvDataView As DataView

        ' First insure that the Location record exists and the tag has been added
        If LocationExists(sLocationName, sDate, sMediaName) And dtLocationTable.Columns.Contains(sTagName) Then

            dvDataView = New DataView(dtLocationTable)
            dvDataView.Sort = LOCATION_ID
            ' Sorting by LocationID lets Find turn the id string from FindLocation back into the
            ' row position, and the write goes through the view into the table.
            dvDataView(dvDataView.Find(FindLocation(sLocationName, sDate, sMediaName)))(sTagName) = sValue

        End If

    End Sub

    ''' <summary>
    ''' Every media tag is a string column. Name and Alias are created here by the constructor, and
    ''' callers add further tags before setting values.
    ''' </summary>
    Public Sub AddMediaTag(ByVal sColumnName As String)

        ' add tag if it does not exist allready
        If Not dtMediaTable.Columns.Contains(sColumnName) Then
            dtMediaTable.Columns.Add(sColumnName, GetType(System.String))
        End If

    End Sub

    ''' <summary>
    ''' New items start with the alias equal to the name. MediaExists checks aliases too, so a name
    ''' that is already another item's alias is not added again.
    ''' </summary>
    Public Sub AddMedia(ByVal sMediaName As String)

        Dim drRow As DataRow
        ' The duplicate check is case-insensitive because of the table's CaseSensitive setting.
        If Not MediaExists(sMediaName) Then

            drRow = dtMediaTable.NewRow
            drRow(MEDIA_NAME) = sMediaName
            drRow(MEDIA_ALIAS) = sMediaName
            dtMediaTable.Rows.Add(drRow)

        End If

    End Sub

    ''' <summary>
    ''' Returns every Name in table order with "&amp;amp;" decoded to "&amp;", growing the array by
    ''' one element per row.
    ''' </summary>
    Public Function GetMediaNames() As String()

        Dim drRow As DataRowView
        Dim dvTempView As DataView

        Dim sNames() As String = Nothing

        dvTempView = New DataView(dtMediaTable)
        For Each drRow In dvTempView
            ' ReDim Preserve copies the array on each row, so the cost grows with the square of
            ' the row count.
            ReDim Preserve sNames(UpBound(sNames, 1) + 1)
            sNames(UpBound(sNames, 1)) = _
              Replace(drRow(MEDIA_NAME), "&amp;", "&")
        Next

        Return sNames

    End Function

    Public Sub AddMediaAlias(ByVal sMediaName As String, ByVal sValue As String)
        AddMediaValue(sMediaName, MEDIA_ALIAS, sValue)
    End Sub

    ''' <summary>
    ''' Collects each alias and, if includeNames is set, each name that differs from its own alias,
    ''' all decoded. It then removes repeats. For rows (Gladiator, Gladiator) and (Alien, Gladiator)
    ''' with includeNames, the list Gladiator, Gladiator, Alien becomes Gladiator, Alien.
    ''' </summary>
    Public Function GetUniqueMediaAliases(Optional includeNames As Boolean = False) As String()

        Dim drRow As DataRowView
        Dim dvTempView As DataView
        Dim i As Object
        Dim sAlias As Object

        Dim sNames() As String = Nothing
        Dim sName As Object
        Dim iLastIndex As Object

        Dim sUniqueNames() As String = Nothing

        dvTempView = New DataView(dtMediaTable)
        For Each drRow In dvTempView
            sAlias = Replace(drRow(MEDIA_ALIAS), "&amp;", "&")
            ReDim Preserve sNames(UpBound(sNames, 1) + 1)
            sNames(UpBound(sNames, 1)) = sAlias
            ' A name is added only when it differs from the row's alias, so an item whose alias
            ' was never changed contributes one entry.
            If includeNames Then
                sName = Replace(drRow(MEDIA_NAME), "&amp;", "&")
                ' Don't include same aliases
                If (sName <> sAlias) Then
                    ReDim Preserve sNames(UpBound(sNames, 1) + 1)
                    sNames(UpBound(sNames, 1)) = sName
                End If
            End If
        Next

        iLastIndex = UpBound(sNames, 1)
        ' De-duplication runs only when the list has at least two entries; a single entry is
        ' returned as collected.
        If iLastIndex >= 1 Then
            For i = 0 To iLastIndex
                ' Only Add new values
                If ArraySearch(sUniqueNames, sNames(i)) < 0 Then
                    ' ArraySearch returning a negative value is treated as not present, so first
                    ' occurrences keep their order.
                    ReDim Preserve sUniqueNames(UpBound(sUniqueNames, 1) + 1)
                    sUniqueNames(UpBound(sUniqueNames, 1)) = sNames(i)
                End If
            Next i
            Return sUniqueNames
        Else
            Return sNames
        End If

    End Function

    ''' <summary>
    ''' True when FindMedia matches the text against a name, an alias or the "&amp;amp;" form of
    ''' either.
    ''' </summary>
    Public Function MediaExists(ByVal sMediaName As String) As Boolean
        If FindMedia(sMediaName) <> "" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tries the Name column first, then Alias, returning the MediaID as text or "" when nothing
    ''' matches. The "&amp;" to "&amp;amp;" retry recurses at most once, because the replaced text
    ''' contains "&amp;amp;". So "A &amp; B" is looked up as itself and then as "A &amp;amp; B".
    ''' </summary>
    Private Function FindMedia(ByVal sMediaName As String) As String

        Dim dvDataView As DataView
        Dim iIndex As Integer

        ' Find the sMediaName
        dvDataView = New DataView(dtMediaTable)

        ' Find needs the view sorted on the searched column; each sort change rebuilds the view's
        ' index.
        dvDataView.Sort = "Name"
        iIndex = dvDataView.Find(sMediaName)
        If iIndex >= 0 Then
            Return dvDataView(iIndex)(MEDIA_ID)
        End If

        ' If not found, look in the alias column
        dvDataView.Sort = MEDIA_ALIAS
        iIndex = dvDataView.Find(sMediaName)
        If iIndex >= 0 Then
            Return dvDataView(iIndex)(MEDIA_ID)
        End If

        ' GetMediaNames and GetUniqueMediaAliases hand out a stored "&amp;" as "&", so such a name is
        ' looked up in its stored form too.
        If InStr(sMediaName, "&") > 0 And InStr(sMediaName, "&amp;") = 0 Then Return FindMedia(Replace(sMediaName, "&", "&amp;"))

        ' Not found
        Return ""

    End Function

    ''' <summary>
    ''' The row is located twice, once in MediaExists and again in FindMedia, and the value is
    ''' written only when the item exists and the tag column is present. Values are stored as given,
    ''' without "&amp;amp;" decoding.
    ''' </summary>
    Public Sub AddMediaValue(ByVal sMediaName As String, ByVal sTagName As String, ByVal sValue As String)

        Dim dvDataView As DataView

        ' First insure that the media record exists and the tag has been added
        If MediaExists(sMediaName) And dtMediaTable.Columns.Contains(sTagName) Then

            dvDataView = New DataView(dtMediaTable)
            dvDataView.Sort = MEDIA_ID
            ' FindMedia's id string is matched against the view sorted by MediaID, and the write
            ' goes through the view into the table.
            dvDataView(dvDataView.Find(FindMedia(sMediaName)))(sTagName) = sValue

        End If

    End Sub

    ''' <summary>
    ''' Returns "" in three cases: the item is unknown, the tag column is missing, or the cell is
    ''' DBNull. So callers cannot tell an empty value from an absent one.
    ''' </summary>
    Public Function GetMediaValue(ByVal sMediaName As String, ByVal sTagName As String) As String

        Dim dvDataView As DataView
        Dim iIndex As Integer

        ' First insure that the media record exists and the tag has been added
        If MediaExists(sMediaName) And dtMediaTable.Columns.Contains(sTagName) Then

            dvDataView = New DataView(dtMediaTable)
            dvDataView.Sort = MEDIA_ID
            iIndex = dvDataView.Find(FindMedia(sMediaName))
            If iIndex >= 0 Then
                ' Cells never written hold DBNull; only real values are decoded and returned.
                If dvDataView(iIndex)(sTagName) IsNot DBNull.Value Then
                    Return Replace(dvDataView(iIndex)(sTagName), "&amp;", "&")
                End If
            End If

        End If

        ' Not found, or value is missing
        Return ""

    End Function

    ''' <summary>
    ''' Works on a copy of the table, so decoding "&amp;amp;" to "&amp;" in every non-empty string
    ''' cell changes only the returned rows and leaves the stored data encoded.
    ''' </summary>
    Public Function GetLocationTableRows() As DataRowCollection
        'Returns a collection of rows for the current Location Table.
        Dim drLocationRow As DataRow
        Dim dcColumn As DataColumn
        Dim dCollection As DataColumnCollection
        Dim rCollection As DataRowCollection = Nothing
        Dim dt As DataTable
        dt = dtLocationTable.Copy()
        rCollection = dt.Rows
        For Each drLocationRow In rCollection
            dCollection = dt.Columns
            For Each dcColumn In dCollection
                ' DBNull cells fail the String type test below, so they are left unchanged.
                If Not drLocationRow(dcColumn) Is Nothing Then
                    If drLocationRow(dcColumn).GetType Is GetType(System.String) Then
                        If drLocationRow(dcColumn) <> "" Then
                            'Reallign the &(Ampersand).
                            drLocationRow(dcColumn) = Replace(drLocationRow(dcColumn), "&amp;", "&")
                        End If
                    End If
                End If
            Next
        Next
        Return rCollection
    End Function

    ''' <summary>
    ''' Runs the same decoding pass as GetLocationTableRows but returns the copy's columns.
    ''' dCollection is assigned only inside the row loop, so a table with no rows yields Nothing.
    ''' </summary>
    Public Function GetLocationTableColumns() As DataColumnCollection
        'Returns a collection of columns names for the current Location Table.
        Dim drLocationRow As DataRow
        Dim dcColumn As DataColumn
        Dim dCollection As DataColumnCollection = Nothing
        Dim rCollection As DataRowCollection
        Dim dt As DataTable
        dt = dtLocationTable.Copy()
        rCollection = dt.Rows
        For Each drLocationRow In rCollection
            dCollection = dt.Columns
            For Each dcColumn In dCollection
                If Not drLocationRow(dcColumn) Is Nothing Then
                    If drLocationRow(dcColumn).GetType Is GetType(System.String) Then
                        If drLocationRow(dcColumn) <> "" Then
                            'Reallign the &(Ampersand).
                            drLocationRow(dcColumn) = Replace(drLocationRow(dcColumn), "&amp;", "&")
                        End If
                    End If
                End If
            Next
        Next
        ' The columns belong to the copied table, so adding to or removing from them does not
        ' change the stored locations table.
        Return dCollection
    End Function

    ''' <summary>
    ''' Same decode-on-copy pass as GetLocationTableRows, applied to the media table; the stored
    ''' rows keep their "&amp;amp;" text.
    ''' </summary>
    Public Function GetMediaTableRows() As DataRowCollection
        'Returns a collection of rows for the current Media Table.
        Dim drMediaRow As DataRow
        Dim dcColumn As DataColumn
        Dim dCollection As DataColumnCollection
        Dim rCollection As DataRowCollection = Nothing
        Dim dt As DataTable
        dt = dtMediaTable.Copy()
        rCollection = dt.Rows
        For Each drMediaRow In rCollection
            dCollection = dt.Columns
            For Each dcColumn In dCollection
                If Not drMediaRow(dcColumn) Is Nothing Then
                    If drMediaRow(dcColumn).GetType Is GetType(System.String) Then
                        If drMediaRow(dcColumn) <> "" Then
                            'Reallign the &(Ampersand).
                            drMediaRow(dcColumn) = Replace(drMediaRow(dcColumn), "&amp;", "&")
                        End If
                    End If
                End If
            Next
        Next
        Return rCollection
    End Function

    ''' <summary>
    ''' Returns the copy's columns after the decode pass. As with the location variant, it yields
    ''' Nothing when the media table has no rows.
    ''' </summary>
    Public Function GetMediaTableColumns() As DataColumnCollection
        'Returns a collection of columns names for the current Media Table.
        Dim drMediaRow As DataRow
        Dim dcColumn As DataColumn
        Dim dCollection As DataColumnCollection = Nothing
        Dim rCollection As DataRowCollection
        Dim dt As DataTable
        dt = dtMediaTable.Copy()
        rCollection = dt.Rows
        For Each drMediaRow In rCollection
            dCollection = dt.Columns
            For Each dcColumn In dCollection
                If Not drMediaRow(dcColumn) Is Nothing Then
                    If drMediaRow(dcColumn).GetType Is GetType(System.String) Then
                        If drMediaRow(dcColumn) <> "" Then
                            'Reallign the &(Ampersand).
                            drMediaRow(dcColumn) = Replace(drMediaRow(dcColumn), "&amp;", "&")
                        End If
                    End If
                End If
            Next
        Next
        Return dCollection
    End Function

    ''' <summary>
    ''' Each write has its own Try, so a failed data file still lets the schema be attempted.
    ''' Failures are logged without the exception text and are not passed to the caller.
    ''' </summary>
    Public Sub SaveMediaLibraryXML(ByRef oLogFile As LogFile, ByVal sXmlFile As String, ByVal sXmlSchemaFile As String)

        ' Save XML
        oLogFile.AddEntry(SOURCE_LABEL & " Exporting Media Library XML to """ & sXmlFile & """")
        ' WriteXml writes rows only. The schema file is needed so LoadMediaLibraryXML can restore
        ' column types and keys.
        Try
            dsMediaLibrary.WriteXml(sXmlFile)
        Catch ex As Exception
            oLogFile.AddEntry(SOURCE_LABEL & vbTab & " Error: Unable to write to file.")
        End Try

        ' Save XML schema
        oLogFile.AddEntry(SOURCE_LABEL & " Exporting Media Library XML Schema to """ & sXmlSchemaFile & """")
        Try
            dsMediaLibrary.WriteXmlSchema(sXmlSchemaFile)
        Catch ex As Exception
            oLogFile.AddEntry(SOURCE_LABEL & vbTab & " Error: Unable to write to file.")
        End Try

        oLogFile.AddEntry("")

    End Sub

    ''' <summary>
    ''' Discards the current tables and rebuilds them from the schema, then fills them from the data
    ''' file. Unlike saving, nothing here catches exceptions, so a missing or bad file stops the
    ''' load and reaches the caller.
    ''' </summary>
    Public Sub LoadMediaLibraryXML(ByRef oLogFile As LogFile, ByVal sXmlFile As String, ByVal sXmlSchemaFile As String)

        ' reset everything
        dsMediaLibrary.Dispose()
        dtMediaTable.Dispose()
        dtLocationTable.Dispose()

        ' Load Schema
        oLogFile.AddEntry(SOURCE_LABEL & " Importing Media Library XML Schema from """ & sXmlSchemaFile & """")
        ' The constructor is not rerun, so columns and keys now come only from the schema file,
        ' not from the constructor's setup.
        dsMediaLibrary = New DataSet(DATASET_NAME)
        dtMediaTable = New DataTable(MEDIA_TABLE_NAME)
        ' Both tables read the same schema file; each DataTable takes the definition that matches
        ' its own table name.
        dtMediaTable.ReadXmlSchema(sXmlSchemaFile)
        dsMediaLibrary.Tables.Add(dtMediaTable)
        dtLocationTable = New DataTable(LOCATION_TABLE_NAME)
        dtLocationTable.ReadXmlSchema(sXmlSchemaFile)
        dsMediaLibrary.Tables.Add(dtLocationTable)

        ' Load XML
        oLogFile.AddEntry(SOURCE_LABEL & " Importing Media Library XML from """ & sXmlFile & """")
        ' ReadXml on the DataSet fills both tables in one pass because they are already registered
        ' under their names.
        dsMediaLibrary.ReadXml(sXmlFile)

        oLogFile.AddEntry("")
    End Sub

    Public Sub DownloadLinks(ByVal sTagName As String, ByVal sFolderName As String)
        Dim dvDataView As DataView
        Dim sFilePath As Object
        Dim sName As Object
        Dim i As Object
        Dim sHttpHeader As Object
        Dim sPath As Object

        ' Download MOSIGs
        If dtMediaTable.Columns.Contains(sTagName) Then
            dvDataView = New DataView(dtMediaTable)
            ' The view has no sort or filter, so index i addresses the same row as the table, and
            ' writes through it change the table.
            For i = 0 To dtMediaTable.Rows.Count - 1
                If Not dvDataView(i)(sTagName) Is DBNull.Value Then
                    sPath = dvDataView(i)(sTagName)
                    sHttpHeader = "http://"
                    If InStr(sPath, sHttpHeader) = 1 Then
                        sName = dvDataView(i)("Name")
                        ' hack to fix "A & B" names
                        sName = Replace(sName, " &amp; ", " & ")
                        ' The file name is the cleaned media name, not the alias, plus an
                        ' extension taken from the link.
                        sFilePath = sFolderName & CleanUpFileName(sName) & "." & GetSubStringLastFirst(sPath, ".", "")
                        SaveWebBinaryToFile(sFilePath, sPath)
                        'Check if the download is a success.
                        If File.Exists(sFilePath) Then
                            ' Success is judged only by whether the file exists afterwards, so a
                            ' file left from an earlier run also counts as downloaded.
                            dvDataView(i)(sTagName) = sFilePath
                        Else
                            dvDataView(i)(sTagName) = "N/A"
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    Public Sub CheckAndDownloadTrailers(ByVal sTagName As String, ByVal sFolderName As String, ByVal fDownload As Boolean)
        Dim dvDataView As DataView
        Dim sExtension As String = ""
        Dim sFilePath As Object
        Dim sName As Object
        Dim i As Object
        Dim fDownloadRow As Boolean
        Dim sHttpHeader As Object
        Dim sPath As Object

        ' Download MOSIGs
        If dtMediaTable.Columns.Contains(sTagName) Then
            dvDataView = New DataView(dtMediaTable)
            For i = 0 To dtMediaTable.Rows.Count - 1
                ' The per-row flag starts from the caller's choice each time, so a prefix on one
                ' row does not force downloads on later rows.
                fDownloadRow = fDownload
                sExtension = ""
                If Not dvDataView(i)(sTagName) Is DBNull.Value Then
                    sPath = dvDataView(i)(sTagName)
                    ' A prefix is exactly four characters followed by "|"; any other position
                    ' leaves the value treated as a plain link.
                    If sPath.ToString().IndexOf("|") = 4 Then
                        sExtension = sPath.ToString().Substring(0, 4)
                        sPath = sPath.ToString().Substring(5)
                        fDownloadRow = True
                    End If
                    If fDownloadRow Then
                        sHttpHeader = "http://"
                        If InStr(sPath, sHttpHeader) = 1 Then
                            sName = dvDataView(i)("Name")
                            ' hack to fix "A & B" names
                            sName = Replace(sName, " &amp; ", " & ")
                            ' The link's own extension is used only when no prefix supplied one.
                            If (sExtension = "") Then
                                sExtension = "." & GetSubStringLastFirst(sPath, ".", "")
                            End If
                            sFilePath = sFolderName & CleanUpFileName(sName) & sExtension
                            SaveWebBinaryToFile(sFilePath, sPath)
                            'Check if the download is a success.
                            If File.Exists(sFilePath) Then
                                dvDataView(i)(sTagName) = sFilePath
                            Else
                                dvDataView(i)(sTagName) = "N/A"
                            End If
                        End If
                    Else
                        ' Reached only for rows without a prefix when fDownload is off, so the
                        ' value is written back unchanged.
                        dvDataView(i)(sTagName) = sPath
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds the tag columns if needed, then matches each alias or name from
    ''' GetUniqueMediaAliases(True) against file names in the folder, ignoring case and extension.
    ''' The first matching file's full path goes into sMediaTag, and sMediaAvailableText goes into
    ''' sMediaAvailableTag when one is given. Only the top level of the folder is searched.
    ''' </summary>
    Public Sub CheckExistingMediaFiles(ByRef oLogFile As LogFile, ByVal sMediaFolderPath As String, ByVal sMediaTag As String, Optional ByVal sMediaAvailableTag As String = "", Optional ByVal sMediaAvailableText As String = "Yes")

        Dim sMediaFileName
        Dim sAlias As Object, i As Object
        Dim sFiles As Object
        ' add tags as they haven't been defined yet
        AddMediaTag(sMediaTag)
        ' An empty sMediaAvailableTag means only the file path is recorded.
        If sMediaAvailableTag <> "" Then
            AddMediaTag(sMediaAvailableTag)
        End If
        oLogFile.AddEntry(SOURCE_LABEL & " Searching for existing media in """ & sMediaFolderPath & """")
        ' get current media folder contents
        sFiles = Directory.GetFiles(sMediaFolderPath)
        ' get unique list of used Aliases for media libary items
        sAlias = GetUniqueMediaAliases(True)
        ' check all aliases vs files names
        For i = 0 To UpBound(sAlias, 1)
            ' Both branches below leave this loop on the first match, so only the first matching
            ' file in GetFiles order is recorded for each alias.
            For Each sMediaFileName In sFiles
                ' Always use the MediaAlias (for naming too)!
                If LCase(CleanUpFileName(Replace(sAlias(i), " &amp; ", " & "))) = LCase(Path.GetFileNameWithoutExtension(sMediaFileName)) Then
                    ' Here we check only the name of the file not the extension
                    ' So it's OK to have different extension than the name 
                    ' of the media file. For example the name of the media is 
                    ' Gladiator and there is a file on disk Gladiator.JPG
                    ' also it will find a file "Gladiator.whatEver"!
                    ' ALL FILES that match the same name (ALIAS) will be found (tagged)!
                    oLogFile.AddEntry(vbTab & "Found existing media: " & GetSubStringLastFirst(sMediaFileName, "\", ""))
                    ' AddMediaValue resolves the decoded alias or name through FindMedia,
                    ' including its "&amp;" retry. If several items share an alias, only the one
                    ' row FindMedia returns receives the value.
                    AddMediaValue(sAlias(i), sMediaTag, sMediaFileName)
                    ' if no sMediaAvailableTag was given don't process it
                    If sMediaAvailableTag = "" Then
                        Exit For
                    End If
                    AddMediaValue(sAlias(i), sMediaAvailableTag, sMediaAvailableText)
                    Exit For
                End If
            Next
        Next i
        oLogFile.AddEntry(SOURCE_LABEL & " Search complete.")
        oLogFile.AddEntry("")
    End Sub

    ''' <summary>
    ''' Deletes every file in the folder whose full path equals no local path stored in sTagName. If
    ''' that column does not exist, no file counts as referenced and every file in the folder is
    ''' deleted.
    ''' </summary>
    Public Sub DeleteOldMediaFiles(ByRef oLogFile As LogFile, ByVal sTagName As String, ByVal sMediaFolderPath As String)
        Dim dvDataView As DataView
        Dim sFilePath As Object
        Dim sFolderFiles As Object
        Dim sMediaNames As Object
        Dim i
        Dim sHttpHeader
        Dim sMediaPath As Object
        Dim fReferenced As Boolean
        ' An empty folder path ends the call before anything is logged or listed.
        If sMediaFolderPath = "" Then Exit Sub
        oLogFile.AddEntry(SOURCE_LABEL & " Searching for non-referenced media in """ & sMediaFolderPath & """")
        sMediaNames = GetMediaNames()
        ' Deletion happens only when GetMediaNames yields at least one entry, so an empty library
        ' leaves the folder untouched.
        If UpBound(sMediaNames, 1) >= 0 Then
            sFolderFiles = Directory.GetFiles(sMediaFolderPath)
            For Each sFilePath In sFolderFiles
                fReferenced = False
                ' The media rows are rescanned for every file, so the work grows with files times
                ' rows.
                If dtMediaTable.Columns.Contains(sTagName) Then
                    dvDataView = New DataView(dtMediaTable)
                    For i = 0 To dtMediaTable.Rows.Count - 1
                        If Not dvDataView(i)(sTagName) Is DBNull.Value Then
                            sMediaPath = dvDataView(i)(sTagName)
                            sHttpHeader = "http://"
                            If InStr(sMediaPath, sHttpHeader) = 0 Then
                                ' Both sides are made absolute, so a relative stored path and the
                                ' full path from GetFiles compare equal.
                                ' A value that is no local path (e.g. an https link) refers to no file.
                                Try
                                    ' The comparison is exact string equality of the two full
                                    ' paths, so paths that differ only in letter case do not
                                    ' match.
                                    If Path.GetFullPath(sMediaPath) = Path.GetFullPath(sFilePath) Then
                                        fReferenced = True
                                        Exit For
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Next i
                End If
                ' DeleteFileSpec runs for each unreferenced file, and each deletion is logged by
                ' file name first.
                If Not fReferenced Then
                    oLogFile.AddEntry(vbTab & "Deleting: " & GetSubStringLastFirst(sFilePath, "\", ""))
                    DeleteFileSpec(sFilePath)
                End If
            Next sFilePath
        Else
            oLogFile.AddEntry(vbTab & "Media library empty! Search aborted.")
        End If
        oLogFile.AddEntry(SOURCE_LABEL & " Search complete.")
        oLogFile.AddEntry("")
    End Sub

    '-----------------------------------------------------------------
    '  Destructor
    '-----------------------------------------------------------------
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
