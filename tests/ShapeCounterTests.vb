' The add-in shows WinForms dialogs, so every test lives in this one class and none run at once.
Public Class ShapeCounterTests

    Private Const SelectedMacro As String = "選択図形の数"
    Private Const AllMacro As String = "図面データ中の図形の数"
    Private Const CommandName As String = "ShapeCounterCS"

    ''' <summary>
    ''' Each array passed in becomes one drawing, in order, and ActiveDocument is set before Load so
    ''' the add-in sees them from the start.
    ''' </summary>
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

    ''' <summary>
    ''' These are the 25 type prefixes in the order the add-in writes its rows; Expected and the
    ''' all-types test both split this string on spaces.
    ''' </summary>
    Private Const Names As String = "PointMarker Line Polyline Circle Arc Ellipse EllipseArc InfiniteLine " &
        "HalfInfiniteLine BSplineCurve Text Lead Balloon LinearDimension ParallelDimension RadiusDimension " &
        "DiameterDimension AngularDimension ArcDimension Tolerance Hatch Image OleObject DrawGroup DrawComponent"

    ''' <summary>The 25 rows the add-in writes, with the shapes counted by type.</summary>
    Private Shared Function Expected(ByVal separator As String, ParamArray counted As Shape()) As String
        ' Each row is the prefix plus "Shape", the separator, the count of shapes whose class is
        ' prefix plus "ShapeClass", and CRLF; with "," and two LineShapeClass shapes the Line row
        ' reads "LineShape,2", and every type not passed in gets 0.
        Return String.Concat(Names.Split(" "c).Select(Function(n) n & "Shape" & separator &
            counted.Count(Function(s) s.GetType().Name = n & "ShapeClass").ToString() & vbCrLf))
    End Function

    ''' <summary>
    ''' Runs an add-in step while a timer answers each modal dialog it opens, in order; one beyond the
    ''' answers is cancelled. Returns how many dialogs opened.
    ''' </summary>
    Private Shared Function RunAnswering(ByVal stepToRun As Action, ParamArray answers As Action(Of Form)()) As Integer
        ' Forms already handled are remembered, so a dialog still open at the next tick is not
        ' answered twice.
        Dim seen As New List(Of Form)
        ' A WinForms timer ticks through the message loop, which the modal dialog pumps, so the
        ' tick runs even while stepToRun is blocked inside ShowDialog.
        Using timer As New Timer() With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    Dim open As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) Not seen.Contains(f))
                    If open Is Nothing Then Return
                    seen.Add(open)
                    ' The nth new form gets answers(n - 1); any form beyond the answers gets
                    ' Cancel as its DialogResult, which closes a modal dialog.
                    If seen.Count <= answers.Length Then answers(seen.Count - 1)(open) Else open.DialogResult = DialogResult.Cancel
                End Sub
            timer.Start()
            stepToRun()
        End Using
        Return seen.Count
    End Function

    Private Shared Function Answer(ByVal result As DialogResult) As Action(Of Form)
        Return Sub(f) f.DialogResult = result
    End Function

    ''' <summary>Answers the save dialog: types the path as the file name and saves.</summary>
    Private Shared Function SaveDialog(ByVal path As String) As Action(Of Form)
        Return Sub(f)
                   ' The file-name box is found by the initial text the add-in puts in it, and it
                   ' is then overwritten with the test's path.
                   Find(f, Function(c) TypeOf c Is ComboBox AndAlso c.Text = "RcShapeCount").Text = path
                   Click("Save")(f)
               End Sub
    End Function

    Private Shared Function Click(ByVal button As String) As Action(Of Form)
        Return Sub(f) CType(Find(f, Function(c) TypeOf c Is Button AndAlso c.Text = button), Button).PerformClick()
    End Function

    Private Shared Function Find(ByVal parent As Control, ByVal match As Func(Of Control, Boolean)) As Control
        For Each c As Control In parent.Controls
            ' The search is depth-first: each control is tested before its children, and the first
            ' match wins; Nothing comes back when no control matches.
            Dim found As Control = If(match(c), c, Find(c, match))
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Private Shared Function NewPath() As String
        ' A fresh GUID name in the temp folder keeps one run's output from being read by another.
        Return IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
    End Function

    ''' <summary>
    ''' Runs 選択図形の数 as the host does: the output entry (which leaves the command running), then
    ''' the selection. Returns how many dialogs opened.
    ''' </summary>
    Private Shared Function CountSelected(ByVal addIn As RootProCADApplication, ByVal output As Integer,
                                          ByVal selected As Shape(), ParamArray answers As Action(Of Form)()) As Integer
        Dim manager As CommandManager = addIn.CommandManager
        manager.RunMacro(SelectedMacro)
        Dim com As Command = manager.RunningCommand
        ' Entry 0 writes to a file and entry 1 to the clipboard, matching the list items checked
        ' in the load test.
        CType(com.GetParameterItemByID(0), ListParameterItem).SelectedIndex = output
        manager.ChangeParameter(0)
        ' Changing the output entry must not end the command; only the selection change does.
        Assert.Same(com, manager.RunningCommand)
        Dim shapes As SelectedShapeCollection = CType(com.GetParameterItemByID(1), ShapeGroupParameterItem).SelectedShapes
        shapes.Clear()
        shapes.AddRange(selected.Select(Function(s) New SelectedShape(s)))
        ' Only the selection change opens dialogs, so it alone runs under the answering timer.
        Return RunAnswering(Sub() manager.ChangeParameter(1), answers)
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

        ' Unload must remove every macro and command registered by Load, leaving both lists empty.
        addIn.Unload()
        Assert.Empty(manager.MacroNames)
        Assert.Empty(manager.Commands)
    End Sub

    <Fact>
    Public Sub SelectedShapesAreCountedToFile()
        Dim shapes As Shape() = {New LineShapeClass(), New CircleShapeClass(), New LineShapeClass(), New HatchShapeClass()}
        ' The text shape sits in the drawing but is not selected, so the expected Text row stays
        ' 0, proving only the selection is counted.
        Dim addIn As RootProCADApplication = Loaded(shapes.Concat({New TextShapeClass()}).ToArray())
        Dim path As String = NewPath()

        Assert.Equal(1, CountSelected(addIn, 0, shapes, SaveDialog(path)))
        Assert.Equal(Expected(",", shapes), IO.File.ReadAllText(path))
        Assert.Null(addIn.CommandManager.RunningCommand)
    End Sub

    <Fact>
    Public Sub SelectedShapesAreCountedToClipboardWithAMessage()
        Dim shapes As Shape() = {New ArcShapeClass(), New TextShapeClass(), New ArcShapeClass()}

        Assert.Equal(1, CountSelected(Loaded(shapes), 1, shapes, Answer(DialogResult.OK)))
        Assert.Equal(Expected(vbTab, shapes), Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub AllShapesOfEveryDrawingGoWhereTheAnswerSays()
        Dim first As Shape() = {New LineShapeClass(), New DrawGroupShapeClass()}
        Dim second As Shape() = {New LineShapeClass(), New PointMarkerShapeClass(), New DrawComponentShapeClass()}
        ' The third, empty drawing adds no shapes and must not disturb the totals.
        Dim addIn As RootProCADApplication = Loaded(first, second, {})
        Dim all As Shape() = first.Concat(second).ToArray()
        Dim path As String = NewPath()
        Dim runAll As Action = Sub() addIn.CommandManager.RunMacro(AllMacro)

        ' Yes chooses the file, so the second dialog is the save dialog.
        Assert.Equal(2, RunAnswering(runAll, Answer(DialogResult.Yes), SaveDialog(path)))
        Assert.Equal(Expected(",", all), IO.File.ReadAllText(path))

        ' No chooses the clipboard, and a message box follows that is closed with OK.
        Assert.Equal(2, RunAnswering(runAll, Answer(DialogResult.No), Answer(DialogResult.OK)))
        Assert.Equal(Expected(vbTab, all), Clipboard.GetText())

        Clipboard.SetText("before")
        ' Cancel at the first question opens nothing more and leaves the clipboard untouched.
        Assert.Equal(1, RunAnswering(runAll, Answer(DialogResult.Cancel)))
        Assert.Equal("before", Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub EachRunCountsAfreshAndACancelledSaveWritesNothing()
        ' One shape of each of the 25 types is built by reflection from its namespace-qualified
        ' class name.
        Dim shapes As Shape() = Names.Split(" "c).Select(Function(n) CType(Activator.CreateInstance(
            GetType(Shape).Assembly.GetType("RootPro.RootProCAD." & n & "ShapeClass")), Shape)).ToArray()
        Dim addIn As RootProCADApplication = Loaded(shapes)
        Dim second As String = NewPath()
        Dim empty As String = NewPath()

        CountSelected(addIn, 0, shapes, SaveDialog(NewPath()))
        ' A second run over the same shapes must still show 1 per row, not 2, so counts do not
        ' carry over between runs.
        CountSelected(addIn, 0, shapes, SaveDialog(second))
        Assert.Equal(Expected(",", shapes), IO.File.ReadAllText(second))

        ' An empty selection still writes all 25 rows, each with 0.
        CountSelected(addIn, 0, {}, SaveDialog(empty))
        Assert.Equal(Expected(","), IO.File.ReadAllText(empty))

        ' Cancelled, the dialog keeps its initial file name, where a save would land.
        Assert.Equal(1, CountSelected(addIn, 0, shapes, Click("Cancel")))
        Assert.False(IO.File.Exists("RcShapeCount"))
        ' Cancelling the save still ends the command.
        Assert.Null(addIn.CommandManager.RunningCommand)
    End Sub

End Class

