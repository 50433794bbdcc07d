' Fetches images for characters, corporations, alliances, inventory types and renders from an
' image server. Each request builds one relative path and uses it both as the suffix of the remote
' URI and as the suffix of a local file path under the assembly folder. Each image kind has two
' methods. The Response variant returns the whole ImageResponse and raises the error event only on
' request. The bitmap variant returns just the image data and raises the error event whenever
' errors come back. All ten public methods run the same steps: build the path, derive the URI and
' file path, await RequestImageAsync, report errors, return.
Imports System.Threading.Tasks
Imports System.Windows.Media.Imaging
Imports Newtonsoft.Json
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Responses

Namespace EveOnline.EndPoints
    <Serializable()>
    Partial Public Class ImageEndPoint
        Inherits EndPointEntity

#Region "Fields"

        ''' <summary>
        ''' Root folder for local image paths. It is read-only and set once in the constructor, so
        ''' every call on one instance resolves files against the same directory.
        ''' </summary>
        Private ReadOnly _appDir As String

#End Region

#Region "Constructors & Destructors"

        ''' <summary>
        ''' Sets the only state this class adds; nothing here changes it afterwards, so concurrent
        ''' calls on one instance share no mutable fields of their own.
        ''' </summary>
        Public Sub New()
            ' The folder of the assembly, with no trailing separator; "C:\Tools\App\Lib.dll" gives
            ' "C:\Tools\App".
            _appDir = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Produces "{folder}{id}_{size}{ext}" for one image, e.g. CorporationLogo, id 98000001,
        ''' size 256 gives "/Corporation/98000001_256.png". The same string is appended to the
        ''' server URL and to the local folder, so the local layout mirrors the server's.
        ''' </summary>
        Private Function CreateRelativeImageFilePath(imageSize As Int32, imageType As ImageTypes,
                                                     id As Int32) As String

            ' Both start empty, so an image type matched by no case below yields just
            ' "{id}_{size}", e.g. "42_64", with no folder and no extension rather than an
            ' exception.
            Dim folder As String = String.Empty
            Dim ext As String = String.Empty
            ' Only character portraits get ".jpg"; every other listed kind gets ".png".
            Select Case imageType
                Case ImageTypes.CorporationLogo
                    folder = "/Corporation/"
                    ext = ".png"
                Case ImageTypes.CharacterPortrait
                    folder = "/Character/"
                    ext = ".jpg"
                Case ImageTypes.TypeIcon
                    folder = "/InventoryType/"
                    ext = ".png"
                Case ImageTypes.Render
                    folder = "/Render/"
                    ext = ".png"
                Case ImageTypes.AllianceLogo
                    folder = "/Alliance/"
                    ext = ".png"
            End Select
            ' No separator is added between parts, so each folder carries its own leading and
            ' trailing slash; the id comes first, then an underscore, then the size.
            Return String.Format("{0}{1}_{2}{3}", folder, id.ToString(), imageSize.ToString(), ext)
        End Function

#Region "GetCharacterPortrait"

        ''' <summary>
        ''' Returns the full ImageResponse so the caller can inspect Errors itself; the error event
        ''' fires only when raiseEvents is True, and it defaults to False.
        ''' </summary>
        Public Async Function GetCharacterPortraitResponseAsync(characterId As Int32,
                                                          Optional imageSize As CharacterPortraitSizes = CharacterPortraitSizes.S1024,
                                                          Optional raiseEvents As Boolean = False,
                                                          Optional imageRoot As String = "/Images") As Task(Of _
                                                                                                                ImageResponse)
            ' The size enum is passed where an Int32 is expected, so its underlying numeric value
            ' becomes the size part of the name.
            Dim relativeUri As String = CreateRelativeImageFilePath(imageSize, ImageTypes.CharacterPortrait,
                                                                    characterId)
            ' Plain concatenation of ImageServerBaseUrl and a path starting with "/"; the Uri
            ' constructor throws if the joined string is not a valid absolute URI, before any
            ' request is made.
            Dim imageUri As New Uri(ImageServerBaseUrl & relativeUri)
            ' _appDir has no trailing separator, so imageRoot must start with one. With the
            ' constructor's example folder and the default root this gives
            ' "C:\Tools\App/Images/Character/90000001_1024.jpg", mixing both separator styles.
            Dim filePath As String = _appDir & imageRoot & relativeUri
            ' With ConfigureAwait(False) the rest of this method, including any error event, may
            ' run on a thread pool thread instead of the caller's context, so handlers that touch
            ' UI objects must marshal back themselves.
            Dim response = Await RequestImageAsync(imageUri, filePath, True).ConfigureAwait(False)
            ' AndAlso skips the event entirely when raiseEvents is False, leaving error handling
            ' to whoever reads the returned response.
            If response.Errors.Count <> 0 AndAlso raiseEvents Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If
            Return response
        End Function

        ''' <summary>
        ''' Bitmap variant of the portrait request. It builds the same path and URI as the Response
        ''' variant but hands back only the image data.
        ''' </summary>
        Public Async Function GetCharacterPortraitAsync(characterId As Int32,
                                                          Optional imageSize As CharacterPortraitSizes = CharacterPortraitSizes.S1024,
                                                          Optional cacheRoot As String = Nothing,
                                                          Optional imageRoot As String = "/Images") As Task(Of _
                                                                                                                BitmapImage)
            Dim relativeUri As String = CreateRelativeImageFilePath(imageSize, ImageTypes.CharacterPortrait,
                                                                    characterId)
            Dim imageUri As New Uri(ImageServerBaseUrl & relativeUri)
            Dim filePath As String = _appDir & imageRoot & relativeUri
            Dim response = Await RequestImageAsync(imageUri, filePath, True).ConfigureAwait(False)
            ' No opt-out here: any error raises the event, because the caller receives only the
            ' image and cannot read Errors from the return value.
            If response.Errors.Count <> 0 Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If
            ' Returns whatever RequestImageAsync placed in ResponseData, even when Errors is
            ' non-empty; callers should learn of failures from the event above.
            Return response.ResponseData
        End Function
#End Region

#Region "GetCorporationLogo"

        ''' <summary>
        ''' Same steps as the portrait Response variant; CorporationLogo maps to "/Corporation/"
        ''' with ".png", and the size defaults to S256.
        ''' </summary>
        Public Async Function GetCorporationLogoResponseAsync(corporationId As Int32,
                                                        Optional imageSize As CorporationLogoSizes = CorporationLogoSizes.S256,
                                                        Optional raiseEvents As Boolean = False,
                                                        Optional imageRoot As String = "/Images") As Task(Of _
                                                                                                              ImageResponse)
            Dim relativeUri As String = CreateRelativeImageFilePath(imageSize, ImageTypes.CorporationLogo,
                                                                    corporationId)
            Dim imageUri As New Uri(ImageServerBaseUrl & relativeUri)
            Dim filePath As String = _appDir & imageRoot & relativeUri
            Dim response = Await RequestImageAsync(imageUri, filePath, True).ConfigureAwait(False)
            If response.Errors.Count <> 0 AndAlso raiseEvents Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If
            Return response
        End Function

        ''' <summary>
        ''' Bitmap variant for corporation logos: errors always raise the event, and only
        ''' ResponseData is returned.
        ''' </summary>
        Public Async Function GetCorporationLogoAsync(corporationId As Int32,
                                                        Optional imageSize As CorporationLogoSizes = CorporationLogoSizes.S256,
                                                        Optional cacheRoot As String = Nothing,
                                                        Optional imageRoot As String = "/Images") As Task(Of _
                                                                                                              BitmapImage)
            Dim relativeUri As String = CreateRelativeImageFilePath(imageSize, ImageTypes.CorporationLogo,
                                                                    corporationId)
            Dim imageUri As New Uri(ImageServerBaseUrl & relativeUri)
            Dim filePath As String = _appDir & imageRoot & relativeUri
            Dim response = Await RequestImageAsync(imageUri, filePath, True).ConfigureAwait(False)
            If response.Errors.Count <> 0 Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If
            Return response.ResponseData
        End Function


#End Region

#Region "GetAllianceLogo"

        ''' <summary>
        ''' Alliance logo Response variant; AllianceLogo maps to "/Alliance/" with ".png", the size
        ''' defaults to S128, and the event depends on raiseEvents.
        ''' </summary>
        Public Async Function GetAllianceLogoResponseAsync(allianceId As Int32,
                                                     Optional imageSize As AllianceLogoSizes = AllianceLogoSizes.S128,
                                                     Optional raiseEvents As Boolean = False,
                                                     Optional imageRoot As String = "/Images") As Task(Of _
                                                                                                           ImageResponse)
            Dim relativeUri As String = CreateRelativeImageFilePath(imageSize, ImageTypes.AllianceLogo, allianceId)
            Dim imageUri As New Uri(ImageServerBaseUrl & relativeUri)
            Dim filePath As String = _appDir & imageRoot & relativeUri
            Dim response = Await RequestImageAsync(imageUri, filePath, True).ConfigureAwait(False)
            If response.Errors.Count <> 0 AndAlso raiseEvents Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If
            Return response
        End Function
        ''' <summary>
        ''' Bitmap variant for alliance logos, built from the same relative path as the Response
        ''' variant so both read and write the same local file.
        ''' </summary>
        Public Async Function GetAllianceLogoAsync(allianceId As Int32,
                                                        Optional imageSize As AllianceLogoSizes = AllianceLogoSizes.S128,
                                                        Optional cacheRoot As String = Nothing,
                                                        Optional imageRoot As String = "/Images") As Task(Of _
                                                                                                              BitmapImage)
            Dim relativeUri As String = CreateRelativeImageFilePath(imageSize, ImageTypes.AllianceLogo,
                                                                    allianceId)
            Dim imageUri As New Uri(ImageServerBaseUrl & relativeUri)
            Dim filePath As String = _appDir & imageRoot & relativeUri
            Dim response = Await RequestImageAsync(imageUri, filePath, True).ConfigureAwait(False)
            If response.Errors.Count <> 0 Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If
            Return response.ResponseData
        End Function
#End Region

#Region "GetTypeIcon"

        ''' <summary>
        ''' Type icon Response variant; TypeIcon maps to "/InventoryType/" with ".png" and the size
        ''' defaults to S64.
        ''' </summary>
        Public Async Function GetTypeIconResponseAsync(typeId As Int32,
                                     Optional imageSize As TypeIconSizes = TypeIconSizes.S64,
                                     Optional raiseEvents As Boolean = False,
                                     Optional imageRoot As String = "/Images") As Task(Of _
                                                                                           ImageResponse)
            Dim relativeUri As String = CreateRelativeImageFilePath(imageSize, ImageTypes.TypeIcon, typeId)
            Dim imageUri As New Uri(ImageServerBaseUrl & relativeUri)
            Dim filePath As String = _appDir & imageRoot & relativeUri
            Dim response = Await RequestImageAsync(imageUri, filePath, True).ConfigureAwait(False)
            If response.Errors.Count <> 0 AndAlso raiseEvents Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If
            Return response
        End Function
        ''' <summary>
        ''' Bitmap variant for type icons; any error raises the event before the image data is
        ''' returned.
        ''' </summary>
        Public Async Function GetTypeIconAsync(typeId As Int32,
                                                        Optional imageSize As TypeIconSizes = TypeIconSizes.S64,
                                                        Optional cacheRoot As String = Nothing,
                                                        Optional imageRoot As String = "/Images") As Task(Of _
                                                                                                              BitmapImage)
            Dim relativeUri As String = CreateRelativeImageFilePath(imageSize, ImageTypes.TypeIcon,
                                                                    typeId)
            Dim imageUri As New Uri(ImageServerBaseUrl & relativeUri)
            Dim filePath As String = _appDir & imageRoot & relativeUri
            Dim response = Await RequestImageAsync(imageUri, filePath, True).ConfigureAwait(False)
            If response.Errors.Count <> 0 Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If
            Return response.ResponseData
        End Function

#End Region

#Region "GetRender"

        ''' <summary>
        ''' Render Response variant; Render maps to "/Render/" with ".png" and the size defaults to
        ''' S512.
        ''' </summary>
        Public Async Function GetRenderResponseAsync(renderId As Int32,
                                     Optional imageSize As RenderSizes = RenderSizes.S512,
                                     Optional raiseEvents As Boolean = False,
                                     Optional imageRoot As String = "/Images") As Task(Of _
                                                                                           ImageResponse)
            Dim relativeUri As String = CreateRelativeImageFilePath(imageSize, ImageTypes.Render, renderId)
            Dim imageUri As New Uri(ImageServerBaseUrl & relativeUri)
            Dim filePath As String = _appDir & imageRoot & relativeUri
            Dim response = Await RequestImageAsync(imageUri, filePath, True).ConfigureAwait(False)
            If response.Errors.Count <> 0 AndAlso raiseEvents Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If
            Return response
        End Function

        ''' <summary>
        ''' Bitmap variant for renders, following the same path-building and error-reporting order
        ''' as the other bitmap methods.
        ''' </summary>
        Public Async Function GetRenderAsync(renderId As Int32,
                                                        Optional imageSize As RenderSizes = RenderSizes.S512,
                                                        Optional cacheRoot As String = Nothing,
                                                        Optional imageRoot As String = "/Images") As Task(Of _
                                                                                                              BitmapImage)
            Dim relativeUri As String = CreateRelativeImageFilePath(imageSize, ImageTypes.Render,
                                                                    renderId)
            Dim imageUri As New Uri(ImageServerBaseUrl & relativeUri)
            Dim filePath As String = _appDir & imageRoot & relativeUri
            Dim response = Await RequestImageAsync(imageUri, filePath, True).ConfigureAwait(False)
            If response.Errors.Count <> 0 Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If
            Return response.ResponseData
        End Function
#End Region

#End Region

    End Class
End Namespace
