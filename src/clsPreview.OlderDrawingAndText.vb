' Draws the preview picture of board components and their reference-designator text with GDI+
' paths on a UserControl. DrawBaseComponent chooses a colour, a transparency and an
' outline-or-fill mode from the component type, the viewed side and the change state, then builds
' one path per visible extrusion and paints it, adding origin crosses and edge lines for some
' types. DrawRefDes sizes and places an instance's refdes from the shape envelope and the
' animation state, checks layer visibility and passes a clsNote to DrawNote, which turns an alpha
' percentage into a brush and fills the text as a path. The component pen and brushes are class
' fields that are disposed and replaced on each call, while flags such as TopView, FadePercent,
' lShowFiltered and lShowOrigins decide what appears. Option Strict Off lets the Double results of
' the colour arithmetic go straight into Byte variables, which rounds them.
Option Strict Off
Option Explicit On

Imports System
Imports cwUDTDEF
Imports cwEDMDUDT
Imports cwOPTDEF

Partial Public Class clsPreview

    Inherits System.Windows.Forms.UserControl

#Region "Private variables and classes"


    'Pens and Brushes for redrawing the screen without doing the calculations

#End Region

    ''' <summary>
    ''' Draw a base component
    ''' </summary>
    ''' <param name="objBaseComponentIn"></param>
    ''' <param name="InstanceNo"></param>
    Private Sub DrawBaseComponent(ByRef objBaseComponentIn As clsBaseComponent, ByVal InstanceNo As Integer, ExtrudeNo As Integer, ByVal Highlight As Boolean, ByVal DrawAnimated As Boolean, ByVal GraphicsIn As Graphics)

        ' Paints one instance of a component, or one extrusion of it when ExtrudeNo is 1 or more,
        ' onto GraphicsIn. Transparency is worked out first as a 0-100 percentage, then scaled to
        ' 0-255 and subtracted from 255 to give the alpha of the shared ComponentBrush and
        ' ComponentPen. Each visible extrusion then becomes a path of lines, arcs and circles,
        ' offset by the shape and instance positions. Despite its name, DrawSolid = True means the
        ' path is stroked as an outline, and False means it is filled.
        Dim startPointX As Single, startPointY As Single, endPointX As Single, endPointY As Single, angle As Double
        Dim X As Single, Y As Single, Radius As Single, startAngle As Single, SweepAngle As Single
        Dim ColourRed, ColourGreen, ColourBlue As Byte
        Dim ColourTrans As Byte
        Dim FadeToWhite As Byte
        Dim Whiteout As Byte
        Dim Filteredout As Integer
        Dim DrawSolid As Boolean
        Dim Layervisible As Boolean
        Dim ctr As Integer
        Dim HalfHeight As Double
        Dim Extrudezmid As Double
        Dim TrialColour As Integer

        ' When UseNew is set, all drawing goes to DrawBaseComponent2, which takes one extra
        ' trailing argument, passed here as Nothing.
        If UseNew Then
            DrawBaseComponent2(objBaseComponentIn, InstanceNo, ExtrudeNo, Highlight, DrawAnimated, GraphicsIn, Nothing)
            Exit Sub
        End If

        'drawing component
        Dim PathB As New Drawing2D.GraphicsPath()

        '**** set colour and transparency*************************************************************************************************
        FadeToWhite = 0
        ' Amount added to the 0-255 transparency of a filtered-out instance, so that it is drawn
        ' fainter than one that is not filtered.
        Whiteout = 100
        ' When True, fills are skipped and only outlines can appear. It is set below for a new
        ' instance drawn without animation.
        Dim HideFill As Boolean
        HideFill = False
        Dim scFnPen As Drawing.Pen = Nothing
        ' Default stroke width. Only the four-plane scan function case replaces it, with the
        ' extrusion line width, and it sizes both ComponentPen and HighlightPen.
        Dim scFnThick As Double = 0.5

        ' Any exception from here on ends the drawing of this component, and the Finally block
        ' still disposes the path and the extra pen.
        Try

            '----- Cutback plane background colour -----
            cwOPTDEF.clsOptions.Instance.PreviewBackground(ColourRed, ColourGreen, ColourBlue, ColourTrans)
            ' PreviewBackground returns transparency as a percentage, and 2.55 scales it to 0-255.
            ' For example 40% gives 102, so the brush alpha is 255 - 102 = 153.
            ColourTrans = ColourTrans * 2.55
            ' The old brush is disposed before the field is replaced, so each call leaves exactly
            ' one live background brush.
            DisposeDrawTool(CutBackGroundBrush)
            CutBackGroundBrush = New SolidBrush(Color.FromArgb(255 - ColourTrans, ColourRed, ColourGreen, ColourBlue))

            'get default colour
            cwOPTDEF.clsOptions.Instance.GetGeometryColour(True, objBaseComponentIn.Type, ColourRed, ColourGreen, ColourBlue, ColourTrans)

            ' Each branch below either sets DrawSolid and changes ColourTrans, or exits so that
            ' nothing is drawn for this view. At this point ColourTrans is still the 0-100
            ' percentage from GetGeometryColour.
            Select Case objBaseComponentIn.Type
                Case clsBaseComponent.ComponentType.typBoard, clsBaseComponent.ComponentType.typOpening
                    If Highlight Then
                        DrawSolid = True 'to force a line drawing
                    Else
                        ' If the highest layer Zmax is zero then use a line
                        If objBaseComponentIn.parentobjECAD.nLayers > 0 Then
                            ' The top layer's Zmax being zero means the stack-up has no thickness,
                            ' so the board is outlined rather than filled.
                            If objBaseComponentIn.parentobjECAD.LayerZmax(objBaseComponentIn.parentobjECAD.nLayers - 1) = 0 Then
                                DrawSolid = True
                            Else
                                DrawSolid = False
                            End If
                        Else  'revert to old depth criterion
                            ' With no layers defined, a component height of zero selects outline
                            ' drawing instead.
                            If objBaseComponentIn.Height = 0 Then
                                DrawSolid = True
                            Else
                                DrawSolid = False
                            End If
                        End If
                    End If
                ' Cut bosses and shapes get their own background brush. An inner boss cuts back to
                ' the preview background colour, and any other extrusion type cuts back to the
                ' board colour.
                Case clsBaseComponent.ComponentType.typCutBoss, clsBaseComponent.ComponentType.typShape
                    Dim BackRed, BackGreen, BackBlue, BackTrans As Byte
                    If objBaseComponentIn.Shape.Extrusions(0).ExtrudeType = clsExtrusion.enmExtrudeType.extINBOSS Then
                        cwOPTDEF.clsOptions.Instance.PreviewBackground(BackRed, BackGreen, BackBlue, BackTrans)
                    Else
                        cwOPTDEF.clsOptions.Instance.GetGeometryColour(True, clsBaseComponent.ComponentType.typBoard, BackRed, BackGreen, BackBlue, BackTrans)
                    End If

                    BackTrans = BackTrans * 2.55 'convert from % to RGB
                    ' Filteredout is an Integer so that the sum can pass 255 without overflowing
                    ' the Byte. For example 102 + 200 = 302, which is capped to 220, while 40 +
                    ' 200 = 240 is used as it is.
                    If objBaseComponentIn.Instances(InstanceNo).IsFilteredOut Then
                        Filteredout = BackTrans
                        Filteredout = Filteredout + 200
                        If Filteredout > 255 Then
                            BackTrans = 220
                        Else
                            BackTrans = Filteredout
                        End If
                    End If
                    ' Fades the transparency toward 255 by FadeToWhite percent. FadeToWhite still
                    ' holds the 0 set above, because it is only taken from Changed further down,
                    ' so here the background keeps its filtered value.
                    BackTrans = BackTrans + ((255 - BackTrans) * (FadeToWhite / 100))
                    DisposeDrawTool(CutBackGroundBrush)
                    CutBackGroundBrush = New SolidBrush(Color.FromArgb(255 - BackTrans, BackRed, BackGreen, BackBlue))

                    '----- Component edge colour -----
                    cwOPTDEF.clsOptions.Instance.GetGeometryColour(True, clsBaseComponent.ComponentType.typFourPlaneScanfunction, ColourRed, ColourGreen, ColourBlue, ColourTrans)
                    ' ColourTrans is still a 0-100 percentage here, so it is scaled to 0-255: 40%
                    ' gives alpha 153. The 0.2 width is fixed and ignores scFnThick.
                    scFnPen = New Drawing.Pen(Color.FromArgb(255 - ColourTrans * 2.55, ColourRed, ColourGreen, ColourBlue), 0.2)

                Case clsBaseComponent.ComponentType.typFourPlaneScanfunction

                    '**************************Scanning function analysis region
                    DrawSolid = True
                    ' The scan function region is always outlined, and its stroke width comes from
                    ' the first extrusion's LineWidth instead of the 0.5 default.
                    scFnThick = objBaseComponentIn.Shape.Extrusions(0).LineWidth 'pen thickness from the extrusion line width
                    Dim fadefactor As Double

                    Dim delzpercent As Double
                    delzpercent = 100 - ColourTrans 'want to go from passed UDT fade from transparent background to FFColor above background colour.
                    If TopView Then
                        ' Fades by layer position. With 5 layers and zMaxLayer 1 seen from the
                        ' top, fadefactor is 1 - 1/4 = 0.75, so a 20% transparency becomes 20 +
                        ' 0.75 * 80 = 80%. A region on the top layer keeps 20%.
                        fadefactor = 1 - ((objBaseComponentIn.Shape.Extrusions(0).zMaxLayer) / (objBaseComponentIn.parentobjECAD.nLayers - 1)) 'for top
                    Else
                        fadefactor = (objBaseComponentIn.Shape.Extrusions(0).zMaxLayer) / (objBaseComponentIn.parentobjECAD.nLayers - 1) 'for bottom
                    End If
                    ' One layer (0 / 0) is both the top and the bottom layer.
                    If Double.IsNaN(fadefactor) Then fadefactor = 0
                    ColourTrans = ColourTrans + fadefactor * delzpercent
                    ' Fully faded means fully transparent, so the region is skipped. In a top view
                    ' this happens for zMaxLayer 0 whenever there is more than one layer.
                    If ColourTrans = 100 Then
                        Exit Sub 'dont draw component if fade = 100
                    End If

                Case clsBaseComponent.ComponentType.typScanningRegion
                    ' Scanning regions cut back to a transparent brush, so their non-boss
                    ' extrusions leave the existing picture unchanged.
                    DisposeDrawTool(CutBackGroundBrush)
                    CutBackGroundBrush = New SolidBrush(Color.Transparent)
                    ' Uses the same layer-based fade as the scan function case. It does not set
                    ' DrawSolid, so the region is filled rather than outlined.
                    Dim fadefactor As Double
                    Dim delzpercent As Double
                    delzpercent = 100 - ColourTrans 'want to go from passed UDT fade from transparent background to FFColor above background colour.
                    If TopView Then
                        fadefactor = 1 - ((objBaseComponentIn.Shape.Extrusions(0).zMaxLayer) / (objBaseComponentIn.parentobjECAD.nLayers - 1)) 'for top
                    Else
                        fadefactor = (objBaseComponentIn.Shape.Extrusions(0).zMaxLayer) / (objBaseComponentIn.parentobjECAD.nLayers - 1) 'for bottom
                    End If
                    If Double.IsNaN(fadefactor) Then fadefactor = 0
                    ColourTrans = ColourTrans + fadefactor * delzpercent
                    If ColourTrans = 100 Then
                        Exit Sub 'dont draw component if fade = 100
                    End If
                Case clsBaseComponent.ComponentType.typRotRefPointA, clsBaseComponent.ComponentType.typRotRefPointB
                    ' Only draw if top-view and location on top
                    If objBaseComponentIn.Instances(InstanceNo).OnTop = TopView Then
                        If objBaseComponentIn.Height = 0 Then
                            DrawSolid = True
                        Else
                            DrawSolid = False
                        End If
                    Else
                        Exit Sub
                    End If

                Case clsBaseComponent.ComponentType.typSiteRestriction
                    ' Only draw if z-bot of site restriction on the board is 0 .. and always draw solid
                    If TopView Then
                        ' Top view: a site restriction is drawn only if it reaches the board's top
                        ' surface (Height of board 0). Bottom view: it is drawn only if it starts
                        ' at z = 0. DrawSolid stays False, so it is filled.
                        If objBaseComponentIn.Shape.Extrusions(0).zMax < objRevisions.latest.objECAD.Boards(0).Height Then
                            Exit Sub
                        End If
                    Else
                        If objBaseComponentIn.Shape.Extrusions(0).zMin > 0 Then
                            Exit Sub
                        End If
                    End If

                Case clsBaseComponent.ComponentType.typSurface, clsBaseComponent.ComponentType.typBlind, clsBaseComponent.ComponentType.typCuts, clsBaseComponent.ComponentType.typPartition, clsBaseComponent.ComponentType.typCutOut, clsBaseComponent.ComponentType.typBBVia, clsBaseComponent.ComponentType.typBBViaFill, clsBaseComponent.ComponentType.typHole, clsBaseComponent.ComponentType.typRoute, clsBaseComponent.ComponentType.typPad, cwUDTDEF.clsBaseComponent.ComponentType.typTooling, cwUDTDEF.clsBaseComponent.ComponentType.typAnnularRing
                    '  fade component from maximum zmax to zmin
                    Dim fadefactor As Double
                    Dim zfadescale As Double
                    ' zfadescale is how much transparency is left to add. The fade factor scales
                    ' it from none, for a feature at the viewed surface, to all of it for one at
                    ' the far surface.
                    zfadescale = 100 - ColourTrans 'want to go from passed UDT fade from transparent background to FFColor above background colour.
                    If TopView Then
                        If objRevisions.latest.objECAD.Boards(0).Height > 0 Then
                            ' In the top view a feature with zMax 0.8 on a 1.6 thick board gets
                            ' fadefactor 0.5, so 20% transparency becomes 20 + 0.5 * 80 = 60%. The
                            ' clamps below keep features above the board or below z = 0 within 0
                            ' to 1.
                            fadefactor = 1 - (objBaseComponentIn.Shape.Extrusions(0).zMax / objRevisions.latest.objECAD.Boards(0).Height)
                            If fadefactor > 1 Then : fadefactor = 1
                            End If
                            If fadefactor < 0 Then : fadefactor = 0
                            End If
                        Else
                            ' A board of zero height cannot be divided by, so any feature above z
                            ' = 0 shows at full colour and one at or below it fades out
                            ' completely.
                            If objBaseComponentIn.Shape.Extrusions(0).zMax > 0 Then
                                fadefactor = 0
                            Else
                                fadefactor = 1
                            End If
                        End If
                    Else
                        'side view
                        If objRevisions.latest.objECAD.Boards(0).Height > 0 Then
                            ' The side view mirrors the top view: a feature at zMax 0 keeps its
                            ' base colour, and one reaching the board top is fully faded.
                            fadefactor = objBaseComponentIn.Shape.Extrusions(0).zMax / objRevisions.latest.objECAD.Boards(0).Height
                            If fadefactor > 1 Then : fadefactor = 1
                            End If
                            If fadefactor < 0 Then : fadefactor = 0
                            End If
                        Else
                            If objBaseComponentIn.Shape.Extrusions(0).zMax > 0 Then
                                fadefactor = 1
                            Else
                                fadefactor = 0
                            End If
                        End If


                    End If
                    ColourTrans = ColourTrans + fadefactor * zfadescale
                    ' A result of exactly 100% means fully transparent, so the component is not
                    ' drawn at all.
                    If ColourTrans <> 100 Then
                        If objBaseComponentIn.Height = 0 Then
                            DrawSolid = True
                        Else
                            DrawSolid = False
                        End If
                    Else
                        Exit Sub
                    End If
                ' Site transforms keep the base colour with DrawSolid False, so they are filled.
                Case clsBaseComponent.ComponentType.typSiteTransform

                Case Else
                    If objBaseComponentIn.Shape.nExtrusions > 0 Then
                        ' Other types are placed by the midpoint of their first extrusion. For
                        ' example zMin 1.6 and zMax 3.6 give 2.6, which is above half of a 1.6
                        ' thick board (0.8), so the component is drawn only in the top view.
                        Extrudezmid = (objBaseComponentIn.Shape.Extrusions(0).zMax - objBaseComponentIn.Shape.Extrusions(0).zMin) / 2 + objBaseComponentIn.Shape.Extrusions(0).zMin
                        HalfHeight = objRevisions.latest.objECAD.Boards(0).Height / 2                       ' depth criterion
                        If ((Extrudezmid >= HalfHeight) And TopView) Then
                            'draw for component all on top of board
                            If objBaseComponentIn.Height = 0 Then
                                DrawSolid = True
                            Else
                                DrawSolid = False
                            End If
                            ' bottom components on the bottom view
                        ElseIf ((Extrudezmid < HalfHeight) And Not TopView) Then
                            If objBaseComponentIn.Height = 0 Then
                                DrawSolid = True
                            Else
                                DrawSolid = False
                            End If
                        Else
                            ' A component on the other side of the board from the viewed side is
                            ' not drawn.
                            Exit Sub
                        End If
                    Else
                        'unknown component type
                    End If
            End Select

            '****Done colour and transparend**************************************************************************************************************
            '*************************************************************************************************************************************************

            Select Case objBaseComponentIn.Changed
                ' Removal fades toward white as FadePercent rises, reaching FadeToWhite 0 when
                ' FadePercent is 100. Without animation it is drawn normally.
                Case clsInstance.InstanceChanged.CHANGE_Remove
                    If DrawAnimated Then ' add percent components
                        FadeToWhite = 100 - FadePercent
                        HideFill = False
                    Else
                        FadeToWhite = 0
                        HideFill = False
                    End If
                ' New instances fade in, starting fully faded at FadePercent 0 and reaching full
                ' colour at 100 only as far as FadeToWhite is concerned. Without animation their
                ' fill is hidden.
                Case clsInstance.InstanceChanged.CHANGE_NewInstance

                    If DrawAnimated Then
                        FadeToWhite = FadePercent
                        HideFill = False
                    Else
                        FadeToWhite = 0
                        HideFill = True
                    End If
                Case clsInstance.InstanceChanged.CHANGE_None
                    FadeToWhite = 0
                    HideFill = False


            End Select

            ' With several boss extrusions, transparency is replaced outright by 100 - 100/n, so
            ' that stacked fills build up. For example 4 bosses give 75%, which discards any fade
            ' worked out above.
            If objBaseComponentIn.Shape.nBossExtrusions > 1 Then 'could also be a hole extrusion
                ColourTrans = 100 - 100 / (objBaseComponentIn.Shape.nBossExtrusions())
            End If

            ' From here on ColourTrans is 0-255, so 40% becomes 102.
            ColourTrans = ColourTrans * 2.55  'convert from percentage to RGB
            If objBaseComponentIn.Instances(InstanceNo).IsFilteredOut Then
                ' An Integer holds the sum so that a value over 255 can be tested. For example 80%
                ' is 204, plus 100 is 304, which is capped to 220, while 102 + 100 gives 202.
                TrialColour = ColourTrans
                TrialColour = TrialColour + Whiteout
                If TrialColour > 255 Then
                    ColourTrans = 220
                Else
                    ColourTrans = TrialColour
                End If
            End If
            ' Moves transparency toward 255 by FadeToWhite percent. For example 102 with
            ' FadeToWhite 50 gives about 102 + 153 * 0.5 = 178, which is alpha 77.
            ColourTrans = ColourTrans + ((255 - ColourTrans) * (FadeToWhite / 100))

            DisposeDrawTool(ComponentBrush)
            ' ComponentBrush and ComponentPen are class fields that stay alive after this call.
            ' Each one is disposed before it is replaced.
            ComponentBrush = New SolidBrush(Color.FromArgb(255 - ColourTrans, ColourRed, ColourGreen, ColourBlue))   'Always use a solid brush
            DisposeDrawTool(ComponentPen)
            ComponentPen = New Pen(Color.FromArgb(255 - ColourTrans, ColourRed, ColourGreen, ColourBlue), scFnThick)


            '------------------------------------------------------------------------------------------------------------------------------

            HighlightPen.Width = scFnThick
            ' ExtrudeNo 0 means all extrusions. Any other value picks the single extrusion at
            ' ExtrudeNo - 1, wrapped in a one-element array so that the loop below is the same for
            ' both cases.
            Dim extrusions() As clsExtrusion
            Dim nExtrusions As Integer
            If ExtrudeNo = 0 Then
                extrusions = objBaseComponentIn.Shape.Extrusions
                nExtrusions = objBaseComponentIn.Shape.nExtrusions
            Else
                ReDim extrusions(0)
                extrusions(0) = objBaseComponentIn.Shape.Extrusions(ExtrudeNo - 1)
                nExtrusions = 1
            End If

            For ctr = 0 To nExtrusions - 1
                Layervisible = False
                ' When every layer is visible, the per-layer test is skipped.
                If objRevisions.objECAD.nVisibleLayers = objRevisions.objECAD.nLayers Then
                    Layervisible = True
                Else
                    Dim layer As Integer
                    For layer = 0 To (objRevisions.objECAD.nLayers - 1)
                        If objRevisions.objECAD.Layers(layer).visible Then
                            Dim LayerZLevel As Double
                            Dim LayerZmin As Double
                            Dim ExtrudeZmin As Double
                            Dim ExtrudeZmax As Double

                            'If extrusion defined in layers, only check if the layer lies in its layer range, otherwise check extent.

                            If extrusions(ctr).zMinDef And extrusions(ctr).zMaxDef Then
                                If extrusions(ctr).zMinLayer <= layer Then
                                    If extrusions(ctr).zMaxLayer >= layer Then
                                        Layervisible = True
                                        Exit For
                                    End If
                                End If
                                GoTo nextlayer
                            End If

                            LayerZLevel = objRevisions.objECAD.LayerZmax(layer)
                            LayerZmin = objRevisions.objECAD.LayerZmin(layer)

                            ' Reference points take their z range from the instance's absolute Z
                            ' and the component height. Other types use the extrusion's own zMin
                            ' and zMax.
                            If objBaseComponentIn.Type = clsBaseComponent.ComponentType.typRotRefPointA Or objBaseComponentIn.Type = clsBaseComponent.ComponentType.typRotRefPointB Then 'for transforms
                                ExtrudeZmin = objBaseComponentIn.Instances(InstanceNo).ZAbs 'only for transformed assemblies but not the actual component at present.
                                ExtrudeZmax = ExtrudeZmin + objBaseComponentIn.Height
                            Else 'for asms 
                                ExtrudeZmin = extrusions(ctr).zMin 'these need to be the transforms within the assembly!?
                                ExtrudeZmax = extrusions(ctr).zMax
                            End If
                            ' The extrusion counts as visible when either of its ends lies within
                            ' this layer's z range, with both bounds inclusive.
                            If ExtrudeZmin >= LayerZmin And ExtrudeZmin <= LayerZLevel Then
                                Layervisible = True
                                Exit For
                            End If
                            If ExtrudeZmax >= LayerZmin And ExtrudeZmax <= LayerZLevel Then
                                Layervisible = True
                                Exit For
                            End If
                        End If
nextlayer:
                    Next layer
                End If
                ' A filtered-out extrusion is never drawn, whatever its layers show.
                If extrusions(ctr).IsFilteredOut Then : Layervisible = False
                End If

                If Layervisible Then
                    ' The same path object is reused for each extrusion, so it is cleared before
                    ' that extrusion's segments are added.
                    PathB.Reset()
                    Dim segmentNo As Integer
                    For segmentNo = 0 To (extrusions(ctr).nLineSegments - 1)
                        startPointX = extrusions(ctr).LineSegments(segmentNo).x1
                        startPointY = extrusions(ctr).LineSegments(segmentNo).y1
                        endPointX = extrusions(ctr).LineSegments(segmentNo).x2
                        endPointY = extrusions(ctr).LineSegments(segmentNo).y2
                        angle = extrusions(ctr).LineSegments(segmentNo).IncludeAngle
                        'For instances, rotate the extrusions local to the component origin
                        If objBaseComponentIn.Type = clsBaseComponent.ComponentType.typRotRefPointA Or objBaseComponentIn.Type = clsBaseComponent.ComponentType.typRotRefPointB Then
                            ' Reference-point segments are rotated about the component origin
                            ' before they are translated, so the rotation happens in local
                            ' coordinates.
                            RotateSegment(startPointX, startPointY, endPointX, endPointY, angle, objBaseComponentIn.Instances(InstanceNo).Rotation)
                        End If
                        ' Segment coordinates are relative to the shape, so both the shape
                        ' position and the instance position are added to reach board coordinates.
                        startPointX = startPointX + objBaseComponentIn.Shape.Xpos + objBaseComponentIn.Instances(InstanceNo).Xpos
                        startPointY = startPointY + objBaseComponentIn.Shape.Ypos + objBaseComponentIn.Instances(InstanceNo).Ypos
                        endPointX = endPointX + objBaseComponentIn.Shape.Xpos + objBaseComponentIn.Instances(InstanceNo).Xpos
                        endPointY = endPointY + objBaseComponentIn.Shape.Ypos + objBaseComponentIn.Instances(InstanceNo).Ypos

                        If objBaseComponentIn.Changed = clsInstance.InstanceChanged.CHANGE_Location And DrawAnimated Then
                            ' Each point moves by dLocation times cos(FadePercent/100 * pi/2). At
                            ' FadePercent 0 the full dLocation is added, at 50 about 0.707 of it,
                            ' and at 100 none. The offset is the instance's own.
                            startPointX = startPointX - (objBaseComponentIn.Instances(InstanceNo).dLocation.Xpos * (-Math.Cos((FadePercent / 100) * Math.PI / 2)))
                            startPointY = startPointY - (objBaseComponentIn.Instances(InstanceNo).dLocation.Ypos * (-Math.Cos((FadePercent / 100) * Math.PI / 2)))
                            endPointX = endPointX - (objBaseComponentIn.Instances(InstanceNo).dLocation.Xpos * (-Math.Cos((FadePercent / 100) * Math.PI / 2)))
                            endPointY = endPointY - (objBaseComponentIn.Instances(InstanceNo).dLocation.Ypos * (-Math.Cos((FadePercent / 100) * Math.PI / 2)))
                        End If

                        Select Case extrusions(ctr).LineSegments(segmentNo).segType
                            Case clsLineSegment.enumsegType.segLINE
                                PathB.AddLine(startPointX, startPointY, endPointX, endPointY)
                            Case clsLineSegment.enumsegType.segARC
                                'note: path.addarc needs to know the corner of the elipse that the arcs sit in, and dont accept additional radius
                                CalcArcParameters(startPointX, startPointY, endPointX, endPointY, angle, X, Y, Radius, startAngle, SweepAngle)
                                ' CalcArcParameters turns the endpoints and included angle into
                                ' the top-left corner of the arc's bounding square, plus the start
                                ' and sweep angles. That is why the width and height are twice the
                                ' radius.
                                PathB.AddArc(X, Y, Radius * 2, Radius * 2, startAngle, SweepAngle)
                            Case Else 'circle
                                ' For a circle, the first point is its centre, so the bounding
                                ' square starts one radius up and to the left of it.
                                Radius = extrusions(ctr).LineSegments(segmentNo).Diameter / 2
                                PathB.AddEllipse(startPointX - Radius, startPointY - Radius, Radius * 2, Radius * 2)
                        End Select
                    Next
                    ' Filtered-out instances are drawn only when lShowFiltered is on.
                    If Not (objBaseComponentIn.Instances(InstanceNo).IsFilteredOut) Or lShowFiltered Then
                        If Highlight Then
                            ' A highlight follows DrawSolid: an outline type gets an outline in
                            ' HighlightPen, and anything else is filled with HighlightBrush.
                            If DrawSolid Then
                                GraphicsIn.DrawPath(HighlightPen, PathB)
                            Else
                                GraphicsIn.FillPath(HighlightBrush, PathB)
                            End If

                        Else 'draw it properly
                            ' Boss extrusions are filled in the component colour. Any other
                            ' extrusion type is filled with CutBackGroundBrush, so it paints over
                            ' what is underneath rather than adding colour.
                            If extrusions(ctr).ExtrudeType = clsExtrusion.enmExtrudeType.extBOSS Then
                                If DrawSolid Then
                                    GraphicsIn.DrawPath(ComponentPen, PathB)
                                Else
                                    If Not HideFill Then

                                        GraphicsIn.FillPath(ComponentBrush, PathB)

                                    End If
                                End If
                            Else 'cut background and dont fill component
                                If DrawSolid Then
                                    GraphicsIn.DrawPath(ComponentPen, PathB)
                                Else
                                    If Not HideFill Then
                                        GraphicsIn.FillPath(CutBackGroundBrush, PathB)
                                    End If
                                End If
                            End If
                        End If

                        Select Case objBaseComponentIn.Type
                            ' For boards, two unit-length lines from 0,0 mark the origin, one
                            ' along Y and one along X, each with its own pen.
                            Case clsBaseComponent.ComponentType.typBoard
                                'add layer origin crosses
                                If lShowOrigins Then
                                    PathB.Reset()
                                    PathB.AddLine(0, 0, 0, 1)
                                    GraphicsIn.DrawPath(rOriginPen, PathB)
                                    PathB.Reset()
                                    PathB.AddLine(0, 0, 1, 0)
                                    GraphicsIn.DrawPath(bOriginPen, PathB)
                                End If
                            Case clsBaseComponent.ComponentType.typRotRefPointA, clsBaseComponent.ComponentType.typRotRefPointB 'draw a cross at the reference point
                                If lShowOrigins Then
                                    ' For a reference point, the same unit cross is rotated by the
                                    ' instance rotation and moved to the instance position. The
                                    ' shape offset is not added, so it marks the instance origin.
                                    startPointX = 0
                                    startPointY = 0
                                    endPointX = 0
                                    endPointY = 1
                                    RotateSegment(startPointX, startPointY, endPointX, endPointY, 0, objBaseComponentIn.Instances(InstanceNo).Rotation)
                                    startPointX = startPointX + objBaseComponentIn.Instances(InstanceNo).Xpos
                                    startPointY = startPointY + objBaseComponentIn.Instances(InstanceNo).Ypos
                                    endPointX = endPointX + objBaseComponentIn.Instances(InstanceNo).Xpos
                                    endPointY = endPointY + objBaseComponentIn.Instances(InstanceNo).Ypos
                                    PathB.Reset()
                                    PathB.AddLine(startPointX, startPointY, endPointX, endPointY)
                                    GraphicsIn.DrawPath(rOriginPen, PathB)

                                    startPointX = 0
                                    startPointY = 0
                                    endPointX = 1
                                    endPointY = 0
                                    RotateSegment(startPointX, startPointY, endPointX, endPointY, 0, objBaseComponentIn.Instances(InstanceNo).Rotation)
                                    startPointX = startPointX + objBaseComponentIn.Instances(InstanceNo).Xpos
                                    startPointY = startPointY + objBaseComponentIn.Instances(InstanceNo).Ypos
                                    endPointX = endPointX + objBaseComponentIn.Instances(InstanceNo).Xpos
                                    endPointY = endPointY + objBaseComponentIn.Instances(InstanceNo).Ypos
                                    PathB.Reset()
                                    PathB.AddLine(startPointX, startPointY, endPointX, endPointY)
                                    GraphicsIn.DrawPath(bOriginPen, PathB)
                                End If
                            ' Shape outlines get a 0.3 black stroke under the 0.2 scFnPen stroke
                            ' so that they stand out. scFnPen was created in the typShape case
                            ' above. Filtered-out shapes get a faint grey stroke instead.
                            Case clsBaseComponent.ComponentType.typShape  'draw with black to stand out better
                                If objBaseComponentIn.Instances(InstanceNo).IsFilteredOut Then
                                    Using filteredPen As New Pen(Color.FromArgb(100, 192, 192, 192), 0.2)
                                        GraphicsIn.DrawPath(filteredPen, PathB)
                                    End Using
                                Else
                                    Using underlayPen As New Pen(Color.Black, 0.3)
                                        GraphicsIn.DrawPath(underlayPen, PathB)
                                    End Using
                                    GraphicsIn.DrawPath(scFnPen, PathB)
                                End If

                            ' A thin black edge is drawn around cut bosses and site restrictions,
                            ' except when highlighted or filtered out.
                            Case clsBaseComponent.ComponentType.typCutBoss, clsBaseComponent.ComponentType.typSiteRestriction
                                If Not (objBaseComponentIn.Instances(InstanceNo).IsFilteredOut()) Then
                                    If Not Highlight Then
                                        Using edgePen As New Pen(Color.Black, 0.05)
                                            GraphicsIn.DrawPath(edgePen, PathB)
                                        End Using
                                    End If
                                End If
                        End Select
                    End If
                End If
            Next

        Catch ex As Exception

        Finally
            ' Only the path and scFnPen are disposed here. The brushes and pens held in fields are
            ' kept for later redraws.
            PathB.Dispose()
            If scFnPen IsNot Nothing Then scFnPen.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Draw a component refdes
    ''' </summary>
    ''' <param name="objComponent"></param>
    ''' <param name="InstanceNo"></param>
    Private Sub DrawRefDes(ByRef objComponent As clsComponent, ByVal InstanceNo As Integer, ByVal AlphaPercent As Byte,
                           ByVal ToBuffer As Boolean, ByVal Animated As Boolean)
        ' Draws an instance's reference designator as a yellow note centred on its shape envelope,
        ' sized from that envelope and moved or faded to follow the instance's change state. It is
        ' drawn only for instances on the viewed side whose extrusions meet a visible layer. Any
        ' exception simply ends the call.
        Try

            '*******************************************************************************
            'Note objects on the buffer are ALWAYS at 100% brightness no fadeout is applied,
            'Any fadeout is applied by making a copy of this buffer fading it and overwriting the screen
            'Therefore all animated objects are ALWAYS drawn directly onto the screen
            'to achive this RefDesGraphics needs to be in the global or at least the end of the buffered draw methods
            'otherwise the copy will draw the note.
            '*******************************************************************************

            ' Draw a yellow refdes

            Dim objNote As New clsNote
            Dim Xmin, Xmax, Ymin, Ymax, Height, Width, Xorigin, Yorigin As Double
            Dim NoteHeight As Single
            Dim notetext As String
            Dim fontsize As SizeF
            Dim noteFont As Font
            Dim extrusions() As clsExtrusion
            Dim Layervisible As Boolean
            Dim ctr As Integer
            Dim layer As Integer

            ' Only draw the refdes of instances on top and whose Z is currently on screen
            If objComponent.Instances(InstanceNo).OnTop = TopView Then
                With objComponent.Shape
                    ' The envelope gives the shape's bounding box, whose smaller side sets the
                    ' text height. For example a 6 x 3 box gives 1 and a 12 x 9 box gives 3, which
                    ' is capped to 2.5.
                    .GetEnvelopeSize(Xmin, Ymin, Xmax, Ymax, 0)
                End With
                Width = Xmax - Xmin
                Height = Ymax - Ymin

                If Width < Height Then
                    NoteHeight = Width / 3
                Else
                    NoteHeight = Height / 3
                End If

                If NoteHeight < 1 Then NoteHeight = 1            ' if NOTEHEIGHT changed, change the relative positions in DrawAllnotes too
                If NoteHeight > 2.5 Then : NoteHeight = 2.5
                End If

                ' The note is centred on the middle of the envelope, relative to the instance
                ' position.
                Xorigin = (Width / 2) + Xmin
                Yorigin = (Height / 2) + Ymin

                notetext = objComponent.Instances(InstanceNo).RefDes

                noteFont = New Font("Ariel", NoteHeight)
                ' Measuring with this font height gives the text's width and height in the units
                ' of BoardGraphics. The font is disposed right after measuring.
                fontsize = BoardGraphics.MeasureString(notetext, noteFont)
                noteFont.Dispose()

                RotateSegment(0, 0, Xorigin, Yorigin, 0,
                objComponent.Instances(InstanceNo).Rotation)
                ' From here on Width and Height hold the measured text size rather than the
                ' envelope size.
                Width = fontsize.Width
                Height = fontsize.Height

                ' In the bottom view X is mirrored, so the whole position is negated, and DrawNote
                ' uses Xpos unchanged for refdes notes.
                If TopView Then
                    objNote.Xpos = objComponent.Instances(InstanceNo).Xpos - (Width / 2) + Xorigin
                Else
                    objNote.Xpos = -(objComponent.Instances(InstanceNo).Xpos + (Width / 2)) - Xorigin
                End If

                objNote.Ypos = objComponent.Instances(InstanceNo).Ypos - (Height / 2) + Yorigin

                If objComponent.Instances(InstanceNo).Changed = clsInstance.InstanceChanged.CHANGE_Location Then
                    Dim XPoint As Double, YPoint As Double
                    XPoint = objComponent.Instances(InstanceNo).dLocation.Xpos
                    YPoint = objComponent.Instances(InstanceNo).dLocation.Ypos
                    If Animated Then
                        ' During animation the note moves by dLocation times cos(FadePercent/100 *
                        ' pi/2): all of it at 0, about 0.707 of it at 50, and none at 100. This
                        ' matches the shift applied to the component's own outline.
                        objNote.Xpos += XPoint * (Math.Cos(FadePercent / 100 * Math.PI / 2))
                        objNote.Ypos += YPoint * (Math.Cos(FadePercent / 100 * Math.PI / 2))
                    End If
                ElseIf objComponent.Instances(InstanceNo).Changed = clsInstance.InstanceChanged.CHANGE_Remove Then
                    If Animated Then
                        ' AlphaPercent is the amount of fading in DrawNote, where 0 is opaque and
                        ' 100 is invisible. Without animation a removed refdes is therefore fully
                        ' shown, and a new one is fully hidden.
                        AlphaPercent = 100 - FadePercent
                    Else
                        AlphaPercent = 0
                    End If
                ElseIf objComponent.Instances(InstanceNo).Changed = clsInstance.InstanceChanged.CHANGE_NewInstance Then
                    If Animated Then
                        AlphaPercent = FadePercent
                    Else
                        AlphaPercent = 100
                    End If
                End If

                objNote.Height = Height
                objNote.Text = notetext

                ' The component's filter state is copied onto the note, and DrawNote uses it to
                ' pick a fainter brush or to skip the note.
                If objComponent.IsFilteredOut Then
                    objNote.FilterOut()
                Else
                    objNote.FilterIn()
                End If

                ' Unlike DrawBaseComponent, the z test uses the instance's absolute Z and the
                ' component height for every extrusion. Only extrusions bounded by layer indices
                ' use their own layer range.
                extrusions = objComponent.Shape.Extrusions
                ' The refdes shows when any extrusion is on a visible layer.
                Layervisible = False
                For ctr = 0 To objComponent.Shape.nExtrusions - 1
                    'If type extrussion then ok
                    If objRevisions.objECAD.nVisibleLayers = objRevisions.objECAD.nLayers Then
                        Layervisible = True
                    Else

                        For layer = 0 To (objRevisions.objECAD.nLayers - 1)
                            If objRevisions.objECAD.Layers(layer).visible Then
                                Dim LayerZLevel As Double
                                Dim LayerZmin As Double
                                Dim ExtrudeZmin As Double
                                Dim ExtrudeZmax As Double

                                'If extrusion defined in layers, only check if the layer lies in its layer range, otherwise check extent.

                                If extrusions(ctr).zMinDef And extrusions(ctr).zMaxDef Then
                                    If extrusions(ctr).zMinLayer <= layer Then
                                        If extrusions(ctr).zMaxLayer >= layer Then
                                            Layervisible = True
                                            Exit For
                                        End If
                                    End If
                                    GoTo nextlayer
                                End If

                                LayerZLevel = objRevisions.objECAD.LayerZmax(layer)
                                LayerZmin = objRevisions.objECAD.LayerZmin(layer)
                                ExtrudeZmin = objComponent.Instances(InstanceNo).ZAbs 'only for transformed assemblies but not the actual component at present.
                                ExtrudeZmax = ExtrudeZmin + objComponent.Height
                                If ExtrudeZmin >= LayerZmin And ExtrudeZmin <= LayerZLevel Then
                                    Layervisible = True
                                    Exit For
                                End If
                                If ExtrudeZmax >= LayerZmin And ExtrudeZmax <= LayerZLevel Then
                                    Layervisible = True
                                    Exit For
                                End If
                            End If
