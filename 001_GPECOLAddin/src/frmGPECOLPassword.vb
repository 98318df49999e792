''' <summary>
''' Shows a dialog where the user picks a PEC address from the shared Addresses array and may type a
''' password. The choice is left in public fields for whoever opened the form. Load fills the combo
''' box and closes at once if there are no addresses. Changing the selection enables the password
''' box only when that address's usePassword flag equals 1. OK stores the address, the flag and the
''' typed text, and Cancel only clears PECAddress.
''' </summary>
Public Class frmGPECOLPassword
    Public Password As String
    Public PECAddress As String
    Public UsePassword As Boolean

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Log("frmGPECOLPassword", "btnOK_Click", "User pressed the OK button. " _
        & "Closing the password form.")

        ' With a single address that entry is used directly, whatever the combo shows; otherwise
        ' the combo's current selection is taken.
        If Addresses.Length = 1 Then
            PECAddress = Addresses(0).emailAddress
        Else
            PECAddress = cmb_mail.SelectedItem
        End If

        ' The flag is looked up again from Addresses rather than read from the textbox state.
        UsePassword = MailUsePassword(PECAddress)
        ' The typed text is stored even when the password box is disabled.
        Password = txtPassword.Text

        Log("frmGPECOLPassword", "btnOK_Click", "PECAddress = " & PECAddress)
        Log("frmGPECOLPassword", "btnOK_Click", "UsePassword = " & UsePassword)
        Log("frmGPECOLPassword", "btnOK_Click", "Password = <hidden>")

        Me.Close()
    End Sub

    ' Returns True if "mail" is a PEC address who requires a password, or False
    ' in any other case
    Private Function MailUsePassword(ByVal mail As String) As Boolean
        Log("frmGPECOLPassword", "MailUsePassword", "mail = " & mail)

        Dim Address As address_t
        For Each Address In Addresses
            Log("frmGPECOLPassword", "MailUsePassword", _
                "Address.emailAddress = " & Address.emailAddress)

            ' Both sides are uppercased, so the match ignores case. The loop returns on the first
            ' hit, so a duplicated address yields the first entry's flag. Only the value 1 means
            ' True, so 0 or 2 gives False.
            If Address.emailAddress.ToUpper = UCase(mail) Then
                Log("frmGPECOLPassword", "MailUsePassword", _
                    "return = " & (Address.usePassword = 1))

                Return Address.usePassword = 1
            End If
        Next

        Log("frmGPECOLPassword", "MailUsePassword", _
        "Cannot find matching address, return false")

        Return False
    End Function

    Private Sub frmGPECOLPassword_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Log("frmGPECOLPassword", "frmGPECOLPassword_Load", "Loading form")

        ' No address found
        If Addresses Is Nothing OrElse Addresses.Length = 0 Then
            Log("frmGPECOLPassword", "frmGPECOLPassword_Load", _
            "No valid PEC address found; exiting")

            MsgBox("Attenzione, nel file di configurazione non sono presenti indirizzi PEC validi!")
            Me.Close()
        Else
            Log("frmGPECOLPassword", "frmGPECOLPassword_Load", _
            "Addresses.Length = " & Addresses.Length)

            Dim Address As address_t

            ' Populate the combo box's address list
            For Each Address In Addresses
                cmb_mail.Items.Add(Address.emailAddress)
            Next

            ' If there's only one field we don't need to let the
            ' user choose it, but we need to use it nevertheless
            If Addresses.Length = 1 Then
                ' Setting SelectedItem raises SelectedIndexChanged, which sets the password box
                ' from the address flag before the global usePasswordEnabled check below can still
                ' disable it.
                cmb_mail.SelectedItem = Addresses(0).emailAddress
            End If

            ' If password operation is disabled, disable the password textbox
            If Not usePasswordEnabled Then
                txtPassword.Enabled = False
            End If

            Log("frmGPECOLPassword", "frmGPECOLPassword_Load", "Exit")
        End If
    End Sub

    Private Sub cmb_mail_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmb_mail.SelectedIndexChanged
        Log("frmGPECOLPassword", "cmb_mail_SelectedIndexChanged", _
        "User select " & cmb_mail.SelectedItem)

        ' Select the Passwd forms status (enabled or disabled) depending on usePassword
        If MailUsePassword(cmb_mail.SelectedItem) Then
            txtPassword.Enabled = True
        Else
            txtPassword.Enabled = False
        End If

        Log("frmGPECOLPassword", "cmb_mail_SelectedIndexChanged", _
        "Password enabled = " & txtPassword.Enabled)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Only PECAddress is cleared here; Password and UsePassword keep whatever values they held
        ' before.
        PECAddress = ""
        Me.Close()
    End Sub
End Class
