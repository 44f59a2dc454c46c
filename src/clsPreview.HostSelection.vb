' Works out the rectangle around the items listed in objRevisions' selection list, zooms the
' preview to it, and marks those items as highlighted in the preview. ZoomToSelection reads each
' selected item's revision, kind code and 1-based indices, and computes the item's envelope. It
' merges the envelopes into the class-level MinX..MaxY, pads them by 4 percent, switches the shown
' board side if needed, then zooms and redraws. HighlightEntity(RefDes) looks up a component
' instance by reference designator, replaces the selection with that one item, and calls the
' parameterless HighlightEntity, which clears all highlighting and selects every listed item
' again. Both paths take their input from objRevisions' selection list, so that list must be
' filled before either is called.
Option Explicit On
Imports Microsoft.VisualBasic.ControlChars
Imports cwApplicationTypes.clsLanguage
Imports cwUDTDEF
Imports Microsoft.VisualBasic

Partial Public Class clsPreview
    Inherits System.Windows.Forms.UserControl

#Region "Events"
#End Region

#Region "Selection Code"

    ''' <summary>
    '''     Zoom to the extent of any selected items.
    ''' </summary>
    ''' <returns>True on success</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function ZoomToSelection() As Boolean
        Dim Rev As clsRevision = Nothing
        Dim i As Integer, n As Integer
        Dim RevisionID As Integer
        Dim j As Integer
        Dim k As Integer
        Dim ExtrudeID As Integer
        Dim nodeType As String
        ' The sel values stay NaN until the first item of a shown kind sets them.
        Dim selMinX As Double = Double.NaN
        Dim selMaxX As Double = Double.NaN
        Dim selMinY As Double = Double.NaN
        Dim selMaxY As Double = Double.NaN
        Dim nMerged As Integer = 0
        Dim instMinX As Double
        Dim instMaxX As Double
        Dim instMinY As Double
        Dim instMaxY As Double

        Dim Margin As Double
        Dim Border As Double
        Dim onTop As Boolean = True

        ' The extent of every selected item is merged into MinX..MaxY. An item of a hidden kind, or
        ' one with cptID 0, keeps the sel values from the previous item, and those are merged
        ' again; before the first shown item they are NaN and nothing is merged.
        For i = 0 To objRevisions.nSelectedItems - 1
            ' RevisionID, cptID and instID pick the revision, the element within its kind's list,
            ' and the instance. cptID and instID are 1-based, which is why the code below indexes
            ' with j - 1 and k - 1. A cptID of 0 makes every kind below skip the item, and for
            ' components an instID of 0 means all instances.
            RevisionID = objRevisions.selectedItems(i).revisionID
            nodeType = objRevisions.selectedItems(i).nodeType
            j = objRevisions.selectedItems(i).cptID
            k = objRevisions.selectedItems(i).instID
            ExtrudeID = objRevisions.selectedItems(i).extrudeID

            ' Revision IDs 0 and 1 both mean the latest revision. Higher IDs are offset by two
            ' into the Revisions list, so ID 2 reads Revisions(0) and ID 5 reads Revisions(3).
            If RevisionID < 2% Then
                Rev = objRevisions.latest
            Else
                Rev = objRevisions.Revisions(RevisionID - 2%)
            End If
            ' nodeType is a two-letter kind code. Most cases refresh the sel values only when
            ' their kind is shown and j names an element, and they also set onTop to the board
            ' side the item lies on.
            Select Case nodeType
                Case "BO"
                    ' A board item with ExtrudeID 0 stands for the whole board, so the view zooms
                    ' to its full extents and the method returns at once, ignoring any further
                    ' selected items. A nonzero ExtrudeID takes the envelope of just that
                    ' extrusion of the board shape.
                    If ExtrudeID = 0 Then
                        ZoomExtents()
                        Return True
                    Else
                        Rev.objECAD.Boards(0).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, ExtrudeID)
                        onTop = True
                    End If
                Case "CO"
                    If lShowComponents AndAlso j > 0 Then
                        ' With instID 0 every instance of the component is covered. Each
                        ' instance's envelope is computed for its own rotation and side and
                        ' shifted by its position, and the first instance seeds the sel values
                        ' that the rest widen. onTop ends up as the side of the last instance.
                        If k = 0 Then
                            For n = 0 To Rev.objECAD.Boards(0).Components(j - 1).nInstances - 1
                                Rev.objECAD.Boards(0).Components(j - 1).GetEnvelopeSize(instMinX, instMinY, instMaxX, instMaxY,
                                                                          Rev.objECAD.Boards(0).Components(j - 1).Instances(n).Rotation,
                                                                          Rev.objECAD.Boards(0).Components(j - 1).Instances(n).OnTop)
                                instMinX += Rev.objECAD.Boards(0).Components(j - 1).Instances(n).Xpos
                                instMaxX += Rev.objECAD.Boards(0).Components(j - 1).Instances(n).Xpos
                                instMinY += Rev.objECAD.Boards(0).Components(j - 1).Instances(n).Ypos
                                instMaxY += Rev.objECAD.Boards(0).Components(j - 1).Instances(n).Ypos
                                onTop = Rev.objECAD.Boards(0).Components(j - 1).Instances(n).OnTop
                                If n = 0 Then
                                    selMinX = instMinX
                                    selMinY = instMinY
                                    selMaxX = instMaxX
                                    selMaxY = instMaxY
                                Else
                                    If instMinX < selMinX Then selMinX = instMinX
                                    If instMinY < selMinY Then selMinY = instMinY
                                    If instMaxX > selMaxX Then selMaxX = instMaxX
                                    If instMaxY > selMaxY Then selMaxY = instMaxY
                                End If
                            Next
                        Else
                            ' A single instance is handled the same way but written straight into
                            ' the sel values, so the envelope stays relative to the instance
                            ' origin until Xpos and Ypos are added.
                            Rev.objECAD.Boards(0).Components(j - 1).GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY,
                                                                                    Rev.objECAD.Boards(0).Components(j - 1).Instances(k - 1).Rotation,
                                                                                    Rev.objECAD.Boards(0).Components(j - 1).Instances(k - 1).OnTop)
                            selMinX += Rev.objECAD.Boards(0).Components(j - 1).Instances(k - 1).Xpos
                            selMaxX += Rev.objECAD.Boards(0).Components(j - 1).Instances(k - 1).Xpos
                            selMinY += Rev.objECAD.Boards(0).Components(j - 1).Instances(k - 1).Ypos
                            selMaxY += Rev.objECAD.Boards(0).Components(j - 1).Instances(k - 1).Ypos
                            onTop = Rev.objECAD.Boards(0).Components(j - 1).Instances(k - 1).OnTop
                        End If
                    End If
                Case "PH"
                    If lShowPlatedHoles AndAlso j > 0 Then
                        ' A plated hole whose first extrusion has one segment is treated as a
                        ' round hole centred on the hole's position. For example, a diameter of 2
                        ' at Xpos 10 gives selMinX 9 and selMaxX 11. Other shapes use the envelope
                        ' shifted by the first instance's position.
                        If Rev.objECAD.Boards(0).PlatedHoles(j - 1).Shape.Extrusions(0).nLineSegments = 1 Then
                            Dim Radius As Double
                            Radius = Rev.objECAD.Boards(0).PlatedHoles(j - 1).Shape.Extrusions(0).LineSegments(0).Diameter / 2
                            selMinX = Rev.objECAD.Boards(0).PlatedHoles(j - 1).Xpos - Radius
                            selMaxX = Rev.objECAD.Boards(0).PlatedHoles(j - 1).Xpos + Radius
                            selMinY = Rev.objECAD.Boards(0).PlatedHoles(j - 1).Ypos - Radius
                            selMaxY = Rev.objECAD.Boards(0).PlatedHoles(j - 1).Ypos + Radius

                        Else
                            Rev.objECAD.Boards(0).PlatedHoles(j - 1).GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0, True)
                            selMinX += Rev.objECAD.Boards(0).PlatedHoles(j - 1).Instances(0).Xpos
                            selMaxX += Rev.objECAD.Boards(0).PlatedHoles(j - 1).Instances(0).Xpos
                            selMinY += Rev.objECAD.Boards(0).PlatedHoles(j - 1).Instances(0).Ypos
                            selMaxY += Rev.objECAD.Boards(0).PlatedHoles(j - 1).Instances(0).Ypos

                        End If
                        onTop = True
                    End If
                Case "NH"
                    If lShowNonPlatedHoles AndAlso j > 0 Then
                        ' Non-plated holes follow the same round-hole and envelope rules as plated
                        ' holes, and are likewise always placed on the top side.
                        If Rev.objECAD.Boards(0).NonPlatedHoles(j - 1).Shape.Extrusions(0).nLineSegments = 1 Then
                            Dim Radius As Double

                            Radius = Rev.objECAD.Boards(0).NonPlatedHoles(j - 1).Shape.Extrusions(0).LineSegments(0).Diameter / 2
                            selMinX = Rev.objECAD.Boards(0).NonPlatedHoles(j - 1).Xpos - Radius
                            selMaxX = Rev.objECAD.Boards(0).NonPlatedHoles(j - 1).Xpos + Radius
                            selMinY = Rev.objECAD.Boards(0).NonPlatedHoles(j - 1).Ypos - Radius
                            selMaxY = Rev.objECAD.Boards(0).NonPlatedHoles(j - 1).Ypos + Radius
                        Else
                            Rev.objECAD.Boards(0).NonPlatedHoles(j - 1).GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0, True)
                            selMinX += Rev.objECAD.Boards(0).NonPlatedHoles(j - 1).Instances(0).Xpos
                            selMaxX += Rev.objECAD.Boards(0).NonPlatedHoles(j - 1).Instances(0).Xpos
                            selMinY += Rev.objECAD.Boards(0).NonPlatedHoles(j - 1).Instances(0).Ypos
                            selMaxY += Rev.objECAD.Boards(0).NonPlatedHoles(j - 1).Instances(0).Ypos

                        End If
                        onTop = True
                    End If
                Case "TR"
                    If lShowTraces AndAlso j > 0 Then
                        Rev.objECAD.Boards(0).Traces(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        ' The side comes from how high the trace's top layer sits in the stack:
                        ' zMaxLayer divided by the highest layer index, when below one half, means
                        ' the bottom side. With 4 layers, zMaxLayer 1 gives 1/3 and the bottom
                        ' side, while zMaxLayer 2 gives 2/3 and the top.
                        If Rev.objECAD.Boards(0).Traces(j - 1).Shape.Extrusions(0).zMaxLayer / (Rev.objECAD.Boards(0).Traces(j - 1).parentobjECAD.nLayers - 1) < 0.5 Then
                            onTop = False
                        Else
                            onTop = True
                        End If
                    End If
                Case "PD"
                    If lShowPads AndAlso j > 0 Then
                        ' Pad envelopes are relative to the pad, so the first instance's location
                        ' is added to move them into board coordinates. The side uses the same
                        ' layer-height rule as traces.
                        Rev.objECAD.Boards(0).Pads(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        selMinX = Rev.objECAD.Boards(0).Pads(j - 1).Instances(0).Location.Xpos + selMinX
                        selMaxX = Rev.objECAD.Boards(0).Pads(j - 1).Instances(0).Location.Xpos + selMaxX
                        selMinY = Rev.objECAD.Boards(0).Pads(j - 1).Instances(0).Location.Ypos + selMinY
                        selMaxY = Rev.objECAD.Boards(0).Pads(j - 1).Instances(0).Location.Ypos + selMaxY
                        If Rev.objECAD.Boards(0).Pads(j - 1).Shape.Extrusions(0).zMaxLayer / (Rev.objECAD.Boards(0).Pads(j - 1).parentobjECAD.nLayers - 1) < 0.5 Then
                            onTop = False
                        Else
                            onTop = True
                        End If
                    End If
                Case "VA"
                    If lShowVias AndAlso j > 0 Then
                        ' Vias carry their own position and side, which are applied directly to
                        ' the shape's envelope.
                        Rev.objECAD.Boards(0).Vias(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        selMinX = Rev.objECAD.Boards(0).Vias(j - 1).Xpos + selMinX
                        selMaxX = Rev.objECAD.Boards(0).Vias(j - 1).Xpos + selMaxX
                        selMinY = Rev.objECAD.Boards(0).Vias(j - 1).Ypos + selMinY
                        selMaxY = Rev.objECAD.Boards(0).Vias(j - 1).Ypos + selMaxY
                        onTop = Rev.objECAD.Boards(0).Vias(j - 1).OnTop
                    End If
                Case "FA"
                    If lShowFilledAreas AndAlso j > 0 Then
                        ' Filled areas are offset by their own position and placed on a side by
                        ' the same layer-height rule as traces.
                        Rev.objECAD.Boards(0).FilledAreas(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        selMinX = Rev.objECAD.Boards(0).FilledAreas(j - 1).Xpos + selMinX
                        selMaxX = Rev.objECAD.Boards(0).FilledAreas(j - 1).Xpos + selMaxX
                        selMinY = Rev.objECAD.Boards(0).FilledAreas(j - 1).Ypos + selMinY
                        selMaxY = Rev.objECAD.Boards(0).FilledAreas(j - 1).Ypos + selMaxY
                        If Rev.objECAD.Boards(0).FilledAreas(j - 1).Shape.Extrusions(0).zMaxLayer / (Rev.objECAD.Boards(0).FilledAreas(j - 1).parentobjECAD.nLayers - 1) < 0.5 Then
                            onTop = False
                        Else
                            onTop = True
                        End If
                    End If
                Case "CK"
                    ' Keep-outs, keep-ins, component groups and other outlines are all shown under
                    ' lShowOutlines. Their shape envelope is used as it comes, with no position
                    ' added, and their side comes from the first instance.
                    If lShowOutlines AndAlso j > 0 Then
                        Rev.objECAD.Boards(0).CompKeepOuts(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        onTop = Rev.objECAD.Boards(0).CompKeepOuts(j - 1).Instances(0).OnTop
                    End If
                Case "RK"
                    If lShowOutlines AndAlso j > 0 Then
                        Rev.objECAD.Boards(0).RouteKeepOuts(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        onTop = Rev.objECAD.Boards(0).RouteKeepOuts(j - 1).Instances(0).OnTop
                    End If
                Case "VK"
                    If lShowOutlines AndAlso j > 0 Then
                        Rev.objECAD.Boards(0).ViaKeepOuts(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        onTop = Rev.objECAD.Boards(0).ViaKeepOuts(j - 1).Instances(0).OnTop
                    End If
                Case "TK"
                    If lShowOutlines AndAlso j > 0 Then
                        Rev.objECAD.Boards(0).TraceKeepOuts(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        onTop = Rev.objECAD.Boards(0).TraceKeepOuts(j - 1).Instances(0).OnTop
                    End If
                Case "PK"
                    If lShowOutlines AndAlso j > 0 Then
                        Rev.objECAD.Boards(0).TestPKeepOuts(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        onTop = Rev.objECAD.Boards(0).TestPKeepOuts(j - 1).Instances(0).OnTop
                    End If
                Case "SK"
                    If lShowOutlines AndAlso j > 0 Then
                        Rev.objECAD.Boards(0).SilkKeepOuts(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        onTop = Rev.objECAD.Boards(0).SilkKeepOuts(j - 1).Instances(0).OnTop
                    End If
                Case "HK"
                    If lShowOutlines AndAlso j > 0 Then
                        Rev.objECAD.Boards(0).HoleKeepOuts(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        onTop = Rev.objECAD.Boards(0).HoleKeepOuts(j - 1).Instances(0).OnTop
                    End If
                Case "SM"
                    If lShowOutlines AndAlso j > 0 Then
                        Rev.objECAD.Boards(0).SoldermaskKeepOuts(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        onTop = Rev.objECAD.Boards(0).SoldermaskKeepOuts(j - 1).Instances(0).OnTop
                    End If
                Case "CI"
                    If lShowOutlines AndAlso j > 0 Then
                        Rev.objECAD.Boards(0).CompKeepIns(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        onTop = Rev.objECAD.Boards(0).CompKeepIns(j - 1).Instances(0).OnTop
                    End If
                Case "RI"
                    If lShowOutlines AndAlso j > 0 Then
                        Rev.objECAD.Boards(0).RouteKeepIns(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        onTop = Rev.objECAD.Boards(0).RouteKeepIns(j - 1).Instances(0).OnTop
                    End If
                Case "CG"
                    If lShowOutlines AndAlso j > 0 Then
                        Rev.objECAD.Boards(0).CompGroups(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        onTop = Rev.objECAD.Boards(0).CompGroups(j - 1).Instances(0).OnTop
                    End If
                Case "OO"
                    If lShowOutlines AndAlso j > 0 Then
                        Rev.objECAD.Boards(0).OtherOutlines(j - 1).Shape.GetEnvelopeSize(selMinX, selMinY, selMaxX, selMaxY, 0)
                        onTop = Rev.objECAD.Boards(0).OtherOutlines(j - 1).Instances(0).OnTop
                    End If
            End Select
            ' The swaps make sure each sel pair runs from low to high before merging. A NaN value
            ' fails both comparisons, so NaN values pass through unchanged.
            If selMaxX < selMinX Then
                Dim temp As Double
                temp = selMaxX
                selMaxX = selMinX
                selMinX = temp
            End If
            If selMaxY < selMinY Then
                Dim temp As Double
                temp = selMaxY
                selMaxY = selMinY
                selMinY = temp
            End If
            ' The first shown item seeds the combined extent; later items can only widen it.
            If Not Double.IsNaN(selMinX) Then nMerged += 1
            If nMerged = 1 Then
                MinX = selMinX
                MinY = selMinY
                MaxX = selMaxX
                MaxY = selMaxY
            Else
                If selMinX < MinX Then MinX = selMinX
                If selMinY < MinY Then MinY = selMinY
                If selMaxX > MaxX Then MaxX = selMaxX
                If selMaxY > MaxY Then MaxY = selMaxY
            End If
        Next
        ' With no item of a shown kind there is nothing to zoom to, and the view stays as it is.
        If nMerged = 0 Then Return False
        ' Each axis is padded on both sides by 4 percent of its own span, so an X extent of 0..100
        ' becomes -4..104. An extent of zero width gets no padding.
        Margin = (MaxX - MinX) * 0.04
        Border = (MaxY - MinY) * 0.04
        MinX = MinX - Margin
        MaxX = MaxX + Margin
        MinY = MinY - Border
        MaxY = MaxY + Border

        ' onTop holds the side set by the last item that set one, starting from True. The event is
        ' raised before TopView changes, so it fires only when the view really switches sides.
        If onTop <> TopView Then
            RaiseEvent BoardSideChanged(onTop)
        End If
        TopView = onTop
        ' The padded rectangle is passed to ZoomToWindow, and the preview is redrawn with a wait
        ' cursor shown for the duration. The method reports True once this is done.
        ZoomToWindow(MinX, MinY, MaxX, MaxY, False)
        Windows.Forms.Cursor.Current = Cursors.WaitCursor
        DrawPreview(False)
        Windows.Forms.Cursor.Current = Cursors.Default
        Return True
    End Function

    ''' <summary>
    '''     Highlight any entities with the specified reference designator.
    ''' </summary>
    ''' <returns>True on success</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function HighlightEntity(RefDes As String) As Boolean
        Dim CPTid As Integer
        Dim InstID As Integer

        ' GetInstanceByRefDes fills the 0-based component and instance indices, and writes its
        ' success flag straight into this function's return value.
        objRevisions.objECAD.Boards(0).GetInstanceByRefDes(RefDes, CPTid, InstID, HighlightEntity)
        ' The selection is replaced even when the lookup fails. The stored item uses revision 0,
        ' which ZoomToSelection reads as the latest revision, and the indices are converted to the
        ' 1-based form that selected items use.
        objRevisions.ClearSelectedItems()
        objRevisions.AddSelectedItem(0, "CO", CPTid + 1, InstID + 1, 0)
        ' The parameterless overload is called only after a successful lookup. Its result, whether
        ' anything was highlighted, becomes the return value.
        If HighlightEntity Then HighlightEntity = HighlightEntity()
    End Function

    ''' <summary>
    '''     Highlight any previously selected entities
    ''' </summary>
    ''' <returns>True on success</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function HighlightEntity() As Boolean
        ' lPutPreviewOnScreen gathers, across all selected items, whether any SelectInstances call
        ' returned True. It is combined with Or, not OrElse, so each call still runs after the
        ' flag is set.
        Dim lPutPreviewOnScreen As Boolean
        Dim objInstance As clsInstance
        Dim objComponent As clsBaseComponent = Nothing
        Dim ComponentArray() As clsBaseComponent = Nothing
        Dim i As Integer = 0

        lPutPreviewOnScreen = False
        ' Existing highlighting is cleared first, so after this call only the items now in the
        ' selection list are highlighted.
        DeselectAll(False)
        If Not objRevisions.selectedItems Is Nothing Then
            For Each objSelectedItem As clsSelectedItem In objRevisions.selectedItems
                ' GetInstance returns a single instance when the item names one. Otherwise it may
                ' fill objComponent for a whole component or ComponentArray for a set of
                ' components, and the code checks those two in that order.
                objInstance = objSelectedItem.GetInstance(objRevisions, objComponent, ComponentArray)
                If Not objInstance Is Nothing Then
                    ' Padstack instances are selected with the item's extrudeID, read by index i,
                    ' which is kept in step with the For Each loop. Other instance kinds pass 0 in
                    ' that place.
                    If objInstance.parentComponent.Type = clsBaseComponent.ComponentType.PadstackType Then
                        lPutPreviewOnScreen = SelectInstances(objInstance, True, True, True,
                                                              objRevisions.selectedItems(i).extrudeID) Or lPutPreviewOnScreen
                    Else
                        lPutPreviewOnScreen = SelectInstances(objInstance, True, True, False, 0) Or lPutPreviewOnScreen
                    End If
                Else
                    If Not objComponent Is Nothing Then
                        ' A whole component goes to the component overload of SelectInstances,
                        ' with 1500 as the third argument where the array path below passes 0.
                        lPutPreviewOnScreen = SelectInstances(objComponent, True, 1500, False) Or lPutPreviewOnScreen
                    Else
                        If Not ComponentArray Is Nothing Then
                            ' A component array is processed only when it holds fewer than 1500
                            ' entries; larger arrays are skipped without selecting anything.
                            ' Padstack components get True as the last argument and all others
                            ' False.
                            If ComponentArray.Count < 1500 Then
                                For Each objComponent In ComponentArray
                                    If objComponent.Type = clsBaseComponent.ComponentType.PadstackType Then
                                        lPutPreviewOnScreen = SelectInstances(objComponent, True, 0, True) Or lPutPreviewOnScreen
                                    Else
                                        lPutPreviewOnScreen = SelectInstances(objComponent, True, 0, False) Or lPutPreviewOnScreen
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
                i += 1
            Next
        End If
        ' The preview is brought on screen once, after all items are handled, and only when some
        ' selection call returned True. That same flag is the return value.
        If lPutPreviewOnScreen Then PutPreviewOnScreen()
        Return lPutPreviewOnScreen
    End Function

#End Region
End Class
