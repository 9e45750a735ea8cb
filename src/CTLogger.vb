' Writes a log file for each run under the user's LocalApplicationData folder, in a
' company\product\logs path built from the calling assembly. The constructor fixes the file name
' from the current time and creates the folder. Each Print call then opens the file, appends one
' entry and closes it, so entries are on disk at once. PrintStartInfo and PrintEndInfo put
' version, times, an optional SldWorks revision and an inputs object's field values around a run,
' all through Print.
Imports System.IO
Imports System.Reflection

Public Class CTLogger
	Private Const logFolderName As String = "logs"
	Private Const logFilePrefix As String = "log"
	Private Const logFileExtension As String = ".txt"
	Private Const messageTypePrefix_Warning As String = "WARNING: "
	Private Const messageTypePrefix_Error As String = "ERROR: "

	Private logPath As String
	Private addTimeStamps As Boolean

	''' <summary>
	''' The path is worked out again on each read from whichever assembly calls the property. It can
	''' differ from the folder this instance writes to if the instance was built from another
	''' assembly.
	''' </summary>
	Public ReadOnly Property LogFolderPath As String
		Get
			Return GetLogFolder(Assembly.GetCallingAssembly)
		End Get
	End Property


	Public Enum MessageType
		Information
		Warning
		ProgramError
	End Enum


	''' <summary>
	''' The name has only second precision, as "log MM-dd-yy HH_mm_ss.txt", with underscores because
	''' colons are not allowed in file names. Two loggers made in the same second share one file and
	''' both append to it.
	''' </summary>
	Public Sub New(Optional addTimeStamps As Boolean = False)
		Me.addTimeStamps = addTimeStamps
		Dim logFolder As String = GetLogFolder(Assembly.GetCallingAssembly)
		logPath = Path.Combine(logFolder, logFilePrefix & " " & Date.Now.ToString("MM-dd-yy HH_mm_ss") & logFileExtension)
		If Not Directory.Exists(logFolder) Then
			Directory.CreateDirectory(logFolder)
		End If
	End Sub


	''' <summary>
	''' Returns the message with its prefix and exception text but without the timestamp or tabs.
	''' Print("x", MessageType.Warning, , 2) writes two tabs and "WARNING: x", and returns "WARNING:
	''' x".
	''' </summary>
	Public Function Print(message As String, Optional type As MessageType = MessageType.Information, Optional ex As Exception = Nothing, Optional tabCount As Integer = 0) As String
		Select Case type
			Case MessageType.Warning
				message = messageTypePrefix_Warning & message
			Case MessageType.ProgramError
				message = messageTypePrefix_Error & message
		End Select
		If ex IsNot Nothing Then
			message = message & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
		End If
		' In Visual Basic, Nothing joined to a string acts as an empty string, so a tabCount of
		' zero or less adds no indent.
		Dim tabs As String = Nothing
		For tb As Integer = 1 To tabCount
			tabs &= vbTab
		Next
		Dim timeStamp As String = "[" & Date.Now.ToString("HH:mm:ss") & "] "
		If Not addTimeStamps Then
			timeStamp = Nothing
		End If

		Using sw As New StreamWriter(logPath, True)
			sw.WriteLine(timeStamp & tabs & message)
		End Using

		Return message
	End Function


	''' <summary>
	''' swApp is typed as Object and then cast to SldWorks, so passing any other type throws
	''' InvalidCastException.
	''' </summary>
	Public Sub PrintStartInfo(Optional swApp As Object = Nothing, Optional inputsClass As Object = Nothing)
		Print(CTUtility.GetAssemblyInfo(CTUtility.AssemblyInfo.ProductName, Assembly.GetCallingAssembly) & " v" & CTUtility.GetAssemblyInfo(CTUtility.AssemblyInfo.FileVersion, Assembly.GetCallingAssembly))
		Print("Processing start time: " & Date.Now.ToString)
		If swApp IsNot Nothing Then
			Dim swApp1 As SolidWorks.Interop.sldworks.SldWorks = CType(swApp, SolidWorks.Interop.sldworks.SldWorks)
			Print("SolidWorks version: " & swApp1.RevisionNumber())
		End If
		If inputsClass IsNot Nothing Then
			Dim fieldInfo As List(Of CTUtility.CTFieldInfo) = CTUtility.GetFieldInfoList(inputsClass)
			For Each field As CTUtility.CTFieldInfo In fieldInfo
				Print(field.Name & ": " & field.Value)
			Next
		End If
	End Sub


	''' <summary>
	''' The warnings count is written only when printWarnings is True.
	''' </summary>
	Public Sub PrintEndInfo(printWarnings As Boolean, Optional warnings As Integer = 0)
		Print("Processing finish time: " & Date.Now.ToString)
		If printWarnings Then
			Print("Processing completed with " & warnings.ToString & " warnings.")
		Else
			Print("Processing completed.")
		End If
	End Sub


	''' <summary>
	''' Uses the calling assembly, so it matches loggers built from that assembly. The folder is
	''' created first so the shell has something to open.
	''' </summary>
	Public Shared Sub OpenLogFolder()
		Dim logFolder As String = GetLogFolder(Assembly.GetCallingAssembly)
		If Not Directory.Exists(logFolder) Then
			Directory.CreateDirectory(logFolder)
		End If
		If Directory.Exists(logFolder) Then
			Process.Start(logFolder)
		End If
	End Sub


	''' <summary>
	''' The parts are joined with literal backslashes rather than Path.Combine. The company and
	''' product parts come from CTUtility.GetAssemblyInfo for the given assembly.
	''' </summary>
	Private Shared Function GetLogFolder(assem As Assembly) As String
		Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & CTUtility.GetAssemblyInfo(CTUtility.AssemblyInfo.CompanyName, assem) & "\" & CTUtility.GetAssemblyInfo(CTUtility.AssemblyInfo.ProductName, assem) & "\" & logFolderName
	End Function
End Class
