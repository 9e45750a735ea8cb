' Stand-in for SolidWorks drawings, annotations and sketches (SolidWorks.Interop.sldworks).
Namespace SolidWorks.Interop.sldworks

    Public Class DrawingDoc
        Inherits ModelDoc2
    End Class

    Public Class View
    End Class

    Public Class Sheet
    End Class

    Public Class Note
    End Class

    Public Class Annotation
    End Class

    Public Class TextFormat
    End Class

    Public Class Sketch
    End Class

    Public Class SketchSegment
    End Class

    Public Class SketchLine
        Inherits SketchSegment
    End Class

    Public Class SketchPoint
    End Class

End Namespace
