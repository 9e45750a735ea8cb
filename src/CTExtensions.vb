''' <summary>
''' When obj is Nothing, logs message (default "Object is null") through logger and returns True;
''' otherwise returns False without touching logger.
''' </summary>
Public Module CTExtensions

	Public Function IsNull(obj As Object, logger As CTLogger, Optional message As String = Nothing, Optional type As CTLogger.MessageType = CTLogger.MessageType.Warning, Optional tabCount As Integer = Nothing) As Boolean
		If obj Is Nothing Then
			If message Is Nothing Then message = "Object is null"
			logger.Print(message, type, Nothing, tabCount)
			Return True
		Else
			Return False
		End If
	End Function

End Module
