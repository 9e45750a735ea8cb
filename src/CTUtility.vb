' Gathers stateless shared helpers: reading an assembly's version resource and description
' attribute, showing message boxes captioned with the caller's product name, extracting embedded
' icons to a per-company, per-product folder, classifying strings, turning enum values into names
' or description text, listing an object's non-public fields, building blank tables and converting
' between string lists and string collections. GetAssemblyInfo is the common source: ShowMessage
' and GetIconPath pass it the assembly that called them, so results describe that caller rather
' than this library.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

Public Class CTUtility

#Region "ENUMERATOR (Public)"

    Public Enum AssemblyInfo
        CompanyName
        Description
        FileVersion
        ProductName
    End Enum

    Public Enum StringComposition
        Alphabetic
        Numeric
        Mix
    End Enum

#End Region

#Region "CONSTANTS (Private)"

    ''' <summary>
    ''' Returned by GetAssemblyInfo when the version resource field is empty or the description
    ''' attribute is absent.
    ''' </summary>
    Friend Const Default_CompanyName As String = "Unknown"
    Friend Const Default_Description As String = "Unknown"
    Friend Const Default_FileVersion As String = "Unknown"
    Friend Const Default_ProductName As String = "Unknown"
    ''' <summary>
    ''' Returned by ConvertEnumToString when no member of the enum has the requested value.
    ''' </summary>
    Friend Const UnknownEnumerator As String = "UNKNOWN"

#End Region

#Region "CLASS (Declarations)"

    ''' <summary>
    ''' Name and text value of one field, as built by GetFieldInfoList.
    ''' </summary>
    Public Class CTFieldInfo
        Public Property Name As String
        Public Property Value As String

        Public Sub New(ByVal fieldInfo As FieldInfo, ByVal fieldClass As Object)

            ' Keeps the text up to the first closing angle bracket and drops opening brackets, so
            ' a name such as <Size>abc becomes Size while a plain name passes through unchanged.
            Name = fieldInfo.Name.Split(">"c)(0).Replace("<", String.Empty)

            ' Drops one leading underscore, so _Size becomes Size.
            If Name.Substring(0, 1) = "_"c Then
                Name = Name.Substring(1)
            End If

            Dim fieldValue As Object = fieldInfo.GetValue(fieldClass)
            ' Value stays Nothing when the field holds Nothing.
            If fieldValue IsNot Nothing Then
                Value = fieldValue.ToString
            End If

        End Sub

    End Class

