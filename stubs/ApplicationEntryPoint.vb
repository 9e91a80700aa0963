' Stand-in for the CAD host's add-in API: the CAD program is not to be had, so this plain class
' lets an add-in be loaded and unloaded as the host would.
Namespace RootPro.RootProCAD

    ''' <summary>
    ''' Base class of an add-in. The host loads it (FinishInitialization) and unloads it
    ''' (OnShutdown); the add-in reaches the host through CommandManager and ActiveDocument.
    ''' </summary>
    Public MustInherit Class ApplicationEntryPoint

        Public ReadOnly Property CommandManager As New CommandManager()

        ''' <summary>The document open in the host; the host sets it.</summary>
        Public Property ActiveDocument As Document

        Protected MustOverride ReadOnly Property PrimaryCookie As String

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Sub OnShutdown()
        End Sub

        ''' <summary>Host side: loads the add-in.</summary>
        Public Sub Load()
            FinishInitialization()
        End Sub

        ''' <summary>Host side: unloads the add-in.</summary>
        Public Sub Unload()
            OnShutdown()
        End Sub

    End Class

End Namespace
