' Plain stand-in for the Outlook object model (Microsoft.Office.Interop.Outlook): the host that loads the add-in.

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlObjectClass
        olMail = 43
    End Enum

    Public Class Application
        Public ReadOnly Property Inspectors As New Inspectors
    End Class

    Public Class Inspectors
        Public Event NewInspector(ByVal Inspector As Inspector)

        ' Opens a window on the item, as Outlook does for a new mail.
        Public Function Add(ByVal Item As Object) As Inspector
            Dim inspector As New Inspector(Item)
            RaiseEvent NewInspector(inspector)
            Return inspector
        End Function
    End Class

    Public Class Inspector
        Public ReadOnly Property CurrentItem As Object
        Public ReadOnly Property CommandBars As New Microsoft.Office.Core.CommandBars

        Friend Sub New(ByVal item As Object)
            CurrentItem = item
        End Sub
    End Class

    Public Class MailItem
        Friend ReadOnly HeaderFields As New Dictionary(Of String, Object)

        Public ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olMail
        Public Property [To] As String = ""
        Public Property CC As String = ""
        Public Property Subject As String = ""
        ' Outlook gives 01/01/4501 for an item that was never saved.
        Public Property CreationTime As Date = #1/1/4501#
        Public ReadOnly Property OutlookVersion As String = ""
        Public ReadOnly Property OutlookInternalVersion As Integer = 0

        ''' <summary>
        ''' Save here only stamps CreationTime, where Outlook's Save writes the item to its folder.
        ''' </summary>
        Public Sub Save()
            If CreationTime = #1/1/4501# Then CreationTime = Now
        End Sub

        ''' <summary>
        ''' Send only prints the fields to the console, where Outlook's Send submits the message for
        ''' delivery.
        ''' </summary>
        Public Sub Send()
            Console.WriteLine("To: " & [To])
            Console.WriteLine("CC: " & CC)
            Console.WriteLine("Subject: " & Subject)
            For Each field In HeaderFields
                Console.WriteLine(field.Key & ": " & CStr(field.Value))
            Next
        End Sub
    End Class

End Namespace
