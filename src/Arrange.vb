' Repositions Box objects on a canvas by snapping, aligning, distributing, tree and radial
' layouts, and overlap removal. Every position change goes through MoveBoxPreservePolygon, so
' polygon points travel with their box. Each public arranging method other than UndoAutoArrange
' pushes a snapshot of current positions onto the module-wide undoStack before moving anything, so
' UndoAutoArrange restores the layout from before the latest call; methods that return early on
' too few boxes push nothing. The tree layouts prune cycles from the caller's childrenMap, lay out
' each root recursively, then center the result on the canvas. The mind map builds its own map
' from connections, lays it out radially, resolves overlaps and shifts everything into a margin.
Imports System.Drawing

Friend Module Arrange
    ''' <summary>
    ''' Shared by every call in the module; each entry maps a box to the position it had before one
    ''' operation, and nothing limits how many entries accumulate.
    ''' </summary>
    Private undoStack As New Stack(Of Dictionary(Of Box, Point))

    ' Helper: Move box and also move polygon points if needed
    Private Sub MoveBoxPreservePolygon(b As Box, newPos As Point)
        If b Is Nothing Then Return
        ' The delta is taken before Position is assigned, since afterwards it would be zero and
        ' the polygon would stay behind.
        Dim dx As Integer = newPos.X - b.Position.X
        Dim dy As Integer = newPos.Y - b.Position.Y

        ' Move the entire box first
        b.Position = newPos

        ' If polygon exists, translate by the same delta so relative shape is preserved
        If b.Shape = ShapeType.Polygon Then
            b.OffsetPolygon(dx, dy)
        End If
    End Sub

    ' Save positions before any operation
    Private Sub SaveSnapshot(boxes As List(Of Box))
        If boxes Is Nothing OrElse boxes.Count = 0 Then Return
        Dim snapshot = New Dictionary(Of Box, Point)()
        For Each b In boxes
            ' Keyed by box reference; a box listed twice simply overwrites its own entry, and
            ' boxes not in the list are not restored by undo.
            snapshot(b) = b.Position
        Next
        undoStack.Push(snapshot)
    End Sub

    ' Undo the most recent auto-arrange operation
    Public Sub UndoAutoArrange()
        If undoStack.Count = 0 Then Return
        ' Restores through MoveBoxPreservePolygon so polygon points shift back by the same delta;
        ' an empty stack makes the call a no-op.
        Dim snapshot As Dictionary(Of Box, Point) = undoStack.Pop()
        For Each kvp As KeyValuePair(Of Box, Point) In snapshot
            MoveBoxPreservePolygon(kvp.Key, kvp.Value)
        Next
    End Sub

    ' =============================
    ' SNAP TO GRID (aligns boxes to the specified grid size)
    ' =============================
    Public Sub SnapToGrid(boxes As List(Of Box), Optional gridSize As Integer = 20)
        If boxes Is Nothing OrElse boxes.Count = 0 Then Return
        SaveSnapshot(boxes)
        For Each b In boxes
            ' Math.Round uses banker's rounding here: with gridSize 20, X=30 gives 1.5 → 2 → 40,
            ' but X=10 gives 0.5 → 0 → 0. A gridSize of 0 makes the quotient infinite or NaN and
            ' CInt throws OverflowException.
            Dim snappedX As Integer = CInt(Math.Round(b.Position.X / gridSize)) * gridSize
            Dim snappedY As Integer = CInt(Math.Round(b.Position.Y / gridSize)) * gridSize
            MoveBoxPreservePolygon(b, New Point(snappedX, snappedY))
        Next
    End Sub

    ' =============================
    ' ALIGNMENT HELPERS (2+ boxes)
    ' =============================
    Public Sub AlignLeft(boxes As List(Of Box))
        If boxes Is Nothing OrElse boxes.Count = 0 Then Return
        SaveSnapshot(boxes)
        ' Only left edges move; widths are ignored, so right edges stay ragged. A single box does
        ' not move but still pushes a snapshot.
        Dim minX = boxes.Min(Function(b) b.Position.X)
        For Each b In boxes
            MoveBoxPreservePolygon(b, New Point(minX, b.Position.Y))
        Next
    End Sub

    Public Sub AlignTop(boxes As List(Of Box))
        If boxes Is Nothing OrElse boxes.Count = 0 Then Return
        SaveSnapshot(boxes)
        Dim minY = boxes.Min(Function(b) b.Position.Y)
        For Each b In boxes
            MoveBoxPreservePolygon(b, New Point(b.Position.X, minY))
        Next
    End Sub

    Public Sub AlignMiddle(boxes As List(Of Box))
        If boxes Is Nothing OrElse boxes.Count = 0 Then Return
        SaveSnapshot(boxes)
        ' compute average center Y
        Dim avgCenterY = CInt(boxes.Average(Function(b) b.Position.Y + b.Size.Height \ 2))
        For Each b In boxes
            Dim newY = avgCenterY - b.Size.Height \ 2
            MoveBoxPreservePolygon(b, New Point(b.Position.X, newY))
        Next
    End Sub

    ' =============================
    ' DISTRIBUTION HELPERS (3+ boxes)
    ' =============================
    Public Sub DistributeHorizontally(boxes As List(Of Box))
        If boxes Is Nothing OrElse boxes.Count < 3 Then Return
        SaveSnapshot(boxes)
        ' Spacing is computed on left edges, not gaps, so boxes of differing widths get equal
        ' origin steps but unequal gaps.
        Dim sorted = boxes.OrderBy(Function(b) b.Position.X).ToList()
        Dim startX = sorted.First().Position.X
        Dim totalWidth = sorted.Last().Position.X - startX
        ' The integer step drops the remainder: X values 0, 3, 11 give step 11 \ 2 = 5, so boxes
        ' land at 0, 5 and 10 and the rightmost moves left by 1.
        Dim [step] = totalWidth \ (boxes.Count - 1)
        For i As Integer = 0 To sorted.Count - 1
            MoveBoxPreservePolygon(sorted(i), New Point(startX + (i * [step]), sorted(i).Position.Y))
        Next
    End Sub

    Public Sub DistributeVertically(boxes As List(Of Box))
        If boxes Is Nothing OrElse boxes.Count < 3 Then Return
        SaveSnapshot(boxes)
        Dim sorted = boxes.OrderBy(Function(b) b.Position.Y).ToList()
        Dim startY = sorted.First().Position.Y
        Dim totalHeight = sorted.Last().Position.Y - startY
        ' Same as the horizontal case along Y; the topmost box never moves and the bottom one
        ' moves up by any remainder.
        Dim [step] = totalHeight \ (boxes.Count - 1)
        For i As Integer = 0 To sorted.Count - 1
            MoveBoxPreservePolygon(sorted(i), New Point(sorted(i).Position.X, startY + (i * [step])))
        Next
    End Sub

    ' =============================
    ' AUTO ARRANGE (Hierarchical)
    ' =============================
    Public Sub AutoArrangeHierarchical(boxes As List(Of Box), childrenMap As Dictionary(Of Box, List(Of Box)), canvasWidth As Integer, canvasHeight As Integer, Optional hSpacing As Integer = 50, Optional vSpacing As Integer = 80)
        If boxes Is Nothing OrElse boxes.Count = 0 Then Return
        SaveSnapshot(boxes)
        ' Edits the caller's childrenMap in place, dropping back-edges so the recursion below
        ' terminates; a Nothing map throws here.
        RemoveCycles(boxes, childrenMap)

        Dim allChildren = childrenMap.Values.SelectMany(Function(c) c).Distinct().ToList()
        ' Roots are boxes that appear under no parent; Except also removes duplicates from the
        ' list.
        Dim roots = boxes.Except(allChildren).ToList()

        Dim startX As Integer = 0
        Dim startY As Integer = 0
        For Each root In roots
            LayoutNode(root, startX, startY, childrenMap, hSpacing, vSpacing)
            ' Roots sit side by side, each advanced by its subtree width with no hSpacing between
            ' neighbouring trees; absolute coordinates do not matter because CenterDiagram shifts
            ' everything afterwards.
            startX += GetSubtreeWidth(root, childrenMap, hSpacing)
        Next

        CenterDiagram(boxes, canvasWidth, canvasHeight)
    End Sub

    ' Recursive layout for hierarchical arrangement
    Private Sub LayoutNode(node As Box, x As Integer, y As Integer, childrenMap As Dictionary(Of Box, List(Of Box)), hSpacing As Integer, vSpacing As Integer)
        ' x serves both as this box's left edge and as the centre line its children are spread
        ' around.
        MoveBoxPreservePolygon(node, New Point(x, y))

        ' childrenMap is acyclic here and in GetSubtreeWidth, as RemoveCycles ran first; neither
        ' tracks visited nodes. A box listed under two parents is placed twice and keeps the last
        ' position.
        If childrenMap.ContainsKey(node) AndAlso childrenMap(node).Count > 0 Then
            Dim totalWidth As Integer = childrenMap(node).Sum(Function(c) GetSubtreeWidth(c, childrenMap, hSpacing)) + hSpacing * (childrenMap(node).Count - 1)
            ' Example: a node at x=0 with leaf children 100 and 60 wide and hSpacing 50 gives
            ' totalWidth 210 and startX -105, so the first child goes to -105+50=-55, startX
            ' becomes 45, and the second child goes to 45+30=75.
            Dim startX As Integer = x - totalWidth \ 2
            For Each child In childrenMap(node)
                Dim subtreeWidth = GetSubtreeWidth(child, childrenMap, hSpacing)
                Dim childX = startX + subtreeWidth \ 2
                ' Children drop below their parent by the parent's own height plus vSpacing, so
                ' cousins under parents of different heights land on different rows.
                Dim childY = y + node.Size.Height + vSpacing
                LayoutNode(child, childX, childY, childrenMap, hSpacing, vSpacing)
                startX += subtreeWidth + hSpacing
            Next
        End If
    End Sub

    ' Recursive width for a node
    Private Function GetSubtreeWidth(node As Box, childrenMap As Dictionary(Of Box, List(Of Box)), hSpacing As Integer) As Integer
        ' A leaf's width is just its own width; a node whose list is empty counts as a leaf.
        If Not childrenMap.ContainsKey(node) OrElse childrenMap(node).Count = 0 Then
            Return node.Size.Width
        End If
        ' Widths are recomputed recursively at every level and again by LayoutNode, so deep trees
        ' repeat work; the result is the wider of the node itself and its spaced-out children.
        Dim childrenWidth = childrenMap(node).Sum(Function(c) GetSubtreeWidth(c, childrenMap, hSpacing)) + hSpacing * (childrenMap(node).Count - 1)
        Return Math.Max(node.Size.Width, childrenWidth)
    End Function

    ' =============================
    ' AUTO ARRANGE (Hierarchical Left-to-Right)
    ' =============================
    Public Sub AutoArrangeHierarchicalLeftToRight(boxes As List(Of Box), childrenMap As Dictionary(Of Box, List(Of Box)), canvasWidth As Integer, canvasHeight As Integer, Optional hSpacing As Integer = 80, Optional vSpacing As Integer = 50)
        If boxes Is Nothing OrElse boxes.Count = 0 Then Return
        SaveSnapshot(boxes)
        RemoveCycles(boxes, childrenMap)

        Dim allChildren = childrenMap.Values.SelectMany(Function(c) c).Distinct().ToList()
        Dim roots = boxes.Except(allChildren).ToList()

        Dim startX As Integer = 0
        Dim startY As Integer = 0
        For Each root In roots
            LayoutNodeLeftToRight(root, startX, startY, childrenMap, hSpacing, vSpacing)
            ' Mirrors the top-down layout with axes swapped: roots stack downwards by subtree
            ' height and children fan out to the right.
            startY += GetSubtreeHeight(root, childrenMap, vSpacing)
        Next

        CenterDiagram(boxes, canvasWidth, canvasHeight)
    End Sub

    ' Recursive layout for horizontal arrangement
    Private Sub LayoutNodeLeftToRight(node As Box, x As Integer, y As Integer, childrenMap As Dictionary(Of Box, List(Of Box)), hSpacing As Integer, vSpacing As Integer)
        MoveBoxPreservePolygon(node, New Point(x, y))

        If childrenMap.ContainsKey(node) AndAlso childrenMap(node).Count > 0 Then
            Dim totalHeight As Integer = childrenMap(node).Sum(Function(c) GetSubtreeHeight(c, childrenMap, vSpacing)) + vSpacing * (childrenMap(node).Count - 1)
            ' y is the node's top edge and also the centre line its children spread around,
            ' matching LayoutNode's use of x.
            Dim startY As Integer = y - totalHeight \ 2
            For Each child In childrenMap(node)
                Dim subtreeHeight = GetSubtreeHeight(child, childrenMap, vSpacing)
                Dim childY = startY + subtreeHeight \ 2
                Dim childX = x + node.Size.Width + hSpacing
                LayoutNodeLeftToRight(child, childX, childY, childrenMap, hSpacing, vSpacing)
                startY += subtreeHeight + vSpacing
            Next
        End If
    End Sub

    ' Recursive height for a node
    Private Function GetSubtreeHeight(node As Box, childrenMap As Dictionary(Of Box, List(Of Box)), vSpacing As Integer) As Integer
        If Not childrenMap.ContainsKey(node) OrElse childrenMap(node).Count = 0 Then
            Return node.Size.Height
        End If
        Dim childrenHeight = childrenMap(node).Sum(Function(c) GetSubtreeHeight(c, childrenMap, vSpacing)) + vSpacing * (childrenMap(node).Count - 1)
        Return Math.Max(node.Size.Height, childrenHeight)
    End Function

    ' =============================
    ' SAFE AUTO ARRANGE (MindMap)
    ' =============================
    Public Sub SafeAutoArrangeMindMap(boxes As List(Of Box), connections As List(Of Connection), Optional radiusStep As Integer = 150, Optional padding As Integer = 8)
        If boxes Is Nothing OrElse boxes.Count = 0 Then Return
        ' ResolveOverlaps below pushes its own snapshot, which is dropped again, so one undo
        ' returns to the layout before the mind map.
        SaveSnapshot(boxes)

        ' Drops null connections and null endpoints; the caller's list is not altered, but a
        ' Nothing list throws.
        connections = connections.Where(Function(c) c IsNot Nothing AndAlso c.From IsNot Nothing AndAlso c.To IsNot Nothing).ToList()

        Dim childrenMap As New Dictionary(Of Box, List(Of Box))()
        For Each conn In connections
            If Not childrenMap.ContainsKey(conn.From) Then
                childrenMap(conn.From) = New List(Of Box)()
            End If
            ' Duplicate connections add the child twice, so it is placed twice and weighs double
            ' in its parent's slice.
            childrenMap(conn.From).Add(conn.To)
        Next

        ' Remove cycles before arrangement
        RemoveCycles(boxes, childrenMap)

        Dim allChildren = childrenMap.Values.SelectMany(Function(c) c).Distinct().ToList()
        Dim roots = boxes.Except(allChildren).ToList()
        ' Fallback for when every box appears as some child, so the layout still starts from a
        ' box.
        If roots.Count = 0 Then roots.Add(boxes(0))

        Dim radialOriginX As Integer = 0
        Dim radialOriginY As Integer = 0

        ' Give each root its own angular slice for its children
        Dim rootSweep As Double = (2 * Math.PI) / Math.Max(roots.Count, 1)
        For i As Integer = 0 To roots.Count - 1
            Dim r As Box = roots(i)
            Dim angle As Double = i * rootSweep
            ' All roots share the origin as their top-left corner, so they overlap until
            ' ResolveOverlaps separates them.
            MoveBoxPreservePolygon(r, New Point(radialOriginX, radialOriginY))
            LayoutRadialSafe(r, childrenMap, radiusStep, angle, rootSweep, radialOriginX, radialOriginY)
        Next

        ' Handle disconnected boxes (nodes not in any connection)
        ' Place them in an outer ring around the origin
        Dim positionedNodes As New HashSet(Of Box)(childrenMap.Keys.Concat(allChildren))
        Dim disconnected = boxes.Except(positionedNodes).ToList()
        If disconnected.Count > 0 Then
            Dim sweep As Double = (2 * Math.PI) / disconnected.Count
            ' The outer ring sits at twice radiusStep; each ring point becomes the box's top-left
            ' corner, not its centre.
            Dim outerRadius As Integer = radiusStep * 2
            For i As Integer = 0 To disconnected.Count - 1
                Dim angle = i * sweep
                Dim cx = radialOriginX + CInt(Math.Cos(angle) * outerRadius)
                Dim cy = radialOriginY + CInt(Math.Sin(angle) * outerRadius)
                MoveBoxPreservePolygon(disconnected(i), New Point(cx, cy))
            Next
        End If

        ' Resolve any remaining overlaps
        ResolveOverlaps(boxes, padding)
        undoStack.Pop()

        ' Shift all boxes into positive coordinates with a margin
        ShiftToMargin(boxes)
    End Sub

    ' Safer Radial Layout
    Private Sub LayoutRadialSafe(node As Box, childrenMap As Dictionary(Of Box, List(Of Box)), radiusStep As Integer, startAngle As Double, sweepAngle As Double, centerX As Integer, centerY As Integer)
        If childrenMap.ContainsKey(node) AndAlso childrenMap(node).Count > 0 Then
            Dim children = childrenMap(node)

            ' Slices are proportional to each child's larger dimension. Example: with sweep 2π,
            ' children whose larger sides are 100 and 300 get π/2 and 3π/2; the first sits at
            ' angle π/4, about (106, 106) from the centre at radius 150.
            Dim totalWeight As Double = children.Sum(Function(c) Math.Max(c.Size.Width, c.Size.Height))
            Dim currentAngle As Double = startAngle

            For Each child In children
                Dim weight As Double = Math.Max(child.Size.Width, child.Size.Height) / Math.Max(totalWeight, 1)
                Dim angleStep As Double = sweepAngle * weight
                ' The floor means many tiny children can together exceed the parent's sweep and
                ' spill into neighbouring slices.
                If angleStep < 0.05 Then angleStep = 0.05 ' Prevent tiny slices collapsing

                Dim angle As Double = currentAngle + angleStep / 2

                Dim cxChild As Integer = centerX + CInt(Math.Cos(angle) * radiusStep)
                Dim cyChild As Integer = centerY + CInt(Math.Sin(angle) * radiusStep)

                ' The computed point is the child's centre, so the top-left corner is offset by
                ' half its size.
                MoveBoxPreservePolygon(child, New Point(cxChild - child.Size.Width \ 2, cyChild - child.Size.Height \ 2))

                ' Grandchildren orbit the child's centre, not the origin, within the child's own
                ' slice and at a radius 150 larger per level.
                LayoutRadialSafe(child, childrenMap, radiusStep + 150, currentAngle, angleStep, cxChild, cyChild)

                currentAngle += angleStep
            Next
        End If
    End Sub

    ' =============================
    ' OVERLAP RESOLUTION & SHIFT TO MARGIN
    ' =============================
    Public Sub ResolveOverlaps(boxes As List(Of Box), Optional padding As Integer = 8, Optional maxIterations As Integer = 1000)
        If boxes Is Nothing OrElse boxes.Count = 0 Then Return
        SaveSnapshot(boxes)

        ' Random only breaks ties when two centres coincide on the push axis, so results can
        ' differ between runs.
        Dim rng As New Random()
        Dim iter As Integer = 0
        Dim movedAny As Boolean = True

        ' Stops after a full pass with no overlap or after maxIterations passes, so overlaps may
        ' remain when the limit is reached.
        While iter < maxIterations AndAlso movedAny
            movedAny = False
            iter += 1

            For i As Integer = 0 To boxes.Count - 2
                Dim a As Box = boxes(i)
                Dim acx As Double = a.Position.X + a.Size.Width / 2.0
                Dim acy As Double = a.Position.Y + a.Size.Height / 2.0

                For j As Integer = i + 1 To boxes.Count - 1
                    Dim b As Box = boxes(j)
                    Dim bcx As Double = b.Position.X + b.Size.Width / 2.0
                    Dim bcy As Double = b.Position.Y + b.Size.Height / 2.0

                    ' Padding is added to each half-extent sum, so boxes must end at least padding
                    ' apart rather than merely not touching.
                    Dim totalHalfWidth As Double = (a.Size.Width + b.Size.Width) / 2.0 + padding
                    Dim totalHalfHeight As Double = (a.Size.Height + b.Size.Height) / 2.0 + padding

                    Dim dx As Double = bcx - acx
                    Dim dy As Double = bcy - acy

                    Dim overlapX As Double = totalHalfWidth - Math.Abs(dx)
                    Dim overlapY As Double = totalHalfHeight - Math.Abs(dy)

                    If overlapX > 0 AndAlso overlapY > 0 Then
                        movedAny = True

                        If overlapX < overlapY Then
                            ' Each box moves half the overlap along the axis of lesser
                            ' penetration, plus 0.5 to survive rounding. Example: two 100×50
                            ' boxes, padding 8, at X=0 and X=80 with equal Y give overlapX 28 <
                            ' overlapY 58 and push 14.5; CInt yields -14 and 94 (round half to
                            ' even), so the centres end 108 apart with overlap 0 and the pair is
                            ' resolved.
                            Dim push = (overlapX / 2.0) + 0.5
                            If Math.Abs(dx) < 0.001 Then
                                Dim sign = If(rng.Next(2) = 0, -1, 1)
                                MoveBoxPreservePolygon(a, New Point(CInt(a.Position.X - sign * push), a.Position.Y))
                                MoveBoxPreservePolygon(b, New Point(CInt(b.Position.X + sign * push), b.Position.Y))
                            Else
                                Dim sign = Math.Sign(dx)
                                MoveBoxPreservePolygon(a, New Point(CInt(a.Position.X - sign * push), a.Position.Y))
                                MoveBoxPreservePolygon(b, New Point(CInt(b.Position.X + sign * push), b.Position.Y))
                            End If
                        Else
                            ' Vertical counterpart, used when overlapY is less than or equal to
                            ' overlapX, including ties.
                            Dim push = (overlapY / 2.0) + 0.5
                            If Math.Abs(dy) < 0.001 Then
                                Dim sign = If(rng.Next(2) = 0, -1, 1)
                                MoveBoxPreservePolygon(a, New Point(a.Position.X, CInt(a.Position.Y - sign * push)))
                                MoveBoxPreservePolygon(b, New Point(b.Position.X, CInt(b.Position.Y + sign * push)))
                            Else
                                Dim sign = Math.Sign(dy)
                                MoveBoxPreservePolygon(a, New Point(a.Position.X, CInt(a.Position.Y - sign * push)))
                                MoveBoxPreservePolygon(b, New Point(b.Position.X, CInt(b.Position.Y + sign * push)))
                            End If
                        End If
                    End If
                Next
            Next
        End While
    End Sub

    ''' <summary>
    ''' Callers must pass a non-empty list, since Min throws on an empty sequence.
    ''' </summary>
    Private Sub ShiftToMargin(boxes As List(Of Box))
        ' Moves the whole layout so the leftmost and topmost edges sit at 100; for example, minX
        ' -250 gives shiftX 350.
        Dim minX = boxes.Min(Function(b) b.Position.X)
        Dim minY = boxes.Min(Function(b) b.Position.Y)

        Dim shiftX As Integer = -minX + 100
        Dim shiftY As Integer = -minY + 100
        For Each b In boxes
            MoveBoxPreservePolygon(b, New Point(b.Position.X + shiftX, b.Position.Y + shiftY))
        Next
    End Sub

    Private Sub CenterDiagram(boxes As List(Of Box), canvasWidth As Integer, canvasHeight As Integer)
        If boxes Is Nothing OrElse boxes.Count = 0 Then Return

        ' Find bounding box of the diagram
        Dim diagMinX As Integer = boxes.Min(Function(b) b.Position.X)
        Dim diagMaxX As Integer = boxes.Max(Function(b) b.Position.X + b.Size.Width)
        Dim diagMinY As Integer = boxes.Min(Function(b) b.Position.Y)
        Dim diagMaxY As Integer = boxes.Max(Function(b) b.Position.Y + b.Size.Height)

        ' The centre uses right and bottom edges, so box sizes count. Example: on a canvas 800
        ' wide, a diagram spanning -105 to 175 has centre 35, so shiftX is 400-35=365.
        Dim diagCenterX As Integer = (diagMinX + diagMaxX) \ 2
        Dim diagCenterY As Integer = (diagMinY + diagMaxY) \ 2

        ' Shift so diagram center aligns with canvas center
        Dim shiftX As Integer = canvasWidth \ 2 - diagCenterX
        Dim shiftY As Integer = canvasHeight \ 2 - diagCenterY

        For Each b In boxes
            MoveBoxPreservePolygon(b, New Point(b.Position.X + shiftX, b.Position.Y + shiftY))
        Next
    End Sub

    ' Detect and remove cycles in childrenMap using DFS
    Private Sub RemoveCycles(boxes As List(Of Box), childrenMap As Dictionary(Of Box, List(Of Box)))
        ' visited marks boxes already explored; stack holds only those on the current recursion
        ' path.
        Dim visited As New HashSet(Of Box)()
        Dim stack As New HashSet(Of Box)()
        For Each b In boxes
            ' Which edge of a cycle is cut depends on the order of boxes: the edge reaching back
            ' to a box on the current path is the one removed.
            RemoveCyclesDfs(b, childrenMap, visited, stack)
        Next
    End Sub

    Private Sub RemoveCyclesDfs(node As Box, childrenMap As Dictionary(Of Box, List(Of Box)), visited As HashSet(Of Box), stack As HashSet(Of Box))
        ' Already-visited boxes are skipped, so edges to them (shared children) are kept; only
        ' edges back into the current path are removed.
        If stack.Contains(node) OrElse visited.Contains(node) Then Return
        visited.Add(node)
        stack.Add(node)

        If childrenMap.ContainsKey(node) Then
            ' Iterates a copy because the loop removes from the live list; a self-loop is removed
            ' because the node is already on the path.
            For Each child In childrenMap(node).ToList()
                If stack.Contains(child) Then
                    ' Cycle detected — remove this back-edge
                    childrenMap(node).Remove(child)
                Else
                    ' Children outside boxes are still explored here; recursion depth equals the
                    ' longest path, so very deep chains use a deep call stack.
                    RemoveCyclesDfs(child, childrenMap, visited, stack)
                End If
            Next
        End If

        stack.Remove(node)
    End Sub
End Module
