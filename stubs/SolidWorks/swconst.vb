' Stand-in for the SolidWorks API constants (SolidWorks.Interop.swconst): the host's enum values.
Namespace SolidWorks.Interop.swconst

    ''' <summary>
    ''' Only the members listed are declared here. The SolidWorks enums of these names have more, so
    ''' code that needs another member will not compile against this stub.
    ''' </summary>
    Public Enum swAnnotationOwner_e
        swAnnotationOwner_DrawingView = 0
        swAnnotationOwner_DrawingSheet = 1
        swAnnotationOwner_DrawingTemplate = 2
        swAnnotationOwner_Part = 3
        swAnnotationOwner_Assembly = 4
    End Enum

    ''' <summary>
    ''' This stub declares only swNote. The SolidWorks enum also lists the other annotation kinds,
    ''' such as display dimensions.
    ''' </summary>
    Public Enum swAnnotationType_e
        swNote = 6
    End Enum

    Public Enum swBodyType_e
        swAllBodies = -1
        swSolidBody = 0
        swSheetBody = 1
        swWireBody = 2
        swMinimumBody = 3
        swGeneralBody = 4
        swEmptyBody = 5
        swMeshBody = 6
        swGraphicsBody = 7
    End Enum

    Public Enum swCommandTabButtonTextDisplay_e
        swCommandTabButton_NoText = 1
        swCommandTabButton_TextBelow = 2
        swCommandTabButton_TextHorizontal = 4
    End Enum

    Public Enum swComponentResolveStatus_e
        swResolveOk = 0
    End Enum

    Public Enum swComponentSuppressionState_e
        swComponentSuppressed = 0
        swComponentLightweight = 1
        swComponentFullyResolved = 2
        swComponentResolved = 3
        swComponentFullyLightweight = 4
        swComponentInternalIdMismatch = 5
    End Enum

    Public Enum swCreateCommandGroupErrors
        swCreateCommandGroup_Failed = 0
        swCreateCommandGroup_Success = 1
        swCreateCommandGroup_Exceeds_ToolBarIDs = 2
    End Enum

    Public Enum swCurveTypes_e
        LINE_TYPE = 3001
        CIRCLE_TYPE = 3002
        ELLIPSE_TYPE = 3003
        INTERSECTION_TYPE = 3004
        BCURVE_TYPE = 3005
        SPCURVE_TYPE = 3006
        CONSTPARAM_TYPE = 3008
        TRIMMED_TYPE = 3009
    End Enum

    Public Enum swCustomInfoAddResult_e
        swCustomInfoAddResult_AddedOrChanged = 0
    End Enum

    Public Enum swCustomInfoGetResult_e
        swCustomInfoGetResult_NotPresent = 1
    End Enum

    Public Enum swCustomInfoType_e
        swCustomInfoUnknown = 0
        swCustomInfoNumber = 3
        swCustomInfoDouble = 5
        swCustomInfoYesOrNo = 11
        swCustomInfoText = 30
        swCustomInfoDate = 64
        swCustomInfoEquation = 105
    End Enum

    Public Enum swCustomPropertyAddOption_e
        swCustomPropertyDeleteAndAdd = 1
    End Enum

    Public Enum swDocumentTypes_e
        swDocNONE = 0
        swDocPART = 1
        swDocASSEMBLY = 2
        swDocDRAWING = 3
        swDocSDM = 4
        swDocLAYOUT = 5
        swDocIMPORTED_PART = 6
        swDocIMPORTED_ASSEMBLY = 7
    End Enum

    Public Enum swFileSaveError_e
        swGenericSaveError = 1
        swReadOnlySaveError = 2
        swFileNameEmpty = 4
        swFileNameContainsAtSign = 8
        swFileLockError = 16
        swFileSaveFormatNotAvailable = 32
        swFileSaveWithRebuildError = 64
        swFileSaveAsDoNotOverwrite = 128
        swFileSaveAsInvalidFileExtension = 256
        swFileSaveAsNoSelection = 512
        swFileSaveAsBadEDrawingsVersion = 1024
        swFileSaveAsNameExceedsMaxPathLength = 2048
        swFileSaveAsNotSupported = 4096
        swFileSaveRequiresSavingReferences = 8192
        swFileSaveAsDetachedDrawingsNotSupported = 16384
    End Enum

    Public Enum swFileSaveWarning_e
        swFileSaveWarning_RebuildError = 1
        swFileSaveWarning_NeedsRebuild = 2
        swFileSaveWarning_ViewsNeedUpdate = 4
        swFileSaveWarning_AnimatorNeedToSolve = 8
        swFileSaveWarning_AnimatorFeatureEdits = 16
        swFileSaveWarning_EdrwingsBadSelection = 32
        swFileSaveWarning_AnimatorLightEdits = 64
        swFileSaveWarning_AnimatorCameraViews = 128
        swFileSaveWarning_AnimatorSectionViews = 256
        swFileSaveWarning_MissingOLEObjects = 512
        swFileSaveWarning_OpenedViewOnly = 1024
        swFileSaveWarning_XmlInvalid = 2048
    End Enum

    Public Enum swFractionDisplay_e
        swDECIMAL = 1
        swFRACTION = 2
    End Enum

    Public Enum swImportModelItemsSource_e
        swImportModelItemsFromEntireModel = 0
    End Enum

    Public Enum swInsertAnnotation_e
        swInsertDimensionsMarkedForDrawing = 32768
    End Enum

    Public Enum swLengthUnit_e
        swMM = 0
        swCM = 1
        swMETER = 2
        swINCHES = 3
        swFEET = 4
        swFEETINCHES = 5
        swANGSTROM = 6
        swNANOMETER = 7
        swMICRON = 8
        swMIL = 9
        swUIN = 10
    End Enum

    Public Enum swObjectEquality
        swObjectSame = 1
    End Enum

    Public Enum swPackAndGoSaveStatus_e
        swPackAndGoSaveStatus_Succeed = 0
        swPackAndGoSaveStatus_UserInputNotCorrect = 1
        swPackAndGoSaveStatus_FileAlreadyExist = 2
        swPackAndGoSaveStatus_SaveToEmpty = 3
        swPackAndGoSaveStatus_SaveError = 4
    End Enum

    Public Enum swSaveAsOptions_e
        swSaveAsOptions_Silent = 1
        swSaveAsOptions_Copy = 2
    End Enum

    Public Enum swSaveAsVersion_e
        swSaveAsCurrentVersion = 0
    End Enum

    Public Enum swSelectType_e
        swSelEDGES = 1
        swSelFACES = 2
        swSelVERTICES = 3
        swSelDATUMPLANES = 4
        swSelSKETCHES = 9
        swSelSKETCHSEGS = 10
        swSelSKETCHPOINTS = 11
        swSelDRAWINGVIEWS = 12
        swSelNOTES = 15
        swSelCOMPONENTS = 20
        swSelBODYFEATURES = 22
    End Enum

    ''' <summary>
    ''' This stub declares only swSketchLINE. The SolidWorks enum also has arcs, ellipses, splines
    ''' and other segment kinds.
    ''' </summary>
    Public Enum swSketchSegments_e
        swSketchLINE = 0
    End Enum

    Public Enum swSuppressionError_e
        swSuppressionChangeOk = 2
    End Enum

    Public Enum swUserPreferenceIntegerValue_e
        swUnitsLinearDecimalDisplay = 48
        swUnitsLinearDecimalPlaces = 49
        swUnitsLinearFractionDenominator = 50
    End Enum

    Public Enum swUserPreferenceOption_e
        swDetailingNoOptionSpecified = 0
    End Enum

    Public Enum swUserPreferenceToggle_e
        swExtRefUpdateCompNames = 18
    End Enum

    Public Enum swUserUnitsType_e
        swLengthUnit = 0
    End Enum

    Public Enum swViewEntityType_e
        swViewEntityType_Edge = 1
        swViewEntityType_Vertex = 2
        swViewEntityType_Face = 3
        swViewEntityType_SilhouetteEdge = 4
    End Enum

End Namespace
