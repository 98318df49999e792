' Drives the add-in as Outlook does: OnConnection, then a new mail window, then the button's click.
Public Class AddinTests

    ''' <summary>
    ''' Every section except [general] is read as one certified address, with its own usePassword
    ''' flag.
    ''' </summary>
    Private Const OneAddress As String = "[general]" & vbLf & "subjectString=[PEC]" & vbLf & "[pec@pec.example]" & vbLf & "usePassword=0" & vbLf
    ''' <summary>
    ''' With two addresses, and one of them needing a password, the click always goes through the
    ''' password form.
    ''' </summary>
    Private Const TwoAddresses As String = "[general]" & vbLf & "subjectString=[PEC]" & vbLf & "[alfa@pec.example]" & vbLf & "usePassword=0" & vbLf & "[zeta@pec.example]" & vbLf & "usePassword=1" & vbLf

    ''' <summary>
    ''' addin.ini and debug.log are both kept in the folder of the add-in's assembly.
    ''' </summary>
    Private Shared ReadOnly AddinFolder As String = Path.GetDirectoryName(GetType(GPECOLConnect).Assembly.Location)

    ' Writes addin.ini beside the add-in (Nothing: no ini at all) and connects the add-in to a new Outlook.
    Private Shared Function Connect(ByVal ini As String) As Microsoft.Office.Interop.Outlook.Application
        Dim iniPath As String = Path.Combine(AddinFolder, "addin.ini")
        ' File.Delete does not throw for a missing file, so each test starts with either exactly
        ' the given ini or none at all.
        File.Delete(iniPath)
        If ini IsNot Nothing Then File.WriteAllText(iniPath, ini)
        Dim outlook As New Microsoft.Office.Interop.Outlook.Application
        ' The ini is read while connecting, which is why the log test below sees its output right
        ' after Connect.
        Call New GPECOLConnect().OnConnection(outlook, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, Nothing)
        Return outlook
    End Function

    Private Shared Function NewMail() As MailItem
        Return New MailItem With {.To = "a@x.example", .CC = "c@x.example", .Subject = "Hello"}
    End Function

    ' The add-in's button on the window opened for the mail, or Nothing.
    Private Shared Function OpenMail(ByVal outlook As Microsoft.Office.Interop.Outlook.Application, ByVal mail As MailItem) As CommandBarButton
        ' Opening the window raises NewInspector, where the add-in decides whether to add its bar;
        ' when it adds none, the stub's name lookup gives Nothing.
        Dim bar As CommandBar = outlook.Inspectors.Add(mail).CommandBars("GPECOLAddin")
        Return If(bar Is Nothing, Nothing, bar.Controls(1))
    End Function

    ' Clicks the button, with onDialog run on each open form while a modal window waits; returns what was sent.
    Private Shared Function Click(ByVal button As CommandBarButton, Optional ByVal onDialog As Action(Of Form) = Nothing) As String
        ' Tick is handled on the UI thread by the message loop that a modal ShowDialog runs, so
        ' the handler can reach a dialog while Execute is still blocked inside the click.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' The forms are copied into a list first, because closing one
                                   ' changes OpenForms while it is being walked.
                                   For Each form As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList()
                                       ' With no onDialog, each dialog or message box is simply
                                       ' closed, which is the same as cancelling it.
                                       If onDialog Is Nothing Then form.Close() Else onDialog(form)
                                   Next
                               End Sub
        Dim output As New StringWriter
        Dim stdout As TextWriter = Console.Out
        ' The stub's Send writes to the console, so capturing the output captures the sent
        ' message, and an empty string means nothing was sent.
        Console.SetOut(output)
        Try
            timer.Start()
            button.Execute()
        Finally
            ' The timer and the console are restored even when Execute throws, so a failure does
            ' not leak into later tests.
            timer.Dispose()
            Console.SetOut(stdout)
        End Try
        Return output.ToString()
    End Function

    Private Shared Function Control(Of T As System.Windows.Forms.Control)(ByVal form As Form, ByVal name As String) As T
        ' Controls are looked up by their Name, and CType throws if the control found is of
        ' another type.
        Return CType(form.Controls(name), T)
    End Function

    <Fact>
    Public Sub NewMailGetsTheInviaPecButton()
        Dim outlook = Connect(OneAddress)
        Dim button = OpenMail(outlook, NewMail())
        Assert.NotNull(button)
        Assert.Equal(" Invia PEC ", button.Caption)
        Assert.Equal(" Invia PEC ", button.TooltipText)

        ' A never-saved mail is new whatever date separator the culture uses.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.NotNull(OpenMail(outlook, NewMail()))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub OldMailOrNoAddressGetsNoButton()
        Dim outlook = Connect(OneAddress)
        Dim oldMail = NewMail()
        ' A mail created a minute ago counts as an existing mail, not a new one, so it gets no
        ' bar.
        oldMail.CreationTime = Now.AddMinutes(-1)
        Assert.Null(OpenMail(outlook, oldMail))

        ' [general] in any case is no address, and a missing ini gives none.
        Assert.Null(OpenMail(Connect("[GENERAL]" & vbLf & "subjectString=[PEC]" & vbLf), NewMail()))
        Assert.Null(OpenMail(Connect(Nothing), NewMail()))
    End Sub

    <Fact>
    Public Sub OneAddressWithoutPasswordSendsWithItInTheSubject()
        Dim sent As String = Click(OpenMail(Connect(OneAddress), NewMail()))
        Assert.Contains("Subject: [PEC] Hello {pec@pec.example}", sent)
        Assert.DoesNotContain("X-GarvoLio-PEC-Auth", sent)
    End Sub

    <Fact>
    Public Sub EmptyToAndCcSendsNothing()
        Dim mail As New MailItem With {.Subject = "Hello"}
        ' The warning box about empty To and CC is closed by the timer, and the click returns
        ' before the subject is changed or Send is called.
        Dim sent As String = Click(OpenMail(Connect(OneAddress), mail))
        Assert.Equal("", sent)
        Assert.Equal("Hello", mail.Subject)
    End Sub

    <Fact>
    Public Sub PasswordAddressSendsTheAuthHeader()
        Dim button = OpenMail(Connect(TwoAddresses), NewMail())
        ' The handler runs on every open form at each tick; once OK closes the form, ShowDialog
        ' returns and the send goes on with the chosen address and password.
        Dim sent As String = Click(button, Sub(form)
                                               Control(Of ComboBox)(form, "cmb_mail").SelectedItem = "zeta@pec.example"
                                               Control(Of TextBox)(form, "txtPassword").Text = "s3cret"
                                               Control(Of Button)(form, "btnOK").PerformClick()
                                           End Sub)
        Assert.Contains("Subject: [PEC] Hello {zeta@pec.example}", sent)
        ' The header reaches the output because SafeMailItem.Save copies its fields onto the mail
        ' before the stub's Send prints them.
        Assert.Contains("X-GarvoLio-PEC-Auth: s3cret", sent)
    End Sub

    <Fact>
    Public Sub DialogEnablesThePasswordOnlyForAnAddressThatUsesOne()
        ' Connect is called here only to write addin.ini, which the form reads for its list of
        ' addresses.
        Connect(TwoAddresses)
        Using form As New frmGPECOLPassword
            ' The form is shown modeless, so the test can set its controls directly without
            ' blocking.
            form.Show()
            Dim addresses = Control(Of ComboBox)(form, "cmb_mail")
            Dim password = Control(Of TextBox)(form, "txtPassword")
            Assert.Equal({"alfa@pec.example", "zeta@pec.example"}, addresses.Items.Cast(Of String))
            addresses.SelectedItem = "alfa@pec.example"
            ' The password box is enabled only for an address whose usePassword is 1.
            Assert.False(password.Enabled)
            addresses.SelectedItem = "zeta@pec.example"
            Assert.True(password.Enabled)
            password.Text = "s3cret"
            Control(Of Button)(form, "btnOK").PerformClick()
            Assert.Equal("zeta@pec.example", form.PECAddress)
            Assert.True(form.UsePassword)
            Assert.Equal("s3cret", form.Password)
        End Using
    End Sub

    <Fact>
    Public Sub DialogCancelOrOkWithoutAChoiceGivesNoAddress()
        Connect(TwoAddresses)
        Using form As New frmGPECOLPassword
            form.Show()
            Control(Of ComboBox)(form, "cmb_mail").SelectedItem = "alfa@pec.example"
            Control(Of Button)(form, "btnCancel").PerformClick()
            ' Cancel leaves PECAddress empty, which makes the click handler exit without sending.
            Assert.Equal("", form.PECAddress)
        End Using
        Using form As New frmGPECOLPassword
            form.Show()
            Control(Of Button)(form, "btnOK").PerformClick()
            ' OK with nothing chosen gives Nothing; in Visual Basic, Nothing = "" is True, so the
            ' click handler also stops at its empty-address check.
            Assert.Null(form.PECAddress)
            Assert.False(form.UsePassword)
        End Using
    End Sub

    <Fact>
    Public Sub DebugLogIsWrittenOnlyWithDebugOn()
        Dim logPath As String = Path.Combine(AddinFolder, "debug.log")
        File.Delete(logPath)
        Connect("[general]" & vbLf & "debug=0" & vbLf)
        Assert.False(File.Exists(logPath))
        Connect("[general]" & vbLf & "debug=1" & vbLf)
        Assert.Contains("IsDebug = True", File.ReadAllText(logPath))
        File.Delete(logPath)

        ' An ini that can't be read is logged even with debug off.
        Connect("[general]" & vbLf & "debug=0" & vbLf & "[pec@pec.example]" & vbLf & "usePassword=x" & vbLf)
        Assert.Contains("Exception", File.ReadAllText(logPath))
        File.Delete(logPath)
    End Sub

End Class
