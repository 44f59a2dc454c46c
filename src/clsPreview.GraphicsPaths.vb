' Drives the preview's fade animation, decides for each component type whether and how a feature
' is drawn, builds and caches the GraphicsPath of each instance, and finds the instances whose
' paths fall inside a selection rectangle. Animate calls DrawPreview repeatedly while stepping the
' shared FadePercent from 0 to 100. GetGraphicsInfo takes a fade percentage and turns colours and
' layer position into a CWGraphicsInfo with a 0 to 255 transparency. GetGraphicsPath sends
' requests through CreateGraphicsPath and keeps the results in per-type Hashtables keyed by
' instance, which FindDictionaryEntriesFromPaths later scans. Visibility choices throughout depend
' on the shared TopView flag and on the first board of the latest revision.
Option Strict On
Option Explicit On

Imports cwUDT = cwUDTDEF
Imports cwOPT = cwOPTDEF
Imports System.Drawing.Drawing2D
Imports System.IO
Imports cwlang = cwLanguage.clsLanguageSupport
Imports cwAPP = cwEDMDUDT.UDT

Partial Public Class clsPreview
    Inherits System.Windows.Forms.UserControl


#Region " Private Variables "

#End Region

#Region "FADE OUT AND IN"

    ''' <summary>
    ''' Fades the preview over about 3000 ms by timing one DrawPreview call and picking the step
    ''' count so the steps fill that time. A 150 ms draw gives nSteps = 20, so the loop draws 21
    ''' times with FadePercent 0, 5, 10 ... 100. A 5000 ms draw gives CInt(0.6) = 1, so only 0 and
    ''' 100 are drawn. Always returns True and leaves FadePercent at 100 and IsAnimating False.
    ''' </summary>
    Public Function Animate() As Boolean
        Dim AnimationTime As Integer = 3000                                         'Total time of the fade in ms
        FadePercent = 0
        ' lAnimating holds lRevNo while the loop runs; code reached through DoEvents that sets it
        ' to 0 ends the fade at the next step.
        lAnimating = lRevNo
        IsAnimating = True
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Dim ElapsedTime As TimeSpan
        Dim StartTime As DateTime = DateTime.Now
        DrawPreview(False)
        ElapsedTime = DateTime.Now.Subtract(StartTime)
        ' Math.Max keeps a draw measured as 0 ms from dividing by zero, which then gives 3000
        ' steps.
        Dim nSteps As Integer = CInt(AnimationTime / Math.Max(1, ElapsedTime.TotalMilliseconds))
        If nSteps < 1 Then nSteps = 1
        ' The loop runs nSteps + 1 times, so both the 0 and the 100 percent frames are drawn.
        For StepNo As Integer = 0 To nSteps
            ' DoEvents lets paint and input messages run between frames, which is how a cancel or
            ' a disposal can happen mid-fade; both are checked just below.
            Application.DoEvents()
            If lAnimating = 0 Then Exit For
            ' StepNo / nSteps is a floating division, so with nSteps = 3 the values are 0, 33, 67
            ' and 100 after CByte rounding.
            FadePercent = CByte(StepNo / nSteps * 100)
            If Me.IsDisposed Then Exit For
            DrawPreview(False)
        Next
        IsAnimating = False
        ' Reset whether the loop ran out or was cut short, so later draws use the final value.
        FadePercent = 100
        lAnimating = 0
        System.Windows.Forms.Cursor.Current = Cursors.Default
        Return True
    End Function

    ''' <summary>
    ''' Fills GraphicsInfo for one component and instance: whether to draw it, whether as wireframe,
    ''' its pen width and its transparency T. Only the hole types load colours here, so for the
    ''' other types T must arrive as a 0 to 100 percentage. At the end T becomes 0 to 255 and is
    ''' pushed toward 255 by alphaPercent. The structure is changed in place through ByRef and also
    ''' returned; branches that return early leave T as a percentage with DrawItem False.
    ''' </summary>
    Private Function GetGraphicsInfo(ByVal objBaseComponentIn As cwUDT.clsBaseComponent,
                                     ByVal objInstance As cwUDT.clsInstance,
                                     ByVal highlight As Boolean,
                                     ByVal alphaPercent As Double,
                                     ByRef GraphicsInfo As CWGraphicsInfo) As CWGraphicsInfo
        Dim ExtrudeZ As Double = 0
        Dim Temp As Integer
        ' Defaults each branch keeps unless it overrides them; DrawItem stays True unless a case
        ' hides the feature.
        GraphicsInfo.PenWidth = 0.5
        GraphicsInfo.DrawItem = True
        With objBaseComponentIn
            Select Case .Type
                Case cwUDT.clsBaseComponent.ComponentType.ecadtPanelOutline,
                         cwUDT.clsBaseComponent.ComponentType.ecadtBoardOutline
                    ' Highlighted outlines are always wireframe. Otherwise a board whose last
                    ' layer has LayerZmax 0 is outlined, and with no layer data the component's
                    ' own Height decides.
                    If highlight Then
                        GraphicsInfo.Wireframe = True
                    ElseIf .parentobjECAD.nLayers > 0 Then
                        If .parentobjECAD.LayerZmax(.parentobjECAD.nLayers - 1) = 0 Then
                            GraphicsInfo.Wireframe = True
                        Else
                            GraphicsInfo.Wireframe = False
                        End If
                    ElseIf .Height = 0 Then
                        GraphicsInfo.Wireframe = True
                    Else
                        GraphicsInfo.Wireframe = False
                    End If

                Case cwUDT.clsBaseComponent.ComponentType.ecadtNonPlatedHole,
                         cwUDT.clsBaseComponent.ComponentType.ecadtPlatedHole

                    ' The hole is filled with the preview background when its first extrusion is a
                    ' Hole, so it looks cut through; otherwise it takes the board outline colour.
                    ' Only extrusion 0 is checked, so Shape needs at least one extrusion here.
                    If .Shape.Extrusions(0).ExtrudeType = cwUDT.clsExtrusion.enmExtrudeType.Hole Then
                        cwOPT.clsOptions.Instance.PreviewBackground(GraphicsInfo.bgR, GraphicsInfo.bgG, GraphicsInfo.bgB, GraphicsInfo.bgT)
                    Else
                        cwOPT.clsOptions.Instance.GetGeometryColour(True, cwUDT.clsBaseComponent.ComponentType.ecadtBoardOutline, GraphicsInfo.bgR, GraphicsInfo.bgG, GraphicsInfo.bgB, GraphicsInfo.bgT)
                    End If
                    ' bgT arrives as a percentage from the options; 40 becomes CByte(102.0) = 102.
                    GraphicsInfo.bgT = CByte(GraphicsInfo.bgT * 2.55)                                           'Convert to alpha type      (255 = fully transparent )
                    ' Filtered-out instances are pushed 200 toward transparent, but capped at 220
                    ' rather than 255 so they stay faintly visible: a converted bgT of 30 becomes
                    ' 230, while 153 would reach 353 and is set to 220.
                    If objInstance.IsFilteredOut Then
                        Temp = GraphicsInfo.bgT                                                                 '*** paint instances with filters applied quite light
                        Temp = Temp + 200                                                                       '/
                        If Temp > 255 Then GraphicsInfo.bgT = 220 Else GraphicsInfo.bgT = CByte(Temp)           '/
                    End If
                    ' The fade moves bgT toward 255 by alphaPercent: bgT 102 at alphaPercent 50
                    ' gives 102 + 153 * 0.5 = 178.5, which CByte rounds to 178 (banker's rounding
                    ' to even).
                    GraphicsInfo.bgT = CByte(GraphicsInfo.bgT + (255 - GraphicsInfo.bgT) * _
                                                 (alphaPercent / 100))                                           'Fade
                    ' The previous brush is released before a new one is stored in the shared
                    ' CutBackGroundBrush, which persists between calls.
                    DisposeDrawTool(CutBackGroundBrush)
                    ' A Color alpha is opacity, so the transparency bgT is inverted: bgT 178 gives
                    ' alpha 77.
                    CutBackGroundBrush = New SolidBrush(Color.FromArgb(255 - GraphicsInfo.bgT, GraphicsInfo.bgR, GraphicsInfo.bgG, GraphicsInfo.bgB))

                    cwOPT.clsOptions.Instance.GetGeometryColour(True, cwUDT.clsBaseComponent.ComponentType.ecadtTrace,
                                                                GraphicsInfo.R, GraphicsInfo.G, GraphicsInfo.B,
                                                                GraphicsInfo.T)
                    ' The plating ring uses the trace colour with a fixed 0.2 pen width. T is still a
                    ' percentage here, so the ring takes the 0 to 255 conversion and fade that T gets
                    ' below.
                    GraphicsInfo.PlatingPen = New System.Drawing.Pen(Color.FromArgb(CInt((255 - GraphicsInfo.T * 2.55) * (1 - alphaPercent / 100)), GraphicsInfo.R, GraphicsInfo.G, GraphicsInfo.B), 0.2F)

                Case cwUDT.clsBaseComponent.ComponentType.ecadtTrace

                    ' Traces are drawn as lines of their own width and faded by how far their
                    ' layer sits from the viewed side.
                    GraphicsInfo.Wireframe = True
                    GraphicsInfo.PenWidth = .Shape.Extrusions(0).LineWidth
                    ' In top view ExtrudeZ runs from 0 for zMaxLayer = nLayers - 1 to 1 for
                    ' zMaxLayer 0, and the other way round in bottom view; on a 4-layer board in
                    ' top view, zMaxLayer 1 gives 1 - 1/3 = 0.667.
                    If TopView Then                                                                             'Work out % of viewing level
                        ExtrudeZ = (1 - (CDbl(.Shape.Extrusions(0).zMaxLayer) / CDbl(.parentobjECAD.nLayers - 1)))                         '0 = on bottom layer 1 = on top layer
                    Else
                        ExtrudeZ = (CDbl(.Shape.Extrusions(0).zMaxLayer) / CDbl(.parentobjECAD.nLayers - 1))
                    End If
                    ' On a board of one layer (0 / 0) that layer is both the top and the bottom one.
                    If Double.IsNaN(ExtrudeZ) Then ExtrudeZ = 0
                    ' The obscured share lifts T toward 100: with T = 40 and ExtrudeZ 0.667,
                    ' obscuredPercent is 40 and T becomes 80. ExtrudeZ 1 always gives 100.
                    Dim obscuredPercent As Double = ExtrudeZ * CDbl((100 - GraphicsInfo.T))                     'Work out % obscured 
                    Dim visiblePercent As Double = CDbl(GraphicsInfo.T) + obscuredPercent                       '% visible
                    GraphicsInfo.T = CByte(visiblePercent)
                    ' At 100 percent the trace is hidden, but unlike the filled-area case there is
                    ' no early return, so T is still converted below.
                    If Not GraphicsInfo.T = 100 Then
                    Else
                        GraphicsInfo.DrawItem = False
                    End If

                Case cwUDT.clsBaseComponent.ComponentType.ecadtFilledArea
                    ' The cut brush is replaced with a transparent one so nothing is painted over
                    ' the area; the layer fade then works as for traces.
                    DisposeDrawTool(CutBackGroundBrush)
                    CutBackGroundBrush = New SolidBrush(Color.Transparent)                                      'avoids the background to be 'cut' on top of the feature
                    If TopView Then                                                                             'Work out % of viewing level
                        ExtrudeZ = (1 - (CDbl(.Shape.Extrusions(0).zMaxLayer) / CDbl(.parentobjECAD.nLayers - 1)))                         '0 = on bottom layer 1 = on top layer
                    Else
                        ExtrudeZ = (CDbl(.Shape.Extrusions(0).zMaxLayer) / CDbl(.parentobjECAD.nLayers - 1))
                    End If
                    If Double.IsNaN(ExtrudeZ) Then ExtrudeZ = 0
                    Dim obscuredPercent As Double = ExtrudeZ * CDbl((100 - GraphicsInfo.T))                     'Work out % obscured 
                    Dim visiblePercent As Double = CDbl(GraphicsInfo.T) + obscuredPercent                       '% visible
                    GraphicsInfo.T = CByte(visiblePercent)
                    ' A fully obscured area returns here, leaving T as a percentage.
                    If Not GraphicsInfo.T = 100 Then
                    Else
                        GraphicsInfo.DrawItem = False
                        Return GraphicsInfo
                    End If

                Case cwUDT.clsBaseComponent.ComponentType.ecadtPackageOutline,
                         cwUDT.clsBaseComponent.ComponentType.ecadtFiducial
                    ' Packages and fiducials are drawn only on the side being viewed; a zero
                    ' Height draws just the outline.
                    If objInstance.OnTop = TopView Then
                        If .Height = 0 Then
                            GraphicsInfo.Wireframe = True
                        Else
                            GraphicsInfo.Wireframe = False
                        End If
                    Else
                        GraphicsInfo.DrawItem = False
                        Return GraphicsInfo
                    End If

                Case cwUDT.clsBaseComponent.ComponentType.ecadtVia
                    ' In top view a via must reach at least the board's Height to be shown; in
                    ' bottom view it must start at or below 0. Board data comes from Boards(0) of
                    ' the latest revision, not from the component's own parent.
                    If TopView Then
                        If Not (.Shape.Extrusions(0).zMax < objRevisions.latest.objECAD.Boards(0).Height) Then
                        Else
                            GraphicsInfo.DrawItem = False
                            Return GraphicsInfo
                        End If
                    Else
                        If Not (.Shape.Extrusions(0).zMin > 0) Then
                        Else
                            GraphicsInfo.DrawItem = False
                            Return GraphicsInfo
                        End If
                    End If

                Case cwUDT.clsBaseComponent.ComponentType.ecadtBoardCutout,
                         cwUDT.clsBaseComponent.ComponentType.ecadtObstruction,
                         cwUDT.clsBaseComponent.ComponentType.ecadtKeepin,
                         cwUDT.clsBaseComponent.ComponentType.ecadtKeepout,
                         cwUDT.clsBaseComponent.ComponentType.ecadtRouteKeepout,
                         cwUDT.clsBaseComponent.ComponentType.ecadtViaKeepout,
                         cwUDT.clsBaseComponent.ComponentType.ecadtPourKeepout,
                         cwUDT.clsBaseComponent.ComponentType.ecadtClearance,
                         cwUDT.clsBaseComponent.ComponentType.ecadtHeight,
                         cwUDT.clsBaseComponent.ComponentType.ecadtText,
                         cwUDT.clsBaseComponent.ComponentType.ecadt3dShape,
                         cwUDT.clsBaseComponent.ComponentType.ecadtBoardSlot

                    Dim visiblePercent As Double
                    ' obscuredPercent is the room left between T and fully transparent;
                    ' ZHeightratio picks how much of it to add.
                    Dim obscuredPercent As Double = 100 - GraphicsInfo.T
                    Dim ZHeightratio As Double
                    If .Shape.nExtrusions > 0 Then
                        ' A board starting at or below 0 is handled by side only: the feature
                        ' keeps its T on the viewed side and gets T 100, so it is hidden, on the
                        ' other side.
                        If objRevisions.latest.objECAD.Boards(0).BoardZMin <= 0 Then
                            If TopView Then
                                If .OnTop Then
                                    ZHeightratio = 0
                                Else
                                    ZHeightratio = 1
                                End If

                            Else
                                If .OnTop Then
                                    ZHeightratio = 1
                                Else
                                    ZHeightratio = 0
                                End If

                            End If
                        Else
                            ' Otherwise the ratio comes from the top of the first extrusion
                            ' against the board height, clamped to 0..1: Height 1.6 and zMax 0.8
                            ' give 0.5, so T 20 becomes 20 + 0.5 * 80 = 60. A board height of 0
                            ' falls back to 0 or 1 by whether zMax is above 0.
                            If TopView Then
                                If objRevisions.latest.objECAD.Boards(0).Height > 0 Then
                                    ZHeightratio = 1 - (.Shape.Extrusions(0).zMax / objRevisions.latest.objECAD.Boards(0).Height)                          '0 = on board level 1 = on board top level
                                    If ZHeightratio > 1 Then ZHeightratio = 1
                                    If ZHeightratio < 0 Then ZHeightratio = 0
                                Else
                                    If .Shape.Extrusions(0).zMax > 0 Then
                                        ZHeightratio = 0
                                    Else
                                        ZHeightratio = 1
                                    End If

                                End If
                            Else
                                If objRevisions.latest.objECAD.Boards(0).Height > 0 Then
                                    ZHeightratio = (.Shape.Extrusions(0).zMax / objRevisions.latest.objECAD.Boards(0).Height)                             '1 = on board level 0 = on board top level
                                    If ZHeightratio > 1 Then ZHeightratio = 1
                                    If ZHeightratio < 0 Then ZHeightratio = 0
                                Else
                                    If .Shape.Extrusions(0).zMax > 0 Then
                                        ZHeightratio = 1
                                    Else
                                        ZHeightratio = 0
                                    End If

                                End If
                            End If
                        End If

                        visiblePercent = CDbl(GraphicsInfo.T) + (ZHeightratio * obscuredPercent)
                        GraphicsInfo.T = CByte(visiblePercent)
                        ' Visible features are filled when they have Height and outlined when
                        ' flat. With no extrusions this whole block is skipped and T reaches the
                        ' conversion unchanged.
                        If Not GraphicsInfo.T = 100 Then
                            If Not .Height = 0 Then
                                GraphicsInfo.Wireframe = False
                            Else
                                GraphicsInfo.Wireframe = True
                            End If
                        Else
                            GraphicsInfo.DrawItem = False
                            Return GraphicsInfo
                        End If
                    End If

                Case cwUDT.clsBaseComponent.ComponentType.ecadtPin
                    'Only the alpha conversion below applies

                Case Else
                    ' Any other type is shown only on the half of the board it sits in, found by
                    ' comparing the middle of its first extrusion with half the board height. With
                    ' board Height 1.6 and an extrusion from 1.6 to 3.6, 2.6 >= 0.8, so it shows
                    ' in top view only; a midpoint exactly at 0.8 counts as top.
                    Dim boardMidLayer As Double
                    Dim ComponentMidLayer As Double
                    ' With no extrusions the feature keeps DrawItem True and the defaults.
                    If .Shape.nExtrusions > 0 Then
                        ComponentMidLayer = ((.Shape.Extrusions(0).zMax - .Shape.Extrusions(0).zMin) / 2) + .Shape.Extrusions(0).zMin
                        boardMidLayer = objRevisions.latest.objECAD.Boards(0).Height / 2
                        If (ComponentMidLayer >= boardMidLayer) And TopView Then                                        'Board is on top? layer 0 = board level 1 = board top level
                            If Not .Height = 0 Then
                                GraphicsInfo.Wireframe = False
                            Else
                                GraphicsInfo.Wireframe = True
                            End If
                        ElseIf (ComponentMidLayer < boardMidLayer) And (Not TopView) Then       'Board is on bottom?
                            If Not .Height = 0 Then
                                GraphicsInfo.Wireframe = False
                            Else
                                GraphicsInfo.Wireframe = True
                            End If
                        Else
                            GraphicsInfo.DrawItem = False
                            Return GraphicsInfo
                        End If
                    End If

            End Select

            ' T must still be 0 to 100 here: 100 * 2.55 = 255 is the largest value CByte accepts,
            ' and a T a little above 100 raises OverflowException.
            GraphicsInfo.T = CByte(GraphicsInfo.T * 2.55)                                               'Convert to alpha type    (255 = fully transparent )
            ' Same fade as for bgT above; alphaPercent 0 leaves T unchanged and 100 gives 255.
            GraphicsInfo.T = CByte(GraphicsInfo.T + ((255 - GraphicsInfo.T) * (alphaPercent / 100)))    'Fade


        End With
        Return GraphicsInfo
    End Function

    ''' <summary>
    ''' Returns the path of one instance, using a lazily created Hashtable per type as a cache keyed
    ''' by the instance object. Except for packages and fiducials, a cached path is returned as it
    ''' is, so it keeps the geometry it was built with until its entry is removed or the table
    ''' replaced.
    ''' </summary>
    Private Function GetGraphicsPath(ByVal objInstance As cwUDT.clsInstance, ByVal bComp As cwUDT.clsBaseComponent, Optional ByVal ExtrudeNo As Integer = 0) As GraphicsPath
        Dim GP As GraphicsPath = Nothing

        Select Case bComp.Type
            Case cwUDT.clsBaseComponent.ComponentType.ecadtPackageOutline,
                     cwUDT.clsBaseComponent.ComponentType.ecadtFiducial
                ' Packages and fiducials are rebuilt on every call and their entry is added or
                ' overwritten, so the table holds the latest path for each such instance.
                Dim PathExists As Boolean = False
                If ComponentsGraphicsPaths IsNot Nothing Then
                    If ComponentsGraphicsPaths.ContainsKey(objInstance) Then
                        PathExists = True
                    End If
                Else
                    ' The capacity is the board's component count and is only an initial size
                    ' hint; Boards(0) of the component's parent must exist.
                    ComponentsGraphicsPaths = New Hashtable(bComp.parentobjECAD.Boards(0).nComponents)
                End If
                GP = CreateGraphicsPath(objInstance, bComp)
                If Not PathExists Then
                    ComponentsGraphicsPaths.Add(objInstance, GP)
                Else
                    ComponentsGraphicsPaths.Item(objInstance) = GP
                End If
                Return GP

            Case cwUDT.clsBaseComponent.ComponentType.ecadtBoardOutline
                ' ExtrudeNo is one-based here: 0 builds all extrusions, n builds only extrusion n
                ' - 1. Board outline paths are not cached.
                If ExtrudeNo > 0 Then
                    GP = CreateGraphicsPath(objInstance, bComp, ExtrudeNo - 1)
                Else
                    GP = CreateGraphicsPath(objInstance, bComp)
                End If
                Return GP

            Case cwUDT.clsBaseComponent.ComponentType.ecadtBoardCutout,
                     cwUDT.clsBaseComponent.ComponentType.ecadtObstruction,
                     cwUDT.clsBaseComponent.ComponentType.ecadtKeepin,
                     cwUDT.clsBaseComponent.ComponentType.ecadtKeepout,
                     cwUDT.clsBaseComponent.ComponentType.ecadtRouteKeepout,
                     cwUDT.clsBaseComponent.ComponentType.ecadtViaKeepout,
                     cwUDT.clsBaseComponent.ComponentType.ecadtPourKeepout,
                     cwUDT.clsBaseComponent.ComponentType.ecadtClearance,
                     cwUDT.clsBaseComponent.ComponentType.ecadtHeight,
                     cwUDT.clsBaseComponent.ComponentType.ecadtText,
                     cwUDT.clsBaseComponent.ComponentType.ecadtBoardSlot

                ' A new table is empty, so the lookup is needed only when one exists; it also
                ' stops Add from throwing on a duplicate key.
                If OutlinesGraphicsPaths Is Nothing Then
                    OutlinesGraphicsPaths = New Hashtable(bComp.parentobjECAD.Boards(0).nKeepouts)
                Else
                    If OutlinesGraphicsPaths.ContainsKey(objInstance) Then Return CType(OutlinesGraphicsPaths(objInstance), GraphicsPath)
                End If
                GP = CreateGraphicsPath(objInstance, bComp)
                OutlinesGraphicsPaths.Add(objInstance, GP)

            Case cwUDT.clsBaseComponent.ComponentType.ecadtFilledArea
                If FilledAreaGraphicsPaths Is Nothing Then
                    FilledAreaGraphicsPaths = New Hashtable(bComp.parentobjECAD.Boards(0).nFilledAreas)
                Else
                    If FilledAreaGraphicsPaths.ContainsKey(objInstance) Then Return CType(FilledAreaGraphicsPaths(objInstance), GraphicsPath)
                End If
                GP = CreateGraphicsPath(objInstance, bComp)
                FilledAreaGraphicsPaths.Add(objInstance, GP)

            Case cwUDT.clsBaseComponent.ComponentType.ecadtPad

                If PadsGraphicsPaths Is Nothing Then
                    PadsGraphicsPaths = New Hashtable(bComp.parentobjECAD.Boards(0).nPads)
                Else
                    If PadsGraphicsPaths.ContainsKey(objInstance) Then Return CType(PadsGraphicsPaths(objInstance), GraphicsPath)
                End If
                GP = CreateGraphicsPath(objInstance, bComp)
                PadsGraphicsPaths.Add(objInstance, GP)

            Case cwUDT.clsBaseComponent.ComponentType.ecadtTrace

                If TracesGraphicsPaths Is Nothing Then
                    TracesGraphicsPaths = New Hashtable(bComp.parentobjECAD.Boards(0).nTraces)
                Else
                    If TracesGraphicsPaths.ContainsKey(objInstance) Then Return CType(TracesGraphicsPaths(objInstance), GraphicsPath)
                End If
                GP = CreateGraphicsPath(objInstance, bComp)
                TracesGraphicsPaths.Add(objInstance, GP)

            Case cwUDT.clsBaseComponent.ComponentType.ecadtVia

                If ViasGraphicsPaths Is Nothing Then
                    ViasGraphicsPaths = New Hashtable(bComp.parentobjECAD.Boards(0).nVias)
                Else
                    If ViasGraphicsPaths.ContainsKey(objInstance) Then Return CType(ViasGraphicsPaths(objInstance), GraphicsPath)
                End If
                GP = CreateGraphicsPath(objInstance, bComp)
                ViasGraphicsPaths.Add(objInstance, GP)

            Case cwUDT.clsBaseComponent.ComponentType.ecadtNonPlatedHole

                If NonPlatedGraphicsPaths Is Nothing Then
                    NonPlatedGraphicsPaths = New Hashtable(bComp.parentobjECAD.Boards(0).nNonPlatedHoles)
                Else
                    If NonPlatedGraphicsPaths.ContainsKey(objInstance) Then Return CType(NonPlatedGraphicsPaths(objInstance), GraphicsPath)
                End If
                GP = CreateGraphicsPath(objInstance, bComp)
                NonPlatedGraphicsPaths.Add(objInstance, GP)

            Case cwUDT.clsBaseComponent.ComponentType.ecadtPlatedHole

                If PlatedHoleGraphicsPaths Is Nothing Then
                    PlatedHoleGraphicsPaths = New Hashtable(bComp.parentobjECAD.Boards(0).nPlatedHoles)
                Else
                    If PlatedHoleGraphicsPaths.ContainsKey(objInstance) Then Return CType(PlatedHoleGraphicsPaths(objInstance), GraphicsPath)
                End If
                GP = CreateGraphicsPath(objInstance, bComp)
                PlatedHoleGraphicsPaths.Add(objInstance, GP)

            ' Types without a table, such as pins and 3D shapes, are built fresh on each call.
            Case Else
                GP = CreateGraphicsPath(objInstance, bComp)
                Return GP
        End Select
        Return GP
    End Function

    ''' <summary>
    ''' Builds the path of one instance from its shape's extrusions, either all of them (extrudeNo
    ''' -1) or the single one given. Each extrusion's segments go into tempGP, which is appended to
    ''' gp with connect False so one extrusion's figure never joins the next. Package and fiducial
    ''' segments are rotated and placed one by one; every other type is built in shape coordinates
    ''' and moved as a whole by TransformGraphicsPath.
    ''' </summary>
    Private Function CreateGraphicsPath(ByVal objInstance As cwUDT.clsInstance, ByVal bComp As cwUDT.clsBaseComponent, Optional ByVal extrudeNo As Integer = -1) As GraphicsPath

        '------------------------------------------------------
        ' Create A new Empty GraphicsPath for the Requested Instance
        '------------------------------------------------------
        Dim tempGP As GraphicsPath
        Dim gp As GraphicsPath
        Dim arc As Double
        Dim X1, X2, Y1, Y2 As Double
        Dim Radius As Double
        Dim Xc, Yc, StartAngle, EndAngle As Double
        Dim StartExtrude As Integer
        Dim EndExtrude As Integer
        Dim lineSegment() As cwUDT.clsLineSegment

        tempGP = New GraphicsPath
        gp = New GraphicsPath
        gp.Reset()

        ' No shape, or too few extrusions for the requested index, gives an empty path rather than
        ' an error.
        If bComp.Shape Is Nothing Then Return gp
        If bComp.Shape.nExtrusions < extrudeNo + 1 Then Return gp
        '------------------------------------------------------
        ' Create the Graphics Path by stepping through
        ' the Extrusions
        '------------------------------------------------------
        If extrudeNo = -1 Then
            StartExtrude = 0
            EndExtrude = bComp.Shape.nExtrusions - 1
        Else
            StartExtrude = extrudeNo
            EndExtrude = extrudeNo
        End If
        ' The parameter is reused as the loop variable, so after the loop it no longer holds the
        ' caller's value.
        For extrudeNo = StartExtrude To EndExtrude
            ' Board outline extrusions that are filtered out add nothing.
            If (bComp.Type = cwUDT.clsBaseComponent.ComponentType.ecadtBoardOutline) And bComp.Shape.Extrusions(extrudeNo).IsFilteredOut Then
            Else
                lineSegment = Nothing
                tempGP.Reset()
                '------------------------------------------------------
                ' Check if Thicken Lines are The Primary
                ' Graphic Primitive
                '------------------------------------------------------
                If (bComp.Shape.Extrusions(extrudeNo).LineWidth > 0) AndAlso (bComp.Shape.nExtrusions > 1) Then
                    ' Thickened outlines are used only for a shape with a line width and more than
                    ' one extrusion; when this gives Nothing the plain LineSegments are used
                    ' below.
                    lineSegment = bComp.Shape.Extrusions(extrudeNo).GetThickenedLines
                End If

                '------------------------------------------------------
                ' Lines are The Primary Graphic Primitive
                '------------------------------------------------------
                If lineSegment Is Nothing Then
                    lineSegment = bComp.Shape.Extrusions(extrudeNo).LineSegments
                End If

                If lineSegment IsNot Nothing Then
                    '------------------------------------------------------
                    ' Apply Scale, Offset and Rotation
                    ' Create Preview Graphics path
                    '------------------------------------------------------
                    For LineSegmentNo As Integer = 0 To lineSegment.Length - 1
                        ' Coordinates pass through CSng, so they carry only single precision even
                        ' though held as Double.
                        X1 = CSng(lineSegment(LineSegmentNo).x1)
                        Y1 = CSng(lineSegment(LineSegmentNo).y1)
                        X2 = CSng(lineSegment(LineSegmentNo).x2)
                        Y2 = CSng(lineSegment(LineSegmentNo).y2)
                        arc = CSng(lineSegment(LineSegmentNo).IncludeAngle)
                        If (bComp.Type = cwUDT.clsBaseComponent.ComponentType.ecadtPackageOutline) Or (bComp.Type = cwUDT.clsBaseComponent.ComponentType.ecadtFiducial) Then
                            ' Rotation by the instance angle is applied before the shape and
                            ' instance offsets are added.
                            RotateSegment(X1, Y1, X2, Y2, arc, objInstance.Rotation)
                            X1 = CSng(X1 + bComp.Shape.Xpos) + objInstance.Xpos
                            Y1 = CSng(Y1 + bComp.Shape.Ypos) + objInstance.Ypos
                            X2 = CSng(X2 + bComp.Shape.Xpos) + objInstance.Xpos
                            Y2 = CSng(Y2 + bComp.Shape.Ypos) + objInstance.Ypos
                        End If


                        ' Any segment type other than Line or Arc is drawn as a circle of Diameter
                        ' centred on (x1, y1).
                        Select Case lineSegment(LineSegmentNo).segType
                            Case cwUDT.clsLineSegment.enumsegType.Line
                                tempGP.AddLine(CSng(X1), CSng(Y1), CSng(X2), CSng(Y2))
                            Case cwUDT.clsLineSegment.enumsegType.Arc
                                ' CalcArcParameters derives Xc, Yc, Radius and the two angles from
                                ' the endpoints and included angle; AddArc receives a square of
                                ' side 2 * Radius.
                                CalcArcParameters(X1, Y1, X2, Y2, arc, Xc, Yc, Radius, StartAngle, EndAngle)
                                tempGP.AddArc(CSng(Xc), CSng(Yc), CSng(Radius * 2), CSng(Radius * 2), CSng(StartAngle), CSng(EndAngle))
                            Case Else
                                Radius = CSng((lineSegment(LineSegmentNo).Diameter) / 2)
                                tempGP.AddEllipse(CSng(X1 - Radius), CSng(Y1 - Radius), CSng(Radius * 2), CSng(Radius * 2))
                        End Select
                    Next

                End If
                ' A failure while appending one extrusion is shown in a message box and the loop
                ' goes on with the next.
                Try
                    If tempGP.PointCount > 0 Then gp.AddPath(tempGP, False)
                Catch ex As Exception
                    MsgBox(ex.ToString)
                End Try
            End If
        Next

        '------------------------------------------------------
        ' Apply Scale, Transformation and OffSet to the
        ' Path (if required)
        '------------------------------------------------------
        If (Not IsNothing(lineSegment)) AndAlso (Not lineSegment.Count = 0) Then
            ' lineSegment holds the segments of the last extrusion processed; when it has any,
            ' packages and fiducials return here because their points are already placed.
            If bComp.Type = cwUDT.clsBaseComponent.ComponentType.ecadtPackageOutline Or
                        bComp.Type = cwUDT.clsBaseComponent.ComponentType.ecadtFiducial Then

                Return gp
            End If

        End If

        ' Other paths are rotated and offset as a whole. The mirror flag is True only for a
        ' package or fiducial not on top, which reaches this line only when the last extrusion
        ' gave no segments.
        Return TransformGraphicsPath(gp, objInstance.Rotation, bComp.Shape.Xpos + objInstance.Xpos, bComp.Shape.Ypos + objInstance.Ypos,
                                     (Not objInstance.OnTop) And ((bComp.Type = cwUDT.clsBaseComponent.ComponentType.ecadtPackageOutline) Or (bComp.Type = cwUDT.clsBaseComponent.ComponentType.ecadtFiducial)))
    End Function

    ''' <summary>
    ''' Returns figure number index (0-based) of path: the iterator is advanced index + 1 times and
    ''' the last call leaves that subpath in returnPath. A path of Nothing gives an empty path.
    ''' </summary>
    Private Function GetSubPath(ByVal path As GraphicsPath, ByVal index As Integer) As GraphicsPath
        Dim returnPath As New GraphicsPath
        Dim startNewFigure As Boolean
        If path IsNot Nothing Then
            Dim pIT As New GraphicsPathIterator(path)
            pIT.Rewind()
            For ii As Integer = 0 To index
                pIT.NextSubpath(returnPath, startNewFigure)
            Next
        End If
        Return returnPath
    End Function

    ''' <summary>
    ''' Builds a new table with one path per instance of every component in baseArray, keyed by
    ''' instance. Nothing in gives Nothing out, and an instance object appearing twice makes
    ''' Hashtable.Add throw.
    ''' </summary>
    Private Function CreateGraphicsPaths(ByVal baseArray() As cwUDT.clsBaseComponent) As Hashtable
        Dim returnHash As Hashtable = Nothing
        If baseArray IsNot Nothing Then
            returnHash = New Hashtable(baseArray.Length)
            For Each baseComponent As cwUDT.clsBaseComponent In baseArray
                For i As Integer = 0 To baseComponent.nInstances - 1
                    returnHash.Add(baseComponent.Instances(i), CreateGraphicsPath(baseComponent.Instances(i), baseComponent))
                Next
            Next
        End If
        Return returnHash
    End Function

    ''' <summary>
    ''' The part of path inside rect (both in board units), as a region in pixels. Built from the
    ''' rectangle and in pixels because Mono's libgdiplus rasterises a path region in world units
    ''' and gives an empty result for a path region intersected with a rectangle, or with a
    ''' rectangle of about one pixel that does not cover whole pixels: the rectangle is widened to them.
    ''' </summary>
    Private Function ClipPathRegion(ByVal path As GraphicsPath, ByVal rect As RectangleF) As Region
        ' The path is cloned so the scale does not touch the caller's cached path. Using disposes
        ' the clone and the matrix but not the returned Region, which the caller must dispose.
        Using pixelPath As GraphicsPath = CType(path.Clone, GraphicsPath), scale As New Matrix(pScale, 0, 0, pScale, 0, 0)
            pixelPath.Transform(scale)
            ' Edges are rounded outward to whole pixels: with pScale 10, a rect from 1.23 to 4.56
            ' becomes 12 to 46.
            Dim result As New Region(RectangleF.FromLTRB(CSng(Math.Floor(rect.Left * pScale)), CSng(Math.Floor(rect.Top * pScale)), CSng(Math.Ceiling(rect.Right * pScale)), CSng(Math.Ceiling(rect.Bottom * pScale))))
            result.Intersect(pixelPath)
            Return result
        End Using
    End Function

    ''' <summary>
    ''' True when the two areas differ by less than tolerance as a ratio: areas 100 and 95 give |1 -
    ''' 1.0526| = 0.053, inside 0.1. An A2 of zero gives an infinite or NaN ratio and so False.
    ''' </summary>
    Private Function CompareBounds(ByVal rect1 As RectangleF, ByVal rect2 As RectangleF, ByVal tolerance As Single) As Boolean
        Dim A1 As Single
        Dim A2 As Single
        A1 = rect1.Width * rect1.Height
        A2 = rect2.Width * rect2.Height
        Return Math.Abs(1 - (A1 / A2)) < tolerance
    End Function

    ''' <summary>
    ''' Gives the height that decides which side a picked instance belongs to, and sets isHole for
    ''' holes and vias. Nothing returns 0, the default of Single. An instance without a parent
    ''' component, or a package or fiducial, uses its ZAbs; other types use the bottom of their
    ''' first extrusion.
    ''' </summary>
    Private Function GetZHeight(ByVal inst As cwUDT.clsInstance, ByRef isHole As Boolean) As Single
        isHole = False
        If inst Is Nothing Then Return Nothing
        Dim comp As cwUDT.clsBaseComponent = inst.parentComponent

        If comp Is Nothing Then Return CSng(inst.ZAbs)

        Select Case comp.Type
            Case cwUDT.clsBaseComponent.ComponentType.ecadtPackageOutline, cwUDT.clsBaseComponent.ComponentType.ecadtFiducial
                Return CSng(inst.ZAbs)

            Case Else
                isHole = (comp.Type = cwUDT.clsBaseComponent.ComponentType.ecadtPlatedHole) Or (comp.Type = cwUDT.clsBaseComponent.ComponentType.ecadtNonPlatedHole) Or (comp.Type = cwUDT.clsBaseComponent.ComponentType.ecadtVia)
                Return CSng(comp.Shape.Extrusions(0).zMin)
        End Select
    End Function

    ''' <summary>
    ''' Returns the entries of pathTable whose paths meet rect, or Nothing when none match or the
    ''' table is Nothing. With checkBounds only the path's bounding box must touch rect; otherwise
    ''' the path itself must overlap it, and for area selection nearly all of it must lie inside.
    ''' Any exception ends the scan and returns what was collected so far.
    ''' </summary>
    Private Function FindDictionaryEntriesFromPaths(ByVal rect As RectangleF, ByVal pathTable As Hashtable, Optional ByVal checkBounds As Boolean = False) As DictionaryEntry()
        Dim result() As DictionaryEntry = Nothing
        Dim resultCount As Integer = 0
        Dim r As Region = Nothing
        Dim g As Graphics = Nothing
        Dim gPath As GraphicsPath
        Dim bounds As RectangleF
        Dim height As Single
        Dim isHole As Boolean
        Dim dictEntry As DictionaryEntry
        Dim inst As cwUDT.clsInstance = Nothing
        Try
            ' The Graphics is scaled by pScale to match the pixel regions from ClipPathRegion;
            ' Finally disposes it, also on the early return below.
            g = CreateGraphics()

            g.ScaleTransform(pScale, pScale)
            If pathTable Is Nothing Then Return Nothing
            For Each dictEntry In pathTable
                inst = CType(dictEntry.Key, cwUDT.clsInstance)
                gPath = CType(dictEntry.Value, GraphicsPath)
                ' The previous entry's region is released before r is replaced.
                If r IsNot Nothing Then r.Dispose()
                r = ClipPathRegion(gPath, rect)
                ' The whole feature's bounds are taken from the whole path, clipped to its own
                ' bounds, because r holds only the overlap with rect.
                If Me.SelectionType = enSelectionType.Area Then
                    Using whole As Region = ClipPathRegion(gPath, gPath.GetBounds)
                        bounds = whole.GetBounds(g)
                    End Using
                End If
                If (checkBounds) Then
                    ' Region.IsVisible tests whether any part of the path's bounding box falls
                    ' inside rect; this mode applies no side or height filter.
                    Dim region2 As New Region(rect)
                    If region2.IsVisible(gPath.GetBounds) Then
                        ReDim Preserve result(resultCount)
                        result(resultCount) = dictEntry
                        resultCount += 1
                    End If
                    region2.Dispose()
                Else
                    If r.IsEmpty(g) Then Continue For
                    If Me.SelectionType = enSelectionType.Area Then
                        ' Area selection keeps a feature only when the bounds of its overlap are
                        ' within 10 percent in area of the whole feature's bounds, so it must lie
                        ' almost fully inside rect.
                        If Not CompareBounds(bounds, r.GetBounds(g), 0.1) Then Continue For
                    End If
                    height = GetZHeight(inst, isHole)
                    ' Top view keeps features above 0 and bottom view those at or below 0; holes
                    ' and vias pass in both views.
                    If (height > 0 And Me.TopView) Or (height <= 0 And TopView = False) Or isHole Then
                        ' The array grows by one element per match, so result is exactly
                        ' resultCount long.
                        ReDim Preserve result(resultCount)
                        result(resultCount) = dictEntry
                        resultCount += 1
                    End If
                End If
            Next
        Catch ex As Exception
        Finally
            If r IsNot Nothing Then r.Dispose()
            If g IsNot Nothing Then g.Dispose()
        End Try
        Return result
    End Function

#End Region

End Class
