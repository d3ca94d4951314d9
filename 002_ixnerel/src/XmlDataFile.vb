Imports System.IO
Imports System.Xml

''' <summary>
''' Reads and changes values of an XML file (the config and the locations file) by XPath. The file
''' is loaded and closed at once, and each change is written back to it straight away.
''' </summary>
Public Class XmlDataFile

    Private sFileName As String
    Private oXmlDocument As XmlDocument

    ''' <summary>
    ''' Loads the file. A missing or malformed file leaves no document, see IsWellFormedXml.
    ''' </summary>
    Public Sub New(ByVal FileName As String, ByVal Unused As String)
        sFileName = FileName
        Try
            oXmlDocument = New XmlDocument()
            oXmlDocument.PreserveWhitespace = True
            Using oStream As New FileStream(FileName, FileMode.Open, FileAccess.Read)
                oXmlDocument.Load(oStream)
            End Using
        Catch
            oXmlDocument = Nothing
        End Try
    End Sub

    Public Function IsWellFormedXml() As Boolean
        Return oXmlDocument IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns the text of the first node that matches the XPath, or "" when none does.
    ''' </summary>
    Public Function GetElementValue(ByVal XPath As String) As String
        Dim oNode As XmlNode = If(oXmlDocument Is Nothing, Nothing, oXmlDocument.SelectSingleNode(XPath))
        Return If(oNode Is Nothing, "", oNode.InnerText)
    End Function

    ''' <summary>
    ''' Returns the text of the first ChildName child of each node that matches RootXPath, in
    ''' document order.
    ''' </summary>
    Public Function GetElementValues(ByVal RootXPath As String, ByVal ChildName As String) As String()
        Dim asValues As New List(Of String)
        If oXmlDocument IsNot Nothing Then
            For Each oNode As XmlNode In oXmlDocument.SelectNodes(RootXPath)
                Dim oChild As XmlNode = oNode.Item(ChildName)
                If oChild IsNot Nothing Then asValues.Add(oChild.InnerText)
            Next
        End If
        Return asValues.ToArray()
    End Function

    ''' <summary>
    ''' Sets the text of the first node that matches the XPath, creating the element under its
    ''' parent when missing, and writes the file.
    ''' </summary>
    Public Sub ChangeElementValue(ByVal XPath As String, ByVal Value As String)
        Dim oNode As XmlNode = oXmlDocument.SelectSingleNode(XPath)
        If oNode Is Nothing Then
            Dim nSlash As Integer = XPath.LastIndexOf("/")
            oNode = oXmlDocument.SelectSingleNode(XPath.Substring(0, nSlash)).AppendChild(oXmlDocument.CreateElement(XPath.Substring(nSlash + 1)))
        End If
        oNode.InnerText = Value
        Using oStream As New FileStream(sFileName, FileMode.Create, FileAccess.Write)
            oXmlDocument.Save(oStream)
        End Using
    End Sub

End Class
