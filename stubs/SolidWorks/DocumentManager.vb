' Stand-in for the SolidWorks Document Manager (SolidWorks.Interop.swdocumentmgr).
' A document is an XML file of the stand-in's own: <document> holds document-level <property name type>value</property>
' elements, <configuration name> elements holding their own properties, and <storage name>base64</storage> elements.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Xml.Linq

Namespace SolidWorks.Interop.swdocumentmgr

    <ProgId("SwDocumentMgr.SwDMClassFactory")>
    Public Class SwDMClassFactory
        Public Function GetApplication(License As String) As SwDMApplication4
            Return New SwDMApplication4()
        End Function
    End Class

    Public Class SwDMApplication4
        ' No key is valid: every call raises the host's invalid-licence error.
        Public Function GetLatestSupportedFileVersion() As Integer
            Throw New COMException("Invalid Document Manager license key.", -2147221230)
        End Function

        ' A file read-only on disk, or held by a document still open for writing, asked for read-write is opened
        ' read-only, with swDmDocumentOpenErrorFileReadOnly. A document open for writing holds its file until CloseDoc.
        Public Function GetDocument(FullPathName As String, docType As Integer, allowReadOnly As Boolean, ByRef result As SwDmDocumentOpenError) As SwDMDocument18
            If Not File.Exists(FullPathName) Then
                result = SwDmDocumentOpenError.swDmDocumentOpenErrorFileNotFound
                Return Nothing
            End If
            Dim root As XElement
            Try
                root = XElement.Load(FullPathName)
            Catch ex As System.Xml.XmlException
                root = Nothing
            Catch ex As Exception
                result = SwDmDocumentOpenError.swDmDocumentOpenErrorFail
                Return Nothing
            End Try
            If root Is Nothing OrElse root.Name <> "document" Then
                result = SwDmDocumentOpenError.swDmDocumentOpenErrorNonSW
                Return Nothing
            End If
            Dim diskReadOnly As Boolean = (File.GetAttributes(FullPathName) And FileAttributes.ReadOnly) <> 0
            Dim held As FileStream = Nothing
            If Not (allowReadOnly OrElse diskReadOnly) Then
                Try
                    held = New FileStream(FullPathName, FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
                Catch ex As IOException
                    diskReadOnly = True
                End Try
            End If
            result = If(diskReadOnly AndAlso Not allowReadOnly, SwDmDocumentOpenError.swDmDocumentOpenErrorFileReadOnly, SwDmDocumentOpenError.swDmDocumentOpenErrorNone)
            Return New SwDMDocument20 With {.FullName = FullPathName, .Root = root, .IsReadOnly = allowReadOnly OrElse diskReadOnly, .Held = held}
        End Function
    End Class

    Public Class SwDMDocument18
        Public FullName As String
        Friend Root As XElement
        Friend IsReadOnly As Boolean
        Friend Held As FileStream

        Public ReadOnly Property ConfigurationManager As SwDMConfigurationMgr
            Get
                Return New SwDMConfigurationMgr With {.Root = Root}
            End Get
        End Property

        Public Function GetCustomPropertyNames() As Object
            Return DmXml.Names(Root, "property")
        End Function

        ' Not linked: the evaluated value is the stored one and linkedTo is empty.
        Public Function GetCustomPropertyValues(FieldName As String, ByRef type As SwDmCustomInfoType, ByRef linkedTo As String) As String
            linkedTo = ""
            Return DmXml.GetProperty(Root, FieldName, type)
        End Function

        Public Function AddCustomProperty(FieldName As String, Type As SwDmCustomInfoType, Value As String) As Boolean
            Return DmXml.AddProperty(Root, FieldName, Type, Value)
        End Function

        Public Function DeleteCustomProperty(FieldName As String) As Boolean
            Return DmXml.Remove(Root, "property", FieldName)
        End Function

        Public Function Save() As SwDmDocumentSaveError
            If IsReadOnly Then Return SwDmDocumentSaveError.swDmDocumentSaveErrorReadOnly
            Try
                Held.SetLength(0)
                Root.Save(Held)
                Held.Flush()
            Catch ex As Exception
                Return SwDmDocumentSaveError.swDmDocumentSaveErrorFail
            End Try
            Return SwDmDocumentSaveError.swDmDocumentSaveErrorNone
        End Function

        ' Unsaved changes are dropped; a new GetDocument reads the file again.
        Public Sub CloseDoc()
            If Held IsNot Nothing Then Held.Dispose()
            Root = Nothing
        End Sub
    End Class

    Public Class SwDMDocument19
        Inherits SwDMDocument18
        Private ReadOnly openStreams As New Dictionary(Of String, DmStream)

        ' Storing starts an empty stream; reading gives Nothing for a storage the document lacks.
        Public Function Get3rdPartyStorage(StringIn As String, IsStoring As Boolean) As Object
            Dim stream As DmStream
            If IsStoring Then
                If IsReadOnly Then Return Nothing
                stream = New DmStream(New Byte() {}, True)
            Else
                Dim storage As XElement = DmXml.Find(Root, "storage", StringIn)
                If storage Is Nothing Then Return Nothing
                stream = New DmStream(Convert.FromBase64String(storage.Value), False)
            End If
            openStreams(StringIn) = stream
            Return stream
        End Function

        ' Keeps what a storing stream holds, in the document (written to the file by Save).
        Public Function Release3rdPartyStorage(StringIn As String) As Boolean
            Dim stream As DmStream = Nothing
            If Not openStreams.TryGetValue(StringIn, stream) Then Return False
            openStreams.Remove(StringIn)
            If stream.IsStoring Then
                DmXml.Remove(Root, "storage", StringIn)
                Root.Add(New XElement("storage", New XAttribute("name", StringIn), Convert.ToBase64String(stream.Data.ToArray())))
            End If
            Return True
        End Function
    End Class

    Public Class SwDMDocument20
        Inherits SwDMDocument19

        Public Function Delete3rdPartyStorage(StringIn As String) As Boolean
            Return DmXml.Remove(Root, "storage", StringIn)
        End Function
    End Class

    Public Class SwDMConfigurationMgr
        Friend Root As XElement

        Public Function GetConfigurationNames() As Object
            Return DmXml.Names(Root, "configuration")
        End Function

        ' Configuration names match exactly.
        Public Function GetConfigurationByName(ConfigurationName As String) As SwDMConfiguration14
            Dim config As XElement = Root.Elements("configuration").FirstOrDefault(Function(c) c.@name = ConfigurationName)
            Return If(config Is Nothing, Nothing, New SwDMConfiguration14 With {.Element = config})
        End Function
    End Class

    Public Class SwDMConfiguration14
        Friend Element As XElement

        Public Function GetCustomPropertyNames() As Object
            Return DmXml.Names(Element, "property")
        End Function

        Public Function GetCustomProperty2(FieldName As String, ByRef type As SwDmCustomInfoType) As String
            Return DmXml.GetProperty(Element, FieldName, type)
        End Function

        Public Function AddCustomProperty(FieldName As String, Type As SwDmCustomInfoType, Value As String) As Boolean
            Return DmXml.AddProperty(Element, FieldName, Type, Value)
        End Function

        Public Function DeleteCustomProperty(FieldName As String) As Boolean
            Return DmXml.Remove(Element, "property", FieldName)
        End Function
    End Class

    ' Property and storage names match ignoring case, as in the host.
    Friend NotInheritable Class DmXml
        Shared Function Find(owner As XElement, tag As String, name As String) As XElement
            Return owner.Elements(tag).FirstOrDefault(Function(e) String.Equals(e.@name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ' The host's VARIANT: a String() array, or Nothing when there is none.
        Shared Function Names(owner As XElement, tag As String) As Object
            Dim list As String() = owner.Elements(tag).Select(Function(e) e.@name).ToArray()
            Return If(list.Length = 0, Nothing, list)
        End Function

        Shared Function GetProperty(owner As XElement, name As String, ByRef type As SwDmCustomInfoType) As String
            Dim prop As XElement = Find(owner, "property", name)
            If prop Is Nothing Then Return Nothing
            type = CType(CInt(prop.@type), SwDmCustomInfoType)
            Return prop.Value
        End Function

        Shared Function AddProperty(owner As XElement, name As String, type As SwDmCustomInfoType, value As String) As Boolean
            If String.IsNullOrEmpty(name) OrElse Find(owner, "property", name) IsNot Nothing Then Return False
            owner.Add(New XElement("property", New XAttribute("name", name), New XAttribute("type", CInt(type)), value))
            Return True
        End Function

        Shared Function Remove(owner As XElement, tag As String, name As String) As Boolean
            Dim e As XElement = Find(owner, tag, name)
            If e Is Nothing Then Return False
            e.Remove()
            Return True
        End Function
    End Class

    ' An IStream over the bytes of one third-party storage.
    Friend Class DmStream
        Implements IStream
        Friend ReadOnly Data As MemoryStream
        Friend ReadOnly IsStoring As Boolean

        Sub New(bytes As Byte(), storing As Boolean)
            Data = New MemoryStream()
            Data.Write(bytes, 0, bytes.Length)
            Data.Position = 0
            IsStoring = storing
        End Sub

        Sub Read(pv() As Byte, cb As Integer, pcbRead As IntPtr) Implements IStream.Read
            Dim n As Integer = Data.Read(pv, 0, cb)
            If pcbRead <> IntPtr.Zero Then Marshal.WriteInt32(pcbRead, n)
        End Sub

        Sub Write(pv() As Byte, cb As Integer, pcbWritten As IntPtr) Implements IStream.Write
            Data.Write(pv, 0, cb)
            If pcbWritten <> IntPtr.Zero Then Marshal.WriteInt32(pcbWritten, cb)
        End Sub

        Sub Seek(dlibMove As Long, dwOrigin As Integer, plibNewPosition As IntPtr) Implements IStream.Seek
            Dim position As Long = Data.Seek(dlibMove, CType(dwOrigin, SeekOrigin))
            If plibNewPosition <> IntPtr.Zero Then Marshal.WriteInt64(plibNewPosition, position)
        End Sub

        Sub SetSize(libNewSize As Long) Implements IStream.SetSize
            Data.SetLength(libNewSize)
        End Sub

        Sub Stat(ByRef pstatstg As ComTypes.STATSTG, grfStatFlag As Integer) Implements IStream.Stat
            pstatstg = New ComTypes.STATSTG With {.cbSize = Data.Length, .type = 2}
        End Sub

        Sub Commit(grfCommitFlags As Integer) Implements IStream.Commit
        End Sub

        Sub Revert() Implements IStream.Revert
            Throw New NotSupportedException()
        End Sub

        Sub Clone(ByRef ppstm As IStream) Implements IStream.Clone
            Throw New NotSupportedException()
        End Sub

        Sub CopyTo(pstm As IStream, cb As Long, pcbRead As IntPtr, pcbWritten As IntPtr) Implements IStream.CopyTo
            Throw New NotSupportedException()
        End Sub

        Sub LockRegion(libOffset As Long, cb As Long, dwLockType As Integer) Implements IStream.LockRegion
            Throw New NotSupportedException()
        End Sub

        Sub UnlockRegion(libOffset As Long, cb As Long, dwLockType As Integer) Implements IStream.UnlockRegion
            Throw New NotSupportedException()
        End Sub
    End Class

    Public Enum SwDmCustomInfoType
        swDmCustomInfoUnknown = 0
        swDmCustomInfoNumber = 3
        swDmCustomInfoYesOrNo = 11
        swDmCustomInfoText = 30
        swDmCustomInfoDate = 64
    End Enum

    Public Enum SwDmDocumentOpenError
        swDmDocumentOpenErrorNone = 0
        swDmDocumentOpenErrorFail = 1
        swDmDocumentOpenErrorNonSW = 2
        swDmDocumentOpenErrorFileNotFound = 3
        swDmDocumentOpenErrorFileReadOnly = 4
        swDmDocumentOpenErrorNoLicense = 5
        swDmDocumentOpenErrorFutureVersion = 6
    End Enum

    Public Enum SwDmDocumentSaveError
        swDmDocumentSaveErrorNone = 0
        swDmDocumentSaveErrorReadOnly = 1
        swDmDocumentSaveErrorFail = 2
    End Enum

End Namespace
