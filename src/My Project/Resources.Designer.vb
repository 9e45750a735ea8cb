Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the project's resources (My Project\Resources.resx).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("EvreMex.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property about() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("about"), Global.System.Drawing.Icon)
            End Get
        End Property

    End Module

End Namespace
