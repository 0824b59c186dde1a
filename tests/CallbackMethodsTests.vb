''' <summary>
''' Calls both callbacks directly: the certificate callback gets one self-signed certificate and a
''' chain built on this machine under three sets of policy errors, and the redirection callback gets
''' the same address once as https and once as http.
''' </summary>
Public Class CallbackMethodsTests

    <Fact>
    Public Sub CertificateWithoutErrorsOrSelfSignedByTheServerIsAcceptedAndAWrongNameRefused()
        ' The stand-in's certificate, which stubs/make-cert.sh made.
        Dim certificate As New X509Certificate2(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "httplistener", "443.cer"))
        Dim chain As New X509Chain()
        ' Build returns False for the untrusted self-signed root, which leaves the single chain
        ' element and UntrustedRoot status that the callback accepts.
        Assert.False(chain.Build(certificate))
        Assert.True(CallbackMethods.CertificateValidationCallBack(Nothing, certificate, chain, SslPolicyErrors.None))
        Assert.True(CallbackMethods.CertificateValidationCallBack(Nothing, certificate, chain, SslPolicyErrors.RemoteCertificateChainErrors))
        ' The combined flags no longer equal RemoteCertificateChainErrors alone, so the callback
        ' refuses before it looks at the chain.
        Assert.False(CallbackMethods.CertificateValidationCallBack(Nothing, certificate, chain, SslPolicyErrors.RemoteCertificateNameMismatch Or SslPolicyErrors.RemoteCertificateChainErrors))
    End Sub

    <Fact>
    Public Sub RedirectionIsAcceptedToHttpsOnly()
        Assert.True(CallbackMethods.RedirectionUrlValidationCallback("https://localhost/autodiscover/autodiscover.xml"))
        Assert.False(CallbackMethods.RedirectionUrlValidationCallback("http://localhost/autodiscover/autodiscover.xml"))
    End Sub
End Class
