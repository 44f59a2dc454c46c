Option Explicit On

Namespace cwUDTDEF

    ''' <summary>
    ''' An item of a board: one shape placed by one or more instances.
    ''' </summary>
    Public Class clsBaseComponent

        ''' <summary>
        ''' Names of one meaning share a value; every array of a board has a type of its own.
        ''' </summary>
        Public Enum ComponentType
            ''' <summary>
            ''' Several naming schemes share one set of integers here, so 5 is at once
            ''' ecadtPlatedHole, PLATEDHOLE, typShape and MSSTrace. Comparing two members compares
            ''' only their numbers. A Select Case on one name therefore also matches every other
            ''' name that has the same value.
            ''' </summary>
            ecadtBoardOutline = 1
            BOARD = 1
            typBoard = 1
            ecadtPanelOutline = 2
            typOpening = 2
            ecadtPackageOutline = 3
            COMPONENT = 3
            typRotRefPointA = 3
            Scale = 3
            ecadtFiducial = 4
            typRotRefPointB = 4
            ecadtPlatedHole = 5
            PLATEDHOLE = 5
            typShape = 5
            MSSTrace = 5
            ecadtNonPlatedHole = 6
            Hole = 6
            typCutBoss = 6
            MSSTraceL = 6
            ecadtVia = 7
            via = 7
            typSiteRestriction = 7
            StripLine = 7
            ecadtTrace = 8
            trace = 8
            typFourPlaneScanfunction = 8
            ecadtFilledArea = 9
            FilledArea = 9
            typScanningRegion = 9
            ecadtPad = 10
            Pad = 10
            ecadtPin = 11
            typSiteTransform = 11
            ecadtBoardCutout = 12
            otheroutline = 12
            typSurface = 12
            ecadtObstruction = 13
            soldermaskkeepout = 13
            typBlind = 13
            ecadtKeepin = 14
            compkeepin = 14
            typCuts = 14
            ecadtKeepout = 15
            compkeepout = 15
            typPartition = 15
            ecadtRouteKeepout = 16
            routekeepout = 16
            typCutOut = 16
            ecadtViaKeepout = 17
            viakeepout = 17
            typBBVia = 17
            ecadtPourKeepout = 18
            tracekeepout = 18
            typBBViaFill = 18
            ecadtClearance = 19
            testpointkeepout = 19
            typHole = 19
            ecadtHeight = 20
            routekeepin = 20
            typRoute = 20
            ecadtText = 21
            silkscreenkeepout = 21
            typPad = 21
            ecadt3dShape = 22
            compgroup = 22
            typTooling = 22
            ecadtBoardSlot = 23
            holekeepout = 23
            typAnnularRing = 23
            ''' <summary>
            ''' Values 24 to 28 have only one name each. Note (24) selects clsBoard.Notes, which
            ''' holds clsNote objects rather than clsBaseComponent ones.
            ''' </summary>
            Note = 24
            Annotation = 25
            Terminal = 26
            Verify = 27
            PadstackType = 28
        End Enum

        ''' <summary>
        ''' Type holds a bare ComponentType number, so a Type of 3 reads equally as COMPONENT,
        ''' ecadtPackageOutline, typRotRefPointA or Scale.
        ''' </summary>
        Public Type As ComponentType
        Public ID As String = ""
        ''' <summary>
        ''' A shape is created with every item, so Height and GetEnvelopeSize can call into it
        ''' without a null check, as long as it is not replaced by Nothing.
        ''' </summary>
        Public Shape As New clsBaseGeometry
        ''' <summary>
        ''' Instances starts as an empty array rather than Nothing. As a result, nInstances is 0 and
        ''' the first-instance properties below return their fallbacks instead of throwing.
        ''' </summary>
        Public Instances() As clsInstance = {}
        ''' <summary>The clsECAD that holds this item.</summary>
        Public parentobjECAD As clsECAD

        Public ReadOnly Property nInstances As Integer
            Get
                ' Replacing Instances with Nothing would make this throw, and with it every
                ' property below that relies on nInstances.
                Return Instances.Length
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return Shape.Height
            End Get
        End Property

        ' The item's own position, side, change and filter state are its first instance's.
        Public ReadOnly Property Xpos As Double
            Get
                ' With no instances, the item's position reads as the origin (0, 0). Instances
                ' after the first do not affect it.
                Return If(nInstances > 0, Instances(0).Xpos, 0)
            End Get
        End Property

        Public ReadOnly Property Ypos As Double
            Get
                Return If(nInstances > 0, Instances(0).Ypos, 0)
            End Get
        End Property

        Public ReadOnly Property OnTop As Boolean
            Get
                ' An item without instances counts as top-side, which matches the default OnTop =
                ' True of a new clsInstance.
                Return nInstances = 0 OrElse Instances(0).OnTop
            End Get
        End Property

        Public ReadOnly Property Changed As clsInstance.InstanceChanged
            Get
                ' An item with no instances reports NotChanged (0). Otherwise it takes the first
                ' instance's change, even if later instances were added or deleted.
                Return If(nInstances > 0, Instances(0).Changed, clsInstance.InstanceChanged.NotChanged)
            End Get
        End Property

        Public ReadOnly Property IsFilteredOut As Boolean
            Get
                ' An item with no instances is never filtered out. Otherwise the first instance's
                ' flag alone decides, whatever the later instances hold.
                Return nInstances > 0 AndAlso Instances(0).IsFilteredOut
            End Get
        End Property

        ''' <summary>
        ''' The shape's extent turned by rotation and, off the top side, mirrored in X, relative to
        ''' an instance's origin.
        ''' </summary>
        Public Sub GetEnvelopeSize(ByRef minX As Double, ByRef minY As Double, ByRef maxX As Double, ByRef maxY As Double, ByVal rotation As Double, ByVal onTop As Boolean)
            ' The shape gets 0 in the slot before rotation and the side inverted. A bottom-side
            ' instance (onTop False) therefore asks the geometry for the X-mirrored extent.
            Shape.GetEnvelopeSize(minX, minY, maxX, maxY, 0, rotation, Not onTop)
        End Sub
    End Class

    ''' <summary>
    ''' clsComponent adds no members. It only gives clsBoard.Components an element type of its own.
    ''' </summary>
    Public Class clsComponent
        Inherits clsBaseComponent
    End Class

    Public Class clsKeepout
        Inherits clsBaseComponent
        ''' <summary>
        ''' RoutingLayerType is a plain integer that no code here reads or range-checks.
        ''' </summary>
        Public RoutingLayerType As Integer
    End Class

    ''' <summary>
    ''' An instance inherits clsLocation, so it is its own position. dLocation is a separate
    ''' clsLocation that holds the offset.
    ''' </summary>
    Public Class clsInstance
        Inherits clsLocation

        ''' <summary>
        ''' As in ComponentType, two naming schemes share the values 0 to 3. A new instance's
        ''' Changed field starts at 0, so it reads as NotChanged and CHANGE_None.
        ''' </summary>
        Public Enum InstanceChanged
            NotChanged = 0
            CHANGE_None = 0
            Added = 1
            CHANGE_NewInstance = 1
            Deleted = 2
            CHANGE_Remove = 2
            Modified = 3
            CHANGE_Location = 3
        End Enum

        ''' <summary>
        ''' ZAbs reads the item's height through parentComponent. While it is Nothing, ZAbs treats
        ''' the instance as if it were on top.
        ''' </summary>
        Public parentComponent As clsBaseComponent
        ''' <summary>The height of the face the instance stands on.</summary>
        Public Zpos As Double
        ''' <summary>Degrees, anticlockwise.</summary>
        Public Rotation As Double
        Public OnTop As Boolean = True
        Public RefDes As String = ""
        ''' <summary>The host's own object for this instance.</summary>
        Public Tag As Object
        ''' <summary>The move since the last revision.</summary>
        Public dLocation As New clsLocation
        Public Changed As InstanceChanged
        ''' <summary>Set by the host.</summary>
        Public Property IsFilteredOut As Boolean
        Private lSelected As Boolean

        ''' <summary>The instance's own position.</summary>
        Public ReadOnly Property Location As clsLocation
            Get
                ' Location returns the instance itself, not a copy, so changing the returned
                ' location moves the instance.
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Absolute height: a top-side part stands at Zpos, a bottom-side one hangs its height
        ''' below Zpos.
        ''' </summary>
        Public ReadOnly Property ZAbs As Double
            Get
                ' Example: a bottom-side instance with Zpos 1.6 on an item whose Height is 2 gives
                ' ZAbs = 1.6 - 2 = -0.4. A top-side one gives 1.6.
                If OnTop Or parentComponent Is Nothing Then Return Zpos
                Return Zpos - parentComponent.Height
            End Get
        End Property

        ''' <summary>A change raises a selection event through clsSelectionManager.</summary>
        Public Property Selected As Boolean
            Get
                Return lSelected
            End Get
            Set(ByVal value As Boolean)
                ' The event fires only on a real change. Setting the current value again raises no
                ' SelectionChanged.
                If value <> lSelected Then
                    lSelected = value
                    ' The field is updated before the event fires, so handlers that read Selected
                    ' already see the new value.
                    clsSelectionManager.FireEvent(clsSelectionManager.EventType.SelectionChanged, Me)
                End If
            End Set
        End Property

        ''' <summary>
        ''' SelectedWithoutEvent writes the same backing flag as Selected but raises no event.
        ''' Listeners are not told of changes made through it, and Selected's later no-change check
        ''' compares against this value.
        ''' </summary>
        Public Property SelectedWithoutEvent As Boolean
            Get
                Return lSelected
            End Get
            Set(ByVal value As Boolean)
                lSelected = value
            End Set
        End Property
    End Class

    Public Class clsNote
        Inherits clsLocation

        Public Text As String = ""
        Public Height As Double
        ''' <summary>
        ''' A note's filter flag is private and changes only through FilterOut and FilterIn, whereas
        ''' on an instance the host sets IsFilteredOut directly.
        ''' </summary>
        Private lFilteredOut As Boolean

        Public ReadOnly Property IsFilteredOut As Boolean
            Get
                Return lFilteredOut
            End Get
        End Property

        Public Sub FilterOut()
            lFilteredOut = True
        End Sub

        Public Sub FilterIn()
            lFilteredOut = False
        End Sub
    End Class

    ''' <summary>
    ''' Class ids, each equal to the ComponentType of its kind.
    ''' </summary>
    Public Enum ClasssDataType
        ''' <summary>
        ''' Each id takes its number from a ComponentType member, so an id casts straight to
        ''' ComponentType. The value, not the name, links the two enums: cid_Track is 18, the value
        ''' shared by ecadtPourKeepout and tracekeepout, and cid_Component is 3.
        ''' </summary>
        cid_Component = clsBaseComponent.ComponentType.COMPONENT
        cid_Symbol = clsBaseComponent.ComponentType.ecadtFiducial
        cid_BOARDCUTOUT = clsBaseComponent.ComponentType.ecadtBoardCutout
        cid_Outline = clsBaseComponent.ComponentType.ecadtBoardSlot
        cid_Track = clsBaseComponent.ComponentType.ecadtPourKeepout
        cid_Dimension = clsBaseComponent.ComponentType.ecadtHeight
        cid_LockArea = clsBaseComponent.ComponentType.ecadtObstruction
        cid_KeepOutArea = clsBaseComponent.ComponentType.ecadtKeepout
        cid_View = clsBaseComponent.ComponentType.ecadtKeepin
        cid_Text = clsBaseComponent.ComponentType.ecadtText
        cid_CtrldImpedanceRegion = clsBaseComponent.ComponentType.ecadtClearance
        cid_Area = clsBaseComponent.ComponentType.ecadtFilledArea
        cid_PTH = clsBaseComponent.ComponentType.ecadtPlatedHole
        cid_NPTH = clsBaseComponent.ComponentType.ecadtNonPlatedHole
        cid_Pads = clsBaseComponent.ComponentType.ecadtPad
        cid_Traces = clsBaseComponent.ComponentType.ecadtTrace
        cid_Via = clsBaseComponent.ComponentType.ecadtVia
    End Enum

End Namespace
