' RCA (Root Cause Analysis) Data Models
''' <summary>
''' Root Cause Analysis finding with narrative and evidence
''' </summary>
Public Class RCAFinding
    Public Property Scenario As RCAScenario
    Public Property Severity As RCASeverity
    Public Property EntityName As String            ' Affected entity (node name, user name, etc.)
    Public Property ClusterID As Integer
    Public Property EventTime As DateTime
    Public Property Headline As String              ' Short summary
    Public Property Narrative As String             ' Human-language explanation
    ''' <summary>
    ''' Each finding gets its own empty list, so callers can add entries without a null check unless
    ''' it is replaced.
    ''' </summary>
    Public Property Timeline As New List(Of RCATimelineEntry)  ' Evidence chronology
    Public Property ProbableCause As String         ' Root cause hypothesis
    Public Property Confidence As String
    ''' <summary>
    ''' Local time at construction, independent of EventTime; set it explicitly to override.
    ''' </summary>
    Public Property GeneratedAt As DateTime = DateTime.Now
End Class

''' <summary>
''' Single timeline entry in RCA finding
''' </summary>
Public Class RCATimelineEntry
    Public Property EntryTime As DateTime
    Public Property EventType As String
    Public Property Description As String           ' What happened
    Public Property Severity As String
End Class
