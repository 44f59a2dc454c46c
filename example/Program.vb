Option Explicit On

Public Module Program
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        ' Runs the form on the code-built sample board until it closes.
        Application.Run(New MainForm(SampleBoard.Create()))
    End Sub
End Module
