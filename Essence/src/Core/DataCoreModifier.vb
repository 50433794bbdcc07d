' Loads static game data into the internal tables of a DataCore and can then link the entries to
' each other. The sources are "$"-separated text files and YAML files, read from a zip archive in
' the data folder or from loose files in that folder. Modify or ModifyAsync drive the run.
' ScheduleReadTables walks the requested flags one bit at a time and picks a reader by file kind
' and by the size stored in the table dictionary; each reader turns rows or YAML nodes into
' entries that AddInstanceToTable stores. Readers skip tables that already hold entries and add
' each loaded table's flag to the DataCore's contained-tables value. LinkDataTables then calls
' Link on every entry of fifteen tables in a fixed order, and events report progress and
' completion.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Essence.Core.Enums
Imports Essence.Tables
Imports Essence.Tables.Enums
Imports Essence.Tables.Structs
Imports Essence.Tables.Inventory
Imports Essence.Tables.Dogma
Imports Essence.Tables.ResearchAndManufacturing
Imports Essence.Tables.System
Imports Essence.Tables.Map
Imports Essence.Tables.Character
Imports Essence.Tables.StationsAndServices
Imports YamlDotNet.RepresentationModel
Imports Essence.Compression

Namespace Core
  ''' <summary>
  ''' The ZipSupport base class supplies the zip helpers that GetStream uses to find and open a
  ''' table file inside the archive.
  ''' </summary>
  Public Class DataCoreModifier
    Inherits ZipSupport

    ''' <summary>
    ''' The DataCore being filled. Its internal tables and its _ContainsTables, _LinkedTables and
    ''' _ModificationInProgress members are written directly from here.
    ''' </summary>
    Private ReadOnly _dc As DataCore
    ''' <summary>
    ''' Field separator for the text tables. ReadLine and CreateTableEntryInstanceList turn it into
    ''' a one-element Char array for String.Split.
    ''' </summary>
    Private Const _deliminator As String = "$"
    ''' <summary>
    ''' Trimmed from both ends of every field, so a field written as "Tritanium" in quotes, with or
    ''' without padding spaces, becomes the bare text.
    ''' </summary>
    Private ReadOnly _trimChars() As Char = {" "c, """"c}
    ''' <summary>
    ''' This defaults to the folder of this assembly, including the trailing separator; for example,
    ''' "C:\app\Essence.dll" gives "C:\app\".
    ''' </summary>
    Private ReadOnly _dataSrcDir As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & Path.DirectorySeparatorChar
    ''' <summary>
    ''' Default archive name, looked up in _dataSrcDir; a non-blank constructor argument replaces
    ''' it.
    ''' </summary>
    Private ReadOnly _zipFileName As String = "eveStaticData.zip"
    ''' <summary>
    ''' When False, CreateTableEntryInstance stores String.Empty for description columns, and the
    ''' ProductType YAML constructor receives False.
    ''' </summary>
    Private ReadOnly _loadDescriptions As Boolean
    ''' <summary>
    ''' Fixed culture for ParseDbl and ParseDec, so "1234.5" parses the same way whatever the
    ''' machine's culture is.
    ''' </summary>
    Private ReadOnly _tableCulture As New CultureInfo("en-US")
    ''' <summary>
    ''' Number of lines each parsing task in ReadBigTable receives.
    ''' </summary>
    Private Const _lineBatchSize As Integer = 1000

    ''' <summary>
    ''' Maps each table flag to its file name and size class. Being a key here is the whole test in
    ''' IsTableImplemented. The size decides whether a table is parsed on the calling thread or
    ''' split into batch tasks, and for YAML tables whether the read runs on its own task.
    ''' </summary>
    Private ReadOnly _tableFileNamesDictionary As Dictionary(Of DataTables, DataTableInfo) = New Dictionary(Of DataTables, DataTableInfo) From
                                                                                             {
                                                                                               {DataTables.Units, New DataTableInfo("eveUnits.yaml", DataTableSize.Small)},
                                                                                               {DataTables.AttributeTypes, New DataTableInfo("dgmAttributeTypes.yaml", DataTableSize.Small)},
                                                                                               {DataTables.ProductTypeAttributes, New DataTableInfo("dgmTypeAttributes.csv", DataTableSize.Big)},
                                                                                               {DataTables.ProductTypes, New DataTableInfo("typeIDs.csv", DataTableSize.Big)},
                                                                                               {DataTables.MarketGroups, New DataTableInfo("invMarketGroups.yaml", DataTableSize.Small)},
                                                                                               {DataTables.Categories, New DataTableInfo("categoryIDs.yaml", DataTableSize.Small)},
                                                                                               {DataTables.Groups, New DataTableInfo("groupIDs.yaml", DataTableSize.Small)},
                                                                                               {DataTables.Races, New DataTableInfo("chrRaces.yaml", DataTableSize.Small)},
                                                                                               {DataTables.Factions, New DataTableInfo("chrFactions.yaml", DataTableSize.Small)},
                                                                                               {DataTables.Moons, New DataTableInfo("mapDenormalizeMoons.csv", DataTableSize.Big)},
                                                                                               {DataTables.Planets, New DataTableInfo("mapDenormalizePlanets.csv", DataTableSize.Big)},
                                                                                               {DataTables.SolarSystems, New DataTableInfo("mapDenormalizeSolarSystems.csv", DataTableSize.Big)},
                                                                                               {DataTables.Constellations, New DataTableInfo("mapDenormalizeConstellations.csv", DataTableSize.Small)},
                                                                                               {DataTables.Regions, New DataTableInfo("mapDenormalizeRegions.csv", DataTableSize.Small)},
                                                                                               {DataTables.ProductTypeMaterials, New DataTableInfo("invTypeMaterials.csv", DataTableSize.Big)},
                                                                                               {DataTables.Stations, New DataTableInfo("staStations.csv", DataTableSize.Big)},
                                                                                               {DataTables.Activities, New DataTableInfo("ramActivities.yaml", DataTableSize.Small)},
                                                                                               {DataTables.Blueprints, New DataTableInfo("blueprints.yaml", DataTableSize.Big)},
                                                                                               {DataTables.SolarSystemConnections, New DataTableInfo("mapSolarSystemJumps.csv", DataTableSize.Big)}
                                                                                             }

    ''' <summary>
    ''' The fifteen tables that LinkDataTables links. Its set-bit count is the total sent in each
    ''' DataTableLink event.
    ''' </summary>
    Private Const _linkableTables As DataTables =
      DataTables.AttributeTypes Or DataTables.ProductTypeAttributes Or DataTables.ProductTypes Or DataTables.MarketGroups Or
      DataTables.Groups Or DataTables.Moons Or DataTables.Planets Or DataTables.Regions Or DataTables.Constellations Or
      DataTables.SolarSystems Or DataTables.ProductTypeMaterials Or DataTables.Stations Or DataTables.Activities Or
      DataTables.Blueprints Or DataTables.SolarSystemConnections

    ''' <summary>
    ''' Raised once at the end of Modify or ModifyAsync with the contained-tables value before and
    ''' after the run.
    ''' </summary>
    Public Event ModifyDataCoreComplete As ModifyDataCoreCompleteEventHandler
    ''' <summary>
    ''' Raised just before each table is read, with the requested count and the count already
    ''' contained, so a listener can show read progress.
    ''' </summary>
    Public Event DataTableRead As DataTableReadEventHandler
    ''' <summary>
    ''' Raised just before each table is linked, with the total linkable count and the count already
    ''' linked.
    ''' </summary>
    Public Event DataTableLink As DataTableLinkEventHandler

    ''' <summary>
    ''' Only stores the reference and options; nothing is read until Modify or ModifyAsync runs. A
    ''' blank or whitespace-only directory or zip name keeps the default.
    ''' </summary>
    Public Sub New(ByRef dataCore As DataCore, Optional dataSrcDir As String = Nothing, Optional zipFileName As String = Nothing, Optional loadDesc As Boolean = False)
      _dc = dataCore

      If Not String.IsNullOrWhiteSpace(dataSrcDir) Then
        ' For example "D:\data" becomes "D:\data\", while "D:\data\" is left as given.
        _dataSrcDir = dataSrcDir
        ' Paths are later built by plain concatenation (directory & file name), so the directory
        ' must end in a directory separator.
        If Not _dataSrcDir.EndsWith(Path.DirectorySeparatorChar) Then
          _dataSrcDir += Path.DirectorySeparatorChar
        End If
      End If

      ' Plain file name only; GetStream puts it after _dataSrcDir.
      If Not String.IsNullOrWhiteSpace(zipFileName) Then _zipFileName = zipFileName
      _loadDescriptions = loadDesc
    End Sub

    ''' <summary>
    ''' Runs on the calling thread and returns only after reading, optional linking and the
    ''' completion event. Tables already holding entries are skipped, so a second call with the same
    ''' flags adds nothing.
    ''' </summary>
    Public Sub Modify(Optional dTables As DataTables = DataTables.All, Optional linkTables As Boolean = True)
      ' Captured before any reading so the completion event can report which tables this run
      ' added.
      Dim oldTablesValue As DataTables = _dc._ContainsTables
      ScheduleReadTables(dTables, False)
      If linkTables Then LinkDataTables()
      _dc._ModificationInProgress = False

      RaiseEvent ModifyDataCoreComplete(Me, New ModifyDataCoreCompleteEventArgs(oldTablesValue, _dc._ContainsTables, linkTables))
    End Sub

    ''' <summary>
    ''' Because this is an Async Sub, callers cannot await it. The ModifyDataCoreComplete event is
    ''' the only signal that reading and linking have finished.
    ''' </summary>
    Public Async Sub ModifyAsync(Optional dTables As DataTables = DataTables.All, Optional linkTables As Boolean = True)
      Dim oldTablesValue As DataTables = _dc._ContainsTables
      ' Set before the first Await, so the flag is already True when control returns to the
      ' caller.
      _dc._ModificationInProgress = True
      ' Reading and linking run one after the other on the thread pool; linking starts only after
      ' every table read has finished.
      Await Task.Run(Sub() ScheduleReadTables(dTables, False))
      If linkTables Then Await Task.Run(AddressOf LinkDataTables)
      _dc._ModificationInProgress = False

      RaiseEvent ModifyDataCoreComplete(Me, New ModifyDataCoreCompleteEventArgs(oldTablesValue, _dc._ContainsTables, linkTables))
    End Sub

    ''' <summary>
    ''' Walks bit positions 0 to 31 of dTables and reads each requested table that has a dictionary
    ''' entry. Each table goes to ReadYamlFile, ReadSmallTable or ReadBigTable. Blueprints, the only
    ''' YAML table marked Big, is read on its own task while later tables are read, and that task is
    ''' awaited before returning.
    ''' </summary>
    Private Sub ScheduleReadTables(dTables As DataTables, asyncRead As Boolean)
      ' The flag stays True for the whole read and the linking after it; Modify and ModifyAsync
      ' clear it.
      _dc._ModificationInProgress = True

      If Not asyncRead Then
        'Read in tables the classic way.
        Dim i As Integer
        Dim dt As DataTables
        Dim tasksList As New List(Of Task)

        ' Each counter value tests one single-bit flag. For example, counter 4 gives i = 16.
        For counter As Integer = 0 To 31
          ' At counter 31, Integer.MaxValue has bits 0 to 30 set, so HasFlag matches only when all
          ' those bits are requested. The value is then skipped unless the dictionary has an entry
          ' for it.
          i = CInt(IIf(counter = 31, Integer.MaxValue, 2 ^ counter)) 'set i to int.maxvalue if we are on 31th counter.
          dt = CType(i, DataTables)

          ' HasFlag checks that every bit of dt is set in dTables.
          If dTables.HasFlag(dt) Then 'dTables contains current dt
            ' Requested flags that have no file in the dictionary are skipped without error.
            If Not IsTableImplemented(dt) Then
              Continue For
            Else
              Select Case dt
                ' These tables are parsed from YAML. Of them, only Blueprints is marked Big in the
                ' dictionary.
                Case DataTables.Blueprints, DataTables.Factions, DataTables.Races, DataTables.AttributeTypes, DataTables.Units,
                     DataTables.Groups, DataTables.Categories, DataTables.MarketGroups, DataTables.Activities 'YAML files, big ones are read in separate threads.
                  ' Progress arguments: the table about to be read, the tables contained so far,
                  ' the requested set, and the set-bit counts of the requested and contained
                  ' values.
                  RaiseEvent DataTableRead(Me, New DataTableReadEventArgs(dt, _dc.ContainsTables, dTables, GetSetBitCount(dTables), GetSetBitCount(_dc.ContainsTables)))
                  ' The lambda below captures this per-iteration local. Capturing dt, which is
                  ' declared outside the loop, would let a queued task see a later table value.
                  Dim yamlTable As DataTables = dt
                  If IsTableSize(dt, DataTableSize.Small) Then
                    ReadYamlFile(yamlTable)
                  Else
                    tasksList.Add(Task.Run(Sub() ReadYamlFile(yamlTable)))
                  End If

                Case Else
                  ' CSV tables go through ReadSmallTable or ReadBigTable by their dictionary size.
                  ' A table in neither class is not read and raises no event.
                  If IsTableSize(dt, DataTableSize.Small) Then
                    RaiseEvent DataTableRead(Me, New DataTableReadEventArgs(dt, _dc.ContainsTables, dTables, GetSetBitCount(dTables), GetSetBitCount(_dc.ContainsTables)))
                    ReadSmallTable(dt)

                  ElseIf IsTableSize(dt, DataTableSize.Big) Then
                    RaiseEvent DataTableRead(Me, New DataTableReadEventArgs(dt, _dc.ContainsTables, dTables, GetSetBitCount(dTables), GetSetBitCount(_dc.ContainsTables)))
                    ' This runs synchronously: ReadBigTable waits for its own batch tasks before
                    ' returning, so only queued YAML reads overlap later work.
                    ReadBigTable(dt)
                  End If
              End Select
            End If
          End If
        Next
        ' If a queued read throws, Task.WaitAll rethrows it here wrapped in an AggregateException.
        Task.WaitAll(tasksList.ToArray) 'Wait for big tables and yaml files.

      Else '(asyncUpdate = True)
        ' Both callers in this class pass False, so this branch is not reached from them.
        Throw New NotImplementedException("asyncRead mode of reading in tables is not implemented.")
      End If
    End Sub

    ''' <summary>
    ''' Links the fifteen tables of _linkableTables in a fixed order: product types first and
    ''' blueprints last. Each table is linked even if it was not loaded, and LinkTable then walks an
    ''' empty list.
    ''' </summary>
    Private Sub LinkDataTables()
      ' Every flag below is added arithmetically, so the set starts empty on each run.
      _dc._LinkedTables = 0
      ' First progress event: nothing is linked yet, so the linked count is 0 out of the set-bit
      ' count of _linkableTables.
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.ProductTypes, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.ProductTypes)
      ' Adding a distinct flag once after the reset to 0 gives the same value as a bitwise Or.
      _dc._LinkedTables += DataTables.ProductTypes
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.AttributeTypes, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.AttributeTypes)
      _dc._LinkedTables += DataTables.AttributeTypes
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.ProductTypeAttributes, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.ProductTypeAttributes)
      _dc._LinkedTables += DataTables.ProductTypeAttributes
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.MarketGroups, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.MarketGroups)
      _dc._LinkedTables += DataTables.MarketGroups
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.Groups, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.Groups)
      _dc._LinkedTables += DataTables.Groups
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.Moons, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.Moons)
      _dc._LinkedTables += DataTables.Moons
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.Planets, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.Planets)
      _dc._LinkedTables += DataTables.Planets
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.Regions, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.Regions)
      _dc._LinkedTables += DataTables.Regions
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.Constellations, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.Constellations)
      _dc._LinkedTables += DataTables.Constellations
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.SolarSystems, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.SolarSystems)
      _dc._LinkedTables += DataTables.SolarSystems
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.SolarSystemConnections, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.SolarSystemConnections)
      _dc._LinkedTables += DataTables.SolarSystemConnections
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.ProductTypeMaterials, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.ProductTypeMaterials)
      _dc._LinkedTables += DataTables.ProductTypeMaterials
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.Stations, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.Stations)
      _dc._LinkedTables += DataTables.Stations
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.Activities, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.Activities)
      _dc._LinkedTables += DataTables.Activities
      RaiseEvent DataTableLink(Me, New DataTableLinkEventArgs(DataTables.Blueprints, _dc._LinkedTables, _linkableTables, GetSetBitCount(_linkableTables), GetSetBitCount(_dc._LinkedTables)))
      LinkTable(_dc.Blueprints)
      _dc._LinkedTables += DataTables.Blueprints
    End Sub

    ''' <summary>
    ''' Reads a "$"-separated table line by line on the calling thread. Each row becomes an entry,
    ''' or is dropped when CreateTableEntryInstance returns Nothing. The flag is added to
    ''' _ContainsTables afterwards.
    ''' </summary>
    Private Sub ReadSmallTable(dTable As DataTables)
      ' The guard stops an already loaded table from being added again, along with its flag being
      ' counted twice in _ContainsTables.
      If IsTableFilled(dTable) Then Exit Sub
      Dim currentLine() As String = Nothing
      Dim dTableInstance As IDataTableEntry

      Using sr As New StreamReader(GetStream(dTable))
        ' Blank or whitespace-only lines are skipped.
        While ReadLine(currentLine, sr)
          dTableInstance = CreateTableEntryInstance(dTable, currentLine)
          AddInstanceToTable(dTable, dTableInstance)
        End While
      End Using

      ' _ContainsTables is built by arithmetic addition, so this relies on the IsTableFilled guard
      ' above to add each flag at most once.
      _dc._ContainsTables += dTable
    End Sub

    ''' <summary>
    ''' Reads non-blank lines into batches of _lineBatchSize and parses each batch on a thread-pool
    ''' task. The entries are stored on this thread once all tasks finish. For example, 2,500 lines
    ''' give tasks of 1,000, 1,000 and 500 lines.
    ''' </summary>
    Private Sub ReadBigTable(dTable As DataTables)
      If IsTableFilled(dTable) Then Exit Sub

      Using streamr As New StreamReader(GetStream(dTable))
        Dim lineBatch As New List(Of String)
        Dim freeTask As Task(Of List(Of IDataTableEntry))
        Dim tasks As New List(Of Task)

        Dim line As String = String.Empty

        ' Blank lines are skipped here too.
        While ReadLineWithoutSplit(line, streamr)
          lineBatch.Add(line)

          ' Checked after each Add, so a batch is handed off exactly when it reaches 1,000 lines.
          If lineBatch.Count = _lineBatchSize Then
            ' The batch is copied because lineBatch is cleared and refilled while the task may
            ' still be reading its list.
            Dim strListCopy As New List(Of String)
            strListCopy.AddRange(lineBatch)
            lineBatch.Clear()
            freeTask = Task.Run(Function() CreateTableEntryInstanceList(dTable, strListCopy))
            tasks.Add(freeTask)
          End If
        End While

        'Check if any at all are left to put into an own thread
        If lineBatch.Count <> 0 Then
          Dim strListRest As New List(Of String)
          strListRest.AddRange(lineBatch)
          lineBatch.Clear()
          freeTask = Task.Run(Function() CreateTableEntryInstanceList(dTable, strListRest))
          tasks.Add(freeTask)
        End If

        ' Every task must finish before results are read. A parse exception in any batch surfaces
        ' here as an AggregateException, and nothing from this table is stored.
        Task.WaitAll(tasks.ToArray)
        'Get result of each task and add each of their entry to the main datatable, this is a synchronous action to avoid multi-
        'threading and non-threadsafe collections. In the end this is a simple list<>.add(Of IDataTableEntry)() action.
        For Each taskList As Task(Of List(Of IDataTableEntry)) In tasks
          For Each classInstance As IDataTableEntry In taskList.Result
            AddInstanceToTable(dTable, classInstance)
          Next
        Next
      End Using

      ' Like ReadSmallTable, this relies on the IsTableFilled guard above to add the flag only
      ' once.
      _dc._ContainsTables += dTable
    End Sub

    ''' <summary>
    ''' Loads the whole YAML stream and uses only its first document. It removes null values, then
    ''' builds one entry per sequence item or per mapping key, depending on which group the table
    ''' belongs to.
    ''' </summary>
    Private Sub ReadYamlFile(dTable As DataTables)
      If IsTableFilled(dTable) Then Exit Sub

      Using sr As New StreamReader(GetStream(dTable))
        Dim yamlStream As New YamlStream
        yamlStream.Load(sr)
        ' Null removal happens before any entry constructor sees a node.
        RemoveNullValues(yamlStream.Documents(0).RootNode)

        ' Tables in this list are read as a top-level YAML sequence. Every other table goes to the
        ' mapping branch below, and a root node of the other kind fails the CType cast.
        If dTable = DataTables.Factions OrElse dTable = DataTables.Races OrElse
         dTable = DataTables.AttributeTypes OrElse dTable = DataTables.ProductTypeAttributes OrElse
         dTable = DataTables.Units OrElse dTable = DataTables.MarketGroups OrElse
         dTable = DataTables.ProductTypeMaterials OrElse dTable = DataTables.Activities Then
          'This file is a YAML List. This the one with "- key: " and so on.

          Dim yamlSeqNode As YamlSequenceNode = CType(yamlStream.Documents(0).RootNode, YamlSequenceNode)

          ' Each item is cast to a mapping node, so a sequence item that is a scalar throws
          ' InvalidCastException.
          For Each yamlNode As YamlNode In yamlSeqNode.Children
            Select Case dTable
              Case DataTables.Factions
                AddInstanceToTable(dTable, New Faction(CType(yamlNode, YamlMappingNode)))
              Case DataTables.Races
                AddInstanceToTable(dTable, New Race(CType(yamlNode, YamlMappingNode)))
              Case DataTables.AttributeTypes
                AddInstanceToTable(dTable, New AttributeType(CType(yamlNode, YamlMappingNode)))
              Case DataTables.ProductTypeAttributes
                AddInstanceToTable(dTable, New ProductTypeAttribute(CType(yamlNode, YamlMappingNode)))
              Case DataTables.Units
                AddInstanceToTable(dTable, New Unit(CType(yamlNode, YamlMappingNode)))
              Case DataTables.MarketGroups
                AddInstanceToTable(dTable, New MarketGroup(CType(yamlNode, YamlMappingNode)))
              Case DataTables.ProductTypeMaterials
                AddInstanceToTable(dTable, New ProductTypeMaterial(CType(yamlNode, YamlMappingNode)))
              Case DataTables.Activities
                AddInstanceToTable(dTable, New Activity(CType(yamlNode, YamlMappingNode)))
            End Select
          Next

        Else
          'This file is a typical YAML-file. The one without dashes and each table/instance identified as an uniq key: a logic ID.

          Dim yamlMapNode As YamlMappingNode = CType(yamlStream.Documents(0).RootNode, YamlMappingNode)
          ' Each pair is the entry's ID key and its mapping. Blueprint also receives the DataCore,
          ' and ProductType receives the description option.
          For Each keyValPair As KeyValuePair(Of YamlNode, YamlNode) In yamlMapNode.Children
            Select Case dTable
              Case DataTables.Blueprints
                AddInstanceToTable(dTable, New Blueprint(keyValPair, _dc))
              Case DataTables.ProductTypes
                AddInstanceToTable(dTable, New ProductType(keyValPair, _loadDescriptions))
              Case DataTables.Categories
                AddInstanceToTable(dTable, New Category(keyValPair))
              Case DataTables.Groups
                AddInstanceToTable(dTable, New Group(keyValPair))
            End Select
          Next
        End If
      End Using

      _dc._ContainsTables += dTable
    End Sub

    ''' <summary>
    ''' Drops every mapping key whose value is a YAML null ("null", "~" or nothing), so the entry
    ''' constructors treat it as a missing key.
    ''' </summary>
    Private Sub RemoveNullValues(node As YamlNode)
      ' Walks the tree depth first and removes keys whose value is a plain-style null scalar.
      ' Nested mappings and sequences are cleaned as well, while null items inside a sequence are
      ' left in place.
      If TypeOf node Is YamlMappingNode Then
        Dim mapNode As YamlMappingNode = CType(node, YamlMappingNode)
        ' ToList takes a snapshot, so removing keys does not break the enumeration of the live
        ' children collection.
        For Each kvp In mapNode.Children.ToList()
          Dim scalar As YamlScalarNode = TryCast(kvp.Value, YamlScalarNode)
          ' Only plain-style scalars count. A quoted value such as "null" stays as text, while
          ' plain NULL or Null is removed because the check is case-insensitive.
          If scalar IsNot Nothing AndAlso scalar.Style = YamlDotNet.Core.ScalarStyle.Plain AndAlso
             (scalar.Value = "" OrElse scalar.Value = "~" OrElse scalar.Value.ToLowerInvariant = "null") Then
            mapNode.Children.Remove(kvp.Key)
          Else
            RemoveNullValues(kvp.Value)
          End If
        Next
      ElseIf TypeOf node Is YamlSequenceNode Then
        For Each child In CType(node, YamlSequenceNode).Children
          RemoveNullValues(child)
        Next
      End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing or empty row, a header row (a first field that is not a
    ''' number) and for tables with no case below;
    ''' AddInstanceToTable ignores Nothing, so such rows are dropped. Column positions are fixed,
    ''' and a row with too few fields throws IndexOutOfRangeException.
    ''' </summary>
    Private Function CreateTableEntryInstance(dTable As DataTables, ByRef currentLine As String()) As IDataTableEntry
      ' An empty first field does not count as a header. The row is parsed, and ParseId turns the
      ' empty ID into -1.
      If currentLine Is Nothing OrElse currentLine.Count = 0 OrElse (currentLine(0) <> "" AndAlso Not IsNumeric(currentLine(0))) Then
        Return Nothing
      Else
        Select Case dTable
          Case DataTables.Units
            ' IIf evaluates both arguments, so the description column is indexed even when
            ' descriptions are off. The row must therefore still have that column.
            Return New Unit With {
            ._UnitId = ParseId(currentLine(0)),
            ._UnitName = currentLine(1),
            ._DisplayName = currentLine(2),
            ._Description = CStr(IIf(_loadDescriptions, currentLine(3), String.Empty))
          }
          ' A row must have at least 11 fields. The category number is cast straight to the enum
          ' without a range check.
          Case DataTables.AttributeTypes
            Return New AttributeType With {
            ._AttributeId = ParseId(currentLine(0)),
            ._AttributeName = currentLine(1),
            ._Description = CStr(IIf(_loadDescriptions, currentLine(2), String.Empty)),
            ._IconId = ParseId(currentLine(3)),
            ._DefaultValue = ParseDbl(currentLine(4)),
            ._Published = ParseBool(currentLine(5)),
            ._DisplayName = currentLine(6),
            ._UnitId = ParseId(currentLine(7)),
            ._IsStackable = ParseBool(currentLine(8)),
            ._IsHighGood = ParseBool(currentLine(9)),
            ._CategoryId = CType(ParseId(currentLine(10)), Dogma.Enums.AttributeCategory)
          }
          ' Integer and floating-point value columns are both kept; an empty one becomes 0.
          Case DataTables.ProductTypeAttributes
            Return New ProductTypeAttribute With {
            ._TypeId = ParseId(currentLine(0)),
            ._AttributeId = ParseId(currentLine(1)),
            ._ValueInt = ParseInt(currentLine(2)),
            ._ValueDbl = ParseDbl(currentLine(3))
          }
          ' Sixteen fields, 0 to 15, are required. BasePrice is parsed as Decimal and the other
          ' amounts as Double.
          Case DataTables.ProductTypes
            Return New ProductType With {
            ._TypeId = ParseId(currentLine(0)),
            ._GroupId = ParseId(currentLine(1)),
            ._TypeName = currentLine(2),
            ._Description = CStr(IIf(_loadDescriptions, currentLine(3), String.Empty)),
            ._Mass = ParseDbl(currentLine(4)),
            ._Volume = ParseDbl(currentLine(5)),
            ._Capacity = ParseDbl(currentLine(6)),
            ._PortionSize = ParseInt(currentLine(7)),
            ._RaceId = ParseId(currentLine(8)),
            ._BasePrice = ParseDec(currentLine(9)),
            ._Published = ParseBool(currentLine(10)),
            ._MarketGroupId = ParseId(currentLine(11)),
            ._IconId = ParseId(currentLine(12)),
            ._Radius = ParseDbl(currentLine(13)),
            ._GraphicId = ParseId(currentLine(14)),
            ._SoundId = ParseId(currentLine(15))
          }
          ' Column 2 is skipped.
          Case DataTables.Categories
            Return New Category With {
            ._CategoryId = ParseId(currentLine(0)),
            ._CategoryName = currentLine(1),
            ._IconId = ParseId(currentLine(3)),
            ._Published = ParseBool(currentLine(4))
          }
          ' Columns 3, 6 and 7 are skipped, but the row still needs at least 12 fields.
          Case DataTables.Groups
            Return New Group With {
            ._GroupId = ParseId(currentLine(0)),
            ._CategoryId = ParseId(currentLine(1)),
            ._GroupName = currentLine(2),
            ._IconId = ParseId(currentLine(4)),
            ._UseBasePrice = ParseBool(currentLine(5)),
            ._Anchored = ParseBool(currentLine(8)),
            ._Anchorable = ParseBool(currentLine(9)),
            ._FittableNonSingleton = ParseBool(currentLine(10)),
            ._Published = ParseBool(currentLine(11))
          }
          ' _RaceIds and _MilitiaCorporationId are parsed with ParseInt, so a blank gives 0, not
          ' -1.
          Case DataTables.Factions
            Return New Faction With {
            ._FactionId = ParseId(currentLine(0)),
            ._FactionName = currentLine(1),
            ._Description = CStr(IIf(_loadDescriptions, currentLine(2), String.Empty)),
            ._RaceIds = ParseInt(currentLine(3)),
            ._SolarSystemId = ParseId(currentLine(4)),
            ._CorporationId = ParseId(currentLine(5)),
            ._SizeFactor = ParseInt(currentLine(6)),
            ._StationCount = ParseInt(currentLine(7)),
            ._StationSystemCount = ParseInt(currentLine(8)),
            ._MilitiaCorporationId = ParseInt(currentLine(9)),
            ._IconId = ParseId(currentLine(10))
          }
          ' Both description columns follow the _loadDescriptions option.
          Case DataTables.Races
            Return New Race With {
            ._RaceId = ParseId(currentLine(0)),
            ._RaceName = currentLine(1),
            ._Description = CStr(IIf(_loadDescriptions, currentLine(2), String.Empty)),
            ._IconId = ParseId(currentLine(3)),
            ._ShortDescription = CStr(IIf(_loadDescriptions, currentLine(4), String.Empty))
          }
          Case DataTables.MarketGroups
            Return New MarketGroup With {
            ._MarketGroupId = ParseId(currentLine(0)),
            ._ParentGroupId = ParseId(currentLine(1)),
            ._MarketGroupName = currentLine(2),
            ._Description = CStr(IIf(_loadDescriptions, currentLine(3), String.Empty)),
            ._IconId = ParseId(currentLine(4)),
            ._HasTypes = ParseBool(currentLine(5))
          }
          ' Moons, planets, regions and constellations share one 15-column layout and the
          ' Celestial type; AddInstanceToTable sends each to its own table.
          Case DataTables.Moons, DataTables.Planets, DataTables.Regions, DataTables.Constellations
            Return New Celestial With {
            ._ItemId = ParseId(currentLine(0)),
            ._TypeId = ParseId(currentLine(1)),
            ._GroupId = ParseId(currentLine(2)),
            ._SolarSystemId = ParseId(currentLine(3)),
            ._ConstellationId = ParseId(currentLine(4)),
            ._RegionId = ParseId(currentLine(5)),
            ._OrbitId = ParseId(currentLine(6)),
            ._X = ParseDbl(currentLine(7)),
            ._Y = ParseDbl(currentLine(8)),
            ._Z = ParseDbl(currentLine(9)),
            ._Radius = ParseDbl(currentLine(10)),
            ._ItemName = currentLine(11),
            ._Security = ParseDbl(currentLine(12)),
            ._CelestialIndex = ParseInt(currentLine(13)),
            ._OrbitIndex = ParseInt(currentLine(14))
          }
          ' Same 15-column layout as above, stored as SolarSystem.
          Case DataTables.SolarSystems
            Return New SolarSystem With {
            ._ItemId = ParseId(currentLine(0)),
            ._TypeId = ParseId(currentLine(1)),
            ._GroupId = ParseId(currentLine(2)),
            ._SolarSystemId = ParseId(currentLine(3)),
            ._ConstellationId = ParseId(currentLine(4)),
            ._RegionId = ParseId(currentLine(5)),
            ._OrbitId = ParseId(currentLine(6)),
            ._X = ParseDbl(currentLine(7)),
            ._Y = ParseDbl(currentLine(8)),
            ._Z = ParseDbl(currentLine(9)),
            ._Radius = ParseDbl(currentLine(10)),
            ._ItemName = currentLine(11),
            ._Security = ParseDbl(currentLine(12)),
            ._CelestialIndex = ParseInt(currentLine(13)),
            ._OrbitIndex = ParseInt(currentLine(14))
          }
          ' One row per material of a type. AddInstanceToTable keys these by running count, so a
          ' type can appear on several rows.
          Case DataTables.ProductTypeMaterials
            Return New ProductTypeMaterial With {
            ._TypeId = ParseId(currentLine(0)),
            ._MaterialTypeId = ParseId(currentLine(1)),
            ._Quantity = ParseInt(currentLine(2))
          }
          ' Eighteen fields are required; coordinates are in columns 12 to 14.
          Case DataTables.Stations
            Return New Station With {
            ._StationId = ParseId(currentLine(0)),
            ._Security = ParseDbl(currentLine(1)),
            ._DockingCostPerVolume = ParseDbl(currentLine(2)),
            ._MaxShipVolumeDockable = ParseDbl(currentLine(3)),
            ._OfficeRentalCost = ParseDbl(currentLine(4)),
            ._OperationId = ParseId(currentLine(5)),
            ._StationTypeId = ParseId(currentLine(6)),
            ._CorporationId = ParseId(currentLine(7)),
            ._SolarSystemId = ParseId(currentLine(8)),
            ._ConstellationId = ParseId(currentLine(9)),
            ._RegionId = ParseId(currentLine(10)),
            ._StationName = currentLine(11),
            ._X = ParseDbl(currentLine(12)),
            ._Y = ParseDbl(currentLine(13)),
            ._Z = ParseDbl(currentLine(14)),
            ._ReprocessingEfficiency = ParseDbl(currentLine(15)),
            ._ReprocessingStationsTake = ParseDbl(currentLine(16)),
            ._ReprocessingHangarFlag = ParseInt(currentLine(17))
          }
          Case DataTables.Activities
            ' _IconNo keeps the raw text without parsing.
            Return New Activity With {
            ._ActivityId = ParseId(currentLine(0)),
            ._ActivityName = currentLine(1),
            ._IconNo = currentLine(2),
            ._Description = CStr(IIf(_loadDescriptions, currentLine(3), String.Empty)),
            ._Published = ParseBool(currentLine(4))
          }
          ' Each row is one directed jump between two systems with their constellations and
          ' regions. Rows are stored by running count, so duplicates are kept.
          Case DataTables.SolarSystemConnections
            Return New SolarSystemJump With {
            ._FromRegionId = ParseId(currentLine(0)),
            ._FromConstellationId = ParseId(currentLine(1)),
            ._FromSolarSystemId = ParseId(currentLine(2)),
            ._ToSolarSystemId = ParseId(currentLine(3)),
            ._ToConstellationId = ParseId(currentLine(4)),
            ._ToRegionId = ParseId(currentLine(5))
          }
          ' Tables without a case here yield Nothing, and their rows are silently dropped.
          Case Else
            Return Nothing
        End Select
      End If
    End Function

    ''' <summary>
    ''' Runs on a worker task for one batch: it splits and trims each line, then collects only
    ''' non-Nothing entries. It reads only its own batch list and returns a new list, leaving
    ''' DataCore storage to the caller's thread.
    ''' </summary>
    Private Function CreateTableEntryInstanceList(dTable As DataTables, ByRef strListcopy As List(Of String)) As List(Of IDataTableEntry)
      Dim retList As New List(Of IDataTableEntry)
      Dim currentLine() As String
      Dim tableEntryInstance As IDataTableEntry

      For Each strlines As String In strListcopy
        ' For example, a line whose fields are 34 and Tritanium joined by "$" splits into two
        ' fields, and _trimChars then removes quotes and spaces.
        currentLine = strlines.Split(CType(_deliminator, Char()))
        For i As Integer = 0 To currentLine.Length - 1
          currentLine(i) = currentLine(i).Trim(_trimChars)
        Next

        If Not (currentLine Is Nothing OrElse currentLine.Count = 0) Then
          'Create instance
          tableEntryInstance = CreateTableEntryInstance(dTable, currentLine)
          If Not tableEntryInstance Is Nothing Then retList.Add(tableEntryInstance)
        End If
      Next

      Return retList
    End Function

    ''' <summary>
    ''' Stores one entry in its DataCore table. Most tables are keyed by the entry's ID;
    ''' ProductTypeAttributes, ProductTypeMaterials and SolarSystemConnections are keyed by the
    ''' current count, giving keys 0, 1, 2 and so on in insertion order. Nothing and tables without
    ''' a case are ignored.
    ''' </summary>
    Private Sub AddInstanceToTable(dTable As DataTables, ByRef instance As IDataTableEntry)
      If instance Is Nothing Then Exit Sub
      Select Case dTable
        Case DataTables.Units
          Dim entry As Unit = CType(instance, Unit)
          _dc._UnitsTable.Add(entry.UnitId, entry)
        Case DataTables.AttributeTypes
          Dim entry As AttributeType = CType(instance, AttributeType)
          _dc._AttributeTypesTable.Add(entry._AttributeId, entry)
        Case DataTables.ProductTypeAttributes
          Dim entry As ProductTypeAttribute = CType(instance, ProductTypeAttribute)
          ' The key equals the count before the Add, so the first entry gets 0 and the next gets
          ' 1.
          _dc._ProductTypeAttributesTable.Add(_dc._ProductTypeAttributesTable.Count, entry)
        Case DataTables.ProductTypes
          Dim entry As ProductType = CType(instance, ProductType)
          _dc._ProductTypesTable.Add(entry._TypeId, entry)
        Case DataTables.Categories
          Dim entry As Category = CType(instance, Category)
          _dc._CategoriesTable.Add(entry._CategoryId, entry)
        Case DataTables.Groups
          Dim entry As Group = CType(instance, Group)
          _dc._GroupsTable.Add(entry._GroupId, entry)
        Case DataTables.Factions
          Dim entry As Faction = CType(instance, Faction)
          _dc._FactionsTable.Add(entry._FactionId, entry)
        Case DataTables.Races
          Dim entry As Race = CType(instance, Race)
          _dc._RacesTable.Add(entry._RaceId, entry)
        Case DataTables.MarketGroups
          Dim entry As MarketGroup = CType(instance, MarketGroup)
          _dc._MarketGroupsTable.Add(entry._MarketGroupId, entry)
        Case DataTables.Moons
          Dim entry As Celestial = CType(instance, Celestial)
          _dc._MoonsTable.Add(entry._ItemId, entry)
        Case DataTables.Planets
          Dim entry As Celestial = CType(instance, Celestial)
          _dc._PlanetsTable.Add(entry._ItemId, entry)
        Case DataTables.Regions
          Dim entry As Celestial = CType(instance, Celestial)
          _dc._RegionsTable.Add(entry._ItemId, entry)
        Case DataTables.Constellations
          Dim entry As Celestial = CType(instance, Celestial)
          _dc._ConstellationsTable.Add(entry._ItemId, entry)
        Case DataTables.SolarSystems
          Dim entry As SolarSystem = CType(instance, SolarSystem)
          _dc._SolarSystemsTable.Add(entry._ItemId, entry)
        Case DataTables.ProductTypeMaterials
          Dim entry As ProductTypeMaterial = CType(instance, ProductTypeMaterial)
          _dc._ProductTypeMaterialsTable.Add(_dc._ProductTypeMaterialsTable.Count, entry)
        Case DataTables.Stations
          Dim entry As Station = CType(instance, Station)
          _dc._StationsTable.Add(entry._StationId, entry)
        Case DataTables.Activities
          Dim entry As Activity = CType(instance, Activity)
          _dc._ActivitiesTable.Add(entry.ActivityId, entry)
        Case DataTables.Blueprints
          Dim entry As Blueprint = CType(instance, Blueprint)
          _dc._BlueprintsTable.Add(entry._TypeId, entry)
        Case DataTables.SolarSystemConnections
          Dim entry As SolarSystemJump = CType(instance, SolarSystemJump)
          _dc._SolarSystemConnectionsTable.Add(_dc._SolarSystemConnectionsTable.Count, entry)
        ' Tables without a case here are ignored.
        Case Else
      End Select
    End Sub


    'Data access methods.
    Private Function GetStream(dTable As DataTables) As Stream
      ' Unlike IsTableSize and IsTableImplemented, this throws for a table with no dictionary
      ' entry.
      Dim tableInfo As DataTableInfo = Nothing
      If Not _tableFileNamesDictionary.TryGetValue(dTable, tableInfo) Then
        Throw New ArgumentException($"Couldn't find table information associated with the given DataTables: {dTable.ToString}")
      End If

      ' The zip is used only if it exists and has an entry named after the table file. Otherwise
      ' the loose file with that name in the same folder is tried. For example, with the defaults
      ' the archive path is the assembly folder plus "eveStaticData.zip".
      If System.IO.File.Exists(_dataSrcDir & _zipFileName) AndAlso ZipContainsEntry(_dataSrcDir, _zipFileName, tableInfo.FileName) Then
        Return GetZipEntryStream(_dataSrcDir, _zipFileName, tableInfo.FileName)
      Else
        If File.Exists(_dataSrcDir & tableInfo.FileName) Then
          Try
            ' The file is opened read-only and shared for reading; the StreamReader in each reader
            ' closes it.
            Return File.Open(_dataSrcDir & tableInfo.FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
          Catch ex As Exception
            'Do nothing, proceed to throw a missing file exception down below.
          End Try
        End If
      End If

      ' Reached when neither source exists or the loose file could not be opened.
      Throw New ArgumentException($"Couldn't find a data source for the data table named: {dTable.ToString}.")
    End Function

    ''' <summary>
    ''' Skips blank lines; returns False at end of stream, leaving currentLine unchanged.
    ''' </summary>
    Private Function ReadLine(ByRef currentLine As String(), ByRef dataSrcStreamReader As StreamReader) As Boolean
      ' Splits and trims the same way as CreateTableEntryInstanceList, but for one line read from
      ' the stream.
      If dataSrcStreamReader Is Nothing OrElse dataSrcStreamReader.BaseStream Is Nothing Then
        Throw New ArgumentException("Either the streamreader or it's enclosed stream references nothing: trying to read a closed stream?")
      Else
        Dim sLine As String
        Do
          ' EndOfStream is checked before each read, so a file that ends in blank lines returns
          ' False instead of an empty row.
          If dataSrcStreamReader.EndOfStream Then Return False
          sLine = dataSrcStreamReader.ReadLine
        Loop While String.IsNullOrWhiteSpace(sLine)

        ' Every field keeps its position, so empty fields between separators remain empty strings
        ' and column indexes stay fixed.
        currentLine = sLine.Split(CType(_deliminator, Char()))
        For i = 0 To currentLine.Length - 1
          currentLine(i) = currentLine(i).Trim(_trimChars)
        Next
        Return True
      End If
    End Function

    ''' <summary>
    ''' Used by ReadBigTable, which splits later inside each batch task.
    ''' </summary>
    Private Function ReadLineWithoutSplit(ByRef currentLine As String, ByRef dataSrcStreamReader As StreamReader) As Boolean
      If dataSrcStreamReader Is Nothing OrElse dataSrcStreamReader.BaseStream Is Nothing Then
        Throw New ArgumentException("Either the streamreader or it's enclosed stream references nothing: trying to read a closed stream?")
      Else
        Do
          If dataSrcStreamReader.EndOfStream Then Return False
          currentLine = dataSrcStreamReader.ReadLine
        Loop While String.IsNullOrWhiteSpace(currentLine)
        Return True
      End If
    End Function

    ''' <summary>
    ''' Calls Link on each entry with the DataCore, so entries can look up related tables; that is
    ''' why LinkDataTables runs only after reading.
    ''' </summary>
    Private Sub LinkTable(ByRef table As IReadOnlyList(Of IDataTableEntry))
      For Each entry As IDataTableEntry In table
        entry.Link(_dc)
      Next
    End Sub

    ''' <summary>
    ''' A table missing from the dictionary gives False for every size, so ScheduleReadTables reads
    ''' nothing for it.
    ''' </summary>
    Private Function IsTableSize(dTable As DataTables, tSize As DataTableSize) As Boolean
      Dim tableInfo As DataTableInfo = Nothing
      If Not _tableFileNamesDictionary.TryGetValue(dTable, tableInfo) Then Return False

      Return tSize = tableInfo.TableSize
    End Function

    ''' <summary>
    ''' The only test is whether the dictionary has an entry for the table.
    ''' </summary>
    Private Function IsTableImplemented(dTable As DataTables) As Boolean
      Dim tableInfo As DataTableInfo = Nothing
      If Not _tableFileNamesDictionary.TryGetValue(dTable, tableInfo) Then Return False

      Return True
    End Function

    ''' <summary>
    ''' A table counts as filled once it holds at least one entry. A read that produced no entries
    ''' leaves it unfilled.
    ''' </summary>
    Private Function IsTableFilled(dTable As DataTables) As Boolean
      Select Case dTable
        Case DataTables.Units
          Return _dc._UnitsTable.Count <> 0
        Case DataTables.AttributeTypes
          Return _dc._AttributeTypesTable.Count <> 0
        Case DataTables.ProductTypeAttributes
          Return _dc._ProductTypeAttributesTable.Count <> 0
        Case DataTables.ProductTypes
          Return _dc._ProductTypesTable.Count <> 0
        Case DataTables.Categories
          Return _dc._CategoriesTable.Count <> 0
        Case DataTables.Groups
          Return _dc._GroupsTable.Count <> 0
        Case DataTables.Factions
          Return _dc._FactionsTable.Count <> 0
        Case DataTables.Races
          Return _dc._RacesTable.Count <> 0
        Case DataTables.MarketGroups
          Return _dc._MarketGroupsTable.Count <> 0
        Case DataTables.Moons
          Return _dc._MoonsTable.Count <> 0
        Case DataTables.Planets
          Return _dc._PlanetsTable.Count <> 0
        Case DataTables.Regions
          Return _dc._RegionsTable.Count <> 0
        Case DataTables.Constellations
          Return _dc._ConstellationsTable.Count <> 0
        Case DataTables.SolarSystems
          Return _dc._SolarSystemsTable.Count <> 0
        Case DataTables.ProductTypeMaterials
          Return _dc._ProductTypeMaterialsTable.Count <> 0
        Case DataTables.Stations
          Return _dc._StationsTable.Count <> 0
        Case DataTables.Activities
          Return _dc._ActivitiesTable.Count <> 0
        Case DataTables.Blueprints
          Return _dc._BlueprintsTable.Count <> 0
        Case DataTables.SolarSystemConnections
          Return _dc._SolarSystemConnectionsTable.Count <> 0
        Case Else
          ' Treating an unknown table as filled makes every reader return at once for it.
          Return True 'This case will trigger if the implementation get in conflict with the enum.
      End Select
    End Function

    ''' <summary>
    ''' Each step clears the lowest set bit. For example, 11 (binary 1011) goes to 1010, then 1000,
    ''' then 0, giving 3. DataTables values are widened to Long when passed in.
    ''' </summary>
    Private Function GetSetBitCount(lValue As Long) As Integer
      Dim iCount As Integer = 0

      'Loop the value while there are still bits
      While lValue <> 0
        'Remove the end bit
        lValue = lValue And (lValue - 1)
        'Increment the count
        iCount += 1
      End While

      'Return the count
      Return iCount
    End Function

    ''' <summary>
    ''' A blank field gives 0. CInt throws InvalidCastException on non-numeric text, unlike
    ''' ParseDbl, which returns 0.
    ''' </summary>
    Private Function ParseInt(ByRef str As String) As Integer
      If String.IsNullOrWhiteSpace(str) Then
        Return 0
      Else
        ' Turns an en dash into a hyphen-minus, so a field written with an en dash before 5 parses
        ' as -5. Because str is ByRef, the caller's array element is rewritten too.
        str = str.Replace(ChrW(&H2013), "-")
        Return CInt(str)
      End If
    End Function

    ''' <summary>
    ''' A blank field gives -1, which keeps an absent ID apart from 0. Non-numeric text throws from
    ''' CInt.
    ''' </summary>
    Private Function ParseId(ByRef str As String) As Integer
      If String.IsNullOrWhiteSpace(str) Then
        Return -1
      Else
        Return CInt(str)
      End If
    End Function

    ''' <summary>
    ''' Any text that does not parse gives 0 with no error. NumberStyles.Any also accepts thousands
    ''' separators, exponents and a currency symbol.
    ''' </summary>
    Private Function ParseDbl(ByRef str As String) As Double
      If String.IsNullOrWhiteSpace(str) Then
        Return CDbl(0)
      Else
        Dim ret As Double = 0.0#
        If Double.TryParse(str, NumberStyles.Any, _tableCulture, ret) Then
          Return ret
        Else
          Return CDbl(0)
        End If
      End If
    End Function

    ''' <summary>
    ''' Same rules as ParseDbl, with Decimal precision for prices.
    ''' </summary>
    Private Function ParseDec(ByRef str As String) As Decimal
      If String.IsNullOrWhiteSpace(str) Then
        Return CDec(0)
      Else
        Dim ret As Decimal = 0
        If Decimal.TryParse(str, NumberStyles.Any, _tableCulture, ret) Then
          Return ret
        Else
          Return CDec(0)
        End If
      End If
    End Function

    ''' <summary>
    ''' A blank field gives False. CBool accepts "True" and "False" in any case, and numeric text,
    ''' where "0" gives False and any other number gives True; other text throws
    ''' InvalidCastException.
    ''' </summary>
    Private Function ParseBool(ByRef str As String) As Boolean
      If String.IsNullOrWhiteSpace(str) Then
        Return False
      Else
        Return CBool(str)
      End If
    End Function

    ''' <summary>
    ''' Handler signatures for the three events declared at the top of the class.
    ''' </summary>
    Public Delegate Sub DataTableReadEventHandler(sender As Object, e As DataTableReadEventArgs)
    Public Delegate Sub DataTableLinkEventHandler(sender As Object, e As DataTableLinkEventArgs)
    Public Delegate Sub ModifyDataCoreCompleteEventHandler(sender As Object, e As ModifyDataCoreCompleteEventArgs)
  End Class
End Namespace
