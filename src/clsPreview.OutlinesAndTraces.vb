' Rebuilds the preview control's off-screen layers: non-plated holes, board outlines with their
' keep-out and keep-in areas, vias and traces. Each layer gets its own bitmap, sized by the caller
' or by the control, and its own Graphics, which ScaleGraphics scales before any DrawBaseComponent
' call draws into it. Every layer method runs the same sequence: do nothing when its show flag is
' off; otherwise dispose the previous bitmap and Graphics, empty its path list, create and scale
' new ones, draw, and clear its Changed flag. With lRevNo below 2, only board 0 of the latest
' revision is drawn, without animation. Otherwise revisions 0 through lRevNo-2 are drawn, filtered
' by InstanceInRevisions, and only the last of those revisions may animate. The trace layer can
' also save a flattened copy of itself to a bitmap file for the side being viewed.
Option Strict Off
Option Explicit On

Imports cwEDMDUDT
Imports cwOPTDEF
Imports cwUDTDEF
Imports System.Drawing.Imaging

Partial Public Class clsPreview
	Inherits System.Windows.Forms.UserControl
	
	
#Region "Variables for Animation"
	'used in animation
#End Region
	
#Region "Variables for Bitmaps and Graphics"
	'
	'These variables hold the current bitmaps and graphics handles.
#End Region
	'
#Region "Abreviated Properties"
	'
	'
	'
#End Region
	'
