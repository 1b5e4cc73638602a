''' <summary>Enumerates the selectable pressure relief valve types.</summary>
Friend Enum en_ValveType As Integer

    ''' <summary>Represents a balanced valve.</summary>
    Balanced = 0

    ''' <summary>Represents a conventional valve.</summary>
    Conventional = 1

    ''' <summary>Represents a pilot valve.</summary>
    Pilot = 2
End Enum
