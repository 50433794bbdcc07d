' Keeps the display settings of one system box on the tactical map: position, size, line
' thickness, region label, shape, colour choice, corner radius, font sizes and list offsets. Each
' setter goes through the base class's SetProperty. The ShouldSerialize methods follow the
' ShouldSerialize<Name> convention that serializers such as XmlSerializer honour, so a property is
' written only when it differs from its field initializer. X, Y and LineThickness are never
' written, and RegionName has no such method. Clone copies all twenty-one properties into a new
' instance.
Imports System.Windows

Imports Talmedor.Util
Namespace Models.TacticalMap
    Public Class TacticalSystemSettings
        Inherits NotifyPropertyChangedExtObject
        Implements ICloneable
        ''' <summary>
        ''' Position is kept in memory only: ShouldSerializeX and ShouldSerializeY always return
        ''' False.
        ''' </summary>
        Private _x As Double
        Public Property X As Double
            Set
                SetProperty(_x, Value)
            End Set
            Get
                Return _x
            End Get
        End Property

        Private _y As Double
        Public Property Y As Double
            Set
                SetProperty(_y, Value)
            End Set
            Get
                Return _y
            End Get
        End Property

        ''' <summary>
        ''' Default 4. Like X and Y it is never serialized, so a freshly loaded object holds 4 here
        ''' until it is set afterwards.
        ''' </summary>
        Protected _lineThickness As Double = 4
        Public Property LineThickness As Double
            Set
                SetProperty(_lineThickness, Value)
            End Set
            Get
                Return _lineThickness
            End Get
        End Property

        ''' <summary>
        ''' The 200 and 88 defaults for width and height are repeated in ShouldSerializeWidth and
        ''' ShouldSerializeHeight. If only the initializer changed, say to 250, a width of 200 would
        ''' be dropped on save and reload as 250.
        ''' </summary>
        Protected _width As Double = 200
        Public Property Width As Double
            Set
                SetProperty(_width, Value)
            End Set
            Get
                Return _width
            End Get
        End Property

        Protected _height As Double = 88
        Public Property Height As Double
            Set
                SetProperty(_height, Value)
            End Set
            Get
                Return _height
            End Get
        End Property

        ''' <summary>
        ''' The only property with no ShouldSerialize method, so whether it is written is left to
        ''' the serializer's own rules.
        ''' </summary>
        Private _regionName As String
        Public Property RegionName As String
            Set
                SetProperty(_regionName, Value)
            End Set
            Get
                Return _regionName
            End Get
        End Property

        ''' <summary>
        ''' False is the default, so the flag is written only when True. RectangularForm and
        ''' UseAlternateColor follow the same rule.
        ''' </summary>
        Private _showRegionName As Boolean
        Public Property ShowRegionName As Boolean
            Set
                SetProperty(_showRegionName, Value)
            End Set
            Get
                Return _showRegionName
            End Get
        End Property

        Private _rectangularForm As Boolean
        Public Property RectangularForm As Boolean
            Set
                SetProperty(_rectangularForm, Value)
            End Set
            Get
                Return _rectangularForm
            End Get
        End Property

        Private _useAlternateColor As Boolean
        Public Property UseAlternateColor As Boolean
            Set
                SetProperty(_useAlternateColor, Value)
            End Set
            Get
                Return _useAlternateColor
            End Get
        End Property

        ''' <summary>
        ''' Default 1, written only for other values.
        ''' </summary>
        Private _alternateColorId As Integer = 1
        Public Property AlternateColorId As Integer
            Set
                SetProperty(_alternateColorId, Value)
            End Set
            Get
                Return _alternateColorId
            End Get
        End Property

        ''' <summary>
        ''' Uniform radius of 20 on every corner.
        ''' </summary>
        Private _cornerRadius As CornerRadius = New CornerRadius(20)
        Public Property CornerRadius As CornerRadius
            Set
                SetProperty(_cornerRadius, Value)
            End Set
            Get
                Return _cornerRadius
            End Get
        End Property

        ''' <summary>
        ''' System and region name sizes default to 22. The statistics, character name and count
        ''' sizes below default to 18.
        ''' </summary>
        Private _systemNameFontSize As Double = 22
        Public Property SystemNameFontSize As Double
            Set
                SetProperty(_systemNameFontSize, Value)
            End Set
            Get
                Return _systemNameFontSize
            End Get
        End Property

        Private _regionNameFontSize As Double = 22
        Public Property RegionNameFontSize As Double
            Set
                SetProperty(_regionNameFontSize, Value)
            End Set
            Get
                Return _regionNameFontSize
            End Get
        End Property

        Private _statisticsFontSize As Double = 18
        Public Property StatisticsFontSize As Double
            Set
                SetProperty(_statisticsFontSize, Value)
            End Set
            Get
                Return _statisticsFontSize
            End Get
        End Property

        Private _characterNameFontSize As Double = 18
        Public Property CharacterNameFontSize As Double
            Set
                SetProperty(_characterNameFontSize, Value)
            End Set
            Get
                Return _characterNameFontSize
            End Get
        End Property

        Private _hostileCountFontSize As Double = 18
        Public Property HostileCountFontSize As Double
            Set
                SetProperty(_hostileCountFontSize, Value)
            End Set
            Get
                Return _hostileCountFontSize
            End Get
        End Property

        Private _structureCountFontSize As Double = 18
        Public Property StructureCountFontSize As Double
            Set
                SetProperty(_structureCountFontSize, Value)
            End Set
            Get
                Return _structureCountFontSize
            End Get
        End Property

        Private _friendlyCountFontSize As Double = 18
        Public Property FriendlyCountFontSize As Double
            Set
                SetProperty(_friendlyCountFontSize, Value)
            End Set
            Get
                Return _friendlyCountFontSize
            End Get
        End Property

        ''' <summary>
        ''' Default 15. The two count offsets below default to 0, and each offset is written only
        ''' when it differs from its default.
        ''' </summary>
        Private _characterListOffset As Double = 15
        Public Property CharacterListOffset As Double
            Set
                SetProperty(_characterListOffset, Value)
            End Set
            Get
                Return _characterListOffset
            End Get
        End Property

        Private _hostileCountOffset As Double = 0
        Public Property HostileCountOffset As Double
            Set
                SetProperty(_hostileCountOffset, Value)
            End Set
            Get
                Return _hostileCountOffset
            End Get
        End Property

        Private _friendlyCountOffset As Double = 0
        Public Property FriendlyCountOffset As Double
            Set
                SetProperty(_friendlyCountOffset, Value)
            End Set
            Get
                Return _friendlyCountOffset
            End Get
        End Property

        Public Function ShouldSerializeLineThickness() As Boolean
            Return False
        End Function

        Public Function ShouldSerializeX() As Boolean
            Return False
        End Function

        Public Function ShouldSerializeY() As Boolean
            Return False
        End Function

        Public Function ShouldSerializeWidth() As Boolean
            ' Exact Double comparison: 200.0 is omitted, while 200.0001 is written.
            Return Not Width = 200
        End Function

        Public Function ShouldSerializeHeight() As Boolean
            Return Not Height = 88
        End Function

        Public Function ShouldSerializeCharacterListOffset() As Boolean
            ' 15 is left out; 10 or 20 are written.
            Return CharacterListOffset <> 15
        End Function

        Public Function ShouldSerializeHostileCountOffset() As Boolean
            ' Any non-zero offset, positive or negative, is written.
            Return HostileCountOffset <> 0
        End Function

        Public Function ShouldSerializeFriendlyCountOffset() As Boolean
            Return FriendlyCountOffset <> 0
        End Function

        Public Function ShouldSerializeCornerRadius() As Boolean
            ' Uses CornerRadius's equality operator over all four corners, so CornerRadius(20, 20,
            ' 20, 0) counts as changed and is written.
            Return CornerRadius <> New CornerRadius(20)
        End Function

        Public Function ShouldSerializeShowRegionName() As Boolean
            ' Returns the flag itself, so True is written and the default False is left out.
            Return ShowRegionName
        End Function

        Public Function ShouldSerializeRectangularForm() As Boolean
            Return RectangularForm
        End Function

        Public Function ShouldSerializeUseAlternateColor() As Boolean
            Return UseAlternateColor
        End Function

        Public Function ShouldSerializeAlternateColorId() As Boolean
            ' Example: an AlternateColorId of 1 is omitted, while 2 or 0 is written.
            Return Not AlternateColorId = 1
        End Function

        Public Function ShouldSerializeSystemNameFontSize() As Boolean
            ' The same test holds for every font size: the value is omitted only when it exactly
            ' equals its field default, 22 here and 18 for the next five.
            Return Not SystemNameFontSize = 22
        End Function

        Public Function ShouldSerializeRegionNameFontSize() As Boolean
            Return Not RegionNameFontSize = 22
        End Function

        Public Function ShouldSerializeStatisticsFontSize() As Boolean
            Return Not StatisticsFontSize = 18
        End Function

        Public Function ShouldSerializeCharacterNameFontSize() As Boolean
            Return Not CharacterNameFontSize = 18
        End Function

        Public Function ShouldSerializeHostileCountFontSize() As Boolean
            Return Not HostileCountFontSize = 18
        End Function

        Public Function ShouldSerializeStructureCountFontSize() As Boolean
            Return Not StructureCountFontSize = 18
        End Function

        Public Function ShouldSerializeFriendlyCountFontSize() As Boolean
            Return Not FriendlyCountFontSize = 18
        End Function

        Public Function Clone() As Object Implements ICloneable.Clone
            ' Assigning through the setters copies every property, including X, Y and
            ' LineThickness, which are never serialized. All of them are value types or strings,
            ' so the clone shares no mutable state with the original.
            Return New TacticalSystemSettings() With _
                   {
                       .CornerRadius = Me.CornerRadius,
                       .FriendlyCountFontSize = Me.FriendlyCountFontSize,
                       .FriendlyCountOffset = Me.FriendlyCountOffset,
                       .HostileCountFontSize = Me.HostileCountFontSize,
                       .HostileCountOffset = Me.HostileCountOffset,
                       .CharacterListOffset = Me.CharacterListOffset,
                       .CharacterNameFontSize = Me.CharacterNameFontSize,
                       .ShowRegionName = Me.ShowRegionName,
                       .RectangularForm = Me.RectangularForm,
                       .RegionName = Me.RegionName,
                       .RegionNameFontSize = Me.RegionNameFontSize,
                       .StatisticsFontSize = Me.StatisticsFontSize,
                       .StructureCountFontSize = Me.StructureCountFontSize,
                       .SystemNameFontSize = Me.SystemNameFontSize,
                       .UseAlternateColor = Me.UseAlternateColor,
                       .AlternateColorId = Me.AlternateColorId,
                       .Width = Me.Width,
                       .Height = Me.Height,
                       .X = Me.X,
                       .Y = Me.Y,
                       .LineThickness = Me.LineThickness
                   }
        End Function
    End Class
End Namespace
