Imports System.IO
Imports SolidWorks.Interop.swconst

Public Class CTFileSystem

    ''' <summary>
    ''' False for empty text or text holding characters that a path or file name cannot hold.
    ''' </summary>
    Public Shared Function IsValidFileName(text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False
        If text.IndexOfAny(Path.GetInvalidPathChars()) >= 0 Then Return False
        Return Path.GetFileName(text).IndexOfAny(Path.GetInvalidFileNameChars()) < 0
    End Function

    ''' <summary>
    ''' The document type of a part, assembly or drawing path, by its extension; -1 for any other.
    ''' </summary>
    Public Shared Function GetSolidWorksDocType(filePath As String) As swDocumentTypes_e
        Select Case Path.GetExtension(filePath).ToLowerInvariant()
            Case Extension_Part : Return swDocumentTypes_e.swDocPART
            Case Extension_Assembly : Return swDocumentTypes_e.swDocASSEMBLY
            Case Extension_Drawing : Return swDocumentTypes_e.swDocDRAWING
            Case Else : Return CType(-1, swDocumentTypes_e)
        End Select
    End Function

End Class
