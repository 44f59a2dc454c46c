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

    ''' <summary>The board area fitted to the control: at zoom to fit, the board 100 x 70 with 5% margins.</summary>
    Public View As New RectangleF(-5, -3.5, 110, 77)

    ''' <summary>The view after a zoom to the box minX..maxY with 4% margins.</summary>
    Public Sub ZoomedTo(ByVal minX As Single, ByVal minY As Single, ByVal maxX As Single, ByVal maxY As Single)
        View = RectangleF.FromLTRB(minX - (maxX - minX) * 0.04F, minY - (maxY - minY) * 0.04F, maxX + (maxX - minX) * 0.04F, maxY + (maxY - minY) * 0.04F)
    End Sub

    ''' <summary>The pixel of board point x, y in View.</summary>
    Public Function Pt(ByVal x As Double, ByVal y As Double, Optional ByVal topView As Boolean = True) As Point
        Dim scale As Double = Math.Min(Preview.Width / View.Width, Preview.Height / View.Height)
        Dim dx As Double = (x - (View.Left + View.Width / 2)) * scale
        Return New Point(CInt(Preview.Width / 2 + If(topView, dx, -dx)), CInt(Preview.Height / 2 - (y - (View.Top + View.Height / 2)) * scale))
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

    ''' <summary>A right click: the button goes down and up, then the context menu is about to open.</summary>
    Public Sub RightClick(ByVal p As Point)
        Down(p, MouseButtons.Right)
        Up(p, MouseButtons.Right)
        Opening()
    End Sub

    ''' <summary>
    ''' Raises the context menu's Opening event, as a right click does; the menu is not drawn, so
    ''' an item's Available tells whether Opening showed it.
    ''' </summary>
    Public Function Opening() As Boolean
        Dim e As New ComponentModel.CancelEventArgs
        GetType(ToolStripDropDown).GetMethod("OnOpening", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Preview.ContextMenuStrip, {e})
        Pump(50)
        Return Not e.Cancel
    End Function

    ''' <summary>Runs xdotool, which moves the real pointer and presses real keys.</summary>
    Public Shared Sub XDo(ByVal args As String)
        Process.Start("xdotool", args).WaitForExit()
        Pump(200)
    End Sub

    ''' <summary>The context menu's item named, after its Opening.</summary>
    Public Function Menu(ByVal name As String) As ToolStripItem
        Opening()
        Return Preview.ContextMenuStrip.Items(name)
    End Function

    ''' <summary>Once a form of the type named shows, hands it to answer, then closes it.</summary>
    Public Shared Sub AnswerDialog(ByVal typeName As String, ByVal answer As Action(Of Form))
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
                                       If f.GetType.Name = typeName Then
                                           timer.Stop()
                                           answer(f)
                                           f.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Closes the next message box once it shows, and gives its text.</summary>
    Public Shared Function AnswerMessageBox() As Func(Of String)
        Dim text As String = Nothing
        AnswerDialog("MessageBoxForm", Sub(f) text = CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
        Return Function() text
    End Function

    Public Shared Function Near(ByVal a As Color, ByVal b As Color, Optional ByVal tolerance As Integer = 12) As Boolean
        Return Math.Abs(CInt(a.R) - b.R) <= tolerance AndAlso Math.Abs(CInt(a.G) - b.G) <= tolerance AndAlso Math.Abs(CInt(a.B) - b.B) <= tolerance
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler clsSelectionManager.SelectionEvent, AddressOf Record
        ' Mono's libgdiplus and Xlib are not safe from the finalizer thread while this thread
        ' draws: what the test left behind is finalized here, while nothing else runs.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Form.Close()
        Form.Dispose()
        Pump(50)
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub
End Class
