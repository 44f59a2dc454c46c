' Handles selection in the board preview. A left click converts the cursor to board coordinates
' and reads a pixel from each enabled layer bitmap in a fixed priority order. The first non-black
' pixel is mapped through that layer's hashtable of graphics paths to an instance, which is
' toggled and redrawn into the selected-graphics surface. The click and rubber-band paths record
' LastSelectionArea, LastSelectionIndex and LastSelectionType, and SelectNext reads them later to
' step through overlapping hits, so one of those paths must run before SelectNext is useful. Key
' handlers toggle window selection, and the context-menu handlers forward requests through
' FireEvent.
#Region "Imports"
Imports cwUDTDEF.clsSelectionManager
Imports cwOPTDEF.cwOPT
Imports cwLanguage.clsLanguage
#End Region

Partial Public Class clsPreview
    Inherits System.Windows.Forms.UserControl


#Region "Functions"

    ''' <summary>
    ''' Finds the centre of a circular arc from its two end points, the included angle in degrees
    ''' and a side flag, where dir = 1 picks one side of the chord and any other value picks the
    ''' opposite side. The centre is placed on the line through the chord midpoint, at half-chord *
    ''' cos(Half) / sin(Half) from it. For example, ends (0,0) and (2,0) at 90 degrees give a
    ''' half-chord of 1 and a distance of 1, so dir = 1 yields (1,1) and any other dir yields
    ''' (1,-1). Returns False only when an exception is caught.
    ''' </summary>
    Private Function ArcCentre(ByVal x1 As Double, ByVal y1 As Double, _
      ByVal x2 As Double, ByVal y2 As Double, _
     ByVal dAngle As Double, ByVal dir As Integer, ByRef CtrX As Double, ByRef CtrY As Double) As Boolean
        Dim Half As Double
        Dim ChordCtr_x As Double
        Dim ChordCtr_y As Double
        Dim chordvector As Vector = New Vector()
        Dim DirVector As Vector = New Vector()
        Dim updir As Vector = New Vector()
        Dim perpup As Vector = New Vector()
        Dim centreDistance As Double
        Try
            ' The angle is rounded to Single before halving, so the centre carries Single
            ' precision error. At 180 degrees cos(Half) is near zero and the centre falls on the
            ' chord midpoint. At 0 degrees sin(Half) is zero and centreDistance becomes infinite.
            Half = CSng(dAngle * Math.PI / 180) / 2
            chordvector.dx = x2 - x1
            chordvector.dy = y2 - y1
            ChordCtr_x = x1 + chordvector.dx / 2
            ChordCtr_y = y1 + chordvector.dy / 2
            ' DirVector runs from the chord midpoint back to the first end, so its length is half
            ' the chord.
            DirVector.dx = x1 - ChordCtr_x
            DirVector.dy = y1 - ChordCtr_y
            centreDistance = (Math.Pow(Math.Pow(DirVector.dx, 2) + Math.Pow(DirVector.dy, 2), 0.5) / Math.Sin(Half)) * Math.Cos(Half)
            updir.dx = DirVector.dx / Math.Pow(Math.Pow(DirVector.dx, 2) + Math.Pow(DirVector.dy, 2), 0.5)
            updir.dy = DirVector.dy / Math.Pow(Math.Pow(DirVector.dx, 2) + Math.Pow(DirVector.dy, 2), 0.5)
            ' perpup swaps the components of updir. For a horizontal chord such as (-1,0) this
            ' gives (0,-1), which the sign choice below turns into an offset straight up or down.
            perpup.dx = updir.dy
            perpup.dy = updir.dx
            '& because y increases downwards in VB, then reverse the y values of the perpup vector
            If dir = 1 Then
                CtrX = centreDistance * perpup.dx + ChordCtr_x
                CtrY = centreDistance * -perpup.dy + ChordCtr_y
            Else
                CtrX = centreDistance * -perpup.dx + ChordCtr_x
                CtrY = centreDistance * perpup.dy + ChordCtr_y
            End If
            ArcCentre = True
        Catch
            ArcCentre = False
        Finally
            perpup = Nothing
            updir = Nothing
            DirVector = Nothing
            chordvector = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Marks instances from a list of (instance, component) entries and redraws each one as
    ''' selected. With index -1 every entry is selected. Otherwise only pairs(index) is selected,
    ''' and an index at or past the end wraps to entry 0 and also resets LastSelectionIndex. For
    ''' example, 3 entries with index 3 select pairs(0). Returns False for Nothing, or when an index
    ''' is given and the array is empty.
    ''' </summary>
    Private Function SelectInstances(ByVal pairs As System.Collections.DictionaryEntry(), Optional ByVal index As Integer = -1) As Boolean
        SelectInstances = False
        If Not pairs Is Nothing Then
            If index = -1 Then
                'Add all instances that match the criteria
                For Each kvp As System.Collections.DictionaryEntry In pairs
                    ' Unlike the click and tree paths, this always sets Selected to True rather
                    ' than toggling it, so a repeated call leaves the selection unchanged.
                    CType(kvp.Key, cwUDTDEF.clsInstance).Selected = True
                    DrawBaseComponent2(Nothing, 0, 0, False, False, GetSelectedGraphics(False), CType(kvp.Key, cwUDTDEF.clsInstance))
                    SelectInstances = True
                Next kvp
            Else
                'Add the instance at a specific index
                If pairs.Length > index Then
                    'Add the instance at the specified index
                    Dim kvp As System.Collections.DictionaryEntry = pairs(index)
                    CType(kvp.Key, cwUDTDEF.clsInstance).Selected = True
                    DrawBaseComponent2(Nothing, 0, 0, False, False, GetSelectedGraphics(False), CType(kvp.Key, cwUDTDEF.clsInstance))
                    SelectInstances = True
                ElseIf pairs.Length > 0 And index >= pairs.Length Then
                    'The index is out of range so use the first instance in the array
                    index = 0
                    LastSelectionIndex = 0
                    Dim kvp As System.Collections.DictionaryEntry = pairs(index)
                    CType(kvp.Key, cwUDTDEF.clsInstance).Selected = True
                    DrawBaseComponent2(Nothing, 0, 0, False, False, GetSelectedGraphics(False), CType(kvp.Key, cwUDTDEF.clsInstance))
                    SelectInstances = True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Stores the band rectangle and resets LastSelectionIndex to 0, so a later SelectNext starts
    ''' from the first entry found in this same area.
    ''' </summary>
    Private Function SelectInstances(ByVal rect As System.Drawing.RectangleF, ByVal graphicsPaths As System.Collections.Hashtable, ByVal checkBounds As Boolean) As Boolean
        'This function is used for rubber band selection
        LastSelectionArea = rect
        LastSelectionIndex = 0
        Dim pairs As System.Collections.DictionaryEntry() = FindDictionaryEntriesFromPaths(rect, graphicsPaths, checkBounds)
        Return SelectInstances(pairs)
    End Function

    ''' <summary>
    ''' Maps a component's Type to the hashtable of graphics paths that holds its shapes. Many
    ''' outline-like types share OutlinesGraphicsPaths. Unlisted types and Nothing return Nothing.
    ''' </summary>
    Private Function GetGraphicsHashFromComponent(ByVal objComponent As cwUDTDEF.clsBaseComponent) As System.Collections.Hashtable
        If Not objComponent Is Nothing Then
            Select Case objComponent.Type
                Case ClasssDataType.cid_Component, ClasssDataType.cid_Symbol
                    Return ComponentsGraphicsPaths
                Case ClasssDataType.cid_BOARDCUTOUT, ClasssDataType.cid_Outline, ClasssDataType.cid_Track, _
                    ClasssDataType.cid_Dimension, ClasssDataType.cid_LockArea, ClasssDataType.cid_KeepOutArea, _
                    ClasssDataType.cid_View, ClasssDataType.cid_Text, _
                    ClasssDataType.cid_CtrldImpedanceRegion
                    Return OutlinesGraphicsPaths
                Case ClasssDataType.cid_Area
                    Return FilledAreaGraphicsPaths
                Case ClasssDataType.cid_PTH
                    Return PlatedHoleGraphicsPaths
                Case ClasssDataType.cid_NPTH
                    Return NonPlatedGraphicsPaths
                Case ClasssDataType.cid_Pads
                    Return PadsGraphicsPaths
                Case ClasssDataType.cid_Traces
                    Return TracesGraphicsPaths
                Case ClasssDataType.cid_Via
                    Return ViasGraphicsPaths
                Case Else
                    Return Nothing
            End Select
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Changes one instance's selection and redraws it with the given extrusion number and
    ''' highlight flag. From a click the state is toggled through Selected. From the tree it is
    ''' forced to isSelected through SelectedWithoutEvent. Returns True whenever the instance is not
    ''' Nothing, whatever the resulting state, and False otherwise.
    ''' </summary>
    Private Function SelectInstances(ByVal objInstance As cwUDTDEF.clsInstance, ByVal fromTree As Boolean, Optional ByVal isSelected As Boolean = True, Optional ByVal highlight As Boolean = False, Optional ByVal ExtrudeNo As Int32 = 0) As Boolean
        If Not objInstance Is Nothing Then
            If Not fromTree Then
                objInstance.Selected = Not objInstance.Selected
            Else
                objInstance.SelectedWithoutEvent = isSelected
            End If
            DrawBaseComponent2(Nothing, 0, ExtrudeNo, highlight, False, GetSelectedGraphics(False), objInstance)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Applies the single-instance overload to every instance of a component, forcing them selected
    ''' when fromTree is True and toggling each one otherwise. maxInstances = 0 means no limit. For
    ''' example, a limit of 50 with nInstances = 50 selects nothing and returns False.
    ''' </summary>
    Private Function SelectInstances(ByVal objComponent As cwUDTDEF.clsBaseComponent, ByVal fromTree As Boolean, Optional ByVal maxInstances As Int32 = 0, Optional ByVal highlight As Boolean = False) As Boolean
        Dim bHasAdded As Boolean
        If Not objComponent Is Nothing Then
            If Not objComponent.Instances Is Nothing AndAlso (maxInstances = 0 Or objComponent.nInstances < maxInstances) Then
                'Add all instances that match the criteria
                For Each objInstance As cwUDTDEF.clsInstance In objComponent.Instances
                    '& results in a strange vb bug here so use |
                    bHasAdded = SelectInstances(objInstance, fromTree, True, highlight) Or bHasAdded
                Next objInstance
            End If
        End If
        Return bHasAdded
    End Function

    ''' <summary>
    ''' Point hit test for one layer. The pixel colour comes from that layer's bitmap, and pure
    ''' black is treated as empty, so no lookup is made. LastSelectionArea becomes a one-pixel
    ''' square in board units, for example 0.25 units wide when pScale is 4. Returns False when
    ''' nothing is hit or when an exception is shown in a message box.
    ''' </summary>
    Private Function SelectInstances(ByVal bmpColor As Color, ByVal x As Single, ByVal y As Single, ByVal graphicsPaths As System.Collections.Hashtable) As Boolean
        LastSelectionArea = New System.Drawing.RectangleF(x, y, 1 / pScale, 1 / pScale)
        If bmpColor.R <> 0 Or bmpColor.G <> 0 Or bmpColor.B <> 0 Then
            Dim pair As System.Collections.DictionaryEntry = FindDictionaryEntryFromPaths(x, y, graphicsPaths, TopView)

            If Not pair.Key Is Nothing Then
                Try
                    'Using the DictionaryEntry returned from FindDictionaryEntryFromPaths, The
                    'Key is an instance and the Value is the component.
                    CType(pair.Key, cwUDTDEF.clsInstance).Selected = Not CType(pair.Key, cwUDTDEF.clsInstance).Selected
                    DrawBaseComponent2(Nothing, 0, 0, False, False, GetSelectedGraphics(False), CType(pair.Key, cwUDTDEF.clsInstance))
                    Return True
                Catch ex As Exception
                    MsgBox(ex.ToString)
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the paths for the highest-priority flag set, in the order Components, NPTH, PTH,
    ''' Keepouts, Traces, Pads, Vias, FilledAreas. This is the same order the click handler tests
    ''' layers in. With no listed flag set, it returns Nothing.
    ''' </summary>
    Private Function GetGraphicsPathsFromSelectionFilter(ByVal selFilter As enSelectionFilter) As System.Collections.Hashtable
        If selFilter.HasFlag(enSelectionFilter.Components) Then
            Return ComponentsGraphicsPaths
        ElseIf selFilter.HasFlag(enSelectionFilter.NPTH) Then
            Return NonPlatedGraphicsPaths
        ElseIf selFilter.HasFlag(enSelectionFilter.PTH) Then
            Return PlatedHoleGraphicsPaths
        ElseIf selFilter.HasFlag(enSelectionFilter.Keepouts) Then
            Return OutlinesGraphicsPaths
        ElseIf selFilter.HasFlag(enSelectionFilter.Traces) Then
            Return TracesGraphicsPaths
        ElseIf selFilter.HasFlag(enSelectionFilter.Pads) Then
            Return PadsGraphicsPaths
        ElseIf selFilter.HasFlag(enSelectionFilter.Vias) Then
            Return ViasGraphicsPaths
        ElseIf selFilter.HasFlag(enSelectionFilter.FilledAreas) Then
            Return FilledAreaGraphicsPaths
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Clears the highest-priority flag, in the same order as GetGraphicsPathsFromSelectionFilter,
    ''' so repeated calls walk through the layers one at a time. For example, Components Or Pads
    ''' gives Pads, and Pads alone then gives a value with neither flag.
    ''' </summary>
    Private Function GetNextSelectionFilter(ByVal selFilter As enSelectionFilter) As enSelectionFilter
        Dim nextFilter As enSelectionFilter
        ' nextFilter has just been declared, so this test sees its default value. When selFilter
        ' carries none of the listed flags, the value set here is what gets returned.
        If nextFilter = enSelectionFilter.Off Then
            nextFilter = SelectionFilter
        End If
        If selFilter.HasFlag(enSelectionFilter.Components) Then
            nextFilter = selFilter Xor enSelectionFilter.Components
        ElseIf selFilter.HasFlag(enSelectionFilter.NPTH) Then
            nextFilter = selFilter Xor enSelectionFilter.NPTH
        ElseIf selFilter.HasFlag(enSelectionFilter.PTH) Then
            nextFilter = selFilter Xor enSelectionFilter.PTH
        ElseIf selFilter.HasFlag(enSelectionFilter.Keepouts) Then
            nextFilter = selFilter Xor enSelectionFilter.Keepouts
        ElseIf selFilter.HasFlag(enSelectionFilter.Traces) Then
            nextFilter = selFilter Xor enSelectionFilter.Traces
        ElseIf selFilter.HasFlag(enSelectionFilter.Pads) Then
            nextFilter = selFilter Xor enSelectionFilter.Pads
        ElseIf selFilter.HasFlag(enSelectionFilter.Vias) Then
            nextFilter = selFilter Xor enSelectionFilter.Vias
        ElseIf selFilter.HasFlag(enSelectionFilter.FilledAreas) Then
            nextFilter = selFilter Xor enSelectionFilter.FilledAreas
        End If
        Return nextFilter
    End Function

