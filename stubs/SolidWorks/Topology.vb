' Stand-in for SolidWorks topology and geometry (SolidWorks.Interop.sldworks).
Namespace SolidWorks.Interop.sldworks

    Public Class Entity
    End Class

    Public Class Face2
        Inherits Entity
    End Class

    Public Class Edge
        Inherits Entity
    End Class

    Public Class Vertex
        Inherits Entity
    End Class

    Public Class Loop2
    End Class

    Public Class CoEdge
    End Class

    Public Class Curve
    End Class

    Public Class Surface
    End Class

    Public Class Body2
    End Class

End Namespace
