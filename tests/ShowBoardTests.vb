Option Explicit On

Imports cwOPTDEF

''' <summary>
''' Showing the board and moving the view, with the colours, the language table and the older
''' drawing path.
''' </summary>
<Collection("UI")>
Public Class ShowBoardTests

    ' Colours of the sample at zoom to fit, top view, with the default options.
    Private Shared ReadOnly Board As Color = Color.FromArgb(0, 100, 50)
    ''' <summary>
    ''' The component colour is the component drawn 10% transparent over Board, and the top trace
    ''' colour is the same idea at 25%; any change to the default options or to the Board colour
    ''' shifts both, so they must be edited together.
    ''' </summary>
    Private Shared ReadOnly Background As Color = Color.FromArgb(24, 28, 36)
    Private Shared ReadOnly Component As Color = Color.FromArgb(63, 109, 158)    ' 10% transparent over the board
    ''' <summary>
    ''' A worked check, taking the opaque trace colour (210, 120, 50) that the first test restores:
    ''' 0.75 * 210 + 0.25 * 0 gives 157, 0.75 * 120 + 0.25 * 100 gives 115, and 0.75 * 50 + 0.25 *
    ''' 50 gives 50.
    ''' </summary>
    Private Shared ReadOnly TopTrace As Color = Color.FromArgb(157, 115, 50)     ' a quarter down the stack: 25% transparent

    ''' <summary>
    ''' Counts the pixels within a tolerance of 40 of the colour, inside a square reaching size
    ''' pixels each way from the centre. With size 12 that square is 25 by 25, or 625 pixels. The
    ''' centre must sit at least size pixels inside the bitmap, or GetPixel throws.
    ''' </summary>
    Private Shared Function CountNear(ByVal b As Bitmap, ByVal centre As Point, ByVal size As Integer, ByVal colour As Color) As Integer
        Dim n As Integer
        For x As Integer = centre.X - size To centre.X + size
            For y As Integer = centre.Y - size To centre.Y + size
                If Host.Near(b.GetPixel(x, y), colour, 40) Then n += 1
            Next
        Next
        Return n
    End Function

    <Fact>
    Public Sub ShowPreviewDrawsEveryLayerFittedInTopView()
        ' Every probe below is a board point paired with the colour expected there. (-3, -2) lies
        ' off the board, and the pair at x = 0.3 and x = -0.3 brackets the board's left edge at x
        ' = 0, so a fit that is off by a fraction of a unit fails.
        Using h As New Host, b As Bitmap = h.Snap()
            Assert.True(Host.Near(b.GetPixel(h.Pt(-3, -2).X, h.Pt(-3, -2).Y), Background))
            Assert.True(Host.Near(b.GetPixel(h.Pt(0.3, 35).X, h.Pt(0.3, 35).Y), Board))
            Assert.True(Host.Near(b.GetPixel(h.Pt(-0.3, 35).X, h.Pt(-0.3, 35).Y), Background))
            Dim expected As New Dictionary(Of PointF, Color) From {
                {New PointF(5, 5), Background},                         ' non-plated hole
                {New PointF(82.6, 60), Color.FromArgb(109, 66, 28)},     ' plated hole's ring
                {New PointF(45, 30), Color.FromArgb(208, 127, 53)},      ' via
                {New PointF(45.5, 42), TopTrace},
                {New PointF(38.3, 41.7), Color.FromArgb(235, 195, 90)},  ' pad
                {New PointF(12, 35), Color.FromArgb(83, 104, 45)},       ' filled area
                {New PointF(34, 44), Component},
                {New PointF(70, 13), Color.FromArgb(230, 60, 60)},       ' component keep-out
                {New PointF(2, 40), Color.FromArgb(240, 240, 240)},      ' other outline
                {New PointF(59, 25), Color.FromArgb(52, 105, 49)},       ' bottom trace, faded
                {New PointF(50, 20.5), Board}}                           ' C1 is on the bottom
            ' The key and the actual pixel go into the failure message, so a failing run names the
            ' probe that broke.
            For Each item As KeyValuePair(Of PointF, Color) In expected
                Dim p As Point = h.Pt(item.Key.X, item.Key.Y)
                Assert.True(Host.Near(b.GetPixel(p.X, p.Y), item.Value), item.Key.ToString & " " & b.GetPixel(p.X, p.Y).ToString)
            Next
            ' Text is tested by counting matching pixels in an area rather than by one pixel,
            ' because glyph strokes are thin. The reference designator needs more than 20 of the
            ' 625 pixels, and the note needs more than 50 of the 61 by 61 square.
            Assert.True(CountNear(b, h.Pt(30, 40), 12, Color.Yellow) > 20, "U1's reference designator")
            Assert.True(CountNear(b, h.Pt(43, 61.5), 30, Color.Black) > 50, "the note")
            ' A trace colour half transparent: the plating ring is half that colour over its black edge.
            clsOptions.Instance.GeometryColours(clsBaseComponent.ComponentType.trace) = Color.FromArgb(128, 210, 120, 50)
            ' The shared options object is restored in Finally to fully opaque (alpha 255), so a
            ' failed assertion cannot leave later tests drawing with a half-transparent trace
            ' colour.
            Try
                h.Form.Revisions.AddSelectedItem(0, "PH", 1, 0, 0)
                h.Preview.ZoomToSelection()
                h.ZoomedTo(81.4, 59.4, 82.6, 60.6)
                ' Alpha 128 over a black edge scales each channel by about 128/255: 210 gives 105,
                ' 120 gives 60 and 50 gives 25, which is the expected colour.
                Assert.True(Host.Near(h.PixelAt(h.Pt(82.6, 60)), Color.FromArgb(105, 60, 25)), h.PixelAt(h.Pt(82.6, 60)).ToString)
            Finally
                clsOptions.Instance.GeometryColours(clsBaseComponent.ComponentType.trace) = Color.FromArgb(255, 210, 120, 50)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Each row names a Show method and a board point where its layer shows. ShowOrigins starts
    ''' hidden, so its first call turns it on instead of off.
    ''' </summary>
    <Theory>
    <InlineData("ShowComponents", 34, 44, True)>
    <InlineData("ShowRefDes", 30, 40, True)>
    <InlineData("ShowPlatedHoles", 82.6, 60, True)>
    <InlineData("ShowNonPlatedHoles", 5, 5, True)>
    <InlineData("ShowTraces", 45.5, 42, True)>
    <InlineData("ShowPads", 39.5, 42, True)>
    <InlineData("ShowVias", 45, 30, True)>
    <InlineData("ShowFilledAreas", 12, 35, True)>
    <InlineData("ShowOutlines", 70, 13, True)>
    <InlineData("ShowAnnotations", 43, 61.5, True)>
    <InlineData("ShowOrigins", 30, 40, False)>
    Public Sub EachShowCallHidesAndShowsItsLayer(ByVal method As String, ByVal x As Double, ByVal y As Double, ByVal shownAtStart As Boolean)
        Using h As New Host
            ' The box is 25 by 25 pixels, starting 12 pixels left of and above the probe, so the
            ' probe sits at its centre.
            Dim box As New Rectangle(h.Pt(x, y).X - 12, h.Pt(x, y).Y - 12, 25, 25)
            Dim before As Bitmap = h.Snap().Clone(box, Imaging.PixelFormat.Format32bppArgb)
            ' Only the first argument is varied: Not shownAtStart flips the layer, and the second
            ' call passes shownAtStart to put it back.
            CallByName(h.Preview, method, CallType.Method, Not shownAtStart, True)
            Dim toggled As Bitmap = h.Snap().Clone(box, Imaging.PixelFormat.Format32bppArgb)
            CallByName(h.Preview, method, CallType.Method, shownAtStart, True)
            Dim back As Bitmap = h.Snap().Clone(box, Imaging.PixelFormat.Format32bppArgb)
            Dim changed, restored As Boolean
            restored = True
            For i As Integer = 0 To box.Width - 1
                For j As Integer = 0 To box.Height - 1
                    ' Any single pixel that differs counts as a change, but restoring requires
                    ' every pixel to match the first snapshot exactly, with no tolerance.
                    changed = changed Or before.GetPixel(i, j) <> toggled.GetPixel(i, j)
                    restored = restored And before.GetPixel(i, j) = back.GetPixel(i, j)
                Next
            Next
            Assert.True(changed, "the layer did not change")
            Assert.True(restored, "the layer did not come back")
        End Using
    End Sub

    <Fact>
    Public Sub HiddenCopperLayerAndFilteredOutItemsAreNotDrawn()
        Using h As New Host
            ' With the top copper hidden, the trace probe must fall back to plain board, while U1
            ' must still draw, which shows that hiding one layer leaves the items above it alone.
            h.Form.Revisions.objECAD.Layers(BoardViewer.SampleBoard.TopCopper).visible = False
            h.Preview.DrawPreview()
            Assert.True(Host.Near(h.PixelAt(h.Pt(45.5, 42)), Board), "top trace")
            Assert.True(Host.Near(h.PixelAt(h.Pt(34, 44)), Component), "U1 lies above the copper")
            h.Form.Revisions.objECAD.Layers(BoardViewer.SampleBoard.TopCopper).visible = True
            h.Form.Revisions.objECAD.Boards(0).Components(0).Instances(0).IsFilteredOut = True
            h.Preview.ShowFiltered(True, True)
            Dim faded As Color = h.PixelAt(h.Pt(34, 44))
            ' The faded colour must differ from the full component colour and also from the board,
            ' this time within the tight tolerance of 4, so an item drawn faded is told apart from
            ' one not drawn at all.
            Assert.False(Host.Near(faded, Component) OrElse Host.Near(faded, Board, 4), "filtered out and shown: faded")
            h.Preview.ShowFiltered(False, True)
            Assert.True(Host.Near(h.PixelAt(h.Pt(34, 44)), Board), "filtered out and hidden")
            ' V1 given by its layers, bottom copper to top copper, shows while any of them does.
            h.Form.Revisions.objECAD.Boards(0).Vias(0).Shape.Extrusions(0).zMinDef = eLayerDef.Layer
            h.Form.Revisions.objECAD.Boards(0).Vias(0).Shape.Extrusions(0).zMaxDef = eLayerDef.Layer
            h.Form.Revisions.objECAD.Layers(BoardViewer.SampleBoard.BottomCopper).visible = False
            h.Preview.DrawPreview()
            Assert.True(Host.Near(h.PixelAt(h.Pt(45, 30)), Color.FromArgb(208, 127, 53)), "V1")
            ' A board of one layer: that layer is both the top and the bottom one.
            h.Form.Revisions.objECAD.Layers = {New clsLayer With {.zMin = 0, .zMax = 1.6}}
            For Each trace As clsBaseComponent In h.Form.Revisions.objECAD.Boards(0).Traces
                For Each e As clsExtrusion In trace.Shape.Extrusions
                    e.zMinLayer = 0
                    e.zMaxLayer = 0
                Next
            Next
            h.Preview.DrawPreview()
            Assert.True(Host.Near(h.PixelAt(h.Pt(45.5, 42)), Color.FromArgb(210, 120, 50)), "top trace")
        End Using
    End Sub

    <Fact>
    Public Sub BottomViewFromTheMenuMirrorsTheBoardAndTellsTheHost()
        Using h As New Host
            Dim sides As New List(Of Boolean)
            ' The handler records each side reported, so the assertion below checks that exactly
            ' one event came, reporting the bottom (False).
            AddHandler h.Preview.BoardSideChanged, Sub(top) sides.Add(top)
            h.Menu("mnuBottomView").PerformClick()
            Host.Pump()
            Assert.Equal({False}, sides)
            ' The extra False argument asks for the mirrored point in bottom view. U1 on the top
            ' must show as board here, while C1 on the bottom shows in the component colour.
            Assert.True(Host.Near(h.PixelAt(h.Pt(34, 44, False)), Board), "U1 is on the top")
            Assert.True(Host.Near(h.PixelAt(h.Pt(49, 21.2, False)), Component), "C1 is on the bottom")
            Assert.True(Host.Near(h.PixelAt(h.Pt(5, 5, False)), Background), "holes show from both sides")
            ' After switching, only the menu item for the other side stays enabled.
            Assert.False(h.Menu("mnuBottomView").Enabled)
            Assert.True(h.Menu("mnuTopView").Enabled)
            ' C1 reaching out one side of its origin: a whole turn draws it as no turn does.
            Dim c1 As clsBaseComponent = h.Form.Revisions.objECAD.Boards(0).Components(3)
            ' The new outline runs from x = 0 to 6 about the origin, so it reaches out on one side
            ' only. A 360-degree turn handled as anything but no turn would move or mirror it and
            ' change one of the two pixels sampled at x = 47 and x = 53.
            c1.Shape.Extrusions(0).LineSegments = BoardViewer.SampleBoard.Rect(0, -1.5, 6, 1.5)
            h.Preview.DrawPreview()
            Dim unturned As Color() = {h.PixelAt(h.Pt(47, 21, False)), h.PixelAt(h.Pt(53, 21, False))}
            c1.Instances(0).Rotation = 360
            h.Preview.DrawPreview()
            Assert.Equal(unturned, {h.PixelAt(h.Pt(47, 21, False)), h.PixelAt(h.Pt(53, 21, False))})
        End Using
    End Sub

    <Fact>
    Public Sub ZoomToFitComesBackAfterZoomAndFollowsAResize()
        Using h As New Host
            ' The pixel at (21, 40) is a reference for the fitted view. A zoom has to change it,
            ' and both the middle double-click and the menu item have to bring back that exact
            ' colour.
            Dim fitted As Color = h.PixelAt(h.Pt(21, 40))
            h.Wheel(h.Pt(50, 35), -120)
            Assert.NotEqual(fitted, h.PixelAt(h.Pt(21, 40)))
            h.DoubleClick(h.Pt(50, 35), MouseButtons.Middle)
            Assert.Equal(fitted, h.PixelAt(h.Pt(21, 40)))
            h.Wheel(h.Pt(50, 35), -120)
            h.Menu("mnuZoomToFit").PerformClick()
            Host.Pump()
            Assert.Equal(fitted, h.PixelAt(h.Pt(21, 40)))
            ' After the resize, the board's left edge at x = 0 must still fall between the probes
            ' at 0.5 and -0.5, which shows the fit follows the new client size.
            h.Form.ClientSize = New Size(600, 400)
            Host.Pump()
            Assert.True(Host.Near(h.PixelAt(h.Pt(0.5, 35)), Board))
            Assert.True(Host.Near(h.PixelAt(h.Pt(-0.5, 35)), Background))
        End Using
    End Sub

    <Fact>
    Public Sub WheelAndZoomModeZoomAboutTheView()
        Using h As New Host
            ' Board point (21, 47) lies beyond U1's corner; zoomed in 25% about the centre, its
            ' pixel shows U1.
            Dim p As Point = h.Pt(21, 47)
            ' A wheel delta of -120 zooms in and +120 zooms back out. With ReverseMouseWheelZoom
            ' set, +120 zooms in instead, so the pixel shows U1 again.
            h.Wheel(p, -120)
            Assert.True(Host.Near(h.PixelAt(p), Component))
            h.Wheel(p, 120)
            Assert.True(Host.Near(h.PixelAt(p), Board))
            clsOptions.Instance.ReverseMouseWheelZoom = True
            Try
                h.Wheel(p, 120)
                Assert.True(Host.Near(h.PixelAt(p), Component))
            Finally
                clsOptions.Instance.ReverseMouseWheelZoom = False
            End Try
            ' The mode events are collected across three menu clicks. Only the last one is
            ' checked, and it must be zoom mode even though Zoom to Fit was clicked in between.
            Dim modes As New List(Of Byte)
            AddHandler h.Preview.PanModeChanged, Sub(m) modes.Add(m)
            h.Menu("mnuZoomInOut").PerformClick()
            h.Menu("mnuZoomToFit").PerformClick()
            h.Menu("mnuZoomInOut").PerformClick()
            Host.Pump()
            Assert.Equal(CByte(cwOPT.enPanMode.enPanZoom), modes.Last)
            ' Dragging up shrinks the view on every side.
            Dim scale As Double = h.Pt(1, 0).X - h.Pt(0, 0).X
            h.Drag(h.Pt(50, 35), New Point(h.Pt(50, 35).X, h.Pt(50, 35).Y - CInt(10 * scale)))
            Assert.True(Host.Near(h.PixelAt(p), Component))
        End Using
    End Sub

    <Fact>
    Public Sub ZoomToAreaFillsTheWindowWithTheDraggedArea()
        Using h As New Host
            h.Preview.ZoomWindow(True)
            Assert.Equal(CInt(cwOPT.enPanMode.enZoomWin), h.Preview.GetPanMode)
            h.Drag(h.Pt(22, 45), h.Pt(38, 35))
            ' U1 (22..38 x 35..45) now spans the width.
            Assert.True(Host.Near(h.PixelAt(New Point(8, h.Preview.Height \ 2 + 50)), Component))
            Assert.True(Host.Near(h.PixelAt(New Point(h.Preview.Width - 60, h.Preview.Height \ 2 + 100)), Component))
        End Using
    End Sub

    <Fact>
    Public Sub PanModeAndMiddleDragMoveTheBoard()
        Using h As New Host
            Dim modes As New List(Of Byte)
            AddHandler h.Preview.PanModeChanged, Sub(m) modes.Add(m)
            h.Menu("mnuPan").PerformClick()
            Host.Pump()
            Assert.Equal(CByte(cwOPT.enPanMode.enPan), modes.Last)
            Assert.Equal(CInt(cwOPT.enPanMode.enPan), h.Preview.GetPanMode)
            Dim u1 As Point = h.Pt(34, 44)
            Dim moved As New Point(u1.X + 100, u1.Y + 40)
            ' In pan mode, a drag of (100, 40) pixels moves U1 with the pointer and leaves board
            ' where it was.
            h.Drag(u1, moved)
            Assert.True(Host.Near(h.PixelAt(moved), Component))
            Assert.True(Host.Near(h.PixelAt(u1), Board))
            ' The middle-button drag moves the board back and also leaves the mode at none.
            h.Drag(moved, u1, MouseButtons.Middle)
            Assert.Equal(CInt(cwOPT.enPanMode.enNone), h.Preview.GetPanMode)
            Assert.True(Host.Near(h.PixelAt(u1), Component))
        End Using
    End Sub

    <Fact>
    Public Sub BackgroundOptionAndLanguageTableReachTheScreenAndMenu()
        Using h As New Host
            ' The background option is shared state, so the old value is saved here and put back
            ' in Finally. The steps run in order: change the option, then RefreshPens, then
            ' DrawPreview.
            Dim old As Color = clsOptions.Instance.Background
            clsOptions.Instance.Background = Color.FromArgb(255, 0, 0, 128)
            Try
                h.Preview.RefreshPens()
                h.Preview.DrawPreview()
                Assert.True(Host.Near(h.PixelAt(h.Pt(-3, -2)), Color.FromArgb(0, 0, 128)))
                ' The non-plated hole must take the new background, not the old fixed colour.
                Assert.True(Host.Near(h.PixelAt(h.Pt(5, 5)), Color.FromArgb(0, 0, 128)), "holes show the background")
            Finally
                clsOptions.Instance.Background = old
            End Try
            ' Each context-menu item is looked up by name, and all its texts are compared in order
            ' against the expected English texts.
            Dim texts = {"mnuZoomToFit", "mnuZoomToArea", "mnuZoomInOut", "mnuPan", "mnuTopView", "mnuBottomView", "mnuSelectOther",
                         "mnuFilterOut", "mnuFilterIn", "mnuZoomSelection", "mnuProperties", "mnuBuildInCAD"}.Select(Function(n) h.Preview.ContextMenuStrip.Items(n).Text)
            Assert.Equal({"Zoom to Fit", "Zoom to Area", "Zoom In/Out", "Pan", "Top View", "Bottom View", "Select Other",
                          "Filter Out", "Filter In", "Zoom To Selection", "Properties...", "Build In CAD..."}, texts)
        End Using
    End Sub

    <Fact>
    Public Sub OlderDrawingPathStillDrawsTheBoard()
        Using h As New Host
            ' With UseNew off, components are toggled off and on and the view is redrawn. The
            ' probes then use a looser tolerance of 20 for this path.
            h.Preview.UseNew = False
            h.Preview.ShowComponents(False, True)
            h.Preview.ShowComponents(True, True)
            h.Preview.DrawPreview()
            For Each item In {New KeyValuePair(Of PointF, Color)(New PointF(60, 10), Board), New KeyValuePair(Of PointF, Color)(New PointF(5, 5), Background),
                              New KeyValuePair(Of PointF, Color)(New PointF(34, 44), Component)}
                Dim c As Color = h.PixelAt(h.Pt(item.Key.X, item.Key.Y))
                Assert.True(Host.Near(c, item.Value, 20), item.Key.ToString & " " & c.ToString)
            Next
            ' The top trace probe must show something other than plain board, which proves traces
            ' are drawn on this path too.
            Assert.False(Host.Near(h.PixelAt(h.Pt(45.5, 42)), Board), "top trace")
        End Using
    End Sub
End Class
