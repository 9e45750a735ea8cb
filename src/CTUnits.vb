Imports System.Windows.Forms
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

''' <summary>
''' Contains helper methods for conversions.
''' </summary>
Public Class CTUnits

    ''' <summary>
    ''' The amount of inches (in) in meters (m).
    ''' </summary>
    Private Const MetersToInchesFactor As Double = 39.3701

    ''' <summary>
    ''' The amount of meters (m) in inches (in).
    ''' </summary>
    Private Const InchesToMetersFactor As Double = 0.0254

    ''' <summary>
    ''' The amount of pounds (lbs) in kilograms (kg). 
    ''' </summary>
    Private Const KilogramsToPoundsFactor As Double = 2.205

    ''' <summary>
    ''' Converts the given value in meters into length in inches.
    ''' </summary>
    ''' <param name="value">The value to convert [m].</param>
    ''' <param name="roundDecimals">The number of decimals to round to.</param>
    ''' <returns>The rounded length in inches.</returns>
    Public Shared Function ConvertMetersToInches(value As Double, Optional roundDecimals As Integer = 0) As Double
        ' 39.3701 is 1/0.0254 rounded to four decimals, so converting 1 m to inches and back gives
        ' 39.3701 × 0.0254 = 1.00000054 m. Math.Round rounds ties to even by default, so 2.5 gives
        ' 2 and 3.5 gives 4.
        Return Math.Round(value * MetersToInchesFactor, roundDecimals)
    End Function

    ''' <summary>
    ''' Converts the given value in inches into length in meters.
    ''' </summary>
    ''' <param name="value">The value to convert [in].</param>
    ''' <param name="roundDecimals">The number of decimals to round to.</param>
    ''' <returns>The rounded length in meters.</returns>
    Public Shared Function ConvertInchesToMeters(value As Double, Optional roundDecimals As Integer = 0) As Double
        ' With the default of 0 decimals the result is whole meters: 30 in is 0.762 m and is
        ' returned as 1.
        Return Math.Round(value * InchesToMetersFactor, roundDecimals)
    End Function

    ''' <summary>
    ''' Converts the given value in kilograms into mass in pounds.
    ''' </summary>
    ''' <param name="value">The value to convert [kg].</param>
    ''' <param name="roundDecimals">The number of decimals to round to.</param>
    ''' <returns>The rounded mass in pounds.</returns>
    Public Shared Function ConvertKilogramsToPounds(value As Double, Optional roundDecimals As Integer = 0) As Double
        ' 10 kg gives 22.05 lb, which is returned as 22 at the default of 0 decimals.
        Return Math.Round(value * KilogramsToPoundsFactor, roundDecimals)
    End Function

    ''' <summary>
    ''' Converts the meters value to inches and then creates a Feet+Inch string from it.
    ''' </summary>
    ''' <param name="value">The value to convert [m].</param>
    ''' <param name="roundDecimals">The number of decimals to round to.</param>
    ''' <returns>The Feet+Inch string.</returns>
    Public Shared Function CreateFeetInchesString(value As Double, Optional roundDecimals As Integer = 0) As String
        ' Rounding happens in inches before the split, so 1 m with one decimal becomes 39.4 in.
        value = ConvertMetersToInches(value, roundDecimals)

        ' Mod keeps the fraction and CInt rounds to the nearest whole number, ties to even. So
        ' 39.4 in gives 3 in and 3 ft, written "3ft 3in".
        Dim inches As Integer = CInt(value Mod 12)
        Dim feet As Integer = CInt(Math.Truncate(value / 12))
        ' CInt can round a remainder such as 11.7 up to 12. Then 35.7 in would read 2 ft 12 in, so
        ' it is carried to 3 ft 0 in.
        If inches = 12 Then
            feet += 1
            inches = 0
        End If

        ' Whole feet omit the inch part, giving "3ft" instead of "3ft 0in".
        If inches = 0 Then
            Return feet.ToString() & "ft"
        Else
            Return feet.ToString() & "ft " & inches.ToString() & "in"
        End If
    End Function

    ''' <summary>
    ''' Converts the given Document value into meters.
    ''' </summary>
    ''' <param name="swApp">The <see cref="SldWorks"/> interop pointer.</param>
    ''' <param name="model">The <see cref="ModelDoc2"/> interop pointer to get user unit information.</param>
    ''' <param name="docValue">The value to convert [m].</param>
    ''' <returns>The value in meters.</returns>
    Public Shared Function ConvertDocumentUnitValueToMeters(swApp As SldWorks, model As ModelDoc2, docValue As Double) As Double
        Try
            ' Missing inputs return NaN. Callers must test with Double.IsNaN, because NaN compares
            ' unequal to every value, itself included.
            If swApp Is Nothing OrElse model Is Nothing Then
                Return Double.NaN
            End If

            Dim userUnit = CType(swApp.GetUserUnit(CInt(swUserUnitsType_e.swLengthUnit)), UserUnit)
            ' The unit object takes the document's length unit, so docValue is read in the model's
            ' units, not in the application default.
            userUnit.SpecificUnitType = model.LengthUnit

            Return userUnit.ConvertDoubleToSystemValue(docValue)
        Catch ex As Exception
            ' Every exception is shown to the user and turned into NaN, so callers never receive
            ' the exception itself.
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf & ex.Message & vbLf & vbLf & ex.StackTrace, MessageBoxIcon.Error)
            Return Double.NaN
        End Try
    End Function

    ''' <summary>
    ''' Converts the given value in meters into the current Document unit.
    ''' </summary>
    ''' <param name="swApp">The <see cref="SldWorks"/> interop pointer.</param>
    ''' <param name="model">The <see cref="ModelDoc2"/> interop pointer to get user unit information.</param>
    ''' <param name="valueMeter">The value to convert [m].</param>
    ''' <returns>The value in Document units.</returns>
    Public Shared Function ConvertMetersToDocumentUnitValue(swApp As SldWorks, model As ModelDoc2, valueMeter As Double) As Double
        Dim valueUnit As Double = 0.0

        Try
            If swApp Is Nothing OrElse model Is Nothing Then
                Return Double.NaN
            End If

            Dim unit = model.LengthUnit
            ' Feet-inch output is text with separate feet and inch parts and is not parsed into
            ' one number here. It returns NaN instead.
            If unit = swLengthUnit_e.swFeetInches Then
                Return Double.NaN
            End If

            Dim userUnit = CType(swApp.GetUserUnit(CInt(swUserUnitsType_e.swLengthUnit)), UserUnit)
            userUnit.SpecificUnitType = unit
            ' SignificantDigits keeps the value from GetUserUnit unless the decimal display reads
            ' swDECIMAL, in which case the decimal places preference supplies it.
            If model.Extension.GetUserPreferenceInteger(CInt(swUserPreferenceIntegerValue_e.swUnitsLinearDecimalDisplay), CInt(swUserPreferenceOption_e.swDetailingNoOptionSpecified)) = swFractionDisplay_e.swDECIMAL Then
                userUnit.SignificantDigits = model.Extension.GetUserPreferenceInteger(CInt(swUserPreferenceIntegerValue_e.swUnitsLinearDecimalPlaces), CInt(swUserPreferenceOption_e.swDetailingNoOptionSpecified))
            End If

            ' False requests text without the unit name, so the text can be parsed as a number.
            Dim valueUnitStr As String = userUnit.ConvertToUserUnit(valueMeter, False, True)
            ' TryParse uses the current culture, so a decimal separator that does not match it
            ' yields NaN.
            Dim success = Double.TryParse(valueUnitStr, valueUnit)
            If Not success Then
                Return Double.NaN
            End If

            ' The rounding uses the same digit count as the text. A count outside 0 to 15 makes
            ' Math.Round throw, which ends in the catch block.
            Return Math.Round(valueUnit, userUnit.SignificantDigits)
        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf & ex.Message & vbLf & vbLf & ex.StackTrace, MessageBoxIcon.Error)
            Return Double.NaN
        End Try
    End Function

    ''' <summary>
    ''' Converts the given value in meters into the current Document unit string.
    ''' </summary>
    ''' <param name="swApp">The <see cref="SldWorks"/> interop pointer.</param>
    ''' <param name="model">The <see cref="ModelDoc2"/> interop pointer to get user unit information.</param>
    ''' <param name="valueMeter">The value to convert [m].</param>
    ''' <returns>The Document unit string.</returns>
    Public Shared Function ConvertMetersToDocumentUnitString(swApp As SldWorks, model As ModelDoc2, valueMeter As Double) As String
        Try
            If swApp Is Nothing OrElse model Is Nothing Then
                ' Failures here return Nothing rather than NaN.
                Return Nothing
            End If

            Dim userUnit = CType(swApp.GetUserUnit(CInt(swUserUnitsType_e.swLengthUnit)), UserUnit)
            userUnit.SpecificUnitType = model.LengthUnit
            ' The decimal display is read twice. swDECIMAL sets significant digits, swFRACTION
            ' switches to fraction rounding with FractionValue from the fraction denominator, and
            ' any other value keeps the unit object's defaults.
            If model.Extension.GetUserPreferenceInteger(CInt(swUserPreferenceIntegerValue_e.swUnitsLinearDecimalDisplay), CInt(swUserPreferenceOption_e.swDetailingNoOptionSpecified)) = swFractionDisplay_e.swDECIMAL Then
                userUnit.SignificantDigits = model.Extension.GetUserPreferenceInteger(CInt(swUserPreferenceIntegerValue_e.swUnitsLinearDecimalPlaces), CInt(swUserPreferenceOption_e.swDetailingNoOptionSpecified))
            ElseIf model.Extension.GetUserPreferenceInteger(CInt(swUserPreferenceIntegerValue_e.swUnitsLinearDecimalDisplay), CInt(swUserPreferenceOption_e.swDetailingNoOptionSpecified)) = swFractionDisplay_e.swFRACTION Then
                userUnit.RoundToFraction = True
                userUnit.FractionBase = swFractionDisplay_e.swFRACTION
                userUnit.FractionValue = model.Extension.GetUserPreferenceInteger(CInt(swUserPreferenceIntegerValue_e.swUnitsLinearFractionDenominator), CInt(swUserPreferenceOption_e.swDetailingNoOptionSpecified))
            End If

            ' Unlike the numeric version, feet-inch documents are handled here, because the text
            ' is returned as it is and never parsed.
            Return userUnit.ConvertToUserUnit(valueMeter, False, True)
        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf & ex.Message & vbLf & vbLf & ex.StackTrace, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts the given double value into a string with decimal places.
    ''' </summary>
    ''' <param name="value">The double value.</param>
    ''' <param name="decimalPlaces">Number of decimal places.</param>
    ''' <returns>The String value.</returns>
    Public Shared Function ConvertDoubleToStringWithDecimalPlaces(value As Double, decimalPlaces As Integer) As String
        Try
            ' Zero or negative places fall back to the default ToString, with no fixed number of
            ' decimals.
            If decimalPlaces <= 0 Then
                Return value.ToString()
            End If

            Dim precision As String = "0"
            Dim format As String = precision
            ' The loop adds decimalPlaces - 1 zeros to the first one. So 3 places give
            ' "{0:0.000}", and 1.5 becomes "1.500" with the current culture's separator.
            For i As Integer = 1 To decimalPlaces - 1
                format &= precision
            Next

            format = "{0:0." & format & "}"
            Return String.Format(format, value)
        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf & ex.Message & vbLf & vbLf & ex.StackTrace, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts meters in feet and inch string.
    ''' </summary>
    ''' <param name="swApp">The <see cref="SldWorks"/> interop pointer.</param>
    ''' <param name="model">The <see cref="ModelDoc2"/> interop pointer to get user unit information.</param>
    ''' <param name="value">The value to convert [m].</param>
    ''' <param name="fractionValue">The fractional value or -1 if the curent setting should be used.</param>
    ''' <returns>The value in feet and inch string in the default unit format.</returns>
    Public Shared Function ConvertMetersInFeetInchString(swApp As SldWorks, model As ModelDoc2, value As Double, fractionValue As Integer) As String
        Try
            If swApp Is Nothing OrElse model Is Nothing Then
                Return Nothing
            End If

            Dim userUnit = CType(swApp.GetUserUnit(CInt(swUserUnitsType_e.swLengthUnit)), UserUnit)
            ' The unit is forced to feet-inches whatever the document's own length unit is.
            userUnit.SpecificUnitType = CInt(swLengthUnit_e.swFeetInches)
            userUnit.FractionBase = swFractionDisplay_e.swFRACTION
            userUnit.RoundToFraction = True
            ' The document's fraction denominator is read first, so fractionValue can override it
            ' afterwards.
            userUnit.FractionValue = model.Extension.GetUserPreferenceInteger(CInt(swUserPreferenceIntegerValue_e.swUnitsLinearFractionDenominator), CInt(swUserPreferenceOption_e.swDetailingNoOptionSpecified))
            ' Only positive values override it. 0 or -1 keep the document setting.
            If fractionValue > 0 Then
                userUnit.FractionValue = fractionValue
            End If

            Return userUnit.ConvertToUserUnit(value, False, True)
        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf & ex.Message & vbLf & vbLf & ex.StackTrace, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts a feet inch string into meters.
    ''' </summary>
    ''' <param name="swApp">The <see cref="SldWorks"/> interop pointer.</param>
    ''' <param name="feeetInch">The value in feet and inch string to convert [".</param>
    ''' <returns>The string value as double in [m].</returns>
    Public Shared Function ConvertFeetInchStringToMeters(swApp As SldWorks, feeetInch As String) As Double
        Try
            If swApp Is Nothing Then
                Return Double.NaN
            End If

            Dim userUnit = CType(swApp.GetUserUnit(CInt(swUserUnitsType_e.swLengthUnit)), UserUnit)
            ' The input is read as feet-inches whatever the document's length unit is.
            userUnit.SpecificUnitType = CInt(swLengthUnit_e.swFeetInches)

            Dim dbl As Double = 0.0
            ' ConvertToSystemValue writes the result into dbl and reports success. Text it cannot
            ' read returns NaN rather than 0.
            Dim success = userUnit.ConvertToSystemValue(feeetInch, dbl)

            If Not success Then
                Return Double.NaN
            End If

            Return dbl
        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf & ex.Message & vbLf & vbLf & ex.StackTrace, MessageBoxIcon.Error)
            Return Double.NaN
        End Try
    End Function

End Class
