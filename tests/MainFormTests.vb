Imports System.IO
Imports System.Reflection

' Mono's Windows Forms must not hold forms on two threads at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the real windows as a user does. The combo boxes are, in panel order, the edge's start
''' and end, then Partenza and Destinazione; the list boxes are the edges, then the steps.
''' </summary>
Public Class MainFormTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from a freshly created
    ''' MainForm and disposes it afterwards.
    ''' </summary>
    Private ReadOnly form As New MainForm()
    ''' <summary>
    ''' Answers the next modal box; disposed with the test, so it never reaches another one.
    ''' </summary>
    Private answer As Timer
    Private ReadOnly nl As String = Environment.NewLine

    Public Sub New()
        form.Show()
    End Sub

    ''' <summary>
    ''' The timer is disposed first so a pending Tick cannot go looking for a modal box once this
    ''' test's form is gone.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        answer?.Dispose()
        form.Dispose()
    End Sub

    ''' <summary>
    ''' Walks the control tree depth first, adding each control before its children and siblings in
    ''' Controls order. Index lookups such as Combo(index) and the ListBox(0)/(1) picks depend on
    ''' this order. Returns an empty list when nothing matches.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(root As Control) As List(Of T)
        Dim found As New List(Of T)()
        For Each c As Control In root.Controls
            If TypeOf c Is T Then found.Add(DirectCast(c, T))
            found.AddRange(Find(Of T)(c))
        Next
        Return found
    End Function

    Private Shared Sub Press(root As Control, text As String)
        ' Single throws when no button, or more than one, carries this text, so button captions
        ' must be unique under root.
        Find(Of Button)(root).Single(Function(b) b.Text = text).PerformClick()
    End Sub

    Private Shared Function Items(c As Control) As String()
        ' CallByName reads Items late bound, so one helper serves both ComboBox and ListBox.
        ' Cast(Of String) throws if any item is not a String.
        Return DirectCast(CallByName(c, "Items", CallType.Get), IEnumerable).Cast(Of String)().ToArray()
    End Function

    ''' <summary>
    ''' Checks the example graph: every combo lists A to F, there are 9 edges, Partenza is A and
    ''' Destinazione is E.
    ''' </summary>
    Private Shared Sub AssertExample(root As Control)
        Dim combos As List(Of ComboBox) = Find(Of ComboBox)(root)
        Assert.All(combos, Sub(c) Assert.Equal({"A", "B", "C", "D", "E", "F"}, Items(c)))
        Assert.Equal(9, Items(Find(Of ListBox)(root)(0)).Length)
        Assert.Equal("A", combos(2).SelectedItem)
        Assert.Equal("E", combos(3).SelectedItem)
    End Sub

    Private Function Combo(index As Integer) As ComboBox
        ' Index 0 and 1 are the edge's start and end, 2 is Partenza and 3 is Destinazione.
        Return Find(Of ComboBox)(form)(index)
    End Function

    Private Function Edges() As String()
        Return Items(Find(Of ListBox)(form)(0))
    End Function

    ''' <summary>
    ''' The result is the label right after the CALCOLA DIJKSTRA button.
    ''' </summary>
    Private Function Result() As String
        Dim calculate As Button = Find(Of Button)(form).Single(Function(b) b.Text = "CALCOLA DIJKSTRA")
        ' GetChildIndex gives the button's place in its parent's Controls, and the control at the
        ' next index is taken as the result label.
        Return calculate.Parent.Controls(calculate.Parent.Controls.GetChildIndex(calculate) + 1).Text
    End Function

    Private Function Surface() As GraphSurface
        Return Find(Of GraphSurface)(form).Single()
    End Function

    ''' <summary>
    ''' A left click through the surface's own MouseClick event, at a fraction of its size.
    ''' </summary>
    Private Sub ClickAt(x As Single, y As Single)
        ' Fractions scale to pixels, so 0.5 on a 600-pixel-wide surface gives x = 300.
        Dim args As New MouseEventArgs(MouseButtons.Left, 1, CInt(x * Surface().Width), CInt(y * Surface().Height), 0)
        ' OnMouseClick is protected, so reflection calls it to raise MouseClick without real mouse
        ' input.
        GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Surface(), {args})
    End Sub

    ''' <summary>
    ''' Hands the next modal box to handle, and closes it if handle fails, so no box is left open.
    ''' </summary>
    Private Sub OnModal(handle As Action(Of Form))
        ' Only one answer is pending at a time; arming a new one drops the previous one.
        answer?.Dispose()
        Dim timer As New Timer() With {.Interval = 100}
        answer = timer
        AddHandler timer.Tick, Sub()
                                    ' Tick is polled every 100 ms and keeps firing while
                                    ' ShowDialog's modal loop runs, which is how the box is found
                                    ' while Press is still blocked.
                                    Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                                    If box Is Nothing Then Exit Sub
                                    ' Stopping first makes each OnModal call handle exactly one
                                    ' box.
                                    timer.Stop()
                                    Try
                                        handle(box)
                                    Catch
                                        ' The exception is swallowed; closing the box lets the
                                        ' blocked Press return, so the test fails on its own
                                        ' asserts instead of hanging.
                                        box.Close()
                                    End Try
                                End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' Mono's message box paints its text, which it keeps in this field.
    ''' </summary>
    Private Sub OnMessage(read As Action(Of String, String))
        OnModal(Sub(box)
                    ' The caption comes from box.Text and the body from the private field. If the
                    ' field is missing, GetField returns Nothing, the call throws and OnModal
                    ' closes the box.
                    read(box.Text, CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                    box.Close()
                End Sub)
    End Sub

    <Fact>
    Public Sub StartShowsTheSplashForThreeSecondsThenTheExample()
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Dim splashSeen As Boolean
        Dim opened As TimeSpan
        Dim example As Exception = Nothing
        ' Polls while the real entry point runs both message loops on this thread.
        Dim watch As New Timer() With {.Interval = 100}
        AddHandler watch.Tick, Sub()
                                   ' The splash counts as seen once any tick finds it showing its
                                   ' title label.
                                   splashSeen = splashSeen OrElse Application.OpenForms.OfType(Of SplashForm)().Any(Function(s) Find(Of Label)(s).Any(Function(l) l.Text = "DIJKSTRA PATHFINDER"))
                                   ' Any MainForm other than this test's own is the one Main
                                   ' opened.
                                   Dim main As MainForm = Application.OpenForms.OfType(Of MainForm)().FirstOrDefault(Function(m) m IsNot form)
                                   If main IsNot Nothing Then
                                       opened = clock.Elapsed
                                       ' Record.Exception keeps an assert failure out of the Tick
                                       ' handler so it is checked after Main returns.
                                       example = Record.Exception(Sub() AssertExample(main))
                                       ' Closing it ends the second Application.Run and lets Main
                                       ' return.
                                       main.Close()
                                   ElseIf clock.Elapsed.TotalSeconds > 10 Then
                                       ' After 10 seconds with no main window the splash is
                                       ' closed, so Main cannot hang the run.
                                       Application.OpenForms.OfType(Of SplashForm)().FirstOrDefault()?.Close()
                                   End If
                               End Sub
        watch.Start()
        Try
            ' Blocks until both message loops have ended.
            GetType(MainForm).Assembly.EntryPoint.Invoke(Nothing, Nothing)
        Finally
            watch.Dispose()
        End Try
        Assert.True(splashSeen)
        ' The window around three seconds allows for the 100 ms polling and a slow machine.
        Assert.InRange(opened.TotalSeconds, 2.9, 8.0)
        Assert.Null(example)
    End Sub

    <Fact>
    Public Sub ClickOnAFreeSpotAddsTheNextNodeButNotNextToANode()
        ClickAt(0.5F, 0.9F)
        ' The first click lands on a free spot and adds G; the second lands next to a node and
        ' adds nothing, leaving seven names.
        ClickAt(0.17F, 0.26F)
        Assert.All(Find(Of ComboBox)(form), Sub(c) Assert.Equal({"A", "B", "C", "D", "E", "F", "G"}, Items(c)))
    End Sub

    <Fact>
    Public Sub AddNodeButtonShowsTheHint()
        Press(form, "Aggiungi nodo (clic sul disegno)")
        Assert.Contains(Find(Of Label)(form), Function(l) l.Text = "Fai clic su un punto libero del disegno per aggiungere un nodo.")
    End Sub

    <Fact>
    Public Sub RemoveLastNodeDropsItsEdges()
        Press(form, "Elimina ultimo nodo")
        Assert.Equal({"A", "B", "C", "D", "E"}, Items(Combo(0)))
        ' Removing F leaves 7 of the 9 edges, so both edges touching F go with it.
        Assert.Equal({"A → B : 4", "A → C : 2", "B → C : 1", "B → D : 5", "C → D : 8", "C → E : 10", "D → E : 2"}, Edges())
    End Sub

    <Fact>
    Public Sub AddEdgeAddsThenUpdatesAndRefusesOneNode()
        Dim weight As NumericUpDown = Find(Of NumericUpDown)(form).Single()
        Combo(0).SelectedItem = "A"
        Combo(1).SelectedItem = "D"
        weight.Value = 7
        Press(form, "Aggiungi / aggiorna arco")
        Assert.Equal("A → D : 7", Edges().Last())
        weight.Value = 3
        ' Same pair again: the weight is replaced in place, so the count stays at 9 + 1 = 10.
        Press(form, "Aggiungi / aggiorna arco")
        Assert.Equal(10, Edges().Length)
        Assert.Equal("A → D : 3", Edges().Last())

        Dim message As String = Nothing
        ' Armed before Press, because Press blocks while the message box is open.
        OnMessage(Sub(caption, text) message = text)
        Combo(1).SelectedItem = "A"
        Press(form, "Aggiungi / aggiorna arco")
        Assert.Equal("Seleziona due nodi diversi.", message)
        Assert.Equal(10, Edges().Length)
    End Sub

    <Fact>
    Public Sub RemoveEdgeRemovesTheSelectedOne()
        ' Index 1 is "A → C : 2" in the example's edge order.
        Find(Of ListBox)(form)(0).SelectedIndex = 1
        Press(form, "Elimina arco selezionato")
        Assert.Equal(8, Edges().Length)
        Assert.DoesNotContain("A → C : 2", Edges())
    End Sub

    <Fact>
    Public Sub DirectedGraphFollowsEdgesOneWay()
        Press(form, "CALCOLA DIJKSTRA")
        ' Undirected, the best route is A → C → B → D → E at 2 + 1 + 5 + 2 = 10.
        Assert.StartsWith("Costo minimo: 10" & nl, Result())
        Find(Of CheckBox)(form).Single().Checked = True
        Press(form, "CALCOLA DIJKSTRA")
        ' Directed, the edge B → C cannot be walked backwards, so the route becomes A → B → D → E
        ' at 4 + 5 + 2 = 11.
        Assert.Equal("Costo minimo: 11" & nl & "Percorso: A → B → D → E", Result())
    End Sub

    <Fact>
    Public Sub CalculateGivesCostPathAndStepsOrNoRoute()
        Press(form, "CALCOLA DIJKSTRA")
        Assert.Equal("Costo minimo: 10" & nl & "Percorso: A → C → B → D → E", Result())
        Assert.Equal("Visita A (d=0)", Items(Find(Of ListBox)(form)(1))(0))
        ' The new node G has no edges, so choosing it as destination leaves no route.
        ClickAt(0.5F, 0.9F)
        Combo(3).SelectedItem = "G"
        Press(form, "CALCOLA DIJKSTRA")
        Assert.Equal("Nessun percorso raggiungibile.", Result())
    End Sub

    <Fact>
    Public Sub SelectedVisitStepHighlightsItsNode()
        Press(form, "CALCOLA DIJKSTRA")
        Find(Of ListBox)(form)(1).SelectedItem = "Visita C (d=2)"
        ' C sits at (0.42, 0.53); 15 px left of its centre is inside the circle and clear of its name.
        Using drawing As New Bitmap(Surface().Width, Surface().Height)
            ' DrawToBitmap renders the surface off screen, so the pixel can be read without a
            ' visible window.
            Surface().DrawToBitmap(drawing, New Rectangle(Point.Empty, drawing.Size))
            Assert.Equal(Color.FromArgb(84, 203, 158).ToArgb(), drawing.GetPixel(CInt(0.42F * drawing.Width) - 15, CInt(0.53F * drawing.Height)).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub ExportWritesResultAndStepsOrAsksForAResult()
        Dim message As String = Nothing
        OnMessage(Sub(caption, text) message = text)
        Press(form, "Esporta risultato TXT")
        ' With no calculation done yet, export only shows this message.
        Assert.Equal("Calcola prima un percorso.", message)

        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
        OnModal(Sub(dialog)
                    ' The save dialog's name combo starts as "Dijkstra_Risultato.txt" and is
                    ' overwritten with the full temp path.
                    Find(Of ComboBox)(dialog).Single(Function(c) c.Text = "Dijkstra_Risultato.txt").Text = file
                    Press(dialog, "Save")
                End Sub)
        Press(form, "CALCOLA DIJKSTRA")
        Press(form, "Esporta risultato TXT")
        Try
            ' The file holds the result text, a blank line, then one step per line.
            Assert.Equal(Result() & nl & nl & String.Join(nl, Items(Find(Of ListBox)(form)(1))), IO.File.ReadAllText(file))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub LoadExampleBringsTheExampleBack()
        ' Both the graph and the start node are changed first, so reloading must restore both.
        Press(form, "Elimina ultimo nodo")
        Combo(2).SelectedItem = "B"
        Press(form, "Carica grafo di esempio")
        AssertExample(form)
    End Sub

    <Fact>
    Public Sub ClearEmptiesNodesEdgesAndLists()
        Press(form, "CALCOLA DIJKSTRA")
        Press(form, "Pulisci grafo")
        Assert.All(Find(Of ComboBox)(form), Sub(c) Assert.Empty(Items(c)))
        Assert.All(Find(Of ListBox)(form), Sub(l) Assert.Empty(Items(l)))
        ' With no nodes, removing one and calculating do nothing.
        Press(form, "Elimina ultimo nodo")
        Press(form, "CALCOLA DIJKSTRA")
        ' With no nodes the result label keeps its empty text.
        Assert.Equal("", Result())
    End Sub

    <Fact>
    Public Sub AboutShowsItsBox()
        Dim title As String = Nothing
        OnMessage(Sub(caption, text) title = caption)
        Press(form, "Informazioni su / Autore")
        ' Only the caption is checked here, not the body.
        Assert.Equal("Informazioni su Dijkstra PathFinder", title)
    End Sub
End Class
