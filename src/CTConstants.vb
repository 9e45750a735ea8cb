' Holds the file extension and file dialog filter strings that the rest of the program compares
' paths against and passes to open and save dialogs, so each spelling is kept in one place. Each
' extension carries its leading dot, the same form Path.GetExtension returns, and all are lower
' case, so matching paths written in other case needs a case-insensitive comparison.
Option Strict On
Option Explicit On

Public Module CTConstants

    ''' <summary>
    ''' Part, assembly and drawing extensions; the material, template, sheet format and BOM template
    ''' extensions below keep the same dotted lower-case form.
    ''' </summary>
    Public Const Extension_Part As String = ".sldprt"
    Public Const Extension_Assembly As String = ".sldasm"
    Public Const Extension_Drawing As String = ".slddrw"
    ''' <summary>
    ''' Not a full extension but the leading text shared by the part, assembly, drawing, material,
    ''' sheet format and BOM template extensions, so it only fits a starts-with test; compared for
    ''' equality with Path.GetExtension it matches none of them.
    ''' </summary>
    Public Const Extension_AllSwxFiles As String = ".sld"
    Public Const Extension_MaterialDb As String = ".sldmat"
    Public Const Extension_TemplatePrt As String = ".prtdot"
    Public Const Extension_TemplateAsm As String = ".asmdot"
    Public Const Extension_TemplateDrw As String = ".drwdot"
    Public Const Extension_SheetFormat As String = ".slddrt"
    Public Const Extension_TemplateBom As String = ".sldbomtbt"
    Public Const Extension_IGES As String = ".igs"
    Public Const Extension_STEP As String = ".step"
    Public Const Extension_Parasolid_Text As String = ".x_t"
    Public Const Extension_Parasolid_Binary As String = ".x_b"
    Public Const Extension_Dxf As String = ".dxf"
    Public Const Extension_Dwg As String = ".dwg"
    Public Const Extension_EDrawingPrt As String = ".eprt"
    Public Const Extension_EDrawingAsm As String = ".easm"
    Public Const Extension_EDrawingDrw As String = ".edrw"
    Public Const Extension_Excel2003 As String = ".xls"
    Public Const Extension_Excel As String = ".xlsx"
    Public Const Extension_ExcelMacroEnabled As String = ".xlsm"
    Public Const Extension_CSV As String = ".csv"
    Public Const Extension_PDF As String = ".pdf"
    Public Const Extension_Text As String = ".txt"
    Public Const Extension_XML As String = ".xml"
    Public Const Extension_JSON As String = ".json"
    Public Const Extension_MacroVba As String = ".swp"
    Public Const Extension_Executable As String = ".exe"
    Public Const Extension_Batch As String = ".bat"
    Public Const Extension_Library As String = ".dll"

    ''' <summary>
    ''' Each filter is display text and a pattern joined by a pipe, the form a Windows Forms file
    ''' dialog Filter expects; several filters joined by further pipes make one Filter string.
    ''' </summary>
    Public Const Filter_Xml As String = "XML (*.xml)|*.xml"
    Public Const Filter_Csv As String = "CSV (*.csv)|*.csv"
    Public Const Filter_MaterialDb As String = "Material Database (*.sldmat)|*.sldmat"
    Public Const Filter_TemplateDrw As String = "Drawing Template (*.drwdot)|*.drwdot"
    Public Const Filter_VbaMacro As String = "VBA Macro (*.swp)|*.swp"
    Public Const Filter_TemplateBom As String = "BOM Template (*.sldbomtbt)|*.sldbomtbt"
    ''' <summary>
    ''' Semicolons put several patterns in one entry, so .xls, .xlsx and .xlsm files show together;
    ''' the eDrawing and all-three-kinds filters below work the same way.
    ''' </summary>
    Public Const Filter_ExcelWorkbook As String = "Excel Spreadsheet (*.xls;*.xlsx;*.xlsm)|*.xls;*.xlsx;*.xlsm"
    Public Const Filter_TextFile As String = "Text files (*.txt)|*.txt"
    Public Const Filter_EDrawing As String = "eDrawing (*.eprt;*.easm;*.edrw)|*.eprt;*.easm;*.edrw"
    Public Const Filter_SwPart As String = "Part (*.sldprt)|*.sldprt"
    Public Const Filter_SwAssy As String = "Assembly (*.sldasm)|*.sldasm"
    Public Const Filter_SwDraw As String = "Drawing (*.slddrw)|*.slddrw"
    Public Const Filter_SwAll As String = "SolidWorks Files (*.sldprt;*.sldasm;*.slddrw)|*.sldprt;*.sldasm;*.slddrw"
    Public Const Filter_Executable As String = "Executable (*.exe)|*.exe"
    Public Const Filter_AllFiles As String = "All Files (*.*)|*.*"

End Module
