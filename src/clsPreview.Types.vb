Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports cwEDMDUDT
Imports cwLanguage
Imports cwOPTDEF
Imports cwUDTDEF

Partial Public Class clsPreview
  'Wird ausgelöst wenn sich die obere Seite ändert
  Public Delegate Sub BoardSideChangedEventHandler(ByVal TopView As Boolean)
  'Wird Ausgelöst in Verbindung mit den Pan Funktionen
  Public Delegate Sub PanModeChangedEventHandler(ByVal NewMode As Byte)
  ''' <summary>
  ''' This event carries no arguments, so no click position or button comes with it.
  ''' </summary>
  Public Delegate Sub uMouseClickEventHandler()

End Class

Partial Public Class clsPreview
  ''' <summary>
  ''' This is a structure, so assigning it copies every field. PlatingPen is a reference, though, so
  ''' every copy uses the same Pen object.
  ''' </summary>
  Public Structure CWGraphicsInfo

    Public Wireframe As Boolean
    Public bgR As Byte
    Public bgG As Byte
    Public bgB As Byte
    Public bgT As Byte
    Public R As Byte
    Public G As Byte
    Public B As Byte
    Public T As Byte
    Public PlatingPen As Pen
    Public PenWidth As Double
    Public AlphaPercent As Double
    Public DrawItem As Boolean

  End Structure

  'Alle Selektionsfilter für GetItemByMouse. Es können immer mehrere addiert werden
  'Enum ist also Bitmaskenweise aufgebaut
  Public Enum enSelectionFilter
    ''' <summary>
    ''' Each filter is its own power of two, so filters combine with Or and are tested with And. For
    ''' example, Traces Or Pads gives 48. Off sets no bit, so testing against it never matches.
    ''' </summary>
    Off = 0
    Components = 1
    NPTH = 2
    PTH = 4
    Keepouts = 8
    Traces = 16
    Pads = 32
    Vias = 64
    ''' <summary>
    ''' All filters together give 255.
    ''' </summary>
    FilledAreas = 128
  End Enum

  'Wird intern verwendet um aus dem KO_Group_enum zu entscheiden
  'ob GetItemByMouse Point oder Area verwenden soll
  Public Enum enSelectionType
    'Example [Clicked an object]
    Point = 0
    'Example [>40% of an Object must be in area]
    Cross = 1
    'Example [100% of an Object must be in area]
    Area = 2
  End Enum
End Class

Partial Public Class clsPreview
  Inherits System.Windows.Forms.UserControl

#Region "Windows Form Designer generated code "
#End Region

End Class

''' <summary>
''' Vector is a class rather than a structure, so assignment shares one instance. A new Vector
''' starts with dx and dy at zero.
''' </summary>
Public Class Vector

  Public Sub New()

  End Sub

  Public dx As Double
  Public dy As Double

End Class
