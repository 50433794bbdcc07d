Namespace Tables.Dogma.Enums
    ''' <summary>
    ''' The category of a dogma attribute, as numbered by the categoryID of the static data.
    ''' </summary>
    Public Enum AttributeCategory
        Fitting = 1
        Shield = 2
        Armor = 3
        [Structure] = 4
        Capacitor = 5
        Targeting = 6
        Miscellaneous = 7
        RequiredSkills = 8
        NULL = 9
        AI = 10
    End Enum
End Namespace
