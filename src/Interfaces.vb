''' <summary>
''' Interface for UI controls that support real-time data refresh.
''' </summary>
Public Interface IRefreshable
    Sub RefreshData()
End Interface

''' <summary>RCA scenario types for the Analysis Panel.</summary>
Public Enum RCAScenario
    VMMigration
    NodeDown
    CSVSpaceLoss
    AnomalySpike
End Enum

''' <summary>RCA severity levels.</summary>
Public Enum RCASeverity
    ''' <summary>
    ''' Implicit values count up from zero, so an unset severity reads as Info.
    ''' </summary>
    Info
    Warning
    Critical
End Enum
