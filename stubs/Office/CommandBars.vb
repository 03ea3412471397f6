' Stand-in for the Office core interop assembly (Microsoft.Office.Core): toolbars and their controls,
' kept in memory. The Excel stand-in program plays the user's clicks through Execute.
Imports System.Collections.Generic

Namespace Microsoft.Office.Core

    Public Enum MsoControlType
        msoControlButton = 1
        msoControlComboBox = 4
    End Enum

    Public Class CommandBars
        Private ReadOnly bars As New List(Of CommandBar)

        ''' <summary>
        ''' Throws when no bar has that name, as Office does.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBar
            Get
                For Each bar As CommandBar In bars
                    If bar.Name = CStr(Index) Then Return bar
                Next
                Throw New ArgumentException("No command bar named " & CStr(Index))
            End Get
        End Property

        Public Function Add(Optional ByVal Name As Object = Nothing) As CommandBar
            Dim bar As New CommandBar(CStr(Name))
            bars.Add(bar)
            Return bar
        End Function
    End Class

    Public Class CommandBar
        Public ReadOnly Name As String
        Public ReadOnly Controls As New CommandBarControls

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class CommandBarControls
        Implements IEnumerable

        Friend ReadOnly items As New List(Of CommandBarControl)

        Public Function Add(Optional ByVal Type As Object = MsoControlType.msoControlButton) As CommandBarControl
            Dim control As CommandBarControl
            If CType(Type, MsoControlType) = MsoControlType.msoControlComboBox Then
                control = New CommandBarComboBox
            Else
                control = New CommandBarButton
            End If
            control.Parent = Me
            items.Add(control)
            Return control
        End Function

        ''' <summary>
        ''' Walks a copy, so a control may be deleted during the loop.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.ToArray().GetEnumerator()
        End Function
    End Class

    Public MustInherit Class CommandBarControl
        Friend Parent As CommandBarControls
        Public Caption As String = ""
        Public Tag As String = ""
        Public TooltipText As String = ""
        Public OnAction As String = ""
        Public Visible As Boolean = True

        Public Sub Delete()
            Parent.items.Remove(Me)
        End Sub

        ''' <summary>
        ''' What a user's click or pick does.
        ''' </summary>
        Public MustOverride Sub Execute()
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl

        Public FaceId As Integer = 0

        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        ''' <summary>
        ''' Takes the face from the clipboard; a drawn face is not kept here.
        ''' </summary>
        Public Sub PasteFace()
        End Sub

        Public Overrides Sub Execute()
            Dim cancelDefault As Boolean = False
            RaiseEvent Click(Me, cancelDefault)
        End Sub
    End Class

    Public Class CommandBarComboBox
        Inherits CommandBarControl

        Public ReadOnly Items As New List(Of String)
        Public Text As String = ""
        ''' <summary>
        ''' 1-based; 0 when nothing is picked. Setting it raises no Change event.
        ''' </summary>
        Public ListIndex As Integer = 0

        Public Event Change(ByVal Ctrl As CommandBarComboBox)

        Public Sub AddItem(ByVal Text As String)
            Items.Add(Text)
        End Sub

        Public Sub Clear()
            Items.Clear()
            ListIndex = 0
        End Sub

        ''' <summary>
        ''' A user's pick of the item at ListIndex.
        ''' </summary>
        Public Overrides Sub Execute()
            Text = Items(ListIndex - 1)
            RaiseEvent Change(Me)
        End Sub
    End Class

End Namespace
