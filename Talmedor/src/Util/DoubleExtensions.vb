Imports System.Runtime.CompilerServices

Namespace Util
    Module DoubleExtensions

        ''' <summary>
        ''' Extension method to check if double is real and not NaN
        ''' </summary>
        ''' <param name="v">System.Double</param>
        ''' <param name="defaultValue">Optional. Default value is 0.0. Is returned if the Double is NaN</param>
        ''' <returns>the double value or defaultValue if it's NaN</returns>
        <Extension()>
        Public Function ToRealNumber(ByVal v As Double, Optional defaultValue As Double = 0.0) As Double
            ' Positive and negative infinity are replaced by defaultValue as well as NaN.
            Return If(Not Double.IsInfinity(v) AndAlso Not Double.IsNaN(v), v, defaultValue)
        End Function

        <Extension()>
        Public Function IsWithinOnePercent(ByVal v As Double, ByVal testValue As Double) As Boolean

            ' Tolerance is relative to testValue: for 200, v must lie strictly between 198 and
            ' 202. Zero or negative testValue never matches.
            Return System.Math.Abs(v - testValue) < 0.01 * testValue

        End Function

    End Module

End Namespace
