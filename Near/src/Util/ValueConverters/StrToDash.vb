' Converts a DoubleCollection, such as a dash pattern, into comma-separated text and parses such
' text back into a collection. Convert requires a String target and ConvertBack a DoubleCollection
' target. Blank text becomes an empty collection.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Util.ValueConverters
    <ValueConversion(GetType(String), GetType(DoubleCollection))>
    Public Class StrToDash
        Implements IValueConverter

        Public Function Convert(value As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IValueConverter.Convert
            ' Only a String target is accepted; any other target throws.
            If targetType IsNot GetType(String) Then Throw New InvalidOperationException("The target must be a String")

            ' CType requires the value to be a DoubleCollection; a value of another type throws.
            Dim dc = CType(value, DoubleCollection)
            Dim dashText = String.Empty
            ' Walks from the first entry to the last, so {2, 4, 1} becomes "2,4,1". An empty
            ' collection gives "".
            For i = 0 To dc.Count - 1
                If i = dc.Count - 1 Then
                    ' The last entry is written without a comma, so the text has no
                    ' trailing separator.
                    dashText &= CStr(dc(i))
                Else
                    dashText &= String.Format("{0},", dc(i))
                End If
            Next
            Return dashText
        End Function

        Public Function ConvertBack(value As Object,
                                    targetType As Type,
                                    parameter As Object,
                                    culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
            ' Only a DoubleCollection target is accepted; any other target throws.
            If targetType IsNot GetType(DoubleCollection) Then Throw New InvalidOperationException("The target must be a DoubleCollection")

            Dim asString = DirectCast(value, String)
            Dim dc As New List(Of Double)
            ' Blank or whitespace-only text returns an empty collection and is never handed to the
            ' parser.
            If String.IsNullOrWhiteSpace(asString) Then Return New DoubleCollection(dc)
            ' DoubleCollection.Parse reads numbers separated by commas or spaces, so text such as
            ' "2,4,1" from Convert reads back as the same three entries. Malformed text makes
            ' Parse throw.
            Return DoubleCollection.Parse(asString)
        End Function
    End Class
End Namespace
