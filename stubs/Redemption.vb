' Small working replacement for Redemption's SafeMailItem: keeps named fields and writes them onto the mail item when saved.

Namespace Redemption

    <ProgId("Redemption.SafeMailItem")>
    Public Class SafeMailItem
        Private ReadOnly names As New List(Of String)
        Private ReadOnly values As New Dictionary(Of String, Object)

        Public Property Item As MailItem

        ' A property tag for the named property: its id in the high 16 bits, the type bits zero.
        Public Function GetIDsFromNames(ByVal GUID As String, ByVal Name As String) As Integer
            If Not names.Contains(Name) Then names.Add(Name)
            Return (&H8000 + names.IndexOf(Name)) << 16
        End Function

        Public Property Fields(ByVal PropTag As Integer) As Object
            Get
                Return values(FieldName(PropTag))
            End Get
            Set(ByVal value As Object)
                values(FieldName(PropTag)) = value
            End Set
        End Property

        Public Sub Save()
            For Each field In values
                Item.HeaderFields(field.Key) = field.Value
            Next
        End Sub

        Private Function FieldName(ByVal PropTag As Integer) As String
            Return names(((PropTag >> 16) And &HFFFF) - &H8000)
        End Function
    End Class

End Namespace
