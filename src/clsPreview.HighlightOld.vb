Imports cwUDTDEF
Imports cwUDTDEF.clsCircle
Imports cwUDTDEF.clsGrid
Imports cwUDTDEF.clsPoint
Imports cwUDTDEF.clsPolygon
Imports cwLanguageClass.cwLanguage
Imports cwEDMDUDT.clsEDMD
Imports cwUDTDEF.clsECAD
Imports cwUDTDEF.clsECADRevisions
Imports cwUDTDEF.clsBaseComponent
Imports cwUDTDEF.clsInstance
Imports cwUDTDEF.clsVariation
Imports cwUDTDEF.clsVariationGroup
Imports cwUDTDEF.clsClassificationGroup

Imports Vector = cwUDTDEF.clsCoordinate
Imports cwUDTDEF.clsComponent
Imports cwUDTDEF.clsBoard
Imports cwUDTDEF.clsPad
Imports cwUDTDEF.clsTrace
Imports cwUDTDEF.clsGraphics

Imports System.Math
Imports System.Drawing.Drawing2D

Partial Public Class clsPreview
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Highlights every selected item of the chosen revision over the cached preview. It draws the
    ''' preview first when the revision has changed or no bitmap exists.
    ''' </summary>
    Public Function HighlightEntityOld() As Boolean

        ' RevComponents is typed as the base class so that boards, components, holes, traces,
        ' pads, vias, filled areas and every outline collection can be assigned to it. Each branch
        ' below points it at an existing array reference and builds no new array.
        Dim RevComponents() As clsBaseComponent = Nothing
        ' RevNo has two meanings. First it holds the raw revisionID of the first selected item,
        ' which is compared with lRevNo. Inside the loop it becomes a converted index, where 0
        ' means the latest revision and n means Revisions.Item(n - 1).
        Dim RevNo As Integer
        ' NodeID and the counters below are declared outside the Try so the Catch block can show
        ' them. If a failure happens before the loop reaches any item, the message reports these
        ' initial values.
        Dim NodeID As String = ""
        Dim CptNo As Integer = 0
        Dim InstNo As Integer = 0
        Dim ExtrudeNo As Integer = 0

        ' The loops below use this count, not the array length, as their bound. Whenever it is
        ' above zero, it was set together with the array it describes.
        Dim nRevComponents As Integer = 0
        ' bRefresh starts False and is only ever combined by Or with SelectInstances results. It
        ' ends True when any call, for any selected item, returned True.
        Dim bRefresh As Boolean
        Try

            ' Any running animation count is cleared before highlighting. Zero and negative values
            ' are left as they are.
            If lAnimating > 0 Then
                lAnimating = 0
            End If

            ' The first selected item decides which revision is drawn, so at least one item must
            ' be selected. Any failure here ends in the message box below.
            RevNo = objRevisions.selectedItems(0).revisionID

            ' A different revision from the one last drawn needs a full redraw through
            ' ShowPreview. The same revision reuses the cached bitmap.
            If RevNo <> lRevNo Then
                ' A new Graphics for the control is created on every call and stored in
                ' OnScreenDC. ScaleGraphics below and the DrawBaseComponent calls in
                ' HighlightOutline both draw through this shared field.
                OnScreenDC = Me.CreateGraphics()

                ' ShowPreview receives the raw revisionID of the first selected item. It does not
                ' receive the 0-based index that the loop below computes for each item.
                ShowPreview(objRevisions, RevNo)
            Else
                ' This branch also creates a fresh Graphics, so OnScreenDC is new whichever path
                ' runs. The transform reset that follows applies only to this new object.
                OnScreenDC = Me.CreateGraphics
                ' The transform is reset so the cached bitmap is copied pixel for pixel at the
                ' top-left corner. The board scaling is applied only afterwards, for the highlight
                ' drawing.
                OnScreenDC.ResetTransform()

                ' The bitmap is built on demand: the view zooms to the board extents first, then
                ' DrawPreview renders into it.
                If PreviewBitmap Is Nothing Then
                    ' The wait cursor covers only the zoom and the render, which run only when no
                    ' bitmap is cached. When the bitmap already exists, the highlight is drawn
                    ' without any cursor change.
                    Cursor.Current = Cursors.WaitCursor
                    ' ZoomCentre(False) runs before ZoomedToExtents is set and before DrawPreview.
                    ' This order makes DrawPreview render with the extents view already in place.
                    ZoomCentre(False)
                    ZoomedToExtents = True

                    ' DrawImage below reads PreviewBitmap straight after this call. If no bitmap
                    ' exists at that point, DrawImage throws and the Catch block shows the
                    ' message.
                    DrawPreview(False)
                    Cursor.Current = Cursors.Default
                End If

                OnScreenDC.DrawImage(PreviewBitmap, 0, 0)

            End If

            ' Scaling must come after the bitmap is drawn. Drawing the bitmap under this transform
            ' would stretch and shift it.
            ScaleGraphics(OnScreenDC, False)

            '127 - convert to 0 based indexing
            For iItem As Integer = 0 To objRevisions.nSelectedItems - 1
                ' Each item's own revisionID is read here. An item from another revision is
                ' therefore matched against that revision's ECAD data, while the background still
                ' shows the first item's revision.
                RevNo = objRevisions.selectedItems(iItem).revisionID
                ' Example: revisionID 1 becomes 0 and reads objRevisions.latest, and revisionID 3
                ' becomes 2 and reads Revisions.Item(1). Any revisionID of 1 or less, including 0
                ' and negative values, ends as 0 and so reads the latest revision.
                RevNo -= 1
                If RevNo < 1 Then RevNo = 0

                ' The node code and the three IDs read here are also what the Catch message shows
                ' if this item fails. That happens, for example, when CptNo or InstNo is larger
                ' than the collection it indexes.
                NodeID = objRevisions.selectedItems(iItem).nodeType
                CptNo = objRevisions.selectedItems(iItem).cptID
                InstNo = objRevisions.selectedItems(iItem).instID
                ExtrudeNo = objRevisions.selectedItems(iItem).extrudeID
                ' Reset for every selected item, so a hidden entity type or an unmatched node code
                ' highlights nothing. RevComponents is not cleared and may still hold the previous
                ' item's array; only this count keeps it from being used.
                nRevComponents = 0

                ' Comp is declared inside the loop, but a VB local keeps its value between
                ' iterations. Every path that reads Comp assigns it first.
                Dim Comp As clsBaseComponent

                ' Each branch that matches and passes its show flag sets RevComponents and
                ' nRevComponents from the same revision and collection. A branch whose flag is off
                ' leaves the count at 0 and the array untouched.
                Select Case NodeID
                    ' Boards come from the revision's ECAD data itself and are not gated by a show
                    ' flag. Every other entity type reads only Boards(0) and is skipped when its
                    ' show flag is off.
                    Case "BO", "BD"
                        ' Example: revisionID 2 gives RevNo 1, so this reads Revisions.Item(0).
                        ' revisionID 1 gives RevNo 0, so this reads objRevisions.latest.
                        If RevNo = 0 Then
                            RevComponents = objRevisions.latest.objECAD.Boards
                            ' For boards the count is nBoards, so CptNo 0 selects the instances of
                            ' every board. CptNo 2 selects the instances of Boards(1).
                            nRevComponents = objRevisions.latest.objECAD.nBoards
                        Else
                            RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards
                            nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.nBoards
                        End If
                    ' A revision node leaves the count at 0, so nothing is highlighted for it.
                    Case "RV"
                        If RevNo > 0 Then
                        End If


                    ' Components use the same choice between latest and Item(RevNo - 1) as boards.
                    ' They are read only from Boards(0), so entities stored on any later board are
                    ' never reached from this code.
                    Case "CO"
                        If lShowComponents Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).Components
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nComponents
                            Else
                                ' Item(RevNo - 1) is looked up twice, once for the array and once
                                ' for its count. Both lookups must describe the same collection,
                                ' so the loops below stay inside the array.
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).Components
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nComponents
                            End If
                        End If
                    Case "PH"
                        If lShowPlatedHoles Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).PlatedHoles
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nPlatedHoles
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).PlatedHoles
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nPlatedHoles
                            End If
                        End If
                    Case "NH"
                        If lShowNonPlatedHoles Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).NonPlatedHoles
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nNonPlatedHoles
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).NonPlatedHoles
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nNonPlatedHoles
                            End If
                        End If
                    Case "TR"
                        If lShowTraces Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).Traces
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nTraces
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).Traces
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nTraces
                            End If
                        End If
                    Case "PD"
                        If lShowPads Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).Pads
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nPads
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).Pads
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nPads
                            End If
                        End If
                    Case "VA"
                        If lShowVias Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).Vias
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nVias
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).Vias
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nVias
                            End If
                        End If
                    Case "FA"
                        If lShowFilledAreas Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).FilledAreas
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nFilledAreas
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).FilledAreas
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nFilledAreas
                            End If
                        End If
                    ' Every code from "CK" to "OO" shares the single lShowOutlines flag, so
                    ' turning it off hides all keep-out, keep-in, group and other outline
                    ' highlights at once. These are the same codes HighlightOutline handles, but
                    ' here they go through SelectInstances rather than DrawBaseComponent.
                    Case "CK"
                        If lShowOutlines Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).CompKeepOuts
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nCompKeepOuts
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).CompKeepOuts
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nCompKeepOuts
                            End If
                        End If
                    ' Route keep-outs, and route keep-ins below, are handled here exactly like the
                    ' other outlines. HighlightOutline is the only place that looks at their
                    ' RoutingLayerType.
                    Case "RK"
                        If lShowOutlines Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).RouteKeepOuts
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nRouteKeepOuts
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).RouteKeepOuts
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nRouteKeepOuts
                            End If
                        End If
                    Case "VK"
                        If lShowOutlines Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).ViaKeepOuts
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nViaKeepOuts
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).ViaKeepOuts
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nViaKeepOuts
                            End If
                        End If
                    Case "TK"
                        If lShowOutlines Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).TraceKeepOuts
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nTraceKeepOuts
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).TraceKeepOuts
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nTraceKeepOuts
                            End If
                        End If
                    Case "PK"
                        If lShowOutlines Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).TestPKeepOuts
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nTestPKeepOuts
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).TestPKeepOuts
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nTestPKeepOuts
                            End If
                        End If
                    Case "SK"
                        If lShowOutlines Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).SilkKeepOuts
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nSilkKeepOuts
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).SilkKeepOuts
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nSilkKeepOuts
                            End If
                        End If
                    Case "HK"
                        If lShowOutlines Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).HoleKeepOuts
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nHoleKeepOuts
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).HoleKeepOuts
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nHoleKeepOuts
                            End If
                        End If
                    Case "SM"
                        If lShowOutlines Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).SoldermaskKeepOuts
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nSoldermaskKeepOuts
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).SoldermaskKeepOuts
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nSoldermaskKeepOuts
                            End If
                        End If
                    Case "CI"
                        If lShowOutlines Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).CompKeepIns
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nCompKeepIns
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).CompKeepIns
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nCompKeepIns
                            End If
                        End If
                    Case "RI"
                        If lShowOutlines Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).RouteKeepIns
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nRouteKeepIns
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).RouteKeepIns
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nRouteKeepIns
                            End If
                        End If
                    Case "CG"
                        If lShowOutlines Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).CompGroups
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nCompGroups
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).CompGroups
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nCompGroups
                            End If
                        End If
                    Case "OO"
                        If lShowOutlines Then
                            If RevNo = 0 Then
                                RevComponents = objRevisions.latest.objECAD.Boards(0).OtherOutlines
                                nRevComponents = objRevisions.latest.objECAD.Boards(0).nOtherOutlines
                            Else
                                RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).OtherOutlines
                                nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nOtherOutlines
                            End If
                        End If
                    ' Any other node code leaves the count at 0 and is ignored.
                    Case Else '  Scheduled Shapes, Colors etc
                        nRevComponents = 0
                End Select


                ' If the show flag was off, the code was unmatched or the collection is empty, the
                ' count is 0. The item then adds no SelectInstances calls and leaves bRefresh
                ' unchanged.
                If nRevComponents > 0 Then
                    ' CptNo 0 means every entity of the chosen type. Otherwise it is 1-based, so
                    ' CptNo 3 reads RevComponents(2).
                    If CptNo = 0 Then
                        ' A collection of 1500 or more entities is skipped entirely when
                        ' everything is selected; none of it is highlighted, not even in part.
                        If nRevComponents < 1500 Then
                            ' Example: 3 components with 2 instances each give 6 SelectInstances
                            ' calls. A component whose nInstances is 0 adds no calls and is passed
                            ' over quietly.
                            For q As Integer = 0 To nRevComponents - 1
                                Comp = RevComponents(q)
                                ' The inner bound is the component's own nInstances, so each
                                ' entity contributes exactly as many calls as it reports
                                ' instances.
                                For p As Integer = 0 To Comp.nInstances - 1
                                    ' Or rather than OrElse, so SelectInstances runs for every
                                    ' instance. Once any call returns True, bRefresh stays True
                                    ' for the rest of the selection.
                                    bRefresh = SelectInstances(Comp.Instances(p), True, True, False, 0) Or bRefresh
                                Next
                            Next
                        End If
                    Else

                        ' CptNo must not exceed nRevComponents, or the lookup throws and ends in
                        ' the message box.
                        Comp = RevComponents(CptNo - 1)

                        ' InstNo is also 1-based: 0 selects every instance of the component, and
                        ' InstNo 2 selects Instances(1).
                        If InstNo = 0 Then
                            ' This is the same per-instance loop as above, limited to one
                            ' component. Each instance is passed with the same four extra
                            ' arguments as in the select-all path.
                            For p As Integer = 0 To Comp.nInstances - 1
                                bRefresh = SelectInstances(Comp.Instances(p), True, True, False, 0) Or bRefresh
                            Next
                        Else
                            ' InstNo must lie between 1 and Comp.nInstances. For example, InstNo 1
                            ' reads Instances(0), and InstNo equal to nInstances reads the last
                            ' instance.
                            bRefresh = SelectInstances(Comp.Instances(InstNo - 1), True, True, False, 0) Or bRefresh
                        End If
                    End If
                End If
            Next


            ' The screen is refreshed only when at least one SelectInstances call reported a
            ' change.
            If bRefresh Then PutPreviewOnScreen()

        Catch ex As Exception
            ' Reports the values from the last selected item reached. ExtrudeNo is read only for this
            ' message.
            MsgBox("Error highlighting entity. " & _
            "Node = " & NodeID & ". " & _
            "Cpt = " & CptNo & "  " & _
            "Inst = " & InstNo & ". " & _
            "Extr = " & ExtrudeNo & "  " & _
            "Error: " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Draws keep-out, keep-in, group and other outlines of the first board directly onto
    ''' OnScreenDC. RevNo 0 reads the latest revision; RevNo n reads Revisions.Item(n - 1). Cpt 0
    ''' draws every outline of the type; otherwise Cpt is 1-based.
    ''' </summary>
    Private Sub HighlightOutline(ByVal RevNo As Integer, ByVal NodeID As String, ByVal Cpt As Integer, ByVal Inst As Integer)

        ' The array is typed as clsKeepout, so every collection assigned below, groups and other
        ' outlines included, is read through that type. RoutingLayerType and Instances(0) come
        ' from it.
        Dim RevComponents() As clsKeepout = Nothing
        ' The count stays 0 for an unmatched node code. The array then stays Nothing.
        Dim nRevComponents As Integer = 0

        ' Nothing is drawn while outlines are hidden, whatever the node code.
        If Not lShowOutlines Then Exit Sub

        ' An unmatched node code leaves the count at 0, so the Cpt = 0 branch draws nothing.
        Select Case NodeID
            ' No conversion or clamping is done here, unlike the loop in HighlightEntityOld. The
            ' caller must pass the already converted index, where 0 means latest, and a value of n
            ' needs Revisions.Item to hold at least n entries.
            Case "CK"
                If RevNo = 0 Then
                    RevComponents = objRevisions.latest.objECAD.Boards(0).CompKeepOuts
                    nRevComponents = objRevisions.latest.objECAD.Boards(0).nCompKeepOuts
                Else
                    RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).CompKeepOuts
                    nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nCompKeepOuts
                End If
            Case "RK"
                If RevNo = 0 Then
                    RevComponents = objRevisions.latest.objECAD.Boards(0).RouteKeepOuts
                    nRevComponents = objRevisions.latest.objECAD.Boards(0).nRouteKeepOuts
                Else
                    RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).RouteKeepOuts
                    nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nRouteKeepOuts
                End If
            Case "VK"
                If RevNo = 0 Then
                    RevComponents = objRevisions.latest.objECAD.Boards(0).ViaKeepOuts
                    nRevComponents = objRevisions.latest.objECAD.Boards(0).nViaKeepOuts
                Else
                    RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).ViaKeepOuts
                    nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nViaKeepOuts
                End If
            Case "TK"
                If RevNo = 0 Then
                    RevComponents = objRevisions.latest.objECAD.Boards(0).TraceKeepOuts
                    nRevComponents = objRevisions.latest.objECAD.Boards(0).nTraceKeepOuts
                Else
                    RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).TraceKeepOuts
                    nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nTraceKeepOuts
                End If
            Case "PK"
                If RevNo = 0 Then
                    RevComponents = objRevisions.latest.objECAD.Boards(0).TestPKeepOuts
                    nRevComponents = objRevisions.latest.objECAD.Boards(0).nTestPKeepOuts
                Else
                    RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).TestPKeepOuts
                    nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nTestPKeepOuts
                End If
            Case "SK"
                If RevNo = 0 Then
                    RevComponents = objRevisions.latest.objECAD.Boards(0).SilkKeepOuts
                    nRevComponents = objRevisions.latest.objECAD.Boards(0).nSilkKeepOuts
                Else
                    RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).SilkKeepOuts
                    nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nSilkKeepOuts
                End If
            Case "HK"
                If RevNo = 0 Then
                    RevComponents = objRevisions.latest.objECAD.Boards(0).HoleKeepOuts
                    nRevComponents = objRevisions.latest.objECAD.Boards(0).nHoleKeepOuts
                Else
                    RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).HoleKeepOuts
                    nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nHoleKeepOuts
                End If
            Case "SM"
                If RevNo = 0 Then
                    RevComponents = objRevisions.latest.objECAD.Boards(0).SoldermaskKeepOuts
                    nRevComponents = objRevisions.latest.objECAD.Boards(0).nSoldermaskKeepOuts
                Else
                    RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).SoldermaskKeepOuts
                    nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nSoldermaskKeepOuts
                End If
            Case "CI"
                If RevNo = 0 Then
                    RevComponents = objRevisions.latest.objECAD.Boards(0).CompKeepIns
                    nRevComponents = objRevisions.latest.objECAD.Boards(0).nCompKeepIns
                Else
                    RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).CompKeepIns
                    nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nCompKeepIns
                End If
            Case "RI"
                If RevNo = 0 Then
                    RevComponents = objRevisions.latest.objECAD.Boards(0).RouteKeepIns
                    nRevComponents = objRevisions.latest.objECAD.Boards(0).nRouteKeepIns
                Else
                    RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).RouteKeepIns
                    nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nRouteKeepIns
                End If
            Case "CG"
                If RevNo = 0 Then
                    RevComponents = objRevisions.latest.objECAD.Boards(0).CompGroups
                    nRevComponents = objRevisions.latest.objECAD.Boards(0).nCompGroups
                Else
                    RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).CompGroups
                    nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nCompGroups
                End If
            Case "OO"
                If RevNo = 0 Then
                    RevComponents = objRevisions.latest.objECAD.Boards(0).OtherOutlines
                    nRevComponents = objRevisions.latest.objECAD.Boards(0).nOtherOutlines
                Else
                    RevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).OtherOutlines
                    nRevComponents = objRevisions.Revisions.Item(RevNo - 1).objECAD.Boards(0).nOtherOutlines
                End If
        End Select

        ' Comp holds one outline at a time and is handed unchanged to DrawBaseComponent.
        Dim Comp As clsKeepout

        ' With an unmatched code and Cpt 0, nothing happens. With an unmatched code and a nonzero
        ' Cpt, RevComponents is still Nothing when it is indexed. This Sub has no Try block, so
        ' the exception goes to the caller.
        If Cpt = 0 Then
            ' Here the cap is 1000, not 1500. A collection of 1000 or more is not drawn at all
            ' when Cpt is 0.
            If nRevComponents < 1000 Then
                ' Outlines are drawn in array order onto the same context, so a later outline is
                ' painted over any earlier one where they overlap.
                For p As Integer = 0 To nRevComponents - 1
                    Comp = RevComponents(p)
                    ' Route keep-outs and route keep-ins read RoutingLayerType instead of
                    ' Instances(0). For these two codes, an outline with no instances gets past
                    ' this check and still reaches DrawBaseComponent.
                    If NodeID = "RK" Or NodeID = "RI" Then
                        Select Case Comp.RoutingLayerType
                            Case 1, 2
                            Case 5
                                If TopView Then
                                Else
                                End If
                            Case 3
                                If TopView Then
                                Else
                                End If
                            Case 4
                                If TopView Then
                                Else
                                End If
                        End Select
                    Else
                        ' Each outline is expected to have at least one instance; only the first
                        ' one's OnTop is read.
                        If Comp.Instances(0).OnTop Then
                        Else
                        End If
                    End If
                    ' Drawing goes to OnScreenDC and not to PreviewBitmap. OnScreenDC must already
                    ' exist and be scaled, and the outline is lost on the next redraw from the
                    ' bitmap.
                    DrawBaseComponent(Comp, 0, 0, True, False, OnScreenDC)
                Next
            End If
        Else
            ' Cpt 2 reads RevComponents(1). Cpt must not exceed the count for the chosen node
            ' code.
            Comp = RevComponents(Cpt - 1)
            ' In the single-outline path only "RK" takes the RoutingLayerType branch. An "RI"
            ' outline here reads Instances(0).OnTop like every other code, so it needs at least
            ' one instance.
            If NodeID = "RK" Then
                Select Case Comp.RoutingLayerType
                    Case 1, 2
                    Case 5
                        If TopView Then
                        Else
                        End If
                    Case 3
                        If TopView Then
                        Else
                        End If
                    Case 4
                        If TopView Then
                        Else
                        End If
                End Select
            Else
                ' Instances(0) must exist for the chosen outline, or this read throws before
                ' DrawBaseComponent is reached. The exception then goes to the caller.
                If Comp.Instances(0).OnTop Then
                Else
                End If
            End If
            ' Same target as above: the outline goes straight to the current on-screen context.
            DrawBaseComponent(Comp, 0, 0, True, False, OnScreenDC)
        End If

    End Sub

End Class
