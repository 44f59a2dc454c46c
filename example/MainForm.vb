Option Explicit On

Imports cwPreviewCtl

''' <summary>
''' The host's part: shows the sample board in a clsPreview, keeps objRevisions.selectedItems in
''' step with the selection and answers the preview's requests.
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Docked to fill, so once the constructor adds it the preview takes the whole client area;
    ''' MainForm reads its SelectedInstances and calls its zoom and draw methods.
    ''' </summary>
    Public ReadOnly Preview As New clsPreview With {.Dock = DockStyle.Fill}
    Public ReadOnly Revisions As clsECADRevisions

    Public Sub New(ByVal revisions As clsECADRevisions)
        Me.Revisions = revisions
        Text = "cwPreviewCtl example"
        ClientSize = New Size(900, 650)
        Controls.Add(Preview)
        ' The event is reached through the class, so the subscription outlives this form unless
        ' OnFormClosed removes the same handler.
        AddHandler clsSelectionManager.SelectionEvent, AddressOf OnSelectionEvent
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        ' Runs after the form is first shown, when the docked preview already has its final size.
        Preview.ShowPreview(Revisions, 1)
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        RemoveHandler clsSelectionManager.SelectionEvent, AddressOf OnSelectionEvent
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>Each array of the newest board, under its node type.</summary>
    Private Function NodeArrays() As Dictionary(Of String, clsBaseComponent())
        ' Only the first board of the latest revision is read; each key is passed unchanged to
        ' AddSelectedItem as the node type of that array's entries.
        With Revisions.latest.objECAD.Boards(0)
            Return New Dictionary(Of String, clsBaseComponent()) From {
                {"CO", .Components}, {"PH", .PlatedHoles}, {"NH", .NonPlatedHoles}, {"TR", .Traces}, {"PD", .Pads}, {"VA", .Vias},
                {"FA", .FilledAreas}, {"CK", .CompKeepOuts}, {"RK", .RouteKeepOuts}, {"VK", .ViaKeepOuts}, {"TK", .TraceKeepOuts},
                {"PK", .TestPKeepOuts}, {"SK", .SilkKeepOuts}, {"HK", .HoleKeepOuts}, {"SM", .SoldermaskKeepOuts},
                {"CI", .CompKeepIns}, {"RI", .RouteKeepIns}, {"CG", .CompGroups}, {"OO", .OtherOutlines}}
        End With
    End Function

    Private Shared Function DisplayName(ByVal inst As clsInstance) As String
        ' An instance without a RefDes falls back to its parent's ID: trace T1 shows as T1,
        ' component U1 as U1.
        If inst.RefDes <> "" Then Return inst.RefDes
        Return inst.parentComponent.ID
    End Function

    ''' <summary>The selected items become objRevisions.selectedItems, one entry per instance.</summary>
    Private Sub SyncSelectedItems()
        ' The list is rebuilt from scratch on each selection change, so it mirrors the Selected
        ' flags of every array at the time of the call.
        Revisions.ClearSelectedItems()
        For Each node As KeyValuePair(Of String, clsBaseComponent()) In NodeArrays()
            For c As Integer = 0 To node.Value.Length - 1
                For i As Integer = 0 To node.Value(c).nInstances - 1
                    ' Indexes go out one-based: the second instance of the first component becomes
                    ' (1, 2) under CO.
                    If node.Value(c).Instances(i).Selected Then Revisions.AddSelectedItem(0, node.Key, c + 1, i + 1, 0)
                Next
            Next
        Next
    End Sub

    Private Function SelectionNames() As String
        ' Names are sorted before joining, for instance C1, D1, R1.
        Return String.Join(", ", Preview.SelectedInstances.Keys.Cast(Of clsInstance).Select(AddressOf DisplayName).OrderBy(Function(n) n))
    End Function

    Private Sub OnSelectionEvent(ByVal type As clsSelectionManager.EventType, ByVal sender As Object)
        Select Case type
            Case clsSelectionManager.EventType.SelectionChanged
                ' For SelectionChanged the sender is cast to clsInstance, so a sender of any other
                ' type throws here.
                Dim inst As clsInstance = CType(sender, clsInstance)
                Console.WriteLine(If(inst.Selected, "Selected ", "Deselected ") & DisplayName(inst))
                SyncSelectedItems()
            Case clsSelectionManager.EventType.ZoomToSelection
                Preview.ZoomToSelection()
            Case clsSelectionManager.EventType.FilterOut, clsSelectionManager.EventType.FilterIn
                For Each inst As clsInstance In Preview.SelectedInstances.Keys
                    ' FilterOut marks each selected instance as filtered out and FilterIn clears
                    ' the mark; DrawPreview then redraws with the new flags.
                    inst.IsFilteredOut = (type = clsSelectionManager.EventType.FilterOut)
                Next
                Preview.DrawPreview()
            Case clsSelectionManager.EventType.ShowProperties
                MessageBox.Show(Me, SelectionNames(), "Properties")
            Case clsSelectionManager.EventType.RequestBuildInCAD
                ' The CAD system is not part of this example: the request is only reported.
                Console.WriteLine("Build In CAD: " & SelectionNames())
        End Select
    End Sub
End Class
