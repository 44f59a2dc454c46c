Option Explicit On

Imports BoardViewer
Imports cwOPTDEF

''' <summary>Older revisions laid over each other and faded to the newest.</summary>
<Collection("UI")>
Public Class RevisionTests

    Private Shared ReadOnly Board As Color = Color.FromArgb(0, 100, 50)
    Private Shared ReadOnly Component As Color = Color.FromArgb(63, 109, 158)
    ''' <summary>
    ''' U1 before and after the 12-unit move of the later revisions.
    ''' </summary>
    Private Shared ReadOnly OldU1 As New PointF(34, 44)
    Private Shared ReadOnly NewU1 As New PointF(34, 56)
    Private Shared ReadOnly C2 As New PointF(80, 35)

    ''' <summary>
    ''' Three revisions of the sample: the second moves U1 up 12, the third adds C2 and deletes R1.
    ''' </summary>
    Public Shared Function ThreeRevisions(Optional ByVal filePath As String = "sample.brd") As clsECADRevisions
        ' The loop adds three copies of the sample. The second moves U1 and marks it Modified with
        ' its shift. The third keeps the move unmarked, adds C2 as Added and marks R1 Deleted.
        Dim revs As clsECADRevisions = SampleBoard.Create(filePath)
        For r As Integer = 1 To 3
            Dim rev As clsECADRevisions = SampleBoard.Create()
            Dim board As clsBoard = rev.objECAD.Boards(0)
            If r >= 2 Then
                board.Components(0).Instances(0).Ypos += 12
                If r = 2 Then
                    board.Components(0).Instances(0).Changed = clsInstance.InstanceChanged.Modified
                    board.Components(0).Instances(0).dLocation.Ypos = 12
                End If
            End If
            If r = 3 Then
                Dim added As clsComponent = SampleBoard.Item(Of clsComponent)(rev.objECAD, clsBaseComponent.ComponentType.COMPONENT, "CAP0603",
                    {SampleBoard.Solid(SampleBoard.Rect(-2, -1, 2, 1), 1.635, 2.5)}, SampleBoard.Place(C2.X, C2.Y, 0, True, "C2"))
                added.Instances(0).Changed = clsInstance.InstanceChanged.Added
                ' Concat builds a new array, so C2 lands at component index 4.
                board.Components = board.Components.Concat({added}).ToArray
                board.Components(1).Instances(0).Changed = clsInstance.InstanceChanged.Deleted
            End If
            revs.Revisions.Add(rev.latest)
        Next
        ' latest is set to the entry at index 2 of Revisions.
        revs.latest = revs.Revisions(2)
        Return revs
    End Function

    Private Shared Function At(ByVal h As Host, ByVal p As PointF) As Color
        Return h.PixelAt(h.Pt(p.X, p.Y))
    End Function

    <Fact>
    Public Sub OverlayDrawsEachItemOnceFromTheNewestRevisionAndFadesToIt()
        Using h As New Host(ThreeRevisions())
            ' D1 is the same in every revision; its pixel before the overlay must match after it,
            ' showing it is drawn only once.
            Dim once As Color = At(h, New PointF(15, 18))
            h.Preview.ShowPreview(h.Form.Revisions, 2)
            Assert.True(Host.Near(At(h, OldU1), Component), "U1 of the first revision")
            Assert.True(Host.Near(At(h, NewU1), Board))
            ' With 4, U1 is drawn only where the newest revision puts it.
            h.Preview.ShowPreview(h.Form.Revisions, 4)
            Assert.True(Host.Near(At(h, OldU1), Board), "U1 is drawn once, from the newest revision")
            Assert.True(Host.Near(At(h, NewU1), Component))
            Assert.Equal(once, At(h, New PointF(15, 18)))
            ' A deleted instance is still drawn, while an added one is not filled until the fade
            ' runs.
            Assert.True(Host.Near(At(h, New PointF(60, 48.3)), Component), "R1, deleted, still shows " & At(h, New PointF(60, 48.3)).ToString)
            Assert.True(Host.Near(At(h, C2), Board), "C2, added, is not filled without the fade")
            h.Preview.DisplayedRevision = 2
            h.Preview.DrawPreview()
            Assert.True(Host.Near(At(h, OldU1), Component))

            ' The shared option is reset in Finally so other tests do not animate.
            clsOptions.Instance.EDMDAnimate = True
            Dim seen As New List(Of Boolean)
            ' Every 20 ms while ShowPreview runs, the timer samples IsAnimating; at least one True
            ' shows the fade ran, and a final False shows it ended.
            Dim watch As New Timer With {.Interval = 20}
            AddHandler watch.Tick, Sub() seen.Add(h.Preview.IsAnimating)
            watch.Start()
            Try
                Assert.True(h.Preview.ShowPreview(h.Form.Revisions, 4))
            Finally
                watch.Stop()
                clsOptions.Instance.EDMDAnimate = False
            End Try
            Assert.Contains(True, seen)
            Assert.False(h.Preview.IsAnimating)
            Assert.True(Host.Near(At(h, C2), Component), "C2 has faded in")
        End Using
    End Sub

    <Fact>
    Public Sub EdmdFileHidesFilterAndBuildForAnItemOfALaterRevision()
        Using h As New Host(ThreeRevisions("board.idx"))
            h.Preview.ShowPreview(h.Form.Revisions, 4)
            ' The instance's tree node is given a tag naming revision 2, and for an EDMD file that
            ' hides filtering and building.
            CType(h.Form.Revisions.latest.objECAD.Boards(0).Components(0).Instances(0).Tag, TreeNode).Tag = "2,U1"
            h.Click(h.Pt(NewU1.X, NewU1.Y))
            Assert.True(h.Menu("mnuProperties").Available)
            Assert.False(h.Menu("mnuFilterOut").Available Or h.Menu("mnuFilterIn").Available Or h.Menu("mnuBuildInCAD").Available)
            ' U1 of the first revision with D1, which has no node in the host's tree: both can be filtered and built.
            CType(h.Form.Revisions.latest.objECAD.Boards(0).Components(0).Instances(0).Tag, TreeNode).Tag = "1,U1"
            ' D1 gets no node at all, which still allows filtering and building.
            h.Form.Revisions.latest.objECAD.Boards(0).Components(2).Instances(0).Tag = Nothing
            Host.XDo("keydown Control_L")
            Try
                h.Click(h.Pt(15, 18))
            Finally
                Host.XDo("keyup Control_L")
            End Try
            Assert.Equal(2, h.Preview.SelectedInstances.Count)
            Assert.True(h.Menu("mnuFilterOut").Enabled And h.Menu("mnuFilterOut").Available And h.Menu("mnuBuildInCAD").Enabled)
        End Using
    End Sub
End Class
