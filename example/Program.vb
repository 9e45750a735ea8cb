' What an add-in does with the library, here against the SolidWorks stand-in: a part's custom properties and
' equations, its units, and a little geometry.
Imports EvreMex
Imports SolidWorks.Interop.sldworks

Module Program

    Sub Main()
        Dim app As New SldWorks()
        Dim part As New PartDoc() With {.PathName = Path.Combine(Path.GetTempPath(), "Bracket.SLDPRT")}

        Console.WriteLine("Document type: " & CTFileSystem.GetSolidWorksDocType(part.GetPathName()).ToString())

        Dim props As New CTCustPropManager(part)
        props.SetProperty("Material", "", "Steel")
        Console.WriteLine("Material: " & props.GetProperty("Material", "", False))

        Dim equations As New CTEqnManager(part)
        equations.AddEquation(New CTEqnManager.CTEquation("""D1@Sketch1""", "20"), True)
        For Each equation As CTEqnManager.CTEquation In equations.GetAllEquations()
            Console.WriteLine("Equation: " & equation.Name & " = " & equation.Value)
        Next

        Console.WriteLine("25.4 mm in metres: " & CTUnits.ConvertDocumentUnitValueToMeters(app, part, 25.4))
        Console.WriteLine("1 m in feet and inches: " & CTUnits.CreateFeetInchesString(1, 1))
        Console.WriteLine("Distance (0,0,0)-(3,4,0): " & CTMath.GetDistanceBetweenTwoPoints(New CTMath.CTPoint(0, 0, 0), New CTMath.CTPoint(3, 4, 0)))
    End Sub

End Module
