' Stand-in for the Exchange / Office 365 server, which can't be had here. It serves one mailbox over
' HTTPS on port 443 of this machine in the plain XML format of the Microsoft.Exchange.WebServices
' stand-in beside it: Autodiscover answers with one redirection, then with the EWS address, and each
' message sent there is stored as Drafts/<id>.xml in the mailbox's folder (To, Cc, Subject, Body,
' and each Attachment with its Name and its content in base64). As Exchange does, it refuses a
' message with a recipient that has no address (400) and stores nothing.
' Start: mono ExchangeStandIn.exe <account> <password> <mailbox folder>, after make-cert.sh.
Module ExchangeStandIn

    Sub Main(ByVal args As String())
        Dim drafts As String = Path.Combine(args(2), "Drafts")
        Directory.CreateDirectory(drafts)
        Dim authorization As String = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(args(0) & ":" & args(1)))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("https://localhost:443/")
        listener.Start()
        Console.WriteLine("Mailbox " & args(0) & " served at https://localhost/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim response As HttpListenerResponse = context.Response
            Dim site As String = "https://" & context.Request.Url.Authority
            Try
                If context.Request.Headers("Authorization") <> authorization Then
                    response.StatusCode = 401
                    response.AddHeader("WWW-Authenticate", "Basic realm=""Exchange""")
                Else
                    Select Case context.Request.Url.AbsolutePath.ToLowerInvariant()
                        Case "/autodiscover/autodiscover.xml"
                            response.Redirect(site & "/autodiscover/mailbox/autodiscover.xml")
                        Case "/autodiscover/mailbox/autodiscover.xml"
                            Dim answer As New XElement("Autodiscover", New XElement("EwsUrl", site & "/EWS/Exchange.asmx"))
                            answer.Save(response.OutputStream)
                        Case "/ews/exchange.asmx"
                            Dim message As XElement = XElement.Load(context.Request.InputStream)
                            If message.Elements().Any(Function(part) (part.Name = "To" OrElse part.Name = "Cc") AndAlso part.Value = "") Then
                                response.StatusCode = 400
                            Else
                                Dim id As String = Guid.NewGuid().ToString()
                                message.Save(Path.Combine(drafts, id & ".xml"))
                                Dim answer As New XElement("Saved", id)
                                answer.Save(response.OutputStream)
                            End If
                        Case Else
                            response.StatusCode = 404
                    End Select
                End If
            Catch ex As Exception
                response.StatusCode = 500
            End Try
            response.Close()
        Loop
    End Sub
End Module
