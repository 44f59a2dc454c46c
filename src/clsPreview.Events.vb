' Handles the preview control's mouse, paint, resize, print and context-menu events, and holds the
' geometry helpers they use. Mouse handlers change the shared view window (MinX, MinY, MaxX, MaxY)
' and then call ZoomToWindow followed by DrawPreview, or track a rubber-band rectangle in
' zWinX1/zWinY1/zWinX2/zWinY2. panMode carries state across calls: MouseDown records the start
' point, MouseMove draws or pans according to the mode, and MouseUp turns the rectangle into a
' zoom window or a selection. Screen-to-world conversions in MouseUp invert the transform that
' ScaleGraphics builds from pScale, xTransform and yTransform, with X mirrored when TopView is
' False.
#Region "Imports"

Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Math
Imports cwUDTDEF
Imports cwOPTDEF


#End Region

Partial Public Class clsPreview
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Rebuilds the transform from scratch: scale first, then translate, because both use
    ''' MatrixOrder.Append. Geometry is flipped in Y, and also in X for the bottom view. Text is
    ''' scaled without a flip, so glyphs stay upright, and uses the text offsets. Example for a top
    ''' view with pScale 2, xTransform 100 and yTransform 300: world (10,20) scales to (20,-40) and
    ''' translates to (120,260). Any exception is swallowed and leaves whatever transform was
    ''' reached.
    ''' </summary>
    Private Sub ScaleGraphics(ByVal GraphicsToScale As Graphics, Optional ByVal ForText As Boolean = False)
        Try
            GraphicsToScale.ResetTransform()
            ' Text uses xTransform in the top view and xTxtTransform in the bottom view, with
            ' yTxtTransform for Y in both.
            If ForText Then
                If TopView Then
                    If pScale <> 0 Then
                        GraphicsToScale.ScaleTransform(pScale, pScale, MatrixOrder.Append)
                    End If
                    GraphicsToScale.TranslateTransform(xTransform, yTxtTransform, MatrixOrder.Append)
                Else
                    If pScale <> 0 Then
                        GraphicsToScale.ScaleTransform(pScale, pScale, MatrixOrder.Append)
                    End If
                    GraphicsToScale.TranslateTransform(xTxtTransform, yTxtTransform, MatrixOrder.Append)
                End If
            Else
                ' A zero pScale skips scaling entirely, because a zero scale would collapse the
                ' matrix. Only the translation is applied in that case.
                If pScale <> 0 Then
                    If TopView Then
                        GraphicsToScale.ScaleTransform(pScale, -pScale, MatrixOrder.Append)
                    Else
                        GraphicsToScale.ScaleTransform(-pScale, -pScale, MatrixOrder.Append)
                    End If
                End If
                GraphicsToScale.TranslateTransform(xTransform, yTransform, MatrixOrder.Append)
            End If
            ' Antialiasing is reapplied on every call because callers may hand in a fresh
            ' Graphics.
            GraphicsToScale.SmoothingMode = SmoothingMode.AntiAlias
        Catch ex As Exception

        End Try
    End Sub

    Private Sub clsPreview_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        ' Forwards the plain click to listeners. It carries no position, because MouseDown has
        ' already recorded that.
        RaiseEvent uMouseClick()
    End Sub


    Private Sub clsPreview_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        ' A middle-button double-click is the only double-click that does anything; it zooms to
        ' the extents.
        If e.Button = Windows.Forms.MouseButtons.Middle Then
            ZoomExtents()
        End If
    End Sub


    ''' <summary>
    ''' Records the drag anchor for each button. MouseMove and MouseUp read zWinX1/zWinY1 as the
    ''' rectangle corner and MouseX/MouseY as the previous position for incremental panning.
    ''' </summary>
    Private Sub clsPreview_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                zWinX1 = e.X
                zWinY1 = e.Y

                ' enPan and enPanZoom only need the anchor. Any other mode, such as window zoom,
                ' also sets the rubber-band dash style and refreshes so an old rectangle is
                ' cleared before the new drag.
                Select Case panMode
                    Case enPanMode.enNone
                        Me.Cursor = Cursors.Default
                    Case enPanMode.enPan
                    Case enPanMode.enPanZoom
                    Case Else
                        If e.Button = Windows.Forms.MouseButtons.Left Then
                            zWinX1 = e.X
                            zWinY1 = e.Y
                            ZoomPen.DashStyle = zWinDashStyle
                        End If
                        Me.Refresh()
                End Select

                MouseX = e.X
                MouseY = e.Y

            Case Windows.Forms.MouseButtons.Right
                ' Right-click cancels any pan or zoom mode. The select-other cursor is left in
                ' place so the context menu's Opening handler can still see it and cycle to the
                ' next item.
                If Me.Cursor IsNot curSelectOther Then
                    Me.Cursor = Cursors.Default
                End If
                panMode = enPanMode.enNone
                RaiseEvent PanModeChanged(enPanMode.enNone)
            ' Middle-button drags pan while panMode is enNone, so this forces that mode and seeds
            ' MouseX/MouseY as the pan anchor.
            Case Windows.Forms.MouseButtons.Middle
                Me.Cursor = Cursors.Default
                panMode = enPanMode.enNone
                RaiseEvent PanModeChanged(enPanMode.enNone)
                MouseX = e.X
                MouseY = e.Y
        End Select
    End Sub

    ''' <summary>
    ''' Dispatches on panMode: middle-drag panning, left-drag pan or pan-zoom, window-zoom rubber
    ''' band, or selection rectangle. Whatever the mode or button, it then asks DrawSelectionFilter
    ''' whether the preview needs to be pushed to the screen.
    ''' </summary>
    Private Sub clsPreview_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Dim deltaX As Single
        Dim deltaY As Single
        Dim xSel As Single
        Dim ySel As Single
        Dim dTemp As Double
        Dim pnSelWin As System.Drawing.Pen = SelectionWindowPen
        Dim brSelWin As System.Drawing.Brush = SelectionWindowBrush

        'Catch MOUSE_MOVE_NO_CLIC
        If e.Button = Windows.Forms.MouseButtons.Left And panMode = enPanMode.enNone Then
            ' A left drag that begins with no mode active becomes a selection drag. MouseUp later
            ' resets the mode to enNone.
            panMode = enPanMode.enSelect
        End If

        Select Case panMode
            Case enPanMode.enNone
                If e.Button = Windows.Forms.MouseButtons.Middle Then
                    Me.Cursor = curTranslate
                    ' The pixel delta is divided by pScale/2 and then halved below, so the window
                    ' moves by exactly pixels/pScale world units. Example with pScale 4: an
                    ' 8-pixel drag gives 8/2 = 4, and 4/2 = 2 world units.
                    deltaX = MouseX - e.X
                    deltaY = MouseY - e.Y
                    deltaX = deltaX / (pScale / 2)
                    deltaY = deltaY / (pScale / 2)
                    MouseX = e.X
                    MouseY = e.Y
                    ' In the top view, dragging left makes deltaX positive and moves the window
                    ' right, so the content follows the mouse. The bottom view is mirrored in X,
                    ' so the sign is reversed there. Y needs no mirror because the screen Y flip
                    ' holds in both views.
                    If TopView Then
                        MinX = MinX + (deltaX / 2)
                        MaxX = MaxX + (deltaX / 2)
                    Else
                        MinX = MinX - (deltaX / 2)
                        MaxX = MaxX - (deltaX / 2)
                    End If
                    MinY = MinY - (deltaY / 2)
                    MaxY = MaxY - (deltaY / 2)
                    ZoomToWindow(MinX, MinY, MaxX, MaxY, False)
                    DrawPreview(False)
                End If
            ' Left-drag equivalent of middle-button panning. In enPanZoom, only the vertical
            ' motion is used to resize the window.
            Case enPanMode.enPan, enPanMode.enPanZoom
                If e.Button = Windows.Forms.MouseButtons.Left Then
                    deltaX = MouseX - e.X
                    deltaY = MouseY - e.Y
                    deltaX = deltaX / (pScale / 2)
                    deltaY = deltaY / (pScale / 2)
                    MouseX = e.X
                    MouseY = e.Y
                    If panMode = enPanMode.enPan Then
                        If TopView Then
                            MinX = MinX + (deltaX / 2)
                            MaxX = MaxX + (deltaX / 2)
                        Else
                            MinX = MinX - (deltaX / 2)
                            MaxX = MaxX - (deltaX / 2)
                        End If
                        MinY = MinY - (deltaY / 2)
                        MaxY = MaxY - (deltaY / 2)
                        ZoomToWindow(MinX, MinY, MaxX, MaxY, False)
                    Else
                        ' Moving the mouse up makes deltaY positive and pulls all four edges
                        ' inward by 2*pixels/pScale, which zooms in. Moving it down zooms out.
                        ' Example with pScale 4: a 4-pixel upward move shrinks each edge by 2, so
                        ' a 0..100 window becomes 2..98.
                        MinX = MinX + deltaY
                        MaxX = MaxX - deltaY
                        MinY = MinY + deltaY
                        MaxY = MaxY - deltaY
                        ' Zooming out far enough can make the edges cross. Swapping them keeps Min
                        ' no greater than Max before the window is passed on.
                        If MinX > MaxX Then
                            dTemp = MinX
                            MinX = MaxX
                            MaxX = dTemp
                        End If
                        If MinY > MaxY Then
                            dTemp = MinY
                            MinY = MaxY
                            MaxY = dTemp
                        End If
                        ZoomToWindow(MinX, MinY, MaxX, MaxY, False)
                    End If
                    DrawPreview(False)
                End If
            ' Draws the zoom rectangle directly on a new screen Graphics. The previous OnScreenDC
            ' is disposed first so only one is held at a time.
            Case enPanMode.enZoomWin
                If e.Button = Windows.Forms.MouseButtons.Left Then
                    If OnScreenDC IsNot Nothing Then OnScreenDC.Dispose()
                    OnScreenDC = Me.CreateGraphics()
                    'Restore underlying image
                    If PreviewBitmap IsNot Nothing Then
                        ' Repainting the whole cached bitmap erases the rectangle drawn on the
                        ' previous move.
                        OnScreenDC.DrawImage(PreviewBitmap, 0, 0)
                    End If

                    xSel = CSng(e.X) - zWinX1
                    ySel = CSng(e.Y) - zWinY1
                    zWinX2 = e.X
                    zWinY2 = e.Y
                    ' The four branches normalise the rectangle so that the top-left corner is the
                    ' smaller coordinate and the width and height passed are non-negative,
                    ' whichever way the user drags.
                    If xSel > 0 Then
                        If ySel > 0 Then
                            OnScreenDC.DrawRectangle(ZoomPen, zWinX1, zWinY1, xSel, ySel)
                        Else
                            OnScreenDC.DrawRectangle(ZoomPen, zWinX1, zWinY2, xSel, -ySel)
                        End If
                    Else
                        If ySel > 0 Then
                            OnScreenDC.DrawRectangle(ZoomPen, zWinX2, zWinY1, -xSel, ySel)
                        Else
                            OnScreenDC.DrawRectangle(ZoomPen, zWinX2, zWinY2, -xSel, -ySel)
                        End If
                    End If
                End If
            ' Draws the selection rectangle onto a copy of the cached bitmap, then puts the result
            ' on screen in one DrawImage. PreviewBitmap itself is never marked. Without a cached
            ' bitmap, it draws straight onto a control Graphics.
            Case enPanMode.enSelect
                If e.Button = Windows.Forms.MouseButtons.Left Then
                    Dim windowGraphics As Graphics = Nothing
                    Dim windowBitmap As Bitmap = Nothing
                    If OnScreenDC IsNot Nothing Then OnScreenDC.Dispose()
                    OnScreenDC = Me.CreateGraphics()
                    'Restore underlying image
                    If PreviewBitmap IsNot Nothing Then
                        windowBitmap = CType(PreviewBitmap.Clone, Bitmap)
                        windowGraphics = Graphics.FromImage(windowBitmap)
                    Else
                        windowGraphics = Me.CreateGraphics
                    End If

                    xSel = CSng(e.X) - zWinX1
                    ySel = CSng(e.Y) - zWinY1
                    zWinX2 = e.X
                    zWinY2 = e.Y
                    ' Dragging right-to-left (start X greater than current X) makes a Cross
                    ' selection with the cross pen and brush. Any other drag is an Area selection.
                    SelectionType = enSelectionType.Area
                    If zWinX1 > zWinX2 Then
                        SelectionType = enSelectionType.Cross
                        brSelWin = CrossSelectionWindowBrush
                        pnSelWin = CrossSelectionWindowPen
                    End If
                    If xSel > 0 Then
                        If ySel > 0 Then
                            windowGraphics.FillRectangle(brSelWin, zWinX1, zWinY1, xSel, ySel)
                            windowGraphics.DrawRectangle(pnSelWin, zWinX1, zWinY1, xSel, ySel)
                        Else
                            windowGraphics.FillRectangle(brSelWin, zWinX1, zWinY2, xSel, -ySel)
                            windowGraphics.DrawRectangle(pnSelWin, zWinX1, zWinY2, xSel, -ySel)
                        End If
                    Else
                        If ySel > 0 Then
                            windowGraphics.FillRectangle(brSelWin, zWinX2, zWinY1, -xSel, ySel)
                            windowGraphics.DrawRectangle(pnSelWin, zWinX2, zWinY1, -xSel, ySel)
                        Else
                            windowGraphics.FillRectangle(brSelWin, zWinX2, zWinY2, -xSel, -ySel)
                            windowGraphics.DrawRectangle(pnSelWin, zWinX2, zWinY2, -xSel, -ySel)
                        End If
                    End If
                    ' Only the bitmap-copy path has a composed image to show; the direct-draw path
                    ' has already painted the screen.
                    If PreviewBitmap IsNot Nothing Then
                        OnScreenDC.DrawImage(windowBitmap, 0, 0)
                        ' Under Mono a Graphics finalized after its bitmap is gone crashes, so
                        ' the copy's Graphics goes first.
                        windowGraphics.Dispose()
                        windowBitmap.Dispose()
                        ' Forces collection after each move so the per-move bitmap clones do not
                        ' pile up between mouse events.
                        GC.Collect()
                    Else
                        windowGraphics.Dispose()
                    End If
                End If
        End Select
        ' Runs on every mouse move, including moves with no button held. The preview is pushed to
        ' the screen only when DrawSelectionFilter returns True.
        If DrawSelectionFilter(1, True, False) Then
            PutPreviewOnScreen()
        End If
    End Sub

    ''' <summary>
    ''' Each wheel event moves every edge by 10% of the current width, whatever the size of Delta.
    ''' The Y edges also use the width, so both axes change by the same world distance. Example: X
    ''' 0..100 zoomed in becomes 10..90 (width 80); zoomed out it becomes -10..110.
    ''' </summary>
    Private Sub clsPreview_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        Dim dXsize As Double
        Dim dZoomChange As Double = 0.1
        Try
            dXsize = Abs(MaxX - MinX)

            ' By default a negative Delta shrinks the window, which zooms in; the
            ' ReverseMouseWheelZoom option swaps the two directions.
            If clsOptions.Instance.ReverseMouseWheelZoom = True Then
                If e.Delta < 0 Then
                    MinX = MinX - (dXsize * dZoomChange)
                    MaxX = MaxX + (dXsize * dZoomChange)
                    MinY = MinY - (dXsize * dZoomChange)
                    MaxY = MaxY + (dXsize * dZoomChange)
                Else
                    MinX = MinX + (dXsize * dZoomChange)
                    MaxX = MaxX - (dXsize * dZoomChange)
                    MinY = MinY + (dXsize * dZoomChange)
                    MaxY = MaxY - (dXsize * dZoomChange)
                End If
            Else
                If e.Delta < 0 Then
                    MinX = MinX + (dXsize * dZoomChange)
                    MaxX = MaxX - (dXsize * dZoomChange)
                    MinY = MinY + (dXsize * dZoomChange)
                    MaxY = MaxY - (dXsize * dZoomChange)
                Else
                    MinX = MinX - (dXsize * dZoomChange)
                    MaxX = MaxX + (dXsize * dZoomChange)
                    MinY = MinY - (dXsize * dZoomChange)
                    MaxY = MaxY + (dXsize * dZoomChange)
                End If
            End If

            ' Exceptions from the zoom or redraw are swallowed, so a failed wheel step leaves the
            ' edges already changed above.
            ZoomToWindow(MinX, MinY, MaxX, MaxY, False)
            DrawPreview(False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Finishes the drag started in MouseDown. A window zoom converts the rubber-band corners to
    ''' world coordinates and zooms to them. A selection drag converts them and runs area selection
    ''' over each enabled filter category.
    ''' </summary>
    Private Sub clsPreview_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Dim dTemp As Double
        Dim StartX As Single
        Dim StartY As Single
        Dim EndX As Single
        Dim EndY As Single
        Dim SelStartX As Single
        Dim SelStartY As Single
        If e.Button = Windows.Forms.MouseButtons.Middle Then
            Me.Cursor = Cursors.Default
        End If

        ' panMode is left at enZoomWin here, so a following left drag draws another zoom
        ' rectangle.
        If panMode = enPanMode.enZoomWin Then

            If TopView Then
                ' Inverts ScaleGraphics for the top view: world x = (screen x - xTransform)/pScale
                ' and world y = (yTransform - screen y)/pScale. Example with pScale 2, xTransform
                ' 100 and yTransform 300: screen (120,260) maps to world (10,20).
                MinX = (zWinX1 / pScale) - (xTransform / pScale)
                MinY = -((zWinY1 / pScale) - (yTransform / pScale))
                MaxX = (zWinX2 / pScale) - (xTransform / pScale)
                MaxY = -((zWinY2 / pScale) - (yTransform / pScale))
            Else
                MinX = (zWinX1 / pScale) - (xTransform / pScale)
                MinY = -((zWinY1 / pScale) - (yTransform / pScale))
                MaxX = (zWinX2 / pScale) - (xTransform / pScale)
                MaxY = -((zWinY2 / pScale) - (yTransform / pScale))
            End If

            ' In the bottom view the screen X axis is mirrored, so X is negated. The Y values are
            ' also exchanged; the sort below orders them in any case.
            If TopView = False Then
                dTemp = MinY
                MinX = -MinX
                MinY = MaxY
                MaxX = -MaxX
                MaxY = dTemp
            End If

            ' The user may drag in any direction, so both axes are sorted to give Min no greater
            ' than Max.
            If MinX > MaxX Then
                dTemp = MinX
                MinX = MaxX
                MaxX = dTemp
            End If
            If MinY > MaxY Then
                dTemp = MinY
                MinY = MaxY
                MaxY = dTemp
            End If
            ZoomToWindow(MinX, MinY, MaxX, MaxY, False)
            DrawPreview(False)

        ElseIf panMode = enPanMode.enSelect Then
            ' Resetting the mode here ends the selection drag; MouseMove turns the next left drag
            ' with no mode back into a selection.
            panMode = enPanMode.enNone
            ' Uses the same screen-to-world inversion as the window zoom, with X negated for the
            ' bottom view. Start and end are kept separate so that Abs of their difference gives
            ' the rectangle size.
            StartX = ((zWinX1 - xTransform) / pScale)
            StartY = ((yTransform - zWinY1) / pScale)
            EndX = ((zWinX2 - xTransform) / pScale)
            If Not TopView Then
                StartX = StartX * -1
                EndX = EndX * -1
            End If
            EndY = ((yTransform - zWinY2) / pScale)

            ' The selection rectangle's origin is the smaller corner on each axis, and its width
            ' and height are absolute differences, so every drag direction gives the same
            ' rectangle.
            If StartX > EndX Then
                SelStartX = EndX
            Else
                SelStartX = StartX
            End If
            If StartY > EndY Then
                SelStartY = EndY
            Else
                SelStartY = StartY
            End If

            If OnScreenDC IsNot Nothing Then OnScreenDC.Dispose()
            OnScreenDC = Me.CreateGraphics()
            ' The previous selection is cleared first, so a new drag replaces it rather than
            ' adding to it.
            DeselectAll(True)
            LastSelectionType = enSelectionFilter.Off

            ' Selection events are queued while the categories are processed and fired once by
            ' FireEventQueue below, before queuing is turned off again.
            clsSelectionManager.QueueEvents = True
            ' Components, NPTH, PTH, Keepouts and Traces each add their flag to LastSelectionType
            ' whenever SelectInstances reports a hit.
            If SelectionFilter.HasFlag(enSelectionFilter.Components) Then
                If SelectInstances(New RectangleF(SelStartX, SelStartY, Math.Abs(EndX - StartX), Math.Abs(EndY - StartY)), ComponentsGraphicsPaths, False) Then
                    LastSelectionType = LastSelectionType Or enSelectionFilter.Components
                End If
            End If
            If SelectionFilter.HasFlag(enSelectionFilter.NPTH) Then
                If SelectInstances(New RectangleF(SelStartX, SelStartY, Math.Abs(EndX - StartX), Math.Abs(EndY - StartY)), NonPlatedGraphicsPaths, True) Then
                    LastSelectionType = LastSelectionType Or enSelectionFilter.NPTH
                End If
            End If
            If SelectionFilter.HasFlag(enSelectionFilter.PTH) Then
                If SelectInstances(New RectangleF(SelStartX, SelStartY, Math.Abs(EndX - StartX), Math.Abs(EndY - StartY)), PlatedHoleGraphicsPaths, True) Then
                    LastSelectionType = LastSelectionType Or enSelectionFilter.PTH
                End If
            End If
            If SelectionFilter.HasFlag(enSelectionFilter.Keepouts) Then
                If SelectInstances(New RectangleF(SelStartX, SelStartY, Math.Abs(EndX - StartX), Math.Abs(EndY - StartY)), OutlinesGraphicsPaths, False) Then
                    LastSelectionType = LastSelectionType Or enSelectionFilter.Keepouts
                End If
            End If
            If SelectionFilter.HasFlag(enSelectionFilter.Traces) Then
                If SelectInstances(New RectangleF(SelStartX, SelStartY, Math.Abs(EndX - StartX), Math.Abs(EndY - StartY)), TracesGraphicsPaths, False) Then
                    LastSelectionType = LastSelectionType Or enSelectionFilter.Traces
                End If
            End If
            ' Pads, Vias and FilledAreas record their flag only while LastSelectionType is still
            ' Off, so at most one of them is recorded, and only when none of the earlier
            ' categories hit. Because And does not short-circuit, SelectInstances still runs for
            ' each of them.
            If SelectionFilter.HasFlag(enSelectionFilter.Pads) Then
                If SelectInstances(New RectangleF(SelStartX, SelStartY, Math.Abs(EndX - StartX), Math.Abs(EndY - StartY)), PadsGraphicsPaths, False) And LastSelectionType = enSelectionFilter.Off Then
                    LastSelectionType = LastSelectionType Or enSelectionFilter.Pads
                End If
            End If
            If SelectionFilter.HasFlag(enSelectionFilter.Vias) Then
                If SelectInstances(New RectangleF(SelStartX, SelStartY, Math.Abs(EndX - StartX), Math.Abs(EndY - StartY)), ViasGraphicsPaths, True) And LastSelectionType = enSelectionFilter.Off Then
                    LastSelectionType = LastSelectionType Or enSelectionFilter.Vias
                End If
            End If
            If SelectionFilter.HasFlag(enSelectionFilter.FilledAreas) Then
                If SelectInstances(New RectangleF(SelStartX, SelStartY, Math.Abs(EndX - StartX), Math.Abs(EndY - StartY)), FilledAreaGraphicsPaths, False) And LastSelectionType = enSelectionFilter.Off Then
                    LastSelectionType = LastSelectionType Or enSelectionFilter.FilledAreas
                End If
            End If

            clsSelectionManager.FireEventQueue()
            clsSelectionManager.QueueEvents = False
            ' The preview is pushed to the screen only when revisions are loaded.
            If Not IsNothing(objRevisions) Then
                PutPreviewOnScreen()
            End If

        End If
    End Sub

    Private Sub clsPreview_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' While mouseUpTimer is running, a left-button resize is in progress, and painting from
        ' the stale bitmap is skipped.
        If mouseUpTimer.Enabled = False Then
            ' Keeps the paint Graphics as OnScreenDC for other drawing code in the class.
            OnScreenDC = e.Graphics()
            If PreviewBitmap IsNot Nothing Then
                OnScreenDC.DrawImage(PreviewBitmap, 0, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Redraws the preview to fit the new size. If it is zoomed to extents, it recentres first.
    ''' Nothing is redrawn when there is no cached bitmap.
    ''' </summary>
    Private Sub clsPreview_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        'for MDI window AP #3848
        If UseNew Then
            ' With UseNew set, a resize while only the left button is down starts mouseUpTimer and
            ' returns at once, so no redraw runs during the drag. Any other resize stops the timer
            ' and redraws.
            If Me.MouseButtons = MouseButtons.Left Then
                mouseUpTimer.Start()
                Return
            Else
                mouseUpTimer.Stop()
            End If
        End If

        If Not PreviewBitmap Is Nothing Then
            If ZoomedToExtents Then
                ZoomCentre(False)
            End If
            Cursor.Current = Cursors.WaitCursor
            DrawPreview(False)
            Cursor.Current = Cursors.Default
        End If
    End Sub


#Region "Printing"
    ''' <summary>
    ''' Prints a single page, since HasMorePages is left at its default. It points OnScreenDC at the
    ''' printer Graphics, fits the current view window to the page area, then renders.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Dim PageHeight As Integer
        Dim PageWidth As Integer
        Dim LeftMargin As Integer
        Dim BottomMargin As Integer
        With PrintDocument1.DefaultPageSettings
            ' The printable height and width are the paper size less only the top and right
            ' margins. The left and bottom margins are passed separately to ZoomToWindow.
            PageHeight = .PaperSize.Height - .Margins.Top
            PageWidth = .PaperSize.Width - .Margins.Right
            LeftMargin = .Margins.Left
            BottomMargin = .Margins.Bottom
        End With
        ' Landscape swaps the two dimensions. Example: a page height of 1000 and width of 750
        ' become 750 and 1000.
        If PrintDocument1.DefaultPageSettings.Landscape Then
            Dim Temp As Integer = PageHeight
            PageHeight = PageWidth
            PageWidth = Temp
        End If
        OnScreenDC = e.Graphics
        ZoomToWindow(MinX, MinY, MaxX, MaxY, False, PageHeight, PageWidth, LeftMargin, BottomMargin)
        PrintPreviewImage(OnScreenDC, PageHeight, PageWidth)
    End Sub

    ''' <summary>
    ''' Printing left the zoom fitted to the page and OnScreenDC on the printer, so the screen zoom
    ''' is recomputed from the unchanged view window and redrawn.
    ''' </summary>
    Private Sub PrintDocument1_EndPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles PrintDocument1.EndPrint
        Cursor.Current = Cursors.WaitCursor
        ZoomToWindow(MinX, MinY, MaxX, MaxY, False)
        DrawPreview(False)
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Returns True when the dialog is cancelled as well as after printing, and False only when an
    ''' exception is caught.
    ''' </summary>
    Public Function PrintImage() As Boolean
        Try
            If PrintDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' Mono keeps the controller of an earlier preview on the document, which would
                ' send this job to the preview instead of the printer.
                PrintDocument1.PrintController = New System.Drawing.Printing.StandardPrintController
                PrintDocument1.Print()
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False only when an exception is caught.
    ''' </summary>
    Public Function ShowPrintPreview() As Boolean
        Try
            ' Mono previews through the controller left by an earlier print unless there is none.
            PrintDocument1.PrintController = Nothing
            PrintPreviewDialog1.ShowDialog()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Passes the document's settings into the dialog and stores the dialog's settings back only on
    ''' OK. A cancel therefore keeps the previous settings.
    ''' </summary>
    Public Function ShowPageSetup() As Boolean
        Try
            PageSetupDialog1.PageSettings = PrintDocument1.DefaultPageSettings
            If PageSetupDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                PrintDocument1.DefaultPageSettings = PageSetupDialog1.PageSettings
            End If
            Return True
        Catch
            Return False
        End Try
    End Function
#End Region

#Region "Right Click Menu"
    ''' <summary>
    ''' Sets the menu state each time it opens: only the view side not currently shown is enabled,
    ''' selection-only items appear only with a selection, and their enabled state is set by
    ''' setPreviewContextMenu.
    ''' </summary>
    Private Sub mnuContextMenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mnuContextMenu.Opening
        Dim bVisible As Boolean

        If TopView Then
            mnuTopView.Enabled = False
            mnuBottomView.Enabled = True
        Else
            mnuTopView.Enabled = True
            mnuBottomView.Enabled = False
        End If

        bVisible = (SelectedInstances.Count > 0)

        mnuZoomSelection.Visible = bVisible
        mnuSelSeperator1.Visible = bVisible
        mnuFilterIn.Visible = bVisible
        mnuFilterOut.Visible = bVisible
        mnuSelectSeperator2.Visible = bVisible
        mnuProperties.Visible = bVisible
        mnuSelSeperator3.Visible = bVisible

        mnuBuildInCAD.Visible = bVisible
        mnuSelectOther.Visible = bVisible

        setPreviewContextMenu()
        ' In select-other mode the menu is cancelled and a right-click instead calls SelectNext.
        ' MouseDown keeps this cursor so the check here still sees it.
        If Me.Cursor Is curSelectOther Then
            e.Cancel = True
            SelectNext()
        End If
    End Sub

    ''' <summary>
    ''' Sets the Filter In/Out and Build in CAD items for the current selection. EDMD files with
    ''' more than one revision use the first comma-separated field of each item's tree-node Tag; any
    ''' other case defers to setPreviewContextMenuForSingleTreeView. Nothing changes when the
    ''' selection is empty.
    ''' </summary>
    Private Sub setPreviewContextMenu()
        Dim inode As TreeNode
        Dim nRefDesSmallest As Integer = 0
        Dim hideFilterAndBuild As Boolean = False
        Dim inst As clsInstance
        Dim FilteredOutCount As Integer = 0

        If SelectedInstances.Count > 0 Then
            ' This reads objRevisions, so it is expected to be set whenever anything is selected.
            If EDMD.EDMDMain.IsEDMDFile(objRevisions.ECADFilePath) Then
                'this is an EDMD file
                If objRevisions.nRevisions = 1 Then
                    setPreviewContextMenuForSingleTreeView()
                Else
                    If SelectedInstances.Count = 1 Then
                        inst = SelectedInstances.Keys(0)
                        inode = inst.Tag
                        If inode IsNot Nothing Then
                            ' TryParse leaves 0 when the field is not an integer, which counts as
                            ' not greater than 1.
                            Integer.TryParse(inode.Tag.ToString.Split(",")(0), nRefDesSmallest)
                            ' A value above 1 hides the filter and build items with their
                            ' separators instead of disabling them.
                            If nRefDesSmallest > 1 Then
                                mnuFilterIn.Visible = False
                                mnuFilterOut.Visible = False
                                mnuSelectSeperator2.Visible = False
                                mnuBuildInCAD.Visible = False
                                mnuSelSeperator3.Visible = False
                            Else
                                If inst.IsFilteredOut() Then
                                    mnuFilterOut.Enabled = False
                                    mnuFilterIn.Enabled = True
                                Else
                                    mnuFilterOut.Enabled = True
                                    mnuFilterIn.Enabled = False
                                End If
                            End If
                        Else
                            ' A single item with no tree node can neither be filtered in nor out.
                            mnuFilterIn.Enabled = False
                            mnuFilterOut.Enabled = False
                        End If
                        ' Build in CAD is only offered for multiple selections.
                        mnuBuildInCAD.Enabled = False
                    ElseIf SelectedInstances.Count > 1 Then
                        ' Stops at the first item whose value exceeds 1, since one such item is
                        ' enough to hide the filter and build items.
                        For nInstIdx As Integer = 0 To SelectedInstances.Count - 1
                            inst = SelectedInstances.Keys(nInstIdx)
                            inode = inst.Tag
                            ' An item with no tree node counts as 1 or less.
                            If inode IsNot Nothing Then Integer.TryParse(inode.Tag.ToString.Split(",")(0), nRefDesSmallest)
                            If nRefDesSmallest > 1 Then
                                hideFilterAndBuild = True
                                Exit For
                            End If
                        Next

                        If hideFilterAndBuild = True Then
                            mnuFilterIn.Visible = False
                            mnuFilterOut.Visible = False
                            mnuSelectSeperator2.Visible = False
                            mnuBuildInCAD.Visible = False
                            mnuSelSeperator3.Visible = False
                        Else
                            ' Counts the filtered-out items so that each Filter item is enabled
                            ' only when it would change something.
                            For nIdx As Integer = 0 To SelectedInstances.Count - 1
                                inst = SelectedInstances.Keys(nIdx)
                                If inst.IsFilteredOut() Then
                                    FilteredOutCount += 1
                                End If
                            Next
                            ' With Option Strict Off, a nonzero count is True. All filtered out
                            ' enables only Filter In, some enables both, and none enables only
                            ' Filter Out.
                            If FilteredOutCount Then
                                If FilteredOutCount = SelectedInstances.Count Then
                                    mnuFilterOut.Enabled = False
                                    mnuFilterIn.Enabled = True
                                Else
                                    mnuFilterOut.Enabled = True
                                    mnuFilterIn.Enabled = True
                                End If
                            Else
                                mnuFilterOut.Enabled = True
                                mnuFilterIn.Enabled = False
                            End If
                        End If
                        'get the number of selected items that are CO or BD
                        If objRevisions.nSelectedItemsOfType("CO") + objRevisions.nSelectedItemsOfType("BD") = objRevisions.nSelectedItems Then
                            'all the selected items are CO or BD
                            mnuBuildInCAD.Enabled = True
                        Else
                            'at least one of the items is not either CO or BD
                            mnuBuildInCAD.Enabled = False
                        End If
                    End If
                End If
            Else
                setPreviewContextMenuForSingleTreeView()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Applies the filter and build rules with no tree-node test beyond the single-item Tag check.
    ''' A single item enables exactly one Filter item according to its filtered state, and Build in
    ''' CAD needs a multiple selection.
    ''' </summary>
    Private Sub setPreviewContextMenuForSingleTreeView()
        Dim inst As clsInstance
        Dim FilteredOutCount As Integer = 0
        If SelectedInstances.Count = 1 Then
            'Only one item selected
            inst = SelectedInstances.Keys(0)

            ' A single item without a Tag has both Filter items disabled.
            If inst.Tag IsNot Nothing Then
                If inst.IsFilteredOut() Then
                    mnuFilterOut.Enabled = False
                    mnuFilterIn.Enabled = True
                Else
                    mnuFilterOut.Enabled = True
                    mnuFilterIn.Enabled = False
                End If
            Else
                mnuFilterOut.Enabled = False
                mnuFilterIn.Enabled = False
            End If
            mnuBuildInCAD.Enabled = False
        ElseIf SelectedInstances.Count > 1 Then
            'More than on item selected
            'Determine is there are any filtered out, if not
            'Disable Filter Out
            For nIdx As Integer = 0 To SelectedInstances.Count - 1
                inst = SelectedInstances.Keys(nIdx)
                If inst.IsFilteredOut() Then
                    FilteredOutCount += 1
                End If
            Next
            ' Same rule as in the multi-revision branch: all filtered out enables only Filter In,
            ' a mix enables both, and none enables only Filter Out.
            If FilteredOutCount Then
                If FilteredOutCount = SelectedInstances.Count Then
                    mnuFilterOut.Enabled = False
                    mnuFilterIn.Enabled = True
                Else
                    mnuFilterOut.Enabled = True
                    mnuFilterIn.Enabled = True
                End If
            Else
                mnuFilterOut.Enabled = True
                mnuFilterIn.Enabled = False
            End If
            'get the number of selected items that are CO or BD
            If objRevisions.nSelectedItemsOfType("CO") + objRevisions.nSelectedItemsOfType("BD") = objRevisions.nSelectedItems Then
                'all the selected items are CO or BD
                mnuBuildInCAD.Enabled = True
            Else
                'at least one of the items is not either CO or BD
                mnuBuildInCAD.Enabled = False
            End If
        End If
    End Sub

    Private Sub mnuZoomToFit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuZoomToFit.Click
        ZoomExtents()
    End Sub

    Private Sub mnuZoomToArea_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuZoomToArea.Click
        ZoomWindow(True)
    End Sub

    Private Sub mnuZoomInOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuZoomInOut.Click
        ZoomView(True)
    End Sub

    Private Sub mnuPan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPan.Click
        PanView(True)
    End Sub

    ''' <summary>
    ''' Switches to the top side and then tells listeners, so anything tracking the board side stays
    ''' in step with the menu.
    ''' </summary>
    Private Sub mnuTopView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTopView.Click
        ShowFront(True)
        RaiseEvent BoardSideChanged(True)
    End Sub

    ''' <summary>
    ''' Same as the top-view handler, but for the bottom side.
    ''' </summary>
    Private Sub mnuBottomView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBottomView.Click
        ShowFront(False)
        RaiseEvent BoardSideChanged(False)
    End Sub

#End Region


#Region "Utilities"
    ''' <summary>
    ''' Builds a path for each extrusion, offset by the geometry's Xpos/Ypos, and returns the
    ''' bounding box with the largest area. The strict comparison keeps the first on a tie. With no
    ''' extrusions, or only zero-area ones, it returns an empty RectangleF.
    ''' </summary>
    Private Function GetBoardBounds(ByVal objGeometryIn As clsBaseGeometry) As RectangleF
        Dim grPath As New GraphicsPath()
        Dim boundRect As RectangleF
        Dim MaxArea As RectangleF = New RectangleF()
        Dim newX1 As Double, newX2 As Double
        Dim newY1 As Double, newY2 As Double
        Dim iAngle As Double
        Dim Px As Double, Py As Double, R As Double, StartAngle As Double, SweepAngle As Double

        ' grPath is reset per extrusion, so each bounding box covers one extrusion only.
        For i As Integer = 0 To objGeometryIn.nExtrusions - 1
            grPath.Reset()
            For j As Integer = 0 To objGeometryIn.Extrusions(i).nLineSegments - 1
                ' Each coordinate is rounded to Single precision before and after the offset,
                ' matching the Single values that GraphicsPath takes.
                newX1 = CType(objGeometryIn.Extrusions(i).LineSegments(j).x1, Single)
                newY1 = CType(objGeometryIn.Extrusions(i).LineSegments(j).y1, Single)
                newX2 = CType(objGeometryIn.Extrusions(i).LineSegments(j).x2, Single)
                newY2 = CType(objGeometryIn.Extrusions(i).LineSegments(j).y2, Single)
                iAngle = objGeometryIn.Extrusions(i).LineSegments(j).IncludeAngle

                newX1 = CType(newX1 + objGeometryIn.Xpos, Single)
                newY1 = CType(newY1 + objGeometryIn.Ypos, Single)
                newX2 = CType(newX2 + objGeometryIn.Xpos, Single)
                newY2 = CType(newY2 + objGeometryIn.Ypos, Single)
                ' Lines are added directly and arcs are converted to an ellipse rectangle and
                ' angles. Any other segment type is a full circle of the segment's Diameter
                ' centred on (x1, y1).
                Select Case objGeometryIn.Extrusions(i).LineSegments(j).segType
                    Case clsLineSegment.enumsegType.enLine
                        grPath.AddLine(CType(newX1, Single), CType(newY1, Single), CType(newX2, Single), CType(newY2, Single))
                    Case clsLineSegment.enumsegType.enArc
                        CalcArcParameters(newX1, newY1, newX2, newY2, iAngle, Px, Py, R, StartAngle, SweepAngle)
                        grPath.AddArc(CType(Px, Single), CType(Py, Single), CType(R * 2, Single), CType(R * 2, Single), CType(StartAngle, Single), CType(SweepAngle, Single))
                    Case Else
                        R = CType(objGeometryIn.Extrusions(i).LineSegments(j).Diameter / 2, Single)
                        grPath.AddEllipse(CType(newX1 - R, Single), CType(newY1 - R, Single), CType(R * 2, Single), CType(R * 2, Single))
                End Select
            Next
            boundRect = grPath.GetBounds
            ' Compares bounding-box areas, not the areas enclosed by the paths.
            If MaxArea.Width * MaxArea.Height < boundRect.Width * boundRect.Height Then
                MaxArea = boundRect
            End If
        Next
        Return MaxArea
    End Function

    ''' <summary>
    ''' Rotates both endpoints anticlockwise about the origin by RotationAngle degrees, rounding the
    ''' results to Single. In the bottom view it then mirrors X and negates IncludeAngle, because
    ''' mirroring reverses an arc's direction. Example: (1,0)-(2,0) rotated by 90 gives about
    ''' (0,1)-(0,2); in the bottom view the arc's IncludeAngle of 90 becomes -90.
    ''' </summary>
    Private Sub RotateSegment(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef IncludeAngle As Double, ByVal RotationAngle As Double)
        Dim rx1 As Double
        Dim ry1 As Double
        Dim rx2 As Double
        Dim ry2 As Double

        ' A 360 rotation in the top view returns with every argument unchanged. The bottom view
        ' still mirrors it below.
        If RotationAngle = 360 AndAlso TopView Then Return

        ' Degrees are converted to radians; 90 becomes PI/2.
        RotationAngle = RotationAngle / 180 * PI
        rx1 = CType(x1 * Math.Cos(RotationAngle) - y1 * Math.Sin(RotationAngle), Single)
        ry1 = CType(y1 * Math.Cos(RotationAngle) + x1 * Math.Sin(RotationAngle), Single)
        rx2 = CType(x2 * Math.Cos(RotationAngle) - y2 * Math.Sin(RotationAngle), Single)
        ry2 = CType(y2 * Math.Cos(RotationAngle) + x2 * Math.Sin(RotationAngle), Single)
        If TopView = False Then
            rx1 = -rx1
            rx2 = -rx2
            IncludeAngle = -IncludeAngle
        End If
        x1 = rx1
        y1 = ry1
        x2 = rx2
        y2 = ry2
    End Sub

    ''' <summary>
    ''' Converts an arc given by its endpoints and included angle into what GraphicsPath.AddArc
    ''' takes: the top-left corner of the bounding square, the radius, a start angle and a sweep.
    ''' The sign of IncludeAngle picks the centre's side through ArcCentre and is kept as the sweep.
    ''' </summary>
    Private Sub CalcArcParameters(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal IncludeAngle As Double,
                                  ByRef Px As Double, ByRef Py As Double, ByRef R As Double, ByRef StartAngle As Double, ByRef SweepAngle As Double)
        Dim Centrex As Double
        Dim Centrey As Double
        Dim StartX As Double
        Dim StartY As Double
        Dim ChordX As Double
        Dim ChordY As Double

        If IncludeAngle < 0 Then
            ArcCentre(x1, y1, x2, y2, Abs(IncludeAngle), -1, Centrex, Centrey)
        Else
            ArcCentre(x1, y1, x2, y2, Abs(IncludeAngle), 1, Centrex, Centrey)
        End If
        StartX = x1
        StartY = y1

        ChordX = StartX - Centrex
        ChordY = StartY - Centrey
        ' The radius is the distance from the centre to the start point, rounded to Single.
        R = CType(Sqrt((ChordX * ChordX) + (ChordY * ChordY)), Single)

        ' ChordX/ChordY are reused to hold the leftmost point of the circle, which serves as the
        ' reference direction for the start angle.
        ChordX = Centrex - R 'Left
        ChordY = Centrey
        ' VectorAngle measures from the left direction, so subtracting it from 180 gives the start
        ' point's angle from the +X direction, in 0 to 360. Example with centre (0,0): start (R,0)
        ' gives 180-180 = 0, start (0,R) gives 180-90 = 90, and start (0,-R) gives 180+90 = 270.
        StartAngle = CType(180 - VectorAngle(ChordX, ChordY, Centrex, Centrey, StartX, StartY), Single)
        SweepAngle = CType(IncludeAngle, Single)

        ' The bounding square's top-left is (centre x - R, centre y - R), with a side of 2R added
        ' by the caller.
        Px = ChordX
        Py = ChordY - R
    End Sub

    'AP #3781
    Private Function VectorAngle(ByVal Ax As Double, ByVal Ay As Double, ByVal Bx As Double, ByVal By As Double, ByVal Cx As Double, ByVal Cy As Double) As Double
        ' Returns the angle at B between BA and BC in degrees, from 0 to 180, made negative when C
        ' lies below B (CBy < 0). When either vector has zero length, the division gives NaN and
        ' so does the result.
        Dim ABx, ABy, CBx, CBy As Double
        Dim DotProduct, ABLength, CBLength As Double
        Dim dTemp As Double
        ABx = Ax - Bx
        ABy = Ay - By
        CBx = Cx - Bx
        CBy = Cy - By
        DotProduct = ABx * CBx + ABy * CBy
        ABLength = Math.Sqrt(ABx * ABx + ABy * ABy)
        CBLength = Math.Sqrt(CBx * CBx + CBy * CBy)
        ' The cosine of the angle comes from the dot product divided by both lengths. Example: BA
        ' = (-1,0) and BC = (0,1) give a dot product of 0, and Acos gives 90.
        dTemp = Acos(DotProduct / (ABLength * CBLength))
        dTemp = (dTemp / PI) * 180
        ' Acos cannot tell the two sides apart, so the sign comes from C's Y offset. C level with
        ' B counts as positive.
        If CBy < 0 Then
            VectorAngle = -dTemp
        Else
            VectorAngle = dTemp
        End If
    End Function
#End Region

End Class
