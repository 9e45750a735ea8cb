' Stand-in for Excel's API (Microsoft.Office.Interop.Excel): the workbook work is handed to ClosedXML.
Namespace Microsoft.Office.Interop.Excel

    <System.Runtime.InteropServices.ProgId("Excel.Application")>
    Public Class Application
    End Class

    Public Class Workbooks
    End Class

    Public Class Workbook
    End Class

    Public Class Worksheet
    End Class

    Public Class Range
    End Class

End Namespace
