' Provides a Windows Forms editor for a weighted graph and runs Dijkstra's shortest-path search on
' it. Nodes and edges are kept in two lists that every editing action changes, after which
' ResetPath discards any old result and RefreshCombos rebuilds the node pickers and the edge list
' and repaints. Calculate fills the path and step lists, which DrawGraph reads to highlight the
' route and HighlightSelectedStep reads to mark the visited node. Node positions are stored as
' fractions of the drawing surface, so the picture scales with the window.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Text

Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Edges refer to nodes by name, so node names must stay unique for lookups in Calculate and
    ''' DrawGraph to find the right node.
    ''' </summary>
    Private ReadOnly nodes As New List(Of GraphNode)()
    Private ReadOnly edges As New List(Of GraphEdge)()
    Private ReadOnly surface As New GraphSurface()
    Private ReadOnly startBox As New ComboBox()
    Private ReadOnly endBox As New ComboBox()
    Private ReadOnly fromBox As New ComboBox()
    Private ReadOnly toBox As New ComboBox()
    Private ReadOnly weightBox As New NumericUpDown()
    Private ReadOnly directedBox As New CheckBox()
    Private ReadOnly resultLabel As New Label()
    Private ReadOnly stepsBox As New ListBox()
    Private ReadOnly edgesBox As New ListBox()
    Private ReadOnly statusLabel As New Label()
    ''' <summary>
    ''' Node names from start to destination, filled only by a successful Calculate and cleared by
    ''' ResetPath; DrawGraph uses it to colour the route.
    ''' </summary>
    Private path As New List(Of String)()
    ''' <summary>
    ''' Log lines from the last run, shown in stepsBox in the same order so a list index maps
    ''' straight to an entry here.
    ''' </summary>
    Private steps As New List(Of String)()
    Private selectedStep As Integer = -1
    ''' <summary>
    ''' Name of the node visited at the selected step, or empty when none is highlighted.
    ''' </summary>
    Private currentNode As String = ""

    Private ReadOnly ink As Color = Color.FromArgb(235, 242, 255)
    Private ReadOnly gold As Color = Color.FromArgb(243, 194, 103)

    Public Sub New()
        Text = "Dijkstra PathFinder - Algoritmo del percorso minimo"
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1050, 680)
        BackColor = Color.FromArgb(9, 25, 46)
        ForeColor = ink
        Font = New Font("Segoe UI", 10.0F)

        ' Two columns: a fixed 340-pixel control panel and a drawing surface taking the rest, over
        ' a 34-pixel status row that spans both.
        Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2, .Padding = New Padding(12)}
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 340.0F))
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        Controls.Add(root)

        Dim panel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True, .BackColor = Color.FromArgb(16, 44, 75), .Padding = New Padding(12)}
        root.Controls.Add(panel, 0, 0)

        surface.Dock = DockStyle.Fill
        surface.BackColor = Color.FromArgb(12, 31, 54)
        AddHandler surface.Paint, AddressOf DrawGraph
        AddHandler surface.MouseClick, AddressOf GraphClick
        root.Controls.Add(surface, 1, 0)

        statusLabel.Dock = DockStyle.Fill
        statusLabel.Text = "Clic sul disegno per aggiungere un nodo. Pesi non negativi."
        root.Controls.Add(statusLabel, 0, 1)
        root.SetColumnSpan(statusLabel, 2)

        AddTitle(panel, "DIJKSTRA PATHFINDER", 18.0F)
        AddTitle(panel, "Editor del grafo", 12.0F)
        AddButton(panel, "Aggiungi nodo (clic sul disegno)", Sub()
            statusLabel.Text = "Fai clic su un punto libero del disegno per aggiungere un nodo."
        End Sub)
        AddButton(panel, "Elimina ultimo nodo", AddressOf RemoveLastNode)
        AddTitle(panel, "Aggiungi arco", 12.0F)
        AddLabel(panel, "Nodo di partenza")
        SetupCombo(panel, fromBox)
        AddLabel(panel, "Nodo di arrivo")
        SetupCombo(panel, toBox)
        AddLabel(panel, "Peso (>= 0)")
        weightBox.DecimalPlaces = 2
        weightBox.Maximum = 1000000
        weightBox.Value = 1
        weightBox.Width = 290
        panel.Controls.Add(weightBox)
        directedBox.Text = "Grafo orientato (A → B)"
        directedBox.AutoSize = True
        directedBox.ForeColor = ink
        panel.Controls.Add(directedBox)
        AddButton(panel, "Aggiungi / aggiorna arco", AddressOf AddEdge)
        edgesBox.Width = 290
        edgesBox.Height = 92
        panel.Controls.Add(edgesBox)
        AddButton(panel, "Elimina arco selezionato", AddressOf RemoveEdge)

        AddTitle(panel, "Percorso minimo", 12.0F)
        AddLabel(panel, "Partenza")
        SetupCombo(panel, startBox)
        AddLabel(panel, "Destinazione")
        SetupCombo(panel, endBox)
        AddButton(panel, "CALCOLA DIJKSTRA", AddressOf Calculate)
        resultLabel.Width = 290
        resultLabel.Height = 75
        resultLabel.ForeColor = gold
        resultLabel.AutoEllipsis = True
        panel.Controls.Add(resultLabel)
        AddTitle(panel, "Passi dell'algoritmo", 12.0F)
        stepsBox.Width = 290
        stepsBox.Height = 130
        AddHandler stepsBox.SelectedIndexChanged, Sub() HighlightSelectedStep()
        panel.Controls.Add(stepsBox)
        AddButton(panel, "Esporta risultato TXT", AddressOf ExportResult)
        AddButton(panel, "Carica grafo di esempio", AddressOf LoadExample)
        AddButton(panel, "Pulisci grafo", AddressOf ClearGraph)
        AddButton(panel, "Informazioni su / Autore", AddressOf ShowAbout)
        ' Runs last because it sets directedBox and the combo selections, which must already
        ' exist.
        LoadExample()
    End Sub

    Private Sub ShowAbout()
        MessageBox.Show(Me,
                        "Dijkstra PathFinder 1.0" & Environment.NewLine &
                        "Algoritmo del percorso minimo" & Environment.NewLine & Environment.NewLine &
                        "Progettato e sviluppato da Ing. Marco Ferretti" & Environment.NewLine &
                        "© 2026 Marco Ferretti" & Environment.NewLine &
                        "www.marcoferretti.example",
                        "Informazioni su Dijkstra PathFinder", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub AddTitle(p As FlowLayoutPanel, t As String, sz As Single)
        p.Controls.Add(New Label() With {.Text = t, .Font = New Font("Segoe UI", sz, FontStyle.Bold), .ForeColor = gold, .Width = 290, .Height = If(sz > 15.0F, 42, 30), .Margin = New Padding(0, 12, 0, 2)})
    End Sub

    Private Sub AddLabel(p As FlowLayoutPanel, t As String)
        p.Controls.Add(New Label() With {.Text = t, .Width = 290, .Height = 23, .ForeColor = ink})
    End Sub

    Private Sub SetupCombo(p As FlowLayoutPanel, c As ComboBox)
        c.Width = 290
        c.DropDownStyle = ComboBoxStyle.DropDownList
        p.Controls.Add(c)
    End Sub

    Private Sub AddButton(p As FlowLayoutPanel, t As String, a As Action)
        Dim b As New Button() With {.Text = t, .Width = 290, .Height = 38, .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(29, 77, 118), .ForeColor = Color.White, .Margin = New Padding(0, 5, 0, 5)}
        b.FlatAppearance.BorderColor = Color.FromArgb(100, 142, 181)
        ' The lambda adapts the parameterless action to the Click event signature.
        AddHandler b.Click, Sub() a()
        p.Controls.Add(b)
    End Sub

    Private Sub RefreshCombos()
        ' Each picker is rebuilt from the current nodes while keeping its previous choice by name
        ' when that node still exists.
        For Each c In {startBox, endBox, fromBox, toBox}
            Dim s As String = CStr(If(c.SelectedItem, ""))
            c.Items.Clear()
            For Each n In nodes
                c.Items.Add(n.Name)
            Next
            If c.Items.Contains(s) Then
                c.SelectedItem = s
            ElseIf c.Items.Count > 0 Then
                ' With no surviving choice, the end and target pickers default to the second node
                ' so they differ from the start; with one node, Math.Min(1, 0) gives index 0.
                c.SelectedIndex = If(c Is endBox OrElse c Is toBox, Math.Min(1, c.Items.Count - 1), 0)
            End If
        Next
        ' Rebuilt in the same order as edges, so edgesBox.SelectedIndex is also the index into
        ' edges that RemoveEdge removes.
        edgesBox.Items.Clear()
        For Each e In edges
            edgesBox.Items.Add($"{e.A} → {e.B} : {e.Weight.ToString("0.##", CultureInfo.CurrentCulture)}")
        Next
        surface.Invalidate()
    End Sub

    Private Sub GraphClick(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then
            Exit Sub
        End If
        ' Converts the click to fractions of the surface; Math.Max guards against a zero size. A
        ' click at (300, 200) on a 600×400 surface becomes (0.5, 0.5).
        Dim p As New PointF(CSng(e.X / Math.Max(1, surface.Width)), CSng(e.Y / Math.Max(1, surface.Height)))
        ' Ignores clicks within 0.06 horizontally and 0.07 vertically of an existing node, in
        ' surface fractions, so nodes don't overlap.
        If nodes.Any(Function(n) Math.Abs(n.Position.X - p.X) < 0.06F AndAlso Math.Abs(n.Position.Y - p.Y) < 0.07F) Then
            Exit Sub
        End If
        Dim v As Integer = nodes.Count
        ' Names follow the node count: v = 0 gives "A", v = 25 gives "Z", and v = 26 gives "N27".
        Dim nm As String = If(v < 26, ChrW(65 + v).ToString(), "N" & (v + 1).ToString())
        nodes.Add(New GraphNode(nm, p))
        ResetPath()
        RefreshCombos()
    End Sub

    Private Sub AddEdge()
        If fromBox.SelectedItem Is Nothing OrElse toBox.SelectedItem Is Nothing Then
            Exit Sub
        End If
        Dim a As String = CStr(fromBox.SelectedItem)
        Dim b As String = CStr(toBox.SelectedItem)
        If a = b Then
            MessageBox.Show("Seleziona due nodi diversi.")
            Exit Sub
        End If
        ' Edges are keyed by ordered pair, so an existing A→B only has its weight updated; B→A is
        ' found as a separate entry.
        Dim e As GraphEdge = edges.FirstOrDefault(Function(x) x.A = a AndAlso x.B = b)
        If e Is Nothing Then
            ' The weight box keeps its default minimum of zero, so weights are never negative,
            ' which Dijkstra's method relies on.
            edges.Add(New GraphEdge(a, b, CDbl(weightBox.Value)))
        Else
            e.Weight = CDbl(weightBox.Value)
        End If
        ResetPath()
        RefreshCombos()
    End Sub

    Private Sub RemoveEdge()
        If edgesBox.SelectedIndex >= 0 Then
            edges.RemoveAt(edgesBox.SelectedIndex)
            ResetPath()
            RefreshCombos()
        End If
    End Sub

    Private Sub RemoveLastNode()
        If nodes.Count = 0 Then
            Exit Sub
        End If
        Dim n As String = nodes(nodes.Count - 1).Name
        nodes.RemoveAt(nodes.Count - 1)
        ' Drops every edge touching the removed node so no edge names a missing node. Since names
        ' come from the count, removing only the last node lets the next click reuse its name
        ' without a clash.
        edges.RemoveAll(Function(e) e.A = n OrElse e.B = n)
        ResetPath()
        RefreshCombos()
    End Sub

    ''' <summary>
    ''' Called after any graph change so a stale route or step list is never shown against the
    ''' edited graph.
    ''' </summary>
    Private Sub ResetPath()
        path.Clear()
        steps.Clear()
        stepsBox.Items.Clear()
        resultLabel.Text = ""
        currentNode = ""
        surface.Invalidate()
    End Sub

    Private Sub ClearGraph()
        nodes.Clear()
        edges.Clear()
        ResetPath()
        RefreshCombos()
    End Sub

    Private Sub LoadExample()
        nodes.Clear()
        edges.Clear()
        Dim positions As PointF() = {New PointF(0.15F, 0.25F), New PointF(0.42F, 0.16F), New PointF(0.42F, 0.53F), New PointF(0.72F, 0.3F), New PointF(0.79F, 0.75F), New PointF(0.18F, 0.76F)}
        For i As Integer = 0 To positions.Length - 1
            nodes.Add(New GraphNode(ChrW(65 + i).ToString(), positions(i)))
        Next
        edges.AddRange({New GraphEdge("A", "B", 4), New GraphEdge("A", "C", 2), New GraphEdge("A", "F", 9), New GraphEdge("B", "C", 1), New GraphEdge("B", "D", 5), New GraphEdge("C", "D", 8), New GraphEdge("C", "E", 10), New GraphEdge("D", "E", 2), New GraphEdge("F", "E", 3)})
        directedBox.Checked = False
        ResetPath()
        RefreshCombos()
        ' Set after RefreshCombos, because the pickers must first hold the new node names.
        startBox.SelectedItem = "A"
        endBox.SelectedItem = "E"
    End Sub

    Private Sub Calculate()
        If startBox.SelectedItem Is Nothing OrElse endBox.SelectedItem Is Nothing Then
            Exit Sub
        End If
        Dim f As String = CStr(startBox.SelectedItem)
        Dim t As String = CStr(endBox.SelectedItem)
        ' d holds the best known distance to each node and prev its predecessor on that route;
        ' every node starts at infinity except the start.
        Dim d As New Dictionary(Of String, Double)()
        Dim prev As New Dictionary(Of String, String)()
        Dim unvisited As New HashSet(Of String)()
        For Each n In nodes
            d(n.Name) = Double.PositiveInfinity
            unvisited.Add(n.Name)
        Next
        d(f) = 0
        ' Runs after the distances are set but before any step is logged, since it clears path and
        ' steps.
        ResetPath()
        While unvisited.Count > 0
            ' Picks the unvisited node with the smallest distance by sorting the set each round.
            Dim u As String = unvisited.OrderBy(Function(n) d(n)).First()
            ' Once the smallest distance is infinite, the nodes left cannot be reached from the
            ' start, so the search ends.
            If Double.IsPositiveInfinity(d(u)) Then
                Exit While
            End If
            unvisited.Remove(u)
            steps.Add($"Visita {u} (d={d(u):0.##})")
            ' Stopping when the destination is taken is enough, because its distance is final once
            ' it is the smallest unvisited one.
            If u = t Then
                Exit While
            End If
            For Each e In edges
                Dim n As String = Nothing
                If e.A = u Then
                    n = e.B
                ElseIf Not directedBox.Checked AndAlso e.B = u Then
                    n = e.A
                End If
                ' Only unvisited neighbours are relaxed, since visited ones already hold final
                ' distances.
                If n IsNot Nothing AndAlso unvisited.Contains(n) Then
                    Dim a As Double = d(u) + e.Weight
                    ' On the example from A to E: C drops B from 4 to 3, B drops D from 10 to 8,
                    ' and D drops E from 12 to 10, giving A → C → B → D → E at cost 10.
                    If a < d(n) Then
                        d(n) = a
                        prev(n) = u
                        steps.Add($"  Aggiorna {n}: {a:0.##} tramite {u}")
                    End If
                End If
            Next
        End While
        If Double.IsPositiveInfinity(d(t)) Then
            resultLabel.Text = "Nessun percorso raggiungibile."
        Else
            Dim cur As String = t
            path.Add(cur)
            ' Walks predecessors back from the destination, inserting each at the front; if start
            ' and destination coincide, the path is that single node at cost 0.
            While cur <> f AndAlso prev.ContainsKey(cur)
                cur = prev(cur)
                path.Insert(0, cur)
            End While
            resultLabel.Text = $"Costo minimo: {d(t):0.##}{Environment.NewLine}Percorso: {String.Join(" → ", path)}"
        End If
        stepsBox.Items.AddRange(steps.ToArray())
        surface.Invalidate()
        statusLabel.Text = "Dijkstra completato. Seleziona un passo nell'elenco per evidenziare il nodo visitato."
    End Sub

    Private Sub ExportResult()
        ' Steps are empty until a Calculate runs after the last reset, so this blocks exporting a
        ' stale or missing result.
        If steps.Count = 0 Then
            MessageBox.Show("Calcola prima un percorso.")
            Exit Sub
        End If
        Using dialog As New SaveFileDialog() With {.Filter = "File di testo|*.txt", .FileName = "Dijkstra_Risultato.txt"}
            If dialog.ShowDialog() = DialogResult.OK Then
                IO.File.WriteAllText(dialog.FileName, resultLabel.Text & Environment.NewLine & Environment.NewLine & String.Join(Environment.NewLine, steps), Encoding.UTF8)
            End If
        End Using
    End Sub

    Private Sub DrawGraph(sender As Object, e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim w As Integer = surface.ClientSize.Width
        Dim h As Integer = surface.ClientSize.Height
        ' Skips painting while the surface has no area, such as when the window is minimized.
        If w < 1 OrElse h < 1 Then
            Exit Sub
        End If
        Using grid As New Pen(Color.FromArgb(24, 105, 150), 1.0F)
            For x As Integer = 0 To w Step 40
                g.DrawLine(grid, x, 0, x, h)
            Next
            For y As Integer = 0 To h Step 40
                g.DrawLine(grid, 0, y, w, y)
            Next
        End Using
        For Each ed In edges
            Dim a = nodes.FirstOrDefault(Function(n) n.Name = ed.A)
            Dim b = nodes.FirstOrDefault(Function(n) n.Name = ed.B)
            ' Edges naming a node that no longer exists are skipped rather than drawn.
            If a Is Nothing OrElse b Is Nothing Then
                Continue For
            End If
            ' Stored fractions are scaled by the current client size, so the layout stretches with
            ' the surface.
            Dim pa As New PointF(a.Position.X * w, a.Position.Y * h)
            Dim pb As New PointF(b.Position.X * w, b.Position.Y * h)
            ' An edge is highlighted when some consecutive pair in path matches it, reversed pairs
            ' also counting when the graph is undirected.
            Dim used As Boolean = path.Count > 1 AndAlso Enumerable.Range(0, path.Count - 1).Any(Function(k) (path(k) = ed.A AndAlso path(k + 1) = ed.B) OrElse (Not directedBox.Checked AndAlso path(k) = ed.B AndAlso path(k + 1) = ed.A))
            Using edgePen As New Pen(If(used, gold, Color.FromArgb(110, 171, 207)), If(used, 5.0F, 2.2F))
                If directedBox.Checked Then
                    edgePen.CustomEndCap = New AdjustableArrowCap(5.0F, 6.0F)
                End If
                g.DrawLine(edgePen, pa, pb)
            End Using
            Dim midX As Single = (pa.X + pb.X) / 2.0F
            Dim midY As Single = (pa.Y + pb.Y) / 2.0F
            Using back As New SolidBrush(Color.FromArgb(19, 48, 77)), fr As New SolidBrush(Color.White)
                ' A dark oval under the weight keeps the number readable over the edge line.
                g.FillEllipse(back, midX - 19.0F, midY - 13.0F, 38.0F, 26.0F)
                Dim t As String = ed.Weight.ToString("0.##", CultureInfo.CurrentCulture)
                Dim sz As SizeF = g.MeasureString(t, Font)
                g.DrawString(t, Font, fr, midX - sz.Width / 2.0F, midY - sz.Height / 2.0F)
            End Using
        Next
        For Each n In nodes
            Dim px As Single = n.Position.X * w
            Dim py As Single = n.Position.Y * h
            ' The node for the selected step takes priority, then nodes on the route, then the
            ' default colour.
            Dim fill As Color = If(n.Name = currentNode, Color.FromArgb(84, 203, 158), If(path.Contains(n.Name), gold, Color.FromArgb(36, 113, 169)))
            Using fb As New SolidBrush(fill), pn As New Pen(Color.White, 2.0F)
                g.FillEllipse(fb, px - 23.0F, py - 23.0F, 46.0F, 46.0F)
                g.DrawEllipse(pn, px - 23.0F, py - 23.0F, 46.0F, 46.0F)
            End Using
            Using ft As New Font("Segoe UI", 12.0F, FontStyle.Bold), tb As New SolidBrush(Color.FromArgb(6, 23, 42))
                Dim sz As SizeF = g.MeasureString(n.Name, ft)
                g.DrawString(n.Name, ft, tb, px - sz.Width / 2.0F, py - sz.Height / 2.0F)
            End Using
        Next
    End Sub

    Private Sub HighlightSelectedStep()
        selectedStep = stepsBox.SelectedIndex
        If selectedStep >= 0 AndAlso selectedStep < steps.Count Then
            Dim stepText As String = steps(selectedStep)
            ' A visit line has the form "Visita C (d=2)": the text after the 7-character prefix,
            ' up to the next space, is the node name, here "C". Update lines give an empty name,
            ' removing the highlight.
            currentNode = If(stepText.StartsWith("Visita "), stepText.Substring(7).Split(" "c)(0), "")
            surface.Invalidate()
        End If
    End Sub
End Class

Public Class GraphSurface
    Inherits Panel
    Public Sub New()
        ' Double buffering stops flicker during full repaints, and ResizeRedraw repaints on resize
        ' because every position depends on the surface size.
        DoubleBuffered = True
        ResizeRedraw = True
    End Sub
End Class