#Region "Variables for Force Redraw"
#End Region
	
	
	''' <summary>
	''' Redraws the non-plated hole layer into a new BitmapWidth by BitmapHeight bitmap. When
	''' lShowNonPlatedHoles is False, nothing happens: the old bitmap, its Graphics and
	''' NonPlatedHolesChanged stay as they were until a call made while the layer is shown.
	''' </summary>
	Public Sub DrawNonPlatedHoles(ByVal BitmapWidth As Integer, ByVal BitmapHeight As Integer)

        If lShowNonPlatedHoles Then
            'free old bitmap and graphics (if they exist)
            If Not (NonPlatedHoleBitmap Is Nothing) Then
                ' Only the bitmap is tested for Nothing before the Graphics is disposed too. This
                ' depends on both always being created together further down, so they must be
                ' replaced as a pair.
                NonPlatedHoleBitmap.Dispose()
                NonPlatedHoleGraphics.Dispose()
                If Not (NonPlatedGraphicsPaths Is Nothing) Then
                    ' The path list is emptied, not replaced, and only when an old bitmap existed.
                    ' A list that is Nothing stays Nothing.
                    NonPlatedGraphicsPaths.Clear()
                End If
            End If
            'create new bitmap and graphics
            NonPlatedHoleBitmap = New System.Drawing.Bitmap(BitmapWidth, BitmapHeight)
            ' The Graphics is bound to the new bitmap, so anything drawn through
            ' NonPlatedHoleGraphics lands in NonPlatedHoleBitmap. It is scaled before the first
            ' item is drawn so that every item uses the same transform.
            NonPlatedHoleGraphics = System.Drawing.Graphics.FromImage(NonPlatedHoleBitmap)
            'scale the graphics
            ScaleGraphics(NonPlatedHoleGraphics, False)
            'Draw each item on screen.
            Dim i As Integer
            ' With lRevNo below 2 (for example 0 or 1), only board 0 of objRevisions.latest is
            ' drawn, and the animate argument, the fifth one, is always False.
            If lRevNo < 2 Then
                ' The stored count bounds the loop, so a count of 0 gives the empty range 0 To -1
                ' and draws nothing.
                For i = 0 To (objRevisions.latest.objECAD.Boards(0).nNonPlatedHoles - 1)
                    DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).NonPlatedHoles(i), 0, 0, False, False, NonPlatedHoleGraphics)
                Next
            Else
                Dim ln As Integer
                ' Revisions 0 through lRevNo-2 are visited in order. For example, lRevNo = 4
                ' visits ln = 0, 1 and 2, and items from later revisions are painted over earlier
                ' ones on the same bitmap.
                For ln = 0 To lRevNo - 2
                    ' Inside this block, .objECAD is revision ln's data, not the latest
                    ' revision's.
                    With objRevisions.Revisions(ln)
                        ' Declared inside the loop but assigned on both paths before
                        ' DrawBaseComponent reads it, so no value carries over from one hole to
                        ' the next.
                        Dim animateNonPlatedHoles As Boolean
                        For i = 0 To (.objECAD.Boards(0).nNonPlatedHoles - 1)
                            ' Hole i of revision ln is checked against revisions ln+1 through
                            ' lRevNo-2 and drawn only when InstanceInRevisions returns False. With
                            ' lRevNo = 4 and ln = 0 the range is 1 to 2; for the last revision, ln
                            ' = 2, the start (3) is already past the end (2).
                            If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.Hole, ln + 1, lRevNo - 2) Then
                                ' Only items from the last visited revision follow the EDMDAnimate
                                ' option. Items from earlier revisions are always drawn without
                                ' animation.
                                If ln = (lRevNo - 2) Then
                                    animateNonPlatedHoles = clsOptions.Instance.EDMDAnimate
                                Else
                                    animateNonPlatedHoles = False
                                End If
                                DrawBaseComponent(.objECAD.Boards(0).NonPlatedHoles(i), 0, 0, False, animateNonPlatedHoles, NonPlatedHoleGraphics)
                            End If
                        Next
                    End With
                Next
            End If
            ' Cleared only inside the show branch, after the whole layer has been redrawn.
            NonPlatedHolesChanged = False
        End If

    End Sub
	
	''' <summary>
	''' Rebuilds the outline layer at the control's current Width and Height.
	''' </summary>
	Public Sub DrawOutlines()
        DrawOutlines(Me.Width, Me.Height)

    End Sub
	
	''' <summary>
	''' Draws twelve categories of board-0 shapes into the single OutlinesBitmap: each keep-out and
	''' keep-in list, component groups and other outlines. Each category repeats the latest-revision
	''' or revision-range logic used for non-plated holes, with its own ComponentType. Categories
	''' are drawn in source order, so later ones paint over earlier ones.
	''' </summary>
	Public Sub DrawOutlines(ByVal BitmapWidth As Integer, ByVal BitmapHeight As Integer)

        ' Shared by all twelve categories. It is reassigned before every DrawBaseComponent call in
        ' the revision branches, so a True from one category never carries into the next.
        Dim animateOutlines As Boolean

        ' When lShowOutlines is False, OutlinesBitmap, OutlinesGraphics and OutlinesChanged are
        ' all left untouched.
        If lShowOutlines Then
            'free old bitmap and graphics (if they exist)
            If Not (OutlinesBitmap Is Nothing) Then
                ' Disposed as a pair for the same reason as the hole layer: only the bitmap's
                ' presence is checked.
                OutlinesBitmap.Dispose()
                OutlinesGraphics.Dispose()
                If Not (OutlinesGraphicsPaths Is Nothing) Then
                    OutlinesGraphicsPaths.Clear()
                End If
            End If
            'create new bitmap and graphics
            OutlinesBitmap = New System.Drawing.Bitmap(BitmapWidth, BitmapHeight)
            ' Every category below draws through this one Graphics, so all twelve share a single
            ' scaling.
            OutlinesGraphics = System.Drawing.Graphics.FromImage(OutlinesBitmap)
            'scale the graphics
            ScaleGraphics(OutlinesGraphics, False)
            'Draw each item on screen.
            Dim i As Integer
            Dim ln As Integer
            ' Component keep-outs are drawn first, so they end up beneath every later category.
            If lRevNo < 2 Then
                For i = 0 To (objRevisions.latest.objECAD.Boards(0).nCompKeepOuts - 1)
                    DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).CompKeepOuts(i), 0, 0, False, False, OutlinesGraphics)
                Next
            Else
                For ln = 0 To lRevNo - 2
                    With objRevisions.Revisions(ln)
                        For i = 0 To (.objECAD.Boards(0).nCompKeepOuts - 1)
                            ' The ComponentType passed here must match the list being walked
                            ' (compkeepout for CompKeepOuts), because index i only identifies an
                            ' item within that list.
                            If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.compkeepout, ln + 1, lRevNo - 2) Then
                                If ln = (lRevNo - 2) Then
                                    animateOutlines = clsOptions.Instance.EDMDAnimate
                                Else
                                    animateOutlines = False
                                End If
                                DrawBaseComponent(.objECAD.Boards(0).CompKeepOuts(i), 0, 0, False, animateOutlines, OutlinesGraphics)
                            End If
                        Next
                    End With
                Next
            End If
            ' Route keep-outs. Each following block changes only three things: the count field,
            ' the list read in both branches, and the ComponentType.
            If lRevNo < 2 Then
                For i = 0 To (objRevisions.latest.objECAD.Boards(0).nRouteKeepOuts - 1)
                    DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).RouteKeepOuts(i), 0, 0, False, False, OutlinesGraphics)
                Next
            Else
                For ln = 0 To lRevNo - 2
                    With objRevisions.Revisions(ln)
                        For i = 0 To (.objECAD.Boards(0).nRouteKeepOuts - 1)
                            If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.routekeepout, ln + 1, lRevNo - 2) Then
                                If ln = (lRevNo - 2) Then
                                    animateOutlines = clsOptions.Instance.EDMDAnimate
                                Else
                                    animateOutlines = False
                                End If
                                DrawBaseComponent(.objECAD.Boards(0).RouteKeepOuts(i), 0, 0, False, animateOutlines, OutlinesGraphics)
                            End If
                        Next
                    End With
                Next
            End If
            If lRevNo < 2 Then
                For i = 0 To (objRevisions.latest.objECAD.Boards(0).nViaKeepOuts - 1)
                    DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).ViaKeepOuts(i), 0, 0, False, False, OutlinesGraphics)
                Next
            Else
                For ln = 0 To lRevNo - 2
                    With objRevisions.Revisions(ln)
                        For i = 0 To (.objECAD.Boards(0).nViaKeepOuts - 1)
                            If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.viakeepout, ln + 1, lRevNo - 2) Then
                                If ln = (lRevNo - 2) Then
                                    animateOutlines = clsOptions.Instance.EDMDAnimate
                                Else
                                    animateOutlines = False
                                End If
                                DrawBaseComponent(.objECAD.Boards(0).ViaKeepOuts(i), 0, 0, False, animateOutlines, OutlinesGraphics)
                            End If
                        Next
                    End With
                Next
            End If
            ' Trace keep-outs use tracekeepout as their type, which is a different value from the
            ' trace type used by the trace layer.
            If lRevNo < 2 Then
                For i = 0 To (objRevisions.latest.objECAD.Boards(0).nTraceKeepOuts - 1)
                    DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).TraceKeepOuts(i), 0, 0, False, False, OutlinesGraphics)
                Next
            Else
                For ln = 0 To lRevNo - 2
                    With objRevisions.Revisions(ln)
                        For i = 0 To (.objECAD.Boards(0).nTraceKeepOuts - 1)
                            If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.tracekeepout, ln + 1, lRevNo - 2) Then
                                If ln = (lRevNo - 2) Then
                                    animateOutlines = clsOptions.Instance.EDMDAnimate
                                Else
                                    animateOutlines = False
                                End If
                                DrawBaseComponent(.objECAD.Boards(0).TraceKeepOuts(i), 0, 0, False, animateOutlines, OutlinesGraphics)
                            End If
                        Next
                    End With
                Next
            End If
            ' The count nTestPKeepOuts and the list TestPKeepOuts pair with
            ' ComponentType.testpointkeepout.
            If lRevNo < 2 Then
                For i = 0 To (objRevisions.latest.objECAD.Boards(0).nTestPKeepOuts - 1)
                    DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).TestPKeepOuts(i), 0, 0, False, False, OutlinesGraphics)
                Next
            Else
                For ln = 0 To lRevNo - 2
                    With objRevisions.Revisions(ln)
                        For i = 0 To (.objECAD.Boards(0).nTestPKeepOuts - 1)
                            If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.testpointkeepout, ln + 1, lRevNo - 2) Then
                                If ln = (lRevNo - 2) Then
                                    animateOutlines = clsOptions.Instance.EDMDAnimate
                                Else
                                    animateOutlines = False
                                End If
                                DrawBaseComponent(.objECAD.Boards(0).TestPKeepOuts(i), 0, 0, False, animateOutlines, OutlinesGraphics)
                            End If
                        Next
                    End With
                Next
            End If
            If lRevNo < 2 Then
                For i = 0 To (objRevisions.latest.objECAD.Boards(0).nSilkKeepOuts - 1)
                    DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).SilkKeepOuts(i), 0, 0, False, False, OutlinesGraphics)
                Next
            Else
                For ln = 0 To lRevNo - 2
                    With objRevisions.Revisions(ln)
                        For i = 0 To (.objECAD.Boards(0).nSilkKeepOuts - 1)
                            If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.silkscreenkeepout, ln + 1, lRevNo - 2) Then
                                If ln = (lRevNo - 2) Then
                                    animateOutlines = clsOptions.Instance.EDMDAnimate
                                Else
                                    animateOutlines = False
                                End If
                                DrawBaseComponent(.objECAD.Boards(0).SilkKeepOuts(i), 0, 0, False, animateOutlines, OutlinesGraphics)
                            End If
                        Next
                    End With
                Next
            End If
            If lRevNo < 2 Then
                For i = 0 To (objRevisions.latest.objECAD.Boards(0).nHoleKeepOuts - 1)
                    DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).HoleKeepOuts(i), 0, 0, False, False, OutlinesGraphics)
                Next
            Else
                For ln = 0 To lRevNo - 2
                    With objRevisions.Revisions(ln)
                        For i = 0 To (.objECAD.Boards(0).nHoleKeepOuts - 1)
                            If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.holekeepout, ln + 1, lRevNo - 2) Then
                                If ln = (lRevNo - 2) Then
                                    animateOutlines = clsOptions.Instance.EDMDAnimate
                                Else
                                    animateOutlines = False
                                End If
                                DrawBaseComponent(.objECAD.Boards(0).HoleKeepOuts(i), 0, 0, False, animateOutlines, OutlinesGraphics)
                            End If
                        Next
                    End With
                Next
            End If
            If lRevNo < 2 Then
                For i = 0 To (objRevisions.latest.objECAD.Boards(0).nSoldermaskKeepOuts - 1)
                    DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).SoldermaskKeepOuts(i), 0, 0, False, False, OutlinesGraphics)
                Next
            Else
                For ln = 0 To lRevNo - 2
                    With objRevisions.Revisions(ln)
                        For i = 0 To (.objECAD.Boards(0).nSoldermaskKeepOuts - 1)
                            If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.soldermaskkeepout, ln + 1, lRevNo - 2) Then
                                If ln = (lRevNo - 2) Then
                                    animateOutlines = clsOptions.Instance.EDMDAnimate
                                Else
                                    animateOutlines = False
                                End If
                                DrawBaseComponent(.objECAD.Boards(0).SoldermaskKeepOuts(i), 0, 0, False, animateOutlines, OutlinesGraphics)
                            End If
                        Next
                    End With
                Next
            End If
            ' Keep-in areas follow all the keep-out lists, so they are drawn over them wherever
            ' the shapes overlap.
            If lRevNo < 2 Then
                For i = 0 To (objRevisions.latest.objECAD.Boards(0).nRouteKeepIns - 1)
                    DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).RouteKeepIns(i), 0, 0, False, False, OutlinesGraphics)
                Next
            Else
                For ln = 0 To lRevNo - 2
                    With objRevisions.Revisions(ln)
                        For i = 0 To (.objECAD.Boards(0).nRouteKeepIns - 1)
                            If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.routekeepin, ln + 1, lRevNo - 2) Then
                                If ln = (lRevNo - 2) Then
                                    animateOutlines = clsOptions.Instance.EDMDAnimate
                                Else
                                    animateOutlines = False
                                End If
                                DrawBaseComponent(.objECAD.Boards(0).RouteKeepIns(i), 0, 0, False, animateOutlines, OutlinesGraphics)
                            End If
                        Next
                    End With
                Next
            End If
            If lRevNo < 2 Then
                For i = 0 To (objRevisions.latest.objECAD.Boards(0).nCompKeepIns - 1)
                    DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).CompKeepIns(i), 0, 0, False, False, OutlinesGraphics)
                Next
            Else
                For ln = 0 To lRevNo - 2
                    With objRevisions.Revisions(ln)
                        For i = 0 To (.objECAD.Boards(0).nCompKeepIns - 1)
                            If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.compkeepin, ln + 1, lRevNo - 2) Then
                                If ln = (lRevNo - 2) Then
                                    animateOutlines = clsOptions.Instance.EDMDAnimate
                                Else
                                    animateOutlines = False
                                End If
                                DrawBaseComponent(.objECAD.Boards(0).CompKeepIns(i), 0, 0, False, animateOutlines, OutlinesGraphics)
                            End If
                        Next
                    End With
                Next
            End If
            ' Component groups are filtered with ComponentType.compgroup, like any other outline
            ' category.
            If lRevNo < 2 Then
                For i = 0 To (objRevisions.latest.objECAD.Boards(0).nCompGroups - 1)
                    DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).CompGroups(i), 0, 0, False, False, OutlinesGraphics)
                Next
            Else
                For ln = 0 To lRevNo - 2
                    With objRevisions.Revisions(ln)
                        For i = 0 To (.objECAD.Boards(0).nCompGroups - 1)
                            If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.compgroup, ln + 1, lRevNo - 2) Then
                                If ln = (lRevNo - 2) Then
                                    animateOutlines = clsOptions.Instance.EDMDAnimate
                                Else
                                    animateOutlines = False
                                End If
                                DrawBaseComponent(.objECAD.Boards(0).CompGroups(i), 0, 0, False, animateOutlines, OutlinesGraphics)
                            End If
                        Next
                    End With
                Next
            End If
            ' Other outlines are drawn last and so appear on top. A category added after this
            ' block must keep its count, its list in both branches and its ComponentType
            ' consistent with one another.
            If lRevNo < 2 Then
                For i = 0 To (objRevisions.latest.objECAD.Boards(0).nOtherOutlines - 1)
                    DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).OtherOutlines(i), 0, 0, False, False, OutlinesGraphics)
                Next
            Else
                For ln = 0 To lRevNo - 2
                    With objRevisions.Revisions(ln)
                        For i = 0 To (.objECAD.Boards(0).nOtherOutlines - 1)
                            If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.otheroutline, ln + 1, lRevNo - 2) Then
                                If ln = (lRevNo - 2) Then
                                    animateOutlines = clsOptions.Instance.EDMDAnimate
                                Else
                                    animateOutlines = False
                                End If
                                DrawBaseComponent(.objECAD.Boards(0).OtherOutlines(i), 0, 0, False, animateOutlines, OutlinesGraphics)
                            End If
                        Next
                    End With
                Next
            End If
            ' Reset only here, after all twelve categories have been drawn.
            OutlinesChanged = False
        End If

    End Sub
	
	''' <summary>
	''' Rebuilds the via layer at the control's current Width and Height.
	''' </summary>
	Public Sub DrawVias()
		DrawVias(Me.Width, Me.Height)
	End Sub
	
	''' <summary>
	''' Follows the same life cycle as the other layers, for board-0 vias checked with
	''' ComponentType.via.
	''' </summary>
	Public Sub DrawVias(ByVal BitmapWidth As Integer, ByVal BitmapHeight As Integer)
		'
		If lShowVias Then
			'free old bitmap and graphics (if they exist)
			If Not (ViasBitmap Is Nothing) Then
				ViasBitmap.Dispose()
				ViasGraphics.Dispose()
				If Not (ViasGraphicsPaths Is Nothing) Then
					ViasGraphicsPaths.Clear()
				End If
			End If
			'create new bitmap and graphics
			ViasBitmap = New System.Drawing.Bitmap(BitmapWidth, BitmapHeight)
			ViasGraphics = System.Drawing.Graphics.FromImage(ViasBitmap)
			'scale the graphics
			ScaleGraphics(ViasGraphics, False)
			'Draw each item on screen.
			Dim i As Integer
			' A single-revision preview draws the latest revision's vias without animation.
			If lRevNo < 2 Then
				For i = 0 To (objRevisions.latest.objECAD.Boards(0).nVias - 1)
					DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).Vias(i), 0, 0, False, False, ViasGraphics)
				Next
			Else
				Dim ln As Integer
				' With lRevNo = 2 only revision 0 is visited. Since it is also the last revision
				' in the range, its vias may animate.
				For ln = 0 To lRevNo - 2
					With objRevisions.Revisions(ln)
						Dim animateVias As Boolean
						For i = 0 To (.objECAD.Boards(0).nVias - 1)
							' A via is drawn only when InstanceInRevisions returns False for the
							' range ln+1 through lRevNo-2.
							If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.via, ln + 1, lRevNo - 2) Then
								If ln = (lRevNo - 2) Then
									animateVias = clsOptions.Instance.EDMDAnimate
								Else
									animateVias = False
								End If
								DrawBaseComponent(.objECAD.Boards(0).Vias(i), 0, 0, False, animateVias, ViasGraphics)
							End If
						Next
					End With
				Next
			End If

			' Reset only when the layer was actually rebuilt.
			ViasChanged = False
		End If

	End Sub
	
	''' <summary>
	''' Rebuilds the trace layer at the control's current Width and Height.
	''' </summary>
	Public Sub DrawTraces()
		DrawTraces(Me.Width, Me.Height)
	End Sub
	
	''' <summary>
	''' Redraws the trace layer. In the single-revision branch only, it may also write a flattened
	''' copy of the layer to topTracesBMP or bottomTracesBMP.
	''' </summary>
	Public Sub DrawTraces(ByVal BitmapWidth As Integer, ByVal BitmapHeight As Integer)
		'
		Dim i As Integer
		
		' When lShowTraces is False, no drawing happens and no image file is written.
		If lShowTraces Then
			'free old bitmap and graphics (if they exist)
			If Not (TracesBitmap Is Nothing) Then
				TracesBitmap.Dispose()
				TracesGraphics.Dispose()
				If Not (TracesGraphicsPaths Is Nothing) Then
					TracesGraphicsPaths.Clear()
				End If
			End If
			'create new bitmap and graphics
			TracesBitmap = New System.Drawing.Bitmap(BitmapWidth, BitmapHeight)
			TracesGraphics = System.Drawing.Graphics.FromImage(TracesBitmap)
			'scale the graphics

			ScaleGraphics(TracesGraphics, False)
			'Draw each item on screen.
			If lRevNo < 2 Then
				' Traces are drawn before the flattening below, because that step copies whatever
				' TracesBitmap holds at that moment.
				For i = 0 To (objRevisions.latest.objECAD.Boards(0).nTraces - 1)
					DrawBaseComponent(objRevisions.latest.objECAD.Boards(0).Traces(i), 0, 0, False, False, TracesGraphics)
				Next

                'Create board background image for the Registration Marks
                If Not IsNothing(topTracesBMP) Or Not IsNothing(bottomTracesBMP) Then
                    'Top Image
                    If topTracesBMP <> "" Then
                        If TopView Then
                            ' The file is written only when it does not exist yet, so an existing
                            ' file is never refreshed here, even after the traces or the board
                            ' colour change.
                            If Not FileIO.FileSystem.FileExists(topTracesBMP) Then
                                'ONLY DRAW IMAGE IF FILE IS NOT AVAILABLE
                                Dim Red As Byte
                                Dim Green As Byte
                                Dim Blue As Byte
                                Dim Alpha As Byte
                                ' BoardColour supplies the four channels from the options.
                                ' FromArgb then takes alpha first, followed by red, green and
                                ' blue.
                                clsOptions.Instance.BoardColour(Red, Green, Blue, Alpha)
                                Dim BrdColor As System.Drawing.Color
                                BrdColor = System.Drawing.Color.FromArgb(Alpha, Red, Green, Blue)

                                ' The copy is made from TracesBitmap, so the live layer stays
                                ' untouched; the copy is disposed when the Using block ends,
                                ' including after Save.
                                Using flattenedImage As New Bitmap(TracesBitmap)
                                    ' Every pixel is read with GetPixel and may be written with
                                    ' SetPixel, so the cost grows with the bitmap's area; an 800
                                    ' by 600 layer means 480,000 reads.
                                    For x As Integer = 0 To flattenedImage.Width - 1
                                        For y As Integer = 0 To flattenedImage.Height - 1
                                            Dim pixelColor As Color
                                            pixelColor = flattenedImage.GetPixel(x, y)
                                            ' A new Bitmap starts as transparent black, so every
                                            ' pixel the traces left uncovered has R, G and B all 0
                                            ' and becomes the board colour. Traces drawn in pure
                                            ' black are replaced as well, since alpha is not
                                            ' tested.
                                            If pixelColor.R = 0 And pixelColor.G = 0 And pixelColor.B = 0 Then
                                                flattenedImage.SetPixel(x, y, BrdColor)
                                            End If
                                        Next
                                    Next
                                    ' The file is saved in BMP format whatever extension the path
                                    ' has. An exception from Save leaves the method before
                                    ' TracesChanged is reset, so the layer stays marked as
                                    ' changed.
                                    flattenedImage.Save(topTracesBMP, System.Drawing.Imaging.ImageFormat.Bmp)
                                End Using
                            End If
                        End If
                    End If
                    'Bottom Image
                    If bottomTracesBMP <> "" Then
                        ' Runs only while the bottom side is shown, and the top block needs
                        ' TopView True, so one call writes at most one of the two files.
                        If TopView = False Then
                            If Not FileIO.FileSystem.FileExists(bottomTracesBMP) Then
                                'ONLY DRAW IMAGE IF FILE IS NOT AVAILABLE
                                Dim Red As Byte
                                Dim Green As Byte
                                Dim Blue As Byte
                                Dim Alpha As Byte
                                ' Same colour and flattening as the top image, applied only while
                                ' the bottom view is shown.
                                clsOptions.Instance.BoardColour(Red, Green, Blue, Alpha)
                                Dim BrdColor As System.Drawing.Color
                                BrdColor = System.Drawing.Color.FromArgb(Alpha, Red, Green, Blue)

                                ' This copy is also taken from TracesBitmap, which here holds the
                                ' traces drawn for the bottom view.
                                Using flattenedImage As New Bitmap(TracesBitmap)
                                    For x As Integer = 0 To flattenedImage.Width - 1
                                        For y As Integer = 0 To flattenedImage.Height - 1
                                            Dim pixelColor As Color
                                            pixelColor = flattenedImage.GetPixel(x, y)
                                            If pixelColor.R = 0 And pixelColor.G = 0 And pixelColor.B = 0 Then
                                                flattenedImage.SetPixel(x, y, BrdColor)
                                            End If
                                        Next
                                    Next
                                    ' Saved to the bottom path in BMP format and skipped on later
                                    ' calls once the file exists.
                                    flattenedImage.Save(bottomTracesBMP, System.Drawing.Imaging.ImageFormat.Bmp)
                                End Using
                            End If
                        End If
                    End If
                End If
            Else
                Dim ln As Integer
				' The revision branch never writes the image files; only the single-revision
				' branch above can create them.
				For ln = 0 To lRevNo - 2
					With objRevisions.Revisions(ln)
						Dim animateTraces As Boolean
						For i = 0 To (.objECAD.Boards(0).nTraces - 1)
							' Traces are filtered with ComponentType.trace over revisions ln+1
							' through lRevNo-2, as the other layers are.
							If Not objRevisions.InstanceInRevisions(ln, i, 0, clsBaseComponent.ComponentType.trace, ln + 1, lRevNo - 2) Then
								If ln = (lRevNo - 2) Then
									' Only traces from revision lRevNo-2, the last one visited,
									' can animate, and only when EDMDAnimate is set.
									animateTraces = clsOptions.Instance.EDMDAnimate
								Else
									animateTraces = False
								End If
								DrawBaseComponent(.objECAD.Boards(0).Traces(i), 0, 0, False, animateTraces, TracesGraphics)
							End If
						Next
					End With
				Next
			End If

			' Reset after drawing and any file output have completed without an exception.
			TracesChanged = False
		End If

	End Sub
	
	''' <summary>
	''' Calls the sized overload with the control's current Width and Height.
	''' </summary>
	Public Sub DrawPads()
		DrawPads(Me.Width, Me.Height)
	End Sub
	
End Class
