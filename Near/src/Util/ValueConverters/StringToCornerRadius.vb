' Turns a CornerRadius into compact text and parses that text back. A uniform radius is written as
' a single number, and any other radius as four numbers separated by semicolons in
' TopLeft;TopRight;BottomRight;BottomLeft order. ConvertBack accepts exactly these two shapes and
' returns Nothing for text it cannot parse instead of throwing.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Util.ValueConverters
    <ValueConversion(GetType(String), GetType(CornerRadius))>
    Public Class StringToCornerRadius
        Implements IValueConverter

        Public Function Convert(value As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IValueConverter.Convert
            ' An unset binding returns Nothing before the target check, so in that case even a
            ' wrong target type does not throw.
            If value Is DependencyProperty.UnsetValue Then
                Return Nothing
            End If
            ' Only a String target is accepted; any other target throws.
            If targetType IsNot GetType(String) Then Throw New InvalidOperationException("The target must be a String")
            ' CType unboxes the value to a CornerRadius; a value of another type throws.
            Dim corner = CType(value, CornerRadius)

            ' Compact the representation of the corner radius
            If corner.TopRight = corner.TopLeft AndAlso
            corner.TopLeft = corner.BottomLeft AndAlso
            corner.TopRight = corner.BottomRight Then
                ' For example, CornerRadius(4) gives "4". String.Format here and Double.TryParse
                ' in ConvertBack both use the current culture.
                Return String.Format("{0}", corner.TopLeft)
            Else ' Topleft;TopRight;BottomRight;BottomLeft
                ' For example, corners 1, 2, 3 and 4 as TopLeft, TopRight, BottomRight and
                ' BottomLeft give "1;2;3;4". This is the order the four-argument CornerRadius
                ' constructor takes in ConvertBack.
                Return String.Format("{0};{1};{2};{3}",
                                     corner.TopLeft, corner.TopRight, corner.BottomRight, corner.BottomLeft)
            End If
        End Function

        Public Function ConvertBack(value As Object,
                                    targetType As Type,
                                    parameter As Object,
                                    culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
            ' Only a CornerRadius target is accepted; any other target throws.
            If targetType IsNot GetType(CornerRadius) Then
                Throw New InvalidOperationException("The target must be a CornerRadius")
            End If
            ' RemoveEmptyEntries drops blank pieces, so "1;;2;3;4" still counts as four parts.
            ' Text such as "1;2" has two parts, matches neither case and falls through.
            Dim parts = DirectCast(value, String).Split({";"}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 1 Then ' The number case
                Dim tempValue As Double
                ' The split entry is parsed here, so "4;" gives a radius of 4 on every corner.
                If Not Double.TryParse(parts(0), tempValue) Then Return Nothing
                Return New CornerRadius(tempValue)
            ElseIf parts.Length = 4 Then ' The list case
                Dim topLeft As Double
                Dim topRight As Double
                Dim bottomRight As Double
                Dim bottomLeft As Double
                ' A single corner that cannot be parsed, as in "1;x;3;4", rejects the whole text.
                If Not Double.TryParse(parts(0), topLeft) Then Return Nothing
                If Not Double.TryParse(parts(1), topRight) Then Return Nothing
                If Not Double.TryParse(parts(2), bottomRight) Then Return Nothing
                If Not Double.TryParse(parts(3), bottomLeft) Then Return Nothing
                Return New CornerRadius(topLeft, topRight, bottomRight, bottomLeft)
            End If
            ' Text with zero, two, three, or five or more parts reaches this line and gives
            ' Nothing.
            Return Nothing
        End Function
    End Class
End Namespace
