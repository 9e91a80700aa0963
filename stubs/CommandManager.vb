' Stand-in for the CAD host's add-in API: the CAD program is not to be had, so this plain class
' keeps the macros and commands an add-in registers and runs them as the host would.
Namespace RootPro.RootProCAD

    Public Delegate Sub MacroCommandCallback()

    Public Class CommandManager

        Private ReadOnly macros As New List(Of KeyValuePair(Of String, MacroCommandCallback))

        ''' <summary>Host side: the registered commands by the name they were added under.</summary>
        Public ReadOnly Property Commands As New Dictionary(Of String, Command)

        ''' <summary>Host side: the command started and not yet ended, or Nothing.</summary>
        Public Property RunningCommand As Command

        Public Sub AddMacroCommand(ByVal name As String, ByVal callback As MacroCommandCallback)
            macros.Add(New KeyValuePair(Of String, MacroCommandCallback)(name, callback))
        End Sub

        ''' <summary>Removes the macro whose callback equals this one (same method and target).</summary>
        Public Sub RemoveMacroCommand(ByVal callback As MacroCommandCallback)
            macros.RemoveAll(Function(m) m.Value.Equals(callback))
        End Sub

        Public Function AddCommand(ByVal name As String) As Command
            Dim com As New Command(name)
            Commands.Add(name, com)
            Return com
        End Function

        Public Sub RemoveCommand(ByVal name As String)
            Commands.Remove(name)
        End Sub

        Public Sub ExecuteCommand(ByVal name As String)
            RunningCommand = Commands(name)
        End Sub

        ''' <summary>Host side: the registered macro names, in the order they were added.</summary>
        Public ReadOnly Property MacroNames As String()
            Get
                Return macros.Select(Function(m) m.Key).ToArray()
            End Get
        End Property

        ''' <summary>Host side: runs the macro registered under this name.</summary>
        Public Sub RunMacro(ByVal name As String)
            macros.First(Function(m) m.Key = name).Value.Invoke()
        End Sub

        ''' <summary>
        ''' Host side: tells the running command that the user changed this parameter, and ends
        ''' the command when its handler asks for it.
        ''' </summary>
        Public Sub ChangeParameter(ByVal parameterID As Integer)
            Dim e As New CommandParameterChangedEventArgs(parameterID)
            RunningCommand.OnParameterChanged(e)
            If e.CommandState = CommandState.EndCommand Then RunningCommand = Nothing
        End Sub

    End Class

End Namespace
