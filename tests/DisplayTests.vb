''' <summary>
''' Tests the drawing and pointer handling of Form1 on the solved portal model: which colour each
''' diagram menu paints, what Copy and Version report, and how hover, middle-drag and wheel move the
''' view. Screen positions come from Form1's own GX and GY mappings, so the checks follow whatever
''' scale and offset the form chose.
''' </summary>
Public Class DisplayTests
    ' True where the pixel is within 4 of the colour in each channel.
    Private Shared Function Near(c As Color, r As Integer, g As Integer, b As Integer) As Boolean
        ' Alpha is not compared, so only the red, green and blue channels decide a match.
        Return Math.Abs(c.R - r) <= 4 AndAlso Math.Abs(c.G - g) <= 4 AndAlso Math.Abs(c.B - b) <= 4
    End Function

    <Fact>
    Public Sub EachDiagramPaintsItsOwnMark()
        Dim f = Solve(Portal())
        ' Element 1 runs up from node 1 (0,0) to node 2 (0,4); the diagrams of its moment and
        ' shear lie on its left, the deformed shape (node 2 moves right) on its right.
        Dim x = CInt(Screen(f, "GX", 0)), y = CInt(Screen(f, "GY", 2))
        Dim reds = 0
        Using p = Picture(f)
            ' Starting 5 pixels right of the midpoint keeps the element's own line out of the
            ' count.
            For px = x + 5 To x + 40
                For py = y - 5 To y + 5
                    If Near(p.GetPixel(px, py), 255, 0, 0) Then reds += 1
                Next
            Next
            ' White here before any diagram is chosen shows that the colours checked below come
            ' from the menu clicks.
            Assert.True(Near(p.GetPixel(x - 30, y), 255, 255, 255))
        End Using
        Assert.True(reds > 0, "no dashed red deformed line")
        ' Each click replaces the diagram on screen, so the same pixel left of the element is
        ' checked again for the new fill.
        Click(f, f.MomentToolStripMenuItem)
        Using p = Picture(f)
            Assert.True(Near(p.GetPixel(x - 30, y), 255, 220, 155), p.GetPixel(x - 30, y).ToString())
        End Using
        Click(f, f.ShearForceToolStripMenuItem)
        Using p = Picture(f)
            Assert.True(Near(p.GetPixel(x - 30, y), 205, 155, 205), p.GetPixel(x - 30, y).ToString())
        End Using
        Click(f, f.軸力ToolStripMenuItem)
        Using p = Picture(f)
            ' The colour bar's top row, DarkRed for the largest axial force.
            Dim c = p.GetPixel(f.PictureBox1.Width - 90, 47)
            Assert.True(Near(c, 139, 0, 0), c.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub CopyPutsThePictureOnTheClipboard()
        Dim f = Solve(Portal())
        ' Text goes on the clipboard first, so an image left there by an earlier test cannot pass
        ' the check.
        Clipboard.SetText("before")
        Assert.Contains("画面をコピーしました", Click(f, f.コピーToolStripMenuItem))
        ' Mono's clipboard tells that it holds an image but does not hand the image back.
        Assert.True(Clipboard.ContainsImage())
    End Sub

    <Fact>
    Public Sub VersionShowsItsMessage()
        Dim f = NewForm()
        Assert.Contains("Ver.1.05", Click(f, f.Version表示VToolStripMenuItem))
    End Sub

    <Fact>
    Public Sub HoverSelectsNodeThenElementMidpoint()
        Dim f = Solve(Portal())
        Mouse(f, "Move", MouseButtons.None, CInt(Screen(f, "GX", 0)), CInt(Screen(f, "GY", 4)))
        Assert.Equal(2, Member(f, "hoverNode"))
        Mouse(f, "Move", MouseButtons.None, CInt(Screen(f, "GX", 0)), CInt(Screen(f, "GY", 2)))
        ' 0 means no node is under the pointer; at the midpoint the element is picked instead.
        Assert.Equal(0, Member(f, "hoverNode"))
        Assert.Equal(1, Member(f, "hoverElement"))
    End Sub

    <Fact>
    Public Sub MiddleDragPansTheDrawing()
        Dim f = Solve(Portal())
        Dim x = Screen(f, "GX", 0), y = Screen(f, "GY", 4)
        Mouse(f, "Down", MouseButtons.Middle, 100, 100)
        Mouse(f, "Move", MouseButtons.Middle, 130, 80)
        Mouse(f, "Up", MouseButtons.Middle, 130, 80)
        ' Dragging by (+30, -20) moves every point by that same offset.
        Assert.Equal(x + 30, Screen(f, "GX", 0), 3)
        Assert.Equal(y - 20, Screen(f, "GY", 4), 3)
    End Sub

    <Fact>
    Public Sub WheelZoomsAboutThePointer()
        Dim f = Solve(Portal())
        Dim x0 = Screen(f, "GX", 0), scale = Screen(f, "GX", 1) - x0
        Dim y0 = Screen(f, "GY", 0)
        ' World coordinates under pixel (300,200); the y form assumes screen y runs opposite to
        ' world y at the same scale.
        Dim wx = (300 - x0) / scale, wy = (y0 - 200) / scale
        Mouse(f, "Wheel", MouseButtons.None, 300, 200, 120)
        ' One notch of 120 enlarges the scale by 1.1, e.g. 50 to 55, while the world point under
        ' the pointer stays within a pixel of it.
        Assert.Equal(scale * 1.1, Screen(f, "GX", 1) - Screen(f, "GX", 0), 2)
        Assert.InRange(Screen(f, "GX", wx), 299.0F, 301.0F)
        Assert.InRange(Screen(f, "GY", wy), 199.0F, 201.0F)
    End Sub
End Class
