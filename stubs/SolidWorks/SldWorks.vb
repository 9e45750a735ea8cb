' Stand-in for the SolidWorks application, its command manager and math utility (SolidWorks.Interop.sldworks).
Namespace SolidWorks.Interop.sldworks

    Public Class SldWorks
    End Class

    Public Class CommandManager
    End Class

    Public Class CommandGroup
    End Class

    Public Class CommandTab
    End Class

    Public Class CommandTabBox
    End Class

    Public Class UserUnit
    End Class

    Public Class MathUtility
    End Class

    Public Class MathPoint
    End Class

    Public Class MathVector
    End Class

    Public Class MathTransform
    End Class

End Namespace
