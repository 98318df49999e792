' Does Outlook's part for the add-in, and no more: connects it, opens a new mail, prints the bar and
' button that the add-in put on the mail's window, and clicks the button.
' Usage: GPECOLAddinExample.exe TO CC SUBJECT

Module Program
    Sub Main(ByVal args() As String)
        If args.Length <> 3 Then
            Console.WriteLine("Usage: GPECOLAddinExample.exe TO CC SUBJECT")
            Return
        End If

        Dim outlook As New Application
        Dim addin As New GPECOLAddin.GPECOLConnect
        addin.OnConnection(outlook, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, Nothing)

        Dim mail As New MailItem With {.To = args(0), .CC = args(1), .Subject = args(2)}
        Dim bar = outlook.Inspectors.Add(mail).CommandBars("GPECOLAddin")
        If bar Is Nothing Then
            Console.WriteLine("No GPECOLAddin bar on the new mail.")
            Return
        End If
        Dim button = bar.Controls(1)
        Console.WriteLine("Bar GPECOLAddin with the button '" & button.Caption & "'")
        button.Execute()
    End Sub
End Module
