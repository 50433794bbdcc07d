Namespace Core.Enums
    ''' <summary>
    ''' The tables of the data core, one bit each. Tables are read in bit order, so Blueprints, whose
    ''' entries look up product types and activities while they are read, comes last.
    ''' </summary>
    <Flags>
    Public Enum DataTables As Integer
        Units = 1
        AttributeTypes = 2
        ProductTypeAttributes = 4
        ProductTypes = 8
        MarketGroups = 16
        Categories = 32
        Groups = 64
        Races = 128
        Factions = 256
        Moons = 512
        Planets = 1024
        SolarSystems = 2048
        Constellations = 4096
        Regions = 8192
        ProductTypeMaterials = 16384
        Stations = 32768
        Activities = 65536
        SolarSystemConnections = 131072
        Blueprints = 262144
        ''' <summary>
        ''' No icon table is read; entries with an icon id look it up here and find nothing.
        ''' </summary>
        Icons = 524288
        ''' <summary>
        ''' Every table that can be read.
        ''' </summary>
        All = Units Or AttributeTypes Or ProductTypeAttributes Or ProductTypes Or MarketGroups Or Categories Or Groups Or
              Races Or Factions Or Moons Or Planets Or SolarSystems Or Constellations Or Regions Or ProductTypeMaterials Or
              Stations Or Activities Or SolarSystemConnections Or Blueprints
    End Enum
End Namespace
