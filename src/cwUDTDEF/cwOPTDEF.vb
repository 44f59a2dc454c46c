Option Explicit On

Imports cwUDTDEF

Namespace cwOPTDEF

    Public Module cwOPT
        ''' <summary>What a left drag on the preview does.</summary>
        Public Enum enPanMode As Byte
            ''' <summary>
            ''' enNone and [Select] share the value 0, so a mode check against either name matches
            ''' both, and ToString on that value may give either name.
            ''' </summary>
            enNone = 0
            ''' <summary>No mode on: a click selects.</summary>
            [Select] = 0
            enPan = 1
            enPanZoom = 2
            enZoomWin = 3
            ''' <summary>A window selection drag is under way.</summary>
            enSelect = 4
        End Enum
    End Module

    ''' <summary>
    ''' The preview's options, one shared object. Each colour's alpha is its opacity; the
    ''' methods hand it on as a transparency from 0 (opaque) to 100, except BoardColour.
    ''' </summary>
    Public Class clsOptions

        ''' <summary>
        ''' A shared auto-property initialised once when the class is first used, so every caller
        ''' reading Instance gets the same object and sees changes made to its fields.
        ''' </summary>
        Public Shared ReadOnly Property Instance As New clsOptions

        ''' <summary>
        ''' Alpha 255 hands on a transparency of 0.
        ''' </summary>
        Public Background As Color = Color.FromArgb(255, 24, 28, 36)
        Public Highlight As Color = Color.FromArgb(255, 255, 140, 0)
        ''' <summary>The colour of anything that GeometryColours does not name.</summary>
        Public OtherGeometry As Color = Color.FromArgb(255, 160, 160, 160)
        ''' <summary>
        ''' A type missing from this table takes OtherGeometry in GeometryColour. COMPONENT's alpha
        ''' 230 becomes transparency (255 - 230) / 2.55 = 9.8, rounded to 10; FilledArea's 150
        ''' becomes 105 / 2.55 = 41.2, rounded to 41.
        ''' </summary>
        Public GeometryColours As New Dictionary(Of clsBaseComponent.ComponentType, Color) From {
            {clsBaseComponent.ComponentType.BOARD, Color.FromArgb(255, 0, 100, 50)},
            {clsBaseComponent.ComponentType.ecadtPanelOutline, Color.FromArgb(255, 0, 70, 35)},
            {clsBaseComponent.ComponentType.COMPONENT, Color.FromArgb(230, 70, 110, 170)},
            {clsBaseComponent.ComponentType.ecadtFiducial, Color.FromArgb(255, 210, 210, 210)},
            {clsBaseComponent.ComponentType.PLATEDHOLE, Color.FromArgb(255, 220, 180, 80)},
            {clsBaseComponent.ComponentType.Hole, Color.FromArgb(255, 230, 230, 230)},
            {clsBaseComponent.ComponentType.via, Color.FromArgb(255, 200, 160, 70)},
            {clsBaseComponent.ComponentType.trace, Color.FromArgb(255, 210, 120, 50)},
            {clsBaseComponent.ComponentType.FilledArea, Color.FromArgb(150, 190, 110, 40)},
            {clsBaseComponent.ComponentType.Pad, Color.FromArgb(255, 235, 195, 90)},
            {clsBaseComponent.ComponentType.compkeepout, Color.FromArgb(255, 230, 60, 60)},
            {clsBaseComponent.ComponentType.routekeepout, Color.FromArgb(255, 230, 90, 160)},
            {clsBaseComponent.ComponentType.viakeepout, Color.FromArgb(255, 200, 80, 230)},
            {clsBaseComponent.ComponentType.compkeepin, Color.FromArgb(255, 60, 200, 230)},
            {clsBaseComponent.ComponentType.otheroutline, Color.FromArgb(255, 240, 240, 240)}}
        Public EDMDAnimate As Boolean
        Public ReverseMouseWheelZoom As Boolean

        ''' <summary>
        ''' Fills the four ByRef outputs from Background, T being a transparency rather than the
        ''' alpha.
        ''' </summary>
        Public Sub PreviewBackground(ByRef R As Byte, ByRef G As Byte, ByRef B As Byte, ByRef T As Byte)
            SplitColour(Background, R, G, B, T)
        End Sub

        Public Sub PreviewHighlight(ByRef R As Byte, ByRef G As Byte, ByRef B As Byte, ByRef T As Byte)
            SplitColour(Highlight, R, G, B, T)
        End Sub

        ''' <summary>
        ''' Looks type up with the OtherGeometry fallback, then splits it as the other colour
        ''' methods do.
        ''' </summary>
        Public Sub GetGeometryColour(ByVal preview As Boolean, ByVal type As clsBaseComponent.ComponentType, ByRef R As Byte, ByRef G As Byte, ByRef B As Byte, ByRef T As Byte)
            SplitColour(GeometryColour(type), R, G, B, T)
        End Sub

        ''' <summary>The board's colour with A its alpha.</summary>
        Public Sub BoardColour(ByRef R As Byte, ByRef G As Byte, ByRef B As Byte, ByRef A As Byte)
            ' The alpha is handed on unchanged, unlike SplitColour: BOARD's 255 gives A = 255, not
            ' a transparency of 0.
            Dim c As Color = GeometryColour(clsBaseComponent.ComponentType.BOARD)
            R = c.R : G = c.G : B = c.B : A = c.A
        End Sub

        Private Function GeometryColour(ByVal type As clsBaseComponent.ComponentType) As Color
            Dim c As Color
            ' TryGetValue sets c to the default Color when the key is absent, so the fallback must
            ' overwrite it.
            If Not GeometryColours.TryGetValue(type, c) Then c = OtherGeometry
            Return c
        End Function

        Private Shared Sub SplitColour(ByVal c As Color, ByRef R As Byte, ByRef G As Byte, ByRef B As Byte, ByRef T As Byte)
            R = c.R : G = c.G : B = c.B
            ' Alpha 0 gives 255 / 2.55 = 100 and alpha 255 gives 0, so the result stays within
            ' 0..100 and CByte cannot overflow; Math.Round's default rounds an exact half to the
            ' even neighbour.
            T = CByte(Math.Round((255 - c.A) / 2.55))
        End Sub
    End Class

End Namespace
