' Sends the mail of one inspector through a PEC address when its toolbar button is clicked.
' GPECOLConnect sets mail and cbbSend, and because cbbSend is WithEvents, that assignment connects
' cbbSend_Click. A click reloads the ini settings, checks the recipients and picks a PEC address,
' taking it from the password form when several addresses exist or any of them needs a password.
' It then rewrites the subject, optionally stores the password in a named header property, saves
' and sends.
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class GPECOLInspectorHandler
    Public WithEvents cbbSend As Microsoft.Office.Core.CommandBarButton
    Public mail As Outlook.MailItem

    Private addedToolbar As Boolean

    ''' <summary>
    ''' Builds the string by appending nine values, one at a time, drawn from a single Random
    ''' instance.
    ''' </summary>
    Private Function GenerateRandom9DigitNumber() As String
        Dim generator As New Random
        Dim r As Integer
        Dim s As String
        s = ""
        Log("GPECOLInspectorHandler", "GenerateRandom9DigitNumber", "Generate 9 random digits.")
        For i As Integer = 1 To 9
            r = generator.Next(0, 9)
            s = s & r
        Next
        Log("GPECOLInspectorHandler", "GenerateRandom9DigitNumber", "Random 9 digits generated are " + s + ".")
        Return s
    End Function

    Private Sub cbbSend_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles cbbSend.Click
        Dim password As String = ""
        Dim pecEmail As String = ""
        ' Left untyped so the object made by CreateObject from its ProgId is late-bound and its
        ' members are resolved at run time.
        Dim safeMail
        Dim usepwd As Boolean = False

        Log("GPECOLInspectorHandler", "cbbSend_Click", "Loading addin.ini content")
        LoadIniVariables()

        If Addresses.Length = 0 Then
            Log("GPECOLInspectorHandler", "cbbSend_Click", "No PEC addresses found; exiting")
            Exit Sub
        End If

        Log("GPECOLInspectorHandler", "cbbSend_Click", "Checking if both the To and Cc fields are empty")
        ' Changed to avoid a security MsgBox to pop up when the user send the email
        mail.Save()
        ' After saving, at least one of To or CC must be filled; otherwise an Italian warning asks
        ' for a recipient and nothing is sent.
        If mail.To = "" And mail.CC = "" Then
            MessageBox.Show("Specificare almeno un indirizzo nelle caselle A e CC", "Gateway PEC", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Log("GPECOLInspectorHandler", "cbbSend_Click", "Checking multiple email (or password required)")
        ' The form is needed to choose among several addresses, or when any configured address
        ' asks for a password; with one address and no password flag, that address is used
        ' directly.
        If Addresses.Length > 1 Or usePasswordEnabled Then
            Log("GPECOLInspectorHandler", "cbbSend_Click", "Password is required.")
            Dim frm As frmGPECOLPassword
            Log("GPECOLInspectorHandler", "cbbSend_Click", "Create the password form.")
            frm = New frmGPECOLPassword
            Log("GPECOLInspectorHandler", "cbbSend_Click", "Show the password form.")
            frm.ShowDialog()
            Log("GPECOLInspectorHandler", "cbbSend_Click", "The password form was closed. Get the password input in it.")
            password = frm.Password
            pecEmail = frm.PECAddress
            usepwd = frm.UsePassword
        Else 'Only 1 pec address & No password
            pecEmail = Addresses(0).emailAddress
        End If

        ' An empty address from the form stops the send before the subject is changed.
        If pecEmail = "" Then
            Log("GPECOLInspectorHandler", "cbbSend_Click", "Empty PecEmail; exiting")
            Exit Sub
        End If

        Log("GPECOLInspectorHandler", "cbbSend_Click", "Create a Redemption.SafeMailItem object to add the X-Headers.")
        safeMail = CreateObject("Redemption.SafeMailItem")
        Log("GPECOLInspectorHandler", "cbbSend_Click", "Set the Item property of the Redemption object to the current mail item.")
        safeMail.Item = mail

        ' With SubjectString [PEC], subject Offer and address pec@x, the subject becomes [PEC]
        ' Offer {pec@x}.
        mail.Subject = SubjectString & " " & mail.Subject
        If pecEmail <> "" Then mail.Subject = mail.Subject & " {" & pecEmail & "}"
        Log("GPECOLInspectorHandler", "cbbSend_Click", String.Format("mail.Subject = {0}", mail.Subject))

        Log("GPECOLInspectorHandler", "cbbSend_Click", "Check if the password is required add the password input to the x-headers.")
        If usepwd Then
            Log("GPECOLInspectorHandler", "cbbSend_Click", "Password is required, add password to headers.")
            Dim propTag
            Log("GPECOLInspectorHandler", "cbbSend_Click", "Create the X-GarvoLio-PEC-Auth header.")
            ' Resolves a tag for the named header property from the given property-set GUID and
            ' name; the tag, combined with 30, then indexes Fields.
            propTag = safeMail.GetIDsFromNames("{00020386-0000-0000-C000-000000000046}", "X-GarvoLio-PEC-Auth")
            propTag = propTag Or 30
            Log("GPECOLInspectorHandler", "cbbSend_Click", "Set the value of the header to the password input.")
            safeMail.Fields(propTag) = password
        End If

        Log("GPECOLInspectorHandler", "cbbSend_Click", "Save the mail item.")
        ' Saves the item, including the header set above, before Send.
        safeMail.Save()

        Log("GPECOLInspectorHandler", "cbbSend_Click", "Send the email.")
        mail.Send()
    End Sub

End Class
