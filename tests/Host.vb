Option Explicit On

Imports System.Reflection
Imports BoardViewer
Imports cwPreviewCtl

''' <summary>
''' The example host's form on screen with the sample board, and the pointer and screen as a
''' user meets them: board points map to control pixels as the preview fits the board.
''' </summary>
Public Class Host
    Implements IDisposable

    Public ReadOnly Form As MainForm
    Public ReadOnly Events As New List(Of String)

    Public Sub New(Optional ByVal revisions As clsECADRevisions = Nothing)
        Form = New MainForm(If(revisions, SampleBoard.Create())) With {.StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0)}
        AddHandler clsSelectionManager.SelectionEvent, AddressOf Record
        Form.Show()
        Pump()
    End Sub

    Public ReadOnly Property Preview As clsPreview
        Get
            Return Form.Preview
        End Get
    End Property

    Private Sub Record(ByVal type As clsSelectionManager.EventType, ByVal sender As Object)
        Events.Add(type.ToString & If(TypeOf sender Is clsInstance, " " & CType(sender, clsInstance).RefDes, ""))
    End Sub

    Public Shared Sub Pump(Optional ByVal milliseconds As Integer = 300)
        Dim until As Date = Now.AddMilliseconds(milliseconds)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While Now < until
    End Sub

    ''' <summary>The pixel of board point x, y at zoom to fit (the board 100 x 70 with 5% margins).</summary>
    Public Function Pt(ByVal x As Double, ByVal y As Double, Optional ByVal topView As Boolean = True) As Point
        Dim scale As Double = Math.Min(Preview.Width / 110, Preview.Height / 77)
        Dim dx As Double = (x - 50) * scale
        Return New Point(CInt(Preview.Width / 2 + If(topView, dx, -dx)), CInt(Preview.Height / 2 - (y - 35) * scale))
    End Function

    Public Function Snap() As Bitmap
        Dim b As New Bitmap(Preview.Width, Preview.Height)
        Preview.DrawToBitmap(b, New Rectangle(0, 0, b.Width, b.Height))
        Return b
    End Function

    Public Function PixelAt(ByVal p As Point) As Color
        Using b As Bitmap = Snap()
            Return b.GetPixel(p.X, p.Y)
        End Using
    End Function

    Private Sub Raise(ByVal name As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Preview, {e})
    End Sub

    Public Sub Down(ByVal p As Point, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Raise("OnMouseDown", New MouseEventArgs(button, 1, p.X, p.Y, 0))
    End Sub

    Public Sub Move(ByVal p As Point, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Raise("OnMouseMove", New MouseEventArgs(button, 0, p.X, p.Y, 0))
    End Sub

    Public Sub Up(ByVal p As Point, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Raise("OnMouseUp", New MouseEventArgs(button, 1, p.X, p.Y, 0))
    End Sub

    ''' <summary>A click as Windows Forms raises it: down, click, then up.</summary>
    Public Sub Click(ByVal p As Point, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Down(p, button)
        Raise("OnMouseClick", New MouseEventArgs(button, 1, p.X, p.Y, 0))
        Up(p, button)
        Pump(50)
    End Sub

    Public Sub Drag(ByVal from As Point, ByVal [to] As Point, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Down(from, button)
        Move(New Point((from.X + [to].X) \ 2, (from.Y + [to].Y) \ 2), button)
        Move([to], button)
        Up([to], button)
        Pump(50)
    End Sub

    Public Sub Wheel(ByVal p As Point, ByVal delta As Integer)
        Raise("OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, p.X, p.Y, delta))
        Pump(50)
    End Sub

    Public Sub DoubleClick(ByVal p As Point, ByVal button As MouseButtons)
        Raise("OnMouseDoubleClick", New MouseEventArgs(button, 2, p.X, p.Y, 0))
        Pump(50)
    End Sub

    ''' <summary>Opens the context menu (as its Opening decides) and clicks the item named.</summary>
    Public Function Menu(ByVal name As String) As ToolStripItem
        Dim strip As ContextMenuStrip = Preview.ContextMenuStrip
        strip.Show(Preview, New Point(10, 10))
        Pump(50)
        Return strip.Items(name)
    End Function

    Public Shared Function Near(ByVal a As Color, ByVal b As Color, Optional ByVal tolerance As Integer = 12) As Boolean
        Return Math.Abs(CInt(a.R) - b.R) <= tolerance AndAlso Math.Abs(CInt(a.G) - b.G) <= tolerance AndAlso Math.Abs(CInt(a.B) - b.B) <= tolerance
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler clsSelectionManager.SelectionEvent, AddressOf Record
        Form.Close()
        Form.Dispose()
        Pump(50)
    End Sub
End Class
