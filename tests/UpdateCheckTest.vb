Imports System.IO
Imports System.Net
Imports Xunit

Public Class UpdateCheckTest
    Private ReadOnly Site As String = Path.Combine(Path.GetTempPath(), "CalvaNiaSite" & Guid.NewGuid.ToString("N"))
    Private ReadOnly PageFile As String = Path.Combine(Site, My.Application.Info.AssemblyName.ToLower)
    Private SiteTrusted As Boolean = True

    ''' <summary>
    ''' The update site's stand-in serves Site, and the proxy setting points its address at it. Its
    ''' certificate is trusted while SiteTrusted is True.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Site)
        Dim listener As Sockets.TcpListener = UpdateSite.UpdateSite.Start(Site, 0)
        ' Port 0 lets the system pick a free port, and LocalEndpoint then gives the real address,
        ' so every request using the default proxy reaches this listener.
        WebRequest.DefaultWebProxy = New WebProxy("http://" & listener.LocalEndpoint.ToString)
        ' Validation passes only while SiteTrusted is True and the presented certificate's hash
        ' matches the listener's own certificate.
        ServicePointManager.ServerCertificateValidationCallback =
            Function(sender, cert, chain, errors) SiteTrusted AndAlso cert.GetCertHashString = UpdateSite.UpdateSite.Certificate.GetCertHashString
    End Sub

    Private Function NewVersionOffered(ByVal program As String, ByVal version As String) As Boolean
        ' With Nothing, no page is written, so whatever is already at PageFile is served
        ' unchanged.
        If program IsNot Nothing Then
            File.WriteAllText(PageFile, "<html><head><title>" & program & " - Versions</title></head><body>" &
                "<div id=""sites-canvas-main-content""><p>Program=" & program & "</p><div>Version=" & version &
                "<br>DownloadFile=https://updates.example/files/setup.exe</div></div></body></html>")
        End If
        Dim offered As Boolean = False
        Dim uc As New ClUpdateCheck
        ' The result is read as soon as UpdateCheck returns, so only an event raised during that
        ' call counts.
        AddHandler uc.NewVersionAvailable, Sub() offered = True
        uc.UpdateCheck(False)
        Return offered
    End Function

    <Fact>
    Public Sub NewVersionAvailableOnlyForAHigherVersionOfThisProgram()
        Dim v As Version = My.Application.Info.Version
        Dim name As String = My.Application.Info.AssemblyName
        Assert.True(NewVersionOffered(name, (v.Major + 1) & ".0.0.0"))
        Assert.True(NewVersionOffered(name, v.Major & "." & v.Minor & "." & v.Build & "." & (v.Revision + 1)))
        Assert.False(NewVersionOffered(name, v.ToString))
        Assert.False(NewVersionOffered(name, (v.Major - 1) & ".9.9.9"))
        Assert.False(NewVersionOffered("OtherProgram", "99.0.0.0"))
        ' Once the page is deleted, the last check finds no page at all.
        File.Delete(PageFile)
        Assert.False(NewVersionOffered(Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub NoVersionIsOfferedBySiteWithoutItsCertificate()
        ' The callback reads this field when the certificate is validated, so it must be cleared
        ' before the check runs.
        SiteTrusted = False
        Assert.False(NewVersionOffered(My.Application.Info.AssemblyName, "99.0.0.0"))
    End Sub
End Class