#End Region 'Functions

    ''' <summary>
    ''' Only left clicks, with UseNew set and in select pan mode, change the selection.
    ''' </summary>
    Private Sub clsPreview_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        Dim ChosenColour As Color = Color.White
        Dim panY As Single = 0
        Dim panX As Single = 0
        If UseNew AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
            If BoardBitmap IsNot Nothing Then ChosenColour = BoardBitmap.GetPixel(e.X, e.Y)
            If panMode = enPanMode.Select Then
                ' Converts the pixel to board units. y is flipped because screen y grows
                ' downwards, and x is mirrored in bottom view. For example, with xTransform 100,
                ' e.X 140 and pScale 2, panX is 20, or -20 when viewed from the bottom.
                panY = (yTransform - e.Y) / pScale
                panX = (e.X - xTransform) / pScale
                If Not TopView Then panX = -panX
                Dim selFilterChanged As Boolean
                ' Without Ctrl the old selection is cleared first. A non-empty component table
                ' then forces a repaint so the cleared state shows even if nothing new is hit.
                If (Windows.Forms.Control.ModifierKeys <> Windows.Forms.Keys.Control) Then
                    DeselectAll(True)
                    If ComponentsGraphicsPaths IsNot Nothing Then
                        selFilterChanged = (ComponentsGraphicsPaths.Count > 0)
                    End If
                End If
                LastSelectionArea = New System.Drawing.RectangleF(panX, panY, 1 / pScale, 1 / pScale)
                ' Index 1 means the first SelectNext after a click takes the entry at index 1 of
                ' the list found under this point.
                LastSelectionIndex = 1
                LastSelectionType = enSelectionFilter.Off
                SelectionType = enSelectionType.Point
                Dim selOK As Boolean
                ' Layers are tested in priority order. Once one hit succeeds, selOK stops the
                ' later layers from selecting anything. Every enabled layer with a bitmap is still
                ' added to LastSelectionType, so SelectNext can move on to those layers.
                If ComponentsBitmap IsNot Nothing And SelectionFilter.HasFlag(enSelectionFilter.Components) Then
                    ChosenColour = ComponentsBitmap.GetPixel(e.X, e.Y)
                    selOK = SelectInstances(ChosenColour, panX, panY, ComponentsGraphicsPaths)
                    selFilterChanged = selFilterChanged Or selOK
                    LastSelectionType = LastSelectionType Or enSelectionFilter.Components
                End If
                If NonPlatedHoleBitmap IsNot Nothing And SelectionFilter.HasFlag(enSelectionFilter.NPTH) Then
                    ChosenColour = NonPlatedHoleBitmap.GetPixel(e.X, e.Y)
                    If Not selOK Then
                        selOK = SelectInstances(ChosenColour, panX, panY, NonPlatedGraphicsPaths)
                        selFilterChanged = selFilterChanged Or selOK
                    End If
                    LastSelectionType = LastSelectionType Or enSelectionFilter.NPTH
                End If
                If PlatedHoleBitmap IsNot Nothing And SelectionFilter.HasFlag(enSelectionFilter.PTH) Then
                    ChosenColour = PlatedHoleBitmap.GetPixel(e.X, e.Y)
                    If Not selOK Then
                        selOK = SelectInstances(ChosenColour, panX, panY, PlatedHoleGraphicsPaths)
                        selFilterChanged = selFilterChanged Or selOK
                    End If
                    LastSelectionType = LastSelectionType Or enSelectionFilter.PTH
                End If
                If OutlinesBitmap IsNot Nothing And SelectionFilter.HasFlag(enSelectionFilter.Keepouts) Then
                    ChosenColour = OutlinesBitmap.GetPixel(e.X, e.Y)
                    If Not selOK Then
                        selOK = SelectInstances(ChosenColour, panX, panY, OutlinesGraphicsPaths)
                        selFilterChanged = selFilterChanged Or selOK
                    End If
                    LastSelectionType = LastSelectionType Or enSelectionFilter.Keepouts
                End If
                If TracesBitmap IsNot Nothing And SelectionFilter.HasFlag(enSelectionFilter.Traces) Then
                    ChosenColour = TracesBitmap.GetPixel(e.X, e.Y)
                    If Not selOK Then
                        selOK = SelectInstances(ChosenColour, panX, panY, TracesGraphicsPaths)
                        selFilterChanged = selFilterChanged Or selOK
                    End If
                    LastSelectionType = LastSelectionType Or enSelectionFilter.Traces
                End If
                If PadsBitmap IsNot Nothing And SelectionFilter.HasFlag(enSelectionFilter.Pads) Then
                    ChosenColour = PadsBitmap.GetPixel(e.X, e.Y)
                    If Not selOK Then
                        selOK = SelectInstances(ChosenColour, panX, panY, PadsGraphicsPaths)
                        selFilterChanged = selFilterChanged Or selOK
                    End If
                    LastSelectionType = LastSelectionType Or enSelectionFilter.Pads
                End If
                If ViasBitmap IsNot Nothing And SelectionFilter.HasFlag(enSelectionFilter.Vias) Then
                    ChosenColour = ViasBitmap.GetPixel(e.X, e.Y)
                    If Not selOK Then
                        selOK = SelectInstances(ChosenColour, panX, panY, ViasGraphicsPaths)
                        selFilterChanged = selFilterChanged Or selOK
                    End If
                    LastSelectionType = LastSelectionType Or enSelectionFilter.Vias
                End If
                If FilledAreasBitmap IsNot Nothing And SelectionFilter.HasFlag(enSelectionFilter.FilledAreas) Then
                    ChosenColour = FilledAreasBitmap.GetPixel(e.X, e.Y)
                    If Not selOK Then
                        selOK = SelectInstances(ChosenColour, panX, panY, FilledAreaGraphicsPaths)
                        selFilterChanged = selFilterChanged Or selOK
                    End If
                    LastSelectionType = LastSelectionType Or enSelectionFilter.FilledAreas
                End If
                ' A True result from DrawSelectionFilter also forces a repaint.
                If DrawSelectionFilter(1, True, True) Then selFilterChanged = True
                If selFilterChanged Then
                    PutPreviewOnScreen()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Polls every 200 ms, as set in the designer setup. While the left button is still held it
    ''' does nothing, and once the button is up it runs the resize handler.
    ''' </summary>
    Private Sub mouseUpTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mouseUpTimer.Tick
        If MouseButtons = Windows.Forms.MouseButtons.Left Then Exit Sub
        clsPreview_Resize(sender, e)

    End Sub

    ''' <summary>
    ''' Holding Shift turns window selection on. Releasing any key turns it off in KeyUp.
    ''' </summary>
    Private Sub clsPreview_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If UseNew AndAlso e.Shift Then
            SelectWindow(True)
        End If
    End Sub

    Private Sub clsPreview_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If UseNew Then
            SelectWindow(False)
        End If
    End Sub

    ''' <summary>
    ''' These context-menu items only raise an event with this control as the source. The designer
    ''' setup starts them hidden.
    ''' </summary>
    Private Sub mnuBuildInCAD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildInCAD.Click
        FireEvent(EventType.RequestBuildInCAD, Me)
    End Sub

    Private Sub mnuSelSeperator3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelSeperator3.Click

    End Sub

    Private Sub mnuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProperties.Click
        FireEvent(EventType.ShowProperties, Me)
    End Sub

    Private Sub mnuSelSeperator1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelSeperator1.Click

    End Sub

    Private Sub mnuSelectSeperator2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectSeperator2.Click

    End Sub

    Private Sub mnuFilterOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFilterOut.Click
        FireEvent(EventType.FilterOut, Me)
    End Sub

    Private Sub mnuFilterIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFilterIn.Click
        FireEvent(EventType.FilterIn, Me)
    End Sub

    Private Sub mnuZoomSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuZoomSelection.Click
        FireEvent(EventType.ZoomToSelection, Me)
    End Sub

    Private Sub clsPreview_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseHover

    End Sub

    ''' <summary>
    ''' Only changes the cursor; the selection state is not touched here.
    ''' </summary>
    Private Sub mnuSelectOther_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectOther.Click
        Me.Cursor = curSelectOther
    End Sub

    ''' <summary>
    ''' Steps the selection to the next object under the last selection area. It picks from the list
    ''' for the current layer at LastSelectionIndex, and the wrap in SelectInstances restarts that
    ''' list once the end is passed. With 3 hits and index 1 it selects entry 1, then entry 2, then
    ''' wraps to entry 0, resetting the index to 0 before it is incremented to 1. It moves to the
    ''' next layer only when the current layer's list has no entries.
    ''' </summary>
    Private Sub SelectNext()
        Dim selOK As Boolean
        Dim graphicsPathsAlt As System.Collections.Hashtable = Nothing
        If LastSelectionType = enSelectionFilter.Off Then LastSelectionType = SelectionFilter
        Dim graphicsPaths As System.Collections.Hashtable = GetGraphicsPathsFromSelectionFilter(LastSelectionType)
        ' Nothing happens unless a selection collection exists. The current selection is cleared
        ' before the next entry is chosen.
        If SelectedInstances IsNot Nothing Then
            DeselectAll(True)
            selOK = SelectInstances(FindDictionaryEntriesFromPaths(LastSelectionArea, graphicsPaths, False), LastSelectionIndex)
            If Not selOK Then
                LastSelectionType = GetNextSelectionFilter(LastSelectionType)
                graphicsPathsAlt = GetGraphicsPathsFromSelectionFilter(LastSelectionType)
                ' Layer flags are cleared one at a time until some layer yields an entry or the
                ' filter is used up.
                While Not selOK And LastSelectionType <> enSelectionFilter.Off
                    selOK = SelectInstances(FindDictionaryEntriesFromPaths(LastSelectionArea, graphicsPathsAlt, False), LastSelectionIndex)
                    If Not selOK Then
                        LastSelectionType = GetNextSelectionFilter(LastSelectionType)
                        graphicsPathsAlt = GetGraphicsPathsFromSelectionFilter(LastSelectionType)
                    End If
                End While
                ' When every layer is used up, the full filter is restored and all entries of its
                ' highest-priority layer are selected. The index is then reset so the cycle
                ' restarts, at 1 for point selection and 0 for window selection.
                If Not selOK Then
                    LastSelectionType = SelectionFilter
                    selOK = SelectInstances(FindDictionaryEntriesFromPaths(LastSelectionArea, GetGraphicsPathsFromSelectionFilter(LastSelectionType), False))
                    If Not selOK Then Exit Sub
                    If SelectionType = enSelectionType.Point Then
                        LastSelectionIndex = 1
                    Else
                        LastSelectionIndex = 0
                    End If
                    PutPreviewOnScreen()
                    Exit Sub
                End If
            End If
        End If
        ' Moves the index past the entry just selected so the next call takes the following one.
        If selOK Then
            LastSelectionIndex += 1
            PutPreviewOnScreen()
        End If
    End Sub

