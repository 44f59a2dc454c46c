Option Explicit On

Namespace cwUDTDEF

    ''' <summary>One layer of the stack.</summary>
    Public Class clsLayer
        ''' <summary>
        ''' New layers are visible. nVisibleLayers counts only layers whose flag is still True.
        ''' </summary>
        Public visible As Boolean = True
        Public zMin As Double
        Public zMax As Double
    End Class

    ''' <summary>The data of one revision: its boards and the layer stack, bottom (0) to top.</summary>
    Public Class clsECAD
        ''' <summary>
        ''' Both arrays start empty rather than Nothing, so nBoards and nLayers give 0 on a new
        ''' object.
        ''' </summary>
        Public Boards() As clsBoard = {}
        Public Layers() As clsLayer = {}

        Public ReadOnly Property nBoards As Integer
            Get
                Return Boards.Length
            End Get
        End Property

        Public ReadOnly Property nLayers As Integer
            Get
                Return Layers.Length
            End Get
        End Property

        Public ReadOnly Property nVisibleLayers As Integer
            Get
                ' LINQ counts the layers whose visible flag is set. For example, three layers with
                ' the middle one hidden give 2.
                Return Layers.Count(Function(l) l.visible)
            End Get
        End Property

        ''' <summary>
        ''' j is zero-based, with 0 being the bottom layer. A j outside 0 .. nLayers - 1 throws
        ''' IndexOutOfRangeException, as it does in LayerZmax.
        ''' </summary>
        Public Function LayerZmin(ByVal j As Integer) As Double
            Return Layers(j).zMin
        End Function

        Public Function LayerZmax(ByVal j As Integer) As Double
            Return Layers(j).zMax
        End Function

        ''' <summary>The array that a type names: Boards for BOARD, else that array of Boards(0).</summary>
        Friend Function Items(ByVal type As clsBaseComponent.ComponentType) As Object()
            ' BOARD (1) returns Boards itself, a clsBoard array. Array covariance lets it pass as
            ' Object() and, in GetInstance, as clsBaseComponent().
            If type = clsBaseComponent.ComponentType.BOARD Then Return Boards
            ' With no boards, every other type gives Nothing, so callers must test for it.
            ' InstanceInRevisions does this by skipping that revision.
            If nBoards = 0 Then Return Nothing
            ' Only the first board is consulted, so arrays of any later boards are never reached
            ' through this method.
            Return Boards(0).Items(type)
        End Function
    End Class

    ''' <summary>A board: Shape is its outline and Height its thickness.</summary>
    Public Class clsBoard
        Inherits clsBaseComponent

        ''' <summary>
        ''' Every array starts empty rather than Nothing, so each count property gives 0 on a new
        ''' board and Items never returns Nothing for a known type.
        ''' </summary>
        Public Components() As clsComponent = {}
        Public PlatedHoles() As clsBaseComponent = {}
        Public NonPlatedHoles() As clsBaseComponent = {}
        Public Vias() As clsBaseComponent = {}
        Public Traces() As clsBaseComponent = {}
        Public Pads() As clsBaseComponent = {}
        Public FilledAreas() As clsBaseComponent = {}
        ''' <summary>
        ''' clsNote does not derive from clsBaseComponent. The Notes array that Items returns
        ''' therefore cannot be converted to clsBaseComponent(), and clsSelectedItem's node types
        ''' include no note.
        ''' </summary>
        Public Notes() As clsNote = {}
        ''' <summary>
        ''' The keep-out arrays are typed clsKeepout, and array covariance lets Items hand them out
        ''' as Object() or clsBaseComponent().
        ''' </summary>
        Public CompKeepOuts() As clsKeepout = {}
        Public RouteKeepOuts() As clsKeepout = {}
        Public ViaKeepOuts() As clsKeepout = {}
        Public TraceKeepOuts() As clsKeepout = {}
        Public TestPKeepOuts() As clsKeepout = {}
        Public SilkKeepOuts() As clsKeepout = {}
        Public HoleKeepOuts() As clsKeepout = {}
        Public SoldermaskKeepOuts() As clsKeepout = {}
        Public CompKeepIns() As clsKeepout = {}
        Public RouteKeepIns() As clsKeepout = {}
        Public CompGroups() As clsKeepout = {}
        Public OtherOutlines() As clsKeepout = {}

        Public ReadOnly Property nComponents As Integer
            Get
                Return Components.Length
            End Get
        End Property

        Public ReadOnly Property nPlatedHoles As Integer
            Get
                Return PlatedHoles.Length
            End Get
        End Property

        Public ReadOnly Property nNonPlatedHoles As Integer
            Get
                Return NonPlatedHoles.Length
            End Get
        End Property

        Public ReadOnly Property nVias As Integer
            Get
                Return Vias.Length
            End Get
        End Property

        Public ReadOnly Property nTraces As Integer
            Get
                Return Traces.Length
            End Get
        End Property

        Public ReadOnly Property nPads As Integer
            Get
                Return Pads.Length
            End Get
        End Property

        Public ReadOnly Property nFilledAreas As Integer
            Get
                Return FilledAreas.Length
            End Get
        End Property

        Public ReadOnly Property nNotes As Integer
            Get
                Return Notes.Length
            End Get
        End Property

        Public ReadOnly Property nCompKeepOuts As Integer
            Get
                Return CompKeepOuts.Length
            End Get
        End Property

        Public ReadOnly Property nRouteKeepOuts As Integer
            Get
                Return RouteKeepOuts.Length
            End Get
        End Property

        Public ReadOnly Property nViaKeepOuts As Integer
            Get
                Return ViaKeepOuts.Length
            End Get
        End Property

        Public ReadOnly Property nTraceKeepOuts As Integer
            Get
                Return TraceKeepOuts.Length
            End Get
        End Property

        Public ReadOnly Property nTestPKeepOuts As Integer
            Get
                Return TestPKeepOuts.Length
            End Get
        End Property

        Public ReadOnly Property nSilkKeepOuts As Integer
            Get
                Return SilkKeepOuts.Length
            End Get
        End Property

        Public ReadOnly Property nHoleKeepOuts As Integer
            Get
                Return HoleKeepOuts.Length
            End Get
        End Property

        Public ReadOnly Property nSoldermaskKeepOuts As Integer
            Get
                Return SoldermaskKeepOuts.Length
            End Get
        End Property

        Public ReadOnly Property nCompKeepIns As Integer
            Get
                Return CompKeepIns.Length
            End Get
        End Property

        Public ReadOnly Property nRouteKeepIns As Integer
            Get
                Return RouteKeepIns.Length
            End Get
        End Property

        Public ReadOnly Property nCompGroups As Integer
            Get
                Return CompGroups.Length
            End Get
        End Property

        Public ReadOnly Property nOtherOutlines As Integer
            Get
                Return OtherOutlines.Length
            End Get
        End Property

        ''' <summary>All keep-outs, keep-ins, groups and other outlines.</summary>
        Public ReadOnly Property nKeepouts As Integer
            Get
                ' This sums all twelve keep-out style arrays but no components, holes, vias,
                ' traces, pads, filled areas or notes. For example, 2 component keep-outs and 1
                ' route keep-in give 3.
                Return nCompKeepOuts + nRouteKeepOuts + nViaKeepOuts + nTraceKeepOuts + nTestPKeepOuts + nSilkKeepOuts +
                       nHoleKeepOuts + nSoldermaskKeepOuts + nCompKeepIns + nRouteKeepIns + nCompGroups + nOtherOutlines
            End Get
        End Property

        ''' <summary>The lowest z of the board's outline.</summary>
        Public ReadOnly Property BoardZMin As Double
            Get
                ' An outline with no extrusions reports 0 rather than letting Min throw on an
                ' empty sequence.
                If Shape.nExtrusions = 0 Then Return 0
                ' The result is the smallest zMin over all extrusions of the outline, so a board
                ' whose extrusions start at -0.2 and 0 gives -0.2.
                Return Shape.Extrusions.Min(Function(e) e.zMin)
            End Get
        End Property

        ''' <summary>
        ''' Zero-based indexes of the component instance with the reference designator; found is
        ''' False and both indexes -1 when there is none.
        ''' </summary>
        Public Sub GetInstanceByRefDes(ByVal refDes As String, ByRef cpt As Integer, ByRef inst As Integer, ByRef found As Boolean)
            ' The search runs through components in array order, then through each one's
            ' instances, and the first match wins. A later duplicate RefDes is never returned.
            For c As Integer = 0 To nComponents - 1
                For i As Integer = 0 To Components(c).nInstances - 1
                    If Components(c).Instances(i).RefDes = refDes Then
                        cpt = c
                        inst = i
                        found = True
                        Return
                    End If
                Next
            Next
            ' When nothing matches, both indexes are -1, so callers must test found before
            ' indexing Components.
            cpt = -1
            inst = -1
            found = False
        End Sub

        ''' <summary>
        ''' The Select Case compares numbers, so any name sharing a value picks the same array:
        ''' ecadtTrace (8) returns Traces and ecadtPad (10) returns Pads. BOARD and values with no
        ''' case, such as Annotation, give Nothing.
        ''' </summary>
        Friend Function Items(ByVal type As ComponentType) As Object()
            Select Case type
                Case ComponentType.COMPONENT : Return Components
                Case ComponentType.PLATEDHOLE : Return PlatedHoles
                Case ComponentType.Hole : Return NonPlatedHoles
                Case ComponentType.via : Return Vias
                Case ComponentType.trace : Return Traces
                Case ComponentType.Pad : Return Pads
                Case ComponentType.FilledArea : Return FilledAreas
                Case ComponentType.Note : Return Notes
                Case ComponentType.compkeepout : Return CompKeepOuts
                Case ComponentType.routekeepout : Return RouteKeepOuts
                Case ComponentType.viakeepout : Return ViaKeepOuts
                Case ComponentType.tracekeepout : Return TraceKeepOuts
                Case ComponentType.testpointkeepout : Return TestPKeepOuts
                Case ComponentType.silkscreenkeepout : Return SilkKeepOuts
                Case ComponentType.holekeepout : Return HoleKeepOuts
                Case ComponentType.soldermaskkeepout : Return SoldermaskKeepOuts
                Case ComponentType.compkeepin : Return CompKeepIns
                Case ComponentType.routekeepin : Return RouteKeepIns
                Case ComponentType.compgroup : Return CompGroups
                Case ComponentType.otheroutline : Return OtherOutlines
            End Select
            Return Nothing
        End Function
    End Class

    Public Class clsRevision
        Public objECAD As clsECAD
    End Class

    ''' <summary>
    ''' The data handed to the preview: the newest revision and the older ones, and the items
    ''' selected in the host.
    ''' </summary>
    Public Class clsECADRevisions
        Public latest As clsRevision
        ''' <summary>Older revisions, oldest first. Revision ID n (n >= 2) is Revisions(n - 2).</summary>
        Public Revisions As New List(Of clsRevision)
        Public ECADFilePath As String = ""
        Public selectedItems As New List(Of clsSelectedItem)

        ''' <summary>The newest data.</summary>
        Public ReadOnly Property objECAD As clsECAD
            Get
                ' latest must be set before this is read, or the access throws
                ' NullReferenceException.
                Return latest.objECAD
            End Get
        End Property

        Public ReadOnly Property nRevisions As Integer
            Get
                Return Revisions.Count
            End Get
        End Property

        Public ReadOnly Property nSelectedItems As Integer
            Get
                Return selectedItems.Count
            End Get
        End Property

        Public Sub ClearSelectedItems()
            selectedItems.Clear()
        End Sub

        Public Sub AddSelectedItem(ByVal revisionID As Integer, ByVal nodeType As String, ByVal cptID As Integer, ByVal instID As Integer, ByVal extrudeID As Integer)
            ' Items are stored as given, with no check of the ids or of duplicates.
            ' nSelectedItemsOfType counts a repeated entry more than once.
            selectedItems.Add(New clsSelectedItem With {.revisionID = revisionID, .nodeType = nodeType, .cptID = cptID, .instID = instID, .extrudeID = extrudeID})
        End Sub

        Public Function nSelectedItemsOfType(ByVal nodeType As String) As Integer
            ' Only entries whose nodeType equals the argument under the = string comparison are
            ' counted.
            Return selectedItems.Where(Function(s) s.nodeType = nodeType).Count
        End Function

        ''' <summary>
        ''' True when instance i of item c of the array that type names, in Revisions(r), is also
        ''' in one of Revisions(fromRev .. toRev): an item with the same ID (a note: the same
        ''' text) that has an instance i. An empty range gives False.
        ''' </summary>
        Public Function InstanceInRevisions(ByVal r As Integer, ByVal c As Integer, ByVal i As Integer, ByVal type As clsBaseComponent.ComponentType,
                                            ByVal fromRev As Integer, ByVal toRev As Integer) As Boolean
            ' r, like fromRev and toRev, indexes the Revisions list directly, not a revision ID.
            ' Revision ID 3 is index 1, and latest is never searched.
            Dim item As Object = Revisions(r).objECAD.Items(type)(c)
            ' When fromRev > toRev, the loop body never runs and the result is False.
            For k As Integer = fromRev To toRev
                Dim others As Object() = Revisions(k).objECAD.Items(type)
                ' A revision without boards has no arrays for the type and is skipped.
                If others Is Nothing Then Continue For
                For Each other As Object In others
                    ' Notes match on text alone, and i is ignored for them.
                    If TypeOf item Is clsNote Then
                        If CType(other, clsNote).Text = CType(item, clsNote).Text Then Return True
                    ElseIf CType(other, clsBaseComponent).ID = CType(item, clsBaseComponent).ID AndAlso CType(other, clsBaseComponent).nInstances > i Then
                        Return True
                    End If
                Next
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' An item selected in the host. cptID and instID are 1-based, 0 standing for all.
    ''' </summary>
    Public Class clsSelectedItem
        ''' <summary>
        ''' A revisionID below 2 selects latest. An ID n of 2 or more selects Revisions(n - 2), so 3
        ''' selects Revisions(1).
        ''' </summary>
        Public revisionID As Integer
        Public nodeType As String = ""
        Public cptID As Integer
        Public instID As Integer
        Public extrudeID As Integer

        ''' <summary>The board array each node type names.</summary>
        Private Shared ReadOnly NodeTypes As New Dictionary(Of String, clsBaseComponent.ComponentType) From {
            {"BO", clsBaseComponent.ComponentType.BOARD}, {"BD", clsBaseComponent.ComponentType.BOARD},
            {"CO", clsBaseComponent.ComponentType.COMPONENT}, {"PH", clsBaseComponent.ComponentType.PLATEDHOLE},
            {"NH", clsBaseComponent.ComponentType.Hole}, {"TR", clsBaseComponent.ComponentType.trace},
            {"PD", clsBaseComponent.ComponentType.Pad}, {"VA", clsBaseComponent.ComponentType.via},
            {"FA", clsBaseComponent.ComponentType.FilledArea}, {"CK", clsBaseComponent.ComponentType.compkeepout},
            {"RK", clsBaseComponent.ComponentType.routekeepout}, {"VK", clsBaseComponent.ComponentType.viakeepout},
            {"TK", clsBaseComponent.ComponentType.tracekeepout}, {"PK", clsBaseComponent.ComponentType.testpointkeepout},
            {"SK", clsBaseComponent.ComponentType.silkscreenkeepout}, {"HK", clsBaseComponent.ComponentType.holekeepout},
            {"SM", clsBaseComponent.ComponentType.soldermaskkeepout}, {"CI", clsBaseComponent.ComponentType.compkeepin},
            {"RI", clsBaseComponent.ComponentType.routekeepin}, {"CG", clsBaseComponent.ComponentType.compgroup},
            {"OO", clsBaseComponent.ComponentType.otheroutline}}

        ''' <summary>
        ''' The one instance when cptID and instID are given; else Nothing, with component set
        ''' when cptID is given, or components set to the whole array of nodeType.
        ''' </summary>
        Public Function GetInstance(ByVal revisions As clsECADRevisions, ByRef component As clsBaseComponent, ByRef components As clsBaseComponent()) As clsInstance
            ' Both outputs are reset first, so a caller sees Nothing in whichever one the chosen
            ' case below does not set.
            component = Nothing
            components = Nothing
            Dim type As clsBaseComponent.ComponentType
            If Not NodeTypes.TryGetValue(nodeType, type) Then Return Nothing
            Dim rev As clsRevision = If(revisionID < 2, revisions.latest, revisions.Revisions(revisionID - 2))
            ' A board type yields clsBoard(), which converts to clsBaseComponent() by array
            ' covariance.
            Dim items As clsBaseComponent() = CType(rev.objECAD.Items(type), clsBaseComponent())
            ' A cptID of 0 selects all items of the type, whatever instID holds.
            If cptID = 0 Then
                components = items
            ElseIf instID = 0 Then
                ' The ids are 1-based, so cptID 2 selects items(1).
                component = items(cptID - 1)
            Else
                ' For example, cptID 2 and instID 3 return items(1).Instances(2). An id beyond the
                ' array's length throws IndexOutOfRangeException.
                Return items(cptID - 1).Instances(instID - 1)
            End If
            Return Nothing
        End Function
    End Class

End Namespace
