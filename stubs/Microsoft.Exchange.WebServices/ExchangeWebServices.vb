' Stand-in for the EWS Managed API (Microsoft.Exchange.WebServices), which no registry here serves.
' It holds only the members that frmMain calls, and speaks a plain XML format of its own with the
' Exchange stand-in server in stubs/ExchangeStandIn, not EWS's SOAP.
Namespace Microsoft.Exchange.WebServices.Autodiscover

    ''' <summary>Decides whether Autodiscover may follow a redirection to the given address.</summary>
    Public Delegate Function AutodiscoverRedirectionUrlValidationCallback(ByVal redirectionUrl As String) As Boolean
End Namespace

Namespace Microsoft.Exchange.WebServices.Data

    Public Enum ExchangeVersion
        Exchange2010_SP2
    End Enum

    Public Class WebCredentials
        Friend ReadOnly User As String
        Friend ReadOnly Password As String

        Public Sub New(ByVal user As String, ByVal password As String)
            Me.User = user
            Me.Password = password
        End Sub
    End Class

    Public Class ServiceRequestException
        Inherits Exception

        Public Sub New(ByVal message As String, Optional ByVal innerException As Exception = Nothing)
            MyBase.New(message, innerException)
        End Sub
    End Class

    Public Class ExchangeService
        Public Property Credentials As WebCredentials
        Public Property Url As Uri

        Public Sub New(ByVal requestedServerVersion As ExchangeVersion)
        End Sub

        ''' <summary>
        ''' Asks https://domain/autodiscover/autodiscover.xml, then https://autodiscover.domain/..., for
        ''' the mailbox's EWS address and sets Url from the first answer. A redirection is followed only
        ''' when the callback accepts its address.
        ''' </summary>
        Public Sub AutodiscoverUrl(ByVal emailAddress As String, ByVal validateRedirectionUrlCallback As Autodiscover.AutodiscoverRedirectionUrlValidationCallback)
            Dim domain As String = emailAddress.Substring(emailAddress.IndexOf("@"c) + 1)
            Dim errors As String = String.Empty
            For Each address As String In {"https://" & domain, "https://autodiscover." & domain}
                Dim location As New Uri(address & "/autodiscover/autodiscover.xml")
                Try
                    For hops As Integer = 0 To 10
                        Using response As HttpWebResponse = Send(location, Nothing)
                            Dim redirection As String = response.Headers(HttpResponseHeader.Location)
                            If redirection Is Nothing Then
                                Url = New Uri(XDocument.Load(response.GetResponseStream()).Root.Element("EwsUrl").Value)
                                Return
                            End If
                            If Not validateRedirectionUrlCallback(redirection) Then Throw New ServiceRequestException("Redirection to " & redirection & " refused.")
                            location = New Uri(redirection)
                        End Using
                    Next
                    Throw New ServiceRequestException("Too many redirections.")
                Catch ex As Exception
                    errors &= location.ToString() & ": " & ex.Message & " "
                End Try
            Next
            Throw New ServiceRequestException("The Autodiscover service couldn't be located. " & errors)
        End Sub

        ''' <summary>Sends the message (or, without one, a GET) with the credentials to address.</summary>
        Friend Function Send(ByVal address As Uri, ByVal message As XElement) As HttpWebResponse
            Dim request As HttpWebRequest = CType(WebRequest.Create(address), HttpWebRequest)
            request.AllowAutoRedirect = False
            request.Headers(HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(Credentials.User & ":" & Credentials.Password))
            If message IsNot Nothing Then
                request.Method = "POST"
                request.ContentType = "text/xml; charset=utf-8"
                Using stream As Stream = request.GetRequestStream()
                    message.Save(stream)
                End Using
            End If
            Return CType(request.GetResponse(), HttpWebResponse)
        End Function
    End Class

    Public Class AttachmentCollection
        Friend ReadOnly Files As New List(Of String)

        Public Sub AddFileAttachment(ByVal fileName As String)
            Files.Add(fileName)
        End Sub
    End Class

    Public Class EmailMessage
        Private ReadOnly service As ExchangeService

        Public Property Subject As String
        Public Property Body As String
        Public ReadOnly Property ToRecipients As List(Of String) = New List(Of String)
        Public ReadOnly Property CcRecipients As List(Of String) = New List(Of String)
        Public ReadOnly Property Attachments As AttachmentCollection = New AttachmentCollection

        Public Sub New(ByVal service As ExchangeService)
            Me.service = service
        End Sub

        ''' <summary>
        ''' Sends the message with its attached files to the service's Url and returns when the server
        ''' has stored it as a draft; a failed request throws ServiceRequestException.
        ''' </summary>
        Public Sub Save()
            Dim message As New XElement("Message",
                ToRecipients.Select(Function(address) New XElement("To", address)),
                CcRecipients.Select(Function(address) New XElement("Cc", address)),
                New XElement("Subject", Subject), New XElement("Body", Body),
                Attachments.Files.Select(Function(file) New XElement("Attachment", New XAttribute("Name", Path.GetFileName(file)), Convert.ToBase64String(IO.File.ReadAllBytes(file)))))
            Try
                service.Send(service.Url, message).Close()
            Catch ex As WebException
                Throw New ServiceRequestException("The request failed. " & ex.Message, ex)
            End Try
        End Sub
    End Class
End Namespace
