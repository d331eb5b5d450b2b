''' <summary>
''' One reading that strays from its node's baseline, as found by AnomalyEngine.
''' </summary>
Public Class AnomalyResult
    Public Property ClusterID As Integer
    Public Property NodeName As String
    Public Property AnomalyType As String
    Public Property Severity As String
    Public Property Message As String
    Public Property CurrentValue As Decimal
    Public Property BaselineValue As Decimal
    Public Property DeviationPct As Decimal
End Class
