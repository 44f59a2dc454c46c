' Renders the preview's board items into cached bitmap layers and draws single component instances
' onto a given Graphics. DrawPads, DrawFilledAreas and DrawAnnotations each throw away their
' previous Bitmap and Graphics, build new ones at the requested size, draw every item for the
' current revision setting, and then clear their matching *Changed flag. With one revision they
' draw board 0 of the latest revision; in comparison mode they walk revisions 0 to lRevNo-2 and
' draw an item from revision j only when InstanceInRevisions, called with j+1 and lRevNo-2,
' returns False. DrawBaseComponent2 draws one instance: it resolves the component/instance pair,
' works out colour and transparency from the options, change state and filtering, checks layer
' visibility, fills or outlines the path, records selections, and adds origin axes or trace edges.
' The brush and pen fields it fills persist between calls and are disposed before replacement,
' except the shared highlight tools.
#Region "Imports"

Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports cwEDMDUDT
Imports cwLanguage
Imports cwOPTDEF
Imports cwUDTDEF

#End Region

Partial Public Class clsPreview
    Inherits UserControl

#Region "Declarations"

    ' Variables required for bitmap caching


#End Region


    ''' <summary>
    ''' Rebuilds the pads layer. Each call discards the previous pads bitmap and redraws all
    ''' qualifying pads, so the cost is the same whatever has changed.
    ''' </summary>
    Public Sub DrawPads(ByVal BitmapWidth As Integer, ByVal BitmapHeight As Integer)

        ' When pads are hidden the old bitmap, graphics and PadsChanged flag are all left
        ' untouched.
        If lShowPads = False Then Return
        ' PadsGraphics and PadsBitmap are created together below, so a non-null bitmap is taken to
        ' mean the graphics object also exists and must be released.
        If PadsBitmap IsNot Nothing Then
            PadsBitmap.Dispose()
            PadsGraphics.Dispose()
            If PadsGraphicsPaths IsNot Nothing Then PadsGraphicsPaths.Clear()
        End If

        'Plated holes
        
        PadsBitmap = New Bitmap(BitmapWidth, BitmapHeight)
        PadsGraphics = Graphics.FromImage(PadsBitmap)
        ' The scale transform must be in place before any item is drawn, because item paths are
        ' passed through in board coordinates.
        ScaleGraphics(PadsGraphics, False)


        Dim i As Integer

        ' Fewer than two revisions means there is nothing to compare, so every pad of the latest
        ' revision is drawn plainly, with no highlight and no animation.
        If lRevNo < 2 Then
            For i = 0 To objRevisions.latest.objECAD.Boards(0).nPads - 1

                DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).Pads(i), 0, 0, False, False, PadsGraphics)


            Next

        Else

            ' Revisions are indexed from 0, so with lRevNo = 4 this visits j = 0, 1 and 2, and
            ' only j = 2 counts as the newest compared revision.
            For j As Integer = 0 To lRevNo - 2
                Dim objRev As clsRevision = objRevisions.Revisions(j)
                For i = 0 To objRev.objECAD.Boards(0).nPads - 1
                    Dim animatePads As Boolean
                    ' A pad that InstanceInRevisions reports as present later is skipped here, so
                    ' that it is drawn once, from the latest revision that has it, rather than
                    ' stacked once per revision.
                    Dim inLaterRevision As Boolean = objRevisions.InstanceInRevisions(j, i, 0, clsBaseComponent.ComponentType.Pad, j + 1, lRevNo - 2)
                    If inLaterRevision = False Then

                        ' Only pads taken from the newest compared revision may animate, and only
                        ' when the EDMDAnimate option is on; pads from older revisions are always
                        ' drawn static.
                        If j = lRevNo - 2 Then
                            animatePads = clsOptions.Instance.EDMDAnimate
                        Else
                            animatePads = False
                        End If
                        DrawBaseComponent(objRev.objECAD.Boards(0).Pads(i), 0, 0, False, animatePads, PadsGraphics)
                    End If

                Next
            Next

        End If

        ' Clearing the flag tells callers the cached pads bitmap now matches the data.
        PadsChanged = False

    End Sub

    ''' <summary>
    ''' Convenience overload that sizes the layer to the control's current Width and Height.
    ''' </summary>
    Public Sub DrawFilledAreas()

        DrawFilledAreas(Width, Height)


    End Sub



    ''' <summary>
    ''' Follows the same rebuild pattern as DrawPads: discard the old layer, create and scale a new
    ''' one, draw in single-revision or comparison mode, then clear FilledAreasChanged.
    ''' </summary>
    Public Sub DrawFilledAreas(ByVal BitmapWidth As Integer, ByVal BitmapHeight As Integer)


        If lShowFilledAreas = False Then Return
        If (FilledAreasBitmap IsNot Nothing) Then
            FilledAreasBitmap.Dispose()
            FilledAreasGraphics.Dispose()
            If FilledAreaGraphicsPaths IsNot Nothing Then FilledAreaGraphicsPaths.Clear()
        End If


        FilledAreasBitmap = New Bitmap(BitmapWidth, BitmapHeight)
        FilledAreasGraphics = Graphics.FromImage(FilledAreasBitmap)
        ScaleGraphics(FilledAreasGraphics, False)


        Dim i As Integer
        If lRevNo < 2 Then
            For i = 0 To objRevisions.latest.objECAD.Boards(0).nFilledAreas - 1

                DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).FilledAreas(i), 0, 0, False, False, FilledAreasGraphics)


            Next

        Else
            For j As Integer = 0 To lRevNo - 2
                Dim objRev As clsRevision = objRevisions.Revisions(j)
                For i = 0 To objRev.objECAD.Boards(0).nFilledAreas - 1
                    Dim animateFilledAreas As Boolean
                    ' Same de-duplication as for pads: a filled area is drawn from revision j only
                    ' when it is not reported in the later revisions.
                    Dim inLaterRevision As Boolean = objRevisions.InstanceInRevisions(j, i, 0, clsBaseComponent.ComponentType.FilledArea, j + 1, lRevNo - 2)
                    If inLaterRevision = False Then

                        If j = lRevNo - 2 Then
                            animateFilledAreas = clsOptions.Instance.EDMDAnimate
                        Else
                            animateFilledAreas = False
                        End If
                        DrawBaseComponent(objRev.objECAD.Boards(0).FilledAreas(i), 0, 0, False, animateFilledAreas, FilledAreasGraphics)
                    End If

                Next
            Next
        End If
        FilledAreasChanged = False

    End Sub

    ''' <summary>
    ''' Convenience overload that sizes the annotations layer to the control's current Width and
    ''' Height.
    ''' </summary>
    Public Sub DrawAnnotations()

        DrawAnnotations(Width, Height)


    End Sub

    ''' <summary>
    ''' Rebuilds the annotations layer through DrawNote instead of DrawBaseComponent. Notes are
    ''' never animated, and no path collection is cleared for this layer.
    ''' </summary>
    Public Sub DrawAnnotations(ByVal BitmapWidth As Integer, ByVal BitmapHeight As Integer)
        If lShowNotes = False Then Return
        If (AnnotationsBitmap IsNot Nothing) Then
            AnnotationsBitmap.Dispose()
            AnnotationsGraphics.Dispose()
        End If

        AnnotationsBitmap = New Bitmap(BitmapWidth, BitmapHeight)
        AnnotationsGraphics = Graphics.FromImage(AnnotationsBitmap)
        ' This layer passes True to ScaleGraphics, unlike the pads and filled-area layers, which
        ' pass False.
        ScaleGraphics(AnnotationsGraphics, True)

        Dim i As Integer
        If lRevNo < 2 Then


            For i = 0 To objRevisions.latest.objECAD.Boards(0).nNotes - 1

                DrawNote(objRevisions.latest.objECAD.Boards(0).Notes(i), False, False, AnnotationsGraphics, 100)


            Next

        Else
            For j As Integer = 0 To lRevNo - 2
                Dim objRev As clsRevision = objRevisions.Revisions(j)
                For i = 0 To objRev.objECAD.Boards(0).nNotes - 1
                    ' Notes use the same later-revision test as pads, so each note appears once,
                    ' from the latest compared revision that holds it.
                    Dim inLaterRevision As Boolean = objRevisions.InstanceInRevisions(j, i, 0, clsBaseComponent.ComponentType.Note, j + 1, lRevNo - 2)
                    If inLaterRevision = False Then
                        DrawNote(objRev.objECAD.Boards(0).Notes(i), False, False, AnnotationsGraphics, 100)
                    End If

                Next
            Next

        End If

        ' Marks the annotations cache as current.
        AnnotationsChanged = False

    End Sub

    ''' <summary>
    ''' Moves, rotates and optionally mirrors a path in place and returns that same path object.
    ''' Callers that must keep the original pass a Clone, as DrawBaseComponent2 does. The angle is
    ''' in degrees, as Matrix.Rotate expects.
    ''' </summary>
    Private Function TransformGraphicsPath(ByVal path As Drawing2D.GraphicsPath, ByVal angle As Double, ByVal dx As Double, ByVal dy As Double, ByVal reflect As Boolean) As Drawing2D.GraphicsPath
        Dim transform As New Matrix

        ' Translate and Rotate prepend by default, so points are rotated first and then shifted.
        ' For example, with angle 90, dx 5 and dy 0, the point (1,0) becomes (0,1) and then (5,1).
        transform.Translate(CSng(dx), CSng(dy))
        transform.Rotate(CSng(angle))

        ' The mirror is prepended as well, so it acts before the rotation. Angles up to 180 flip
        ' X, and larger angles flip Y instead.
        If reflect = True Then
            If angle <= 180 Then
                transform.Multiply(New Matrix(-1, 0, 0, 1, 0, 0))
            ElseIf angle > 180 Then
                transform.Multiply(New Matrix(1, 0, 0, -1, 0, 0))
            End If
        End If


        'Apply the transformation to the path.
        path.Transform(transform)

        Return path
    End Function


    ''' <summary>
    ''' Decides whether an item is outlined (True) or filled (False). Highlighted terminals and
    ''' Verify items are always outlined. A shape whose first extrusion is a plated or non-plated
    ''' hole is filled. Any other extruded shape is outlined only when its height is 0. A missing
    ''' component, or a shape with no extrusions, falls through to outline.
    ''' </summary>
    Private Function IsWireframe(ByVal bComp As clsBaseComponent, ByVal highlight As Boolean) As Boolean
        If (bComp IsNot Nothing) Then


            ' A terminal that is not highlighted does not stop here; it is judged by its shape
            ' below like any other item.
            If bComp.Type = clsBaseComponent.ComponentType.Terminal And highlight Then
                Return True


            ElseIf (bComp.Type = clsBaseComponent.ComponentType.Verify) Then
                Return True

            ElseIf bComp.Shape Is Nothing = False Then


                ' Only the first extrusion decides, even when the shape has several.
                If bComp.Shape.nExtrusions > 0 Then
                    If bComp.Shape.Extrusions(0).ExtrudeType = clsExtrusion.enmExtrudeType.enPlatedHole Or bComp.Shape.Extrusions(0).ExtrudeType = clsExtrusion.enmExtrudeType.enNonPlatedHole Then
                        Return False
                    End If

                    'should make this single sided pads as zero height are single line segment 
                    Return (bComp.Shape.Height = 0)


                Else
                    Return True
                End If
            End If
        End If
        Return True

    End Function

    ''' <summary>
    ''' Disposes a brush or pen of the last draw before it is replaced. The shared highlight brush
    ''' and pen, which a selected item's draw hands on, are left alone.
    ''' </summary>
    Private Sub DisposeDrawTool(ByVal tool As IDisposable)
        If tool IsNot Nothing AndAlso tool IsNot HighlightBrush AndAlso tool IsNot HighlightPen Then tool.Dispose()
    End Sub

    ''' <summary>
    ''' Draws one instance of a component onto GraphicsIn. It can be called with either the
    ''' component plus InstanceNo, or with objInstance directly. ExtrudeNo 0 means the whole shape;
    ''' n &gt; 0 picks extrusion n (1-based). DrawAnimated lets the change state and FadePercent
    ''' control fading and motion.
    ''' </summary>
    Private Sub DrawBaseComponent2(ByRef objBaseComponentIn As clsBaseComponent, ByVal InstanceNo As Integer, ByVal ExtrudeNo As Integer, ByVal Highlight As Boolean, ByVal DrawAnimated As Boolean, ByVal GraphicsIn As Graphics, Optional ByVal objInstance As clsInstance = Nothing)

        Dim PathIn As GraphicsPath = New GraphicsPath()
        Dim PathOut As GraphicsPath = New GraphicsPath()
        Dim lInBounds As Boolean
        Dim lWireFrameMode As Boolean
        Dim lDrawItem As Boolean
        Dim CGI As New CWGraphicsInfo

        Const lInvertFilteredColourby As Int32 = 100
        Dim lcolour As Int32
        Dim lFilteredOut As Boolean = False

        ' When only the instance is supplied, the component is taken from its parent link. ByRef
        ' hands that component back to the caller.
        If objBaseComponentIn Is Nothing Then
            objBaseComponentIn = objInstance.parentComponent
        End If

        ' When only the component is supplied, the instance is looked up by index, and its parent
        ' link is set so that later code, including the selection matching below, can reach the
        ' component.
        If objInstance Is Nothing Then
            objInstance = objBaseComponentIn.Instances(InstanceNo)
            objInstance.parentComponent = objBaseComponentIn
        End If

        If objInstance Is Nothing Or objBaseComponentIn Is Nothing Then Return

        ' The wireframe choice is made once here and reused for both the highlight and the normal
        ' drawing branches.
        lWireFrameMode = IsWireframe(objBaseComponentIn, Highlight)

        lDrawItem = objBaseComponentIn.Type <> clsBaseComponent.ComponentType.MSSTrace And objBaseComponentIn.Type <> clsBaseComponent.ComponentType.MSSTraceL And objInstance.OnTop <> TopView

        ' Any exception inside this block ends the draw of this item without being reported, so a
        ' bad item leaves the rest of the layer drawing.
        Try
            clsOptions.Instance.PreviewBackground(CGI.bgR, CGI.bgG, CGI.bgB, CGI.bgT)
            ' The background transparency comes as a 0–100 percentage and is scaled to 0–255. The
            ' brush alpha is then 255 minus that value, so 40% becomes 102, giving alpha 153.
            CGI.bgT = CGI.bgT * 2.55
            DisposeDrawTool(CutBackGroundBrush)
            CutBackGroundBrush = New SolidBrush(Color.FromArgb(CInt(255 - CGI.bgT), CGI.bgR, CGI.bgG, CGI.bgB))

            ' Base colours come from the options for this component type. GetGraphicsInfo may then
            ' override them per instance and can veto the draw entirely through DrawItem.
            clsOptions.Instance.GetGeometryColour(True, objBaseComponentIn.Type, CGI.R, CGI.G, CGI.B, CGI.T)

            CGI = GetGraphicsInfo(objBaseComponentIn, objInstance, Highlight, 0, CGI)

            If Not CGI.DrawItem Then Return


            Dim objExtrusions() As clsExtrusion



            ' Sets the fade from the change state. Deleted items fade out as FadePercent rises,
            ' and added items fade in. An added item that is not animated is marked lFilteredOut,
            ' so its fills are skipped while its outlines are still drawn. Other states keep
            ' whatever AlphaPercent GetGraphicsInfo set.
            Select Case objBaseComponentIn.Changed
                Case clsInstance.InstanceChanged.NotChanged
                    CGI.AlphaPercent = 0
                    lFilteredOut = False
                Case clsInstance.InstanceChanged.Deleted
                    If DrawAnimated = True Then
                        CGI.AlphaPercent = 100 - FadePercent
                        lFilteredOut = False
                    Else
                        CGI.AlphaPercent = 0
                        lFilteredOut = False
                    End If
                Case clsInstance.InstanceChanged.Added
                    If DrawAnimated = True Then
                        CGI.AlphaPercent = FadePercent
                        lFilteredOut = False
                    Else
                        CGI.AlphaPercent = 0
                        lFilteredOut = True

                    End If
            End Select

            If IsNothing(objBaseComponentIn.Shape.Extrusions) = False Then

                If objBaseComponentIn.Shape.nBossExtrusions > 1 Then CGI.bgT = 100 - (100 / objBaseComponentIn.Shape.nBossExtrusions)


            End If


            ' Filtered-out instances are made more transparent by adding 100 to the tolerance,
            ' capped at &HDC. So T = 50 becomes 150 (alpha 105), and T = 200 would be 300, so it
            ' is set to 220 (alpha 35).
            If objInstance.IsFilteredOut = True Then


                lcolour = CGI.T                                       'colour in tolerance level
                lcolour = lcolour + lInvertFilteredColourby                                    'Increment Tolerance level
                If lcolour > 255 Then                                'Check Tolerance Range
                    CGI.T = &HDC
                Else
                    CGI.T = lcolour
                End If
            End If

            ' A tolerance of exactly 100 stops the draw here, before any brush or pen is made.
            If CGI.T = 100 Then Return


            CGI.bgT = CGI.bgT + (255 - CGI.bgT) * (CGI.AlphaPercent / 100)



            ' The previous draw's brush and pen are released before new ones replace them. They
            ' use alpha 255 - T, so T = 0 is fully opaque.
            DisposeDrawTool(ComponentBrush)
            ComponentBrush = New SolidBrush(Color.FromArgb(255 - CGI.T, CGI.R, CGI.G, CGI.B))


            DisposeDrawTool(ComponentPen)
            ComponentPen = New Pen(Color.FromArgb(255 - CGI.T, CGI.R, CGI.G, CGI.B), CGI.PenWidth)

            SelectedBrush = HighlightBrush
            SelectedPen = HighlightPen

            ' On the selection layer, a selected instance uses the shared highlight tools for all
            ' three roles. That is why DisposeDrawTool must skip them on the next call.
            If GraphicsIn Is SelectedGraphics And objInstance.Selected = True Then

                ComponentBrush = SelectedBrush
                ComponentPen = SelectedPen
                CutBackGroundBrush = SelectedBrush
            End If


            ' This changes the width of the shared highlight pen for every later user, not just
            ' this item.
            HighlightPen.Width = CGI.PenWidth

            ' With ExtrudeNo 0 the whole extrusion array is used. Otherwise a one-element array is
            ' built from extrusion ExtrudeNo-1, so ExtrudeNo 2 selects Extrusions(1).
            If ExtrudeNo = 0 Then
                objExtrusions = objBaseComponentIn.Shape.Extrusions

            Else 'we only have one extrusion

                ReDim objExtrusions(0)
                objExtrusions(0) = objBaseComponentIn.Shape.Extrusions(ExtrudeNo - 1)
            End If


            ' This loop makes a single pass with i = 0, so only the first entry of objExtrusions
            ' is checked and drawn.
            For i As Integer = 0 To 1 - 1
                lInBounds = False
                ' When every layer is visible, no per-layer test is needed.
                If objRevisions.objECAD.nVisibleLayers = objRevisions.objECAD.nLayers Then
                    lInBounds = True
                Else
                    For j As Integer = 0 To objRevisions.objECAD.nLayers - 1
                        If objRevisions.objECAD.Layers(j).visible = True And (Not IsNothing(objExtrusions)) Then

                            ' Extrusions with both ends tied to layers are in bounds when any
                            ' visible layer index lies between zMinLayer and zMaxLayer, inclusive.
                            If objExtrusions(i).zMinDef <> eLayerDef.NotDefined And objExtrusions(i).zMaxDef <> eLayerDef.NotDefined Then
                                If objExtrusions(i).zMinLayer <= j And objExtrusions(i).zMaxLayer >= j Then
                                    lInBounds = True : Exit For
                                End If

                            Else
                                Dim ZMaxLayer As Double = objRevisions.objECAD.LayerZmax(j)
                                Dim ZMinLayer As Double = objRevisions.objECAD.LayerZmin(j)
                                Dim ZMinCompDef As Double
                                Dim ZMaxCompDef As Double

                                ' Scale and Annotation items take their Z span from the instance's
                                ' absolute Z plus the component height. Other items use the
                                ' extrusion's zMin and zMax.
                                If objBaseComponentIn.Type = clsBaseComponent.ComponentType.Scale Or objBaseComponentIn.Type = clsBaseComponent.ComponentType.Annotation Then
                                    ZMinCompDef = objInstance.ZAbs
                                    ZMaxCompDef = ZMinCompDef + objBaseComponentIn.Height
                                Else
                                    ZMinCompDef = objExtrusions(i).zMin
                                    ZMaxCompDef = objExtrusions(i).zMax
                                End If
                                ' Counts only when one end of the item lies inside the layer's Z
                                ' range. For a layer from 1.0 to 1.6, an item spanning 0.5 to 1.2
                                ' qualifies through its top, while one spanning 0 to 2 has neither
                                ' end inside.
                                If (ZMinCompDef >= ZMinLayer And ZMinCompDef <= ZMaxLayer) Or (ZMaxCompDef >= ZMinLayer And ZMaxCompDef <= ZMaxLayer) Then
                                    lInBounds = True : Exit For
                                End If
                            End If
                        End If
                    Next
                End If

                If (Not IsNothing(objExtrusions)) Then
                    ' A filtered-out extrusion is never drawn, even when its layer is visible.
                    If objExtrusions(i).IsFilteredOut() Then
                        lInBounds = False
                    End If
                End If


                If lInBounds Then
                    PathIn.Reset()

                    PathIn = GetGraphicsPath(objInstance, objBaseComponentIn, ExtrudeNo)
                    If Highlight = True And objBaseComponentIn.Type = clsBaseComponent.ComponentType.Terminal And ExtrudeNo > 0 Then

                    End If
                    ' For a modified item during animation, a clone of the path is shifted by the
                    ' instance location times cos(FadePercent/100·π/2). With Xpos 10, the shift is
                    ' 10 at fade 0, about 7.07 at 50, and 0 at 100. Bottom-side scales and
                    ' annotations are mirrored in X.
                    If objBaseComponentIn.Changed = clsInstance.InstanceChanged.Modified And DrawAnimated = True Then
                        PathIn = TransformGraphicsPath(PathIn.Clone, 0, objInstance.dLocation.Xpos * Math.Cos(FadePercent / 100 * Math.PI / 2), objInstance.dLocation.Ypos * Math.Cos(FadePercent / 100 * Math.PI / 2), (Not objInstance.OnTop) And (objBaseComponentIn.Type = clsBaseComponent.ComponentType.Scale Or objBaseComponentIn.Type = clsBaseComponent.ComponentType.Annotation))
                    End If

                    ' Filtered-out instances are drawn only when lShowFiltered is set.
                    If objInstance.IsFilteredOut = False Or lShowFiltered = True Then

                        ' Registers the selected instance in SelectedInstances unless it, or an
                        ' equivalent entry, is already there. An entry counts as equivalent when
                        ' it has the same Tag text and the same X, Y and Z, and both parents have
                        ' exactly one instance and share an ID. This keeps separate objects for
                        ' the same item from being added twice.
                        If objInstance.Selected Then
                            Dim lSelectedFound As Boolean = True
                            If SelectedInstances.Contains(objInstance) = False Then
                                lSelectedFound = False
                            End If
                            If lSelectedFound = False And SelectedInstances.Count > 0 Then
                                For Each entry As DictionaryEntry In SelectedInstances
                                    Dim selectedEntry As DictionaryEntry = entry
                                    Dim obj As clsInstance = CType(selectedEntry.Key, clsInstance)
                                    If Not IsNothing(obj.Tag) And Not IsNothing(objInstance.Tag) Then
                                        If obj.Tag.ToString = objInstance.Tag.ToString And
                                      obj.Xpos = objInstance.Xpos And
                                      obj.Ypos = objInstance.Ypos And
                                      obj.Zpos = objInstance.Zpos Then
                                            If obj.parentComponent.Instances.Count = 1 And
                                         objInstance.parentComponent.Instances.Count = 1 And
                                         obj.parentComponent.ID = objInstance.parentComponent.ID Then
                                                lSelectedFound = True
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next

                            End If
                            If lSelectedFound = False Then SelectedInstances.Add(objInstance, objBaseComponentIn)
                        End If


                        ' Highlighting ignores the extrusion type and the lFilteredOut flag. It
                        ' simply outlines or fills with the highlight tools.
                        If Highlight = True Then
                            If lWireFrameMode = True Then

                                GraphicsIn.DrawPath(HighlightPen, PathIn)
                            Else
                                GraphicsIn.FillPath(HighlightBrush, PathIn)
                            End If

                        Else

                            If (Not IsNothing(objExtrusions)) Then
                                ' For outlined boss pads with variable widths, each width in
                                ' LineWidths draws one segment between consecutive path points.
                                ' For example, three widths draw segments 0–1, 1–2 and 2–3, so the
                                ' path must hold at least one more point than there are widths.
                                If objExtrusions(i).ExtrudeType = clsExtrusion.enmExtrudeType.enBossPad Then
                                    If lWireFrameMode = True Then
                                        If objExtrusions(i).variableLineWidth = True Then

                                            Dim lPoints As Integer = 0
                                            For l As Integer = 0 To objExtrusions(i).LineWidths.Count - 1
                                                ComponentPen.Width = objExtrusions(i).LineWidths(l)
                                                Dim tmpPath As New Drawing2D.GraphicsPath
                                                tmpPath.AddLine(PathIn.PathPoints(lPoints), PathIn.PathPoints(lPoints + 1))
                                                lPoints = lPoints + 1
                                                GraphicsIn.DrawPath(ComponentPen, tmpPath)

                                            Next


                                        Else


                                            GraphicsIn.DrawPath(ComponentPen, PathIn)
                                        End If
                                    ElseIf lFilteredOut = False Then
                                        ' Filled boss pads use the component colour, unless the
                                        ' item is an added one shown without animation.
                                        GraphicsIn.FillPath(ComponentBrush, PathIn)
                                    End If
                                Else
                                    ' Non-boss extrusions, such as holes, are filled with the
                                    ' background brush when not outlined, so they appear cut out
                                    ' of whatever was drawn beneath them.
                                    If lWireFrameMode = True Then

                                        GraphicsIn.DrawPath(ComponentPen, PathIn)
                                    ElseIf lFilteredOut = False Then
                                        GraphicsIn.FillPath(CutBackGroundBrush, PathIn)
                                    End If
                                End If

                            End If


                        End If    'Highlight

                        Select Case objBaseComponentIn.Type
                            ' Origin axes are drawn only for terminals, scales and annotations.
                            ' When lShowOrigins is off, Exit For leaves the single-pass loop,
                            ' which ends this item's drawing.
                            Case clsBaseComponent.ComponentType.Terminal, clsBaseComponent.ComponentType.Scale, clsBaseComponent.ComponentType.Annotation           'These components have origins drawn
                                Dim x, y, ex, ey As Double
                                If lShowOrigins = False Then Exit For
                                'Draw the origin if _
                                'draw colour origin axes if _ 
                                'option set is on
                                x = 0
                                ' A unit segment along +Y is passed to RotateSegment with the
                                ' instance rotation and then offset by the instance position. At
                                ' rotation 0 with position (10,5), it runs from (10,5) to (10,6)
                                ' and is drawn with rOriginPen.
                                y = 0
                                ex = 0
                                ey = 1

                                RotateSegment(x, y, ex, ey, 0, objInstance.Rotation) ' Rotate the Component Origin by the Instance rotation angle

                                x = x + objInstance.Xpos
                                y = y + objInstance.Ypos
                                ex = ex + objInstance.Xpos
                                ey = ey + objInstance.Ypos

                                PathOut.Reset()
                                PathOut.AddLine(CSng(x), CSng(y), CSng(ex), CSng(ey))
                                GraphicsIn.DrawPath(rOriginPen, PathOut)

                                x = 0
                                y = 0
                                ' The same steps for a unit segment along +X, drawn with
                                ' bOriginPen. At rotation 0 with position (10,5), it runs from
                                ' (10,5) to (11,5).
                                ex = 1
                                ey = 0

                                RotateSegment(x, y, ex, ey, 0, objInstance.Rotation) ' Rotate the Component Origin by the Instance rotation angle
                                x = x + objInstance.Xpos
                                y = y + objInstance.Ypos
                                ex = ex + objInstance.Xpos
                                ey = ey + objInstance.Ypos

                                PathOut.Reset()
                                PathOut.AddLine(CSng(x), CSng(y), CSng(ex), CSng(ey))
                                GraphicsIn.DrawPath(bOriginPen, PathOut)
                            ' Filtered traces get a thin, semi-transparent grey line. Other traces
                            ' get a black underlay first, and the plating pen is then drawn over
                            ' it, so the black shows only where it is wider.
                            Case clsBaseComponent.ComponentType.MSSTrace
                                If objInstance.IsFilteredOut = True Then

                                    Using filteredPen As New Pen(Color.FromArgb(100, 192, 192, 192), 0.2)
                                        GraphicsIn.DrawPath(filteredPen, PathIn)
                                    End Using
                                Else
                                    Using underlayPen As New Pen(Color.Black, 0.3)
                                        GraphicsIn.DrawPath(underlayPen, PathIn)
                                    End Using
                                    GraphicsIn.DrawPath(CGI.PlatingPen, PathIn)
                                End If
                            ' These trace types get a thin black edge over their drawn shape, but
                            ' only when they are neither filtered out nor highlighted.
                            Case clsBaseComponent.ComponentType.MSSTraceL, clsBaseComponent.ComponentType.StripLine


                                If objInstance.IsFilteredOut = False And Highlight = False Then
                                    Using edgePen As New Pen(Color.Black, 0.05)
                                        GraphicsIn.DrawPath(edgePen, PathIn)
                                    End Using

                                End If


                        End Select

                    End If   'IsFilteredOut
                End If    'lInBounds

            Next

        Catch ex As Exception

        End Try


    End Sub

End Class
