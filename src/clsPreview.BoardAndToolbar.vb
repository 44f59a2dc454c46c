' Draws the preview control's layered bitmaps and its selection-filter toolbar, and maps mouse
' positions back to board items. ZoomCentre fits board 0 into the control, and ZoomToWindow
' derives pScale and the translation fields and then marks every layer changed. The Draw methods
' rebuild each layer's bitmap through ScaleGraphics and DrawBaseComponent, either from the latest
' revision or, when lRevNo is 2 or more, by walking the earlier revisions.
' FindDictionaryEntryFromPaths hit-tests a table of GraphicsPath objects at the current scale, and
' GetFilterToolGraphics redraws the icon strip and updates SelectionFilter on clicks.
Option Strict Off
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports cwOPTDEF
Imports cwUDTDEF

Partial Public Class clsPreview
    Inherits UserControl

    ''' <summary>
    ''' Clears every selected instance and rebuilds an empty selection overlay. Suppose more than
    ''' one instance is selected and their count equals the number of instances of the first one's
    ''' parent component. Then the flags are cleared through selectedWithoutEvent rather than
    ''' selected. With one or no selection, fireEvent stays as passed.
    ''' </summary>
    Private Sub DeselectAll(Optional ByVal fireEvent As Boolean = True)
        If Not SelectedInstances Is Nothing Then
            If SelectedInstances.Count > 1 Then
                ' Only the first key's parent is inspected, and the test compares counts, not
                ' membership.
                Dim inst = CType(SelectedInstances.Keys(0), clsInstance)
                If Not IsNothing(inst.parentComponent) Then
                    If Not IsNothing(inst.parentComponent.Instances) Then
                        If (inst.parentComponent.Instances.Count = SelectedInstances.Count) Then
                            fireEvent = False
                        End If
                    End If
                End If

            End If
        End If

        For Each inst As DictionaryEntry In SelectedInstances
            If fireEvent Then
                inst.Key.selected = False
            Else
                inst.Key.selectedWithoutEvent = False
            End If
        Next

        ' Clearing before GetSelectedGraphics(True) means the overlay is recreated blank at the
        ' control's current size.
        SelectedInstances.Clear()
        GetSelectedGraphics(True)
    End Sub

    ''' <summary>
    ''' Returns the first entry of pathTable whose path meets a probe square at (xPos, yPos) and
    ''' whose Z position suits the view. The square is 1/pScale model units on a side, which is one
    ''' screen pixel at the current scale; at pScale 4 it is 0.25 units. Hashtable enumeration order
    ''' is unspecified, so when paths overlap, the entry that wins is not fixed. With no match the
    ''' result is an empty DictionaryEntry whose Key is Nothing.
    ''' </summary>
    Private Function FindDictionaryEntryFromPaths(ByVal xPos As Single, ByVal yPos As Single, ByVal pathTable As Hashtable, ByVal TopView As Boolean) As DictionaryEntry
        Dim isHole As Boolean
        Dim newDic As New DictionaryEntry

        Dim gfxPath As GraphicsPath
        Dim controlGraphics As Graphics

        ' This graphics object only lets Region.IsEmpty be measured under the same scale used for
        ' drawing. It is disposed on both the match and the no-match exit.
        controlGraphics = Me.CreateGraphics

        controlGraphics.ScaleTransform(pScale, pScale)

        Dim inst As clsInstance
        Dim zHeight As Single
        Dim intersectRect As New RectangleF(xPos, yPos, 1 / pScale, 1 / pScale)


        For Each newDic In pathTable

            gfxPath = CType(newDic.Value, GraphicsPath)
            ' A new Region is built for each path and disposed before the next iteration or before
            ' returning.
            Dim theRegion As Region = ClipPathRegion(gfxPath, intersectRect)

            If Not theRegion.IsEmpty(controlGraphics) Then

                inst = CType(newDic.Key, clsInstance)

                zHeight = GetZHeight(inst, isHole)


                ' Top view accepts only items with zHeight above 0, and bottom view only those
                ' at or below 0. Holes and vias, which GetZHeight marks through isHole, match in
                ' either view.
                If (((zHeight > 0) And (TopView = True)) Or ((zHeight <= 0) And (TopView = False)) Or (isHole = True)) Then
                    theRegion.Dispose()
                    controlGraphics.Dispose()
                    Return newDic
                End If
            End If
            theRegion.Dispose()
        Next
        controlGraphics.Dispose()

        Return Nothing
    End Function

    ''' <summary>
    ''' Fits the view to board 0 with a 5% margin on every side. For a board from (0,0) to (100,50),
    ''' the window becomes -5..105 by -2.5..52.5. The results are written to the class fields MinX
    ''' to MaxY before ZoomToWindow is called. Nothing happens when objRevisions is Nothing or there
    ''' are no boards.
    ''' </summary>
    Private Function ZoomCentre(ByVal CentreOnly As Boolean) As Boolean
        If Not objRevisions Is Nothing Then

            If (objRevisions.objECAD.nBoards > 0) Then
                Dim BoardWidth As Double
                Dim BoardHeight As Double

                Dim bounds As RectangleF = GetBoardBounds(objRevisions.objECAD.Boards(0).Shape)

                MinX = bounds.Left
                MinY = bounds.Top
                MaxX = bounds.Right
                MaxY = bounds.Bottom

                BoardWidth = MaxX - MinX
                BoardHeight = MaxY - MinY

                MinX = MinX - (BoardWidth * 0.05)
                MinY = MinY - (BoardHeight * 0.05)
                MaxX = MaxX + (BoardWidth * 0.05)
                MaxY = MaxY + (BoardHeight * 0.05)

                ZoomToWindow(MinX, MinY, MaxX, MaxY, CentreOnly)
            End If
        End If
    End Function

    ''' <summary>
    ''' Sets pScale and the translation fields so that the model window (MinX,MinY)-(MaxX,MaxY) is
    ''' centred in a canvas of the given size. With CentreOnly the existing pScale is kept and only
    ''' the centring is recomputed. Afterwards every layer's Changed flag is set, so the next draw
    ''' rebuilds all bitmaps under the new transform.
    ''' </summary>
    Private Sub ZoomToWindow(ByVal MinX As Double, ByVal MinY As Double, _
                             ByVal MaxX As Double, ByVal MaxY As Double, _
                             ByVal CentreOnly As Boolean, ByVal CanvasHeight As Integer, ByVal CanvasWidth As Integer, ByVal CanvasXOrigin As Integer, ByVal CanvasYOrigin As Integer)

        Dim area As Rectangle
        Dim dX As Single, dy As Single

        If Not objRevisions.objECAD Is Nothing Then


            'Displacement in terms of model units
            Dim DispX As Single, Dispy As Single
            Dim CanvasLenX As Single, CanvasLenY As Single
            Dim CanvasCentreX As Single, CanvasCentreY As Single
            area.Height = CanvasHeight
            area.Width = CanvasWidth
            area.X = CanvasXOrigin
            area.Y = CanvasYOrigin

            CanvasLenX = area.Width
            CanvasLenY = area.Height
            CanvasCentreX = CanvasLenX / 2
            CanvasCentreY = CanvasLenY / 2

            ' The axis that needs more model units per pixel decides the scale, so both extents
            ' fit. For a 110 by 55 window on an 800 by 600 canvas, 110/800 = 0.1375 exceeds 55/600
            ' ≈ 0.0917. So pScale = 1/0.1375 ≈ 7.27, and the vertical axis is left with spare
            ' room.
            If Not CentreOnly Then
                dX = MaxX - MinX
                dy = MaxY - MinY
                'set scaleting such that all the points are shown in picture box
                If ((dX / CanvasLenX) > (dy / CanvasLenY)) Then
                    pScale = 1 / (dX / CanvasLenX)
                Else
                    pScale = 1 / (dy / CanvasLenY)
                End If
            End If

            ' DispX and Dispy reduce to the window centre in scaled units, ((MinX + MaxX) / 2) *
            ' pScale. With MinX -5, MaxX 105 and pScale 7.27, DispX is 50 * 7.27 ≈ 364.
            dX = (MaxX * pScale) - (MinX * pScale)
            dy = (MaxY * pScale) - (MinY * pScale)
            DispX = (dX / 2) + (MinX * pScale)
            Dispy = (dy / 2) + (MinY * pScale)

            'Render in control
            If TopView Then
                xTransform = CanvasCentreX - DispX
            Else
                xTransform = CanvasCentreX + DispX
            End If
            yTransform = CanvasCentreY + Dispy

            ' These simplify to CanvasCentreX + DispX and CanvasCentreY + Dispy, so the text x
            ' transform always matches the bottom-view sign whatever TopView is.
            xTxtTransform = CanvasLenX - (CanvasCentreX - DispX)
            yTxtTransform = CanvasLenY - (CanvasCentreY - Dispy)

            BoardChanged = True
            PlatedHolesChanged = True
            NonPlatedHolesChanged = True
            ViasChanged = True
            TracesChanged = True
            PadsChanged = True
            FilledAreasChanged = True
            ComponentsChanged = True
            OutlinesChanged = True
            AnnotationsChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Fits the window to the whole control with origin (0,0). The full overload takes height
    ''' before width, and this call passes them in that order.
    ''' </summary>
    Private Sub ZoomToWindow(ByVal MinX As Double, ByVal MinY As Double, ByVal MaxX As Double, ByVal MaxY As Double, ByVal CentreOnly As Boolean)
        ZoomToWindow(MinX, MinY, MaxX, MaxY, CentreOnly, Me.Height, Me.Width, 0, 0)
    End Sub

    Public Sub DrawBoard()
        DrawBoard(Me.Width, Me.Height)
    End Sub

    ''' <summary>
    ''' Recreates the board layer at the given size, disposing the previous bitmap and graphics
    ''' first. With lRevNo below 2, only the latest revision's board is drawn, and only if its shape
    ''' has extrusions.
    ''' </summary>
    Public Sub DrawBoard(ByVal BitmapWidth As Integer, ByVal BitmapHeight As Integer)
        If (Not BoardBitmap Is Nothing) Then
            BoardBitmap.Dispose()
            BoardGraphics.Dispose()
        End If

        BoardBitmap = New Bitmap(BitmapWidth, BitmapHeight)
        BoardGraphics = Graphics.FromImage(BoardBitmap)

        ScaleGraphics(BoardGraphics)

        If lRevNo < 2 Then
            If objRevisions.latest.objECAD.Boards(0).Shape.nExtrusions > 0 Then
                DrawBaseComponent(objRevisions.latest.objECAD.Boards(0), 0, 0, False, False, BoardGraphics)
            End If
        Else
            Dim rev As clsRevision

            ' Walks revisions 0 to lRevNo - 2; for lRevNo 4 that is r = 0, 1, 2. A board is
            ' skipped when InstanceInRevisions reports it across revisions r + 1 to lRevNo - 2.
            ' Only the last revision in the loop may animate, according to the EDMDAnimate option.
            For r As Integer = 0 To (lRevNo - 2)
                rev = objRevisions.Revisions(r)
                If rev.objECAD.Boards(0).Shape.nExtrusions > 0 Then
                    If Not objRevisions.InstanceInRevisions(r, 0, 0, clsBaseComponent.ComponentType.BOARD, r + 1, lRevNo - 2) Then
                        Dim animateBoard As Boolean
                        If r = lRevNo - 2 Then
                            animateBoard = clsOptions.Instance.EDMDAnimate
                        Else
                            animateBoard = False
                        End If
                        DrawBaseComponent(rev.objECAD.Boards(0), 0, 0, False, animateBoard, BoardGraphics)
                    End If
                End If
            Next

        End If
    End Sub

    Public Sub DrawComponents()
        DrawComponents(Me.Width, Me.Height)
    End Sub

    ''' <summary>
    ''' Returns a copy of the icon with its alpha scaled by opacity. A new ColorMatrix is the
    ''' identity, so setting Matrix33 only multiplies alpha: at opacity 0.3 a fully opaque pixel
    ''' draws at 30%. On any exception a message box is shown and Nothing is returned. The caller
    ''' owns the returned bitmap.
    ''' </summary>
    Public Function GetBitmapFromIcon(ByVal icon As Icon, ByVal opacity As Single) As Bitmap
        Try
            Dim bmpIcon = icon.ToBitmap()

            Dim bmpNew = New Bitmap(bmpIcon.Width, bmpIcon.Height)
            Using g = Graphics.FromImage(bmpNew)
                Dim colorMatrix = New ColorMatrix()

                colorMatrix.Matrix33 = opacity

                Dim imgAttribute = New ImageAttributes()
                imgAttribute.SetColorMatrix(colorMatrix,
                                            ColorMatrixFlag.[Default],
                                            ColorAdjustType.Bitmap)

                g.DrawImage(bmpIcon,
                            New Rectangle(0, 0, bmpIcon.Width, bmpIcon.Height),
                            0,
                            0,
                            bmpIcon.Width,
                            bmpIcon.Height,
                            GraphicsUnit.Pixel,
                            imgAttribute)
                imgAttribute.Dispose()
            End Using
            bmpIcon.Dispose()

            Return bmpNew
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the strip of eight selection-filter icons along the top of the control and reports
    ''' whether anything changed. With checkMousePosition, hovering over a slot turns on that slot's
    ''' flag in a local copy and swaps in its highlight icon. With hasClicked, the slot's flag is
    ''' instead toggled with Xor and stored into SelectionFilter. Returns FilterToolGraphics when
    ''' something changed, otherwise Nothing.
    ''' </summary>
    Public Function GetFilterToolGraphics(ByVal opacity As Single, ByVal checkMousePosition As Boolean, Optional ByVal hasClicked As Boolean = False) As Graphics
        Dim xPos As Integer
        Dim offset As Integer = 8
        Dim width As Integer = 16
        Dim hidden As Single = 0.3
        Dim filterFlags = SelectionFilter
        Dim selTxt As String = ""
        Dim mousePos As Point = Me.PointToClient(Control.MousePosition)
        Dim compIcon = SelCompIcon
        Dim npthIcon = SelNPTHIcon
        Dim pthIcon = SelPTHIcon
        Dim koIcon = SelKOIcon
        Dim traceIcon = SelTraceIcon
        Dim padIcon = SelPadIcon
        Dim viaIcon = SelViaIcon
        Dim faIcon = SelFAIcon

        ' Slots are incWidth = icon width + 8 pixels apart, starting at xPos. For an 800-pixel
        ' control and 16-pixel icons, xPos = 400 - (64 + 16) = 320, and slot k spans 320 + 24k to
        ' 344 + 24k.
        width = compIcon.Width
        Dim incWidth As Integer = width + offset
        xPos = Me.Width / 2 - ((width * 4) + (offset * 2))

        If checkMousePosition = True Then

            ' The hit area covers the eight slots, from the top edge down to the icon height. The
            ' ElseIf chain picks the first slot whose right edge lies past the mouse, so x = 350
            ' fails the 344 test and lands in slot 1, NPTH.
            If mousePos.X > xPos And mousePos.X < (xPos + incWidth * 8) And mousePos.Y <= compIcon.Height Then
                ' Records that the mouse is over the strip, so the first move off it still
                ' produces one redraw.
                ClearFilterTool = True

                If mousePos.X < (xPos + incWidth) Then
                    If hasClicked Then
                        filterFlags = filterFlags Xor enSelectionFilter.Components
                    Else
                        filterFlags = filterFlags Or enSelectionFilter.Components
                        compIcon = HighCompIcon
                    End If
                    selTxt = sComponents
                ElseIf mousePos.X < (xPos + (incWidth * 2)) Then
                    If hasClicked Then
                        filterFlags = filterFlags Xor enSelectionFilter.NPTH
                    Else
                        filterFlags = filterFlags Or enSelectionFilter.NPTH
                        npthIcon = HighNPTHIcon
                    End If
                    selTxt = sNPTH
                ElseIf mousePos.X < (xPos + (incWidth * 3)) Then
                    If hasClicked Then
                        filterFlags = filterFlags Xor enSelectionFilter.PTH
                    Else
                        filterFlags = filterFlags Or enSelectionFilter.PTH
                        pthIcon = HighPTHIcon
                    End If
                    selTxt = sPTH
                ElseIf mousePos.X < (xPos + (incWidth * 4)) Then
                    If hasClicked Then
                        filterFlags = filterFlags Xor enSelectionFilter.Keepouts
                    Else
                        filterFlags = filterFlags Or enSelectionFilter.Keepouts
                        koIcon = HighKOIcon
                    End If
                    selTxt = sKeepOuts
                ElseIf mousePos.X < (xPos + (incWidth * 5)) Then
                    If hasClicked Then
                        filterFlags = filterFlags Xor enSelectionFilter.Traces
                    Else
                        filterFlags = filterFlags Or enSelectionFilter.Traces
                        traceIcon = HighTraceIcon
                    End If
                    selTxt = sTraces
                ElseIf mousePos.X < (xPos + (incWidth * 6)) Then
                    If hasClicked Then
                        filterFlags = filterFlags Xor enSelectionFilter.Pads
                    Else
                        filterFlags = filterFlags Or enSelectionFilter.Pads
                        padIcon = HighPadIcon
                    End If
                    selTxt = sPads
                ElseIf mousePos.X < (xPos + (incWidth * 7)) Then
                    If hasClicked Then
                        filterFlags = filterFlags Xor enSelectionFilter.FilledAreas
                    Else
                        filterFlags = filterFlags Or enSelectionFilter.FilledAreas
                        faIcon = HighFAIcon
                    End If
                    selTxt = sFilledAreas
                ElseIf mousePos.X < (xPos + (incWidth * 8)) Then
                    If hasClicked Then
                        filterFlags = filterFlags Xor enSelectionFilter.Vias
                    Else
                        filterFlags = filterFlags Or enSelectionFilter.Vias
                        viaIcon = HighViaIcon
                    End If
                    selTxt = sVias
                End If
            Else
                ' Leaving the strip redraws once to drop the hover highlight. Further moves
                ' outside return Nothing before any bitmap is touched.
                If ClearFilterTool Then
                    ClearFilterTool = False
                Else
                    Return Nothing
                End If

            End If
        End If

        ' Only a click commits the change; a hover change stays in the local filterFlags and
        ' affects only this drawing.
        If hasClicked Then
            SelectionFilter = filterFlags
        End If


        If FilterToolGraphics IsNot Nothing Then FilterToolGraphics.Dispose()
        If FilterToolBitmap IsNot Nothing Then FilterToolBitmap.Dispose()
        ' The strip bitmap is as wide as the control and as tall as one icon.
        FilterToolBitmap = New Bitmap(Me.Width, compIcon.Height)
        FilterToolGraphics = Graphics.FromImage(FilterToolBitmap)

        ' An enabled filter is drawn at the given opacity, a disabled one at 30% of it.
        If filterFlags.HasFlag(enSelectionFilter.Components) Then
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(compIcon, opacity), xPos, 0)
        Else
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(compIcon, hidden * opacity), xPos, 0)
        End If

        If filterFlags.HasFlag(enSelectionFilter.NPTH) Then
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(npthIcon, opacity), xPos + incWidth, 0)
        Else
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(npthIcon, hidden * opacity), xPos + incWidth, 0)
        End If


        ' The first two icons use xPos and xPos + incWidth. From here incWidth grows by one slot
        ' before each icon, so icon k lands at xPos + k slots, matching the hit test above.
        incWidth = incWidth + (width + offset)
        If filterFlags.HasFlag(enSelectionFilter.PTH) Then
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(pthIcon, opacity), xPos + incWidth, 0)
        Else
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(pthIcon, hidden * opacity), xPos + incWidth, 0)
        End If

        incWidth = incWidth + (width + offset)
        If filterFlags.HasFlag(enSelectionFilter.Keepouts) Then
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(koIcon, opacity), xPos + incWidth, 0)
        Else
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(koIcon, hidden * opacity), xPos + incWidth, 0)
        End If

        incWidth = incWidth + (width + offset)
        If filterFlags.HasFlag(enSelectionFilter.Traces) Then
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(traceIcon, opacity), xPos + incWidth, 0)
        Else
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(traceIcon, hidden * opacity), xPos + incWidth, 0)
        End If

        incWidth = incWidth + (width + offset)
        If filterFlags.HasFlag(enSelectionFilter.Pads) Then
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(padIcon, opacity), xPos + incWidth, 0)
        Else
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(padIcon, hidden * opacity), xPos + incWidth, 0)
        End If

        incWidth = incWidth + (width + offset)
        If filterFlags.HasFlag(enSelectionFilter.FilledAreas) Then
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(faIcon, opacity), xPos + incWidth, 0)
        Else
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(faIcon, hidden * opacity), xPos + incWidth, 0)
        End If

        incWidth = incWidth + (width + offset)
        If filterFlags.HasFlag(enSelectionFilter.Vias) Then
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(viaIcon, opacity), xPos + incWidth, 0)
        Else
            FilterToolGraphics.DrawImage(GetBitmapFromIcon(viaIcon, hidden * opacity), xPos + incWidth, 0)
        End If

        ' Is compares icon object references, so the frame counts as unchanged only when the same
        ' icons as last time are in place and there was no click. The bitmap has been rebuilt
        ' either way, but in that case the caller gets Nothing.
        If (CurrentCompIcon Is compIcon And
            CurrentFAIcon Is faIcon And
            CurrentKOIcon Is koIcon And
            CurrentNPTHIcon Is npthIcon And
            CurrentPadIcon Is padIcon And
            CurrentPTHIcon Is pthIcon And
            CurrentTraceIcon Is traceIcon And
            CurrentViaIcon Is viaIcon And
            hasClicked = False) Then
            Return Nothing
        Else
            CurrentCompIcon = compIcon
            CurrentFAIcon = faIcon
            CurrentKOIcon = koIcon
            CurrentNPTHIcon = npthIcon
            CurrentPadIcon = padIcon
            CurrentPTHIcon = pthIcon
            CurrentTraceIcon = traceIcon
            CurrentViaIcon = viaIcon

            ' The tooltip appears just below the strip at the mouse x position for 1000
            ' milliseconds.
            If selTxt <> "" Then
                ToolTip1.Show(selTxt, Me, mousePos.X, mousePos.Y + compIcon.Height, 1000)
            End If
            Return FilterToolGraphics
        End If
    End Function

    ''' <summary>
    ''' Returns the graphics for the selection overlay, creating a control-sized, scaled bitmap on
    ''' first use. Passing clearLast discards the existing overlay first, which also resizes it to
    ''' the current control size.
    ''' </summary>
    Public Function GetSelectedGraphics(ByVal clearLast As Boolean) As Graphics
        If clearLast Then
            If Not SelectedBitmap Is Nothing Then
                SelectedBitmap.Dispose()
                SelectedGraphics.Dispose()

                SelectedBitmap = Nothing
                SelectedGraphics = Nothing
            End If
        End If

        If SelectedBitmap Is Nothing Then
            SelectedBitmap = New Bitmap(Me.Width, Me.Height)
            SelectedGraphics = Graphics.FromImage(SelectedBitmap)

            ScaleGraphics(SelectedGraphics)
        End If

        Return SelectedGraphics

    End Function
    ''' <summary>
    ''' Recreates the components layer and a separate reference-designator layer at the given size.
    ''' It follows the same revision walk as DrawBoard, but for every instance of every component.
    ''' Nothing is drawn while lShowComponents is off. Any exception ends the pass silently and
    ''' leaves ComponentsChanged as it was.
    ''' </summary>
    Public Sub DrawComponents(ByVal BitmapWidth As Integer, ByVal BitmapHeight As Integer)
        Try
            If lShowComponents Then
                If (Not ComponentsBitmap Is Nothing) Then
                    ComponentsBitmap.Dispose()
                    ComponentsGraphics.Dispose()

                    ' The path table is emptied only when an old bitmap existed, together with
                    ' that bitmap.
                    If Not ComponentsGraphicsPaths Is Nothing Then
                        ComponentsGraphicsPaths.Clear()
                    End If
                End If

                ComponentsBitmap = New Bitmap(BitmapWidth, BitmapHeight)
                ComponentsGraphics = Graphics.FromImage(ComponentsBitmap)

                ScaleGraphics(ComponentsGraphics)

                If RefDesGraphics IsNot Nothing Then RefDesGraphics.Dispose()
                If RefDesBitmap IsNot Nothing Then RefDesBitmap.Dispose()
                RefDesBitmap = New Bitmap(BitmapWidth, BitmapHeight)
                RefDesGraphics = Graphics.FromImage(RefDesBitmap)

                ' The reference-designator layer gets its own ScaleGraphics call with the extra
                ' True argument, unlike the shape layers.
                ScaleGraphics(RefDesGraphics, True)

                If lRevNo < 2 Then
                    For c As Integer = 0 To objRevisions.latest.objECAD.Boards(0).nComponents - 1
                        For i As Integer = 0 To objRevisions.latest.objECAD.Boards(0).Components(c).nInstances - 1
                            DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).Components(c), i, 0, False, False, ComponentsGraphics)
                            DrawRefDes(objRevisions.latest.objECAD.Boards(0).Components(c), i, 0, True, False)
                        Next
                    Next
                Else
                    Dim rev As clsRevision

                    For r As Integer = 0 To (lRevNo - 2)
                        rev = objRevisions.Revisions(r)

                        For c As Integer = 0 To rev.objECAD.Boards(0).nComponents - 1
                            For i As Integer = 0 To rev.objECAD.Boards(0).Components(c).nInstances - 1
                                ' Both the component index and the instance index are passed, so
                                ' each instance is checked against the later revisions on its own.
                                If Not objRevisions.InstanceInRevisions(r, c, i, clsBaseComponent.ComponentType.COMPONENT, r + 1, lRevNo - 2) Then
                                    Dim animateComps As Boolean
                                    If r = lRevNo - 2 Then
                                        animateComps = clsOptions.Instance.EDMDAnimate
                                    Else
                                        animateComps = False
                                    End If
                                    DrawBaseComponent(rev.objECAD.Boards(0).Components(c), i, 0, False, animateComps, ComponentsGraphics)
                                    DrawRefDes(rev.objECAD.Boards(0).Components(c), i, 0, True, animateComps)
                                End If
                            Next
                        Next

                    Next

                End If

                ComponentsChanged = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub DrawPlatedHoles()
        DrawPlatedHoles(Me.Width, Me.Height)
    End Sub

    ''' <summary>
    ''' Has the same structure as DrawBoard, applied to plated holes, and each hole is drawn as
    ''' instance 0. There is no Try block here, so an exception raised while drawing reaches the
    ''' caller.
    ''' </summary>
    Public Sub DrawPlatedHoles(ByVal BitmapWidth As Integer, ByVal BitmapHeight As Integer)
        If (lShowPlatedHoles = True) Then
            If (Not PlatedHoleBitmap Is Nothing) Then
                PlatedHoleBitmap.Dispose()
                PlatedHoleGraphics.Dispose()

                If Not PlatedHoleGraphicsPaths Is Nothing Then
                    PlatedHoleGraphicsPaths.Clear()
                End If
            End If
            PlatedHoleBitmap = New Bitmap(BitmapWidth, BitmapHeight)
            PlatedHoleGraphics = Graphics.FromImage(PlatedHoleBitmap)

            ScaleGraphics(PlatedHoleGraphics)

            If lRevNo < 2 Then
                For ph As Integer = 0 To objRevisions.latest.objECAD.Boards(0).nPlatedHoles - 1

                    DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).PlatedHoles(ph), 0, 0, False, False, PlatedHoleGraphics)
                Next
            Else
                Dim rev As clsRevision

                For r As Integer = 0 To (lRevNo - 2)
                    rev = objRevisions.Revisions(r)
                    For ph As Integer = 0 To rev.objECAD.Boards(0).nPlatedHoles - 1
                        If Not objRevisions.InstanceInRevisions(r, ph, 0, clsBaseComponent.ComponentType.PLATEDHOLE, r + 1, lRevNo - 2) Then
                            Dim animatePlatedHoles As Boolean
                            If r = lRevNo - 2 Then
                                animatePlatedHoles = clsOptions.Instance.EDMDAnimate
                            Else
                                animatePlatedHoles = False
                            End If
                            DrawBaseComponent(rev.objECAD.Boards(0).PlatedHoles(ph), 0, 0, False, animatePlatedHoles, PlatedHoleGraphics)
                        End If
                    Next
                Next
            End If

            ' The flag is cleared only inside the visibility check, so a hidden layer stays marked
            ' changed until it is shown and drawn.
            PlatedHolesChanged = False
        End If
    End Sub

    ''' <summary>
    ''' Parameterless overload that uses the control's own width and height.
    ''' </summary>
    Public Sub DrawNonPlatedHoles()
        DrawNonPlatedHoles(Me.Width, Me.Height)

    End Sub

End Class
