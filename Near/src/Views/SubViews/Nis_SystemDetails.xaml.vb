Namespace Views.SubViews
''' <summary>
''' Interaction logic for Nis_SystemDetails.xaml
''' </summary>
Public Class Nis_SystemDetails

#Region "Constructors"

    ''' <summary>
    ''' Nothing is set up beyond the designer call; content comes from XAML.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region

End Class
End Namespace