#End Region

    ''' <summary>get assembly information</summary>
    ''' <param name="assembly">assembly or library to get info from</param>
    ''' <param name="info">information to get from the assembly</param>
    Public Shared Function GetAssemblyInfo(ByVal info As AssemblyInfo,
                                           Optional ByVal assembly As [Assembly] = Nothing) As String

        ' With no assembly given, GetCallingAssembly yields the assembly whose code called this
        ' method.
        If assembly Is Nothing Then
            assembly = Reflection.Assembly.GetCallingAssembly
        End If

        ' Company, file version and product come from the file's version resource; an empty field
        ' falls back to Unknown.
        Dim FileVer As FileVersionInfo = FileVersionInfo.GetVersionInfo(assembly.Location)
        Select Case info
            Case AssemblyInfo.CompanyName
                If FileVer.CompanyName = String.Empty Then Return Default_CompanyName
                Return FileVer.CompanyName
            Case AssemblyInfo.Description
                ' The description comes from the assembly attribute instead, so it is Unknown only
                ' when that attribute is missing.
                Dim descAttr As AssemblyDescriptionAttribute = assembly.GetCustomAttribute(Of AssemblyDescriptionAttribute)()
                If descAttr Is Nothing Then Return Default_Description
                Return descAttr.Description
            Case AssemblyInfo.FileVersion
                If FileVer.FileVersion = String.Empty Then Return Default_FileVersion
                Return FileVer.FileVersion
            Case AssemblyInfo.ProductName
                If FileVer.ProductName = String.Empty Then Return Default_ProductName
                Return FileVer.ProductName
        End Select

        ' Reached only for an info value outside the four enum members.
        Return "Unknown"

    End Function

    Public Shared Sub ShowMessage(ByVal message As String,
                                  Optional ByVal icon As MessageBoxIcon = MessageBoxIcon.Exclamation)
        ' The caller's assembly is passed explicitly because GetCallingAssembly evaluated inside
        ' GetAssemblyInfo would name this library rather than the code asking for the message.
        System.Windows.Forms.MessageBox.Show(message,
                                             GetAssemblyInfo(AssemblyInfo.ProductName, Reflection.Assembly.GetCallingAssembly),
                                             MessageBoxButtons.OK,
                                             icon)
    End Sub

    Public Shared Function GetIconPath(ByVal iconFileName As String) As String

        Dim callingAssembly As [Assembly] = Reflection.Assembly.GetCallingAssembly
        ' Example: company C and product P give LocalApplicationData\C\P; an empty version field
        ' makes that folder name Unknown.
        Dim tempFolder As String = String.Concat(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                                 "\",
                                                 GetAssemblyInfo(AssemblyInfo.CompanyName, callingAssembly),
                                                 "\",
                                                 GetAssemblyInfo(AssemblyInfo.ProductName, callingAssembly))
        If Not Directory.Exists(tempFolder) Then Directory.CreateDirectory(tempFolder)

        Dim iconFile As String = Path.Combine(tempFolder, iconFileName)
        ' Any earlier copy is deleted first, so a stale file is never returned.
        If File.Exists(iconFile) Then File.Delete(iconFile)

        For Each resourceName In callingAssembly.GetManifestResourceNames
            ' A case-insensitive substring test, so the first resource whose name contains the
            ' file name anywhere, in GetManifestResourceNames order, is used.
            Dim match As Integer = resourceName.IndexOf(iconFileName, StringComparison.OrdinalIgnoreCase)
            If match > -1 Then
                Using iconStream As Stream = callingAssembly.GetManifestResourceStream(resourceName)
                    ' An unopenable stream gives an empty string, while a failed write gives
                    ' Nothing, so callers must treat both as failure.
                    If iconStream Is Nothing Then Return String.Empty
                    Try
                        Using outputStream = New FileStream(iconFile, FileMode.Create, FileAccess.Write)
                            iconStream.CopyTo(outputStream)
                        End Using
                    Catch ex As Exception
                        Return Nothing
                    End Try
                End Using
                ' If the file is still absent, the loop moves on to the next matching resource.
                If File.Exists(iconFile) Then
                    Return iconFile
                End If
            End If
        Next

        Return String.Empty

    End Function

    Public Shared Function AnalyzeStringComposition(ByVal text As String) As StringComposition

        Dim containsNumber As Boolean = False
        Dim containsText As Boolean = False

        ' Any non-digit, including spaces and punctuation, counts as text; Char.IsDigit also
        ' accepts Unicode decimal digits.
        For Each character As Char In text
            If Char.IsDigit(character) Then
                containsNumber = True
            Else
                containsText = True
            End If
        Next

        ' Example: 123 gives Numeric, ab- gives Alphabetic, a1 gives Mix, and an empty string,
        ' having neither kind, also gives Mix.
        If containsNumber And Not containsText Then
            Return StringComposition.Numeric
        ElseIf Not containsNumber And containsText Then
            Return StringComposition.Alphabetic
        Else
            Return StringComposition.Mix
        End If

    End Function

    Public Shared Function ConvertEnumToString(Of T)(ByVal value As Integer) As String

        ' T must be an enum type; GetValues throws otherwise.
        Dim typeList As List(Of T) = [Enum].GetValues(GetType(T)).Cast(Of T)().ToList()

        For Each variable As T In typeList
            ' When several names share a value, the first one listed is returned.
            If Convert.ToInt32(variable) = value Then
                Return variable.ToString
            End If
        Next

        Return UnknownEnumerator

    End Function

    Public Shared Function GetEnumDescription(ByVal value As [Enum]) As String

        ' Gives Nothing when the member has no DescriptionAttribute, or when the value's text is
        ' not a single member name, as with a combined flags value whose ToString is A, B.
        Return value.GetType().
                    GetMember(value.ToString()).
                    FirstOrDefault()?.
                    GetCustomAttribute(Of DescriptionAttribute)()?.
                    Description

    End Function

    Public Shared Function GetFieldInfoList(ByVal theClass As Object) As List(Of CTFieldInfo)

        Try
            ' Only non-public fields are read, instance and shared alike; public fields are
            ' skipped.
            Dim fields As FieldInfo() = theClass.GetType.GetFields(
                BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Static)
            Dim fieldInfoList As New List(Of CTFieldInfo)
            For Each field As FieldInfo In fields
                fieldInfoList.Add(New CTFieldInfo(field, theClass))
            Next
            Return fieldInfoList
        Catch ex As Exception
            ' Any failure, such as theClass being Nothing, yields Nothing rather than an empty
            ' list.
            Return Nothing
        End Try

    End Function

    Public Shared Function CreateBlankDataTable(ByVal columnCount As Integer, ByVal rowCount As Integer) As DataTable

        ' Either count below one gives Nothing; counts 3 and 2 give columns Column1 to Column3 and
        ' two rows.
        If columnCount < 1 Or rowCount < 1 Then
            Return Nothing
        End If

        Dim dataTable As New DataTable

        For columnIndex As Integer = 1 To columnCount
            dataTable.Columns.Add()
        Next

        ' One array of columnCount elements, all Nothing, supplies the values for every added row.
        Dim emptyRow(columnCount - 1) As String

        For rowIndex As Integer = 1 To rowCount
            dataTable.Rows.Add(emptyRow)
        Next

        Return dataTable

    End Function

    Public Shared Function ConvertListToStringCollection(ByVal stringList As List(Of String)) As Specialized.StringCollection

        ' Nothing in gives Nothing out; item order is kept.
        If stringList Is Nothing Then
            Return Nothing
        End If

        Dim stringCollection As New Specialized.StringCollection
        stringCollection.AddRange(stringList.ToArray)

        Return stringCollection

    End Function

    Public Shared Function ConvertStringCollectionToList(ByVal sc As Specialized.StringCollection) As List(Of String)

        ' Nothing in gives Nothing out; item order is kept.
        If sc Is Nothing Then Return Nothing
        Return sc.Cast(Of String).ToList

    End Function

End Class
