' The add-in registers two macros in the CAD host that count shapes by type. One macro starts an
' interactive command that waits for a shape selection. The other walks every shape in every
' drawing of the active document. Both paths reset the shared counters and pass each shape to
' CountupShape. They then hand an output mode (0 = file, 1 = clipboard) to OutShapeCount, which
' builds one "type, separator, count" line per counter through GetShapeCountText. Startup must
' register the macros and the command before either can run, and Shutdown removes them by the same
' delegates and registration name.
Imports System
Imports System.IO
Imports System.Windows.Forms

Imports RootPro.RootProCAD
Imports RootPro.RootProCAD.Command

''' <summary>
''' Entry point the host instantiates; its overridden lifecycle hooks raise Startup and Shutdown,
''' and the Handles clauses further down turn those events into command registration and removal.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Applications.ProgrammingModel.dll", "9.0.0.0")> _
<CLSCompliantAttribute(False)> _
Public NotInheritable Class RootProCADApplication
    Inherits RootPro.RootProCAD.ApplicationEntryPoint

    ''' <summary>
    ''' Raised from FinishInitialization after base initialization and OnStartup;
    ''' RootProCADApplication_Startup subscribes via Handles Me.Startup.
    ''' </summary>
    Public Event Startup As System.EventHandler
    Public Event Shutdown As System.EventHandler

    ''' <summary>
    ''' Empty hook that runs just before the Startup event is raised; code placed here runs ahead of
    ''' any Startup handler.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub OnStartup()
    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Protected Overrides Sub FinishInitialization()
        ' Base initialization runs first, so Startup handlers see a fully initialized entry point
        ' when they use CommandManager.
        MyBase.FinishInitialization()
        OnStartup()
        RaiseEvent Startup(Me, EventArgs.Empty)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub OnShutdown()
        ' The event is raised before the base shutdown, so the handler can still remove its macros
        ' and command while the base is live.
        RaiseEvent Shutdown(Me, EventArgs.Empty)
        MyBase.OnShutdown()
    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Protected Overrides ReadOnly Property PrimaryCookie() As String
        Get
            ' Constant string handed back to the base class; it does not depend on instance state.
            Return "RootProCADApplication"
        End Get
    End Property

    ''' <summary>
    ''' commandName1 is used twice: as the macro name and as the display name given to the
    ''' registered command.
    ''' </summary>
    Private commandName1 As String = "選択図形の数"
    Private commandName2 As String = "図面データ中の図形の数"
    ''' <summary>
    ''' Registration key shared by AddCommand, ExecuteCommand and RemoveCommand; all three calls
    ''' must use the same value.
    ''' </summary>
    Private commandRegisterName As String = "ShapeCounterCS"
    ''' <summary>
    ''' The IDs passed to ParameterGroups.Add. command_ParameterChanged compares e.ParameterID
    ''' against them, so the two must stay distinct and match the Add calls.
    ''' </summary>
    Private modeParamId As Integer = 0
    Private shapeParamId As Integer = 1

    '図形の数を保持する変数の定義
    ' Counters are Long fields shared by both commands. They are valid only between
    ' ClearShapeCount and OutShapeCount of one run.
    Private pointMarkerShapeCount As Long = 0
    ''' <summary>
    ''' Each counter is tied to one class name in CountupShape, one reset in ClearShapeCount and one
    ''' output line in GetShapeCountText; adding a shape type needs all four places.
    ''' </summary>
    Private lineShapeCount As Long = 0
    Private polylineShapeCount As Long = 0
    Private circleShapeCount As Long = 0
    Private arcShapeCount As Long = 0
    Private ellipseShapeCount As Long = 0
    Private ellipseArcShapeCount As Long = 0
    Private infiniteLineShapeCount As Long = 0
    Private halfInfiniteLineShapeCount As Long = 0
    Private bSplineCurveShapeCount As Long = 0
    Private textShapeCount As Long = 0
    Private leadShapeCount As Long = 0
    Private balloonShapeCount As Long = 0
    Private linearDimensionShapeCount As Long = 0
    Private parallelDimensionShapeCount As Long = 0
    Private radiusDimensionShapeCount As Long = 0
    Private diameterDimensionShapeCount As Long = 0
    Private angularDimensionShapeCount As Long = 0
    Private arcDimensionShapeCount As Long = 0
    Private toleranceShapeCount As Long = 0
    Private hatchShapeCount As Long = 0
    Private imageShapeCount As Long = 0
    Private oleObjectShapeCount As Long = 0
    Private drawGroupShapeCount As Long = 0
    Private drawComponentShapeCount As Long = 0

    ''' <summary>
    ''' スタートアップ処理
    ''' </summary>
    Private Sub RootProCADApplication_Startup( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles Me.Startup

        '定型処理
        Dim macro1 As New MacroCommandCallback(AddressOf MacroCommand1)
        ' Binds the macro name to MacroCommand1; Shutdown later removes it by the same method
        ' address, not by name.
        CommandManager.AddMacroCommand(commandName1, macro1)
        Dim macro2 As New MacroCommandCallback(AddressOf MacroCommand2)
        CommandManager.AddMacroCommand(commandName2, macro2)

        'コマンドの登録
        Dim com As Command = CommandManager.AddCommand(commandRegisterName)
        'コマンド名の前につく名称を変更する。
        com.Name = commandName1
        'パラメータ
        With com.ParameterGroups
            '選択モード
            Dim group0 As CommandParameterGroup = .Add( _
                    ParameterItemType.ListParameterItem, modeParamId, "出力先")
            ' Adding a group of type ListParameterItem creates its first item; the cast assumes
            ' Items(0) is that list item.
            Dim item0 As ListParameterItem = _
                CType(group0.Items(0), ListParameterItem)
            ' The list index becomes the output mode: 0 writes a file and 1 copies to the
            ' clipboard. Reordering these strings changes which output OutShapeCount performs.
            item0.Items = New String() {"ファイル", "クリップボード"}
            item0.SelectedIndex = 0 'デフォルト:"ファイル"

            '選択された図形
            .Add(ParameterItemType.ShapeGroupParameterItem, shapeParamId, "図形")
        End With

        'コマンドの操作時に呼ばれるイベントの定義
        AddHandler com.ParameterChanged, _
                AddressOf command_ParameterChanged
    End Sub

    ''' <summary>
    ''' シャットダウン処理
    ''' </summary>
    Private Sub RootProCADApplication_Shutdown( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles Me.Shutdown

        '定型処理
        CommandManager.RemoveMacroCommand(AddressOf MacroCommand1)
        ' Removal mirrors registration: both macros by delegate, then the command by its
        ' registration name.
        CommandManager.RemoveMacroCommand(AddressOf MacroCommand2)
        ' Uses commandRegisterName, not the display name commandName1 assigned at startup.
        CommandManager.RemoveCommand(commandRegisterName)
    End Sub

    ''' <summary>
    ''' コマンド実行処理
    ''' </summary>
    Private Sub MacroCommand1()
        ' Only starts the command; counting happens later in command_ParameterChanged, once the
        ' user supplies shapes for the shape parameter.
        CommandManager.ExecuteCommand(commandRegisterName)
    End Sub

    ''' <summary>
    ''' コマンド実行処理
    ''' </summary>
    Private Sub MacroCommand2()
        ' Whole-document count; unlike the selection path, the output mode comes from a message
        ' box, not a command parameter.
        AllShapeCount()
    End Sub

    ''===================================================================================
    ''=== 選択図形の図形数を求める処理 =================================================
    ''===================================================================================
    Private Sub command_ParameterChanged( _
        ByVal sender As Object, ByVal e As CommandParameterChangedEventArgs)

        'コマンドの取得
        Dim com As Command = CType(sender, Command)

        'イベントの発生したパラメータ項目を取得する
        Dim paramID As Integer = e.ParameterID
        ' Any parameter change reaches this handler. Only the shape parameter triggers counting; a
        ' change to the output-mode list falls through and leaves the command running.
        Dim param As ParameterItem = com.GetParameterItemByID(paramID)

        '図形が選択された時の処理
        If paramID = shapeParamId AndAlso _
            param.ParameterType = ParameterItemType.ShapeGroupParameterItem Then

            ' Shows a wait cursor while a possibly long selection is counted and written.
            Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            '図形の数の初期化
            ClearShapeCount()

            Dim itemShape As ShapeGroupParameterItem = _
                CType(param, ShapeGroupParameterItem)
            ' Each selected entry wraps its shape, so the loop passes tempSels(j).Shape rather
            ' than the entry itself; an empty selection leaves every counter at zero.
            Dim tempSels As SelectedShapeCollection = itemShape.SelectedShapes
            Dim max As Integer = tempSels.Count
            For j As Integer = 0 To max - 1
                CountupShape(tempSels(j).Shape)
            Next j

            '結果の出力モードを取得する
            Dim mode As Integer = 0
            ' Reads the current list choice. If the parameter is not a list, mode stays 0 and
            ' output goes to a file.
            Dim paramMode As Command.ParameterItem = com.GetParameterItemByID(modeParamId)
            If paramMode.ParameterType = _
                            ParameterItemType.ListParameterItem Then
                Dim item As ListParameterItem = CType(paramMode, ListParameterItem)
                mode = item.SelectedIndex
            End If

            '結果の出力処理
            OutShapeCount(mode)

            ' The command is ended after one count; by this point the output has already been
            ' written or cancelled in OutShapeCount.
            e.CommandState = CommandState.EndCommand
        End If

    End Sub

    ''' <summary>
    ''' 全体の図形数を求める処理
    ''' </summary>
    Private Sub AllShapeCount()

        '図形の数の初期化
        ClearShapeCount()

        'ファイル保存か、クリップボードへのコピーかを選択する。
        Dim result As System.Windows.Forms.DialogResult

        ' Defaults to file output. Yes maps to 0 (file), No maps to 1 (clipboard), and Cancel or
        ' closing the box exits. The counters are already cleared on that exit, but nothing is
        ' counted or written.
        Dim mode As Integer = 0
        Dim message As String = "現在の図面にある図形の数をファイルに出力します。" + _
            vbLf + _
            "「はい」をクリックするとファイルに保存します。" + _
            vbLf + _
            "「いいえ」をクリックするとクリップボードに出力します。"
        result = MessageBox.Show(message, "RootPro CAD API Sample", _
                MessageBoxButtons.YesNoCancel, MessageBoxIcon.Asterisk, _
                MessageBoxDefaultButton.Button1)
        If (result = DialogResult.Yes) Then
            mode = 0
        ElseIf (result = DialogResult.No) Then
            mode = 1
        Else
            Exit Sub
        End If

        ' The wait cursor is set only after the user answers the message box, so it covers the
        ' scan and the output step.
        Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ' Every drawing in the active document is scanned, so the totals span the whole document,
        ' not just the current drawing.
        Dim doc As Document = Me.ActiveDocument
        Dim drawings As DrawingCollection = doc.Drawings
        Dim max As Integer = drawings.Count
        For i As Integer = 0 To max - 1
            Dim draw As Drawing = drawings(i)

            Dim shape As Shape = Nothing
            ' The loop relies on GetNextShape treating Nothing as the start of the sequence and
            ' returning Nothing after the last shape.
            shape = draw.Shapes.GetNextShape(shape)
            While shape IsNot Nothing
                CountupShape(shape)

                ' Advances from the shape just counted; counting happens before the call, so the
                ' first shape is included.
                shape = draw.Shapes.GetNextShape(shape)
            End While
        Next i

        '結果の出力
        OutShapeCount(mode)
    End Sub

    ''' <summary>
    ''' 図形数の結果出力処理
    ''' </summary>
    Private Sub OutShapeCount(ByVal mode As Integer)

        ' Files get commas; clipboard text gets tabs so a spreadsheet paste splits into columns.
        ' With 3 lines, mode 0 gives "LineShape,3" and mode 1 gives "LineShape", a tab, then "3".
        Dim separator As String
        If mode = 0 Then
            separator = ","
        Else
            separator = vbTab
        End If

        '結果の図形数の取得
        Dim textShapeResult As String = GetShapeCountText(separator)

        ' Mode values other than 0 or 1 build the text but write nothing.
        If mode = 0 Then
            'ファイル出力の場合は、ファイルダイアログを表示し、必要な処理をする
            Dim filename As String
            Dim dlg As New System.Windows.Forms.SaveFileDialog

            ' The save dialog starts in the user's Personal (Documents) folder with a .txt filter.
            dlg.InitialDirectory = Environment.GetFolderPath( _
                                         Environment.SpecialFolder.Personal)
            '初期表示されるファイル名
            dlg.FileName = "RcShapeCount"
            '[ファイルの種類]に表示される選択肢を指定する
            dlg.Filter = _
                "Text ファイル|*.txt"
            ' ダイアログを表示する
            If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
                ' Cancelling disposes the dialog and returns without writing, so the counted
                ' results are discarded.
                dlg.Dispose()
                Exit Sub
            End If
            filename = dlg.FileName
            ' The path is copied out before Dispose, so the dialog is no longer needed for the
            ' write.
            dlg.Dispose()

            'ファイル保存
            Dim Writer As New System.IO.StreamWriter(filename)
            ' StreamWriter(path) replaces any existing file. Closing the synchronized wrapper also
            ' closes the underlying writer.
            Dim lockWriter As TextWriter = System.IO.TextWriter.Synchronized(Writer)
            lockWriter.Write(textShapeResult)
            lockWriter.Flush()
            lockWriter.Close()
        ElseIf mode = 1 Then
            'クリップボードにデータを保存する
            Clipboard.SetDataObject(textShapeResult, True)

            '（補足）
            '「エクセル」や「ワード」の場合は、以下のように入力し、貼り付けを行う
            'ファイルからテキストファイルを読み込む場合は、データ-テキストファイルの取り込み
            '①カーソルが置かれているセルに貼り付け -- [セルの貼り付け]
            '②改行フラグの後のセルに貼り付け -- [自由貼り付け] で、貼り付けます（xls）。
            'をする

            MessageBox.Show( _
                "クリップボードに図形の数を出力しました。" + vbLf + _
                "結果は「エクセル」や「メモ帳」で [貼り付け] をすると確認できます。")

        End If
    End Sub

    ''' <summary>
    ''' 図形数を求める値のクリア
    ''' </summary>
    Private Sub ClearShapeCount()

        ' Must run before each counting pass because the counters are instance fields; without it
        ' a second run would add to the previous totals.
        pointMarkerShapeCount = 0
        lineShapeCount = 0
        polylineShapeCount = 0
        circleShapeCount = 0
        arcShapeCount = 0
        ellipseShapeCount = 0
        ellipseArcShapeCount = 0
        infiniteLineShapeCount = 0
        halfInfiniteLineShapeCount = 0
        bSplineCurveShapeCount = 0
        textShapeCount = 0
        leadShapeCount = 0
        balloonShapeCount = 0
        linearDimensionShapeCount = 0
        parallelDimensionShapeCount = 0
        radiusDimensionShapeCount = 0
        diameterDimensionShapeCount = 0
        angularDimensionShapeCount = 0
        arcDimensionShapeCount = 0
        toleranceShapeCount = 0
        hatchShapeCount = 0
        imageShapeCount = 0
        oleObjectShapeCount = 0
        drawGroupShapeCount = 0
        drawComponentShapeCount = 0

    End Sub


    ''' <summary>
    ''' 図形数を求める処理
    ''' </summary>
    ''' <param name="shape">対象図形</param>
    Private Sub CountupShape(ByVal shape As Shape)
        '図形数を求める
        If shape.GetType().Name = "PointMarkerShapeClass" Then
            ' Matching compares the runtime class name as an exact string, so a shape whose class
            ' has any other name is silently not counted. Shape must not be Nothing, since GetType
            ' is called on it.
            pointMarkerShapeCount = pointMarkerShapeCount + 1
        ElseIf shape.GetType().Name = "LineShapeClass" Then
            lineShapeCount = lineShapeCount + 1
        ElseIf shape.GetType().Name = "PolylineShapeClass" Then
            polylineShapeCount = polylineShapeCount + 1
        ElseIf shape.GetType().Name = "CircleShapeClass" Then
            circleShapeCount = circleShapeCount + 1
        ElseIf shape.GetType().Name = "ArcShapeClass" Then
            arcShapeCount = arcShapeCount + 1
        ElseIf shape.GetType().Name = "EllipseShapeClass" Then
            ellipseShapeCount = ellipseShapeCount + 1
        ElseIf shape.GetType().Name = "EllipseArcShapeClass" Then
            ellipseArcShapeCount = ellipseArcShapeCount + 1
        ElseIf shape.GetType().Name = "InfiniteLineShapeClass" Then
            infiniteLineShapeCount = infiniteLineShapeCount + 1
        ElseIf shape.GetType().Name = "HalfInfiniteLineShapeClass" Then
            halfInfiniteLineShapeCount = halfInfiniteLineShapeCount + 1
        ElseIf shape.GetType().Name = "BSplineCurveShapeClass" Then
            bSplineCurveShapeCount = bSplineCurveShapeCount + 1
        ElseIf shape.GetType().Name = "TextShapeClass" Then
            textShapeCount = textShapeCount + 1
        ElseIf shape.GetType().Name = "LeadShapeClass" Then
            leadShapeCount = leadShapeCount + 1
        ElseIf shape.GetType().Name = "BalloonShapeClass" Then
            balloonShapeCount = balloonShapeCount + 1
        ElseIf shape.GetType().Name = "LinearDimensionShapeClass" Then
            linearDimensionShapeCount = linearDimensionShapeCount + 1
        ElseIf shape.GetType().Name = "ParallelDimensionShapeClass" Then
            parallelDimensionShapeCount = parallelDimensionShapeCount + 1
        ElseIf shape.GetType().Name = "RadiusDimensionShapeClass" Then
            radiusDimensionShapeCount = radiusDimensionShapeCount + 1
        ElseIf shape.GetType().Name = "DiameterDimensionShapeClass" Then
            diameterDimensionShapeCount = diameterDimensionShapeCount + 1
        ElseIf shape.GetType().Name = "AngularDimensionShapeClass" Then
            angularDimensionShapeCount = angularDimensionShapeCount + 1
        ElseIf shape.GetType().Name = "ArcDimensionShapeClass" Then
            arcDimensionShapeCount = arcDimensionShapeCount + 1
        ElseIf shape.GetType().Name = "ToleranceShapeClass" Then
            toleranceShapeCount = toleranceShapeCount + 1
        ElseIf shape.GetType().Name = "HatchShapeClass" Then
            hatchShapeCount = hatchShapeCount + 1
        ElseIf shape.GetType().Name = "ImageShapeClass" Then
            imageShapeCount = imageShapeCount + 1
        ElseIf shape.GetType().Name = "OleObjectShapeClass" Then
            oleObjectShapeCount = oleObjectShapeCount + 1
        ElseIf shape.GetType().Name = "DrawGroupShapeClass" Then
            drawGroupShapeCount = drawGroupShapeCount + 1
        ElseIf shape.GetType().Name = "DrawComponentShapeClass" Then
            ' A group or component is counted once here; this method does not look at the shapes
            ' inside it.
            drawComponentShapeCount = drawComponentShapeCount + 1
        End If
    End Sub


    ''' <summary>
    '''図形数を求めたリストを出力する
    ''' </summary>
    '''<param name="separatorText">区切り文字</param>
    Private Function GetShapeCountText( _
                ByVal separatorText As String) As String
        ' Every line ends with CRLF in both modes; only the separator between name and count
        ' differs.
        Dim message As String
        Dim add As String

        message = ""
        add = vbCrLf

        ' Each line is the class name without its "Class" suffix, then the separator, then the
        ' count. With separator "," and two point markers, this line is "PointMarkerShape,2"
        ' followed by CRLF.
        message = message & _
            String.Format("PointMarkerShape{0}{1}{2}", _
                separatorText, pointMarkerShapeCount, add)
        ' All 25 types are written in a fixed order, including those with a count of zero, so
        ' output from different runs lines up row by row.
        message = message & _
            String.Format("LineShape{0}{1}{2}", _
                separatorText, lineShapeCount, add)
        message = message & _
            String.Format("PolylineShape{0}{1}{2}", _
                separatorText, polylineShapeCount, add)
        message = message & _
            String.Format("CircleShape{0}{1}{2}", _
                separatorText, circleShapeCount, add)
        message = message & _
            String.Format("ArcShape{0}{1}{2}", _
                separatorText, arcShapeCount, add)
        message = message & _
            String.Format("EllipseShape{0}{1}{2}", _
                separatorText, ellipseShapeCount, add)
        message = message & _
            String.Format("EllipseArcShape{0}{1}{2}", _
                separatorText, ellipseArcShapeCount, add)
        message = message & _
            String.Format("InfiniteLineShape{0}{1}{2}", _
                separatorText, infiniteLineShapeCount, add)
        message = message & _
            String.Format("HalfInfiniteLineShape{0}{1}{2}", _
                separatorText, halfInfiniteLineShapeCount, add)
        message = message & _
            String.Format("BSplineCurveShape{0}{1}{2}", _
                separatorText, bSplineCurveShapeCount, add)
        message = message & _
            String.Format("TextShape{0}{1}{2}", _
                separatorText, textShapeCount, add)
        message = message & _
            String.Format("LeadShape{0}{1}{2}", _
                separatorText, leadShapeCount, add)
        message = message & _
            String.Format("BalloonShape{0}{1}{2}", _
                separatorText, balloonShapeCount, add)
        message = message & _
            String.Format("LinearDimensionShape{0}{1}{2}", _
                separatorText, linearDimensionShapeCount, add)
        message = message & _
            String.Format("ParallelDimensionShape{0}{1}{2}", _
                separatorText, parallelDimensionShapeCount, add)
        message = message & _
            String.Format("RadiusDimensionShape{0}{1}{2}", _
                separatorText, radiusDimensionShapeCount, add)
        message = message & _
            String.Format("DiameterDimensionShape{0}{1}{2}", _
                separatorText, diameterDimensionShapeCount, add)
        message = message & _
            String.Format("AngularDimensionShape{0}{1}{2}", _
                separatorText, angularDimensionShapeCount, add)
        message = message & _
            String.Format("ArcDimensionShape{0}{1}{2}", _
                separatorText, arcDimensionShapeCount, add)
        message = message & _
            String.Format("ToleranceShape{0}{1}{2}", _
                separatorText, toleranceShapeCount, add)
        message = message & _
            String.Format("HatchShape{0}{1}{2}", _
                separatorText, hatchShapeCount, add)
        message = message & _
            String.Format("ImageShape{0}{1}{2}", _
                separatorText, imageShapeCount, add)
        message = message & _
            String.Format("OleObjectShape{0}{1}{2}", _
                separatorText, oleObjectShapeCount, add)
        message = message & _
            String.Format("DrawGroupShape{0}{1}{2}", _
                separatorText, drawGroupShapeCount, add)
        ' The last line also ends in CRLF, so the text ends with a line break.
        message = message & _
            String.Format("DrawComponentShape{0}{1}{2}", _
                separatorText, drawComponentShapeCount, add)

        ' The text is built by repeated concatenation; with 25 short lines, its size does not
        ' depend on how many shapes were counted.
        Return message
    End Function


End Class
