''' <summary>
''' Runs Form1's start-up, model loading and FEM analysis through its menus, then checks the fields
''' it fills, the messages it shows and the report it writes. Results are compared with hand-worked
''' beam values. The arrays are indexed 3·(node−1)+dof from 1, with dofs 1, 2 and 3 for x, y and
''' rotation, as the cantilever numbers confirm.
''' </summary>
Public Class StartLoadAnalysisTests
    ''' <summary>
    ''' A 2 long horizontal cantilever with node 2 loaded by 10 downward; E 2.0E+08 and I 1.0E-04
    ''' give EI 2.0E+04.
    ''' </summary>
    Private Shared ReadOnly Cant As String() = {"2,1,1,1,1", "1,0.0,0.0", "2,2.0,0.0", "1,1,2,1", "1,2.0E+08,0.01,1.0E-04", "1,1,0.0,1,0.0,1,1.0", "2,0.0,-10.0,0.0", """Cantilever"""}

    Private Shared Sub Near(expected As Double, actual As Double)
        ' Allows 0.05% either side of the expected value; when 0 is expected, the band shrinks to
        ' exactly 0.
        Assert.InRange(actual, expected - Math.Abs(expected) * 0.0005, expected + Math.Abs(expected) * 0.0005)
    End Sub

    <Fact>
    Public Sub StartOpensRm2dWithAnalysisAndDisplayOff()
        Dim app As New Global.rm2dg105.My.MyApplication()
        Dim base = GetType(ApplicationServices.WindowsFormsApplicationBase)
        ' OnCreateMainForm is called directly, so the main form is built as at start-up without
        ' Application.Run taking over the test thread.
        base.GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
        Dim f = CType(base.GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app), Form1)
        f.Show()
        Application.DoEvents()
        Assert.Equal("rm2d", f.Text)
        Assert.False(f.解析AToolStripMenuItem.Enabled)
        Assert.False(f.表示PToolStripMenuItem.Enabled)
        f.Close()
    End Sub

    <Fact>
    Public Sub LoadReadsModelEnablesAnalysisAndRedraws()
        Dim f = NewForm()
        ' Mono repaints the owner of a closing dialog before the model is read; only a redraw
        ' asked for once the model is there shows it. The pointer is kept off the picture.
        Cursor.Position = Point.Empty
        Dim redraws = 0
        AddHandler f.PictureBox1.Invalidated, Sub() If Member(f, "DrawMode") IsNot Nothing Then redraws += 1
        Load(f, Model("cant.da", Cant))
        Assert.True(f.解析AToolStripMenuItem.Enabled)
        ' Index 5 is node 2's y entry, which holds the -10 from the load row.
        Assert.Equal(-10.0F, CType(Member(f, "tf0"), Single())(5))
        Assert.Equal("Cantilever", Member(f, "name0"))
        Assert.True(redraws > 0, "no redraw after loading")
    End Sub

    <Fact>
    Public Sub LoadCancelledKeepsPreviousModel()
        Dim f = NewForm()
        Load(f, Model("cant.da", Cant))
        f.OpenFileDialog1.FileName = Portal()
        ' The dialog is closed rather than accepted, so np keeps the cantilever's 2 nodes and
        ' analysis stays enabled.
        Click(f, f.読み込みRToolStripMenuItem, accept:=False)
        Assert.Equal(2, Member(f, "np"))
        Assert.True(f.解析AToolStripMenuItem.Enabled)
    End Sub

    <Fact>
    Public Sub LoadRejectsZeroMaterialsAndClosesTheFile()
        Dim f = NewForm()
        Dim said = Load(f, Model("nomat.da", "2,1,0,1,1", "1,0.0,0.0", "2,2.0,0.0", "1,1,2,1", "1,1,0.0,1,0.0,1,1.0", "2,0.0,-10.0,0.0", """None"""))
        Assert.Contains("データエラー(材料数)", said)
        Assert.False(f.解析AToolStripMenuItem.Enabled)
        ' A good load after the rejected one must enable analysis again.
        Load(f, Model("cant.da", Cant))
        Assert.True(f.解析AToolStripMenuItem.Enabled)
    End Sub

    <Fact>
    Public Sub LoadReportsElementsOutOfOrder()
        Dim f = NewForm()
        Dim said = Load(f, Model("order.da", "2,1,1,1,1", "1,0.0,0.0", "2,2.0,0.0", "2,1,2,1", "1,2.0E+08,0.01,1.0E-04", "1,1,0.0,1,0.0,1,1.0", "2,0.0,-10.0,0.0", """Order"""))
        ' The first element row carries number 2, and the reader reports that number.
        Assert.Contains("要素データエラー  要素No= 2", said)
    End Sub

    <Fact>
    Public Sub AnalysisSolvesCantileverAndWritesReport()
        Dim f = NewForm()
        Load(f, Model("cant.da", Cant))
        Dim said = Click(f, f.ＦＥＭ解析FToolStripMenuItem)
        Assert.Contains("FEM解析終了", said)
        Dim tu = CType(Member(f, "tu"), Single())
        ' Tip deflection PL³/(3EI) = 10·8/(3·2.0E+04) = 1.3333e-03 and rotation PL²/(2EI) =
        ' 10·4/4.0E+04 = 1.0e-03, both negative; the fixed-end moment is 10·2 = 20 and the shear
        ' is 10.
        Near(-0.0013333, tu(5))
        Near(-0.001, tu(6))
        Near(20, CType(Member(f, "moment"), Single(,))(1, 1))
        Near(10, CType(Member(f, "shearforce"), Single(,))(1, 1))
        ' The report lands in Folder because NewForm makes it the current directory.
        Dim report = File.ReadAllText(Path.Combine(Folder, "Rm2DResults.txt"))
        For Each v In {"-1.3333e-03", "-1.0000e-03", "2.0000e+01", "1.0000e+01", "Cantilever"}
            Assert.Contains(v, report)
        Next
        Assert.False(f.解析AToolStripMenuItem.Enabled)
        Assert.True(f.表示PToolStripMenuItem.Enabled)
    End Sub

    <Fact>
    Public Sub AnalysisSolvesPortalWithSemiRigidSupport()
        Dim f = Solve(Portal())
        Dim tu = CType(Member(f, "tu"), Single())
        Near(0.0021003, tu(4))
        Near(-0.000046305, tu(8))
        Near(-0.00027339, tu(12))
        Near(12.883, CType(Member(f, "moment"), Single(,))(1, 1))
    End Sub

    <Fact>
    Public Sub AnalysisSolvesModelOf2000Nodes()
        Dim lines As New List(Of String) From {"2000,1000,1,1000,1000"}
        ' Node 2k-1 at (0,3k) and node 2k at (2,3k) form 1000 separate copies of the cantilever,
        ' with 6000 unknowns in all.
        For k = 1 To 1000
            lines.Add($"{2 * k - 1},0.0,{3 * k}.0") : lines.Add($"{2 * k},2.0,{3 * k}.0")
        Next
        For k = 1 To 1000 : lines.Add($"{k},{2 * k - 1},{2 * k},1") : Next
        lines.Add("1,2.0E+08,0.01,1.0E-04")
        For k = 1 To 1000 : lines.Add($"{2 * k - 1},1,0.0,1,0.0,1,1.0") : Next
        For k = 1 To 1000 : lines.Add($"{2 * k},0.0,-10.0,0.0") : Next
        lines.Add("""Thousand cantilevers""")
        Dim f = Solve(Model("many.da", lines.ToArray()))
        ' 3·2000-1 = 5999 is the y entry of node 2000, the last tip, which must match the single
        ' cantilever.
        Near(-0.0013333, CType(Member(f, "tu"), Single())(3 * 2000 - 1))
    End Sub

    <Fact>
    Public Sub AnalysisKeepsPrescribedSupportDisplacement()
        ' Node 2's support row fixes its y displacement at -0.01, node 1 keeps the cantilever's
        ' support, and the header lists no loads.
        Dim f = Solve(Model("settle.da", "2,1,1,2,0", "1,0.0,0.0", "2,2.0,0.0", "1,1,2,1", "1,2.0E+08,0.01,1.0E-04", "1,1,0.0,1,0.0,1,1.0", "2,0,0.0,1,-0.01,0,0.0", """Settlement"""))
        Dim tu = CType(Member(f, "tu"), Single())
        ' Settling the tip by δ = 0.01 takes a force of 3EIδ/L³ = 3·2.0E+04·0.01/8 = 75, which
        ' gives rotation 3δ/(2L) = 0.0075 and fixed-end moment 75·2 = 150.
        Near(-0.01, tu(5))
        Near(-0.0075, tu(6))
        Dim shear = CType(Member(f, "shearforce"), Single(,)), moment = CType(Member(f, "moment"), Single(,))
        Near(75, shear(1, 1)) : Near(-75, shear(1, 2))
        ' The tip moment uses an absolute band because Near's relative band is empty around 0.
        Near(150, moment(1, 1)) : Assert.InRange(moment(1, 2), -0.01F, 0.01F)
        Dim report = File.ReadAllText(Path.Combine(Folder, "Rm2DResults.txt"))
        For Each v In {"-1.0000e-02", "-7.5000e-03", "7.5000e+01", "1.5000e+02"}
            Assert.Contains(v, report)
        Next
    End Sub

    <Fact>
    Public Sub StatusNamesNodeOfMaxMomentAndElementOfMaxShear()
        Dim lines = File.ReadAllLines(Portal())
        ' The status bar names where the extremes occur: the first rewrite puts the largest moment
        ' at node 1, and the second moves the largest shear onto element 2.
        lines(5) = "1,2,3,2" : lines(6) = "2,2,1,1"
        Dim f = Solve(Model("endmoment.da", lines))
        Assert.Contains("1.2883e+01 (節点 1 )", f.ToolStripStatusLabel1.Text)
        lines(6) = "2,1,2,1"
        f = Solve(Model("shear.da", lines))
        Assert.Contains("5.7243e+00(要素 2)", f.ToolStripStatusLabel1.Text)
    End Sub
End Class
