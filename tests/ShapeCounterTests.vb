' The add-in shows WinForms dialogs, so every test lives in this one class and none run at once.
Public Class ShapeCounterTests

    Private Const SelectedMacro As String = "選択図形の数"
    Private Const AllMacro As String = "図面データ中の図形の数"
    Private Const CommandName As String = "ShapeCounterCS"

    Private Shared Function Loaded(ParamArray drawings As Shape()()) As RootProCADApplication
        Dim doc As New Document()
        For Each shapes As Shape() In drawings
            Dim drawing As New Drawing()
            drawing.Shapes.AddRange(shapes)
            doc.Drawings.Add(drawing)
        Next
        Dim addIn As New RootProCADApplication() With {.ActiveDocument = doc}
        addIn.Load()
        Return addIn
    End Function

    <Fact>
    Public Sub LoadRegistersMacrosAndCommandAndUnloadRemovesThem()
        Dim addIn As RootProCADApplication = Loaded()
        Dim manager As CommandManager = addIn.CommandManager

        Assert.Equal({SelectedMacro, AllMacro}, manager.MacroNames)
        Dim com As Command = manager.Commands(CommandName)
        Assert.Equal(SelectedMacro, com.Name)
        Assert.Equal({"出力先", "図形"}, com.ParameterGroups.Select(Function(g) g.Name))
        Dim list As ListParameterItem = CType(com.ParameterGroups(0).Items(0), ListParameterItem)
        Assert.Equal({"ファイル", "クリップボード"}, list.Items)
        Assert.Equal(0, list.SelectedIndex)
        Assert.IsType(Of ShapeGroupParameterItem)(com.GetParameterItemByID(1))

        addIn.Unload()
        Assert.Empty(manager.MacroNames)
        Assert.Empty(manager.Commands)
    End Sub

End Class
