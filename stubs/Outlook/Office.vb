' Stand-in for the Office command bars (Microsoft.Office.Core) of the host program: a toolbar
' model in memory, with only the members that the add-in and the stand-in host call.
Imports System.Collections.Generic

Namespace Microsoft.Office.Core

    Public Enum MsoBarPosition
        msoBarTop = 1
        msoBarBottom = 3
    End Enum

    Public Enum MsoControlType
        msoControlButton = 1
        msoControlPopup = 10
    End Enum

    Public Enum MsoButtonStyle
        msoButtonIconAndCaption = 3
    End Enum

    Public Class CommandBars
        Private bars As New List(Of CommandBar)

        Public Function Add(Optional ByVal Name As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal MenuBar As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBar
            Dim bar As New CommandBar(CStr(Name))
            If Position IsNot Nothing Then bar.Position = CType(Position, MsoBarPosition)
            bar.RowIndex = bars.Count + 1
            bars.Add(bar)
            Return bar
        End Function

        ''' <summary>The toolbar with that name, or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBar
            Get
                ' An unknown name gives Nothing in this stub, while Office's CommandBars raises an
                ' error for a bar that does not exist.
                Return bars.Find(Function(b) b.Name = CStr(Index))
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public ReadOnly Name As String
        Public ReadOnly Property Controls As New CommandBarControls
        Public Property Position As MsoBarPosition = MsoBarPosition.msoBarTop
        Public Property Left As Integer
        Public Property RowIndex As Integer
        Public Property Top As Integer
        Public Property Visible As Boolean

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class CommandBarControls
        Implements IEnumerable
        Private items As New List(Of CommandBarControl)

        ''' <summary>
        ''' Id, Parameter, Before and Temporary are ignored here, and each control is appended at
        ''' the end; Office places it before the given index.
        ''' </summary>
        Public Function Add(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarControl
            Dim control As CommandBarControl
            If Type IsNot Nothing AndAlso CType(Type, MsoControlType) = MsoControlType.msoControlPopup Then
                control = New CommandBarPopup
            Else
                control = New CommandBarButton
            End If
            items.Add(control)
            Return control
        End Function

        ''' <summary>The control with that caption; it fails for a caption that it does not hold.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBarControl
            Get
                ' Only a caption is matched in this stub; Office also accepts a one-based index
                ' number.
                Dim found As CommandBarControl = items.Find(Function(c) c.Caption = CStr(Index))
                If found Is Nothing Then Throw New ArgumentException("No control named " & CStr(Index))
                Return found
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public MustInherit Class CommandBarControl
        Public Property Caption As String = ""
        Public Property Tag As String = ""
        Public Property Visible As Boolean = True
        Public Property TooltipText As String = ""
        Public Property BeginGroup As Boolean
        Public Property OnAction As String = ""
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl
        Public Property Style As MsoButtonStyle
        Public Property Picture As stdole.IPictureDisp
        Public Property Mask As stdole.IPictureDisp

        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        ''' <summary>Presses the button, as a user's click does.</summary>
        Public Sub Execute()
            Dim cancel As Boolean = False
            RaiseEvent Click(Me, cancel)
        End Sub
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl
        Public ReadOnly Property Controls As New CommandBarControls
    End Class

End Namespace
