' Collects the available GUI style sets. Each set is a GuiStyle built from one style-set XAML file
' and carries lists of colour-scheme and control-style XAML files. GetGuiStyles first turns the
' fixed table of packaged resources into sets, then attaches every table entry to the set whose
' Name matches the entry's first item. When a styles folder is given, it adds one set per
' subfolder that holds XAML and fills it from that subfolder's ColorSchemes and ControlStyles
' folders. Packaged entries are pack URIs marked Page, and folder entries are plain file paths
' marked File.
Imports Talmedor.Styling.Enums

Namespace Styling
Public Class StyleResourceManager
  ''' <summary>
  ''' Each tuple holds the style set name, the kind of resource and its pack URI inside the Talmedor
  ''' assembly. Only ControlStyleSet rows create sets. The other rows join a set by matching their
  ''' first item against the GuiStyle's Name, so a row whose name matches no set is left out. Row
  ''' order is kept, which makes Green the first colour scheme of Default.
  ''' </summary>
  Private Shared ReadOnly _ResourceFiles As New List(Of Tuple(Of String, ResourceTypes, String)) From
  {
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyleSet, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/Default.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ColorScheme, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ColorSchemes/Green.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ColorScheme, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ColorSchemes/Gallente.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ColorScheme, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ColorSchemes/DarkSky.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ColorScheme, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ColorSchemes/Nyx's Purple.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ColorScheme, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ColorSchemes/Caldari.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultDataGrid.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultProgressBar.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultTextBox.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultComboBox.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultExpander.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultCloseButton.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultCutOffBorder.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultSeparator.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultTitleDecorator.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultTitleTextBlock.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultThemedTextBlock.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultAnimateButton.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultClickableTextBlock.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultPopUpToolTip.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultTreeViewTabControl.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultZoomAndPanControl.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultCornerStyledButton.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultButton.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultHiddenButton.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultThemedGroupBox.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultThemedCheckBox.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultNormalCheckBox.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultScrollBar.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultThemedItemsControl.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultNormalTextBlock.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultNormalLabel.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultThemedGrid.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultThemedTabControl.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultPlusButton.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultCrossButton.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultContextMenu.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/WorkSpaceListBox.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/ZoomAndPanContentControl.xaml"),
    New Tuple(Of String, ResourceTypes, String)("Default", ResourceTypes.ControlStyle, "pack://application:,,,/Talmedor;component/Resources/Styling/Default/ControlStyles/DefaultAlternateHiddenButton.xaml")
  }

  ''' <summary>
  ''' Returns built-in sets first, then folder sets in directory enumeration order. With a null,
  ''' blank or missing stylesLocation, only the built-in sets are returned. Nothing is cached, so
  ''' every call rereads the folder and builds new GuiStyle objects.
  ''' </summary>
  Public Shared Function GetGuiStyles(Optional stylesLocation As String = Nothing) As List(Of GuiStyle)
    Dim styleInfos As New List(Of GuiStyle)

    ' Add default styles.
    For Each _file In _ResourceFiles
      ' First pass: one GuiStyle per ControlStyleSet row, which with the table as it stands is the
      ' single Default set.
      If _file.Item2 = ResourceTypes.ControlStyleSet Then
        styleInfos.Add(New GuiStyle(New ResourceFile(_file.Item3, ResourceFileTypes.Page, ResourceTypes.ControlStyleSet)))
      End If
    Next

    ' This second pass runs after all sets exist, so a set picks up its rows wherever they sit in
    ' the table.
    For Each style In styleInfos
      For Each _file In _ResourceFiles
        If _file.Item1 = style.Name Then
          Select Case _file.Item2
            ' The set's own file is already the GuiStyle's source, so it is not added to either
            ' list.
            Case ResourceTypes.ControlStyleSet
            Case ResourceTypes.ColorScheme
              ' Built-in resources are marked ResourceFileTypes.Page because their URI addresses a
              ' compiled resource in the assembly, not a file on disk.
              style.ColorSchemes.Add(New ResourceFile(_file.Item3, ResourceFileTypes.Page, _file.Item2))
            Case ResourceTypes.ControlStyle
              style.ControlStyles.Add(New ResourceFile(_file.Item3, ResourceFileTypes.Page, _file.Item2))
          End Select
        End If
      Next
    Next

    ' The expected layout is, for example, stylesLocation\Dark\Dark.xaml with
    ' Dark\ColorSchemes\Blue.xaml and Dark\ControlStyles\Button.xaml, where each immediate
    ' subfolder is one candidate set.
    If Not String.IsNullOrWhiteSpace(stylesLocation) AndAlso IO.Directory.Exists(stylesLocation) Then
      For Each directory In IO.Directory.EnumerateDirectories(stylesLocation)
        ' EnumerateFiles with this pattern looks only at the set folder's top level, so files
        ' inside ColorSchemes or ControlStyles are never taken as the set file.
        Dim _styleSetResources = IO.Directory.EnumerateFiles(directory, "*.xaml")
        ' The first *.xaml the enumeration returns becomes the set file, so a folder with several
        ' top-level XAML files gets an order-dependent pick. A folder with none adds no set.
        If Not _styleSetResources.Count = 0 Then styleInfos.Add(New GuiStyle(New ResourceFile(_styleSetResources(0), ResourceFileTypes.File, ResourceTypes.ControlStyleSet)))

        For Each subDirectory In IO.Directory.EnumerateDirectories(directory)
          Dim info = New IO.DirectoryInfo(subDirectory)
          ' The parent of each inner folder is the set folder itself, so its name (Dark in the
          ' example) is what must equal the GuiStyle's Name.
          Dim currentSet = info.Parent.Name
          Dim currentStyle As GuiStyle = Nothing

          ' The loop does not stop at the first hit, so if several sets share the name, the one
          ' added last receives the files.
          For Each style In styleInfos
            If style.Name = currentSet Then
              currentStyle = style
            End If
          Next

          ' Reached when the set folder had no top-level XAML or its style reports a different
          ' Name; that folder's resources are then skipped.
          If currentStyle Is Nothing Then Continue For

          ' Only folders named ColorSchemes or ControlStyles are read, and only their top-level
          ' *.xaml files; other folders and deeper levels are ignored.
          If info.Name = "ColorSchemes" Then
            For Each _file In IO.Directory.EnumerateFiles(subDirectory, "*.xaml")
              currentStyle.ColorSchemes.Add(New ResourceFile(_file, ResourceFileTypes.File, ResourceTypes.ColorScheme))
            Next

          ElseIf info.Name = "ControlStyles" Then
            For Each _file In IO.Directory.EnumerateFiles(subDirectory, "*.xaml")
              currentStyle.ControlStyles.Add(New ResourceFile(_file, ResourceFileTypes.File, ResourceTypes.ControlStyle))
            Next
          End If
        Next
      Next
    End If

    ' Built-in sets come first, since the folder sets are only appended after both passes over the
    ' table.
    Return styleInfos
  End Function

End Class
End Namespace
