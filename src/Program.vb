Module Program

    ''' <summary>
    ''' Converts decimal degrees to Degrees, Minutes, Seconds, and cardinal direction.
    ''' </summary>
    ''' <param name="decimalDegrees">Position in decimal degrees.</param>
    ''' <param name="isLatitude">Set True if you're converting latitude; False for longitude.</param>
    ''' <returns>DMS struct with Degrees, Minutes, Seconds, Direction</returns>
    Function DecimalToDMS(decimalDegrees As Double, isLatitude As Boolean) As DMS
        Dim result As New DMS()

        ' Determine cardinal direction
        If isLatitude Then
            ' Zero counts as north because only values strictly below zero give S.
            result.Direction = If(decimalDegrees < 0, "S", "N")
        Else
            result.Direction = If(decimalDegrees < 0, "W", "E")
        End If

        ' Absolute value for calculations
        Dim absValue As Double = Math.Abs(decimalDegrees)

        ' Degrees, Minutes, Seconds calculation logic
        result.Degrees = CInt(Math.Floor(absValue))
        ' For example, 40.7128 gives 40 degrees and 42.768 minutes, which becomes 42 minutes and
        ' 46.08 seconds.
        Dim minutesDecimal As Double = (absValue - result.Degrees) * 60
        ' Flooring leaves a fraction below 1, so minutes stay between 0 and 59.
        result.Minutes = CInt(Math.Floor(minutesDecimal))
        result.Seconds = Math.Round((minutesDecimal - result.Minutes) * 60, 2)
        ' Seconds that round up to 60 carry into the minutes, and 60 minutes into the degrees.
        If result.Seconds >= 60 Then
            result.Seconds = 0
            result.Minutes += 1
            If result.Minutes = 60 Then
                result.Minutes = 0
                result.Degrees += 1
            End If
        End If

        Return result
    End Function

    ' Structure to hold the DMS values and direction
    Structure DMS
        Public Degrees As Integer
        Public Minutes As Integer
        Public Seconds As Double
        Public Direction As String
    End Structure

End Module
