' Wraps XML file access in shared methods that report failure instead of throwing: each catches
' any exception, puts its message in errMsg and returns Nothing or False, while success leaves
' errMsg Nothing. The first three load the whole file into an XmlDocument and select nodes by
' XPath, and UpdateXmlNodeText also writes the file back. GetMaterialList instead streams the file
' with XmlReader and collects the name attributes of material elements.
Option Strict On
Option Explicit On

Imports System.Xml

Public Class CTXmlHandler

    ''' <summary>Read specific xml node </summary>
    ''' <param name="xmlPath">xml file path</param>
    ''' <param name="nodePath">xml node path</param>
    Public Shared Function ReadXmlNodeText(ByVal xmlPath As String,
                                           ByVal nodePath As String,
                                           ByRef errMsg As String) As String

        errMsg = Nothing
        Try
            Dim xmlDocu As New XmlDocument()
            xmlDocu.Load(xmlPath)
            ' The XPath picks the first matching node in document order; when none matches, the
            ' resulting NullReferenceException is caught and reported like any other failure.
            Return xmlDocu.SelectSingleNode(nodePath).InnerText
        Catch ex As Exception
            errMsg = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>Reads a list containing the innertext of an XmlNode</summary>
    ''' <param name="xmlFilePath">xml file path</param>
    ''' <param name="nodeName">node path</param>
    Public Shared Function ReadXmlNodeTexts(ByVal xmlFilePath As String,
                                            ByVal nodeName As String,
                                            ByRef errMsg As String) As List(Of String)

        errMsg = Nothing
        Dim nodeTextList As New List(Of String)
        Try
            Dim xmlFile = New XmlDocument()
            xmlFile.Load(xmlFilePath)
            ' No match gives an empty list, unlike the Nothing returned when loading or the XPath
            ' fails.
            Dim sections As XmlNodeList = xmlFile.SelectNodes(nodeName)
            For Each section As XmlNode In sections
                nodeTextList.Add(section.InnerText)
            Next
            Return nodeTextList
        Catch ex As Exception
            errMsg = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>update nodeText of node</summary>
    ''' <param name="xmlPath">xml file path</param>
    ''' <param name="nodePath">node path</param>
    ''' <param name="text">string to be used to replace the innertext of node</param>
    Public Shared Function UpdateXmlNodeText(ByVal xmlPath As String,
                                             ByVal nodePath As String,
                                             ByVal text As String,
                                             ByRef errMsg As String) As Boolean

        errMsg = Nothing
        Try
            Dim xmlDocu As New XmlDocument()
            xmlDocu.Load(xmlPath)
            Dim xmlNode As XmlNode = xmlDocu.SelectSingleNode(nodePath)
            ' Setting InnerText replaces every child of the node with one text node, and the whole
            ' document is saved over the source file; with no match nothing is written and False
            ' is returned.
            xmlNode.InnerText = text
            xmlDocu.Save(xmlPath)
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try

    End Function

    Public Shared Function GetMaterialList(ByVal xmlFilePath As String,
                                           ByRef errMsg As String) As List(Of String)

        errMsg = Nothing
        Dim list As New List(Of String)
        Dim nodeName As String = "material"
        Dim nodeValue As String = "name"
        Try
            Using reader As System.Xml.XmlReader = Xml.XmlReader.Create(xmlFilePath)
                While reader.Read()
                    If reader.NodeType = Xml.XmlNodeType.Element Then
                        ' Name comparisons are case-sensitive and include any namespace prefix, so
                        ' Material or x:material elements are ignored.
                        If reader.Name = nodeName Then
                            ' Every attribute called name on a material element is added,
                            ' duplicates included; the next Read continues after the element, so
                            ' walking its attributes skips no nodes.
                            While reader.MoveToNextAttribute
                                If reader.Name = nodeValue Then
                                    list.Add(reader.Value)
                                End If
                            End While
                        End If
                    End If
                End While
            End Using
            Return list
        Catch ex As Exception
            errMsg = ex.Message
            ' Names gathered before a failure are discarded.
            Return Nothing
        End Try

    End Function

End Class
