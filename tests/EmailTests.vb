Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Telbebex.Common

''' <summary>
''' Mailing a sale (receipt 42, the partner's address) through PrintCenter's Crystal routines, with
''' the shipped Sale report on the default printer.
''' </summary>
Public Class EmailTests

    ''' <summary>
    ''' Builds a print center over one OperationHeader row with receipt "42" and one Partner row
    ''' with an address, on a database whose default registration is named Firm. The SMTP port
    ''' points at the capture, and the document of entry 2 is switched to the given action. Entry 2
    ''' is the entry whose default document is SaleClassic.rpt.
    ''' </summary>
    Private Shared Function NewCenter(ByVal capture As SmtpCapture, ByVal action As PrintCenter.TDocumentAction) As PrintCenter
        Dim db = NewDatabase()
        ' The company name Firm is what appears at the end of the mail subject, "Sale 0000000042
        ' from Firm".
        db.ExecuteScalar("INSERT INTO registration (ID, Company, IsDefault) VALUES (1, 'Firm', -1)")
        Dim config = NewConfiguration(db)
        ' Reports are looked up under ApplicationPath, so it points at the tests' output folder,
        ' where the shipped reports are copied.
        config.ApplicationPath = AppDomain.CurrentDomain.BaseDirectory
        config.SmtpPort = capture.Port
        Dim source As New DataSet
        source.Tables.Add("OperationHeader").Columns.Add("ReceiptNo")
        ' The receipt number is padded to ten digits in the subject and the attachment name, so
        ' "42" becomes "0000000042".
        source.Tables("OperationHeader").Rows.Add("42")
        source.Tables.Add("Partner").Columns.Add("Email")
        source.Tables("Partner").Rows.Add("partner@example.com")
        ' EmailQueue is shared between tests; emptying it here lets the cancel test's empty-queue
        ' check depend on that test alone.
        EmailQueue.Clear()
        Dim center As New PrintCenter(source, db, config)
        ' The Action column holds the enum's integer value as text. Single throws unless entry 2
        ' has exactly one document.
        center.ConfigurationDataSet.Tables("Document").Select("EntryID = '2'").Single()("Action") = CStr(CInt(action))
        Return center
    End Function

    <Fact>
    Public Sub EmailModeMailsTheSalePdfToThePartnerAndPrintsNothing()
        Using capture As New SmtpCapture, center As PrintCenter = NewCenter(capture, PrintCenter.TDocumentAction.Print)
            ' With the Print action, Email mode must send without opening any window, so Answering
            ' returns an empty list.
            Assert.Empty(Answering(Sub() center.Print("Sale", PrintAndSendEmail.Email)))

            ' Mails(1) waits up to five seconds for one complete message; Single then fails if a
            ' second one was captured as well.
            Dim mail As String = capture.Mails(1).Single()
            Assert.Contains("b'To: partner@example.com'", mail)
            Assert.Contains("b'Subject: Sale 0000000042 from Firm'", mail)
            Assert.Contains("application/pdf; name=""Sale 0000000042.pdf""", mail)
            ' Email mode must print nothing, so no printed output is recorded.
            Assert.Equal(0, CrystalDocumentTests.Printed(String.Empty).Length)
        End Using
    End Sub

    <Fact>
    Public Sub PrintAndEmailWithOriginalAndCopyPrintsBothAndMailsOnce()
        Using capture As New SmtpCapture, center As PrintCenter = NewCenter(capture, PrintCenter.TDocumentAction.Print)
            ' Original and copy give two printed outputs, which the first assertion below counts.
            center.DocumentCopies = PrintCenter.TDocumentCopies.OriginalAndCopy
            Answering(Sub() center.Print("Sale", PrintAndSendEmail.PrintAndEmail))

            Assert.Equal(2, CrystalDocumentTests.Printed(String.Empty).Length)
            ' Mails(1) returns as soon as one message is complete, so the pause gives a possible
            ' second mail time to arrive before Assert.Single checks there is only one.
            Threading.Thread.Sleep(500)
            Assert.Single(capture.Mails(1))
        End Using
    End Sub

    <Fact>
    Public Sub PreviewInEmailModeSendsTheChosenExcelFormatAndTheSpecialOffer()
        ' With the Preview action, Email mode brings up the mail dialog, which the handler below
        ' fills in.
        Using capture As New SmtpCapture, center As PrintCenter = NewCenter(capture, PrintCenter.TDocumentAction.Preview)
            ' The special-offer checkbox attaches this file from the application data folder; the
            ' content only needs to start like a PDF.
            File.WriteAllText(Path.Combine(GetApplicationDataPath(), "SpecialOffer.pdf"), "%PDF-1.4 offer")
            Dim seen = Answering(Sub() center.Print("Sale", PrintAndSendEmail.Email),
                                 Function(window As Form)
                                     ' Format index 1 gives the Excel attachment asserted below;
                                     ' ticking the offer adds the second attachment, and OK sends.
                                     CType(window.Controls.Find("cmbEmailFormat", True)(0), ComboBox).SelectedIndex = 1
                                     CType(window.Controls.Find("chkSpecialOffer", True)(0), CheckBox).Checked = True
                                     CType(window.Controls.Find("btnEmailOK", True)(0), Button).PerformClick()
                                     Return True
                                 End Function)

            ' Exactly one window, the mail dialog, is shown during the call.
            Assert.Equal({"Send by e-mail"}, seen)
            Dim mail As String = capture.Mails(1).Single()
            Assert.Contains("application/vnd.ms-excel; name=""Sale 0000000042.xls""", mail)
            Assert.Contains("application/pdf; name=SpecialOffer.pdf", mail)
        End Using
    End Sub

    <Fact>
    Public Sub CancellingTheMailDialogSendsNothing()
        Using capture As New SmtpCapture, center As PrintCenter = NewCenter(capture, PrintCenter.TDocumentAction.Preview)
            ' No handler is given, so the mail dialog is never confirmed with OK.
            Assert.Equal({"Send by e-mail"}, Answering(Sub() center.Print("Sale", PrintAndSendEmail.Email)))

            ' Mails() waits for zero messages and so returns at once; the pause lets a mail that
            ' was sent by mistake arrive before the check.
            Threading.Thread.Sleep(500)
            Assert.Empty(capture.Mails())
            ' Nothing may be left waiting in the queue either.
            Assert.Empty(EmailQueue)
        End Using
    End Sub

End Class


''' <summary>
''' A mail server for one test: Python's smtpd DebuggingServer on a free port of 127.0.0.1, whose
''' printout of every delivered mail is collected. Point the configuration's SmtpPort at Port.
''' </summary>
Public Class SmtpCapture
    Implements IDisposable

    ''' <summary>
    ''' These are the lines the debugging server prints around each message. Mails splits the output
    ''' on the first marker and keeps only the pieces that contain the second, so a message still
    ''' being printed is not counted.
    ''' </summary>
    Private Const MessageStart As String = "---------- MESSAGE FOLLOWS ----------"
    Private Const MessageEnd As String = "------------ END MESSAGE ------------"
    Private ReadOnly m_server As Process
    ''' <summary>
    ''' The output thread writes to this builder and Mails reads it; both lock on it.
    ''' </summary>
    Private ReadOnly m_output As New Text.StringBuilder

    Public ReadOnly Property Port As Integer

    Public Sub New()
        ' Port 0 lets the system choose a free port. The listener is stopped straight away so that
        ' the Python server can bind the same port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' -u turns off output buffering so that each line reaches the handler as soon as it is
        ' printed. -n skips the setuid step, and -c picks the DebuggingServer class, which prints
        ' each mail instead of delivering it. Only standard output is redirected.
        m_server = New Process With {.StartInfo = New ProcessStartInfo("python3", "-u -W ignore -m smtpd -n -c DebuggingServer 127.0.0.1:" & Port) With {.UseShellExecute = False, .RedirectStandardOutput = True}}
        AddHandler m_server.OutputDataReceived,
            Sub(sender As Object, e As DataReceivedEventArgs)
                SyncLock m_output
                    m_output.AppendLine(e.Data)
                End SyncLock
            End Sub
        m_server.Start()
        ' Reading must start after Start, because OutputDataReceived events are raised only once
        ' BeginOutputReadLine has been called.
        m_server.BeginOutputReadLine()
        ' Tries up to 100 times, 100 ms apart (about ten seconds), until a connection succeeds,
        ' which shows the server is listening. The Return inside Using closes the probe
        ' connection.
        For attempt As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' Reached only when no attempt connected; the server process is left running for Dispose
        ' to kill.
        Throw New InvalidOperationException("python3 -m smtpd did not start on port " & Port)
    End Sub

    ''' <summary>
    ''' The printout of each mail delivered in full so far (its header and MIME lines, one quoted line
    ''' each), after waiting up to five seconds for at least the expected number.
    ''' </summary>
    Public Function Mails(Optional ByVal expected As Integer = 0) As List(Of String)
        ' Polls up to 50 times, 100 ms apart, which gives the five seconds of the summary. With
        ' the default expected of 0, the first pass already satisfies the test and returns what is
        ' there at once.
        Dim found As New List(Of String)
        For attempt As Integer = 1 To 50
            SyncLock m_output
                ' Skip(1) drops the output before the first start marker. A piece without the end
                ' marker is a message still being printed.
                found = m_output.ToString().Split({MessageStart}, StringSplitOptions.None).Skip(1).Where(Function(mail) mail.Contains(MessageEnd)).ToList()
            End SyncLock
            If found.Count >= expected Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return found
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill only if the server is still running; Dispose then releases the process handle.
        If Not m_server.HasExited Then m_server.Kill()
        m_server.Dispose()
    End Sub

End Class
