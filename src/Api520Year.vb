''' <summary>Enumerates the selectable years used to specify the pressure relief valve sizing procedure of API 520.</summary>
Friend Enum Api520Year
    ''' <summary>
    ''' Values increase with edition year, so numeric order follows chronological order.
    ''' </summary>
    api1976 = 0
    api1993 = 1
    api2000 = 2
    api2014 = 3
End Enum
