' Stand-in for the SolidWorks Document Manager (SolidWorks.Interop.swdocumentmgr).
Namespace SolidWorks.Interop.swdocumentmgr

    Public Class SwDMClassFactory
    End Class

    Public Class SwDMApplication4
    End Class

    Public Class SwDMDocument18
    End Class

    Public Class SwDMDocument19
        Inherits SwDMDocument18
    End Class

    Public Class SwDMDocument20
        Inherits SwDMDocument19
    End Class

    Public Class SwDMConfigurationMgr
    End Class

    Public Class SwDMConfiguration14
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
        swDmDocumentSaveErrorFail = 1
        swDmDocumentSaveErrorReadOnly = 2
    End Enum

End Namespace
