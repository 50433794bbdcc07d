' Holds the tactical map view model in one shared application-wide property.
Imports Near.ViewModels

Namespace Core
    Public Class ViewModelLocator

        Public Shared Property TacticalMapViewModel As TacticalMapViewModel

    End Class
End Namespace
