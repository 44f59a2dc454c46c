' Hosts a board preview as a Windows Forms user control that draws the items of a clsECADRevisions
' revision set into separate per-layer bitmaps, each paired with its own Graphics object.
' ShowPreview is the entry point: it rebuilds the option-driven brushes, stores the revision set
' and number, calls ZoomCentre, clears every layer's changed flag and then either animates (later
' revisions, when the option is on) or draws once under a wait cursor. Selection state lives in
' SelectedInstances, which DrawSelected walks to paint the selected layer. Menu texts come from
' the language table in TranslateForm, which the constructor runs right after InitializeComponent.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Threading
Imports cwUDTDEF
Imports cwOPTDEF
Imports cwEDMDUDT
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class clsPreview
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Flag set of item kinds the selection tool acts on; CheckBoundsFromSelectionType tests it
    ''' with HasFlag, so several kinds can be combined with Or.
    ''' </summary>
    Public SelectionFilter As enSelectionFilter = enSelectionFilter.Components
    Private ClearFilterTool As Boolean = False

    Private LastSelectionArea As RectangleF
    Private LastSelectionType As enSelectionFilter = enSelectionFilter.Components
    Private LastSelectionIndex As Integer


    ''' <summary>
    ''' The plain and cross selection windows use different outline colours but the same fill
    ''' colour; the constructor also switches the cross pen to a dashed line.
    ''' </summary>
    Private SelectionWindowPen As New Pen(Color.FromArgb(255, 80, 204, 255)) 'light blue
    Private SelectionWindowBrush As Brush = New SolidBrush(Color.FromArgb(100, 216, 235, 243))  'very light blue
    Private CrossSelectionWindowPen As New Pen(Color.FromArgb(255, 80, 255, 0)) 'light green
    Private CrossSelectionWindowBrush As Brush = New SolidBrush(Color.FromArgb(100, 216, 235, 243))
    Private SelectionType As enSelectionType = enSelectionType.Point

    Private objRevisions As cwUDTDEF.clsECADRevisions
    Private lRevNo As Integer = 1

    Public UseNew As Boolean = True
    Public lAnimating As Integer = 0
    Public IsAnimating As Boolean = False

    ''' <summary>
    ''' Each item kind has a pair of icons, a Sel one and a High one, loaded from resources.
    ''' </summary>
    Private SelCompIcon As Icon = My.Resources.Select_Chip
    Private SelNPTHIcon As Icon = My.Resources.Select_NonPlatedHoles
    Private SelPTHIcon As Icon = My.Resources.Select_PlatedHoles
    Private SelKOIcon As Icon = My.Resources.Select_Keepout
    Private SelTraceIcon As Icon = My.Resources.Select_Traces
    Private SelPadIcon As Icon = My.Resources.Select_Pads
    Private SelViaIcon As Icon = My.Resources.Select_Vias
    Private SelFAIcon As Icon = My.Resources.Select_Filled_Areas
    Private HighCompIcon As Icon = My.Resources.Highlight_Chip
    Private HighNPTHIcon As Icon = My.Resources.Highlight_NonPlatedHoles
    Private HighPTHIcon As Icon = My.Resources.Highlight_PlatedHoles
    Private HighKOIcon As Icon = My.Resources.Highlight_Keepout
    Private HighTraceIcon As Icon = My.Resources.Highlight_Traces
    Private HighPadIcon As Icon = My.Resources.Highlight_Pads
    Private HighViaIcon As Icon = My.Resources.Highlight_Vias
    Private HighFAIcon As Icon = My.Resources.Highlight_Filled_Areas

    ''' <summary>
    ''' Field initializers run in declaration order, so the Sel icons above already exist here and
    ''' every Current icon starts as its Sel variant.
    ''' </summary>
    Private CurrentCompIcon As Icon = SelCompIcon
    Private CurrentNPTHIcon As Icon = SelNPTHIcon
    Private CurrentPTHIcon As Icon = SelPTHIcon
    Private CurrentKOIcon As Icon = SelKOIcon
    Private CurrentTraceIcon As Icon = SelTraceIcon
    Private CurrentPadIcon As Icon = SelPadIcon
    Private CurrentViaIcon As Icon = SelViaIcon
    Private CurrentFAIcon As Icon = SelFAIcon

    ''' <summary>
    ''' One Hashtable of graphics paths per drawable layer.
    ''' </summary>
    Private ComponentsGraphicsPaths As Hashtable
    Private BoardGraphicsPaths As Hashtable
    Private PlatedHoleGraphicsPaths As Hashtable
    Private NonPlatedGraphicsPaths As Hashtable
    Private OutlinesGraphicsPaths As Hashtable
    Private TracesGraphicsPaths As Hashtable
    Private ViasGraphicsPaths As Hashtable
    Private PadsGraphicsPaths As Hashtable
    Private FilledAreaGraphicsPaths As Hashtable

    ''' <summary>
    ''' Keys are read back as clsInstance and values as clsBaseComponent in DrawSelected, so entries
    ''' added here must keep that pairing.
    ''' </summary>
    Public SelectedInstances As New Hashtable

    Private OnScreenDC As Graphics

    ''' <summary>
    ''' Each drawable layer has a Bitmap and a matching Graphics field.
    ''' </summary>
    Private PreviewBitmap As Bitmap = Nothing
    Private PreviewGraphics As Graphics
    Private FilterToolBitmap As Bitmap = Nothing
    Private FilterToolGraphics As Graphics
    Private BoardBitmap As Bitmap = Nothing
    Private BoardGraphics As Graphics
    Private ComponentsBitmap As Bitmap = Nothing
    Private ComponentsGraphics As Graphics
    Private SelectedBitmap As Bitmap = Nothing
    Private SelectedGraphics As Graphics
    Private RefDesBitmap As Bitmap = Nothing
    Private RefDesGraphics As Graphics
    Private PlatedHoleBitmap As Bitmap = Nothing
    Private PlatedHoleGraphics As Graphics
    Private NonPlatedHoleBitmap As Bitmap = Nothing
    Private NonPlatedHoleGraphics As Graphics
    Private OutlinesBitmap As Bitmap = Nothing
    Private OutlinesGraphics As Graphics
    Private TracesBitmap As Bitmap = Nothing
    Private TracesGraphics As Graphics
    Private ViasBitmap As Bitmap = Nothing
    Private ViasGraphics As Graphics
    Private PadsBitmap As Bitmap = Nothing
    Private PadsGraphics As Graphics
    Private FilledAreasBitmap As Bitmap = Nothing
    Private FilledAreasGraphics As Graphics
    Private AnnotationsBitmap As Bitmap = Nothing
    Private AnnotationsGraphics As Graphics

    ''' <summary>
    ''' The 0.1 and 0.5 widths used for pens here and in RefreshPens are in the units of whatever
    ''' transform is active on the Graphics they draw with.
    ''' </summary>
    Private BoardPen As New Pen(Color.Green, 0.1)
    Private BoardBrush As New SolidBrush(Color.Green)
    Private ZoomPen As New Pen(Color.White, 1)
    ''' <summary>
    ''' The highlight and background brushes and the highlight pen start as Nothing and are first
    ''' created by RefreshPens.
    ''' </summary>
    Private HighlightBrush As SolidBrush
    Private HighlightPen As Pen

    Private ComponentBrush As SolidBrush
    Private ComponentPen As Pen

    Private SelectedBrush As SolidBrush
    Private SelectedPen As Pen

    Private PlatingBrush As SolidBrush

    Private BackGroundBrush As SolidBrush

    Private CutBackGroundBrush As SolidBrush

    Private rOriginPen As Pen = New Pen(Color.LightGreen, 0.1)
    Private bOriginPen As Pen = New Pen(Color.Red, 0.1)

    ''' <summary>
    ''' Corners of the zoom window, kept as X1/Y1 and X2/Y2 pairs; zWinDashStyle defaults to a
    ''' dashed line.
    ''' </summary>
    Private zWinDashStyle As DashStyle = DashStyle.Dash
    Private zWinX1 As Single
    Private zWinY1 As Single
    Private zWinX2 As Single
    Private zWinY2 As Single

    Private xTransform As Single
    Private yTransform As Single

    Private xTxtTransform As Single
    Private yTxtTransform As Single

    ''' <summary>
    ''' Rotation starts at 0 and pScale at 1. The Min/Max fields hold extents as Double.
    ''' </summary>
    Private Rotation As Single = 0
    Private pScale As Single = 1
    Private MinX As Double
    Private MaxX As Double
    Private MinY As Double
    Private MaxY As Double

    Private ButtonDown As Boolean
    Private MouseY As Integer
    Private MouseX As Integer
    ''' <summary>
    ''' Holds an enPanMode value in a Byte; it starts at enNone.
    ''' </summary>
    Private panMode As Byte = enPanMode.enNone
    Private ZoomedToExtents As Boolean = False

    ''' <summary>
    ''' Layer visibility switches; all start on except lShowOrigins.
    ''' </summary>
    Private lShowComponents As Boolean = True
    Private lShowPlatedHoles As Boolean = True
    Private lShowNonPlatedHoles As Boolean = True
    Private lShowOutlines As Boolean = True
    Private lShowTraces As Boolean = True
    Private lShowPads As Boolean = True
    Private lShowFilledAreas As Boolean = True
    Private lShowNotes As Boolean = True
    Private lShowVias As Boolean = True
    Private lShowOrigins As Boolean = False
    Private lShowFiltered As Boolean = True
    Private lShowRefDes As Boolean = True
    Private TopView As Boolean = True

    Private LastHighlightType As String
    Private LastHighlightCpt As Integer
    Private LastHighlightInst As Integer


    ''' <summary>
    ''' Per-layer changed flags; ShowPreview resets all of them to False before it draws a newly
    ''' supplied revision.
    ''' </summary>
    Private BoardChanged As Boolean
    Private PlatedHolesChanged As Boolean
    Private NonPlatedHolesChanged As Boolean
    Private ViasChanged As Boolean
    Private TracesChanged As Boolean
    Private PadsChanged As Boolean
    Private FilledAreasChanged As Boolean
    Private ComponentsChanged As Boolean
    Private OutlinesChanged As Boolean
    Private AnnotationsChanged As Boolean

    ''' <summary>
    ''' Byte field, so any value stored must lie between 0 and 255.
    ''' </summary>
    Private FadePercent As Byte = 0


    ''' <summary>
    ''' Event declarations; the delegate types they use are declared outside this class.
    ''' </summary>
    Public Event PanModeChanged As PanModeChangedEventHandler

    Public Event uMouseClick As uMouseClickEventHandler

    Public Event BoardSideChanged As BoardSideChangedEventHandler

    Private curZoomBox As System.Windows.Forms.Cursor
    Private curTranslate As System.Windows.Forms.Cursor
    Private curZoom As System.Windows.Forms.Cursor
    Private curSelectOther As System.Windows.Forms.Cursor

    ''' <summary>
    ''' Tooltip texts for the selection toggles, filled in by TranslateForm.
    ''' </summary>
    Private sComponents As String
    Private sNPTH As String
    Private sPTH As String
    Private sKeepOuts As String
    Private sTraces As String
    Private sPads As String
    Private sFilledAreas As String
    Private sVias As String

    Public topTracesBMP As String
    Public bottomTracesBMP As String

    Private UseNewIcons As Boolean = True

    Private components As System.ComponentModel.IContainer

    Friend WithEvents PrintDialog1 As System.Windows.Forms.PrintDialog
    Friend WithEvents PrintDocument1 As System.Drawing.Printing.PrintDocument
    Friend WithEvents PageSetupDialog1 As System.Windows.Forms.PageSetupDialog
    Friend WithEvents PrintPreviewDialog1 As System.Windows.Forms.PrintPreviewDialog
    Friend WithEvents mnuContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuZoomToFit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuZoomToArea As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuZoomInOut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPan As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuTopView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBottomView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mouseUpTimer As System.Windows.Forms.Timer
    Friend WithEvents mnuZoomSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelSeperator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFilterIn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFilterOut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelectSeperator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuProperties As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelSeperator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuBuildInCAD As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents mnuSelectOther As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Sets each menu caption from the language table by its numeric string index; the properties
    ''' and build entries get "..." appended. Menu images are replaced only while UseNewIcons is
    ''' True. The eight selection-toggle texts are fixed English strings, not table lookups.
    ''' </summary>
    Public Sub TranslateForm()
        mnuFilterOut.Text = cwLanguage.clsLanguage.langStr(950)
        mnuFilterIn.Text = cwLanguage.clsLanguage.langStr(951)
        mnuZoomSelection.Text = cwLanguage.clsLanguage.langStr(952)
        mnuProperties.Text = cwLanguage.clsLanguage.langStr(167) & "..."
        mnuBuildInCAD.Text = cwLanguage.clsLanguage.langStr(631) & "..."
        mnuZoomToFit.Text = cwLanguage.clsLanguage.langStr(1080)
        mnuZoomToArea.Text = cwLanguage.clsLanguage.langStr(1081)
        mnuZoomInOut.Text = cwLanguage.clsLanguage.langStr(635)
        mnuPan.Text = cwLanguage.clsLanguage.langStr(636)
        If UseNewIcons Then
            mnuZoomToFit.Image = My.Resources.zoom_extent_sw2005_20
            mnuZoomInOut.Image = My.Resources.zoom_in_out_20
            mnuZoomToArea.Image = My.Resources.zoom_window_20
            mnuPan.Image = My.Resources.pan_20
            mnuZoomSelection.Image = My.Resources.Zoom_Selection_20
            mnuSelectOther.Image = My.Resources.I_SelectOther_16
        End If
        mnuTopView.Text = cwLanguage.clsLanguage.langStr(637) '"Top View"
        mnuBottomView.Text = cwLanguage.clsLanguage.langStr(638) '"Bottom View"
        mnuSelectOther.Text = cwLanguage.clsLanguage.langStr(2020)

        sComponents = "Toggle select components"
        sNPTH = "Toggle select non-plated holes"
        sPTH = "Toggle select plated holes"
        sKeepOuts = "Toggle select keepouts"
        sTraces = "Toggle select traces"
        sPads = "Toggle select pads"
        sFilledAreas = "Toggle select filled areas"
        sVias = "Toggle select vias"
    End Sub

    ''' <summary>
    ''' Creates the designer controls first, because the menu items that TranslateForm writes to
    ''' exist only after InitializeComponent. Any failure in the later steps shows a message box and
    ''' ends the Try block without rethrowing, so the control is still built but the remaining
    ''' cursors stay Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        'You must call InitializeComponent before you configure any 
        'objects in the WinForms designer, because InitializeComponent 
        'initializes them.

        Try


            TranslateForm()

            Dim cursorStream As MemoryStream
            ' Three of the cursors come from cursor-format byte resources wrapped in a
            ' MemoryStream. The select-other cursor is built differently, from an icon resource
            ' turned into a bitmap and then into an icon handle.
            cursorStream = New MemoryStream(My.Resources.Resource_cur.zoom_box_bw)
            curZoomBox = New Cursor(cursorStream)

            cursorStream = New MemoryStream(My.Resources.Resource_cur.translate_bw)
            curTranslate = New Cursor(cursorStream)

            cursorStream = New MemoryStream(My.Resources.Resource_cur.zoom_bw)
            curZoom = New Cursor(cursorStream)

            curSelectOther = New Cursor(My.Resources.SelectOther_2424.ToBitmap.GetHicon)

            CrossSelectionWindowPen.DashStyle = DashStyle.Dash

        Catch ex As System.Exception
            MessageBox.Show("Preview Initialize Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Write-only: it changes lRevNo alone and starts no redraw; ShowPreview overwrites the value
    ''' each time it is called.
    ''' </summary>
    Public WriteOnly Property DisplayedRevision() As Integer
        Set(ByVal lNewValue As Integer)
            lRevNo = lNewValue
        End Set
    End Property

    ''' <summary>
    ''' Recreates the background brush, the highlight brush and the highlight pen from the preview
    ''' options, disposing each old object first. The option's A value is treated as a percentage
    ''' and scaled to 0 to 255, then inverted so it acts as transparency. For example, A = 40 gives
    ''' 40 * 2.55 = 102, so alpha = 255 - 102 = 153. An A above 100 scales past 255 and makes the
    ''' Byte conversion throw an overflow exception.
    ''' </summary>
    Public Sub RefreshPens()
        Dim R, G, B, A As Byte

        clsOptions.Instance.PreviewBackground(R, G, B, A)
        A = CType(A * 2.55, Byte)
        If BackGroundBrush IsNot Nothing Then BackGroundBrush.Dispose()
        BackGroundBrush = New SolidBrush(Color.FromArgb(255 - A, R, G, B))

        clsOptions.Instance.PreviewHighlight(R, G, B, A)

        A = CType(A * 2.55, Byte)
        If HighlightBrush IsNot Nothing Then HighlightBrush.Dispose()
        HighlightBrush = New SolidBrush(Color.FromArgb(255 - A, R, G, B))

        If HighlightPen IsNot Nothing Then HighlightPen.Dispose()
        ' The highlight pen uses the same inverted alpha as the highlight brush, with round line
        ' joins.
        HighlightPen = New Pen(Color.FromArgb(255 - A, R, G, B), 0.5)
        HighlightPen.LineJoin = LineJoin.Round

    End Sub

    ''' <summary>
    ''' Returns True on success, and also returns True at once when the control is already disposed.
    ''' Any exception returns False and is not rethrown. The revision set is passed ByRef but only
    ''' its reference is stored.
    ''' </summary>
    Public Function ShowPreview(ByRef objRevisionsIn As clsECADRevisions, ByVal RevNo As Integer) As Boolean


        Try
            If Me.IsDisposed Then Return True
            RefreshPens()

            objRevisions = objRevisionsIn
            lRevNo = RevNo
            ' With a zero height nothing is zoomed or drawn; the revision set and number are still
            ' stored for later use.
            If Me.Height > 0 Then
                ZoomCentre(False)
                ZoomedToExtents = True
                BoardChanged = False
                PlatedHolesChanged = False
                NonPlatedHolesChanged = False
                ViasChanged = False
                TracesChanged = False
                PadsChanged = False
                FilledAreasChanged = False
                ComponentsChanged = False
                OutlinesChanged = False
                AnnotationsChanged = False

                ' Animation is used only for revision numbers above 1 and only when the
                ' EDMDAnimate option is set. Revision 1, or animation turned off, draws once with
                ' DrawPreview under a wait cursor.
                If RevNo > 1 And clsOptions.Instance.EDMDAnimate Then
                    Animate()
                Else
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                    DrawPreview(False)
                    System.Windows.Forms.Cursor.Current = Cursors.Default
                End If
            End If
            ShowPreview = True
        Catch ex As System.Exception
            ShowPreview = False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when GetFilterToolGraphics returns a Graphics object and False when it returns
    ''' Nothing. All three arguments are passed through unchanged.
    ''' </summary>
    Private Function DrawSelectionFilter(Optional ByVal opacity As Single = 1, Optional ByVal checkMousePosition As Boolean = False, Optional ByVal hasClicked As Boolean = False) As Boolean
        Return GetFilterToolGraphics(opacity, checkMousePosition, hasClicked) IsNot Nothing
    End Function

    ''' <summary>
    ''' True when the filter includes any of NPTH, PTH or Vias. For example, Components Or PTH gives
    ''' True, while Components alone gives False.
    ''' </summary>
    Private Function CheckBoundsFromSelectionType(selType As enSelectionFilter) As Boolean
        Return selType.HasFlag(enSelectionFilter.NPTH) Or selType.HasFlag(enSelectionFilter.PTH) Or selType.HasFlag(enSelectionFilter.Vias)
    End Function

    ''' <summary>
    ''' Gets the selected-layer graphics with GetSelectedGraphics(True), then draws every selected
    ''' instance into SelectedGraphics. Entries whose key is Nothing are skipped.
    ''' </summary>
    Private Sub DrawSelected()
        GetSelectedGraphics(True)
        Dim cpt As cwUDTDEF.clsBaseComponent
        For i As Integer = 0 To SelectedInstances.Count - 1
            If SelectedInstances.Keys(i) IsNot Nothing Then
                ' Annotation instances pass True and take the extrudeID from
                ' objRevisions.selectedItems at the same index i. This requires that list to line
                ' up entry by entry with the table's enumeration order. Other component types pass
                ' 0 and False.
                If SelectedInstances.Keys(i).parentComponent.Type = clsBaseComponent.ComponentType.Annotation Then
                    cpt = CType(SelectedInstances.Values(i), clsBaseComponent)
                    DrawBaseComponent2(cpt, 0, objRevisions.selectedItems(i).extrudeID, True, False,
                                       SelectedGraphics, CType(SelectedInstances.Keys(i), clsInstance))
                Else
                    cpt = CType(SelectedInstances.Values(i), clsBaseComponent)
                    DrawBaseComponent2(cpt, 0, 0, False, False,
                                       SelectedGraphics, CType(SelectedInstances.Keys(i), clsInstance))
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Only empties the table; the selected layer is not redrawn until DrawSelected runs again.
    ''' </summary>
    Public Sub ClearSelectedInstances()
        SelectedInstances.Clear()
    End Sub

End Class
