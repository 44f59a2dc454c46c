Option Explicit On

''' <summary>
''' A sample board built in code: 100 x 70 mm, 1.6 mm thick, two copper layers, parts on both
''' sides, holes, vias, traces, pads, a filled area, keep-outs and a note.
''' </summary>
Public Module SampleBoard

    ' The layer stack, bottom to top: bottom mask, bottom copper, core, top copper, top mask.
    Public Const BottomCopper As Integer = 1
    ''' <summary>
    ''' Both constants index rows of LayerZ and ecad.Layers: row 1 is bottom copper, row 3 top
    ''' copper.
    ''' </summary>
    Public Const TopCopper As Integer = 3
    ''' <summary>
    ''' One row per layer as (zMin, zMax) in mm, bottom up; the core spans 0 to 1.6, so the top
    ''' copper face is at 1.635 and the bottom copper face at -0.035.
    ''' </summary>
    Private ReadOnly LayerZ As Double(,) = {{-0.055, -0.035}, {-0.035, 0}, {0, 1.6}, {1.6, 1.635}, {1.635, 1.655}}

    Public Function Create(Optional ByVal filePath As String = "sample.brd") As clsECADRevisions
        Dim ecad As New clsECAD
        ' Builds five layers in LayerZ order, so layer j takes row j's z range.
        ecad.Layers = Enumerable.Range(0, 5).Select(Function(j) New clsLayer With {.zMin = LayerZ(j, 0), .zMax = LayerZ(j, 1)}).ToArray
        ' The board is a 100 x 70 outline extruded through the core, 0 to 1.6, with one instance
        ' at the origin.
        Dim board As clsBoard = Item(Of clsBoard)(ecad, clsBaseComponent.ComponentType.BOARD, "BOARD",
                                                  {Solid(Rect(0, 0, 100, 70), 0, 1.6)}, Place(0, 0))
        ecad.Boards = {board}

        ' top is 1.635 and bottom is -0.035, the outer copper faces; top parts extrude up from top
        ' and bottom parts down to bottom, so C1 spans -1.035 to -0.035.
        Dim top As Double = LayerZ(TopCopper, 1)
        Dim bottom As Double = LayerZ(BottomCopper, 0)
        ' Shapes are drawn around each part's origin and placed by its instances; R1 and R2 share
        ' one RES0805 item as two instances, both turned 90 degrees.
        board.Components = {
            Item(Of clsComponent)(ecad, clsBaseComponent.ComponentType.COMPONENT, "SOIC8", {Solid(Rect(-8, -5, 8, 5), top, top + 1.5)},
                                  Place(30, 40, 0, True, "U1")),
            Item(Of clsComponent)(ecad, clsBaseComponent.ComponentType.COMPONENT, "RES0805", {Solid(Rect(-2, -1, 2, 1), top, top + 0.5)},
                                  Place(60, 50, 90, True, "R1"), Place(70, 50, 90, True, "R2")),
            Item(Of clsComponent)(ecad, clsBaseComponent.ComponentType.COMPONENT, "LED5", {Solid({Circle(0, 0, 5)}, top, top + 8)},
                                  Place(15, 20, 0, True, "D1")),
            Item(Of clsComponent)(ecad, clsBaseComponent.ComponentType.COMPONENT, "CAP1206", {Solid(Rect(-3, -1.5, 3, 1.5), bottom - 1, bottom)},
                                  Place(50, 20, 0, False, "C1"))}

        ' Select's index n names the holes J1-1 to J1-3 at x 82, 85 and 88, y 60; T3 ends at J1-1.
        board.PlatedHoles = {82, 85, 88}.Select(Function(x, n) Hole(ecad, clsBaseComponent.ComponentType.PLATEDHOLE, "J1-" & n + 1, 1.2,
                                                                    clsExtrusion.enmExtrudeType.enPlatedHole, x, 60)).ToArray
        ' Mounting holes of diameter 3 sit 5 mm in from each corner, named MH1 to MH4.
        board.NonPlatedHoles = {New PointF(5, 5), New PointF(95, 5), New PointF(5, 65), New PointF(95, 65)}.Select(
            Function(p, n) Hole(ecad, clsBaseComponent.ComponentType.Hole, "MH" & n + 1, 3, clsExtrusion.enmExtrudeType.Hole, p.X, p.Y)).ToArray
        ' V1 at (45, 30) joins T2 on top to T4 on the bottom, and V2 at (65, 30) joins T5 to T6.
        board.Vias = {New PointF(45, 30), New PointF(65, 30), New PointF(40, 50)}.Select(
            Function(p, n) Hole(ecad, clsBaseComponent.ComponentType.via, "V" & n + 1, 0.8, clsExtrusion.enmExtrudeType.extBOSS, p.X, p.Y)).ToArray

        ' A trace has an extrusion a segment: traces meet at (50, 42), end on pads and vias.
        board.Traces = {
            Trace(ecad, "T1", TopCopper, Line(39.5, 42, 50, 42), Line(50, 42, 60, 50)),
            Trace(ecad, "T2", TopCopper, Line(39.5, 38, 43, 34), Line(43, 34, 45, 30)),
            Trace(ecad, "T3", TopCopper, Line(70, 50, 78, 50), Arc(78, 50, 82, 54, 90), Line(82, 54, 82, 60)),
            Trace(ecad, "T4", BottomCopper, Line(45, 30, 46, 25), Line(46, 25, 47, 20)),
            Trace(ecad, "T5", BottomCopper, Line(53, 20, 65, 30), Line(65, 30, 65, 45)),
            Trace(ecad, "T6", TopCopper, Line(50, 42, 50, 36), Line(50, 36, 65, 30))}

        ' Each pad is a rectangle centred on its position: P1, 3 by 1.2 at (39.5, 42), spans 38 to
        ' 41 in x and 41.4 to 42.6 in y, where T1 starts.
        board.Pads = {
            Pad(ecad, "P1", TopCopper, 39.5, 42, 3, 1.2), Pad(ecad, "P2", TopCopper, 39.5, 38, 3, 1.2),
            Pad(ecad, "P3", TopCopper, 60, 50, 1.2, 1.6), Pad(ecad, "P4", TopCopper, 70, 50, 1.2, 1.6),
            Pad(ecad, "P5", BottomCopper, 47, 20, 1.6, 2), Pad(ecad, "P6", BottomCopper, 53, 20, 1.6, 2)}

        ' Five lines close a pentagon back at (10, 30); with its instance at the origin the points
        ' are board coordinates.
        board.FilledAreas = {Copper(ecad, clsBaseComponent.ComponentType.FilledArea, "GND", TopCopper,
                                    {Line(10, 30, 25, 30), Line(25, 30, 25, 45), Line(25, 45, 15, 45), Line(15, 45, 10, 40), Line(10, 40, 10, 30)})}

        ' Keep-outs and outlines have no height: KO1 lies at the top face, RK1 at the bottom face,
        ' and OO1 traces a border 2 mm inside the board edge.
        board.CompKeepOuts = {Outline(ecad, clsBaseComponent.ComponentType.compkeepout, "KO1", Rect(70, 8, 90, 18), top, True)}
        board.RouteKeepOuts = {Outline(ecad, clsBaseComponent.ComponentType.routekeepout, "RK1", Rect(20, 5, 35, 12), bottom, False)}
        board.OtherOutlines = {Outline(ecad, clsBaseComponent.ComponentType.otheroutline, "OO1", Rect(2, 2, 98, 68), top, True)}
        board.Notes = {New clsNote With {.Text = "SAMPLE REV A", .Xpos = 35, .Ypos = 60, .Height = 3}}

        ' Only latest and the file path are set; MainForm reads the board through latest.objECAD.
        Return New clsECADRevisions With {.latest = New clsRevision With {.objECAD = ecad}, .ECADFilePath = filePath}
    End Function

    ''' <summary>An item of the board, the parent of its instances, held by ecad.</summary>
    Public Function Item(Of T As {clsBaseComponent, New})(ByVal ecad As clsECAD, ByVal type As clsBaseComponent.ComponentType, ByVal id As String,
                                                         ByVal extrusions As clsExtrusion(), ByVal ParamArray instances As clsInstance()) As T
        ' The New constraint lets one helper build a clsComponent, clsKeepout or plain
        ' clsBaseComponent with the same fields.
        Dim result As New T With {.Type = type, .ID = id, .parentobjECAD = ecad, .Instances = instances}
        result.Shape.Extrusions = extrusions
        For Each inst As clsInstance In instances
            ' Each instance points back to its item, which MainForm's DisplayName uses when RefDes
            ' is empty.
            inst.parentComponent = result
            ' The host's own object for an instance: its node in the host's tree, tagged with the
            ' first revision that holds it.
            inst.Tag = New TreeNode(If(inst.RefDes <> "", inst.RefDes, id)) With {.Tag = "1"}
        Next
        Return result
    End Function

    Public Function Place(ByVal x As Double, ByVal y As Double, Optional ByVal rotation As Double = 0, Optional ByVal onTop As Boolean = True,
                          Optional ByVal refDes As String = "") As clsInstance
        ' Zpos follows the side: 1.635 for top, -0.035 for bottom, the same faces components
        ' extrude from.
        Return New clsInstance With {.Xpos = x, .Ypos = y, .Rotation = rotation, .OnTop = onTop, .RefDes = refDes,
                                     .Zpos = If(onTop, LayerZ(TopCopper, 1), LayerZ(BottomCopper, 0))}
    End Function

    Public Function Solid(ByVal segments As clsLineSegment(), ByVal zMin As Double, ByVal zMax As Double) As clsExtrusion
        Return New clsExtrusion With {.LineSegments = segments, .zMin = zMin, .zMax = zMax}
    End Function

    ''' <summary>A trace 0.5 wide on the copper's outer face, one extrusion a segment.</summary>
    Public Function Trace(ByVal ecad As clsECAD, ByVal id As String, ByVal layer As Integer, ByVal ParamArray segments As clsLineSegment()) As clsBaseComponent
        ' Top traces sit on the upper copper face (1.635) and bottom ones on the lower (-0.035);
        ' zMin equals zMax, so each trace is a flat path 0.5 wide.
        Dim face As Double = If(layer = TopCopper, LayerZ(layer, 1), LayerZ(layer, 0))
        Return Item(Of clsBaseComponent)(ecad, clsBaseComponent.ComponentType.trace, id,
                                         segments.Select(Function(s) OnLayer({s}, layer, face, face, 0.5)).ToArray, Place(0, 0, 0, layer = TopCopper))
    End Function

    ''' <summary>A pad or filled area as thick as its copper layer.</summary>
    Public Function Copper(ByVal ecad As clsECAD, ByVal type As clsBaseComponent.ComponentType, ByVal id As String, ByVal layer As Integer,
                           ByVal segments As clsLineSegment(), Optional ByVal x As Double = 0, Optional ByVal y As Double = 0) As clsBaseComponent
        ' The extrusion spans the whole copper row, for example 1.6 to 1.635 on top, with line
        ' width 0; the segments are relative to the instance at (x, y).
        Return Item(Of clsBaseComponent)(ecad, type, id, {OnLayer(segments, layer, LayerZ(layer, 0), LayerZ(layer, 1), 0)}, Place(x, y, 0, layer = TopCopper))
    End Function

    Private Function OnLayer(ByVal segments As clsLineSegment(), ByVal layer As Integer, ByVal zMin As Double, ByVal zMax As Double, ByVal width As Double) As clsExtrusion
        ' Both ends are tied to the same layer through zMinLayer, zMaxLayer and the Layer
        ' definitions, besides the explicit z values.
        Return New clsExtrusion With {.LineSegments = segments, .LineWidth = width, .zMin = zMin, .zMax = zMax, .zMinLayer = layer, .zMaxLayer = layer,
                                      .zMinDef = eLayerDef.Layer, .zMaxDef = eLayerDef.Layer}
    End Function

    Public Function Pad(ByVal ecad As clsECAD, ByVal id As String, ByVal layer As Integer, ByVal x As Double, ByVal y As Double,
                        ByVal width As Double, ByVal height As Double) As clsBaseComponent
        ' Halving width and height centres the rectangle: 1.2 by 1.6 gives x from -0.6 to 0.6 and
        ' y from -0.8 to 0.8.
        Return Copper(ecad, clsBaseComponent.ComponentType.Pad, id, layer, Rect(-width / 2, -height / 2, width / 2, height / 2), x, y)
    End Function

    ''' <summary>A round hole or via through the board, its circle round the instance position.</summary>
    Public Function Hole(ByVal ecad As clsECAD, ByVal type As clsBaseComponent.ComponentType, ByVal id As String, ByVal diameter As Double,
                         ByVal kind As clsExtrusion.enmExtrudeType, ByVal x As Double, ByVal y As Double) As clsBaseComponent
        ' The hole runs from -0.035 to 1.635, through both copper layers; Circle takes a diameter,
        ' so the MH holes are 3 across.
        Dim e As New clsExtrusion With {.LineSegments = {Circle(0, 0, diameter)}, .ExtrudeType = kind,
                                        .zMin = LayerZ(BottomCopper, 0), .zMax = LayerZ(TopCopper, 1), .zMinLayer = BottomCopper, .zMaxLayer = TopCopper}
        Return Item(Of clsBaseComponent)(ecad, type, id, {e}, Place(x, y))
    End Function

    ''' <summary>A keep-out or other outline of no height on one side.</summary>
    Public Function Outline(ByVal ecad As clsECAD, ByVal type As clsBaseComponent.ComponentType, ByVal id As String,
                            ByVal segments As clsLineSegment(), ByVal z As Double, ByVal onTop As Boolean) As clsKeepout
        ' zMin and zMax are both z, so the outline is flat; every type passed here is built as a
        ' clsKeepout.
        Return Item(Of clsKeepout)(ecad, type, id, {New clsExtrusion With {.LineSegments = segments, .zMin = z, .zMax = z}}, Place(0, 0, 0, onTop))
    End Function

    Public Function Line(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As clsLineSegment
        Return New clsLineSegment With {.x1 = x1, .y1 = y1, .x2 = x2, .y2 = y2}
    End Function

    Public Function Arc(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal includeAngle As Double) As clsLineSegment
        ' IncludeAngle is stored as given; T3 uses 90 from (78, 50) to (82, 54).
        Return New clsLineSegment With {.x1 = x1, .y1 = y1, .x2 = x2, .y2 = y2, .IncludeAngle = includeAngle, .segType = clsLineSegment.enumsegType.Arc}
    End Function

    Public Function Circle(ByVal x As Double, ByVal y As Double, ByVal diameter As Double) As clsLineSegment
        ' Start and end are both the centre; the size lives in Diameter.
        Return New clsLineSegment With {.x1 = x, .y1 = y, .x2 = x, .y2 = y, .Diameter = diameter, .segType = clsLineSegment.enumsegType.Circle}
    End Function

    Public Function Rect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As clsLineSegment()
        ' Four lines walk the corners in order and end where they start: Rect(0, 0, 100, 70) gives
        ' (0,0), (100,0), (100,70), (0,70).
        Return {Line(x1, y1, x2, y1), Line(x2, y1, x2, y2), Line(x2, y2, x1, y2), Line(x1, y2, x1, y1)}
    End Function

End Module
