Option Explicit On

Namespace cwUDTDEF

    Public Class clsLocation
        Public Xpos As Double
        Public Ypos As Double
    End Class

    ''' <summary>
    ''' How an extrusion's z extent is given: by values only, or by a layer of the stack.
    ''' </summary>
    Public Enum eLayerDef
        NotDefined = 0
        Layer = 1
    End Enum

    Public Class clsLineSegment
        Public Enum enumsegType
            Line = 0
            segLINE = 0
            enLine = 0
            Arc = 1
            segARC = 1
            enArc = 1
            ''' <summary>A full circle of Diameter round x1, y1.</summary>
            Circle = 2
        End Enum

        Public x1 As Double
        Public y1 As Double
        Public x2 As Double
        Public y2 As Double
        ''' <summary>Degrees; a positive angle turns anticlockwise from x1, y1 to x2, y2.</summary>
        Public IncludeAngle As Double
        Public Diameter As Double
        Public segType As enumsegType

        ''' <summary>
        ''' Centre, radius and start angle (degrees) of an arc, the centre on the side that the
        ''' sign of IncludeAngle gives, as the preview's ArcCentre places it.
        ''' </summary>
        Friend Sub ArcGeometry(ByRef cx As Double, ByRef cy As Double, ByRef r As Double, ByRef startAngle As Double)
            Dim mx As Double = (x1 + x2) / 2
            Dim my As Double = (y1 + y2) / 2
            Dim hx As Double = x1 - mx
            Dim hy As Double = y1 - my
            Dim hl As Double = Math.Sqrt(hx * hx + hy * hy)
            Dim d As Double = hl / Math.Tan(Math.Abs(IncludeAngle) * Math.PI / 360)
            If IncludeAngle >= 0 Then
                cx = mx + d * hy / hl
                cy = my - d * hx / hl
            Else
                cx = mx - d * hy / hl
                cy = my + d * hx / hl
            End If
            r = Math.Sqrt((x1 - cx) ^ 2 + (y1 - cy) ^ 2)
            startAngle = Math.Atan2(y1 - cy, x1 - cx) * 180 / Math.PI
        End Sub

        ''' <summary>
        ''' The segment turned anticlockwise by rotation degrees about the origin, then mirrored in
        ''' X when mirror is set (which also turns an arc the other way).
        ''' </summary>
        Friend Function Transformed(ByVal rotation As Double, ByVal mirror As Boolean) As clsLineSegment
            Dim s As clsLineSegment = CType(MemberwiseClone(), clsLineSegment)
            Dim a As Double = rotation * Math.PI / 180
            s.x1 = x1 * Math.Cos(a) - y1 * Math.Sin(a)
            s.y1 = x1 * Math.Sin(a) + y1 * Math.Cos(a)
            s.x2 = x2 * Math.Cos(a) - y2 * Math.Sin(a)
            s.y2 = x2 * Math.Sin(a) + y2 * Math.Cos(a)
            If mirror Then
                s.x1 = -s.x1
                s.x2 = -s.x2
                s.IncludeAngle = -IncludeAngle
            End If
            Return s
        End Function

        ''' <summary>Widens the box minX..maxY to hold the segment, arcs by their true extent.</summary>
        Friend Sub AddToEnvelope(ByRef minX As Double, ByRef minY As Double, ByRef maxX As Double, ByRef maxY As Double)
            Select Case segType
                Case enumsegType.Line
                    AddPoint(x1, y1, minX, minY, maxX, maxY)
                    AddPoint(x2, y2, minX, minY, maxX, maxY)
                Case enumsegType.Arc
                    Dim cx, cy, r, a0 As Double
                    ArcGeometry(cx, cy, r, a0)
                    AddPoint(x1, y1, minX, minY, maxX, maxY)
                    AddPoint(x2, y2, minX, minY, maxX, maxY)
                    ' Each axis point the arc sweeps over is an extreme.
                    For q As Integer = 0 To 270 Step 90
                        Dim turn As Double = If(IncludeAngle >= 0, q - a0, a0 - q)
                        turn = ((turn Mod 360) + 360) Mod 360
                        If turn <= Math.Abs(IncludeAngle) Then
                            AddPoint(cx + r * Math.Cos(q * Math.PI / 180), cy + r * Math.Sin(q * Math.PI / 180), minX, minY, maxX, maxY)
                        End If
                    Next
                Case Else
                    AddPoint(x1 - Diameter / 2, y1 - Diameter / 2, minX, minY, maxX, maxY)
                    AddPoint(x1 + Diameter / 2, y1 + Diameter / 2, minX, minY, maxX, maxY)
            End Select
        End Sub

        Private Shared Sub AddPoint(ByVal x As Double, ByVal y As Double, ByRef minX As Double, ByRef minY As Double, ByRef maxX As Double, ByRef maxY As Double)
            If x < minX Then minX = x
            If y < minY Then minY = y
            If x > maxX Then maxX = x
            If y > maxY Then maxY = y
        End Sub
    End Class

    Public Class clsExtrusion
        Public Enum enmExtrudeType
            ''' <summary>Solid material.</summary>
            extBOSS = 0
            enBossPad = 0
            ''' <summary>A cut through to the background.</summary>
            Hole = 1
            extINBOSS = 1
            enNonPlatedHole = 1
            ''' <summary>A cut lined with plating.</summary>
            enPlatedHole = 2
        End Enum

        Public LineSegments() As clsLineSegment = {}
        Public ExtrudeType As enmExtrudeType
        Public zMin As Double
        Public zMax As Double
        Public zMinLayer As Integer
        Public zMaxLayer As Integer
        Public zMinDef As eLayerDef
        Public zMaxDef As eLayerDef
        Public LineWidth As Double
        Public variableLineWidth As Boolean
        ''' <summary>One width per segment, read when variableLineWidth is set.</summary>
        Public LineWidths() As Double = {}
        Public Property IsFilteredOut As Boolean

        Public ReadOnly Property nLineSegments As Integer
            Get
                Return LineSegments.Length
            End Get
        End Property

        ''' <summary>
        ''' The closed outline of every segment widened to LineWidth: both offset edges, joined at
        ''' each end by a half circle round the end point. A circle widens to a larger circle.
        ''' </summary>
        Public Function GetThickenedLines() As clsLineSegment()
            Dim w As Double = LineWidth / 2
            Dim result As New List(Of clsLineSegment)
            For Each s As clsLineSegment In LineSegments
                Select Case s.segType
                    Case clsLineSegment.enumsegType.Line
                        Dim length As Double = Math.Sqrt((s.x2 - s.x1) ^ 2 + (s.y2 - s.y1) ^ 2)
                        If length = 0 Then Continue For
                        ' (nx, ny) is the left normal of the direction from x1, y1 to x2, y2.
                        Dim nx As Double = -(s.y2 - s.y1) / length * w
                        Dim ny As Double = (s.x2 - s.x1) / length * w
                        result.Add(Segment(s.x1 + nx, s.y1 + ny, s.x2 + nx, s.y2 + ny, 0))
                        result.Add(Segment(s.x2 + nx, s.y2 + ny, s.x2 - nx, s.y2 - ny, -180))
                        result.Add(Segment(s.x2 - nx, s.y2 - ny, s.x1 - nx, s.y1 - ny, 0))
                        result.Add(Segment(s.x1 - nx, s.y1 - ny, s.x1 + nx, s.y1 + ny, -180))
                    Case clsLineSegment.enumsegType.Arc
                        Dim cx, cy, r, a0 As Double
                        s.ArcGeometry(cx, cy, r, a0)
                        Dim a1 As Double = a0 * Math.PI / 180
                        Dim a2 As Double = (a0 + s.IncludeAngle) * Math.PI / 180
                        Dim cap As Double = If(s.IncludeAngle >= 0, 180, -180)
                        Dim ox1 As Double = cx + (r + w) * Math.Cos(a1), oy1 As Double = cy + (r + w) * Math.Sin(a1)
                        Dim ox2 As Double = cx + (r + w) * Math.Cos(a2), oy2 As Double = cy + (r + w) * Math.Sin(a2)
                        Dim ix1 As Double = cx + (r - w) * Math.Cos(a1), iy1 As Double = cy + (r - w) * Math.Sin(a1)
                        Dim ix2 As Double = cx + (r - w) * Math.Cos(a2), iy2 As Double = cy + (r - w) * Math.Sin(a2)
                        result.Add(Segment(ox1, oy1, ox2, oy2, s.IncludeAngle))
                        result.Add(Segment(ox2, oy2, ix2, iy2, cap))
                        result.Add(Segment(ix2, iy2, ix1, iy1, -s.IncludeAngle))
                        result.Add(Segment(ix1, iy1, ox1, oy1, cap))
                    Case Else
                        Dim c As clsLineSegment = Segment(s.x1, s.y1, s.x1, s.y1, 0)
                        c.segType = clsLineSegment.enumsegType.Circle
                        c.Diameter = s.Diameter + LineWidth
                        result.Add(c)
                End Select
            Next
            Return result.ToArray
        End Function

        Private Shared Function Segment(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal angle As Double) As clsLineSegment
            Dim s As New clsLineSegment With {.x1 = x1, .y1 = y1, .x2 = x2, .y2 = y2, .IncludeAngle = angle}
            If angle <> 0 Then s.segType = clsLineSegment.enumsegType.Arc
            Return s
        End Function
    End Class

    ''' <summary>
    ''' A shape: its extrusions, offset by the shape's own Xpos and Ypos.
    ''' </summary>
    Public Class clsBaseGeometry
        Inherits clsLocation

        Public Extrusions() As clsExtrusion = {}

        Public ReadOnly Property nExtrusions As Integer
            Get
                Return Extrusions.Length
            End Get
        End Property

        Public ReadOnly Property nBossExtrusions As Integer
            Get
                Return Extrusions.Count(Function(e) e.ExtrudeType = clsExtrusion.enmExtrudeType.extBOSS)
            End Get
        End Property

        ''' <summary>The z extent of all extrusions together.</summary>
        Public ReadOnly Property Height As Double
            Get
                If Extrusions.Length = 0 Then Return 0
                Return Extrusions.Max(Function(e) e.zMax) - Extrusions.Min(Function(e) e.zMin)
            End Get
        End Property

        ''' <summary>
        ''' The extent of all extrusions (extrudeID 0) or of extrusion extrudeID - 1, with the
        ''' shape's offset.
        ''' </summary>
        Public Sub GetEnvelopeSize(ByRef minX As Double, ByRef minY As Double, ByRef maxX As Double, ByRef maxY As Double, ByVal extrudeID As Integer)
            GetEnvelopeSize(minX, minY, maxX, maxY, extrudeID, 0, False)
        End Sub

        ''' <summary>
        ''' As above, with the segments turned by rotation and then mirrored in X when mirror is
        ''' set, before the offset is added. An empty shape gives zeros.
        ''' </summary>
        Friend Sub GetEnvelopeSize(ByRef minX As Double, ByRef minY As Double, ByRef maxX As Double, ByRef maxY As Double,
                                   ByVal extrudeID As Integer, ByVal rotation As Double, ByVal mirror As Boolean)
            minX = Double.MaxValue : minY = Double.MaxValue
            maxX = Double.MinValue : maxY = Double.MinValue
            For e As Integer = 0 To nExtrusions - 1
                If extrudeID = 0 Or e = extrudeID - 1 Then
                    For Each s As clsLineSegment In Extrusions(e).LineSegments
                        s.Transformed(rotation, mirror).AddToEnvelope(minX, minY, maxX, maxY)
                    Next
                End If
            Next
            If minX > maxX Then
                minX = 0 : minY = 0 : maxX = 0 : maxY = 0
            End If
            minX += Xpos : maxX += Xpos
            minY += Ypos : maxY += Ypos
        End Sub
    End Class

End Namespace
