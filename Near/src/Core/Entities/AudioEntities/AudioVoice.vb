' Serializable text-to-speech voice choice: a voice name plus an IETF culture tag, both written as
' XML attributes. It raises change notifications and compares by value, ignoring case.
Imports System.Xml.Serialization
Imports Talmedor.Util

Namespace Core.Entities.AudioEntities

#Region "Audio Voice"

    <Serializable>
    Public Class AudioVoice
        Inherits NotifyPropertyChangedExtObject

        Private _name As String
        Private _culture As String

        <XmlAttribute>
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If _name <> value Then
                    _name = value
                    OnPropertyChanged("Name")
                End If
            End Set
        End Property

        <XmlAttribute>
        Public Property Culture As String
            Get
                Return _culture
            End Get
            Set(value As String)
                If _culture <> value Then
                    _culture = value
                    OnPropertyChanged("Culture")
                End If
            End Set
        End Property

        Public Sub New()

        End Sub

        ''' <summary>
        ''' The tag is stored as given. AudioManager later passes it to CultureInfo and compares it
        ''' with en-US and en-GB.
        ''' </summary>
        Public Sub New(name As String, ietfTag As String)
            _name = name
            _culture = ietfTag
        End Sub

        ''' <summary>
        ''' Two Nothing operands are equal and a single Nothing is unequal. Otherwise both name and
        ''' culture must match ignoring case, so "Voice A"/"EN-US" equals "voice a"/"en-us". A
        ''' non-null operand whose Name or Culture is Nothing throws on ToLowerInvariant.
        ''' </summary>
        Public Shared Operator =(a As AudioVoice, b As AudioVoice) As Boolean
            If a Is Nothing AndAlso b Is Nothing Then Return True
            If (a Is Nothing) AndAlso (Not b Is Nothing) Then Return False
            If (Not a Is Nothing) AndAlso (b Is Nothing) Then Return False
            Return a.Name.ToLowerInvariant = b.Name.ToLowerInvariant AndAlso a.Culture.ToLowerInvariant = b.Culture.ToLowerInvariant
        End Operator

        Public Shared Operator <>(a As AudioVoice, b As AudioVoice) As Boolean
            ' Defined through the equality operator, so the two operators cannot disagree.
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format("{0} - {1}", _name, _culture)
        End Function
    End Class

#End Region
End Namespace
