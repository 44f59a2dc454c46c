Option Explicit On

Imports BoardViewer
Imports cwOPTDEF

''' <summary>The rules of the model, options and tables that the jobs rest on.</summary>
Public Class ModelTests

    ''' <summary>
    ''' Rounding to 6 places absorbs floating-point noise from the arc maths, so exact array
    ''' equality holds. extrudeID 0 measures the whole shape, and a positive value measures that
    ''' one-based extrusion alone.
    ''' </summary>
    Private Shared Function Envelope(ByVal shape As clsBaseGeometry, Optional ByVal extrudeID As Integer = 0) As Double()
        Dim minX, minY, maxX, maxY As Double
        shape.GetEnvelopeSize(minX, minY, maxX, maxY, extrudeID)
        Return {Math.Round(minX, 6), Math.Round(minY, 6), Math.Round(maxX, 6), Math.Round(maxY, 6)}
    End Function

    ''' <summary>
    ''' Each array passed becomes one extrusion, in order.
    ''' </summary>
    Private Shared Function Shape(ByVal ParamArray extrusions As clsLineSegment()()) As clsBaseGeometry
        Dim g As New clsBaseGeometry
        g.Extrusions = extrusions.Select(Function(s) New clsExtrusion With {.LineSegments = s}).ToArray
        Return g
    End Function

    <Fact>
    Public Sub EnvelopesTakeArcsAndCirclesByTheirTrueExtentAndTheShapeOffset()
        ' A half circle from (0, 0) to (2, 0): anticlockwise it dips to y -1, clockwise it rises to 1.
        Assert.Equal({0, -1, 2, 0}, Envelope(Shape({SampleBoard.Arc(0, 0, 2, 0, 180)})))
        Assert.Equal({0, 0, 2, 1}, Envelope(Shape({SampleBoard.Arc(0, 0, 2, 0, -180)})))
        ' A quarter arc round (0, 0) from (1, 0) to (0, 1) reaches no other axis point.
        Assert.Equal({0, 0, 1, 1}, Envelope(Shape({SampleBoard.Arc(1, 0, 0, 1, 90)})))
        ' Three quarters the other way round passes (0, -1) and (-1, 0).
        Assert.Equal({-1, -1, 1, 1}, Envelope(Shape({SampleBoard.Arc(1, 0, 0, 1, -270)})))
        ' The circle at (1, 1) spans −1 to 3 and the rectangle reaches x 12 and y 11. Together
        ' that is (−1, −1)–(12, 11), and Xpos 100 shifts x only, giving {99, −1, 112, 11}.
        Dim offset As clsBaseGeometry = Shape({SampleBoard.Circle(1, 1, 4)}, SampleBoard.Rect(10, 10, 12, 11))
        offset.Xpos = 100
        Assert.Equal({99, -1, 112, 11}, Envelope(offset))
        ' Extrusion 2 is the rectangle alone, still shifted by Xpos: 10+100 to 12+100.
        Assert.Equal({110, 10, 112, 11}, Envelope(offset, 2))
    End Sub

    <Fact>
    Public Sub ComponentEnvelopeTurnsWithTheInstanceAndMirrorsOffTheTop()
        Dim part As New clsComponent
        part.Shape = Shape(SampleBoard.Rect(1, 0, 5, 2))
        Dim minX, minY, maxX, maxY As Double
        ' At 90 degrees on top, the box x 1..5, y 0..2 turns to x −2..0, y 1..5.
        part.GetEnvelopeSize(minX, minY, maxX, maxY, 90, True)
        Assert.Equal({-2, 1, 0, 5}, {minX, minY, maxX, maxY}.Select(Function(v) Math.Round(v, 6)))
        ' At 0 degrees off the top, x is mirrored: 1..5 becomes −5..−1, while y stays 0..2.
        part.GetEnvelopeSize(minX, minY, maxX, maxY, 0, False)
        Assert.Equal({-5, 0, -1, 2}, {minX, minY, maxX, maxY}.Select(Function(v) Math.Round(v, 6)))
    End Sub

    <Fact>
    Public Sub ThickenedLinesCloseEachSegmentWithHalfCircleCaps()
        ' Width 1 widens each segment by 0.5 on either side.
        Dim e As New clsExtrusion With {.LineWidth = 1, .LineSegments = {SampleBoard.Line(0, 0, 4, 0), SampleBoard.Arc(10, 0, 12, 2, 90)}}
        Dim outline As clsLineSegment() = e.GetThickenedLines
        ' Each of the two segments turns into four pieces: two sides and two half-circle caps.
        Assert.Equal(8, outline.Length)
        ' Each piece ends where the next begins.
        For i As Integer = 0 To 7
            ' Pieces come in groups of four, and the last of each group wraps back to the first of
            ' the same group, so each segment's outline is a closed loop.
            Dim nextPiece As clsLineSegment = outline(If(i Mod 4 = 3, i - 3, i + 1))
            Assert.Equal(nextPiece.x1, outline(i).x2, 6)
            Assert.Equal(nextPiece.y1, outline(i).y2, 6)
        Next
        ' The caps reach 0.5 past each end of the 4-long line, so the line's outline spans
        ' −0.5..4.5 by −0.5..0.5.
        Assert.Equal({-0.5, -0.5, 4.5, 0.5}, Envelope(Shape(outline.Take(4).ToArray)))
        ' The arc round (10, 2) of radius 2, widened to radii 1.5 and 2.5.
        Assert.Equal({9.5, -0.5, 12.5, 2.5}, Envelope(Shape(outline.Skip(4).ToArray)).Select(Function(v) Math.Round(v, 6)))
    End Sub

    <Fact>
    Public Sub SelectedItemsGiveAnInstanceAComponentOrTheWholeArrayOfTheirRevision()
        ' A second revision is added beside the first for the item lookup.
        Dim revs As clsECADRevisions = SampleBoard.Create()
        revs.Revisions.Add(SampleBoard.Create().latest)
        Dim component As clsBaseComponent = Nothing
        Dim components As clsBaseComponent() = Nothing
        ' The indexes are one-based: component 2, instance 2 is R2. GetInstance sets the component
        ' out-parameter to Nothing when it returns an instance.
        Dim item As New clsSelectedItem With {.revisionID = 0, .nodeType = "CO", .cptID = 2, .instID = 2}
        Assert.Equal("R2", item.GetInstance(revs, component, components).RefDes)
        Assert.Null(component)
        ' Instance 0 means the whole component: no instance is returned, the component is set, and
        ' the array is left Nothing.
        item.instID = 0
        Assert.Null(item.GetInstance(revs, component, components))
        Assert.Equal("RES0805", component.ID)
        Assert.Null(components)
        ' A via item with no component index gives neither instance nor component, only the Vias
        ' array itself, the same object.
        item = New clsSelectedItem With {.revisionID = 2, .nodeType = "VA"}
        Assert.Null(item.GetInstance(revs, component, components))
        Assert.Null(component)
        Assert.Same(revs.Revisions(0).objECAD.Boards(0).Vias, components)
    End Sub

    <Fact>
    Public Sub ReferenceDesignatorLookupGivesZeroBasedIndexesOrNotFound()
        Dim board As clsBoard = SampleBoard.Create().objECAD.Boards(0)
        Dim cpt, inst As Integer
        Dim found As Boolean
        ' Unlike selected items, this lookup is zero-based: R2 is component 1, instance 1.
        board.GetInstanceByRefDes("R2", cpt, inst, found)
        Assert.Equal({1, 1}, {cpt, inst})
        Assert.True(found)
        ' A missing designator sets both indexes to −1 and found to False.
        board.GetInstanceByRefDes("Q7", cpt, inst, found)
        Assert.Equal({-1, -1}, {cpt, inst})
        Assert.False(found)
    End Sub

    <Fact>
    Public Sub AnInstanceIsInLaterRevisionsOnlyWithinTheRangeAndWhereItsItemHasIt()
        Dim revs As clsECADRevisions = RevisionTests.ThreeRevisions()
        ' R2 (instance 1 of RES0805) is in revisions 1 and 2; C2 only in revision 2.
        Assert.True(revs.InstanceInRevisions(0, 1, 1, clsBaseComponent.ComponentType.COMPONENT, 1, 2))
        ' A reversed range from 2 to 1 holds no revision, so the answer is False.
        Assert.False(revs.InstanceInRevisions(0, 1, 1, clsBaseComponent.ComponentType.COMPONENT, 2, 1))
        ' Instance 2 of the resistor exists in none of the revisions.
        Assert.False(revs.InstanceInRevisions(0, 1, 2, clsBaseComponent.ComponentType.COMPONENT, 1, 2))
        ' C2, the added component at index 4 of revision 2, counts only for a range that reaches
        ' revision 2.
        Assert.True(revs.InstanceInRevisions(2, 4, 0, clsBaseComponent.ComponentType.COMPONENT, 2, 2))
        Assert.False(revs.InstanceInRevisions(2, 4, 0, clsBaseComponent.ComponentType.COMPONENT, 0, 1))
        ' Each array is its own: via 0 of revision 0 is no trace of a later one.
        Assert.True(revs.InstanceInRevisions(0, 0, 0, clsBaseComponent.ComponentType.via, 1, 1))
        ' Emptying revision 1's vias removes that via from it, while its notes are untouched and
        ' still answer True.
        revs.Revisions(1).objECAD.Boards(0).Vias = {}
        Assert.False(revs.InstanceInRevisions(0, 0, 0, clsBaseComponent.ComponentType.via, 1, 1))
        Assert.True(revs.InstanceInRevisions(0, 0, 0, clsBaseComponent.ComponentType.Note, 1, 1))
    End Sub

    <Fact>
    Public Sub SelectionEventsComeOncePerChangeAndWaitInTheQueue()
        Dim seen As New List(Of String)
        ' The handler records each event as its type and the sender's reference designator.
        Dim handler As clsSelectionManager.SelectionEventEventHandler = Sub(type, sender) seen.Add(type.ToString & " " & CType(sender, clsInstance).RefDes)
        AddHandler clsSelectionManager.SelectionEvent, handler
        Try
            Dim a As New clsInstance With {.RefDes = "A"}
            Dim b As New clsInstance With {.RefDes = "B"}
            a.Selected = True
            ' Setting Selected to the value it already has raises no second event, and
            ' SelectedWithoutEvent raises none at all.
            a.Selected = True
            b.SelectedWithoutEvent = True
            Assert.Equal({"SelectionChanged A"}, seen)
            ' While QueueEvents is on, changes and FireEvent calls are held back. FireEventQueue
            ' then delivers them in the order they came and empties the queue, so a second call
            ' adds nothing.
            clsSelectionManager.QueueEvents = True
            b.Selected = False
            a.Selected = False
            clsSelectionManager.FireEvent(clsSelectionManager.EventType.FilterOut, a)
            Assert.Single(seen)
            clsSelectionManager.FireEventQueue()
            clsSelectionManager.QueueEvents = False
            Assert.Equal({"SelectionChanged A", "SelectionChanged B", "SelectionChanged A", "FilterOut A"}, seen)
            clsSelectionManager.FireEventQueue()
            Assert.Equal(4, seen.Count)
        Finally
            ' The queue flag and the handler are shared state, reset here so later tests do not
            ' run in queued mode.
            clsSelectionManager.QueueEvents = False
            RemoveHandler clsSelectionManager.SelectionEvent, handler
        End Try
    End Sub

    <Fact>
    Public Sub PartsStandAboveTheBoardOnTopAndBelowItUnderneath()
        Dim board As clsBoard = SampleBoard.Create().objECAD.Boards(0)
        Assert.True(board.Components(0).Instances(0).ZAbs > 0)
        ' C1 (index 3) sits on the bottom side, and its height equals the bottom of its first
        ' extrusion.
        Assert.True(board.Components(3).Instances(0).ZAbs <= 0)
        Assert.Equal(board.Components(3).Shape.Extrusions(0).zMin, board.Components(3).Instances(0).ZAbs, 6)
    End Sub

    <Fact>
    Public Sub OptionsHandOnTransparencyFromTheColourAlphaAndTheBoardColourAsIs()
        Dim options As New clsOptions With {.Background = Color.FromArgb(150, 1, 2, 3)}
        Dim r, g, b, t As Byte
        ' The transparency byte comes from the background's alpha, and the colour channels pass
        ' through unchanged.
        options.PreviewBackground(r, g, b, t)
        Assert.Equal({1, 2, 3, 41}, {r, g, b, t}.Select(Function(v) CInt(v)))
        options.GeometryColours(clsBaseComponent.ComponentType.BOARD) = Color.FromArgb(200, 9, 8, 7)
        ' The board colour, unlike the background, hands its alpha on unchanged: 200 stays 200.
        options.BoardColour(r, g, b, t)
        Assert.Equal({9, 8, 7, 200}, {r, g, b, t}.Select(Function(v) CInt(v)))
        options.GetGeometryColour(True, clsBaseComponent.ComponentType.Verify, r, g, b, t)
        Assert.Equal({160, 160, 160, 0}, {r, g, b, t}.Select(Function(v) CInt(v)))
    End Sub

    <Fact>
    Public Sub LanguageTableAndEdmdFilesAreKnownByIdAndExtension()
        Assert.Equal("Zoom to Area", cwLanguage.clsLanguage.langStr(1081))
        Assert.Equal("", cwLanguage.clsLanguage.langStr(1))
        ' The extension check ignores case, and ".idx" counts only at the end of the name.
        Assert.True(EDMD.EDMDMain.IsEDMDFile("C:\boards\main.IDX"))
        Assert.False(EDMD.EDMDMain.IsEDMDFile("main.idx.brd"))
        Assert.False(EDMD.EDMDMain.IsEDMDFile(""))
    End Sub
End Class
