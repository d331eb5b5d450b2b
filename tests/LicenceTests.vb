Imports System.IO

Public Class LicenceTests

    ''' <summary>
    ''' Writes the content to the licence path, or deletes the file when content is Nothing, then
    ''' runs the check. The file is deleted afterwards even if the check fails, so no licence is
    ''' left behind for other tests.
    ''' </summary>
    Private Sub WithLicenceFile(content As String, check As Action)
        Dim path = LicenceManager.LicencePath
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        If content Is Nothing Then File.Delete(path) Else File.WriteAllText(path, content)
        Try
            check()
        Finally
            File.Delete(path)
        End Try
    End Sub

    ''' <summary>Without a valid licence every gated check refuses.</summary>
    Private Sub AssertRefused()
        Dim lic = LicenceManager.LoadLicence()
        ' An invalid licence reads as Unlicensed with a cluster limit of 0, so CanAddCluster(0) is
        ' false and not even a first cluster may be added.
        Assert.False(lic.IsValid)
        Assert.Equal("Unlicensed", lic.LicenceType)
        Assert.Equal(0, lic.MaxClusters)
        Assert.False(LicenceManager.IsReportsAllowed())
        Assert.False(LicenceManager.IsVMMovementAllowed())
        Assert.False(LicenceManager.CanAddCluster(0))
    End Sub

    <Fact>
    Public Sub RefusesWithoutLicenceFile()
        WithLicenceFile(Nothing, AddressOf AssertRefused)
    End Sub

    <Fact>
    Public Sub RefusesAlteredLicenceFile()
        ' A licence whose fields no longer match its signature.
        Dim forged = "<Licence><Type>Enterprise</Type><MaxClusters>99</MaxClusters>" &
                     "<Expiry>2099-12-31</Expiry><Customer>Someone</Customer>" &
                     "<Signature>" & Convert.ToBase64String(New Byte(255) {}) & "</Signature></Licence>"
        ' The fields claim a high tier and limit, so a refusal shows that the fields alone grant
        ' nothing.
        WithLicenceFile(forged, AddressOf AssertRefused)
    End Sub

    <Fact>
    Public Sub SplashRefusesAndClosesWithTheExpiredMessage()
        Dim result As DialogResult
        ' The texts of the dialogs that appear while the splash runs are collected, and the test
        ' then looks through them for the refusal message.
        Dim texts = Dialogs(Sub()
                                Using splash As New frmSplash()
                                    result = splash.ShowDialog()
                                End Using
                            End Sub)
        ' With no licence file present, the splash ends with Cancel rather than letting the
        ' program continue.
        Assert.Equal(DialogResult.Cancel, result)
        Assert.Contains(texts, Function(t) t.Contains("dravilor.com"))
    End Sub

End Class
