Option Explicit On

Imports cwPreviewCtl

''' <summary>Click and window selection, Select Other and the filter toolbar.</summary>
<Collection("UI")>
Public Class SelectionTests

    Private Shared ReadOnly Highlight As Color = Color.FromArgb(255, 140, 0)
    Private Shared ReadOnly U1 As New PointF(34, 44)
    Private Shared ReadOnly D1 As New PointF(15, 18)

    Private Shared Function Selected(ByVal h As Host) As String
        ' Instances without a reference designator are named by their component ID; names are
        ' sorted so the order of selection does not matter.
        Return String.Join(" ", h.Preview.SelectedInstances.Keys.Cast(Of clsInstance).Where(Function(i) i.Selected).Select(
                           Function(i) If(i.RefDes <> "", i.RefDes, i.parentComponent.ID)).OrderBy(Function(n) n))
    End Function

    ''' <summary>The example's form at 800 x 560, where the view's offsets are not whole pixels, as at most sizes.</summary>
    Private Shared Function AtFractionalOffsets() As Host
        Dim h As New Host
        ' The host's messages are pumped after the resize so the view lays itself out at the new
        ' size.
        h.Form.ClientSize = New Size(800, 560)
        Host.Pump()
        Return h
    End Function

    <Fact>
    Public Sub ClickSelectsCtrlClickAddsAndABareClickClears()
        Using h As Host = AtFractionalOffsets()
            h.Click(h.Pt(U1.X, U1.Y))
            Assert.Equal("U1", Selected(h))
            Assert.True(Host.Near(h.PixelAt(h.Pt(U1.X, U1.Y)), Highlight))
            Assert.Equal({"SelectionChanged U1"}, h.Events)
            ' Selected items are stored one-based: U1 is component 1, instance 1.
            Assert.Equal("CO 1 1", String.Join(";", h.Form.Revisions.selectedItems.Select(Function(s) s.nodeType & " " & s.cptID & " " & s.instID)))
            h.Click(h.Pt(D1.X, D1.Y))
            Assert.Equal("D1", Selected(h))
            ' Clicking D1 adds two events: U1 loses its selection and D1 gains it.
            Assert.Equal(3, h.Events.Count)
            Host.XDo("keydown Control_L")
            Try
                h.Click(h.Pt(U1.X, U1.Y))
            Finally
                Host.XDo("keyup Control_L")
            End Try
            Assert.Equal("D1 U1", Selected(h))
            ' A bare click on empty board clears both the view's selection and the host's selected
            ' items.
            h.Click(h.Pt(60, 20))
            Assert.Equal("", Selected(h))
            Assert.Empty(h.Form.Revisions.selectedItems)
            Assert.False(Host.Near(h.PixelAt(h.Pt(U1.X, U1.Y)), Highlight))
        End Using
    End Sub

    <Fact>
    Public Sub LeftToRightWindowTakesWhatLiesInsideRightToLeftWhatItCrosses()
        Using h As New Host
            ' The window holds R1 and R2 and crosses U1.
            h.Drag(h.Pt(13, 53), h.Pt(72, 40))
            Assert.Equal("R1 R2", Selected(h))
            Assert.Equal({"SelectionChanged R1", "SelectionChanged R2"}, h.Events.OrderBy(Function(e) e))
            ' Dragging right to left takes whatever the window crosses, so U1 joins.
            h.Drag(h.Pt(72, 53), h.Pt(13, 40))
            Assert.Equal("R1 R2 U1", Selected(h))
        End Using
    End Sub

    <Fact>
    Public Sub SelectOtherStepsThroughTheItemsAtTheLastClick()
        Using h As Host = AtFractionalOffsets()
            ' T1 and T6 meet at (50, 42).
            h.Preview.SelectionFilter = clsPreview.enSelectionFilter.Traces
            Dim junction As Point = h.Pt(50, 42)
            h.Click(junction)
            Dim first As String = Selected(h)
            Assert.Contains(first, {"T1", "T6"})
            ' Select Other is armed first; each right-click at the same point then moves to the
            ' next item there, and with two items a second step wraps back to the first.
            h.Menu("mnuSelectOther").PerformClick()
            h.RightClick(junction)
            Dim other As String = Selected(h)
            Assert.Contains(other, {"T1", "T6"})
            Assert.NotEqual(first, other)
            h.RightClick(junction)
            Assert.Equal(first, Selected(h))
        End Using
    End Sub

    <Fact>
    Public Sub ToolbarIconShowsItsTipAndAClickSwitchesItsKind()
        Using h As New Host
            ' The eight icons, 16 wide and 8 apart, are centred along the top; Components is first.
            Dim icon As Point = h.Preview.PointToScreen(New Point(h.Preview.Width \ 2 - 80 + 10, 8))
            Dim onIcon As Point = h.Preview.PointToClient(icon)
            Dim idle As Color = h.PixelAt(onIcon)
            Host.XDo("mousemove " & icon.X & " " & icon.Y)
            ' Hovering repaints the icon, so its pixel changes.
            Assert.NotEqual(idle, h.PixelAt(onIcon))
            Host.XDo("click 1")
            Assert.False(h.Preview.SelectionFilter.HasFlag(clsPreview.enSelectionFilter.Components))
            ' The pointer is moved well off the icon before the board click.
            Host.XDo("mousemove " & icon.X & " " & icon.Y + 200)
            h.Click(h.Pt(U1.X, U1.Y))
            ' With components switched off, clicking U1 selects nothing.
            Assert.Equal("", Selected(h))
            Host.XDo("mousemove " & icon.X & " " & icon.Y & " click 1")
            Assert.True(h.Preview.SelectionFilter.HasFlag(clsPreview.enSelectionFilter.Components))
        End Using
    End Sub
End Class
