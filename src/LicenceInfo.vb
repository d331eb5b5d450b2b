''' <summary>
''' What LicenceManager.LoadLicence read. Without a valid licence: IsValid False, LicenceType
''' "Unlicensed", MaxClusters 0.
''' </summary>
Public Class LicenceInfo
    ''' <summary>
    ''' Every property starts at its unlicensed default, so a plain New LicenceInfo() is the result
    ''' LicenceManager returns for any missing or failed licence.
    ''' </summary>
    Public Property IsValid As Boolean = False
    Public Property LicenceType As String = "Unlicensed"
    Public Property MaxClusters As Integer = 0
    Public Property ExpiryDate As Date = Date.MinValue
    Public Property CustomerName As String = ""

    Public ReadOnly Property IsExpired As Boolean
        Get
            ' The comparison is strict, so a licence is still current on its expiry day and
            ' expired from the next day. The Date.MinValue default also makes an unlicensed
            ' instance count as expired.
            Return ExpiryDate < Date.Today
        End Get
    End Property

    Public ReadOnly Property StatusDisplay As String
        Get
            If Not IsValid Then Return "Unlicensed"
            If IsExpired Then Return $"{LicenceType} — expired {ExpiryDate:yyyy-MM-dd}"
            Return $"{LicenceType} — {CustomerName} — valid to {ExpiryDate:yyyy-MM-dd}"
        End Get
    End Property
End Class
