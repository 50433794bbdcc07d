' Turns a bound FileInformation into True when one is set and its Name is not "Default", and into
' False otherwise. Convert accepts only a Boolean target, and ConvertBack accepts only a
' FileInformation target.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Talmedor.FileSystem

Namespace Util.ValueConverters
    <ValueConversion(GetType(FileInformation), GetType(Boolean))>
    Public Class NotNothingAndNotDefault
        Implements IValueConverter

        Public Function Convert(value As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IValueConverter.Convert
            ' Binding to any other target type throws here instead of returning a Boolean that the
            ' target could not use.
            If targetType IsNot GetType(Boolean) Then Throw New InvalidOperationException("The target must be a Boolean")
            ' An unset binding counts as no file, so it gives False.
            If value Is DependencyProperty.UnsetValue Then Return False

            Dim fileInfo = CType(value, FileInformation)

            ' AndAlso short-circuits, so Name is read only when a file is present. For example, a
            ' file named "Main" gives True and one named "Default" gives False.
            Return fileInfo IsNot Nothing AndAlso fileInfo.Name <> "Default"
        End Function

        Public Function ConvertBack(value As Object,
                                    targetType As Type,
                                    parameter As Object,
                                    culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
            If targetType IsNot GetType(FileInformation) Then Throw New InvalidOperationException("The target must be a FileInformation")
            Return New NotImplementedException()
        End Function
    End Class
End Namespace
