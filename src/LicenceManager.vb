Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Linq

''' <summary>
''' Reads licence.lic from the program's data folder: an XML licence (Type, MaxClusters, Expiry,
''' Customer) whose Signature is an RSA SHA-256 signature, checked against the vendor's public key.
''' </summary>
Public Class LicenceManager

    ''' <summary>
    ''' Only the public modulus and exponent are here, in the RSAKeyValue XML that FromXmlString
    ''' reads, so this code can verify signatures but cannot create them.
    ''' </summary>
    Private Const PUBLIC_KEY As String =
        "<RSAKeyValue><Modulus>7tQZeskw76GozN1ChfTCTwwaeuO9krXEXQ1kTWThnAF0dgg2u0NKw7GSYfxmj6HAquWk" &
        "AV9s4X/xKpOCY7m/vJOAiBa9HPZJL+JKdxetgPdc+OvxDM+n1SQZp4XYrbs+yRZS6i1qZEEx4dBgqwjc6OSbIrcIGK8e" &
        "+5Ns3gDwVZh0In5yBhnwS4QhfyvODgFwLoSTGjPrG7vkXsmNAgHfeKmYBK4U5QQCamOk+mITM6A+vnyqHDW/Qy7ldK7L" &
        "diuXX3jBoT5MC1/+8mlcyuV2kbD98CdolNk4uEkE7CoGMQI4eHIOsOoHZCzcCMjvaoiRQ0do/x50pZkbpwZgu/S2CQ==" &
        "</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    Public Shared ReadOnly Property LicencePath As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                "HyperVThis", "licence.lic")
        End Get
    End Property

    ''' <summary>
    ''' A missing, unreadable or wrongly signed file gives an unlicensed LicenceInfo.
    ''' </summary>
    Public Shared Function LoadLicence() As LicenceInfo
        Try
            ' A missing file returns early. Every other failure below gives an unlicensed result
            ' through the Catch, such as malformed XML, a missing element whose .Value throws, or
            ' bad Base64.
            If Not File.Exists(LicencePath) Then Return New LicenceInfo()
            Dim x = XDocument.Load(LicencePath).Root
            Dim licType = x.Element("Type").Value
            Dim maxClusters = x.Element("MaxClusters").Value
            Dim expiry = x.Element("Expiry").Value
            Dim customer = x.Element("Customer").Value
            ' The signed bytes are the four element texts joined by "|" in this fixed order and
            ' UTF-8 encoded. Any edit to a value, the order or the separator makes verification
            ' fail.
            Dim data = Encoding.UTF8.GetBytes($"{licType}|{maxClusters}|{expiry}|{customer}")
            Using rsa As New RSACryptoServiceProvider()
                rsa.FromXmlString(PUBLIC_KEY)
                If Not rsa.VerifyData(data, "SHA256", Convert.FromBase64String(x.Element("Signature").Value)) Then
                    Return New LicenceInfo()
                End If
            End Using
            ' The signature covers text only. A signed MaxClusters or Expiry that does not parse
            ' as an integer or as yyyy-MM-dd still throws here and ends unlicensed.
            Return New LicenceInfo With {
                .IsValid = True,
                .LicenceType = licType,
                .MaxClusters = CInt(maxClusters),
                .ExpiryDate = Date.ParseExact(expiry, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture),
                .CustomerName = customer}
        Catch
            Return New LicenceInfo()
        End Try
    End Function

    Private Shared Function IsProOrEnterprise() As Boolean
        ' Each call reloads and re-verifies the file, so a replaced licence takes effect on the
        ' next check without a restart.
        Dim lic = LoadLicence()
        Return lic.IsValid AndAlso Not lic.IsExpired AndAlso
            (lic.LicenceType = "Pro" OrElse lic.LicenceType = "Enterprise")
    End Function

    Public Shared Function IsVMMovementAllowed() As Boolean
        Return IsProOrEnterprise()
    End Function

    Public Shared Function IsReportsAllowed() As Boolean
        Return IsProOrEnterprise()
    End Function

    Public Shared Function CanAddCluster(currentCount As Integer) As Boolean
        Dim lic = LoadLicence()
        ' The check is strict less-than: with MaxClusters 3, counts 0 to 2 may add a cluster and 3
        ' may not. The unlicensed default of 0 refuses every count.
        Return lic.IsValid AndAlso Not lic.IsExpired AndAlso currentCount < lic.MaxClusters
    End Function

    Public Shared Sub ShowExpiredMessage()
        MsgBox("Your Hyper-V This! licence is missing, invalid or expired." & vbCrLf & vbCrLf &
               "Visit dravilor.com to renew your licence.",
               MsgBoxStyle.Exclamation, "Licence Required")
    End Sub

End Class
