' Refreshes the tactical map's public structure list. It first loads the saved list from disk,
' re-extracting the bundled resource when the file is missing or loads empty, then fetches the
' current structure IDs from ESI. New IDs are merged in and entries ESI no longer lists are
' removed. The result is saved and a map structures update runs. Progress properties are updated
' along the way for the UI. The function returns False if the ESI ID request throws, and True once
' the whole pass finishes.
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Security.Authentication
Imports System.ServiceModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Exceptionless
Imports Near.Models.ESI
Imports Near.Models.TacticalMap.Utils
Imports Near.Properties
Imports Near.ESI.Api
Imports Near.Services.Core
Imports Near.Services.Core.Identity
Imports Near.ESI.Client
Imports Near.Services.Core.Models.ESI.Alliance
Imports Near.Services.Core.Models.ESI.Character
Imports Near.Services.Core.Models.ESI.Corporation
Imports Near.Services.Core.Models.ESI.Universe
Imports Talmedor.Collections
Imports Talmedor.FileSystem
Imports Talmedor.Util
Imports System.Globalization.CultureInfo
Imports System.Windows.Documents
Imports System.Windows.Media.Animation
Imports Near.Models.TacticalMap.Tools
Imports Near.Services.Core.Models
Imports Near.Models.Settings
Imports Near.Services.Core.Models.ESI.Meta
Imports Near.Services.Core.Interfaces

Namespace Models.TacticalMap
    Partial Public Class TacticalMap
        Inherits NotifyPropertyChangedExtObject

        ''' <summary>
        ''' The ct parameter is passed on to UpdatePublicStructureList and RemoveOldStructures. The
        ''' systems save further down checks the _ct field instead.
        ''' </summary>
        Private Async Function RetrievePublicStructureInfo(Optional ct As CancellationToken = Nothing, Optional isRefresh As Boolean = False, Optional reCreate As Boolean = False) As Task(Of Boolean)
            Dim structureIdsResponse As ApiResponse(Of List(Of Long?))
            Dim swx As New Stopwatch()
            swx.Start()
            StructuresProgressVisibility = Visibility.Visible
            StructuresProgressMessage = String.Empty
            PsCurrentValue = 0
            PsMaxValue = 0
            ' This flag is cleared on both return paths below: after a failed ESI request and
            ' after the final save.
            PublicStructureOperationInProgress = True

            Dim universeApi = New UniverseApi(EsiHelper.Config)
            PsProgressBarIndeterminate = True
            StructuresProgressMessage = "Loading public structures from file..."
            Dim structureInfosList As StructureInfosList
            ' With reCreate the file is never read, so the collection starts empty and every
            ' structure has to come from ESI.
            If reCreate Then
                structureInfosList = New StructureInfosList
            Else
                If Not CType(_nearManager.KnownCfis.Item("PublicStructures"), FileInformation).Exists Then
                    _nearManager.ExtractResource(CType(_nearManager.KnownCfis.Item("PublicStructures"), FileInformation).NameAndExtension, CType(_nearManager.KnownCfis.Item("PublicStructures"), FileInformation).FullPath)
                End If
                structureInfosList = Await Task.Run(AddressOf LoadPublicStructures)
                ' A null or empty load is treated as a bad file. The resource is extracted over it
                ' and the file is loaded a second time.
                If structureInfosList Is Nothing OrElse structureInfosList.StructureInfos Is Nothing OrElse structureInfosList.StructureInfos.Count = 0 Then
                    _nearManager.ExtractResource(CType(_nearManager.KnownCfis.Item("PublicStructures"), FileInformation).NameAndExtension, CType(_nearManager.KnownCfis.Item("PublicStructures"), FileInformation).FullPath)
                    structureInfosList = Await Task.Run(AddressOf LoadPublicStructures)
                End If

                ' Falling back to an empty list keeps the AddRange call below from receiving
                ' Nothing.
                If structureInfosList Is Nothing OrElse structureInfosList.StructureInfos Is Nothing Then
                    'make sure the thing won't give us any trouble
                    structureInfosList = New StructureInfosList
                End If
            End If

            ' The collection is created only on the first run. Later runs clear the existing
            ' instance rather than replacing it.
            If _publicStructures Is Nothing Then
                PublicStructures = New ThreadSafeObservableCollection(Of StructureInfo)
            End If
            PublicStructures.Clear()
            If Not reCreate Then
                ' The saved entries are added on a background thread.
                Await Task.Run(Sub() _publicStructures.AddRange(structureInfosList.StructureInfos))
            End If
            StructuresProgressMessage = $"Loaded {_publicStructures.Count} public structures from file!"
            Log($"Loaded {_publicStructures.Count} public structures from file in {swx.ElapsedMilliseconds} ms!")
            swx.Restart()
            Try
                StructuresProgressMessage = "Retrieving public structures list..."
                ' The retrieval time is recorded whenever the call returns without throwing,
                ' whatever its status code.
                structureIdsResponse = Await Task.Run(Async Function() Await universeApi.GetUniverseStructuresAsyncWithHttpInfo(Nothing, Nothing))
                _nearManager.AppSettings.PublicStructuresRetrievalTime = DateTime.Now
            Catch ex As Exception
                Log($"Public Structures query response error: '{ex.Message}'")
                PublicStructureOperationInProgress = False
                Return False
            End Try

            Dim addedItems As Integer = 0
            ' Only a 200 response with data merges new structures. In any other case addedItems
            ' stays 0.
            If structureIdsResponse.StatusCode = 200 AndAlso structureIdsResponse.Data IsNot Nothing Then
                Log($"Queried ESI for public structures in: {swx.ElapsedMilliseconds}ms.")
                StructuresProgressMessage = "Successfully retrieved public structures list from ESI!"
                swx.Restart()

                ' The count returned by UpdatePublicStructureList is converted with CInt for the
                ' log and progress messages.
                addedItems = CInt(Await Task.Run(Async Function() Await UpdatePublicStructureList(structureIdsResponse.Data, ct)))
                Log($"Added '{addedItems}' for a total of {_publicStructures.Count} public structures in: {swx.ElapsedMilliseconds}ms.")
                StructuresProgressMessage = $"Added '{addedItems}' for a total of {_publicStructures.Count} public structures in: {Math.Round(swx.ElapsedMilliseconds / 1000, 2)}s."
            End If

            ' Removal runs even when the response was not a 200, so Data may be Nothing here. The
            ' elapsed time reported below covers both the merge and the removal, because the
            ' stopwatch was last restarted before the merge.
            Dim deletedItems = Await RemoveOldStructures(structureIdsResponse.Data, ct)
            Log($"Removed {deletedItems} and added {addedItems} for a total of {_publicStructures.Count} public structures in: {Math.Round(swx.ElapsedMilliseconds / 1000, 2)}s.")
            StructuresProgressMessage = $"Removed {deletedItems} and added {addedItems} for a total of {_publicStructures.Count} public structures in: {Math.Round(swx.ElapsedMilliseconds / 1000, 2)}s."

            ' The structure file is saved every time. Systems are saved only when the _ct source's
            ' token is set and no cancellation has been requested.
            Await Task.Run(AddressOf SavePublicStructures)
            If _ct.Token <> Nothing AndAlso Not _ct.IsCancellationRequested Then
                _nearManager.SaveSystems()
            End If

            PublicStructureOperationInProgress = False
            ' The in-progress flag is cleared before the map update starts, so that update sees
            ' the operation as finished.
            Await Task.Run(AddressOf RunTacticalMapStructuresUpdate)
            Return True
        End Function
    End Class
End Namespace
