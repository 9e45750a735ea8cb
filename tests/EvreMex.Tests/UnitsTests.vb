Imports System.Globalization
Imports System.Threading

Public Class UnitsTests

    ' A document in the given length unit with the given integer preferences (number, value pairs).
    Private Shared Function Doc(unit As swLengthUnit_e, ParamArray prefs As Integer()) As ModelDoc2
        ' The preferences are read in pairs. For example, Doc(swMM, 48, 1, 49, 3) sets preference
        ' 48 to 1 and preference 49 to 3.
        Dim model As New ModelDoc2 With {.LengthUnit = unit}
        For i = 0 To prefs.Length - 1 Step 2
            model.UserPreferences(prefs(i)) = prefs(i + 1)
        Next
        Return model
    End Function

    <Fact>
    Public Sub FactorConversions_RoundToGivenDecimals()
        ' 1 m = 39.3701 in, which rounds to 39.37 at 2 decimals.
        Assert.Equal(39.37, CTUnits.ConvertMetersToInches(1, 2))
        Assert.Equal(1.0, CTUnits.ConvertInchesToMeters(30)) ' 0.762 m at the default 0 decimals
        Assert.Equal(0.762, CTUnits.ConvertInchesToMeters(30, 3))
        ' 10 kg = 22.046 lb, which gives 22.05 at 2 decimals and 22 at the default of 0.
        Assert.Equal(22.05, CTUnits.ConvertKilogramsToPounds(10, 2))
        Assert.Equal(22.0, CTUnits.ConvertKilogramsToPounds(10))
    End Sub

    <Fact>
    Public Sub CreateFeetInchesString_SplitsAndCarriesWholeFeet()
        ' 1 m = 39.37 in = 3 ft 3.37 in, and the inches are shown as 3.
        Assert.Equal("3ft 3in", CTUnits.CreateFeetInchesString(1, 1))
        ' 0.9144 m is exactly 36 in, and a zero inch part is left out.
        Assert.Equal("3ft", CTUnits.CreateFeetInchesString(0.9144))
        ' 35.7 in: the remainder 11.7 rounds to 12 and is carried into the feet.
        Assert.Equal("3ft", CTUnits.CreateFeetInchesString(0.90678, 1))
    End Sub

    <Fact>
    Public Sub ConvertDoubleToStringWithDecimalPlaces_FixedPlacesInCurrentCulture()
        ' The culture is saved and restored in Finally, so later tests on this thread keep their
        ' own culture.
        Dim saved = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
            Assert.Equal("1.500", CTUnits.ConvertDoubleToStringWithDecimalPlaces(1.5, 3))
            Assert.Equal("2.0", CTUnits.ConvertDoubleToStringWithDecimalPlaces(2, 1))
            Assert.Equal("1.5", CTUnits.ConvertDoubleToStringWithDecimalPlaces(1.5, 0)) ' no fixed places
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            ' The German culture uses a comma as the decimal separator.
            Assert.Equal("1,500", CTUnits.ConvertDoubleToStringWithDecimalPlaces(1.5, 3))
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub ConvertDocumentUnitValueToMeters_ReadsDocumentUnit()
        Dim app As New SldWorks()
        ' 25.4 mm = 0.0254 m, compared to 12 decimal places.
        Assert.Equal(0.0254, CTUnits.ConvertDocumentUnitValueToMeters(app, Doc(swLengthUnit_e.swMM), 25.4), 12)
        ' A missing application or document gives NaN.
        Assert.True(Double.IsNaN(CTUnits.ConvertDocumentUnitValueToMeters(Nothing, Doc(swLengthUnit_e.swMM), 1)))
        Assert.True(Double.IsNaN(CTUnits.ConvertDocumentUnitValueToMeters(app, Nothing, 1)))
    End Sub

    <Fact>
    Public Sub ConvertMetersToDocumentUnitValue_RoundsToDocumentDigits()
        Dim app As New SldWorks()
        ' Preference 48 = 1: digits from preference 49.
        Assert.Equal(12.346, CTUnits.ConvertMetersToDocumentUnitValue(app, Doc(swLengthUnit_e.swMM, 48, 1, 49, 3), 0.0123456))
        ' Otherwise the unit's own digits (2), whatever 49 holds.
        Assert.Equal(12.35, CTUnits.ConvertMetersToDocumentUnitValue(app, Doc(swLengthUnit_e.swMM, 48, 2, 49, 3), 0.0123456))
        ' A feet-inches document has no single-number value, so the result is NaN.
        Assert.True(Double.IsNaN(CTUnits.ConvertMetersToDocumentUnitValue(app, Doc(swLengthUnit_e.swFEETINCHES), 1)))
        Assert.True(Double.IsNaN(CTUnits.ConvertMetersToDocumentUnitValue(app, Nothing, 1)))
    End Sub

    <Fact>
    Public Sub ConvertMetersToDocumentUnitString_DigitsOrFractions()
        Dim app As New SldWorks()
        Dim m = 0.0857 ' 85.7 mm, 3.374 in
        ' "F3" formats in the current culture, so the expected string is built the same way.
        Assert.Equal((85.7).ToString("F3"), CTUnits.ConvertMetersToDocumentUnitString(app, Doc(swLengthUnit_e.swMM, 48, 1, 49, 3), m))
        ' Preference 48 = 2: nearest 1/(preference 50) in inch units, digits elsewhere.
        Assert.Equal("3 3/8", CTUnits.ConvertMetersToDocumentUnitString(app, Doc(swLengthUnit_e.swINCHES, 48, 2, 50, 8), m))
        ' Fraction mode applies only to inch units. Millimetres fall back to the unit's own 2
        ' digits.
        Assert.Equal((85.7).ToString("F2"), CTUnits.ConvertMetersToDocumentUnitString(app, Doc(swLengthUnit_e.swMM, 48, 2, 50, 8), m))
        ' 1 m = 39.37 in = 3 ft 3.37 in. Rounding 3.37 to the nearest 1/8 gives 3.375, shown as 3
        ' 3/8.
        Assert.Equal("3'-3 3/8""", CTUnits.ConvertMetersToDocumentUnitString(app, Doc(swLengthUnit_e.swFEETINCHES, 48, 2, 50, 8), 1))
        Assert.Null(CTUnits.ConvertMetersToDocumentUnitString(Nothing, Doc(swLengthUnit_e.swMM), 1))
    End Sub

    <Fact>
    Public Sub FeetInchString_GivenOrDocumentFractionAndBack()
        Dim app As New SldWorks()
        Dim model = Doc(swLengthUnit_e.swMM, 50, 16)
        ' Here the remainder of 3.37 in is rounded to the nearest 1/4, which gives 3 1/4.
        Assert.Equal("3'-3 1/4""", CTUnits.ConvertMetersInFeetInchString(app, model, 1, 4))
        ' 0 or -1 keep the document's 1/16.
        Assert.Equal("1'-7 11/16""", CTUnits.ConvertMetersInFeetInchString(app, model, 0.5, -1))
        ' 0.5 m = 19.685 in = 1 ft 7.685 in. Then 7.685 × 16 = 122.96, which rounds to 123/16 = 7
        ' 11/16.
        Assert.Equal("1'-7 11/16""", CTUnits.ConvertMetersInFeetInchString(app, model, 0.5, 0))
        Assert.Null(CTUnits.ConvertMetersInFeetInchString(app, Nothing, 1, 4))

        ' 3 ft 3 3/8 in = 39.375 in, which is then converted to metres.
        Assert.Equal(39.375 * 0.0254, CTUnits.ConvertFeetInchStringToMeters(app, "3'-3 3/8"""), 12)
        Assert.Equal(0.127, CTUnits.ConvertFeetInchStringToMeters(app, "5"), 12) ' a bare number is inches
        ' Text that cannot be parsed gives NaN, as does a missing application.
        Assert.True(Double.IsNaN(CTUnits.ConvertFeetInchStringToMeters(app, "three feet")))
        Assert.True(Double.IsNaN(CTUnits.ConvertFeetInchStringToMeters(Nothing, "3'")))
    End Sub

End Class
