Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Near.Models.EventArguments
Imports FileInfo = Near.Models.IO.FileInfo

Namespace Models.Interfaces

    ''' <summary>
    ''' Manages a folder of profile files, one of which is the active profile.
    ''' </summary>
    Public Interface IProfileManager
        Inherits INotifyPropertyChanged

        Event ActiveProfileChanged(sender As Object, e As ProfileEventArgs)
        Event ProfileCreated(sender As Object, e As ProfileEventArgs)
        Event ProfileDeleted(sender As Object, e As ProfileEventArgs)
        Event ProfileRenamed(sender As Object, e As ProfileEventArgs)

        ''' <summary>
        ''' Gets the available profiles.
        ''' </summary>
        ReadOnly Property Profiles As ObservableCollection(Of FileInfo)

        ''' <summary>
        ''' Gets or sets the active profile.
        ''' </summary>
        Property ActiveProfile As FileInfo

        Function CreateNewProfile() As Boolean
        Function SaveProfileAs() As String
        Function DeleteProfile(profileName As String) As Boolean
        Function DeleteActiveProfile() As Boolean
        Sub BrowseToProfile(profileName As String)
        Sub BrowseToActiveProfile()
        Function DuplicateProfile(profileName As String) As Boolean
        Function DuplicateActiveProfile() As Boolean
        Sub SyncProfileList()
        Function UpdateProfileList(pfi As FileInfo, Optional delete As Boolean = False) As Boolean
        Sub StopDirectoryWatch()
        Sub Initialize(Optional previousActiveProfileName As String = "")

    End Interface

End Namespace
