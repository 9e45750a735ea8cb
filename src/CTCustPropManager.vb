''' <summary>
''' Reads, writes and deletes custom properties of one model, or of a feature. Every method returns
''' Nothing or False when no model was given, including the feature overloads.
''' </summary>
Public Class CTCustPropManager

#Region "Private Fields"

    Private model As SolidWorks.Interop.sldworks.ModelDoc2

#End Region

#Region "Public Methods"

    ''' <summary>
    '''   Create a new instance of CustomPropertyManager.
    ''' </summary>
    ''' <param name="model">The model. Required.</param>
    Public Sub New(model As SolidWorks.Interop.sldworks.ModelDoc2)

        ' The model is stored as given. Nothing is accepted here and only shows up as Nothing or
        ' False results later.
        Me.model = model

    End Sub

    ''' <summary>
    '''   Gets custom property data.
    ''' </summary>
    ''' <param name="custPropName">The name of the custom property. Required.</param>
    ''' <param name="configName">The configuration name. Required.</param>
    ''' <param name="resolved">Determines whether to return the resolved property value or the
    ''' evaluated value. Required.</param>
    ''' <returns>
    ''' The custom property value as a string, or null if the value could not be retrieved.
    ''' </returns>
    Public Function GetProperty(custPropName As String,
                                ByVal configName As String,
                                ByVal resolved As Boolean) As String

        'Check for valid parameters:
        If model Is Nothing Then Return Nothing

        'Retrieve and set the custom property value:
        Dim custPropMgr As SolidWorks.Interop.sldworks.CustomPropertyManager = model.Extension.Item(configName)
        ' The configuration name chooses which configuration's property set is read.
        Return GetPropertyWorker(custPropMgr, custPropName, resolved)

    End Function

    ''' <summary>
    '''   Gets custom property data from a feature.
    ''' </summary>
    ''' <param name="custPropName">The name of the custom property. Required.</param>
    ''' <param name="feature">The feature that holds the custom property. Required.</param>
    ''' <param name="resolved">Determines whether to return the resolved property value or the
    ''' evaluated value. Required.</param>
    ''' <returns>
    ''' The custom property value as a string, or null if the value could not be retrieved.
    ''' </returns>
    Public Function GetProperty(ByVal custPropName As String,
                                feature As SolidWorks.Interop.sldworks.Feature,
                                ByVal resolved As Boolean) As String

        'Check for valid parameters:
        If model Is Nothing Then Return Nothing

        'Retrieve and set the custom property value:
        Dim custPropMgr As SolidWorks.Interop.sldworks.CustomPropertyManager = feature.CustomPropertyManager
        ' The feature's own property set is used. The stored model only guards against Nothing
        ' here.
        Return GetPropertyWorker(custPropMgr, custPropName, resolved)

    End Function

    ''Private Method:
    ''' <summary>
    '''   Gets custom property data.
    ''' </summary>
    ''' <param name="custPropName">The name of the custom property.</param>
    ''' <param name="custPropMgr">An instance of the custom property manager. Required.</param>
    ''' <param name="resolved">Determines whether to return the resolved property value or the
    ''' evaluated value.</param>
    ''' <returns>
    ''' The custom property value as a string, or null if the value could not be retrieved.
    ''' </returns>
    Private Function GetPropertyWorker(ByVal custPropMgr As SolidWorks.Interop.sldworks.CustomPropertyManager,
                                       ByVal custPropName As String,
                                       ByVal resolved As Boolean) As String

        Dim outVal As String
        Dim outValResolved As String
        Dim linkage As Boolean

        outVal = Nothing
        outValResolved = Nothing
        linkage = Nothing

        ' Only a not-present result gives Nothing. Any other result returns the value read, which
        ' may itself be empty.
        If custPropMgr.Get5(custPropName, False, outVal, outValResolved, linkage) = _
        SolidWorks.Interop.swconst.swCustomInfoGetResult_e.swCustomInfoGetResult_NotPresent _
        Then

            'The custom property was not found in the collection:
            Return Nothing

        Else

            ' The resolved value has expressions and links evaluated. outVal is the text as
            ' entered.
            If resolved = True Then
                Return outValResolved
            Else
                Return outVal
            End If

        End If

    End Function

    ''' <summary>
    '''   Set custom property data. Property is added if it does not exist already.
    ''' </summary>
    ''' <param name="custPropName">The name of the custom property. Required.</param>
    ''' <param name="configName">The configuration name. Required.</param>
    ''' <param name="value">The custom property value. Required.</param>
    ''' <returns>
    ''' True if successful, false if unsuccessful.
    ''' </returns>
    Public Function SetProperty(ByVal custPropName As String,
                                ByVal configName As String,
                                ByVal value As String) As Boolean

        'Check for valid parameters:
        If model Is Nothing Then Return False

        'Retrieve and set the custom property value:
        Dim custPropMgr As SolidWorks.Interop.sldworks.CustomPropertyManager = model.Extension.Item(configName)

        Return SetPropertyWorker(custPropMgr, custPropName, value)

    End Function

    ''' <summary>
    '''   Set feature custom property data. Property is added if it does not
    '''   exists already.
    ''' </summary>
    ''' <param name="custPropName">The name of the custom property. Required.</param>
    ''' <param name="feature">The feature that holds the custom property. Required.</param>
    ''' <param name="value">The custom property value. Required.</param>
    ''' <returns>
    ''' True if successful, false if unsuccessful.
    ''' </returns>
    Public Function SetProperty(ByVal custPropName As String,
                                ByVal feature As SolidWorks.Interop.sldworks.Feature,
                                ByVal value As String) As Boolean

        'Check for valid parameters:
        If model Is Nothing Then Return False

        'Retrieve and set the custom property value:
        Dim custPropMgr As SolidWorks.Interop.sldworks.CustomPropertyManager = feature.CustomPropertyManager

        Return SetPropertyWorker(custPropMgr, custPropName, value)

    End Function

    ''Private Method:
    ''' <summary>
    '''   Sets custom property data.
    ''' </summary>
    ''' <param name="custPropName">The name of the custom property.</param>
    ''' <param name="custPropMgr">An instance of the custom property manager. Required.</param>
    ''' <param name="value">The custom property value. Required.</param>
    ''' <returns>
    ''' True if successful, false if unsuccessful.
    ''' </returns>
    Private Function SetPropertyWorker(ByVal custPropMgr As SolidWorks.Interop.sldworks.CustomPropertyManager,
                                       ByVal custPropName As String,
                                       ByVal value As String) As Boolean

        Dim outVal As String
        Dim outValResolved As String
        Dim linkage As Boolean

        outVal = Nothing
        outValResolved = Nothing
        linkage = Nothing

        ' Delete-and-add replaces an existing property of the same name, so any earlier type is
        ' lost and the property becomes text. Only an added-or-changed result counts as success.
        If custPropMgr.Add3(custPropName, _
                            SolidWorks.Interop.swconst.swCustomInfoType_e.swCustomInfoText, _
                            value, _
                            SolidWorks.Interop.swconst.swCustomPropertyAddOption_e.swCustomPropertyDeleteAndAdd) = _
                            SolidWorks.Interop.swconst.swCustomInfoAddResult_e.swCustomInfoAddResult_AddedOrChanged _
                            Then

            Return True

        Else

            Return False

        End If

    End Function

    ''' <summary>
    '''   Delete custom property data. If the property does not actually exist, no error occurs.
    '''   This makes it safe to use this method when initializing a drawing from a template.
    ''' </summary>
    ''' <param name="custPropName">The name of the custom property. Required.</param>
    ''' <param name="configName">The configuration name. Required.</param>
    ''' <returns>
    ''' True if successful, false if unsuccessful.
    ''' </returns>
    Public Function DeleteProperty(ByVal custPropName As String,
                                   ByVal configName As String) As Boolean

        'Check for valid parameters:
        If model Is Nothing Then Return False

        'Retrieve and set the custom property value:
        Dim custPropMgr As SolidWorks.Interop.sldworks.CustomPropertyManager = model.Extension.Item(configName)

        ' The delete result is not read, so True is returned whether or not the property existed.
        custPropMgr.Delete2(custPropName)
        Return True

    End Function

    ''' <summary>
    ''' Returns an empty list when the configuration has no properties. Nothing is returned only
    ''' when no model is set.
    ''' </summary>
    Public Function GetAllProperties(ByVal configName As String) As List(Of CTCustomProperty)

        'Check for valid parameters:
        If model Is Nothing Then Return Nothing

        'Retrieve and set the custom property value:
        Dim custPropMgr As SolidWorks.Interop.sldworks.CustomPropertyManager = model.Extension.Item(configName)
        Return GetAllPropertiesWorker(custPropMgr)

    End Function

    ''' <summary>
    ''' The feature's properties are read, but a model must still be set or Nothing is returned.
    ''' </summary>
    Public Function GetAllProperties(ByVal feature As SolidWorks.Interop.sldworks.Feature) As List(Of CTCustomProperty)

        'Check for valid parameters:
        If model Is Nothing Then Return Nothing

        'Retrieve and set the custom property value:
        Dim custPropMgr As SolidWorks.Interop.sldworks.CustomPropertyManager = feature.CustomPropertyManager
        Return GetAllPropertiesWorker(custPropMgr)

    End Function

    ''Private Method:
    ''' <summary>
    '''   Gets all custom properties.
    ''' </summary>
    ''' <param name="custPropMgr">An instance of the custom property manager. Required.</param>
    ''' <returns>
    ''' A list of custom properties.
    ''' </returns>
    Private Function GetAllPropertiesWorker(custPropMgr As SolidWorks.Interop.sldworks.CustomPropertyManager) As List(Of CTCustomProperty)

        Dim propNames As Object
        Dim propTypes As Object
        Dim propValues As Object
        Dim propValuesResolved As Object
        Dim listOfProps As List(Of CTCustomProperty)

        propNames = Nothing
        propTypes = Nothing
        propValues = Nothing
        propValuesResolved = Nothing

        'Get the properties in the collection:
        custPropMgr.GetAll2(propNames, propTypes, propValues, propValuesResolved)

        'Initialize variables:
        listOfProps = New List(Of CTCustomProperty)

        ' GetAll2 leaves the arrays Nothing when the collection is empty.
        If propNames Is Nothing Then
            'No properties found in the collection. This is not an error:
            Return listOfProps
        End If

        'Add the properties(s) to the list:
        For i As Integer = 0 To UBound(propNames)

            ' The four arrays are parallel, so index i gives one property. The type number is
            ' converted to the enum as it is read.
            listOfProps.Add(New CTCustomProperty(propNames(i),
                                                 propTypes(i),
                                                 propValues(i),
                                                 propValuesResolved(i)))
        Next

        Return listOfProps

    End Function

    ''' <summary>
    ''' An immutable copy of one property. Changing the model afterwards does not update it.
    ''' </summary>
    Public Class CTCustomProperty

        Public ReadOnly Property Name() As String
            Get
                Return Me._Name
            End Get
        End Property
        Private ReadOnly _Name As String

        Public ReadOnly Property Type() As SolidWorks.Interop.swconst.swCustomInfoType_e
            Get
                Return Me._Type
            End Get
        End Property
        Private ReadOnly _Type As SolidWorks.Interop.swconst.swCustomInfoType_e

        Public ReadOnly Property Value() As String
            Get
                Return Me._Value
            End Get
        End Property
        Private ReadOnly _Value As String

        ''' <summary>
        ''' Holds the evaluated value, while Value holds the text as entered.
        ''' </summary>
        Public ReadOnly Property Value_Resolved() As String
            Get
                Return Me._Value_Resolved
            End Get
        End Property
        Private ReadOnly _Value_Resolved As String

        Public Sub New(name As String,
                       type As SolidWorks.Interop.swconst.swCustomInfoType_e,
                       value As String,
                       value_resolved As String)

            Me._Name = name
            Me._Type = type
            Me._Value = value
            Me._Value_Resolved = value_resolved

        End Sub

    End Class

#End Region

End Class
