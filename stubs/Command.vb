' Stand-in for the CAD host's add-in API: the CAD program is not to be had, so these plain classes
' hold a command's parameters, which the host's command bar fills in as the user answers.
Namespace RootPro.RootProCAD

    Public Class Command

        Public Event ParameterChanged(ByVal sender As Object, ByVal e As CommandParameterChangedEventArgs)

        ''' <summary>The name shown before the command's parameters.</summary>
        Public Property Name As String

        Public ReadOnly Property ParameterGroups As New CommandParameterGroupCollection()

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public Function GetParameterItemByID(ByVal id As Integer) As ParameterItem
            Return ParameterGroups.SelectMany(Function(g) g.Items).FirstOrDefault(Function(i) i.ID = id)
        End Function

        Friend Sub OnParameterChanged(ByVal e As CommandParameterChangedEventArgs)
            RaiseEvent ParameterChanged(Me, e)
        End Sub

        Public MustInherit Class ParameterItem

            Public ReadOnly Property ParameterType As ParameterItemType

            Public ReadOnly Property ID As Integer

            Protected Sub New(ByVal type As ParameterItemType, ByVal id As Integer)
                ParameterType = type
                Me.ID = id
            End Sub

        End Class

    End Class

    Public Enum ParameterItemType
        ListParameterItem
        ShapeGroupParameterItem
    End Enum

    ''' <summary>A choice of one entry of a list.</summary>
    Public Class ListParameterItem
        Inherits Command.ParameterItem

        Public Property Items As String()

        Public Property SelectedIndex As Integer

        Friend Sub New(ByVal id As Integer)
            MyBase.New(ParameterItemType.ListParameterItem, id)
        End Sub

    End Class

    ''' <summary>The shapes the user selected in the drawing.</summary>
    Public Class ShapeGroupParameterItem
        Inherits Command.ParameterItem

        Public ReadOnly Property SelectedShapes As New SelectedShapeCollection()

        Friend Sub New(ByVal id As Integer)
            MyBase.New(ParameterItemType.ShapeGroupParameterItem, id)
        End Sub

    End Class

    ''' <summary>A named group of parameters, created holding one item of its type.</summary>
    Public Class CommandParameterGroup

        Public ReadOnly Property Name As String

        Public ReadOnly Property Items As New List(Of Command.ParameterItem)

        Friend Sub New(ByVal type As ParameterItemType, ByVal id As Integer, ByVal name As String)
            Me.Name = name
            If type = ParameterItemType.ListParameterItem Then
                Items.Add(New ListParameterItem(id))
            Else
                Items.Add(New ShapeGroupParameterItem(id))
            End If
        End Sub

    End Class

    Public Class CommandParameterGroupCollection
        Inherits List(Of CommandParameterGroup)

        Public Overloads Function Add(ByVal type As ParameterItemType, ByVal id As Integer, ByVal name As String) As CommandParameterGroup
            Dim group As New CommandParameterGroup(type, id, name)
            Add(group)
            Return group
        End Function

    End Class

    Public Class CommandParameterChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property ParameterID As Integer

        ''' <summary>The handler sets EndCommand to end the command.</summary>
        Public Property CommandState As CommandState

        Public Sub New(ByVal parameterID As Integer)
            Me.ParameterID = parameterID
        End Sub

    End Class

    ''' <summary>0, the default, leaves the command running.</summary>
    Public Enum CommandState
        EndCommand = 1
    End Enum

    Public Class SelectedShape

        Public ReadOnly Property Shape As Shape

        Public Sub New(ByVal shape As Shape)
            Me.Shape = shape
        End Sub

    End Class

    Public Class SelectedShapeCollection
        Inherits List(Of SelectedShape)
    End Class

End Namespace
