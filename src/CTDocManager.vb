' Reads and writes custom properties, lists configurations, and stores serialized objects in named
' third-party storage streams inside SolidWorks files, through one Document Manager application
' created in the constructor. Each public method opens its own document through GetDoc, read-only
' for reads and writable for changes. It may then resolve a configuration through
' GetConfiguration, saves through SaveDoc when it changed something, and closes through CloseDoc
' before returning. Results come back as a Boolean or a returned object, and ByRef errorMsg
' carries the reason on most failure paths. Callers should check Failed after construction,
' because GetDoc relies on dmDocMgr, which stays Nothing when the factory or application could not
' be created.
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swdocumentmgr
Imports System.IO

Public Class CTDocManager

    ' SOLIDWORKS Document Manager (DM) is a free API for processing certain 
    ' SOLIDWORKS files without launching SOLIDWORKS. DM is better performing 
    ' than using native SOLIDWORKS APIs when multi-threading (each thread
    ' can run its own DM), and does not require a UI.

    Public Const AboutFormText As String = "This program uses the Document Manager API. In order to use it, you must enter below a valid license key for the version of files you want to process. To request a DM key:" & ControlChars.NewLine & ControlChars.NewLine & "1. Log into the SolidWorks customer portal" & ControlChars.NewLine & "2. Go to API Support under My Support" & ControlChars.NewLine & "3. Go to Document Manager Key Request"
    ''' <summary>
    ''' HResult compared against any exception raised by the license probe in the constructor; only
    ''' this code turns a probe exception into a construction failure.
    ''' </summary>
    Friend Const DMErr_InvalidLicenseKey As Integer = -2147221230
    ''' <summary>
    ''' ReadOnly, so these two can only be assigned in the constructor; FailureMessage stays Nothing
    ''' whenever Failed is False.
    ''' </summary>
    Public ReadOnly Failed As Boolean
    Public ReadOnly FailureMessage As String

    Private myLicenseKey As String
    ''' <summary>
    ''' Shared by every method through GetDoc; it is set only once, in the constructor.
    ''' </summary>
    Private dmDocMgr As SwDMApplication4

    ''' <summary>
    ''' Setup runs in three stages (factory, application, license probe), and the first stage that
    ''' fails sets Failed and FailureMessage and returns early.
    ''' </summary>
    Public Sub New(licenseKey As String)
        myLicenseKey = licenseKey

        Failed = False
        ' Late-bound creation by ProgID, so the Document Manager COM component must be registered
        ' on the machine.
        Dim dmClassFactory As SwDMClassFactory = CreateObject("SwDocumentMgr.SwDMClassFactory")
        If dmClassFactory Is Nothing Then
            Failed = True
            FailureMessage = "Failed to create class factory."
            Return
        End If

        dmDocMgr = dmClassFactory.GetApplication(myLicenseKey)
        If dmDocMgr Is Nothing Then
            Failed = True
            FailureMessage = "Failed to create Document Manager application object."
            Return
        End If
        Try
            ' This doesn't actually do anything; just triggers the license
            ' error if the key is invalid.
            dmDocMgr.GetLatestSupportedFileVersion()
        Catch ex As Exception
            ' Any other exception from the probe leaves Failed as False, so construction counts as
            ' successful.
            If ex.HResult = DMErr_InvalidLicenseKey Then
                Failed = True
                FailureMessage = "Invalid Document Manager license key."
                Return
            End If
            ' Other exceptions ignored.
        End Try

    End Sub

    ''' <summary>
    ''' A Nothing configName reads document-level names, and any other value reads that
    ''' configuration's names. On failure custPropNames is left as passed in; a Nothing result from
    ''' the Document Manager gives an empty list.
    ''' </summary>
    Public Function GetCustomPropertyNames(ByVal filePath As String, ByVal configName As String, ByRef custPropNames As List(Of String), ByRef errorMsg As String) As Boolean

        Dim dmDoc As SwDMDocument19 = GetDoc(filePath, True, errorMsg)
        If dmDoc Is Nothing Then Return False

        Dim rawPropNames As Object = Nothing
        If configName Is Nothing Then
            rawPropNames = dmDoc.GetCustomPropertyNames()
        Else
            Dim dmConfig As SwDMConfiguration14 = GetConfiguration(dmDoc, configName, errorMsg)
            If dmConfig Is Nothing Then
                CloseDoc(dmDoc)
                Return False
            End If
            rawPropNames = dmConfig.GetCustomPropertyNames()
        End If

        custPropNames = New List(Of String)
        If rawPropNames IsNot Nothing Then
            For Each name As String In rawPropNames
                custPropNames.Add(name)
            Next
        End If

        CloseDoc(dmDoc)
        Return True

    End Function

    ''' <summary>
    ''' Parameter order here is property name, then configuration, which is the reverse of
    ''' SetCustomPropertyValue and DeleteCustomProperty.
    ''' </summary>
    Public Function GetCustomPropertyValue(filePath As String, custPropName As String, configName As String, ByRef custPropVal As String, ByRef errorMsg As String) As Boolean

        ' Cleared first so that every False return leaves the caller with Nothing.
        custPropVal = Nothing

        Dim dmDoc As SwDMDocument19 = GetDoc(filePath, True, errorMsg)
        If dmDoc Is Nothing Then
            ' Replaces whatever GetDoc wrote, such as "Not a SolidWorks file.", with a generic
            ' message naming the path.
            errorMsg = "Failed to get document: " & filePath
            Return False
        End If

        Dim propNames() As String = Nothing
        If configName Is Nothing Then

            propNames = dmDoc.GetCustomPropertyNames()
            ' The existence check ignores case, so asking for "material" passes when the document
            ' holds "Material".
            If propNames Is Nothing OrElse Not propNames.Contains(custPropName, StringComparer.OrdinalIgnoreCase) Then
                errorMsg = "Custom property " & custPropName & " does not exist at document level in this document: " & filePath
                CloseDoc(dmDoc)
                Return False
            End If

            ' The linked-to output of GetCustomPropertyValues is not used.
            Dim ignore_linkedTo As String
            custPropVal = dmDoc.GetCustomPropertyValues(custPropName, SwDmCustomInfoType.swDmCustomInfoUnknown, ignore_linkedTo)

        Else

            Dim dmConfig As SwDMConfiguration14 = GetConfiguration(dmDoc, configName, errorMsg)
            If dmConfig Is Nothing Then
                errorMsg = "Failed to get configuration " & configName & " in this document: " & filePath
                CloseDoc(dmDoc)
                Return False
            End If

            propNames = dmConfig.GetCustomPropertyNames()
            If propNames Is Nothing OrElse Not propNames.Contains(custPropName, StringComparer.OrdinalIgnoreCase) Then
                errorMsg = "Custom property " & custPropName & " does not exist in configuration " & configName & " in this document: " & filePath
                CloseDoc(dmDoc)
                Return False
            End If

            custPropVal = dmConfig.GetCustomProperty2(custPropName, SwDmCustomInfoType.swDmCustomInfoUnknown)

        End If

        CloseDoc(dmDoc)
        Return True

    End Function

    ''' <summary>
    ''' Always deletes and re-adds, and ignores the delete result, so the same path both creates a
    ''' new property and overwrites an existing one; the property always ends up with the text type.
    ''' </summary>
    Public Function SetCustomPropertyValue(filePath As String, configName As String, custPropName As String, custPropVal As String, ByRef errorMsg As String) As Boolean

        Dim dmDoc As SwDMDocument19 = GetDoc(filePath, False, errorMsg)
        If dmDoc Is Nothing Then Return False

        If configName Is Nothing Then
            dmDoc.DeleteCustomProperty(custPropName)
            If Not dmDoc.AddCustomProperty(custPropName, SwDmCustomInfoType.swDmCustomInfoText, custPropVal) Then
                CloseDoc(dmDoc)
                errorMsg = "Failed to add / set custom property " & custPropName & " at document level in this document: " & filePath
                Return False
            End If
        Else
            Dim dmConfig As SwDMConfiguration14 = GetConfiguration(dmDoc, configName, errorMsg)
            If dmConfig Is Nothing Then
                errorMsg = "Failed to get configuration " & configName & " in this document: " & filePath
                CloseDoc(dmDoc)
                Return False
            End If
            dmConfig.DeleteCustomProperty(custPropName)
            If Not dmConfig.AddCustomProperty(custPropName, SwDmCustomInfoType.swDmCustomInfoText, custPropVal) Then
                errorMsg = "Failed to add / set custom property " & custPropName & " in configuration " & configName & " in this document: " & filePath
                CloseDoc(dmDoc)
                Return False
            End If
        End If

        ' The document is saved only when the add succeeded; every path closes it before
        ' returning.
        If SaveDoc(dmDoc, errorMsg) Then
            CloseDoc(dmDoc)
            Return True
        Else
            CloseDoc(dmDoc)
            Return False
        End If

    End Function

    ''' <summary>
    ''' When the Document Manager reports that the delete failed, False is returned and errorMsg
    ''' keeps whatever value the caller passed in.
    ''' </summary>
    Public Function DeleteCustomProperty(filePath As String, configName As String, custPropName As String, ByRef errorMsg As String) As Boolean

        Dim dmDoc As SwDMDocument19 = GetDoc(filePath, False, errorMsg)
        If dmDoc Is Nothing Then Return False

        If configName Is Nothing Then
            If Not dmDoc.DeleteCustomProperty(custPropName) Then CloseDoc(dmDoc) : Return False
        Else
            Dim dmConfig As SwDMConfiguration14 = GetConfiguration(dmDoc, configName, errorMsg)
            If dmConfig Is Nothing Then CloseDoc(dmDoc) : Return False
            If Not dmConfig.DeleteCustomProperty(custPropName) Then CloseDoc(dmDoc) : Return False
        End If

        If SaveDoc(dmDoc, errorMsg) Then
            CloseDoc(dmDoc)
            Return True
        Else
            CloseDoc(dmDoc)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Opens the document read-only and copies the configuration name array into a new list.
    ''' </summary>
    Public Function GetConfigurationNames(filePath As String, ByRef configNamesList As List(Of String), ByRef errorMsg As String) As Boolean

        Dim dmDoc As SwDMDocument19 = GetDoc(filePath, True, errorMsg)
        If dmDoc Is Nothing Then Return False

        Dim configNames() As String = dmDoc.ConfigurationManager.GetConfigurationNames()

        configNamesList = New List(Of String)
        For Each configName As String In configNames
            configNamesList.Add(configName)
        Next

        CloseDoc(dmDoc)
        Return True

    End Function

    ''' <summary>
    ''' Opens every path with the same read-only flag. It returns Nothing at the first path that
    ''' cannot be opened, and errorMsg then describes that path; the documents already opened are
    ''' closed. Documents in the returned array stay open for the caller to close.
    ''' </summary>
    Public Function GetDocuments(docPaths() As String, ByRef errorMsg As String, Optional openFilesReadOnly As Boolean = False) As SwDMDocument19()
        Dim docs As New List(Of SwDMDocument19)
        For Each docPath As String In docPaths
            Dim dmdoc As SwDMDocument19 = GetDoc(docPath, openFilesReadOnly, errorMsg)
            ' GetDoc has already closed the path that failed, so only the earlier documents in the
            ' list need closing here.
            If dmdoc Is Nothing Then docs.ForEach(AddressOf CloseDoc) : Return Nothing
            docs.Add(dmdoc)
        Next
        Return docs.ToArray
    End Function

    ''' <summary>
    ''' Returns Nothing both when the storage stream is absent and on error. errorMsg is set only by
    ''' GetDoc or by a caught exception, so an absent stream leaves it unchanged.
    ''' </summary>
    Public Function LoadObjectFromStorage(ByVal filePath As String, ByVal storageName As String, ByRef errorMsg As String) As Object
        Dim dmDoc As SwDMDocument19 = Nothing
        Try
            dmDoc = GetDoc(filePath, True, errorMsg)
            If dmDoc Is Nothing Then Return Nothing

            ' The second argument False asks the Document Manager for the stream for reading;
            ' SaveObjectToStorage passes True to write.
            Dim comStream As System.Runtime.InteropServices.ComTypes.IStream = CType(dmDoc.Get3rdPartyStorage(storageName, False), System.Runtime.InteropServices.ComTypes.IStream)
            If comStream Is Nothing Then
                dmDoc.Release3rdPartyStorage(storageName)
                CloseDoc(dmDoc)
                Return Nothing
            End If
            Dim ctComStream As CTSerialization.CTComStream = New CTSerialization.CTComStream(comStream, False, True)
            ' Rewinds to the start so deserialization reads the stream from its first byte.
            ctComStream.Seek(0, SeekOrigin.Begin)
            Dim objectFromFile As Object = CTSerialization.DeserializeObject(ctComStream, Nothing)
            ' The storage is released through the cleanup routine before the document is closed.
            ThirdPartyStorageCleanup(ctComStream, comStream, dmDoc, storageName)
            CloseDoc(dmDoc)
            Return objectFromFile
        Catch ex As Exception
            If dmDoc IsNot Nothing Then CloseDoc(dmDoc)
            errorMsg = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function SaveObjectToStorage(ByVal filePath As String, ByVal objectToSerialize As Object, ByVal storageName As String, ByRef errorMsg As String) As Boolean
        Dim dmDoc As SwDMDocument19 = Nothing
        Try
            dmDoc = GetDoc(filePath, False, errorMsg)
            If dmDoc Is Nothing Then Return False

            ' Opened writable because the stream contents change and the document is saved
            ' afterward.
            Dim comStream As System.Runtime.InteropServices.ComTypes.IStream = CType(dmDoc.Get3rdPartyStorage(storageName, True), System.Runtime.InteropServices.ComTypes.IStream)
            If comStream Is Nothing Then
                dmDoc.Release3rdPartyStorage(storageName)
                CloseDoc(dmDoc)
                Return False
            End If
            Dim ctComStream As CTSerialization.CTComStream = New CTSerialization.CTComStream(comStream, True, False)
            ctComStream.Seek(0, SeekOrigin.Begin)
            Dim serialized As Boolean = CTSerialization.SerializeObject(ctComStream, objectToSerialize, Nothing)
            ThirdPartyStorageCleanup(ctComStream, comStream, dmDoc, storageName)
            ' AndAlso means SaveDoc runs only when serialization succeeded. If the save itself
            ' fails, its message is replaced by the serialization message two lines down.
            If serialized AndAlso SaveDoc(dmDoc, errorMsg) Then
                CloseDoc(dmDoc)
                Return True
            End If
            errorMsg = "Failed to serialize object."
            CloseDoc(dmDoc)
            Return False
        Catch ex As Exception
            If dmDoc IsNot Nothing Then CloseDoc(dmDoc)
            errorMsg = ex.Message
            Return False
        End Try
    End Function

    Public Function DeleteStorage(filePath As String, storageName As String, ByRef errorMsg As String) As Boolean
        Try
            ' CType of Nothing yields Nothing, so the check below also covers a failed GetDoc; a
            ' document that does not support SwDMDocument20 throws here and lands in the Catch.
            Dim dmDoc As SwDMDocument20 = CType(GetDoc(filePath, False, errorMsg), SwDMDocument20)
            If dmDoc Is Nothing Then Return False
            ' Delete3rdPartyStorage is only on SwDMDocument20, hence the cast. The document is
            ' saved whether or not the delete found the storage, then closed. The delete result
            ' is returned only if that save succeeds.
            Dim returnValue As Boolean = dmDoc.Delete3rdPartyStorage(storageName)
            If Not SaveDoc(dmDoc, errorMsg) Then CloseDoc(dmDoc) : Return False
            CloseDoc(dmDoc)
            Return returnValue
        Catch ex As Exception
            errorMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes dmDoc itself when the configuration manager or the configuration object is missing,
    ''' but not when the name is absent from the list. In every failing case it returns Nothing with
    ''' errorMsg set.
    ''' </summary>
    Private Function GetConfiguration(ByVal dmDoc As SwDMDocument19, ByVal configName As String, ByRef errorMsg As String) As SwDMConfiguration14

        Dim dmConfigManager As SwDMConfigurationMgr = dmDoc.ConfigurationManager
        If dmConfigManager Is Nothing Then
            CloseDoc(dmDoc)
            errorMsg = "Failed to get configuration manager."
            Return Nothing
        End If

        Dim configNames As Object = dmDoc.ConfigurationManager.GetConfigurationNames()
        Dim found As Boolean = False
        ' Scans the name list with the VB = operator before calling GetConfigurationByName, so an
        ' unknown name gets its own message.
        For Each name As String In configNames
            If name = configName Then
                found = True
                Exit For
            End If
        Next
        If Not found Then
            errorMsg = "Configuration " & configName & " does not exist."
            Return Nothing
        End If

        Dim dmConfig As SwDMConfiguration14 = dmConfigManager.GetConfigurationByName(configName)
        If dmConfig Is Nothing Then
            CloseDoc(dmDoc)
            errorMsg = "Failed to get configuration."
            Return Nothing
        End If

        Return dmConfig

    End Function

    ''' <summary>
    ''' The document type comes from CTFileSystem.GetSolidWorksDocType, and -1 from it is treated as
    ''' "not a SolidWorks file".
    ''' </summary>
    Private Function GetDoc(filePath As String, openFileAsReadOnly As Boolean, ByRef errorMsg As String) As SwDMDocument19
        Dim Doctype As swDocumentTypes_e = CTFileSystem.GetSolidWorksDocType(filePath)
        If Doctype = (-1) Then
            errorMsg = "Not a SolidWorks file."
            Return Nothing
        End If
        Dim dmDoc As SwDMDocument18
        Dim FileErrors As SwDmDocumentOpenError
        dmDoc = dmDocMgr.GetDocument(filePath, Doctype, openFileAsReadOnly, FileErrors)
        ' Any open error other than none closes whatever object came back and returns Nothing;
        ' ToString puts the enum member name into the message.
        If Not FileErrors = SwDmDocumentOpenError.swDmDocumentOpenErrorNone Then
            CloseDoc(dmDoc)
            errorMsg = "Could not be accessed (error code " & FileErrors.ToString() & ")."
            Return Nothing
        Else
            Return dmDoc
        End If
    End Function

    ''' <summary>
    ''' Only saves; the caller still closes the document. A read-only save error gets a specific
    ''' reason, and every other error shares one generic reason.
    ''' </summary>
    Private Function SaveDoc(dmDoc As SwDMDocument19, ByRef errorMsg As String) As Boolean
        Dim SaveStatus As SwDmDocumentSaveError = dmDoc.Save
        If Not SaveStatus = SwDmDocumentSaveError.swDmDocumentSaveErrorNone Then
            Dim errorReason As String
            If SaveStatus = SwDmDocumentSaveError.swDmDocumentSaveErrorReadOnly Then
                errorReason = "File opened as read-only."
            Else
                errorReason = "Unspecified; could be permissions-related."
            End If
            errorMsg = "Failed to save document:" & Environment.NewLine & _
                dmDoc.FullName & Environment.NewLine & Environment.NewLine & _
                "Reason: " & errorReason
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Tolerates Nothing so that failure paths can call it without checking first.
    ''' </summary>
    Private Sub CloseDoc(dmDoc As SwDMDocument19)
        If dmDoc IsNot Nothing Then dmDoc.CloseDoc()
    End Sub

    ''' <summary>
    ''' Order matters: the wrapper stream is closed and its COM object released, then two
    ''' collect-and-finalize passes run so that pending wrappers holding the stream are finalized
    ''' before Release3rdPartyStorage lets go of the named storage.
    ''' </summary>
    Private Sub ThirdPartyStorageCleanup(ByVal comStream As CTSerialization.CTComStream, ByVal stream As Object, ByVal dmDoc As SwDMDocument19, ByVal storageName As String)
        comStream.Close()
        Runtime.InteropServices.Marshal.ReleaseComObject(stream)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        dmDoc.Release3rdPartyStorage(storageName)
    End Sub

End Class
