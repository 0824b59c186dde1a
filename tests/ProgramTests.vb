''' <summary>Runs the Exchange stand-in with the mailbox anna@localhost (password "secret") for the tests.</summary>
Public Class StandIn
    Implements IDisposable

    ''' <summary>
    ''' A new folder for each fixture, so no draft from an earlier run can be counted;
    ''' ExchangeStandIn creates Drafts inside it.
    ''' </summary>
    Public ReadOnly Mailbox As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly server As Process

    Public Sub New()
        server = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExchangeStandIn.exe") & """ anna@localhost secret """ & Mailbox & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The server prints its first line only after listener.Start, so waiting for that line
        ' keeps the tests from connecting before it listens.
        server.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server loops forever, so killing the process is the only way it ends; the mailbox
        ' folder stays in the temp directory.
        server.Kill()
    End Sub
End Class

''' <summary>Runs the program as the other application does: a process with a request file under ..\Temp.</summary>
Public Class ProgramTests
    Implements IClassFixture(Of StandIn)

    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly Temp As String = Path.GetFullPath(Path.Combine(Folder, "..", "Temp"))
    Private ReadOnly drafts As String

    Public Sub New(ByVal standIn As StandIn)
        drafts = Path.Combine(standIn.Mailbox, "Drafts")
        ' xUnit makes a new ProgramTests for each test but shares one server, so emptying Drafts
        ' here leaves each test only its own drafts.
        Saved()
        Directory.CreateDirectory(Temp)
    End Sub

    ''' <summary>The drafts that the stand-in stored since the last call.</summary>
    Private Function Saved() As XElement()
        Dim files As String() = Directory.GetFiles(drafts)
        Dim messages As XElement() = files.Select(Function(file) XElement.Load(file)).ToArray()
        ' Deleting the files after loading them is what makes the next call return only newer
        ' drafts.
        Array.ForEach(files, AddressOf File.Delete)
        Return messages
    End Function

    ''' <summary>A request file's content; each "Column=value" replaces or adds a column.</summary>
    Private Shared Function Request(ParamArray columns As String()) As String
        Dim values As New Dictionary(Of String, String) From {{"ExchangeVersion", "Exchange2010_SP2"}, {"Account", "anna@localhost"}, {"Password", "secret"},
            {"ServerURL", "https://localhost/EWS/Exchange.asmx"}, {"Autodiscover", "false"}, {"ToEmail", "bob@example.org"}, {"MailCC", "carl@example.org"},
            {"Subject", "Angebot"}, {"Body", "Guten Tag"}}
        For Each column As String In columns
            ' Splits at the first "=", so "ToEmail=" sets an empty value and "Attachments=a|b;c"
            ' keeps everything after the first "=" as the value.
            values(column.Remove(column.IndexOf("="c))) = column.Substring(column.IndexOf("="c) + 1)
        Next
        Return New XElement("NewDataSet", New XElement("Request", values.Select(Function(value) New XElement(value.Key, value.Value)))).ToString()
    End Function

    Private Shared Function Start(ByVal arguments As String) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(Folder, "PNEmailOffice365.exe") & """ " & arguments) With {.UseShellExecute = False}
        ' MONO_IOMAP=all has mono resolve file paths as Windows would, with backslashes and
        ' without regard to case.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ''' <summary>Writes the request (no file for Nothing), runs the program to its end and returns ErrNr and ErrMsg.</summary>
    Private Shared Function Run(ByVal content As String, Optional ByVal whileOpen As Action = Nothing) As String()
        Dim id As String = Guid.NewGuid().ToString()
        Dim requestFile As String = Path.Combine(Temp, "Req_" & id & ".xml")
        ' With Nothing no file is written, so the program is started with the path of a request
        ' file that doesn't exist.
        If content IsNot Nothing Then File.WriteAllText(requestFile, content)
        Using program As Process = Start("""" & requestFile & """")
            ' Runs while the program is still open, which lets ClickCopy reach its window before
            ' the 60 second wait.
            whileOpen?.Invoke()
            Assert.True(program.WaitForExit(60000))
        End Using
        ' The program must delete the request file; its answer goes into ResponseNetApp_<id>.xml,
        ' found through the same id as Req_<id>.xml.
        Assert.False(File.Exists(requestFile))
        Dim response As XElement = XElement.Load(Path.Combine(Temp, "ResponseNetApp_" & id & ".xml")).Element("hw2006")
        Return {response.Element("ErrNr").Value, response.Element("ErrMsg").Value}
    End Function

    Private Shared Function Output(ByVal command As String, ByVal arguments As String) As String
        Using tool As Process = Process.Start(New ProcessStartInfo(command, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            ' Trim strips the trailing newline, so a search that finds no window gives "".
            Return tool.StandardOutput.ReadToEnd().Trim()
        End Using
    End Function

    ''' <summary>Clicks the window's copy button until the clipboard holds the failure; returns the clipboard.</summary>
    Private Shared Function ClickCopy() As String
        Dim clipboard As String = ""
        For attempt As Integer = 1 To 30
            Threading.Thread.Sleep(300)
            ' Polls every 300 ms for at most 30 attempts, about 9 seconds, because the window may
            ' not be open yet.
            Dim window As String = Output("xdotool", "search --name ZENDAVIO")
            If window = "" Then Continue For
            ' The button's centre in the designer's 378 x 383 client area, scaled to the window.
            Dim size As String() = Output("xdotool", "getwindowgeometry --shell " & window).Split(ControlChars.Lf)
            Dim width As Integer = CInt(size.First(Function(line) line.StartsWith("WIDTH=")).Substring(6))
            Dim height As Integer = CInt(size.First(Function(line) line.StartsWith("HEIGHT=")).Substring(7))
            ' Integer scaling; for a 756 x 766 window the click lands at 756 * 338 \ 378 = 676 and
            ' 766 * 363 \ 383 = 726.
            Output("xdotool", "mousemove --window " & window & " " & (width * 338 \ 378) & " " & (height * 363 \ 383) & " click 1")
            clipboard = Output("xclip", "-o -selection clipboard")
            ' Stops once the copied text holds the 401 status; otherwise the clipboard from the
            ' last attempt is returned.
            If clipboard.Contains("(401)") Then Exit For
        Next
        Return clipboard
    End Function

    <Fact>
    Public Sub WithoutRequestClosesAndWritesNothing()
        ' A start without arguments must leave no request or response file behind, so the file
        ' count must not change.
        Dim before As Integer = Directory.GetFiles(Temp).Length
        Using program As Process = Start("")
            Assert.True(program.WaitForExit(20000))
        End Using
        Assert.Equal(before, Directory.GetFiles(Temp).Length)
    End Sub

    <Fact>
    Public Sub MissingOrNonXmlRequestIsAnswered99()
        For Each content As String In {Nothing, "kein XML"}
            ' A missing file and content that isn't XML must both give the same code 99 and
            ' message.
            Assert.Equal({"99", "XML-Datei konnte nicht eingelesen werden"}, Run(content))
        Next
    End Sub

    <Fact>
    Public Sub DraftIsSavedThroughServerUrl()
        Assert.Equal({"0", ""}, Run(Request()))
        ' The order To, Cc, Subject, Body follows EmailMessage.Save; without an Attachments column
        ' no Attachment element appears.
        Assert.Equal("<Message><To>bob@example.org</To><Cc>carl@example.org</Cc><Subject>Angebot</Subject><Body>Guten Tag</Body></Message>",
                     Assert.Single(Saved()).ToString(SaveOptions.DisableFormatting))
        ' Empty recipients are left out: Exchange refuses an address that is empty.
        Assert.Equal({"0", ""}, Run(Request("ToEmail=", "MailCC=")))
        Assert.Equal("<Message><Subject>Angebot</Subject><Body>Guten Tag</Body></Message>", Assert.Single(Saved()).ToString(SaveOptions.DisableFormatting))
    End Sub

    <Fact>
    Public Sub DraftIsSavedThroughAutodiscoveredServer()
        ' The ServerURL path doesn't exist, so a draft only arrives through Autodiscover:
        ' localhost from the account leads to /autodiscover/autodiscover.xml, an https redirection
        ' to the mailbox path, and the EwsUrl in its answer.
        Assert.Equal({"0", ""}, Run(Request("Autodiscover=true", "ServerURL=https://localhost/unknown")))
        Assert.Equal("Angebot", Assert.Single(Saved()).Element("Subject").Value)
    End Sub

    <Fact>
    Public Sub WrongPasswordIsShownWithCopyButtonAndAnswered99()
        Dim clipboard As String = Nothing
        Dim response As String() = Run(Request("Password=wrong"), Sub() clipboard = ClickCopy())
        Assert.Equal("99", response(0))
        Assert.Contains("(401) Unauthorized", response(1))
        ' Only the first line of ErrMsg is looked for in the clipboard.
        Assert.Contains(response(1).Split(ControlChars.Lf)(0), clipboard)
        ' The server answers 401 before reading the message, so nothing is stored.
        Assert.Empty(Saved())
    End Sub

    <Fact>
    Public Sub AttachmentsAreSavedUnderTheirNamesAndOnlyInsideTheProgramFolder()
        Dim source As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        File.WriteAllText(Path.Combine(source, "offer.pdf"), "%PDF offer")
        File.WriteAllText(Path.Combine(source, "note.txt"), "note")
        Dim attached As Func(Of String()) = Function() Assert.Single(Saved()).Elements("Attachment").Select(Function(a) a.@Name & "=" & Text.Encoding.UTF8.GetString(Convert.FromBase64String(a.Value))).ToArray()

        ' Entries are separated by ";", and a "|" after a path gives the name the file is sent
        ' under.
        Assert.Equal({"0", ""}, Run(Request("Attachments=" & source & "/offer.pdf|Angebot 42.pdf;" & source & "/note.txt")))
        Assert.Equal({"Angebot 42.pdf=%PDF offer", "note.txt=note"}, attached())
        ' Neither file may remain in the program folder under its new or old name.
        Assert.False(File.Exists(Path.Combine(Folder, "Angebot 42.pdf")) OrElse File.Exists(Path.Combine(Folder, "note.txt")))

        Dim response As String() = Run(Request("Attachments=" & source & "/offer.pdf|..\x.pdf;" & source & "/note.txt"))
        ' The refused name gives code 99 and is named in the message, yet the next line shows the
        ' draft is still stored with the remaining valid attachment.
        Assert.Equal({"99", "Ungültiger Dateiname für Anhang: ..\x.pdf "}, response)
        Assert.Equal({"note.txt=note"}, attached())
    End Sub
End Class