#Region " Windows Designer Code "

    ''' <summary>
    ''' When disposing is True, it disposes the designer container, which owns the context menu,
    ''' timer and tooltip, before the base control is disposed.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(clsPreview))
        Me.PrintDialog1 = New System.Windows.Forms.PrintDialog()
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        Me.PageSetupDialog1 = New System.Windows.Forms.PageSetupDialog()
        Me.PrintPreviewDialog1 = New System.Windows.Forms.PrintPreviewDialog()
        Me.mnuContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuZoomSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuZoomToFit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuZoomToArea = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuZoomInOut = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPan = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectOther = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTopView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBottomView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelSeperator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFilterIn = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterOut = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectSeperator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelSeperator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBuildInCAD = New System.Windows.Forms.ToolStripMenuItem()
        Me.mouseUpTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuContextMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'PrintDialog1
        '
        Me.PrintDialog1.AllowSelection = True
        Me.PrintDialog1.AllowSomePages = True
        Me.PrintDialog1.Document = Me.PrintDocument1
        Me.PrintDialog1.UseEXDialog = True
        '
        'PrintDocument1
        '
        '
        'PageSetupDialog1
        '
        Me.PageSetupDialog1.Document = Me.PrintDocument1
        '
        'PrintPreviewDialog1
        '
        Me.PrintPreviewDialog1.AutoScrollMargin = New System.Drawing.Size(0, 0)
        Me.PrintPreviewDialog1.AutoScrollMinSize = New System.Drawing.Size(0, 0)
        Me.PrintPreviewDialog1.ClientSize = New System.Drawing.Size(400, 300)
        Me.PrintPreviewDialog1.Document = Me.PrintDocument1
        Me.PrintPreviewDialog1.Enabled = True
        Me.PrintPreviewDialog1.Icon = CType(resources.GetObject("PrintPreviewDialog1.Icon"), System.Drawing.Icon)
        Me.PrintPreviewDialog1.Name = "PrintPreviewDialog1"
        Me.PrintPreviewDialog1.Visible = False
        '
        'mnuContextMenu
        '
        Me.mnuContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuZoomSelection, Me.mnuZoomToFit, Me.mnuZoomToArea, Me.mnuZoomInOut, Me.mnuPan, Me.mnuSelectOther, Me.ToolStripMenuItem1, Me.mnuTopView, Me.mnuBottomView, Me.mnuSelSeperator1, Me.mnuFilterIn, Me.mnuFilterOut, Me.mnuSelectSeperator2, Me.mnuProperties, Me.mnuSelSeperator3, Me.mnuBuildInCAD})
        Me.mnuContextMenu.Name = "mnuContextMenu"
        Me.mnuContextMenu.Size = New System.Drawing.Size(175, 314)
        '
        'mnuZoomSelection
        '
        Me.mnuZoomSelection.Image = CType(resources.GetObject("mnuZoomSelection.Image"), System.Drawing.Image)
        Me.mnuZoomSelection.Name = "mnuZoomSelection"
        Me.mnuZoomSelection.Size = New System.Drawing.Size(174, 22)
        Me.mnuZoomSelection.Text = "Zoom To Selection"
        Me.mnuZoomSelection.Visible = False
        '
        'mnuZoomToFit
        '
        Me.mnuZoomToFit.Image = CType(resources.GetObject("mnuZoomToFit.Image"), System.Drawing.Image)
        Me.mnuZoomToFit.Name = "mnuZoomToFit"
        Me.mnuZoomToFit.Size = New System.Drawing.Size(174, 22)
        Me.mnuZoomToFit.Text = "Zoom to Fit"
        '
        'mnuZoomToArea
        '
        Me.mnuZoomToArea.Image = CType(resources.GetObject("mnuZoomToArea.Image"), System.Drawing.Image)
        Me.mnuZoomToArea.Name = "mnuZoomToArea"
        Me.mnuZoomToArea.Size = New System.Drawing.Size(174, 22)
        Me.mnuZoomToArea.Text = "Zoom to Area"
        '
        'mnuZoomInOut
        '
        Me.mnuZoomInOut.Image = CType(resources.GetObject("mnuZoomInOut.Image"), System.Drawing.Image)
        Me.mnuZoomInOut.Name = "mnuZoomInOut"
        Me.mnuZoomInOut.Size = New System.Drawing.Size(174, 22)
        Me.mnuZoomInOut.Text = "Zoom In/Out"
        '
        'mnuPan
        '
        Me.mnuPan.Image = CType(resources.GetObject("mnuPan.Image"), System.Drawing.Image)
        Me.mnuPan.Name = "mnuPan"
        Me.mnuPan.Size = New System.Drawing.Size(174, 22)
        Me.mnuPan.Text = "Pan"
        '
        'mnuSelectOther
        '
        Me.mnuSelectOther.Image = CType(resources.GetObject("mnuSelectOther.Image"), System.Drawing.Image)
        Me.mnuSelectOther.Name = "mnuSelectOther"
        Me.mnuSelectOther.Size = New System.Drawing.Size(174, 22)
        Me.mnuSelectOther.Text = "Select Other"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(171, 6)
        '
        'mnuTopView
        '
        Me.mnuTopView.Image = CType(resources.GetObject("mnuTopView.Image"), System.Drawing.Image)
        Me.mnuTopView.Name = "mnuTopView"
        Me.mnuTopView.Size = New System.Drawing.Size(174, 22)
        Me.mnuTopView.Text = "Top View"
        '
        'mnuBottomView
        '
        Me.mnuBottomView.Image = CType(resources.GetObject("mnuBottomView.Image"), System.Drawing.Image)
        Me.mnuBottomView.Name = "mnuBottomView"
        Me.mnuBottomView.Size = New System.Drawing.Size(174, 22)
        Me.mnuBottomView.Text = "Bottom View"
        '
        'mnuSelSeperator1
        '
        Me.mnuSelSeperator1.Name = "mnuSelSeperator1"
        Me.mnuSelSeperator1.Size = New System.Drawing.Size(171, 6)
        Me.mnuSelSeperator1.Visible = False
        '
        'mnuFilterIn
        '
        Me.mnuFilterIn.Name = "mnuFilterIn"
        Me.mnuFilterIn.Size = New System.Drawing.Size(174, 22)
        Me.mnuFilterIn.Text = "Filter In"
        Me.mnuFilterIn.Visible = False
        '
        'mnuFilterOut
        '
        Me.mnuFilterOut.Name = "mnuFilterOut"
        Me.mnuFilterOut.Size = New System.Drawing.Size(174, 22)
        Me.mnuFilterOut.Text = "Filter Out"
        Me.mnuFilterOut.Visible = False
        '
        'mnuSelectSeperator2
        '
        Me.mnuSelectSeperator2.Name = "mnuSelectSeperator2"
        Me.mnuSelectSeperator2.Size = New System.Drawing.Size(171, 6)
        Me.mnuSelectSeperator2.Visible = False
        '
        'mnuProperties
        '
        Me.mnuProperties.Name = "mnuProperties"
        Me.mnuProperties.Size = New System.Drawing.Size(174, 22)
        Me.mnuProperties.Text = "Properties"
        Me.mnuProperties.Visible = False
        '
        'mnuSelSeperator3
        '
        Me.mnuSelSeperator3.Name = "mnuSelSeperator3"
        Me.mnuSelSeperator3.Size = New System.Drawing.Size(171, 6)
        Me.mnuSelSeperator3.Visible = False
        '
        'mnuBuildInCAD
        '
        Me.mnuBuildInCAD.Name = "mnuBuildInCAD"
        Me.mnuBuildInCAD.Size = New System.Drawing.Size(174, 22)
        Me.mnuBuildInCAD.Text = "Build In CAD"
        Me.mnuBuildInCAD.Visible = False
        '
        'mouseUpTimer
        '
        Me.mouseUpTimer.Interval = 200
        '
        'clsPreview
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Silver
        Me.ContextMenuStrip = Me.mnuContextMenu
        Me.Name = "clsPreview"
        Me.Size = New System.Drawing.Size(400, 300)
        Me.mnuContextMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class 'clsPreview
