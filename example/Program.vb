' Does the CAD host's part, and no more: reads the drawings, loads the add-in, lets the user run its
' macros and answer their parameters on the console, then unloads it.
Module Program

    <STAThread>
    Sub Main(ByVal args As String())
        ' The document is filled before the add-in is created, so by the time Load runs its
        ' ActiveDocument already holds every drawing named on the command line, one drawing per
        ' file in argument order.
        Dim doc As New Document()
        For Each path As String In args
            Dim drawing As New Drawing()
            Dim lines As String() = IO.File.ReadAllLines(path)
            For i As Integer = 0 To lines.Length - 1
                ' Each non-blank line names one shape; surrounding spaces are trimmed and blank
                ' lines are skipped.
                Dim name As String = lines(i).Trim()
                If name = "" Then Continue For
                ' A shape type is found by appending "Class" to the name and searching the
                ' assembly that declares Shape for a subclass of Shape, so "Line" yields
                ' LineShapeClass while "LineShapeClass" itself matches nothing.
                Dim type As Type = Array.Find(GetType(Shape).Assembly.GetTypes(),
                    Function(t) t.Name = name & "Class" AndAlso t.IsSubclassOf(GetType(Shape)))
                If type Is Nothing Then
                    Console.Error.WriteLine("{0}, line {1}: {2} is no shape type", path, i + 1, name)
                    ' Any unknown name stops the whole program with exit code 1 before the add-in
                    ' is loaded.
                    Environment.Exit(1)
                End If
                drawing.Shapes.Add(CType(Activator.CreateInstance(type), Shape))
            Next
            doc.Drawings.Add(drawing)
        Next

        Dim addIn As New RootProCADApplication() With {.ActiveDocument = doc}
        addIn.Load()
        Dim manager As CommandManager = addIn.CommandManager
        ' The names are read once and numbered from 1 on screen, so the number typed at the prompt
        ' maps to macros(number - 1).
        Dim macros As String() = manager.MacroNames
        For i As Integer = 0 To macros.Length - 1
            Console.WriteLine("{0}: {1}", i + 1, macros(i))
        Next
        Do
            Console.Write("Macro number (empty to quit): ")
            Dim answer As String = Console.ReadLine()
            ' A blank line, or Nothing at the end of redirected input, ends the loop and unloads
            ' the add-in.
            If String.IsNullOrWhiteSpace(answer) Then Exit Do
            Dim number As Integer
            If Integer.TryParse(answer, number) AndAlso number >= 1 AndAlso number <= macros.Length Then
                manager.RunMacro(macros(number - 1))
                ' AnswerCommand does nothing when the macro did not start a command, because its
                ' loop tests RunningCommand first.
                AnswerCommand(manager, doc)
            Else
                Console.WriteLine("No macro {0}.", answer)
            End If
        Loop
        addIn.Unload()
        ' MacroNames is read again after Unload, so the number printed is whatever the add-in left
        ' registered.
        Console.WriteLine("Add-in unloaded: {0} macros registered.", manager.MacroNames.Length)
    End Sub

    ''' <summary>Asks for each parameter of the running command, as the command bar would, until it ends.</summary>
    Private Sub AnswerCommand(ByVal manager As CommandManager, ByVal doc As Document)
        Do While manager.RunningCommand IsNot Nothing
            For Each group As CommandParameterGroup In manager.RunningCommand.ParameterGroups
                ' Each CommandParameterGroup is built holding exactly one item, so Items(0) is
                ' that group's parameter.
                Dim item As Command.ParameterItem = group.Items(0)
                Console.WriteLine(group.Name)
                If TypeOf item Is ListParameterItem Then
                    Dim list As ListParameterItem = CType(item, ListParameterItem)
                    For i As Integer = 0 To list.Items.Length - 1
                        Console.WriteLine("  {0}: {1}{2}", i, list.Items(i), If(i = list.SelectedIndex, " (selected)", ""))
                    Next
                    Console.Write("Entry number (empty keeps it): ")
                    Dim index As Integer
                    ' Entries are numbered from 0 here, unlike macros; empty, non-numeric or
                    ' out-of-range input leaves SelectedIndex unchanged.
                    If Integer.TryParse(Console.ReadLine(), index) AndAlso index >= 0 AndAlso index < list.Items.Length Then
                        list.SelectedIndex = index
                    End If
                Else
                    ' Shapes from every drawing go into one list numbered from 1 in drawing order,
                    ' so with two shapes in drawing 1 the first shape of drawing 2 is number 3.
                    Dim shapes As New List(Of Shape)
                    For d As Integer = 0 To doc.Drawings.Count - 1
                        For Each shape As Shape In doc.Drawings(d).Shapes
                            shapes.Add(shape)
                            Console.WriteLine("  {0}: drawing {1}, {2}", shapes.Count, d + 1,
                                              shape.GetType().Name.Replace("Class", ""))
                        Next
                    Next
                    Console.Write("Shape numbers to select, separated by spaces: ")
                    Dim selection As SelectedShapeCollection = CType(item, ShapeGroupParameterItem).SelectedShapes
                    ' The old selection is cleared first, so the answer replaces it rather than
                    ' adding to it.
                    selection.Clear()
                    ' Nothing from ReadLine counts as an empty answer, and numbers outside 1 to
                    ' shapes.Count are silently ignored.
                    For Each word As String In (If(Console.ReadLine(), "")).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim number As Integer
                        If Integer.TryParse(word, number) AndAlso number >= 1 AndAlso number <= shapes.Count Then
                            selection.Add(New SelectedShape(shapes(number - 1)))
                        End If
                    Next
                End If
                ' This raises the command's ParameterChanged event; if the handler sets
                ' EndCommand, RunningCommand becomes Nothing.
                manager.ChangeParameter(item.ID)
                ' Leaving at once keeps the remaining groups from being asked, since a further
                ' ChangeParameter call would run against a RunningCommand of Nothing.
                If manager.RunningCommand Is Nothing Then Exit Do
            Next
        Loop
    End Sub

End Module
