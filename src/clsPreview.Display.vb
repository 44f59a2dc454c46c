' Builds the board preview by stacking separately drawn layer bitmaps into one image and painting
' it onto the control. DrawPreview handles the first draw by switching views through ShowFront,
' which leads back through ZoomExtents; every later call goes to NewDrawPreview. NewDrawPreview
' redraws every layer and then calls PutPreviewOnScreen, which stacks the visible layers into
' PreviewBitmap and paints it with a fresh Graphics. The Show methods set a visibility flag and,
' on request, redraw one layer before stacking again. PrintPreviewImage repeats the stacking at
' paper size, and the pan and zoom methods set panMode and the cursor, then raise PanModeChanged.
Option Strict Off
Option Explicit On

Imports cwOPTDEF

Partial Public Class clsPreview
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' On the first call it switches to the opposite view and then back to the current one. Each
    ''' ShowFront reaches ZoomExtents, which calls DrawPreview again. Those inner calls go to
    ''' NewDrawPreview only because the flag is set first, so setting it later would recurse without
    ''' end. checkSize is ignored on that first call.
    ''' </summary>
    Sub DrawPreview(Optional ByVal checkSize As Boolean = False)
        Static DrawnOnceSoFar As Boolean   'When form opens we to this twice to avoid a display anomally
        ' Captured before ShowFront changes TopView. For example, with TopView True it calls
        ' ShowFront(False) and then ShowFront(True), which leaves the view as it was.
        Dim CurrentTopView As Boolean = TopView

        If Not DrawnOnceSoFar Then
            DrawnOnceSoFar = True
            If Not CurrentTopView Then
                ShowFront(True)
            ElseIf CurrentTopView Then
                ShowFront(False)
            End If
            ShowFront(CurrentTopView)
        Else
            NewDrawPreview(checkSize)
        End If

    End Sub

    ''' <summary>
    ''' Redraws every layer bitmap and then shows the stacked result. Any exception is caught and
    ''' dropped without a message.
    ''' </summary>
    Sub NewDrawPreview(Optional ByVal checkSize As Boolean = False)
        Try
            ' With checkSize, nothing is redrawn when the last stacked bitmap already matches the
            ' control, for example a 400x300 bitmap on a 400x300 control.
            If checkSize Then
                If PreviewBitmap IsNot Nothing Then
                    If (Me.Width = PreviewBitmap.Width) And (Me.Height = PreviewBitmap.Height) Then
                        Exit Sub
                    End If
                End If
            End If


            ' PutPreviewOnScreen makes a bitmap the size of the control, and a bitmap cannot have
            ' zero height, so a collapsed control is skipped.
            If Not (Me.IsDisposed) AndAlso Me.Height > 0 Then


                ' This call order does not decide what covers what. PutPreviewOnScreen stacks the
                ' layers in its own order.
                Call DrawBoard()

                Call DrawPlatedHoles()

                Call DrawNonPlatedHoles()

                Call DrawVias()

                Call DrawTraces()

                Call DrawPads()

                Call DrawFilledAreas()

                Call DrawComponents()

                Call DrawSelected()

                Call DrawOutlines()

                Call DrawAnnotations()

                Call DrawSelectionFilter(1, False, False)

                GC.Collect()

                Call PutPreviewOnScreen()

            End If

        Catch ex As System.Exception
        End Try

    End Sub

    ''' <summary>
    ''' Paints only the filter toolbar image straight onto the control, without stacking the layers
    ''' again. The previous screen Graphics is disposed before it is replaced.
    ''' </summary>
    Sub PutFilterToolsOnScreen()
        If OnScreenDC IsNot Nothing Then OnScreenDC.Dispose()
        OnScreenDC = Me.CreateGraphics
        OnScreenDC.DrawImage(FilterToolBitmap, 0, 0)
    End Sub

    ''' <summary>
    ''' Makes a new PreviewBitmap at the current control size on each call. NewDrawPreview compares
    ''' against that size when checkSize is set.
    ''' </summary>
    Sub PutPreviewOnScreen()
        Try
            ' The Graphics is disposed before the bitmap it draws on.
            If PreviewGraphics IsNot Nothing Then PreviewGraphics.Dispose()
            If PreviewBitmap IsNot Nothing Then PreviewBitmap.Dispose()
            PreviewBitmap = New System.Drawing.Bitmap(Me.Width, Me.Height)
            PreviewGraphics = System.Drawing.Graphics.FromImage(PreviewBitmap)

            ' The layers below are stacked in this order, and the order sets what covers what.
            ' Holes go over copper, the selection goes over components, and notes, then the filter
            ' toolbar, go on top.
            PreviewGraphics.Clear(BackGroundBrush.Color)

            ' The board layer has no visibility flag, so it is always drawn first.
            PreviewGraphics.DrawImage(BoardBitmap, New System.Drawing.Point(0, 0))

            If lShowVias Then PreviewGraphics.DrawImage(ViasBitmap, New System.Drawing.Point(0, 0))

            If lShowPads Then PreviewGraphics.DrawImage(PadsBitmap, New System.Drawing.Point(0, 0))

            If lShowFilledAreas Then PreviewGraphics.DrawImage(FilledAreasBitmap, New System.Drawing.Point(0, 0))

            If lShowTraces Then PreviewGraphics.DrawImage(TracesBitmap, New System.Drawing.Point(0, 0))

            If lShowNonPlatedHoles Then PreviewGraphics.DrawImage(NonPlatedHoleBitmap, New System.Drawing.Point(0, 0))

            If lShowPlatedHoles Then PreviewGraphics.DrawImage(PlatedHoleBitmap, New System.Drawing.Point(0, 0))

            If lShowOutlines Then PreviewGraphics.DrawImage(OutlinesBitmap, New System.Drawing.Point(0, 0))

            If lShowComponents Then PreviewGraphics.DrawImage(ComponentsBitmap, New System.Drawing.Point(0, 0))

            ' The selection layer depends on SelectedGraphics existing, not on a show flag.
            If SelectedGraphics IsNot Nothing Then PreviewGraphics.DrawImage(SelectedBitmap, New System.Drawing.Point(0, 0))

            ' Reference designators appear only while components are shown, whatever lShowRefDes
            ' says.
            If lShowComponents And lShowRefDes Then
                PreviewGraphics.DrawImage(RefDesBitmap, New System.Drawing.Point(0, 0))
            End If

            If lShowNotes Then PreviewGraphics.DrawImage(AnnotationsBitmap, New System.Drawing.Point(0, 0))

            If FilterToolBitmap IsNot Nothing Then PreviewGraphics.DrawImage(FilterToolBitmap, New System.Drawing.Point(0, 0))

            ' OnScreenDC is a field that is replaced on each call, so the old one is disposed
            ' first.
            If OnScreenDC IsNot Nothing Then OnScreenDC.Dispose()
            OnScreenDC = Me.CreateGraphics

            OnScreenDC.DrawImage(PreviewBitmap, 0, 0)

        Catch e As System.Exception
            ' Unlike NewDrawPreview, this method reports its errors in a message box.
            MsgBox("Error in PutPreviewOnScreen: " & e.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Redraws each layer at paper size and stacks them on white. The selection and filter toolbar
    ''' layers are left out, and the result is drawn at the origin of GraphicsIn. The Draw overloads
    ''' take width before height, the reverse of this method's parameters. PreviewBitmap is left at
    ''' paper size, so the next size-checked NewDrawPreview sees a mismatch and redraws.
    ''' </summary>
    Sub PrintPreviewImage(ByRef GraphicsIn As System.Drawing.Graphics, ByVal PaperHeight As Integer, ByVal PaperWidth As Integer)
        Try

            ' The check uses the control's height, not the paper size, so a collapsed control
            ' prints nothing.
            If Not (Me.IsDisposed) AndAlso Me.Height > 0 Then


                Cursor.Current = Cursors.WaitCursor

                Call DrawBoard(PaperWidth, PaperHeight)

                Call DrawPlatedHoles(PaperWidth, PaperHeight)

                Call DrawNonPlatedHoles(PaperWidth, PaperHeight)

                Call DrawVias(PaperWidth, PaperHeight)

                Call DrawTraces(PaperWidth, PaperHeight)

                Call DrawPads(PaperWidth, PaperHeight)

                Call DrawFilledAreas(PaperWidth, PaperHeight)

                Call DrawComponents(PaperWidth, PaperHeight)

                Call DrawOutlines(PaperWidth, PaperHeight)

                Call DrawAnnotations(PaperWidth, PaperHeight)

                If PreviewGraphics IsNot Nothing Then PreviewGraphics.Dispose()
                If PreviewBitmap IsNot Nothing Then PreviewBitmap.Dispose()
                PreviewBitmap = New System.Drawing.Bitmap(PaperWidth, PaperHeight)
                PreviewGraphics = System.Drawing.Graphics.FromImage(PreviewBitmap)

                ' Prints on white instead of the screen background colour.
                PreviewGraphics.Clear(System.Drawing.Color.White)

                PreviewGraphics.DrawImage(BoardBitmap, New System.Drawing.Point(0, 0))
                If lShowVias Then
                    PreviewGraphics.DrawImage(ViasBitmap, New System.Drawing.Point(0, 0))
                End If
                If lShowPads Then
                    PreviewGraphics.DrawImage(PadsBitmap, New System.Drawing.Point(0, 0))
                End If
                If lShowFilledAreas Then
                    PreviewGraphics.DrawImage(FilledAreasBitmap, New System.Drawing.Point(0, 0))
                End If
                If lShowTraces Then
                    PreviewGraphics.DrawImage(TracesBitmap, New System.Drawing.Point(0, 0))
                End If
                If lShowNonPlatedHoles Then
                    PreviewGraphics.DrawImage(NonPlatedHoleBitmap, New System.Drawing.Point(0, 0))
                End If
                If lShowPlatedHoles Then
                    PreviewGraphics.DrawImage(PlatedHoleBitmap, New System.Drawing.Point(0, 0))
                End If
                If lShowOutlines Then
                    PreviewGraphics.DrawImage(OutlinesBitmap, New System.Drawing.Point(0, 0))
                End If
                If lShowComponents Then
                    PreviewGraphics.DrawImage(ComponentsBitmap, New System.Drawing.Point(0, 0))
                    If lShowRefDes Then
                        PreviewGraphics.DrawImage(RefDesBitmap, New System.Drawing.Point(0, 0))
                    End If
                End If
                If lShowNotes Then
                    PreviewGraphics.DrawImage(AnnotationsBitmap, New System.Drawing.Point(0, 0))
                End If

                GraphicsIn.DrawImage(PreviewBitmap, 0, 0)

            End If

        Catch e As System.Exception
            ' The message names DrawPreview even though it comes from this method.
            MsgBox("Error in DrawPreview: " & e.ToString)

        Finally
            ' Restores the cursor whether the print worked, failed or was skipped.
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' The Show methods follow one pattern. The flag is always set, and with RefreshPreview the
    ''' layer is redrawn only if its Changed flag is set, then all layers are stacked again. Without
    ''' RefreshPreview the new flag shows at the next stacking.
    ''' </summary>
    Sub ShowComponents(ByVal Show As Boolean, ByVal RefreshPreview As Boolean)
        lShowComponents = Show
        If RefreshPreview Then
            If ComponentsChanged Then Call DrawComponents()
            PutPreviewOnScreen()
        End If
    End Sub

    Sub ShowOutlines(ByVal Show As Boolean, ByVal RefreshPreview As Boolean)
        lShowOutlines = Show
        If RefreshPreview Then
            If OutlinesChanged Then Call DrawOutlines()
            PutPreviewOnScreen()
        End If
    End Sub

    Sub ShowPlatedHoles(ByVal Show As Boolean, ByVal RefreshPreview As Boolean)
        lShowPlatedHoles = Show
        If RefreshPreview Then
            If PlatedHolesChanged Then Call DrawPlatedHoles()
            PutPreviewOnScreen()
        End If
    End Sub

    Sub ShowNonPlatedHoles(ByVal Show As Boolean, ByVal RefreshPreview As Boolean)
        lShowNonPlatedHoles = Show
        If RefreshPreview Then
            If NonPlatedHolesChanged Then Call DrawNonPlatedHoles()
            PutPreviewOnScreen()
        End If
    End Sub



    Sub ShowTraces(ByVal Show As Boolean, ByVal RefreshPreview As Boolean)
        lShowTraces = Show
        If RefreshPreview Then
            If TracesChanged Then Call DrawTraces()
            PutPreviewOnScreen()
        End If
    End Sub

    Sub ShowPads(ByVal Show As Boolean, ByVal RefreshPreview As Boolean)
        lShowPads = Show
        If RefreshPreview Then
            If PadsChanged Then Call DrawPads()
            PutPreviewOnScreen()
        End If
    End Sub

    Sub ShowVias(ByVal Show As Boolean, ByVal RefreshPreview As Boolean)
        lShowVias = Show
        If RefreshPreview Then
            If ViasChanged Then Call DrawVias()
            PutPreviewOnScreen()
        End If
    End Sub

    Sub ShowFilledAreas(ByVal Show As Boolean, ByVal RefreshPreview As Boolean)
        lShowFilledAreas = Show
        If RefreshPreview Then
            If FilledAreasChanged Then Call DrawFilledAreas()
            PutPreviewOnScreen()
        End If
    End Sub

    ''' <summary>
    ''' The filtered flag needs a full redraw through DrawPreview instead of a single layer.
    ''' lShowFiltered is not read here.
    ''' </summary>
    Sub ShowFiltered(ByVal Show As Boolean, ByVal RefreshPreviewImage As Boolean)
        lShowFiltered = Show
        If RefreshPreviewImage Then
            Cursor.Current = Cursors.WaitCursor
            DrawPreview()
            Cursor.Current = Cursors.Default
        End If
    End Sub

    Sub ShowAnnotations(ByVal Show As Boolean, ByVal RefreshPreview As Boolean)
        lShowNotes = Show
        If RefreshPreview Then
            If AnnotationsChanged Then Call DrawAnnotations()
            PutPreviewOnScreen()
        End If
    End Sub

    ''' <summary>
    ''' The origin setting affects both the board and component layers, so both are redrawn without
    ''' checking a Changed flag.
    ''' </summary>
    Sub ShowOrigins(ByVal Show As Boolean, ByVal RefreshPreview As Boolean)
        lShowOrigins = Show
        If RefreshPreview Then
            Call DrawBoard()
            Call DrawComponents()
            PutPreviewOnScreen()
        End If
    End Sub

    ''' <summary>
    ''' Redraws the components layer every time, since no other call here draws the reference
    ''' designator image.
    ''' </summary>
    Sub ShowRefDes(ByVal Show As Boolean, ByVal RefreshPreview As Boolean)
        lShowRefDes = Show
        If RefreshPreview Then
            Call DrawComponents()
            PutPreviewOnScreen()
        End If
    End Sub

    ''' <summary>
    ''' ZoomCentre(False) runs before the redraw, so the image uses the new view. The pan and zoom
    ''' modes clear ZoomedToExtents.
    ''' </summary>
    Sub ZoomExtents()
        Cursor.Current = Cursors.WaitCursor
        Call ZoomCentre(False)
        Call DrawPreview()
        Cursor.Current = Cursors.Default
        ZoomedToExtents = True
    End Sub

    ''' <summary>
    ''' Blocks the calling thread for 200 ms before the view changes. TopView is set before
    ''' ZoomExtents so that the redraw uses the new view.
    ''' </summary>
    Sub ShowFront(ByVal FrontView As Boolean)
        System.Threading.Thread.Sleep(200)

        TopView = FrontView
        ZoomExtents()
    End Sub

    ''' <summary>
    ''' Turning pan on clears ZoomedToExtents. Turning it off returns to no mode with the default
    ''' cursor.
    ''' </summary>
    Sub PanView(ByVal PanOn As Boolean)

        If PanOn Then
            panMode = enPanMode.enPan
            ZoomedToExtents = False
            Me.Cursor = curTranslate
        Else
            panMode = enPanMode.enNone
            Me.Cursor = System.Windows.Forms.Cursors.Default
        End If

        RaiseEvent PanModeChanged(panMode)

    End Sub

    ''' <summary>
    ''' Same pattern as PanView, using the pan-zoom mode and the zoom cursor.
    ''' </summary>
    Sub ZoomView(ByVal ZoomOn As Boolean)


        If ZoomOn Then
            panMode = enPanMode.enPanZoom
            ZoomedToExtents = False
            Me.Cursor = curZoom
        Else
            panMode = enPanMode.enNone
            Me.Cursor = System.Windows.Forms.Cursors.Default
        End If
        RaiseEvent PanModeChanged(panMode)
    End Sub

    ''' <summary>
    ''' With selectOn True, neither the mode nor the cursor changes, yet PanModeChanged is still
    ''' raised with the current mode.
    ''' </summary>
    Public Sub SelectWindow(ByVal selectOn As Boolean)

        If Not selectOn Then
            panMode = enPanMode.enNone
            Me.Cursor = System.Windows.Forms.Cursors.Default
        End If
        RaiseEvent PanModeChanged(panMode)

    End Sub
    ''' <summary>
    ''' Same pattern as PanView, using the zoom-box mode and cursor.
    ''' </summary>
    Sub ZoomWindow(ByVal ZoomOn As Boolean)
        Try
            If ZoomOn Then
                panMode = enPanMode.enZoomWin
                ZoomedToExtents = False
                Me.Cursor = curZoomBox
            Else
                panMode = enPanMode.enNone
                Me.Cursor = System.Windows.Forms.Cursors.Default
            End If
            RaiseEvent PanModeChanged(panMode)
        Catch ex As System.Exception
            MsgBox(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the enum value as an Integer, which Option Strict Off allows without a cast.
    ''' </summary>
    Public Function GetPanMode() As Integer
        Return panMode
    End Function


End Class
