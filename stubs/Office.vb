' Plain stand-in for Office's command bars (Microsoft.Office.Core), as an Outlook inspector shows them.

Namespace Microsoft.Office.Core

    Public Enum MsoBarPosition
        msoBarTop = 1
    End Enum

    Public Enum MsoControlType
        msoControlButton = 1
    End Enum

    Public Enum MsoButtonStyle
        msoButtonIconAndCaption = 3
    End Enum

    Public Class COMAddIn
    End Class

    Public Class CommandBars
        Implements IEnumerable(Of CommandBar)

        Private ReadOnly bars As New List(Of CommandBar)

        ''' <summary>
        ''' Name, Position, MenuBar and Temporary are not checked here, so a second bar with a name
        ''' already in use is added; Office's CommandBars.Add raises an error for a name already
        ''' taken.
        ''' </summary>
        Public Function Add(Optional ByVal Name As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal MenuBar As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBar
            Dim bar As New CommandBar(Me, CStr(Name))
            bars.Add(bar)
            Return bar
        End Function

        ' The bar with that name, or Nothing when there is none.
        Default Public ReadOnly Property Item(ByVal Name As String) As CommandBar
            Get
                ' A missing name gives Nothing here, where Office's CommandBars raises an error
                ' instead.
                Return bars.Find(Function(b) b.Name = Name)
            End Get
        End Property

        Friend Sub Remove(ByVal bar As CommandBar)
            bars.Remove(bar)
        End Sub

        ' Enumerates a copy, so a bar can be deleted inside a For Each.
        Public Function GetEnumerator() As IEnumerator(Of CommandBar) Implements IEnumerable(Of CommandBar).GetEnumerator
            Return New List(Of CommandBar)(bars).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class CommandBar
        Private ReadOnly owner As CommandBars

        Public ReadOnly Property Name As String
        Public Property Position As MsoBarPosition
        Public Property Visible As Boolean
        Public ReadOnly Property Controls As New CommandBarControls

        Friend Sub New(ByVal owner As CommandBars, ByVal name As String)
            Me.owner = owner
            Me.Name = name
        End Sub

        Public Sub Delete()
            owner.Remove(Me)
        End Sub
    End Class

    Public Class CommandBarControls
        Private ReadOnly buttons As New List(Of CommandBarButton)

        ''' <summary>
        ''' The Type argument is ignored and a button is always created, where Office creates the
        ''' control type asked for.
        ''' </summary>
        Public Function Add(ByVal Type As MsoControlType) As CommandBarButton
            Dim button As New CommandBarButton
            buttons.Add(button)
            Return button
        End Function

        ' One-based, as in Office.
        Default Public ReadOnly Property Item(ByVal Index As Integer) As CommandBarButton
            Get
                Return buttons(Index - 1)
            End Get
        End Property
    End Class

    Public Class CommandBarButton
        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        Public Property Caption As String
        Public Property DescriptionText As String
        Public Property TooltipText As String
        Public Property Style As MsoButtonStyle
        Public Property Visible As Boolean
        Public Property Picture As stdole.IPictureDisp

        ' Office pastes the clipboard's picture onto the button face; this stand-in draws no face.
        Public Sub PasteFace()
        End Sub

        Public Sub Execute()
            Dim cancelDefault As Boolean = False
            RaiseEvent Click(Me, cancelDefault)
        End Sub
    End Class

End Namespace
