''' <summary>
''' The checks that frmMain hands to the connection to the mail server.
''' </summary>
Public Class CallbackMethods

    ''' <summary>
    ''' Accepts a certificate without errors, or one whose only fault is that the server's
    ''' certificate is its own self-signed root. Every other fault is refused.
    ''' </summary>
    Public Shared Function CertificateValidationCallBack(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        If sslPolicyErrors = SslPolicyErrors.None Then Return True
        If sslPolicyErrors <> SslPolicyErrors.RemoteCertificateChainErrors OrElse chain Is Nothing Then Return False
        If chain.ChainElements.Count <> 1 OrElse certificate.Subject <> certificate.Issuer Then Return False
        For Each _status As X509ChainStatus In chain.ChainStatus
            If _status.Status <> X509ChainStatusFlags.NoError AndAlso _status.Status <> X509ChainStatusFlags.UntrustedRoot Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Accepts a redirection only to an https address, so the credentials never go out over http.
    ''' </summary>
    Public Shared Function RedirectionUrlValidationCallback(ByVal redirectionUrl As String) As Boolean
        Return New Uri(redirectionUrl).Scheme = Uri.UriSchemeHttps
    End Function
End Class
