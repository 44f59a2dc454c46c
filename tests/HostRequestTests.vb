Option Explicit On

Imports System.IO
Imports cwPreviewCtl

''' <summary>The context menu's requests, highlight from the host and zoom to selection.</summary>
<Collection("UI")>
Public Class HostRequestTests

    Private Shared ReadOnly Component As Color = Color.FromArgb(63, 109, 158)
    Private Shared ReadOnly Highlight As Color = Color.FromArgb(255, 140, 0)

    ''' <summary>
    ''' Shown calls h.Opening before reading the strip, so the states read are those the menu gets
    ''' when it opens. It then checks the five request items in a fixed order, keeps those that are
    ''' Available, drops the three-letter "mnu" prefix and marks disabled ones "(off)". An empty
    ''' string means no request is offered; with only R1 selected the result is "ZoomSelection
    ''' FilterOut FilterIn(off) Properties BuildInCAD(off)".
    ''' </summary>
    Private Shared Function Shown(ByVal h As Host) As String
        h.Opening()
        Dim strip As ContextMenuStrip = h.Preview.ContextMenuStrip
        Return String.Join(" ", {"mnuZoomSelection", "mnuFilterOut", "mnuFilterIn", "mnuProperties", "mnuBuildInCAD"}.Where(
                           Function(n) strip.Items(n).Available).Select(Function(n) n.Substring(3) & If(strip.Items(n).Enabled, "", "(off)")))
    End Function

    <Fact>
    Public Sub ContextMenuOffersTheRequestsTheSelectionAllowsAndTheHostAnswersThem()
        Using h As New Host
            ' Nothing is selected yet, so every request item is hidden.
            Assert.Equal("", Shown(h))
            ' The click at board point (60, 51.5) selects R1, the name the properties request
            ' reports further down.
            h.Click(h.Pt(60, 51.5))
            ' A single instance that is not filtered out can be filtered out but not in, and
            ' building in CAD stays off.
            Assert.Equal("ZoomSelection FilterOut FilterIn(off) Properties BuildInCAD(off)", Shown(h))
            ' The pixel is read before filtering so the repaint after the request can be told
            ' apart from it.
            Dim before As Color = h.PixelAt(h.Pt(60, 51.5))
            h.Menu("mnuFilterOut").PerformClick()
            Host.Pump()
            ' Component index 1, instance 0 is R1, so the request reaches the model and not only
            ' the drawing.
            Assert.True(h.Form.Revisions.objECAD.Boards(0).Components(1).Instances(0).IsFilteredOut)
            Assert.NotEqual(before, h.PixelAt(h.Pt(60, 51.5)))
            ' Once R1 is filtered out, the two filter choices swap: FilterOut is off and FilterIn
            ' is on.
            Assert.Equal("ZoomSelection FilterOut(off) FilterIn Properties BuildInCAD(off)", Shown(h))
            ' The answer is armed before the click that opens the message box, and message()
            ' afterwards returns the text the box showed.
            Dim message As Func(Of String) = Host.AnswerMessageBox()
            h.Menu("mnuProperties").PerformClick()
            Host.Pump()
            Assert.Equal("R1", message())
            ' Vias are added to the filter so the later Ctrl-click at (45, 30), the via's centre,
            ' can add the via to the selection.
            h.Preview.SelectionFilter = clsPreview.enSelectionFilter.Components Or clsPreview.enSelectionFilter.Vias
            ' Ctrl is released in the Finally block, so a failed assertion does not leave the key
            ' held down for the later tests in the UI collection.
            Host.XDo("keydown Control_L")
            Try
                h.Click(h.Pt(70, 51.5))
                ' Ctrl-clicking R2 gives two resistors, one filtered out and one not, so both
                ' filter choices and building in CAD are enabled.
                Assert.Equal("ZoomSelection FilterOut FilterIn Properties BuildInCAD", Shown(h))
                Dim console As New StringWriter
                Dim out As TextWriter = System.Console.Out
                ' Console output is redirected for the build request alone and restored in
                ' Finally, whatever the request throws.
                System.Console.SetOut(console)
                Try
                    h.Menu("mnuBuildInCAD").PerformClick()
                    Host.Pump()
                Finally
                    System.Console.SetOut(out)
                End Try
                Assert.Contains("Build In CAD: R1, R2", console.ToString)
                h.Click(h.Pt(45, 30))
            Finally
                Host.XDo("keyup Control_L")
            End Try
            ' With the via in the selection, building in CAD is off again while the other four
            ' requests stay on.
            Assert.Equal("ZoomSelection FilterOut FilterIn Properties BuildInCAD(off)", Shown(h))
            h.Menu("mnuZoomSelection").PerformClick()
            Host.Pump()
            ' The expected extent joins the via's box (44.6, 29.6)–(45.4, 30.4) with the
            ' resistors' box up to (71, 52).
            h.ZoomedTo(44.6, 29.6, 71, 52)
            Assert.True(Host.Near(h.PixelAt(h.Pt(70, 48.3)), Color.FromArgb(255, 140, 0)), "R2, selected, at the edge of the zoomed view")
            ' Selection events are left out and the rest is sorted, so the list shows each request
            ' was raised exactly once, whatever order they came in.
            Assert.Equal({"FilterOut", "RequestBuildInCAD", "ShowProperties", "ZoomToSelection"}, h.Events.Where(Function(e) Not e.StartsWith("Selection")).OrderBy(Function(e) e))
        End Using
    End Sub

    <Fact>
    Public Sub HostHighlightsByReferenceDesignatorAndBySelectedItems()
        Using h As New Host
            ' C1 sits on the bottom side, so the view turns to the bottom before C1 is highlighted
            ' and its pixel is read with Pt(…, False).
            h.Preview.ShowFront(False)
            ' An unknown reference designator gives False and selects nothing.
            Assert.False(h.Preview.HighlightEntity("X9"))
            Assert.Equal(0, h.Preview.SelectedInstances.Count)
            Assert.True(h.Preview.HighlightEntity("C1"))
            ' Selected items use one-based indexes: C1 is component 4, instance 1, while the board
            ' arrays index it 3 and 0.
            Assert.Equal("CO 4 1", String.Join(";", h.Form.Revisions.selectedItems.Select(Function(s) s.nodeType & " " & s.cptID & " " & s.instID)))
            Assert.True(Host.Near(h.PixelAt(h.Pt(49, 21.2, False)), Highlight))
            h.Preview.ShowFront(True)
            ' The whole resistor component (both instances), then U1 from the old path.
            h.Form.Revisions.ClearSelectedItems()
            ' An instance index of 0 names the whole component, so both resistor instances become
            ' selected.
            h.Form.Revisions.AddSelectedItem(0, "CO", 2, 0, 0)
            Assert.True(h.Preview.HighlightEntity())
            Assert.Equal(2, h.Preview.SelectedInstances.Count)
            h.Form.Revisions.ClearSelectedItems()
            h.Form.Revisions.AddSelectedItem(0, "CO", 1, 1, 0)
            ' Component 1, instance 1 is U1. The old highlighting path is driven by the same
            ' selected-items list.
            h.Preview.HighlightEntityOld()
            Assert.True(Host.Near(h.PixelAt(h.Pt(34, 44)), Highlight))
            h.Preview.ClearSelectedInstances()
            Assert.Equal(0, h.Preview.SelectedInstances.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ZoomToSelectionFitsTheItemsAndTurnsToTheirSide()
        Using h As New Host
            Dim sides As New List(Of Boolean)
            ' Each change of side is recorded; True means the top.
            AddHandler h.Preview.BoardSideChanged, Sub(top) sides.Add(top)
            ' Every instance of the resistor component: R1 and R2, rotated 90 degrees.
            h.Form.Revisions.AddSelectedItem(0, "CO", 2, 0, 0)
            h.Preview.ZoomToSelection()
            ' R1 and R2 lie on the top side, so the zoom needs no turn and the list of sides stays
            ' empty.
            h.ZoomedTo(59, 48, 71, 52)
            Assert.True(Host.Near(h.PixelAt(h.Pt(60.5, 51.5)), Component))
            Assert.True(Host.Near(h.PixelAt(h.Pt(70.5, 51.5)), Component))
            Assert.Empty(sides)
            h.Form.Revisions.ClearSelectedItems()
            ' C1, on the bottom, makes the zoom turn the view, and only one change, to the bottom,
            ' is recorded.
            h.Form.Revisions.AddSelectedItem(0, "CO", 4, 1, 0)
            h.Preview.ZoomToSelection()
            h.ZoomedTo(47, 18.5, 53, 21.5)
            Assert.Equal({False}, sides)
            Assert.True(Host.Near(h.PixelAt(h.Pt(49, 21.2, False)), Component))
            ' Only an item of a hidden kind: nothing to zoom to, and the view stays.
            h.Preview.ShowVias(False, True)
            h.Form.Revisions.ClearSelectedItems()
            h.Form.Revisions.AddSelectedItem(0, "VA", 1, 0, 0)
            Dim corner As Color = h.PixelAt(h.Pt(47.3, 18.8, False))
            ' ZoomToSelection answers False and leaves the view alone; the pixel near the old
            ' corner shows it did not move.
            Assert.False(h.Preview.ZoomToSelection())
            Assert.Equal(corner, h.PixelAt(h.Pt(47.3, 18.8, False)))
            ' A first item of a hidden kind counts for nothing.
            h.Form.Revisions.AddSelectedItem(0, "CO", 2, 0, 0)
            ' The hidden via stays first in the list and is skipped, so the resistors alone set
            ' the extent and the view turns back to the top.
            h.Preview.ZoomToSelection()
            h.ZoomedTo(59, 48, 71, 52)
            Assert.Equal({False, True}, sides)
            Assert.True(Host.Near(h.PixelAt(h.Pt(60.5, 51.5)), Component))
            Assert.True(Host.Near(h.PixelAt(h.Pt(70.5, 51.5)), Component))
        End Using
    End Sub

    ''' <summary>
    ''' Each row gives a kind, its one-based component index, the zoomed extent it should fill, and
    ''' a point inside it with its expected colour. The colour is checked within a tolerance of 30,
    ''' and a failure reports the colour actually found.
    ''' </summary>
    <Theory>
    <InlineData("VA", 1, 44.6, 29.6, 45.4, 30.4, 45, 30, 208, 127, 53)>
    <InlineData("PD", 1, 38, 41.4, 41, 42.6, 38.5, 42.3, 235, 195, 90)>
    <InlineData("PH", 1, 81.4, 59.4, 82.6, 60.6, 82.6, 60, 210, 120, 50)>
    <InlineData("CK", 1, 70, 8, 90, 18, 70, 13, 230, 60, 60)>
    <InlineData("TR", 2, 39.5, 30, 45, 38, 43, 34, 157, 115, 50)>
    Public Sub ZoomToSelectionFitsEachKindToItsOwnExtent(ByVal nodeType As String, ByVal cpt As Integer,
                                                        ByVal minX As Single, ByVal minY As Single, ByVal maxX As Single, ByVal maxY As Single,
                                                        ByVal x As Double, ByVal y As Double, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
        Using h As New Host
            h.Form.Revisions.AddSelectedItem(0, nodeType, cpt, 0, 0)
            h.Preview.ZoomToSelection()
            h.ZoomedTo(minX, minY, maxX, maxY)
            Assert.True(Host.Near(h.PixelAt(h.Pt(x, y)), Color.FromArgb(r, g, b), 30), h.PixelAt(h.Pt(x, y)).ToString)
        End Using
    End Sub
End Class
