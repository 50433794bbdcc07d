' Entity Framework context for the local record database of characters, alliances, corporations
' and per-system kill and jump statistics. Both constructors point the AppDomain DataDirectory at
' the Cache\Core folder beside the running assembly, which is where DatabaseHelper's
' |DataDirectory| token resolves. Both also register an initializer that drops and recreates the
' database when the model changes.
Imports System.Data.Common
Imports System.Data.Entity
Imports System.Reflection
Namespace Core.Databases
    Public Class RecordKeepingContext
        Inherits DbContext

#Region "Fields"

        Private ReadOnly _currentLocation As String

        Private Const _dbLocation As String = "\Cache\Core\"

#End Region

#Region "Routines"

        Public Sub New()
            ' Connects through the named connection-string entry in the application configuration.
            MyBase.New("name=NearRecordsConnection")
            ' Cuts the assembly path at its last backslash, leaving the directory with no trailing
            ' separator; _dbLocation then supplies the separators on both sides of Cache\Core.
            _currentLocation = Assembly.GetExecutingAssembly().Location.Substring(0, Assembly.GetExecutingAssembly().Location.LastIndexOf("\", StringComparison.CurrentCulture))
            System.AppDomain.CurrentDomain.SetData("DataDirectory", _currentLocation & _dbLocation)
            ' The initializer is set for the context type as a whole. A model change deletes all
            ' existing records when the database is next initialized.
            Database.SetInitializer(Of RecordKeepingContext)(New DropCreateDatabaseIfModelChanges(Of RecordKeepingContext))
        End Sub

        ''' <summary>
        ''' Same setup as the parameterless constructor, but the caller supplies the connection. By
        ''' default the context takes ownership and disposes it.
        ''' </summary>
        Public Sub New(ByVal existingConnection As DbConnection, Optional ByVal contextOwnsConnection As Boolean = True)
            MyBase.New(existingConnection, contextOwnsConnection)
            _currentLocation = Assembly.GetExecutingAssembly().Location.Substring(0, Assembly.GetExecutingAssembly().Location.LastIndexOf("\", StringComparison.CurrentCulture))
            System.AppDomain.CurrentDomain.SetData("DataDirectory", _currentLocation & _dbLocation)
            Database.SetInitializer(Of RecordKeepingContext)(New DropCreateDatabaseIfModelChanges(Of RecordKeepingContext))
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property CurrentLocation As String
            Get
                Return _currentLocation
            End Get
        End Property

#End Region

#Region "Tables"

        Public Property Characters As DbSet(Of Entities.NigsEntities.NigsCharacter)
        Public Property Alliances As DbSet(Of Entities.NigsEntities.NigsAlliance)
        Public Property Corporations As DbSet(Of Entities.NigsEntities.NigsCorporation)
        Public Property SystemStatsKills As DbSet(Of Near.Models.TacticalMap.TacticalSystemStatisticsKills)
        Public Property SystemStatsJumps As DbSet(Of Near.Models.TacticalMap.TacticalSystemStatisticsJumps)

#End Region
    End Class
End Namespace
