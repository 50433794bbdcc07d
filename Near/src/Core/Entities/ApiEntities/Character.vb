' Represents one character on an API key and loads its data into change-notifying properties.
' GetCharacterInfoAsync fills them in a fixed order: character sheet, account status, then
' portrait, corporation logo and alliance logo. The order matters because the corporation and
' alliance IDs come from the sheet. The first response with errors returns False and leaves the
' properties already set in place. Until the sheet loads, GetSkillLevel returns 0.
Imports System.Windows.Media.Imaging
Imports Near.Core.Entities.ApiEntities.Enums
Imports Services.EveOnline.DataEntities.Account
Imports Services.EveOnline.DataEntities.Character
Imports Services.EveOnline.DataEntities.Character.CharacterSubClasses
Imports Services.EveOnline.Enums
Imports Services.EveOnline.EndPoints
Imports Services.EveOnline.Responses


Namespace Core.Entities.ApiEntities
  <Serializable()> Public Class Character
    Inherits ApiEntity

#Region "Declarations"
#Region "Fields"
    ''' <summary>
    ''' The three images are NonSerialized, so after deserialization they are Nothing until
    ''' GetCharacterInfoAsync runs again. The sheet, account status and strings are serialized with
    ''' the object.
    ''' </summary>
    <NonSerialized()> Private _portrait As BitmapImage
    <NonSerialized()> Private _corpLogo As BitmapImage
    <NonSerialized()> Private _allianceLogo As BitmapImage
    Private _charSheet As CharacterSheet
    Private _accountStatus As AccountStatus
    Private _status As String
    Private _expires As String
    Private _totalSkillPoints As Integer

#End Region

#Region "Properties"
    Public Property Portrait As BitmapImage
      Get
        Return _portrait
      End Get
      Private Set
        ' The object setters compare by reference, so assigning the same instance again raises no
        ' PropertyChanged.
        If _portrait IsNot Value Then
          _portrait = Value
          OnPropertyChanged("Portrait")
        End If
      End Set
    End Property

    Public Property CorporationLogo As BitmapImage
      Get
        Return _corpLogo
      End Get
      Private Set
        If _corpLogo IsNot Value Then
          _corpLogo = Value
          OnPropertyChanged("CorporationLogo")
        End If
      End Set
    End Property

    Public Property AllianceLogo As BitmapImage
      Get
        Return _allianceLogo
      End Get
      Private Set
        If _allianceLogo IsNot Value Then
          _allianceLogo = Value
          OnPropertyChanged("AllianceLogo")
        End If
      End Set
    End Property

    Public Property CharSheet As CharacterSheet
      Get
        Return _charSheet
      End Get
      Private Set
        If _charSheet IsNot Value Then
          _charSheet = Value
          OnPropertyChanged("CharSheet")
        End If
      End Set
    End Property

    Public Property Account As AccountStatus
      Get
        Return _accountStatus
      End Get
      Private Set
        If _accountStatus IsNot Value Then
          _accountStatus = Value
          OnPropertyChanged("Account")
        End If
      End Set
    End Property

    Public Property Status As String
      Get
        Return _status
      End Get
      Private Set
        ' VB string comparison treats Nothing and "" as equal, so changing Status from Nothing to
        ' "" raises no notification.
        If _status <> Value Then
          _status = Value
          OnPropertyChanged("Status")
        End If
      End Set
    End Property

    Public Property Expires As String
      Get
        Return _expires
      End Get
      Private Set
        If _expires <> Value Then
          _expires = Value
          OnPropertyChanged("Expires")
        End If
      End Set
    End Property

    Public Property TotalSkillPoints As Integer
      Get
        Return _totalSkillPoints
      End Get
      Private Set
        If _totalSkillPoints <> Value Then
          _totalSkillPoints = Value
          OnPropertyChanged("TotalSkillPoints")
        End If
      End Set
    End Property
#End Region
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Character constructor that requires an ApiKeyInfo and selected character's position in that ApiKeyInfo's Character array.
    ''' </summary>
    ''' <param name="endPoint">A <see cref="CharacterEndPoint"/>.</param>
    ''' <param name="apiKeyInfo">An <see cref="ApiKeyInfo"/>.</param>
    ''' <param name="charIndex">Selected character's position in that ApiKeyInfo's Character array.</param>
    ''' <param name="type">A <see cref="Enums.ApiKeyTypes"/> type.</param>
    Public Sub New(ByRef endPoint As CharacterEndPoint, apiKeyInfo As ApiKeyInfo, charIndex As Integer, type As ApiKeyTypes)
      ' The name and ID both come from the character at charIndex, and an index outside Characters
      ' throws before any field is set.
      MyBase.New(endPoint, apiKeyInfo.Characters(charIndex).CharacterName, EntityTypes.Character, type)
      _ApiKeyInfo = apiKeyInfo
      _Id = apiKeyInfo.Characters(charIndex).CharacterId
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' Gets this character's current level for a given skill type.
    ''' </summary>
    ''' <param name="skillTypeId">Requested skill's TypeId.</param>
    Public Function GetSkillLevel(skillTypeId As Integer) As Integer
      ' A sheet that is not loaded and a skill that is not learned both give 0, so callers cannot
      ' tell them apart.
      If Me.CharSheet Is Nothing Then Return 0

      For Each skill In CharSheet.LearnedSkills
        ' The first learned skill with a matching TypeId wins.
        If skill.TypeId = skillTypeId Then Return skill.SkillLevel
      Next

      Return 0
    End Function

    ''' <summary>
    ''' Returns the Character's name.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return $"{Name}"
    End Function

    Public Async Function GetCharacterInfoAsync() As Task(Of Boolean)
      ' EndPoint must be a CharacterEndPoint, or DirectCast throws InvalidCastException.
      Dim skillSheetResponse = Await DirectCast(EndPoint, CharacterEndPoint).GetCharacterSheetResponseAsync(False, Nothing)
      If skillSheetResponse.Errors.Count <> 0 Then
        Return False
      Else
        CharSheet = skillSheetResponse.ResponseData

        _totalSkillPoints = 0
        For Each skill In CharSheet.LearnedSkills
          TotalSkillPoints += skill.SkillPoints
        Next
        OnPropertyChanged("TotalSkillPoints")
      End If

      Dim accountStatusResponse = Await DirectCast(EndPoint, CharacterEndPoint).GetAccountStatusResponseAsync(False, Nothing)
      If accountStatusResponse.Errors.Count <> 0 Then
        Return False
      Else
        Account = accountStatusResponse.ResponseData
        ' Both branches format the same PaidUntil - Date.Now difference, with %d, %h and %m
        ' picking the days, hours and minutes. Example: PaidUntil 2 days 3 hours 15 minutes ahead
        ' gives "(expires in 2d 3h 15m)".
        If Account.PaidUntil < Date.Now Then
          Status = "Expired"
          Expires = String.Format("(expired {0:%d}d {0:%h}h {0:%m}m ago)", Account.PaidUntil - Date.Now)
        Else
          Status = "Active"
          Expires = String.Format("(expires in {0:%d}d {0:%h}h {0:%m}m)", Account.PaidUntil - Date.Now)
        End If
      End If

      ' One ImageEndPoint instance serves all three image requests. Inside each inner With, the
      ' leading dot refers to that request's response.
      With New ImageEndPoint()
        With Await .GetCharacterPortraitResponseAsync(_Id, CharacterPortraitSizes.S1024, False, "/Images")
          If .Errors.Count <> 0 Then
            Return False
          Else
            Portrait = .ResponseData
          End If
        End With

        ' This call relies on CharSheet set above, because the corporation and alliance IDs are
        ' read from it.
        With Await .GetCorporationLogoResponseAsync(CInt(CharSheet.CorporationId), CorporationLogoSizes.S256, False, "/Images")
          If .Errors.Count <> 0 Then
            Return False
          Else
            CorporationLogo = .ResponseData
          End If
        End With

        ' No check on AllianceId comes before this request, so an error here makes the method
        ' return False even after everything else has loaded.
        With Await .GetAllianceLogoResponseAsync(CInt(CharSheet.AllianceId), AllianceLogoSizes.S128, False, "/Images")
          If .Errors.Count <> 0 Then
            Return False
          Else
            AllianceLogo = .ResponseData
          End If
        End With
      End With

      ' True is reached only when all five responses came back without errors.
      Return True
    End Function
#End Region
  End Class
End Namespace
