' Extends LogFileInfo with the Local type, adding the solar system the session started in, which
' is fixed at construction, and the current solar system, which can change afterwards.
Imports Essence.Tables.Map

Namespace Core.Entities
    ''' <summary>
    ''' Local channel log file information
    ''' </summary>
    Public Class LocalLogFileInfo : Inherits LogFileInfo
#Region "Properties"
        Public ReadOnly Property StartingSolarSystem As SolarSystem 'should be set in constructor to a valid solarsystem
            Get
                Return _startingSolarSystem
            End Get
        End Property
        Private ReadOnly _startingSolarSystem As SolarSystem

        Public Property CurrentSolarSystem As SolarSystem
            Get
                Return _CurrentSolarSystem
            End Get
            Set(value As SolarSystem)
                _CurrentSolarSystem = value
            End Set
        End Property
        Private _CurrentSolarSystem As SolarSystem
#End Region

#Region "Constructors"
        ''' <summary>
        ''' The base type is always Local here. When no current system is given, the current system
        ''' starts out equal to the starting system.
        ''' </summary>
        Public Sub New(fullPath As String, lName As String, sessionStart As Date, startingSystem As SolarSystem, chName As String, Optional currentSystem As SolarSystem = Nothing)
            MyBase.New(fullPath, lName, sessionStart, chName, Enums.LogFileTypes.Local)
            _startingSolarSystem = startingSystem
            If currentSystem Is Nothing Then
                Me.CurrentSolarSystem = startingSystem
            Else
                Me.CurrentSolarSystem = currentSystem
            End If
        End Sub
#End Region

#Region "Functions"
        Public Overrides Function ToString() As String
            ' The text is built from the current system's name, so CurrentSolarSystem has to be
            ' set.
            Return String.Format("Local: {0}", Me.CurrentSolarSystem.Name)
        End Function
#End Region
    End Class

End Namespace
