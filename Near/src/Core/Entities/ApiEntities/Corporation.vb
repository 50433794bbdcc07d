' Represents the corporation of the first character on an API key. It also forwards corporation
' queries to its CorporationEndPoint. GetCorporationInfoAsync fetches the logo into a
' change-notifying property. The logo is NonSerialized, so it must be fetched again after
' deserialization.
Imports System.Windows.Media.Imaging
Imports Near.Core.Entities.ApiEntities.Enums
Imports Services.EveOnline.Enums
Imports Services.EveOnline.DataEntities.Account
Imports Services.EveOnline.DataEntities.Corporation
Imports Services.EveOnline.Responses
Imports Services.EveOnline.EndPoints

Namespace Core.Entities.ApiEntities
  <Serializable()> Public Class Corporation
    Inherits ApiEntity

#Region "Declarations"
#Region "Fields"
    ''' <summary>
    ''' This field is not serialized, so it is Nothing after deserialization until
    ''' GetCorporationInfoAsync succeeds.
    ''' </summary>
    <NonSerialized()> Private _corpLogo As BitmapImage

#End Region

#Region "Properties"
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
#End Region
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Corporation constructor that requires an ApiKeyInfo.
    ''' </summary>
    ''' <param name="endPoint">A <see cref="CorporationEndPoint"/>.</param>
    ''' <param name="apiKeyInfo">An <see cref="ApiKeyInfo"/>.</param>
    ''' <param name="type">A <see cref="Enums.ApiKeyTypes"/> type.</param>
    Public Sub New(ByRef endPoint As CorporationEndPoint, apiKeyInfo As ApiKeyInfo, type As ApiKeyTypes)
      ' The name and ID come only from Characters(0), so a key with no characters throws here.
      MyBase.New(endPoint, apiKeyInfo.Characters(0).CorporationName, EntityTypes.Corporation, type)
      _ApiKeyInfo = apiKeyInfo
      _Id = apiKeyInfo.Characters(0).CorporationId
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' These wrappers return the endpoint's task without awaiting it, so errors stay in the
    ''' EveResponse for the caller to check. EndPoint must be a CorporationEndPoint, or DirectCast
    ''' throws.
    ''' </summary>
    Public Function GetCorpContainerLogResponseAsync() As Task(Of EveResponse(Of ContainerLogs))
      Return DirectCast(EndPoint, CorporationEndPoint).GetCorpContainerLogResponseAsync(False, Nothing)
    End Function

    Public Function GetCorpLocationsResponseAsync(itemIds() As Long, Optional ignoreCache As Boolean = False) As Task(Of EveResponse(Of CorporationLocations))
      ' ignoreCache is passed straight through and defaults to False.
      Return DirectCast(EndPoint, CorporationEndPoint).GetCorpLocationsResponseAsync(itemIds, ignoreCache, False, Nothing)
    End Function

    Public Function GetCorpAssetListResponseAsync() As Task(Of EveResponse(Of CorporationAssets))
      Return DirectCast(EndPoint, CorporationEndPoint).GetCorpAssetListResponseAsync(False, Nothing)
    End Function

    ''' <summary>
    ''' Returns the Corporation's name.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return $"{Name}"
    End Function


    Public Async Function GetCorporationInfoAsync() As Task(Of Boolean)

      ' The logo is requested at S256, the same size Character uses for corporation logos. When
      ' the response has errors, the method returns False and the previous logo stays as it was.
      With Await New ImageEndPoint().GetCorporationLogoResponseAsync(_Id, CorporationLogoSizes.S256, False, "/Images")
        If .Errors.Count <> 0 Then
          Return False
        Else
          CorporationLogo = .ResponseData
        End If
      End With

      Return True
    End Function
#End Region
  End Class
End Namespace
