' Formats a StructureInfo as one short line: a public or private tag, the type name and the
' structure name. A missing value, or a value of another type, is shown as "Unknown" instead of
' failing.
Imports System.Globalization
Imports Near.Services.Core.Models.ESI.Universe
Namespace Util.ValueConverters
    Public Class StructureInfoToCompact
        Implements System.Windows.Data.IValueConverter

        Public Function Convert(ByVal value As Object,
                                ByVal targetType As Type,
                                ByVal parameter As Object,
                                ByVal culture As CultureInfo) As Object _
            Implements System.Windows.Data.IValueConverter.Convert

            ' Only a String target is accepted; any other target throws.
            If targetType IsNot GetType(String) Then Throw New InvalidOperationException("The target must be a String")
            ' TryCast returns Nothing for any value that is not a StructureInfo, including an
            ' unset binding, so all such input ends at the "Unknown" text.
            Dim structureInfo = TryCast(value, StructureInfo)
            If structureInfo Is Nothing Then Return "Unknown"

            ' IsPublic chooses the tag. For example, a public structure of type "Market" named
            ' "Hub" gives "[Pu] Market - Hub", and a private one gives "[Pr] Market - Hub".
            Return String.Format("{0} {1} - {2}",
                                 IIf(structureInfo.IsPublic, "[Pu]", "[Pr]"),
                                 structureInfo.TypeName,
                                 structureInfo.StructureName)
        End Function

        Public Function ConvertBack(ByVal value As Object,
                                    ByVal targetType As Type,
                                    ByVal parameter As Object,
                                    ByVal culture As CultureInfo) As Object _
            Implements System.Windows.Data.IValueConverter.ConvertBack
            Return New NotImplementedException()
        End Function
    End Class
End Namespace
