' Stand-in for SolidWorks documents and what they hold (SolidWorks.Interop.sldworks).
Namespace SolidWorks.Interop.sldworks

    Public Class ModelDoc2
    End Class

    Public Class PartDoc
        Inherits ModelDoc2
    End Class

    Public Class AssemblyDoc
        Inherits ModelDoc2
    End Class

    Public Class ModelDocExtension
    End Class

    Public Class Configuration
    End Class

    Public Class CustomPropertyManager
    End Class

    Public Class EquationMgr
    End Class

    Public Class SelectionMgr
    End Class

    Public Class SelectData
    End Class

    Public Class SelectionSet
    End Class

    Public Class SelectionSetItem
    End Class

    Public Class ModelView
    End Class

    Public Class PackAndGo
    End Class

    Public Class ExportPdfData
    End Class

    Public Class Component2
    End Class

    Public Class Feature
        Inherits Entity
    End Class

    Public Class BodyFolder
    End Class

    Public Class RefPlane
    End Class

End Namespace