nextlayer:
                        Next layer
                    End If
                Next

                If Layervisible Then
                    ' Notes go to RefDesGraphics rather than to the board buffer, so that the
                    ' fade-copy of the buffer described above does not include them.
                    DrawNote(objNote, False, True, RefDesGraphics, AlphaPercent)
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Draw a note usually as part of a refdes
    ''' </summary>
    ''' <param name="objNoteIn"></param>
    ''' <param name="Highlight"></param>
    ''' <param name="RefDes"></param>
    ''' <param name="GraphicsIn"></param>
    ''' <param name="AlphaPercent"></param>
    Private Sub DrawNote(ByRef objNoteIn As clsNote, ByVal Highlight As Boolean, ByVal RefDes As Boolean, ByRef GraphicsIn As Graphics, ByVal AlphaPercent As Byte)
        ' Fills a note's text as a path. AlphaPercent is a fade amount from 0 to 100, and the
        ' colour is chosen by the refdes flag, the filter state and the highlight flag.
        Dim PathB As New Drawing2D.GraphicsPath()
        Dim BrushA As SolidBrush = Nothing
        Dim alpha As Byte = 255
        Dim AlphaStep As Byte = 100

        Try
            ' alpha goes from 255 at AlphaPercent 0 to 0 at 100. For example 40 gives 255 - 102 =
            ' 153. AlphaStep does the same over 0-100, giving 60, and is used as the fainter alpha
            ' for filtered notes.
            alpha = alpha - (alpha * (AlphaPercent / 100)) 'this sends from 255 to 0 as fadepercent goes from 0 to 100
            AlphaStep = AlphaStep - (AlphaStep * (AlphaPercent / 100))
            ' Refdes notes are yellow. A filtered one uses the lower AlphaStep alpha and is not
            ' drawn at all unless lShowFiltered is on.
            If RefDes Then
                If objNoteIn.IsFilteredOut Then
                    If lShowFiltered Then
                        BrushA = New SolidBrush(Color.FromArgb(AlphaStep, 255, 255, 0))
                    Else
                        Exit Sub
                    End If
                Else
                    BrushA = New SolidBrush(Color.FromArgb(alpha, 255, 255, 0))
                End If
            Else
                ' Other notes are white when filtered, red with the faded alpha when highlighted,
                ' and opaque black otherwise. Black ignores AlphaPercent.
                If objNoteIn.IsFilteredOut Then
                    If lShowFiltered Then
                        BrushA = New SolidBrush(Color.FromArgb(AlphaStep, 255, 255, 255))
                    Else
                        Exit Sub
                    End If
                Else
                    If Highlight Then
                        BrushA = New SolidBrush(Color.FromArgb(alpha, 255, 0, 0))
                    Else
                        BrushA = New SolidBrush(Color.Black)
                    End If
                End If

            End If
            PathB.Reset()

            If RefDes Then
                ' The text's em size is the note height. Its origin has Y = -(Ypos + Height), so
                ' the note's Ypos is taken as the bottom edge of the text. Refdes X is used
                ' unchanged, because DrawRefDes has already mirrored it for the bottom view.
                PathB.AddString(objNoteIn.Text,
                                New FontFamily("Arial"), 0,
                                objNoteIn.Height, New PointF(objNoteIn.Xpos,
                                -(objNoteIn.Ypos + objNoteIn.Height)),
                                StringFormat.GenericTypographic)
            Else
                If TopView Then
                    PathB.AddString(objNoteIn.Text,
                                New FontFamily("Arial"), 0,
                                objNoteIn.Height, New PointF(objNoteIn.Xpos,
                                -(objNoteIn.Ypos + objNoteIn.Height)),
                                StringFormat.GenericTypographic)
                Else 'bottom view
                    ' Plain notes are mirrored here for the bottom view by negating X.
                    PathB.AddString(objNoteIn.Text,
                                New FontFamily("Arial"), 0,
                                objNoteIn.Height, New PointF(-objNoteIn.Xpos,
                                -(objNoteIn.Ypos + objNoteIn.Height)),
                                StringFormat.GenericTypographic)
                End If
            End If
            ' The text is filled as outlines from the path, not drawn with DrawString, so it
            ' scales with the transform of GraphicsIn.
            GraphicsIn.FillPath(BrushA, PathB)
        Catch ex As Exception

        Finally
            ' The brush is created per call, so it is disposed along with the path. It can still
            ' be Nothing if the note was skipped before a brush was made.
            PathB.Dispose()
            If BrushA IsNot Nothing Then BrushA.Dispose()
        End Try

    End Sub


End Class
