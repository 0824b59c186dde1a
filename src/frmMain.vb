' Runs as a one-shot window that sends one email described by a request XML file through Exchange
' Web Services and reports the outcome in a response XML file. The load handler takes the file
' path from the command line, pulls a GUID from its name and lets getXML_Data fill the form's
' fields. A background worker then builds the ExchangeService, optionally runs autodiscovery and
' saves the message with its attachments. Each step appends failures to ErrorMsg instead of
' stopping, and the completion handler treats any text there as failure, writes error 99 or 0
' through WriteResponseXML and closes the form.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Exchange.WebServices.Autodiscover

Imports PN_Email_Office365.UserInfo

Public Class frmMain
    ''' <summary>
    ''' Full path of the request file, taken from the command line; WriteResponseXML deletes this
    ''' file after the response is written.
    ''' </summary>
    Dim XML_File As String
    Dim _FileXML As FileInfo
    ''' <summary>
    ''' 36 characters taken from the request file name after its first underscore; it names the
    ''' response file so the caller can match it to its request.
    ''' </summary>
    Dim GUID As String

    Dim ExchangeVersion As String
    Dim Account As String
    Dim Password As String
    Dim ServerURL As String
    Dim Autodiscover As Boolean

    Dim ToEmail As String
    Dim MailCC As String
    Dim Subject As String
    Dim Body As String
    ''' <summary>
    ''' Maps each attachment's source path (key) to the file name it should carry in the message
    ''' (value); a repeated source path makes Add throw.
    ''' </summary>
    Dim Attachments As New Dictionary(Of String, String)

    ''' <summary>
    ''' Shared by the worker thread and the UI thread; failing steps append here, and
    ''' RunWorkerCompleted decides success only by whether it is still empty.
    ''' </summary>
    Private ErrorMsg As String = String.Empty
    Private ErrNr As Integer = 0

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim _counter As Integer
        ' GetCommandLineArgs includes the program path as element 0, so a count of 1 means no
        ' request file was given; otherwise the element at counter 1 is used and further arguments
        ' are ignored.
        If Environment.GetCommandLineArgs.Count <> 1 Then
            For Each _arg As String In Environment.GetCommandLineArgs
                If _counter = 1 Then
                    XML_File = _arg
                End If
                _counter = _counter + 1
            Next
        Else
            Me.Close()
            Exit Sub
        End If

        _FileXML = New FileInfo(XML_File)

        ' Get GUID
        Dim index As Integer = _FileXML.Name.IndexOf("_")
        ' The name must hold 36 characters after the first underscore or Substring throws. For
        ' "Req_" plus a 36-character GUID plus ".xml", IndexOf gives 3 and characters 4 to 39 are
        ' taken; with no underscore IndexOf gives -1 and the GUID is read from the start.
        GUID = _FileXML.Name.Substring(index + 1, 36)

        If getXML_Data() = True Then

            Me.ProgressBar1.Style = ProgressBarStyle.Marquee
            Me.ProgressBar1.MarqueeAnimationSpeed = 30
            Me.ProgressBar1.Refresh()

            RichTextBox1.Text &= vbCrLf & "Verbindung zu Microsoft Online wird aufgebaut ... "
            ' Sending runs off the UI thread so the marquee keeps moving; the outcome is handled
            ' in RunWorkerCompleted.
            BackgroundWorker1.RunWorkerAsync()

        Else
            ' No worker was started, so the response file is written here directly.
            WriteResponseXML(99, "XML-Datei konnte nicht eingelesen werden")
            Me.Close()
        End If

    End Sub

    Private Sub SendEmailToOffice365(ByVal service As ExchangeService)
        ' Only ServiceRequestException and WebException are caught here; other exceptions
        ' propagate to the DoWork handler, which appends them to ErrorMsg the same way.
        Try
            Dim AttachmentEmail As New EmailMessage(service)
            AttachmentEmail.Subject = Me.Subject
            AttachmentEmail.Body = Me.Body
            If Not String.IsNullOrEmpty(Me.ToEmail) Then AttachmentEmail.ToRecipients.Add(Me.ToEmail)
            If Not String.IsNullOrEmpty(Me.MailCC) Then AttachmentEmail.CcRecipients.Add(Me.MailCC)

            If Attachments.Count > 0 Then
                For Each _attachment As KeyValuePair(Of String, String) In Attachments
                    ' Each attachment is copied into the startup directory under its display name,
                    ' so the attached file carries that name; names that would resolve outside
                    ' that directory are skipped with a note in ErrorMsg.
                    Dim _target As String = GetAttachmentCopyPath(_attachment.Value)
                    If _target Is Nothing Then
                        ErrorMsg &= "Ungültiger Dateiname für Anhang: " & _attachment.Value & " "
                        Continue For
                    End If
                    Dim _file As New FileInfo(_attachment.Key)
                    ' Overwrite is allowed so a copy left from an earlier run does not stop this
                    ' copy.
                    _file.CopyTo(_target, True)
                    If File.Exists(_target) Then
                        AttachmentEmail.Attachments.AddFileAttachment(_target)
                    End If
                Next
            End If

            ' Saving without a target folder stores the message in the mailbox's Drafts folder;
            ' the attachments are uploaded here, so the local copies can only be removed
            ' afterwards.
            AttachmentEmail.Save()


            ' Datei löschen
            For Each _attachment As KeyValuePair(Of String, String) In Attachments
                ' The path is recomputed from the display name, giving the same copy path used
                ' above.
                Dim _target As String = GetAttachmentCopyPath(_attachment.Value)
                If _target IsNot Nothing AndAlso File.Exists(_target) Then
                    File.Delete(_target)
                End If
            Next
        Catch ex As ServiceRequestException
            ErrorMsg &= ex.Message & " " & ex.StackTrace
        Catch ex As WebException
            ErrorMsg &= ex.Message & " " & ex.StackTrace
        End Try
    End Sub

    Private Function GetAttachmentCopyPath(ByVal _name As String) As String
        Dim _baseDir As String = System.IO.Path.GetFullPath(System.Windows.Forms.Application.StartupPath)
        ' The trailing separator keeps the prefix test from accepting a sibling folder: with base
        ' C:\App\, a target C:\AppData\x.pdf does not match, while C:\App\x.pdf does.
        If Not _baseDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            _baseDir &= System.IO.Path.DirectorySeparatorChar
        End If
        ' GetFullPath resolves ".." segments, so a name like ..\x.pdf becomes a path outside the
        ' startup directory and fails the test below.
        Dim _target As String = System.IO.Path.GetFullPath(System.Windows.Forms.Application.StartupPath & "\" & _name)
        If _target.StartsWith(_baseDir, StringComparison.OrdinalIgnoreCase) Then
            Return _target
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes a one-row table with the error number and text; callers pass 0 with empty text for
    ''' success and 99 for failure. Both columns are strings, so the number is stored as its text.
    ''' </summary>
    Private Sub WriteResponseXML(ByVal _ErrNr As Integer, ByVal _ErrMsg As String)
        Try
            Dim ErrNrColumn As DataColumn = New DataColumn("ErrNr")
            ErrNrColumn.DataType = Type.GetType("System.String")
            Dim ErrMsgColumn As DataColumn = New DataColumn("ErrMsg")
            ErrMsgColumn.DataType = Type.GetType("System.String")

            Dim _dt As New DataTable("hw2006")
            _dt.Columns.Add(ErrNrColumn)
            _dt.Columns.Add(ErrMsgColumn)

            Dim _dr As DataRow = _dt.NewRow()
            _dr("ErrNr") = _ErrNr
            _dr("ErrMsg") = _ErrMsg
            _dt.Rows.Add(_dr)

            'Save XML-File in folder: ..\Temp (parent of Application.StartupPath)
            Dim dir As DirectoryInfo = New DirectoryInfo(System.Windows.Forms.Application.StartupPath)
            Dim dirUp As DirectoryInfo = dir.Parent
            ' The response goes to a Temp folder beside the program's own folder, named after the
            ' request's GUID.
            _dt.WriteXml(dirUp.FullName & "\Temp\ResponseNetApp_" & Me.GUID & ".xml")

            ' Delete request XML
            Try
                Dim RequestXml As New FileInfo(XML_File)
                ' This runs only after WriteXml succeeded, since a failure there jumps to the
                ' outer handler; any failure while deleting is ignored.
                RequestXml.Delete()
            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads the first row of the first table into the form's fields and returns True when that row
    ''' exists; missing columns leave their fields at Nothing or False, and any exception is
    ''' recorded in ErrorMsg and gives False.
    ''' </summary>
    Private Function getXML_Data() As Boolean
        Dim blnResult As Boolean

        Try
            If System.IO.File.Exists(Me._FileXML.FullName) Then

                Dim _ds As New DataSet
                _ds.ReadXml(Me._FileXML.FullName)
                If _ds.Tables(0).Rows.Count > 0 Then
                    Dim drFiles As DataRow = _ds.Tables(0).Rows(0)

                    If drFiles.Table.Columns.Contains("ExchangeVersion") Then ExchangeVersion = drFiles("ExchangeVersion").ToString
                    If drFiles.Table.Columns.Contains("Account") Then Account = drFiles("Account").ToString
                    If drFiles.Table.Columns.Contains("Password") Then Password = drFiles("Password").ToString
                    If drFiles.Table.Columns.Contains("ServerURL") Then ServerURL = drFiles("ServerURL").ToString
                    ' CBool accepts text such as True or False; other text throws and makes the
                    ' whole read fail.
                    If drFiles.Table.Columns.Contains("Autodiscover") Then Autodiscover = CBool(drFiles("Autodiscover"))

                    If drFiles.Table.Columns.Contains("ToEmail") Then ToEmail = drFiles("ToEmail").ToString
                    If drFiles.Table.Columns.Contains("MailCC") Then MailCC = drFiles("MailCC").ToString
                    If drFiles.Table.Columns.Contains("Subject") Then Subject = drFiles("Subject").ToString
                    If drFiles.Table.Columns.Contains("Body") Then Body = drFiles("Body").ToString

                    ' Attachments-liste
                    Dim _stringAttachments As String = String.Empty
                    If drFiles.Table.Columns.Contains("Attachments") Then _stringAttachments = drFiles("Attachments").ToString
                    If _stringAttachments <> "" Then
                        ' Entries are separated by ';' and each may be source|displayname, e.g.
                        ' C:\a\r.pdf|Rechnung.pdf; an entry without '|' takes the source file's
                        ' own name. An empty entry, as after a trailing ';', makes FileInfo throw
                        ' outside the inner Try, so the whole read fails.
                        Dim _arrayAttach As String() = _stringAttachments.Split(";"c)
                        For Each _attach As String In _arrayAttach
                            Dim _pos As Integer = _attach.IndexOf("|"c)
                            If _pos > -1 Then
                                Dim _attachFilename = _attach.Substring(0, _pos)
                                Dim _attachDisplayname = _attach.Substring(_pos + 1)
                                Try
                                    ' A repeated source path throws here; the message lands in
                                    ' ErrorMsg, so the run ends as failed even if sending
                                    ' succeeds.
                                    Me.Attachments.Add(_attachFilename, _attachDisplayname)
                                Catch ex As Exception
                                    ErrorMsg &= ex.Message & " " & ex.StackTrace
                                End Try
                            Else
                                Dim _file As New FileInfo(_attach)
                                Try
                                    Me.Attachments.Add(_attach, _file.Name)
                                Catch ex As Exception
                                    ErrorMsg &= ex.Message & " " & ex.StackTrace
                                End Try
                            End If
                        Next
                    End If

                    _ds.Dispose()

                    blnResult = True
                Else
                    _ds.Dispose()
                    blnResult = False
                End If

            Else
                blnResult = False
            End If

        Catch ex As Exception
            ErrorMsg &= ex.Message & " " & ex.StackTrace
            blnResult = False
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Replaces the URL taken from ServerURL with the one discovered for the account's address;
    ''' redirections are passed to CallbackMethods.RedirectionUrlValidationCallback. Returns False
    ''' with the reason in ErrorMsg when discovery fails.
    ''' </summary>
    Private Function AutodiscoverUrl(ByVal service As ExchangeService, ByVal user As UserInfo) As Boolean
        Dim _status As Boolean = False
        Try
            service.AutodiscoverUrl(user.Account, New AutodiscoverRedirectionUrlValidationCallback(AddressOf CallbackMethods.RedirectionUrlValidationCallback))
            ' This runs on the worker thread, so the text box is updated through Invoke on the UI
            ' thread.
            RichTextBox1.Invoke(New MethodInvoker(Sub() RichTextBox1.Text &= vbCrLf & "Server über Autodiscover: " & service.Url.ToString))
            _status = True
        Catch ex As Exception
            ErrorMsg &= ex.Message & " " & ex.StackTrace
        End Try
        Return _status
    End Function

    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try
            ' Create the binding.
            ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf CallbackMethods.CertificateValidationCallBack)

            Dim _EwsS As New ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2010_SP2)

            Dim user As New UserInfo(Account, Password)

            _EwsS.Credentials = New WebCredentials(user.Account, user.Pwd)

            ' ServerURL must be a valid absolute URI even when autodiscovery is on, because it is
            ' parsed first; an empty or missing value throws and is recorded below.
            Dim serverUri As New Uri(ServerURL)
            _EwsS.Url = serverUri

            If Autodiscover Then
                ' Leaving here skips sending; the reason is already in ErrorMsg, so the completion
                ' handler reports failure.
                If AutodiscoverUrl(_EwsS, user) = False Then Exit Sub
            End If

            SendEmailToOffice365(_EwsS)

        Catch ex As Exception
            ErrorMsg &= ex.Message & " " & ex.StackTrace
        End Try

    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ProgressBar1.MarqueeAnimationSpeed = 0
        ProgressBar1.Value = 0

        ' Runs on the UI thread after DoWork returns, so ErrorMsg is complete when read.
        If ErrorMsg <> "" Then
            RichTextBox1.Text &= vbCrLf & ErrorMsg

            ' The copy button is only visible during the ten-second pause before the form closes.
            Me.ToolTip1.SetToolTip(Me.btnCopy, "Fehlermeldung in die Zwischenablage kopieren")
            Me.btnCopy.Visible = True

            ' On failure the response is written before the pause, on success after it; either way
            ' it is written before the form closes.
            WriteResponseXML(99, ErrorMsg)
            Delay(10)
            Me.Close()
        Else
            RichTextBox1.Text &= vbCrLf & "Email erfolgreich nach Microsoft Office 365 exportiert."
            Delay(5)
            WriteResponseXML(0, "")
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Busy-loops on the clock while pumping window messages, so the form keeps repainting and
    ''' btnCopy stays clickable. OneSec evaluates to 1/86400, about 0.0000116, and is added as that
    ''' many seconds, so Delay(5) returns about five seconds after the call.
    ''' </summary>
    Private Sub Delay(ByVal dblSecs As Double)
        Const OneSec As Double = 1.0# / (60.0# * 60.0# * 24.0#)
        Dim dblWaitTil As Date

        dblWaitTil = Now.AddSeconds(OneSec).AddSeconds(dblSecs)
        Do Until Now > dblWaitTil
            Application.DoEvents() ' Allow windows messages to be processed
        Loop

    End Sub

    Private Sub btnCopy_Click(sender As Object, e As EventArgs) Handles btnCopy.Click
        ' The whole log is selected so the copied text holds every message shown, not just the
        ' errors.
        RichTextBox1.SelectAll()
        Clipboard.SetText(RichTextBox1.SelectedText)
    End Sub
End Class
