' Reads a plane-frame (2D beam) model from a text file, solves it by the stiffness method and
' draws the model and its results in PictureBox1. The model lives in Form-level arrays that all
' routines share. Every node has three degrees of freedom, numbered 3n-2 (x), 3n-1 (y) and 3n
' (rotation), and every array is used from index 1. inputdata fills the arrays. The analysis menu
' then runs band, fmtk, bound, bandmatrix and output1 in that order, leaving displacements in tu
' and end forces in moment, shearforce and axialforce. The Paint handler picks a diagram from
' DrawMode and maps world coordinates through GX and GY, whose zoom and pan the mouse handlers
' change.
Imports System.Drawing.Drawing2D

Partial Public Class Form1

        ''' <summary>
        ''' Upper bounds for the element-indexed and node-indexed arrays; Dim x(n) gives indices
        ''' 0..n, and index 0 is left unused.
        ''' </summary>
        Dim mxne As Integer = 5000 ' max elements
        Dim mxnp As Integer = 5000   ' max nodes
        ''' <summary>
        ''' Three degrees of freedom per node, so DOF-indexed arrays need three times the node
        ''' bound.
        ''' </summary>
        Dim mxnp3 As Integer = 3 * mxnp
        Dim xx(mxnp) As Single ' dim of d.
        Dim yy(mxnp) As Single
        Dim xx1(mxnp) As Single
        Dim yy1(mxnp) As Single
        ''' <summary>
        ''' Band storage of the symmetric global stiffness: tk(i, j) holds K(i, i+j-1), so column 1
        ''' is the diagonal and only the band at and right of it is kept. The second bound limits
        ''' the half-bandwidth ibh.
        ''' </summary>
        Dim tk(mxnp3, mxnp) As Single ' 全体ゼイセイ(K)
        ''' <summary>
        ''' Holds the prescribed support values after input, is zeroed by fmtk, and holds the solved
        ''' displacements once bandmatrix has run.
        ''' </summary>
        Dim tu(mxnp3) As Single     ' 全体 変位ベクトル(D)
        ''' <summary>
        ''' Working right-hand side; bound and the elimination in bandmatrix overwrite it.
        ''' </summary>
        Dim tf(mxnp3) As Single     ' 全体荷重ベクトル(R)
        ''' <summary>
        ''' Keeps the loads as read, so fmtk can restore tf for each analysis and the drawing and
        ''' report routines can show the loads.
        ''' </summary>
        Dim tf0(mxnp3) As Single     ' 全体荷重ベクトル(R)
        ''' <summary>
        ''' Per-DOF support flag; the analysis and the support symbols act on the value 1.
        ''' </summary>
        Dim ifix(mxnp3) As Integer     ' 支点(拘束)

        ''' <summary>
        ''' Node number of each support line, in file order.
        ''' </summary>
        Dim fixno(mxnp) As Integer     ' 支点(拘束)
        Dim ii(mxnp) As Integer          ' node1
        Dim jj(mxnp) As Integer          ' node2
        Dim loadno(mxnp) As Integer    ' 荷重
        ''' <summary>
        ''' Prescribed value of each constrained DOF, kept apart from tu because fmtk clears tu. On
        ''' a rotation DOF it is a joint-stiffness ratio used by bound.
        ''' </summary>
        Dim tu0(mxnp3) As Single     ' 拘束境界

        ''' <summary>
        ''' Material properties are indexed by material number, which elements refer to through mm.
        ''' </summary>
        Dim ee(mxne) As Single         'ヤング率
        Dim aa(mxne) As Single         '断面積
        Dim ai(mxne) As Single         '断面2次モーメント
        Dim np As Integer                       ' # of nodes
        Dim ne As Integer                       ' # of elements
        Dim nb As Integer                       ' # of fix nodes
        Dim nf As Integer                       ' # of load nodes
        ''' <summary>
        ''' Count of equations, set by inputdata and bounding every DOF loop.
        ''' </summary>
        Dim n3 As Integer                       ' np * 3
        ''' <summary>
        ''' Half-bandwidth in DOFs including the diagonal, set by band and used as the column count
        ''' of every row of tk.
        ''' </summary>
        Dim ibh As Integer                      ' bandwidth of Global matrix
        Dim mm(mxne) As Integer ' element type
        Dim nm As Integer   ' number of element type
        Dim maxmoment As Single ' max moment
        Dim maxmomentnode As Integer           ' max moment node no
        Dim maxshearforce As Single ' max shear force
        Dim maxsfelno As Integer
        ''' <summary>
        ''' Column 1 holds the value at an element's first node and column 2 the value at its second
        ''' node; output1 fills these and the diagrams read them.
        ''' </summary>
        Dim moment(mxne, 2) As Single ' element moment
        Dim shearforce(mxne, 2) As Single
        ''' <summary>
        ''' Declared with 21 entries (0..21).
        ''' </summary>
        Dim axfno(21) As Integer           ' axial force section No.
        Dim axialforce(mxne, 2) As Single
        Dim axfmax As Single
        Dim axfmin As Single
        Dim axfcolor(mxne) As Integer

        Dim myfont1 As New Font("Century", 10)
        Dim myfont2 As New Font("Century", 8)
        Dim myfont4 As New Font("Century", 10, FontStyle.Bold)

    ''' <summary>
    ''' Older world-to-pixel mapping used only by deformed and nodedraw; the Paint path uses GX and
    ''' GY instead.
    ''' </summary>
    Dim sx As Single, sy As Single
    Dim xoff As Single, yoff As Single
    Dim dxy As Single    ' max(x or y direction)
    Dim fname As String     ' file name
    Dim name0 As String      ' file name title
    Dim elmflag As Integer = 0
    ''' <summary>
    ''' Set to 1 by deformed; nodedraw draws nothing while it is 0.
    ''' </summary>
    Dim nodeflag As Integer = 0

    ''' <summary>
    ''' One of the strings matched in PictureBox1_Paint; any other value, including the initial
    ''' Nothing, draws no diagram.
    ''' </summary>
    Private DrawMode As String ' 描画モードを切り替える変数

    ' 描画範囲のパラメータ
    Private Xmin As Double   ' 描画領域のX座標最小値
    ''' <summary>
    ''' World bounding box of the nodes, filled by inputdata and again by CalcAutoScale.
    ''' </summary>
    Private Xmax As Double   ' 描画領域のX座標最大値
    Private Ymin As Double   ' 描画領域のY座標最小値
    Private Ymax As Double   ' 描画領域のY座標最大値
    ''' <summary>
    ''' Pixels per world unit at zoom 1, chosen by CalcAutoScale so the whole model fits.
    ''' </summary>
    Private DrawScale As Double   ' スケール値（描画時に使用）
    ''' <summary>
    ''' Xoffset and Yoffset place the model centre at the picture centre; GY adds Yoffset after
    ''' flipping y.
    ''' </summary>
    Private Xoffset As Double   ' X軸オフセット（画面座標へのシフト用）
    Private Yoffset As Double   ' Y軸オフセット（必要なら利用）
    ''' <summary>
    ''' zoom multiplies DrawScale in GX and GY; deltax and deltay are pixel shifts added after
    ''' scaling, changed by middle-button panning and by zoom-about-cursor.
    ''' </summary>
    Private zoom As Double = 1.0 ' ズーム倍率（初期値1）
    Private deltax As Double = 0.0
    Private deltay As Double = 0.0
    Private lastMouse As Point
    Private isDragging As Boolean = False
    ''' <summary>
    ''' Node or element under the mouse, 0 meaning none; MouseMove sets them and Paint draws the
    ''' matching value label.
    ''' </summary>
    Private hoverNode As Integer = 0
    Private hoverElement As Integer = 0
    Private hoverRadius As Integer = 10 ' クリック判定の半径（ピクセル単位）


    ''' <summary>
    ''' Keeps display and analysis disabled until a model has been loaded.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        'メニュー制御
        PictureBox1.BackColor = Color.White
        ' Gives the picture box focus, since mouse-wheel messages go to the focused control.
        PictureBox1.Focus()
        表示PToolStripMenuItem.Enabled = False
        解析AToolStripMenuItem.Enabled = False
    End Sub


    'データ読み込み
    Private Sub 読み込みRToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 読み込みRToolStripMenuItem.Click
        ' Loading a file returns the view to the undeformed element drawing; a cancelled dialog
        ' leaves everything unchanged.
        inputdata()
        cntno = 20
    End Sub

    ''' <summary>
    ''' Reads one model in a fixed order of whitespace-separated values: five counts (nodes,
    ''' elements, materials, supports, loads), np node lines, ne element lines, nm material lines,
    ''' nb support lines, nf load lines, then a title. Each list must follow the previous one
    ''' exactly. A successful read enables analysis, refits the view and repaints.
    ''' </summary>
    Public Sub inputdata()
        Dim n1 As Integer
        Dim xi As Single, yi As Single
        Dim ielm As Integer
        Dim ipno As Integer, matno As Integer
        Dim ixx As Integer, ifxi As Integer, ixy As Integer
        Dim ifxj As Integer
        Dim ipno2 As Integer, fx As Single, fy As Single, mo As Single
        '   ------ FILE選択 -------
        OpenFileDialog1.Filter = "データファイル(*.da)|*.da*"

        ' Everything below runs only when a file was chosen; on cancel the previous model stays
        ' loaded.
        If OpenFileDialog1.ShowDialog = DialogResult.OK Then
            fname = OpenFileDialog1.FileName

            ' File number 1 is shared with output1, and each closes it before the other opens it.
            ' A load that failed part-way left it open, so it is closed here first.
            FileClose(1)
            ' Input reads comma- or space-separated fields from this handle in sequence, so the
            ' file layout must match the read order exactly.
            FileOpen(1, fname, OpenMode.Input)

            '  ------ データ入力 --------
            Input(1, np)
            ' nm must be at least 1; the check comes after the node list has been read.
            Input(1, ne)
            Input(1, nm)
            Input(1, nb)
            Input(1, nf)

            ' Three DOFs per node; for example 10 nodes give 30 equations.
            n3 = 3 * np

            ' Clears only the first n3 DOFs; entries past n3 from a larger earlier model stay, and
            ' no analysis loop reads them.
            For n1 = 1 To n3  '全体 変位ベクトル 初期化 & 拘束情報初期化
                ifix(n1) = 0
                tu(n1) = 0
                tu0(n1) = 0
                tf(n1) = 0
                tf0(n1) = 0
            Next

            '節点
            Xmax = -1.0E+20
            ' Start values that any real coordinate replaces; CalcAutoScale computes the same
            ' bounds again afterwards.
            Xmin = 1.0E+20
            Ymax = -1.0E+20
            Ymin = 1.0E+20


            ' Each node line is number, x, y, and the number must equal its position in the list.
            For n1 = 1 To np
                Input(1, ipno) : Input(1, xi) : Input(1, yi)
                xx(n1) = xi  '座標読み込み
                yy(n1) = yi
                If xx(n1) > Xmax Then Xmax = xx(n1)  '最大最小チェック
                If yy(n1) > Ymax Then Ymax = yy(n1)
                If xx(n1) < Xmin Then Xmin = xx(n1)
                If yy(n1) < Ymin Then Ymin = yy(n1)

                ' A node out of sequence shows its number and then ends the application with End.
                If ipno <> n1 Then
                    MessageBox.Show("節点データエラー  節点No= " & ipno) : End
                End If
            Next
            '材料特性値パラメータ
            If nm = 0 Then MessageBox.Show("データエラー(材料数) 要素No.= " & nm) : FileClose(1) : Exit Sub
            '要素
            For n1 = 1 To ne
                ' Element line is number, node 1, node 2, material. ii and jj are indexed by
                ' position, while mm is indexed by the number as read, because the sequence check
                ' comes after the read.
                Input(1, ielm) : Input(1, ii(n1)) : Input(1, jj(n1)) : Input(1, mm(ielm))
                If ielm <> n1 Then
                    MessageBox.Show("要素データエラー  要素No= " & ielm) : Stop
                End If
            Next
            ' Clears the previous model's materials, so that a number with no record here stays zero.
            Array.Clear(ee, 0, ee.Length) : Array.Clear(aa, 0, aa.Length) : Array.Clear(ai, 0, ai.Length)
            ' Material line is number, Young's modulus, area, second moment of area; the line's
            ' own number, not its position, chooses the slot, so materials may appear in any
            ' order.
            For n1 = 1 To nm
                Input(1, matno) : Input(1, ee(matno)) : Input(1, aa(matno)) : Input(1, ai(matno))
            Next

            '拘束情報
            For n1 = 1 To nb
                ' Support line is node, x flag, x value, y flag, y value, rotation flag, rotation
                ' value. Node 4, for example, writes DOFs 10, 11 and 12.
                Input(1, ixx) : Input(1, ifxi) : Input(1, fx) : Input(1, ixy) : Input(1, fy) : Input(1, ifxj) : Input(1, mo)
                ifix(3 * ixx - 2) = ifxi
                tu(3 * ixx - 2) = fx
                ifix(3 * ixx - 1) = ixy
                tu(3 * ixx - 1) = fy
                ifix(3 * ixx) = ifxj
                tu(3 * ixx) = mo

                ' Copies the prescribed values before fmtk clears tu; bound and the report read
                ' them from tu0.
                tu0(3 * ixx - 2) = tu(3 * ixx - 2)
                tu0(3 * ixx - 1) = tu(3 * ixx - 1)
                tu0(3 * ixx) = tu(3 * ixx)
                fixno(n1) = ixx
            Next

            ' Load line is node, fx, fy, moment. Values are assigned rather than added, so a node
            ' listed twice keeps only its last line.
            If nf <> 0 Then '荷重がある場合だけ実施
                For n1 = 1 To nf
                    Input(1, ipno2) : Input(1, fx) : Input(1, fy) : Input(1, mo)
                    tf(3 * ipno2 - 2) = fx
                    tf0(3 * ipno2 - 2) = fx
                    tf(3 * ipno2 - 1) = fy
                    tf0(3 * ipno2 - 1) = fy
                    tf(3 * ipno2) = mo
                    tf0(3 * ipno2) = mo
                    loadno(n1) = ipno2
                Next
            End If
            ' The title is the last field in the file and is printed at the end of the report.
            Input(1, name0)
            FileClose(1)
            解析AToolStripMenuItem.Enabled = True
            ' Fits the view to the picture box size at the moment of loading; later resizing does
            ' not refit.
            CalcAutoScale()          ' 頂点座標から自動スケール計算
            DrawMode = "ElementDraw"
            PictureBox1.Invalidate()
        End If
    End Sub

    ' -------  バンド幅(bandwidth)を求める サブルーチン --------
    Private Sub band()
        ' Finds the half-bandwidth from the largest node-number gap in any element. For an element
        ' joining nodes 3 and 7 the gap is 4, so ibh = 3 * (4 + 1) = 15 and row i can couple to
        ' DOF i + 14.
        Dim ibs As Integer, ibe As Integer, ieb As Integer, i As Integer
        Dim ib As Integer

        Dim j As Integer, k As Integer

        ' ***** バンド 幅計算
        ib = 0
        ' ib starts at 0, so a model with no elements gives ibh = 3.
        For j = 1 To ne
            i = ii(j) : k = jj(j)
            ibs = i : If k < ibs Then ibs = k
            ibe = i : If k > ibe Then ibe = k
            ieb = ibe - ibs
            If ieb >= ib Then ib = ieb
        Next
        ibh = 3 * (ib + 1)

        ' ibh is also the second dimension of tk and the length of the elimination buffer in
        ' bandmatrix, both sized mxnp.
        If ibh > mxnp Then
            MsgBox(" バンド 幅 (< 1000) ERROR!!  ibh = " & ibh)
            Stop

        End If
    End Sub

    ' ---------------------------------- 要素毎拘束・荷重情報入力 ------------------------------
    Public Function fmtk() As Boolean
        'General Stiffness Matrix K and General vector of disp u and load f
        Dim nn As Integer, ii1 As Integer, i2 As Integer, i As Integer, i3 As Integer, j As Integer, ip As Integer
        ' Clears the band, restores the right-hand side from tf0, and adds each element's 6x6
        ' global stiffness into the upper band of tk. It returns False at the first element whose
        ' material has a zero property and True after all elements are assembled.
        Dim xi As Single, yi As Single, xj As Single, yj As Single
        Dim elen As Single, cxx As Single, cyy As Single, zipx As Single, zipy As Single

        Dim akyy As Single, akzz As Single, zipm As Single, ahh As Single, akll As Single
        Dim eeee As Single, aaaa As Single, ai2 As Single
        ' ------- Set Global Matrix & Load Vector -------
        Dim ix(6) As Integer
        ' Element stiffness in global axes; rows and columns 1-3 belong to node ii and 4-6 to node
        ' jj.
        Dim amk(6, 6) As Single

        ' Only columns 1..ibh are cleared because no other columns are read.
        For i = 1 To n3 '全体マトリックスゼロクリア 及び　荷重ベクトル置き換え
            For j = 1 To ibh
                tk(i, j) = 0
            Next
            ' The solve writes tu from scratch; prescribed values are taken from tu0 in bound.
            tu(i) = 0
            tf(i) = tf0(i)
        Next


        ' Assembly order does not matter because contributions are summed.
        For nn = 1 To ne
            ii1 = ii(nn) : i2 = jj(nn)
            xi = xx(ii1) : yi = yy(ii1)
            xj = xx(i2) : yj = yy(i2)

            ' mm is indexed by element number, as stored by inputdata.
            ip = mm(nn)  ' ip = 材料番号
            eeee = ee(ip)  ' 弾性係数
            aaaa = aa(ip)  ' 断面積
            ai2 = ai(ip)  ' 断面2次モーメント

            ' Returns False before the remaining elements are assembled, and the analysis stops. A
            ' material number that has no record read for it still has zero properties.
            If eeee = 0 Or aaaa = 0 Or ai2 = 0 Then
                MessageBox.Show("材料特性が定義されていません。入力して下さい。")
                Return False
            End If


            ' Direction cosines come from node 1 toward node 2, so swapping an element's nodes
            ' reverses its local axis.
            cxx = xj - xi
            cyy = yj - yi
            elen = Math.Sqrt(cxx ^ 2 + cyy ^ 2)  ' element length
            ' zipm = EA/L, and below akzz = 2EI/L, akyy = 4EI/L, akll = 6EI/L^2 and ahh =
            ' 12EI/L^3. With E = 2e5, A = 10, I = 100 and L = 100 these are 20000, 4e5, 8e5, 12000
            ' and 240.
            zipx = cxx / elen : zipy = cyy / elen : zipm = eeee * aaaa / elen
            akzz = 2 * eeee * ai2 / elen
            akyy = 2 * akzz
            akll = 3 * akzz / elen : ahh = 2 * akll / elen

            ' ----- Element Matrix k
            amk(1, 1) = zipm * zipx * zipx + ahh * zipy * zipy
            ' Lower triangle (row >= column) of the transformed beam stiffness, with c = zipx and
            ' s = zipy. The axial stiffness acts along (c, s) and the bending stiffness across it.
            amk(2, 1) = (zipm - ahh) * zipx * zipy
            amk(2, 2) = zipm * zipy * zipy + ahh * zipx * zipx
            amk(3, 1) = -akll * zipy
            amk(3, 2) = akll * zipx
            amk(3, 3) = akyy
            amk(4, 1) = -zipm * zipx * zipx - ahh * zipy * zipy
            amk(4, 2) = (-zipm + ahh) * zipx * zipy
            amk(4, 3) = akll * zipy
            amk(4, 4) = zipm * zipx * zipx + ahh * zipy * zipy
            amk(5, 1) = (-zipm + ahh) * zipx * zipy
            amk(5, 2) = -zipm * zipy * zipy - ahh * zipx * zipx
            amk(5, 3) = -akll * zipx
            amk(5, 4) = (zipm - ahh) * zipx * zipy
            amk(5, 5) = zipm * zipy * zipy + ahh * zipx * zipx
            amk(6, 1) = -akll * zipy
            amk(6, 2) = akll * zipx
            amk(6, 3) = akzz
            amk(6, 4) = akll * zipy
            amk(6, 5) = -akll * zipx
            amk(6, 6) = akyy
            ' ----- Lower part
            For i = 1 To 6
                ' Copies amk(j, i) into amk(i, j) for j >= i, filling the upper triangle from the
                ' lower one.
                For j = i To 6
                    amk(i, j) = amk(j, i)
                Next
            Next
            ' -----
            ix(1) = 3 * ii1 - 2 : ix(2) = 3 * ii1 - 1 : ix(3) = 3 * ii1
            ' Maps local DOFs 1-6 to global equation numbers; for nodes 2 and 5 they are 4, 5, 6,
            ' 13, 14, 15.
            ix(4) = 3 * i2 - 2 : ix(5) = 3 * i2 - 1 : ix(6) = 3 * i2
            For i = 1 To 6
                i3 = ix(i)
                For j = 1 To 6
                    ' Band column of global entry (row, column) is column - row + 1. Entries left
                    ' of the diagonal give ip < 1 and are skipped, since symmetry makes them equal
                    ' to stored entries. In the 2-5 example, row 4 with column 15 goes to tk(4,
                    ' 12), which fits because ibh = 12.
                    ip = ix(j) - (i3 - 1)
                    If ip >= 1 Then
                        tk(i3, ip) = tk(i3, ip) + amk(i, j)
                    End If
                Next
            Next
        Next
        ' A True return lets the caller go on to bound and the solve.
        Return True
    End Function


    ' ************************************************************************************************
    ' *******************************************      VECTOR BOUND     *******************************
    Public Sub bound()
        'Vector BOUND setting
        Dim i As Integer, m1 As Integer, nc As Integer, i1 As Integer, j As Integer

        ' Applies supports to the assembled band in place. A translational DOF with flag 1 is
        ' removed from the coupling, and the row is set so the solve returns its prescribed value.
        ' A rotational DOF with flag 1 and a nonzero ratio gets a rigid or semi-rigid joint
        ' spring. Rotation flags with a zero ratio change nothing, so that rotation stays free.
        Dim u0 As Single, dis As Single
        Dim ipp As Integer, nn As Integer, ii1 As Integer, i2 As Integer
        Dim xi As Single, yi As Single, xj As Single, yj As Single
        Dim cxx As Single, cyy As Single, elen As Single

        Dim k0 As Single

        ' ---------------- 境界条件(FIXD)を満たす下記の操作が行われる
        ' -- Replace tk(m1,1) by a 'BIG NO.' & tf(m1)=u(m1) for every fixed value
        ' -- if u(m1)=0 , just replace tk(m1,1)&tf(m1)=0
        ' -- if u(m1)<>0 , and a bar element

        m1 = ibh - 1
        ' Must run after fmtk and before bandmatrix, because it edits the assembled tk and tf.
        For i = 1 To n3
            nc = ifix(i) ' bc No
            ' DOFs whose number is not a multiple of 3 are translations.
            If nc = 1 And i Mod 3 <> 0 Then
                u0 = tu0(i)
                ' i1 is the distance from DOF i, out to m1 = ibh - 1. A row j above i stores its
                ' coupling to i at tk(j, i1 + 1), and a row j below i is stored in row i at the
                ' same column. With i = 4, for example, rows 3 and 5 use tk(3, 2) and tk(4, 2).
                For i1 = 1 To m1
                    j = i - i1 ' j = p1 - p2
                    ' Moves the known term K(j, i) * u0 to the right-hand side, then zeroes the
                    ' coupling. A single-line If with colons guards every statement on the line.
                    If j >= 1 Then tf(j) = tf(j) - tk(j, i1 + 1) * u0 : tk(j, i1 + 1) = 0
                    j = i + i1 ' j = p1 + p2
                    ' Zeroes the same coupling from the side of row i, after moving its term to
                    ' row j's right-hand side.
                    If j <= n3 Then tf(j) = tf(j) - tk(i, i1 + 1) * u0 : tk(i, i1 + 1) = 0
                Next
                ' The diagonal becomes 1 and the right-hand side u0, so this row no longer couples
                ' to any other DOF and the solve returns u0.
                tk(i, 1) = 1 : tf(i) = u0
            End If

            ' Rotation DOFs: tu0 is a joint-stiffness ratio here, not a prescribed angle.
            If nc = 1 And i Mod 3 = 0 Then '回転拘束条件
                u0 = tu0(i)
                dis = u0       ' fixed dis
                If dis <> 0 Then
                    ' Exact, because i is a multiple of 3 here.
                    nn = CInt(i / 3)
                    For j = 1 To ne
                        ii1 = ii(j) : i2 = jj(j)
                        If ii1 = nn Or i2 = nn Then
                            ipp = j
                        End If
                    Next
                    ii1 = ii(ipp) : i2 = jj(ipp)
                    xi = xx(ii1) : yi = yy(ii1)
                    xj = xx(i2) : yj = yy(i2)
                    cxx = xj - xi : cyy = yj - yi
                    elen = Math.Sqrt(cxx ^ 2 + cyy ^ 2)  ' element langth
                    ' A ratio of exactly 1 overwrites the diagonal with a very large stiffness and
                    ' a zero right-hand side, which drives the rotation to almost zero.
                    If dis = 1.0 Then '剛体
                        tk(i, 1) = 1.0E+20
                        tf(i) = 0
                    Else '半剛体
                        ' Spring k0 = r / (1 - r) * 6EI/L, added to the rotational diagonal. r =
                        ' 0.5 gives 6EI/L and r = 0.75 gives 18EI/L.
                        k0 = dis / (1.0 - dis) * 6 * ee(mm(ipp)) * ai(mm(ipp)) / elen
                        tk(i, 1) = tk(i, 1) + k0
                        tf(i) = 0
                    End If
                End If
            End If
        Next
    End Sub

    ' ---------- 要素方向余弦 & Matrix for calculation of element force ----------
    Public Sub bandmatrix()
        ' 平面ラーメンのFEM解析を行う
        ' * BEAM/FRAME ELEMENT
        '  ****   SUBROUTINE  MATRIX ****
        Dim l2 As Integer, i As Integer
        ' Solves the banded system by forward elimination without pivoting and then back
        ' substitution into tu. Each pivot row i is divided by its diagonal, so after elimination
        ' every row has a unit diagonal. The row's original band is saved in h first, because
        ' h(l1) = K(i, ii1) = K(ii1, i) by symmetry is the multiplier for row ii1.
        Dim j As Integer, k As Integer, l1 As Integer, ii1 As Integer, i2 As Integer
        Dim ipp As Single
        ' Holds the pivot row before normalisation; it is indexed up to ibh.
        Dim h(mxnp) As Single


        ' The last row needs no elimination; it is divided during back substitution.
        For i = 1 To n3 - 1  'nas-1
            ' tf(i) and the band are divided by the same diagonal, which tk(i, 1) still holds here
            ' because column 1 is not part of the inner loop.
            tf(i) = tf(i) / tk(i, 1) '剛性マトリクスをバンド幅で記述する（0も記述）
            For j = 2 To ibh
                h(j) = tk(i, j)
                tk(i, j) = tk(i, j) / tk(i, 1)  '剛性マトリクスをバンド幅で記述する（0も記述）
            Next
            ' k is the last row within reach of row i's band. The loop bounds are fixed on entry,
            ' so the reuse of l2 inside the loop does not change them.
            l2 = i + 1 : k = ibh + i - 1
            For ii1 = l2 To k
                ' l1 is the band column of row i that couples it to row ii1.
                l1 = ii1 - i + 1
                If ii1 <= n3 Then '一旦 下三角部の格子を作る（配列次数はbandwidth）
                    ' Count of row ii1's band entries that overlap row i's band. For ibh = 6, i =
                    ' 1 and ii1 = 3 it is 4, so tk(3, 1..4) is updated from tk(1, 3..6).
                    l2 = ibh + i - ii1
                    For j = 1 To l2
                        i2 = l1 + j - 1
                        tk(ii1, j) = tk(ii1, j) - h(l1) * tk(i, i2)
                    Next
                    tf(ii1) = tf(ii1) - h(l1) * tf(i)
                End If
            Next
        Next

        ' The last row is still unnormalised, so it is divided here. The rows above have unit
        ' diagonals: tu(i) = tf(i) - sum over j of tk(i, j) * tu(i + j - 1).
        tu(n3) = tf(n3) / tk(n3, 1)
        ' Goes upward because each row needs the unknowns below it first.
        For ii1 = n3 - 1 To 1 Step -1
            ipp = 0.0
            For j = 2 To ibh
                i2 = ii1 + j - 1
                If i2 <= n3 Then ipp = ipp + tk(ii1, j) * tu(i2)
            Next
            tu(ii1) = tf(ii1) - ipp
        Next

    End Sub

    ' ---------------------------------------------------------------------------------------------------
    ' ------- Output Results Data
    ' ---------------------------------------------------------------------------------------------------
    Public Sub output1()
        ' ********** 要素の モ－メントの値を計算し、結果をファイルに出力する。**
        ' ---------- 要素方向余弦 & Matrix for calculation of element force ----------
        Dim aaa(6, 6) As Single
        ' Writes the report to Rm2DResults.txt and finds each element's local end forces, f = k' *
        ' T * u, storing them for the diagrams. It also tracks the largest translation, end
        ' moment, end shear and start-end axial force, and shows them in the status bar. It needs
        ' tu from bandmatrix.
        Dim bbb(6, 6) As Single
        Dim ukk(6) As Single
        Dim vkk(6) As Single
        Dim fkk(6) As Single
        Dim ix(6) As Integer
        Dim ipp As Integer

        Dim i As Integer, xi As Single, yi As Single
        Dim maxvalue As Single, ipmax As Integer

        Dim k As Integer
        Dim i2 As Integer
        Dim kp As Integer, xj As Single, yj As Single, cxx As Single, cyy As Single, elen As Single
        Dim eeee As Single, aaaa As Single, ai2 As Single, zipx As Single, zipy As Single
        Dim akyy As Single, akzz As Single, zipm As Single, akll As Single, akrr As Single
        Dim wx As Single, i3 As Integer, ip2 As Integer
        Dim axfc As Integer, axfcmin As Integer

        ' A relative name, so the file is created in the current working directory and replaced on
        ' every run.
        Const filepath = "Rm2DResults.txt"
            ' Handle 1 is also used by inputdata, so this file must be closed before another load.
            FileOpen(1, filepath, OpenMode.Output)

            '------  出力データイメージ
            Print(1, "************************************************", vbCrLf)
            Print(1, "*                                              *", vbCrLf)
            Print(1, "*      === 平面ラーメンの有限要素解析 ===      *", vbCrLf)
            Print(1, "*                   Ver.1.05 (2025/09)         *", vbCrLf)
            Print(1, "*    ==  DATE & TIME " & Now & " == " & Space(4) & "*", vbCrLf)
            Print(1, "*    == Copyright(C) 2025-  K. M.          ==  *", vbCrLf)
            Print(1, "*                                              *", vbCrLf)
            Print(1, "************************************************", vbCrLf)
            Print(1, vbCrLf)
            Print(1, "File name ==> " & fname & Space(4), vbCrLf)
            Print(1, vbCrLf)
            Print(1, "総 節 点 数    = " & np, vbCrLf)
            Print(1, "総 要 素 数    = " & ne, vbCrLf)
            Print(1, "総 材 料 数    = " & nm, vbCrLf)
            Print(1, "拘 束 節 点 数 = " & nb, vbCrLf)
            Print(1, "荷 重 節 点 数 = " & nf, vbCrLf)
            Print(1, vbCrLf)
            Print(1, " " & "節点" & "         x座標         y座標", vbCrLf)
            For i = 1 To np
                Print(1, Space(3) & Format(i, "###"), Format(xx(i), "0.0000e+00"), Format(yy(i), "0.0000e+00"), vbCrLf)
            Next
            Print(1, vbCrLf)
            Print(1, " " & "材料番号    ヤング率      断面積     断面二次モーメント", vbCrLf)
            For i = 1 To nm
                Print(1, SPC(2), Format(i, "####"), Format(ee(i), "0.0000e+00"), Format(aa(i), "0.0000e+00"), Format(ai(i), "0.0000e+00"), vbCrLf)
            Next
            Print(1, vbCrLf)
            Print(1, " " & "要素番号  " & "Node1         " & "Node2      " & "材料番号", vbCrLf)
            For i = 1 To ne
                Print(1, SPC(2), Format(i, "####"), Format(ii(i), "####"), Format(jj(i), "####"), Format(mm(i), "####"), vbCrLf)
            Next
            '拘束と荷重は必要な場合だけ印字する(境界条件の項目として)
            Print(1, vbCrLf)
            Print(1, vbCrLf)
            Print(1, " ======= 拘  束  条  件 =======", vbCrLf)
            Print(1, "節点番号" & "   x拘束" & "   x拘束量" & "   y拘束" & "   y拘束量" & "   角度拘束" & "   接合強さ", vbCrLf)

            ' Only nodes with at least one nonzero flag are listed.
            For i = 1 To np
                If (ifix(3 * i - 2) <> 0) Or (ifix(3 * i - 1) <> 0) Or (ifix(3 * i) <> 0) Then
                    Print(1, SPC(4), i, Format(ifix(3 * i - 2), "0"), SPC(7), Format(tu0(3 * i - 2), "0.0"), SPC(7),
                          Format(ifix(3 * i - 1), "0"), SPC(7), Format(tu0(3 * i - 1), "0.0"), SPC(9), Format(ifix(3 * i), "0"), SPC(9), Format(tu0(3 * i), "0.0"), vbCrLf)
                End If
            Next
            Print(1, vbCrLf)
            Print(1, vbCrLf)
            Print(1, " ======= 荷  重  条  件 =======", vbCrLf)
            Print(1, "節点番号" & "   x荷重        y荷重          モーメント", vbCrLf)

            For i = 1 To np
                If (tf0(3 * i - 2) <> 0) Or (tf0(3 * i - 1) <> 0) Or (tf0(3 * i) <> 0) Then
                    Print(1, SPC(2), i, SPC(5), Format(tf0(3 * i - 2), "0.0000e+00"), SPC(4), Format(tf0(3 * i - 1), "0.0000e+00"), Format(tf0(3 * i), "0.0000e+00"), vbCrLf)
                End If
            Next
            Print(1, vbCrLf)
            Print(1, SPC(7), "   =========  変       位  ==========", vbCrLf)
            Print(1, " 節点" & "         x-変位        y-変位        角変位", vbCrLf)

            ' Only translations compete for the largest displacement; rotations are printed but
            ' ignored. The >= test lets a later DOF of equal size win.
            maxvalue = 0.0
            For i = 1 To np
                Print(1, SPC(2), i, Format(tu(3 * i - 2), "0.0000e+00"), Format(tu(3 * i - 1), "0.0000e+00"), Format(tu(3 * i), "0.0000e+00"), vbCrLf)
                If System.Math.Abs(tu(3 * i - 2)) >= System.Math.Abs(maxvalue) Then maxvalue = tu(3 * i - 2) : ipmax = i
                If System.Math.Abs(tu(3 * i - 1)) >= System.Math.Abs(maxvalue) Then maxvalue = tu(3 * i - 1) : ipmax = i
            Next

            Print(1, vbCrLf)
            Print(1, vbCrLf)
            Print(1, "     ========   各 要 素 の 力，曲げモーメント =========", vbCrLf, vbCrLf)
            Print(1, "要素番号" & "    Node.1, 2       軸力       せん断力     曲げモーメント", vbCrLf)

            ' Reset here so repeated analyses do not carry old extremes forward.
            maxmoment = 0.0
            maxshearforce = 0.0

            ' For each element the global end displacements are gathered, turned into local axes
            ' by bbb, then multiplied by the local stiffness aaa.
            For kp = 1 To ne
                For i = 1 To 6
                    For k = 1 To 6
                        aaa(i, k) = 0
                        bbb(i, k) = 0
                    Next
                Next

                ' Index variables here differ from fmtk: ip2 and i3 are the element's two node
                ' numbers.
                ip2 = ii(kp) : i3 = jj(kp)
                xi = xx(ip2) : yi = yy(ip2)
                xj = xx(i3) : yj = yy(i3)
                cxx = xj - xi : cyy = yj - yi
                elen = Math.Sqrt(cxx ^ 2 + cyy ^ 2)  ' element langth
                zipx = cxx / elen : zipy = cyy / elen
                ipp = mm(kp)  ' 断面番号
                eeee = ee(ipp) : aaaa = aa(ipp) : ai2 = ai(ipp)

                '**** Element matrix
                zipm = eeee * aaaa / elen
                ' Named differently from fmtk: here akll = 12EI/L^3, akyy = 6EI/L^2, akzz = 4EI/L
                ' and akrr = 2EI/L.
                akll = 12 * eeee * ai2 / elen ^ 3
                akyy = 6 * eeee * ai2 / elen ^ 2
                akzz = 4 * eeee * ai2 / elen
                akrr = 2 * eeee * ai2 / elen

                ' Element Diffection matrix & Matrix of element stiffness
                ' k=(c)(k`)(cの転置行列)
                aaa(1, 1) = zipm
                ' aaa is the symmetric local beam stiffness for the order axial, transverse,
                ' rotation at node 1 and then at node 2; every entry is set explicitly after
                ' clearing.
                aaa(2, 2) = akll
                aaa(3, 3) = akzz
                aaa(4, 4) = zipm
                aaa(5, 5) = akll
                aaa(6, 6) = akzz
                aaa(1, 4) = -zipm : aaa(4, 1) = -zipm
                aaa(2, 3) = akyy : aaa(3, 2) = akyy : aaa(2, 5) = -akll : aaa(5, 2) = aaa(2, 5)
                aaa(2, 6) = akyy : aaa(6, 2) = aaa(2, 6) : aaa(3, 5) = -akyy : aaa(5, 3) = aaa(3, 5)
                aaa(3, 6) = akrr : aaa(6, 3) = aaa(3, 6) : aaa(5, 6) = -akyy : aaa(6, 5) = aaa(5, 6)

                ' kx = cx*kx`*cx`
                ' Variables ヘンカン TOUKEN MATRIX(c)  for calcurated INVERSE MATRIX
                bbb(1, 1) = zipx : bbb(1, 2) = zipy
                ' Rotation T: local axial = c*ux + s*uy and local transverse = -s*ux + c*uy, with
                ' rotations unchanged. An element pointing along +y (c = 0, s = 1) gets axial = uy
                ' and transverse = -ux.
                bbb(2, 1) = -zipy : bbb(2, 2) = zipx
                bbb(3, 3) = 1
                bbb(4, 4) = zipx : bbb(4, 5) = zipy
                bbb(5, 4) = -zipy : bbb(5, 5) = zipx
                bbb(6, 6) = 1
                ' ----- ベクトル変位 ベクトル力 VECTOR u,f
                ix(1) = 3 * ip2 - 2 : ix(2) = 3 * ip2 - 1 : ix(3) = 3 * ip2
                ix(4) = 3 * i3 - 2 : ix(5) = 3 * i3 - 1 : ix(6) = 3 * i3
                ' Global displacements of the element's six DOFs, in the same order as fmtk's ix.
                For i = 1 To 6
                    i2 = ix(i)
                    vkk(i) = tu(i2)
                Next
                ' 要素内節点変位　全体座標系から 要素局所座標系に
                For i = 1 To 6
                    ' ukk = T * vkk, the end displacements in local axes.
                    wx = 0
                    For k = 1 To 6
                        wx = wx + bbb(i, k) * vkk(k)
                    Next
                    ukk(i) = wx
                Next
                ' direction
                For i = 1 To 6
                    ' fkk = aaa * ukk: entries 1 and 4 are axial forces, 2 and 5 shears, 3 and 6
                    ' moments, each in local axes with the sign of the local stiffness.
                    wx = 0.0
                    For k = 1 To 6
                        wx = wx + aaa(i, k) * ukk(k)
                    Next
                    fkk(i) = wx ' 材端力
                Next
                ' Prints two lines per element, one for each end, each led by its node number.
                Print(1, SPC(2), kp, ii(kp), Format(fkk(1), "0.0000e+00"), Format(fkk(2), "0.0000e+00"), Format(fkk(3), "0.0000e+00"), vbCrLf)
                Print(1, SPC(12), jj(kp), Format(fkk(4), "0.0000e+00"), Format(fkk(5), "0.0000e+00"), Format(fkk(6), "0.0000e+00"), vbCrLf, vbCrLf)
                ' Ties go to the later element because the test uses >=.
                If System.Math.Abs(fkk(3)) >= System.Math.Abs(maxmoment) Then maxmoment = fkk(3) : maxmomentnode = ip2
                If System.Math.Abs(fkk(6)) >= System.Math.Abs(maxmoment) Then maxmoment = fkk(6) : maxmomentnode = i3
                moment(kp, 1) = fkk(3) : moment(kp, 2) = fkk(6)
                axialforce(kp, 1) = fkk(1) : axialforce(kp, 2) = fkk(4)  ' Fx1:軸力（始点）、Fx4:軸力（終点）
                shearforce(kp, 1) = fkk(2) : shearforce(kp, 2) = fkk(5)  ' せん断力追加
                ' Largest shear over both ends, recorded by element number.
                If System.Math.Abs(fkk(2)) >= System.Math.Abs(maxshearforce) Then
                    maxshearforce = fkk(2) : maxsfelno = kp  ' せん断力
                End If
                If System.Math.Abs(fkk(5)) >= System.Math.Abs(maxshearforce) Then
                    maxshearforce = fkk(5) : maxsfelno = kp  ' せん断力
                End If
            Next

            ' Extreme axial forces use only each element's start-end value; with one element the
            ' loop does nothing and element 1 sets both.
            axfmax = axialforce(1, 1) : axfmin = axialforce(1, 1) ' axialforce配列で軸力の最大最小を求める
            axfc = 1 : axfcmin = 1
            For i = 2 To ne
                If (axialforce(i, 1) > axfmax) Then
                    axfmax = axialforce(i, 1)
                    axfc = i
                End If
                If (axialforce(i, 1) < axfmin) Then
                    axfmin = axialforce(i, 1)
                    axfcmin = i
                End If
            Next

            ' The larger magnitude wins; on an equal magnitude the positive maximum is kept
            ' because the test is strict.
            Dim maxaxf As Single
            maxaxf = axfmax
            If System.Math.Abs(axfmin) > System.Math.Abs(axfmax) Then
                maxaxf = axfmin
                axfc = axfcmin
            End If

            Print(1, vbCrLf)
            Print(1, "*************************************************", vbCrLf)
            Print(1, SPC(2), name0, SPC(3), Now, vbCrLf)
            Print(1, "*************************************************", vbCrLf)

            FileClose(1)

            Dim exists As Boolean
            exists = My.Computer.FileSystem.FileExists("c:\Program files\hidemaru\hidemaru.exe")
            Dim a As String
            Dim wordpad As String, p1 As Integer, p2 As String
            a = Environ("windir") : p1 = InStr(a, "\") : p2 = Mid(a, 1, p1 - 1)

            If Environ("OS") = "Windows_NT" Then
                wordpad = (p2 & "\Program files\Windows NT\accessories\wordpad ")
            Else
                wordpad = (p2 & "\program files\accessories\wordpad ")
            End If

            ' Summary of the extremes; each value carries the node or element number found above.
            ToolStripStatusLabel1.Text = "最大モーメント= " & Format(maxmoment, "#.####e+00") & " (節点 " & maxmomentnode & " ) ,最大せん断力= " & Format(maxshearforce, "#.####e+00") & "(要素 " & maxsfelno & "), 最大軸力 = " & Format(maxaxf, "#.####e+00") & " (要素 " & axfc & ") ,最大変位 = " & Format(maxvalue, "#.####e+00") & " (節点 " & ipmax & " ) "

        End Sub

    ' *******************************************
    Private Sub PictureBox1_Paint(sender As Object, e As PaintEventArgs) Handles PictureBox1.Paint
        ' Redraws completely on every invalidate from the shared arrays, then draws the hover
        ' label on top. Each mode draws its diagram first and the frame afterwards, so the frame
        ' lines lie over the filled areas.
        Dim g As Graphics = e.Graphics

        ' スムージング設定（見た目向上）
        g.SmoothingMode = SmoothingMode.AntiAlias

        Select Case DrawMode
            Case "ElementDraw"
                DrawFrame2DElement(g)
            Case "DrawDeformedShape"
                DrawDeformedShape(g)
                DrawFrame2DElement(g)
            Case "DrawFrame2DMoment"
                DrawFrame2DMoment(g)
                DrawFrame2DElement(g)
            Case "DrawFrame2DShearForce"
                DrawFrame2DShearForce(g)
                DrawFrame2DElement(g)
            ' The axial-force drawing clears the surface and draws its own nodes, supports and
            ' loads, then the dashed deformed shape is laid over it.
            Case "DrawFrameAxialForce"
                DrawFrameAxialForce(g)
                DrawDeformedShape(g)
        End Select

        ' マウスオーバー時のみ表示する値を描画
        If hoverNode > 0 Then
            ' 節点変位のラベル描画
            Dim x = GX(xx(hoverNode))
            ' The label sits 5 px right of and 40 px above the node so the node stays visible.
            Dim y = GY(yy(hoverNode))
            Dim labelFont As New Font("Arial", 10, FontStyle.Bold)
            Dim labelBrush As New SolidBrush(Color.Red)

            ' Before an analysis tu still holds the prescribed support values from input, so these
            ' are not displacements until the solve has run.
            Dim dx As Double = tu(hoverNode * 3 - 2)
            Dim dy As Double = tu(hoverNode * 3 - 1)
            Dim th As Double = tu(hoverNode * 3)

            Dim labelText As String = "Node " & hoverNode.ToString() & vbCrLf _
                                    & "ux=" & dx.ToString("#.###e+00") & ", uy=" & dy.ToString("#.###e+00") & ", θ=" & th.ToString("#.###e+00")

            g.DrawString(labelText, labelFont, labelBrush, x + 5, y - 40)
            labelFont.Dispose() : labelBrush.Dispose()

        ElseIf hoverElement > 0 Then
            ' 要素中点に値表示（モーメント・せん断力・軸力）
            Dim mid_x = (GX(xx(ii(hoverElement))) + GX(xx(jj(hoverElement)))) / 2
            ' Midpoint in screen coordinates, the same point MouseMove tests for element hover.
            Dim mid_y = (GY(yy(ii(hoverElement))) + GY(yy(jj(hoverElement)))) / 2


            Dim forceFont As New Font("Arial", 12, FontStyle.Bold)
            Dim forceBrush As New SolidBrush(Color.Blue)

            ' End values from output1; before any analysis they are zero or left from the previous
            ' model.
            Dim m1 As Double = moment(hoverElement, 1)
            Dim m2 As Double = moment(hoverElement, 2)
            Dim q1 As Double = shearforce(hoverElement, 1)
            Dim q2 As Double = shearforce(hoverElement, 2)
            Dim n1 As Double = axialforce(hoverElement, 1)
            Dim n2 As Double = axialforce(hoverElement, 2)

            Dim forceText As String = "Elem " & hoverElement.ToString() & vbCrLf & _
                                      "M1=" & m1.ToString("#.###e+00") & ", M2=" & m2.ToString("#.###e+00") & vbCrLf & _
                                      "Q1=" & q1.ToString("#.###e+00") & ", Q2=" & q2.ToString("#.###e+00") & vbCrLf & _
                                      "N1=" & n1.ToString("#.###e+00") & ", N2=" & n2.ToString("#.###e+00")

            g.DrawString(forceText, forceFont, forceBrush, mid_x + 5, mid_y - 40)
            forceFont.Dispose() : forceBrush.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' Fits the nodes' bounding box into the picture less an 80-pixel margin, using one scale for
    ''' both axes so shapes are not distorted, and centres it. For an 800x600 picture with x in
    ''' 0..10 and y in 0..5 the scale is min(720/10, 520/5) = 72, Xoffset = 400 - 360 = 40 and
    ''' Yoffset = 300 + 180 = 480, so (0,0) maps to pixel (40, 480).
    ''' </summary>
    Private Sub CalcAutoScale()
        ' ノード配列 `xx`, `yy` から X, Y 範囲を取得（1-based）
        Xmin = xx(1) : Xmax = xx(1) : Ymin = yy(1) : Ymax = yy(1)
        For i As Integer = 1 To np
            If xx(i) < Xmin Then Xmin = xx(i)
            If xx(i) > Xmax Then Xmax = xx(i)
            If yy(i) < Ymin Then Ymin = yy(i)
            If yy(i) > Ymax Then Ymax = yy(i)
        Next

        ' 領域幅の取得
        Dim dx As Double = Xmax - Xmin
        ' A floor on the extent keeps the division finite when every node shares one x or one y.
        ' For a column with x = 0 and y in 0..10 the x ratio becomes huge, so Min picks 520/10 =
        ' 52.
        If dx < 0.001 Then dx = 0.001
        Dim dy As Double = Ymax - Ymin
        If dy < 0.001 Then dy = 0.001

        ' Forty pixels are left free on each side.
        Dim marginPx As Double = 80.0
        Dim drawWidth As Double = PictureBox1.Width - marginPx
        Dim drawHeight As Double = PictureBox1.Height - marginPx

        ' スケール係数を計算
        DrawScale = Math.Min(drawWidth / dx, drawHeight / dy)

        ' 中央位置を求め，原点を中心にオフセット計算
        Dim centerX As Double = (Xmax + Xmin) / 2.0
        ' Yoffset adds the scaled centre because GY negates y.
        Dim centerY As Double = (Ymax + Ymin) / 2.0

        ' Zoom and pan are not reset, so after a new load the stored zoom and deltas still apply
        ' to the new fit.
        Xoffset = (PictureBox1.Width / 2.0) - DrawScale * centerX
        Yoffset = (PictureBox1.Height / 2.0) + DrawScale * centerY
    End Sub

    ' スケール変換関数(x座標)
    Private Function GX(x As Double) As Single
        ' World x to pixel: scale and zoom about the fitted origin, then the fit offset, then the
        ' pan.
        Return CSng(x * DrawScale * zoom + Xoffset + deltax)
    End Function
    ' スケール変換関数(y座標)
    Private Function GY(y As Double) As Single
        ' y is negated so world y points up on screen, which is why Yoffset adds the scaled
        ' centre.
        Return CSng(-y * DrawScale * zoom + Yoffset + deltay)
    End Function
    ' *******************************************
    ' *** 要素・節点の描画 ***
    Private Sub DrawFrame2DElement(g As Graphics)
        ' Draws element lines with numbered white circles, node dots with blue numbers, then
        ' support symbols and load arrows.
        Dim pen As New Pen(Color.Black, 2)
        Dim nodeFont As New Font("Arial", 10, FontStyle.Regular) ' 番号用フォント

        Dim txtBrushNode As New SolidBrush(Color.Blue)
        Dim txtBrushElem As New SolidBrush(Color.Black)

        ' -------- 要素番号描画（丸の中を白く塗りつぶす）--------
        For i As Integer = 1 To ne
            ' Screen end points of the element, taken through the current zoom and pan.
            Dim pts = New PointF() {
                New PointF(GX(xx(ii(i))), GY(yy(ii(i)))),
                New PointF(GX(xx(jj(i))), GY(yy(jj(i))))
            }
            g.DrawLine(pen, pts(0), pts(1))

            ' 要素中点に番号表示
            Dim midX As Single = (pts(0).X + pts(1).X) / 2 + 8 ' 8は適宜調整
            ' Shifted 8 px right and up from the midpoint so the number's circle does not hide the
            ' line.
            Dim midY As Single = (pts(0).Y + pts(1).Y) / 2 - 8 ' 8は適宜調整
            Dim nText As String = i.ToString()
            Dim elemRadius As Single = 7

            ' 丸を白く塗りつぶす
            g.FillEllipse(Brushes.White, midX - elemRadius, midY - elemRadius, elemRadius * 2, elemRadius * 2)
            ' 丸の縁を黒く
            g.DrawEllipse(Pens.Black, midX - elemRadius, midY - elemRadius, elemRadius * 2, elemRadius * 2)

            ' 文字列の幅・高さを取得
            Dim textSize = g.MeasureString(nText, nodeFont)
            Dim textX = midX - textSize.Width / 2
            Dim textY = midY - textSize.Height / 2
            ' 番号を黒色で中央に描画
            g.DrawString(nText, nodeFont, txtBrushElem, textX, textY)
        Next

        ' 節点と節点番号を描画
        For jp As Integer = 1 To np
            Dim px = GX(xx(jp))
            Dim py = GY(yy(jp))

            ' 丸を塗りつぶす（小さめ半径）
            Dim r As Single = 3
            g.FillEllipse(Brushes.Black, px - r, py - r, r * 2, r * 2)

            ' 節点番号（ずらした位置に文字描画）
            g.DrawString(jp.ToString(), nodeFont, txtBrushNode, px + 6, py + 6)  ' オフセットを大きめに
        Next

        ' 境界条件（支点）と荷重条件の描画
        DrawSupports(g)  ' 支点の描画
        DrawLoads(g)     ' 荷重条件の描画

    End Sub

    ''' <summary>
    ''' Draws a symbol per node from the exact combination of flags equal to 1: x only gives a
    ''' triangle opening to the left, y only a triangle opening downward, rotation only a red
    ''' circle, and all three both triangles. A joint with a nonzero rotation value also gets a
    ''' square.
    ''' </summary>
    Private Sub DrawSupports(g As Graphics)
        Dim triH As Single = 12.0  ' 三角形の高さ
        Dim px As Single, py As Single

        Dim isXConstrained As Boolean
        Dim isyConstrained As Boolean
        Dim isThetaConstrained As Boolean


        For nodeId As Integer = 1 To np  ' すべてのノードをチェック
            px = GX(xx(nodeId))
            py = GY(yy(nodeId))


            ' 拘束条件の確認
            isXConstrained = ifix(3 * nodeId - 2) = 1
            ' Only flags equal to 1 count, the same value bound acts on.
            isyConstrained = ifix(3 * nodeId - 1) = 1
            isThetaConstrained = ifix(3 * nodeId) = 1

            ' 水平支点
            If isXConstrained AndAlso Not isyConstrained AndAlso Not isThetaConstrained Then
                ' Side of an equilateral triangle whose height is triH: 2 * 12 / sqrt(3) is about
                ' 13.9 px.
                Dim h As Single = 2 * triH / Math.Sqrt(3.0) ' 正三角形の底辺
                Dim triangle2 As PointF() = {
                  New PointF(px, py),       ' 支点座標
                  New PointF(px - triH, py - (h / 2)),
                  New PointF(px - triH, py + (h / 2))
              }
                g.DrawPolygon(Pens.Blue, triangle2)
            End If

            ' 垂直支点
            If isyConstrained AndAlso Not isXConstrained AndAlso Not isThetaConstrained Then
                ' The same side length, used here as the base width under the node.
                Dim w As Single = 2 * triH / Math.Sqrt(3.0)
                Dim triangle As PointF() = {
                  New PointF(px, py),           ' 支点座標
                  New PointF(px - w / 2, py + triH),
                  New PointF(px + w / 2, py + triH)
              }
                g.DrawPolygon(Pens.Blue, triangle)
            End If

            ' ピン支点
            If isThetaConstrained AndAlso Not isXConstrained AndAlso Not isyConstrained Then
                ' Circle of radius triH centred on the node.
                g.DrawEllipse(Pens.Red, px - triH, py - triH, 2 * triH, 2 * triH)
            End If

            ' X・Y・回転すべて拘束
            If isXConstrained AndAlso isyConstrained Then
                If isThetaConstrained Then
                    ' 三角形の頂点（正三角形）
                    Dim h As Single = 2 * triH / Math.Sqrt(3.0)
                    Dim triangle1 As PointF() = {
                  New PointF(px, py),       ' 支点座標
                  New PointF(px - triH, py - (h / 2)),
                  New PointF(px - triH, py + (h / 2))
              }

                    g.DrawPolygon(Pens.Blue, triangle1)

                    Dim triangle2 As PointF() = {
                  New PointF(px, py),           ' 支点座標
                  New PointF(px - h / 2, py + triH),
                  New PointF(px + h / 2, py + triH)
              }
                    g.DrawPolygon(Pens.Blue, triangle2)
                End If
            End If

            ' Marks a node held in x or y whose rotation carries a rigid or semi-rigid joint
            ' ratio.
            If isXConstrained OrElse isyConstrained Then
                ' Squares of side 1.5 * triH = 18 px are centred on the node.
                If isThetaConstrained AndAlso tu0(3 * nodeId) <> 0 Then
                    g.DrawRectangle(Pens.Black, CSng(px - 0.75 * triH), CSng(py - 0.75 * triH), CSng(1.5 * triH), CSng(1.5 * triH))
                End If
            End If
        Next
    End Sub

    ' 荷重条件の描画
    Private Sub DrawLoads(g As Graphics)
        ' Draws each nonzero in-plane load as an arrow ending at its node, scaled so the largest
        ' load is 10% of the picture height; moment loads are not drawn. With a 600 px picture and
        ' a largest load of 50, scl = 1.2 px per unit, and a load of (30, -40) gives a 60 px
        ' arrow.
        Dim maxLoad As Double = 0
        Dim scl As Double
        ' 荷重の最大値を計算してスケールを求める
        For nodeId As Integer = 1 To np
            Dim fx As Double = tf0(3 * nodeId - 2)  ' x方向の荷重
            Dim fy As Double = tf0(3 * nodeId - 1)  ' y方向の荷重
            Dim loadMagnitude As Double = Math.Sqrt(fx * fx + fy * fy)  ' 荷重の大きさ（ベクトルの長さ）
            If loadMagnitude > maxLoad Then maxLoad = loadMagnitude ' 最大荷重をチェック
        Next

        ' With no in-plane loads the scale stays finite and no arrow is drawn.
        If maxLoad = 0 Then maxLoad = 1  ' 最大荷重が0の場合，デフォルトで1に設定
        ' The scale is based on picture height only and ignores zoom, so arrow lengths stay fixed
        ' while zooming.
        scl = PictureBox1.Height * 0.1 / maxLoad  ' 荷重を配置する領域に合わせたスケールファクター

        Dim arrowPen As Pen = New Pen(Color.Red, 2)  ' 赤色で少し太いペン
        Dim adjustCap As New AdjustableArrowCap(6, 6)  ' 矢印の頭の大きさを調整
        adjustCap.MiddleInset = 3  ' 矢印の頭のサイズを調整
        arrowPen.CustomEndCap = adjustCap  ' 矢印の頭を設定

        ' 節点における荷重条件を表示
        For nodeId As Integer = 1 To np
            Dim fx As Double = tf0(3 * nodeId - 2)  ' x方向の荷重
            Dim fy As Double = tf0(3 * nodeId - 1)  ' y方向の荷重

            ' 荷重が0でない場合，荷重を矢印で表示
            If fx <> 0 OrElse fy <> 0 Then
                Dim px As Single = GX(xx(nodeId)),
            py As Single = GY(yy(nodeId))
                Dim dx As Single = CSng(fx * scl)
                ' Screen y grows downward, so the y load is negated to keep an upward load
                ' pointing up.
                Dim dy As Single = CSng(-fy * scl) ' Y方向はGYで反転済みなので反転する

                g.DrawLine(arrowPen, px - dx, py - dy, px, py)  ' 矢印の描画
            End If
        Next
    End Sub

    ' *********************************************************************************************
    Private Sub DrawFrame2DMoment(g As Graphics)
        ' ********** 要素の モ－メントの値を図で表示し、また値を表示する。**
        Dim maxMom As Double = 0
        ' Finds the largest end moment by magnitude and the node where it occurs, then draws a
        ' translucent quadrilateral per element from the line out to the two end ordinates. The
        ' largest moment is drawn at 10% of the picture height, and the value is linear between
        ' the ends. Ties keep the first one found, because the tests are strict.
        Dim maxElemNodeId As Integer = 0
        ' Both ends are checked, so the stored node is the end where the peak occurs.
        For elementNo As Integer = 1 To ne

            Dim M1 As Double = Math.Abs(moment(elementNo, 1))
            Dim M2 As Double = Math.Abs(moment(elementNo, 2))

            If M1 > maxMom Then
                maxMom = M1
                maxElemNodeId = ii(elementNo) ' Start node of element
            End If
            If M2 > maxMom Then
                maxMom = M2
                maxElemNodeId = jj(elementNo) ' End node of element
            End If
        Next
        ' A diagram of all zero moments keeps the scale finite and draws flat shapes.
        If maxMom = 0 Then maxMom = 1 ' Avoid division by zero

        ' Adjust the scale factor for drawing the calculated values
        Dim scl As Double = PictureBox1.Height * 0.1 / maxMom
        ' Draw moment diagrams for each element
        For elementNo As Integer = 1 To ne
            ' Node numbers of the element's two ends.
            Dim ipt As Integer = ii(elementNo)
            Dim ipt2 As Integer = jj(elementNo)

            Dim M1 As Single = moment(elementNo, 1)
            Dim M2 As Single = moment(elementNo, 2)

            Dim x1 As Single = GX(xx(ipt))
            Dim y1 As Single = GY(yy(ipt))
            Dim x2 As Single = GX(xx(ipt2))
            Dim y2 As Single = GY(yy(ipt2))

            ' Calculate the perpendicular direction of the element line to scale the normal
            Dim dx As Single = x2 - x1
            Dim dy As Single = y2 - y1
            Dim elementLength As Single = CSng(Math.Sqrt(dx * dx + dy * dy))

            If elementLength <> 0 Then
                ' Unit vector along the element direction
                Dim dirX As Single = dx / elementLength
                Dim dirY As Single = dy / elementLength

                ' Perpendicular unit vector (rotate by -90 degrees)
                Dim perpX As Single = dirY
                ' (dirY, -dirX) in screen axes. An element drawn left to right has direction (1,
                ' 0) and offset direction (0, -1), so a positive moment is plotted above it.
                Dim perpY As Single = -dirX

                ' Scale the moments to the height of the PictureBox
                Dim moment1Scaled As Single = CSng(M1 * scl)
                ' Each ordinate keeps its sign, so ends with opposite signs give a crossing shape.
                Dim moment2Scaled As Single = CSng(M2 * scl)

                ' Calculate the points for the moment diagram polygon
                Dim points() As PointF = {
                New PointF(x1, y1),                             ' Start point of the element
                New PointF(x1 + perpX * moment1Scaled, y1 + perpY * moment1Scaled), ' Moment at the start
                New PointF(x2 + perpX * moment2Scaled, y2 + perpY * moment2Scaled), ' Moment at the end
                New PointF(x2, y2)                             ' End point of the element
            }

                ' Draw the filled polygon to represent the moment diagram
                g.FillPolygon(New SolidBrush(Color.FromArgb(100, Color.Orange)), points)
            End If
        Next
        ' Display the maximum moment on the diagram
        If maxElemNodeId > 0 Then
            ' The label is placed at the node where the peak occurs, not at the element midpoint.
            Dim textX As Single = GX(xx(maxElemNodeId))
            Dim textY As Single = GY(yy(maxElemNodeId))
            Dim txt As String = "M_max = " & maxMom.ToString("#.###e+00")
            g.DrawString(txt, New Font("Arial", 12, FontStyle.Bold), _
                         New SolidBrush(Color.Blue), textX + 5, textY - 15)
        End If

        Dim titleFont As New Font("Arial", 12, FontStyle.Bold)
        g.DrawString("Bending Moment Diagram", titleFont, Brushes.Black, 0.4F * PictureBox1.Width, 0.95F * PictureBox1.Height)

    End Sub

    ' *******************************************
    Private Sub DrawDeformedShape(g As Graphics)
        ' Draws straight dashed lines between amplified displaced node positions, with no
        ' curvature inside elements. The amplification makes the largest translation 5% of the
        ' smaller client dimension in pixels at any zoom, and the peak value is labelled at its
        ' displaced node.
        Dim redPen As New Pen(Color.Red, 2) ' 赤色にして少しボールドな線
        redPen.DashStyle = DashStyle.Dash ' 点線設定

        ' Magnitude combines x and y translation; rotation does not take part.
        Dim maxDisp = 0.0, nodeIdMax As Integer = 1
        For i As Integer = 1 To np
            Dim dx As Double = tu(3 * i - 2)  ' x-disp.
            Dim dy As Double = tu(3 * i - 1)  ' y-disp.
            Dim mag As Double = Math.Sqrt(dx * dx + dy * dy)
            If mag > maxDisp Then
                maxDisp = mag
                nodeIdMax = i
            End If
        Next
        ' Keeps alpha finite when nothing moves; the drawn shape then equals the original.
        If maxDisp <= 0 Then maxDisp = 1

        ' For an 800x600 client area this is 30 px.
        Dim maxOffset As Double = 0.05 * System.Math.Min(PictureBox1.ClientSize.Width, PictureBox1.ClientSize.Height)
        ' Includes zoom, so the amplified offset stays the same number of pixels when zooming.
        Dim scl As Double = DrawScale * zoom
        If scl <= 0 Then scl = 1
        ' World amplification factor. With DrawScale 72, zoom 1 and a peak of 0.02, alpha = 30 /
        ' 1.44 = 20.8, and the peak node moves 0.417 world units, or 30 px.
        Dim alpha As Double = maxOffset / (scl * maxDisp)

        ' Each element is drawn independently, so shared nodes meet because they use the same
        ' displaced coordinates.
        For iElem As Integer = 1 To ne
            Dim endNodes = New Integer() {ii(iElem), jj(iElem)}
            Dim ptxy = New (Double, Double)() {
                (xx(endNodes(0)) + tu(3 * endNodes(0) - 2) * alpha, yy(endNodes(0)) + tu(3 * endNodes(0) - 1) * alpha),
                (xx(endNodes(1)) + tu(3 * endNodes(1) - 2) * alpha, yy(endNodes(1)) + tu(3 * endNodes(1) - 1) * alpha)
            }
            g.DrawLine(redPen, New PointF(GX(ptxy(0).Item1), GY(ptxy(0).Item2)), New PointF(GX(ptxy(1).Item1), GY(ptxy(1).Item2)))
        Next


        ' **** 最大節点変位の表示
        Dim ptxy11 As Single
        ' Places the peak label at the displaced position of the node with the largest
        ' translation.
        ptxy11 = GX(xx(nodeIdMax) + tu(3 * nodeIdMax - 2) * alpha)
        Dim ptxy12 As Single
        ptxy12 = GY(yy(nodeIdMax) + tu(3 * nodeIdMax - 1) * alpha)
        g.DrawString("Def_max = " & maxDisp.ToString("#.###e+00"), New Font("Arial", 12, FontStyle.Bold), Brushes.Blue, ptxy11 + 5, ptxy12 - 15)

        Dim titleFont As New Font("Arial", 12, FontStyle.Bold)
        g.DrawString("Deformed Shape", titleFont, Brushes.Black, 0.45F * PictureBox1.Width, 0.95F * PictureBox1.Height) ' 少し下に表示し見やすくする
    End Sub

    ' *******************************************
    Private Sub DrawFrame2DShearForce(g As Graphics)
        ' ******** 要素のせん断力の値を図で表示し、また値を表示する。 *
        Dim maxShear As Double = 0
        ' Scales and draws a constant-height band per element from its start-end shear only, with
        ' the largest start shear at 10% of the picture height. It uses the same perpendicular as
        ' the moment diagram and labels the peak at its element's midpoint.
        Dim maxElemNo As Integer = 0

        Dim scl As Double

        ' Only column 1 of shearforce is examined, consistent with the constant band below.
        For elementNo As Integer = 1 To ne       ' Loop through all elements
            Dim Q1 As Double = Math.Abs(shearforce(elementNo, 1))
            If Q1 > maxShear Then
                maxShear = Q1
                maxElemNo = elementNo
            End If
        Next
        ' Keeps the scale finite when every start shear is zero.
        If maxShear = 0 Then maxShear = 1
        ' Scale in pixels per force unit; it ignores zoom, as the moment diagram does.
        scl = PictureBox1.Height * 0.1 / maxShear
        ' Calculate shear diagram for each element
        For elementNo As Integer = 1 To ne
            Dim ipt As Integer = ii(elementNo)
            Dim ipt2 As Integer = jj(elementNo)
            ' Shear values at two points of the element
            Dim Q1 As Single = shearforce(elementNo, 1)
            Dim Q2 As Single = Q1 ' assuming shear is constant in the element

            ' Get screen (screen) coordinates
            Dim x1 As Single = GX(xx(ipt))
            Dim y1 As Single = GY(yy(ipt))
            Dim x2 As Single = GX(xx(ipt2))
            Dim y2 As Single = GY(yy(ipt2))

            ' Calculate the direction vector of the element
            Dim dx As Single = x2 - x1
            Dim dy As Single = y2 - y1

            Dim elementLength As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
            If elementLength <> 0 Then
                ' (dy, -dx) / length is the same offset direction as perpX and perpY in the moment
                ' diagram.
                Dim nx As Single = dy / elementLength
                Dim ny As Single = -dx / elementLength

                Dim Q1Scaled As Single = CSng(Q1 * scl)
                Dim Q2Scaled As Single = Q1Scaled

                Dim points() As PointF = {
                New PointF(x1, y1),                       ' Start node
                New PointF(x1 + nx * Q1Scaled, y1 + ny * Q1Scaled), ' End of Q1 (offset)
                New PointF(x2 + nx * Q2Scaled, y2 + ny * Q2Scaled), ' End of Q2 (offset)
                New PointF(x2, y2)                         ' End node
            }

                g.FillPolygon(New SolidBrush(Color.FromArgb(100, Color.Purple)), points)
            End If
        Next

        ' Display the maximum shear force label
        If maxElemNo > 0 Then
            ' Midpoint of the element with the largest start shear, in current screen coordinates.
            Dim mid_x As Single = (GX(xx(ii(maxElemNo))) + GX(xx(jj(maxElemNo)))) / 2
            Dim mid_y As Single = (GY(yy(ii(maxElemNo))) + GY(yy(jj(maxElemNo)))) / 2

            Dim txt As String = "Q_max = " & maxShear.ToString("0.000E00")
            g.DrawString(txt, New Font("Arial", 10, FontStyle.Bold), New SolidBrush(Color.Blue), _
                         mid_x + 5, mid_y - 15)
        End If

        Dim bFont As New Font("Arial", 12, FontStyle.Bold)
        g.DrawString("Shear Force Diagram", bFont, Brushes.Black, 0.45F * PictureBox1.Width, 0.95F * PictureBox1.Height)
    End Sub
    ' *******************************************
    Private Sub DrawFrameAxialForce(g As Graphics)
        ' -------- 描画バッファのクリアおよびスムージング設定 --------
        g.Clear(Color.White)
        ' Clears the surface and colours each element by its start-end axial force in ten bins
        ' from the minimum to the maximum. It then draws element and node numbers, supports, loads
        ' and a colour bar with values. When all axial forces are equal within 1e-5 it draws black
        ' lines and a single value instead.
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' -------- 節点座標変換（一度だけ実施）--------
        Dim nodeGX(np + 1) As Single
        ' Screen positions cached once per paint and indexed by node number.
        Dim nodeGY(np + 1) As Single
        For i As Integer = 1 To np
            nodeGX(i) = GX(xx(i))
            nodeGY(i) = GY(yy(i))
        Next

        ' -------- 軸力の最大・最小値の取得 --------
        Dim minAxf As Double = axialforce(1, 1), maxAxf As Double = axialforce(1, 1)
        ' Uses only start-end values, the same choice as output1's extremes.
        For i As Integer = 2 To ne
            If axialforce(i, 1) < minAxf Then minAxf = axialforce(i, 1)
            If axialforce(i, 1) > maxAxf Then maxAxf = axialforce(i, 1)
        Next

        ' Bins 1..10 index gradColors; entries 0 and 11 stay unset.
        Const NCOLORS As Integer = 10  ' 段階数

        ' グラデーション配列
        Dim gradColors(NCOLORS + 1) As Color
        ' Colours run from the most negative (navy) to the most positive (dark red) axial force.
        gradColors(1) = Color.Navy
        gradColors(2) = Color.Blue
        gradColors(3) = Color.MediumSlateBlue
        gradColors(4) = Color.MediumSeaGreen
        gradColors(5) = Color.SeaGreen
        gradColors(6) = Color.Goldenrod
        gradColors(7) = Color.Orange
        gradColors(8) = Color.OrangeRed
        gradColors(9) = Color.Red
        gradColors(10) = Color.DarkRed

        ' -------- 軸力一定の場合の描画 --------
        If Math.Abs(maxAxf - minAxf) < 0.00001 Then
            ' Without a range the bin formula would divide by zero, so one colour and one value
            ' are shown.
            Dim pen As New Pen(Color.Black, 4)
            For i As Integer = 1 To ne
                g.DrawLine(pen, nodeGX(ii(i)), nodeGY(ii(i)), nodeGX(jj(i)), nodeGY(jj(i)))
            Next
            Dim colorbarX = PictureBox1.Width - 90
            Dim colorbarY = 40
            g.FillRectangle(New SolidBrush(Color.WhiteSmoke), colorbarX - 5, colorbarY - 5, 130, 30)
            g.FillRectangle(New SolidBrush(Color.Black), colorbarX, colorbarY, 20, 20)
            g.DrawRectangle(Pens.Black, colorbarX, colorbarY, 20, 20)
            g.DrawString("Axial Force = " & minAxf.ToString("0.000E+0"), Font, Brushes.Black, colorbarX + 25, colorbarY + 2)
            Exit Sub
        End If

        ' Brush for the element numbers in their circles.
        Dim textB As SolidBrush = New SolidBrush(Color.Black)

        ' -------- 色付きラインによる軸力ダイヤグラム描画 --------
        For i As Integer = 1 To ne
            ' Start-end axial force of the element.
            Dim axfval As Double = axialforce(i, 1)
            ' Maps the force into 1..11 before clamping; CInt rounds halves to even. With a range
            ' of -100..100, 0 gives 6, -50 gives CInt(2.5) + 1 = 3, and 100 gives 11, which is
            ' clamped to 10.
            Dim colorIdx As Integer = CInt(NCOLORS * (axfval - minAxf) / (maxAxf - minAxf)) + 1
            colorIdx = Math.Max(1, Math.Min(NCOLORS, colorIdx))
            Dim axialPen As New Pen(gradColors(colorIdx), 4)
            g.DrawLine(axialPen, nodeGX(ii(i)), nodeGY(ii(i)), nodeGX(jj(i)), nodeGY(jj(i)))

            ' -------- 要素番号をオフセット配置（黒文字＋白塗り円）--------
            Dim txtstL = New PointF(GX(xx(ii(i))), GY(yy(ii(i))))
            Dim txtstR = New PointF(GX(xx(jj(i))), GY(yy(jj(i))))
            Dim offsetX = (txtstL.X + txtstR.X) / 2 + 8
            Dim offsetY = (txtstL.Y + txtstR.Y) / 2 - 8
            Dim elemText = i.ToString()
            Dim circleR As Single = 7
            g.FillEllipse(Brushes.White, offsetX - circleR, offsetY - circleR, circleR * 2, circleR * 2)
            g.DrawEllipse(Pens.Black, offsetX - circleR, offsetY - circleR, circleR * 2, circleR * 2)
            Dim elemSize = g.MeasureString(elemText, Font)
            g.DrawString(elemText, Font, textB, offsetX - elemSize.Width / 2, offsetY - elemSize.Height / 2)

            ' 最大値・最小値付近のみ「+Max」「-Max」表示
            If Math.Abs((axfval - maxAxf) / maxAxf) < 0.0001 Then
                ' The label sits at the element midpoint, which is also where the number circle is
                ' drawn, offset by 8 px.
                g.DrawString("+Max", New Font("Arial", 10, FontStyle.Bold), Brushes.Red, (nodeGX(ii(i)) + nodeGX(jj(i))) / 2, (nodeGY(ii(i)) + nodeGY(jj(i))) / 2)
            ElseIf Math.Abs((axfval - minAxf) / minAxf) < 0.0001 Then
                g.DrawString("-Max", New Font("Arial", 10, FontStyle.Bold), Brushes.Red, (nodeGX(ii(i)) + nodeGX(jj(i))) / 2, (nodeGY(ii(i)) + nodeGY(jj(i))) / 2)
            End If
        Next

        ' -------- 節点番号描画 --------
        Dim nodeBrush As SolidBrush = New SolidBrush(Color.Blue)
        For i As Integer = 1 To np
            Dim px = GX(xx(i))
            Dim py = GY(yy(i))
            Dim r As Single = 3
            g.FillEllipse(Brushes.Black, px - r, py - r, r * 2, r * 2)
            g.DrawString(i.ToString(), Font, nodeBrush, px + 6, py + 6)
        Next

        ' -------- 境界条件・荷重条件の描画 --------
        DrawSupports(g)
        DrawLoads(g)

        ' -------- カラーバーと軸力ラベル表示 --------
        Dim barX = PictureBox1.Width - 100
        ' Colour bar sits 100 px in from the right edge, 40 px from the top, 150 px tall.
        Dim barY = 40
        Dim barH = 150
        Dim cH As Single = barH / NCOLORS
        ' Cells run top to bottom from dark red to navy, so the top cell is the largest force.
        For cIdx As Integer = 1 To NCOLORS
            Dim barB As SolidBrush = New SolidBrush(gradColors(NCOLORS + 1 - cIdx))
            g.FillRectangle(barB, barX, barY + (cIdx - 1) * cH, 20, cH)
            ' Label for each cell: cIdx = 1 gives the maximum and cIdx = 10 the minimum. The
            ' divisor 9 spreads ten labels evenly, so with -100..100 cell 5 reads -100 + 200 * 5 /
            ' 9, about 11.1.
            Dim axfVal As Double = minAxf + (maxAxf - minAxf) * (NCOLORS - cIdx) / (NCOLORS - 1)
            g.DrawString(axfVal.ToString("0.000E+0"), Font, Brushes.Black, barX + 25, barY + (cIdx - 1) * cH)
        Next

        ' -------- 軸力タイトル表示 --------
        Dim axfFont As New Font("Arial", 12, FontStyle.Bold)
        g.DrawString("Axial Force", axfFont, Brushes.Black, barX + 1, barY + (NCOLORS + 1) * cH)
    End Sub
    ' *****************************
    Private Sub PictureBox1_MouseDown(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseDown
        ' Only the middle button starts a pan; other buttons are ignored.
        If e.Button = MouseButtons.Middle Then
            lastMouse = e.Location
            isDragging = True
        End If
    End Sub

    ''' <summary>
    ''' While panning, each move adds the pixel change to deltax and deltay. Otherwise it hit-tests
    ''' nodes first and then element midpoints within hoverRadius pixels, taking the lowest-numbered
    ''' match. It repaints on every move either way.
    ''' </summary>
    Private Sub PictureBox1_MouseMove(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseMove
        If isDragging Then
            deltax += e.X - lastMouse.X
            deltay += e.Y - lastMouse.Y
            lastMouse = e.Location
            PictureBox1.Invalidate()
        Else
            ' Cleared first, so moving away from every target hides the label.
            hoverNode = 0
            hoverElement = 0

            ' 節点マウスオーバー検出
            For i As Integer = 1 To np
                ' Screen position of the node under the current zoom and pan, compared with the
                ' cursor in pixels.
                Dim nx = GX(xx(i))
                Dim ny = GY(yy(i))
                If Math.Sqrt((e.X - nx) ^ 2 + (e.Y - ny) ^ 2) <= hoverRadius Then
                    hoverNode = i
                    Exit For
                End If
            Next

            '節点優先で要素中点が近ければ element hover
            If hoverNode = 0 Then
                ' Elements are tested only when no node is near, so a node wins where both are
                ' close.
                For j As Integer = 1 To ne
                    Dim mid_x = (GX(xx(ii(j))) + GX(xx(jj(j)))) / 2
                    Dim mid_y = (GY(yy(ii(j))) + GY(yy(jj(j)))) / 2
                    If Math.Sqrt((e.X - mid_x) ^ 2 + (e.Y - mid_y) ^ 2) <= hoverRadius Then
                        hoverElement = j
                        Exit For
                    End If
                Next
            End If


            ' 再描画トリガー
            PictureBox1.Invalidate()
        End If
    End Sub

    Private Sub PictureBox1_MouseUp(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseUp
        isDragging = False
    End Sub

    ''' <summary>
    ''' Zooms by a factor of 1.1 per wheel event about the cursor. The world point under the cursor
    ''' is found with the old zoom, and the pan is changed so that point lands on the same pixel.
    ''' With DrawScale 72, Xoffset 40, no pan and the cursor at x = 400 (world 5), zooming in would
    ''' move it to 436, so deltax becomes -36.
    ''' </summary>
    Private Sub PictureBox1_MouseWheel(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseWheel
        Dim zoomFactor As Double = 1.1
        Dim oldZoom As Double = zoom

        If e.Delta > 0 Then
            zoom *= zoomFactor
        Else
            zoom /= zoomFactor
        End If

        ' 新ズーム後にマウスカーソル位置を“ワールド座標の同じ場所”になるよう補正
        Dim cursorScreenX As Double = e.X
        Dim cursorScreenY As Double = e.Y

        ' 元のスケール（ズーム前）で世界座標を取り出す
        Dim worldX = (cursorScreenX - Xoffset - deltax) / (DrawScale * oldZoom)
        ' World y is negated, matching GY.
        Dim worldY = -(cursorScreenY - Yoffset - deltay) / (DrawScale * oldZoom)

        ' 新スケール後の座標系で同じワールド座標がスクリーンのどこに来るか
        Dim newScreenX = worldX * DrawScale * zoom + Xoffset + deltax
        ' Where the same world point would appear with the new zoom and the old pan.
        Dim newScreenY = -worldY * DrawScale * zoom + Yoffset + deltay
        ' The difference becomes the pan correction, which keeps the point under the cursor.
        deltax += cursorScreenX - newScreenX
        deltay += cursorScreenY - newScreenY
        PictureBox1.Invalidate()
    End Sub


    '　*****************************************************************
    ' ---- 変形していない形状に,荷重を加えた時の 変形形状を計算する ---
    Public Sub deformed()
        '  Deformed Shape
        Dim xd(mxnp) As Single, yd(mxnp) As Single, i As Integer

        ' Draws onto a new bitmap that becomes PictureBox1.Image, using the sx, sy, xoff and yoff
        ' mapping. It draws the original frame and then a dotted deflected curve per element in
        ' ten segments: cubic Hermite interpolation for transverse displacement and linear
        ' interpolation for axial. The amplification makes the largest translation 8% of dxy.
        Dim nn As Integer
        Dim dx0 As Single, dx As Single, dy As Single
        ' ********** Display Section *************
        ' ----- BITMAP settings
        bmp = New Bitmap(PictureBox1.Width, PictureBox1.Height)
        ' Image is shown under whatever Paint draws, so both layers can be visible.
        PictureBox1.Image = bmp
        g = Graphics.FromImage(PictureBox1.Image)
        Dim pen1 As New Pen(Color.Black, 2)  '線の色と太さ

        g.Clear(Color.White)

        Dim sfn As Single

        ' Node dots are 1% of the picture width across.
        Dim dota As Single = 0.01 * PictureBox1.Width

        ' ----- Draw initial figure
        Dim ii1 As Integer, jj1 As Integer, x1 As Single, y1 As Single
        Dim x2 As Single, y2 As Single, sx1 As Single, sy1 As Single, sx2 As Single, sy2 As Single
        For i = 1 To ne
            ii1 = ii(i) : jj1 = jj(i)
            x1 = xx(ii1) : y1 = yy(ii1)
            x2 = xx(jj1) : y2 = yy(jj1)
            sx1 = sx * x1 + xoff : sy1 = sy * y1 + yoff
            sx2 = sx * x2 + xoff : sy2 = sy * y2 + yoff
            ' Draw line
            g.DrawLine(pen1, sx1, sy1, sx2, sy2)

            'Draw node 丸を描く
            g.FillEllipse(Brushes.Black, sx1 - dota / 2, sy1 - dota / 2, dota, dota)
        Next

        ' ----- descroption
        Dim posAXAxis As Single, posAYAxis As Single
        posAXAxis = 0.2 * PictureBox1.Width
        posAYAxis = 0.96 * PictureBox1.Height

        g.DrawString(name0 & " ( " & Now & " )", myfont1, Brushes.Black, posAXAxis, posAYAxis)

        ' **** Calculate max displacement *****
        dx0 = 0.0
        ' Largest translation component by magnitude; rotations are not included.
        For i = 1 To np
            dx = System.Math.Abs(tu(3 * i - 2))
            If dx > dx0 Then dx0 = System.Math.Abs(dx)
            dx = System.Math.Abs(tu(3 * i - 1))
            If dx > dx0 Then dx0 = System.Math.Abs(dx)
        Next

        ' With no movement the factor stays 1 and the curves lie on the original shape.
        If dx0 = 0 Then
            sfn = 1.0
        Else
            ' For dxy = 10 and a peak of 0.02 this gives 40.
            sfn = 0.08 * dxy / dx0
        End If
        For i = 1 To np
            xd(i) = 0.0 : yd(i) = 0.0
        Next
        For i = 1 To np
            dx = tu(3 * i - 2)
            dy = tu(3 * i - 1)
            xd(i) = xx(i) + sfn * dx
            yd(i) = yy(i) + sfn * dy
        Next

        Dim pen2 As New Pen(Color.Red, 2) '点線の場合
        pen2.DashStyle = DashStyle.Dot '点線指定

        Dim xp1 As Single, yp1 As Single, xp2 As Single, yp2 As Single
        Dim xi8 As Single, yi8 As Single, xj8 As Single, yj8 As Single, sxi As Single, syi As Single, sxj As Single, syj As Single

        Dim el As Single, x3 As Single, x4 As Single

        Dim shape1 As Single, shape2 As Single, shape3 As Single, shape4 As Single

        Dim k As Integer
        Dim nx1 As Single, ny1 As Single
        Dim ux As Single, uy As Single, vx As Single, vy As Single, u3 As Single, v3 As Single
        Dim up As Single, vp As Single, up2 As Single, vp2 As Single
        Dim xx2 As Single, yy2 As Single, xx3 As Single, yy3 As Single
        Dim xn As Single, yn As Single, xn2 As Single, yn2 As Single

        ' Each element is split at ten equal steps xi = 0, 0.1, ..., 0.9, and each step draws one
        ' segment.
        For nn = 1 To ne
            ' ----------------  変形後の節点座標  -----------------------
            xi8 = xd(ii(nn)) : yi8 = yd(ii(nn))
            xj8 = xd(jj(nn)) : yj8 = yd(jj(nn))

            ' Length and direction come from the displaced end positions, so the local axes follow
            ' the displaced chord.
            el = Math.Sqrt((xj8 - xi8) ^ 2 + (yj8 - yi8) ^ 2)
            ' Unit vector from the first to the second displaced node.
            nx1 = (xj8 - xi8) / el : ny1 = (yj8 - yi8) / el

            ' Nodal translations and rotations of both ends in global axes.
            ux = tu(3 * ii(nn) - 2) : uy = tu(3 * ii(nn) - 1)
            vx = tu(3 * jj(nn) - 2) : vy = tu(3 * jj(nn) - 1)
            u3 = tu(3 * ii(nn)) : v3 = tu(3 * jj(nn))

            ' 要素局所座標系の節点変位
            up = nx1 * ux + ny1 * uy
            ' Resolves the end translations into axial (up, up2) and transverse (vp, vp2) parts
            ' along the displaced chord.
            vp = -ny1 * ux + nx1 * uy
            up2 = nx1 * vx + ny1 * vy
            vp2 = -ny1 * vx + nx1 * vy

            ' 要素内を10分割して形状関数で描画
            For k = 0 To 9
                ' x3 and x4 are the normalised positions at the start and end of the segment.
                x3 = k / 10 : x4 = x3 + 0.1
                xn = xi8 + el * x3 * nx1
                yn = yi8 + el * x3 * ny1
                xn2 = xi8 + el * x4 * nx1
                yn2 = yi8 + el * x4 * ny1

                ' Transverse Hermite interpolation: (1 - 3xi^2 + 2xi^3) v1 + xi L (1 - xi)^2 th1 +
                ' (3xi^2 - 2xi^3) v2 + L (xi^3 - xi^2) th2. At xi = 0.5 the weights are 0.5,
                ' 0.125L, 0.5 and -0.125L.
                shape3 = (1 - 3 * x3 * x3 + 2 * x3 ^ 3) * vp + x3 * el * (1 - x3) ^ 2 * u3 + _
                            (3 * x3 * x3 - 2 * x3 ^ 3) * vp2 + x3 * el * (-x3 + x3 * x3) * v3

                ' Axial displacement varies linearly from up to up2.
                shape2 = (1 - x3) * up + x3 * up2

                shape4 = (1 - 3 * x4 * x4 + 2 * x4 ^ 3) * vp + x4 * el * (1 - x4) ^ 2 * u3 + _
                           (3 * x4 * x4 - 2 * x4 ^ 3) * vp2 + x4 * el * (-x4 + x4 * x4) * v3

                shape1 = (1 - x4) * up + x4 * up2
                ' Turns the local interpolated displacement back into global x and y.
                xx2 = nx1 * shape2 - ny1 * shape3
                yy2 = ny1 * shape2 + nx1 * shape3
                xx3 = nx1 * shape1 - ny1 * shape4
                yy3 = ny1 * shape1 + nx1 * shape4

                ' The interpolated displacement, scaled by 0.8 * sfn, is added to points along the
                ' chord between the displaced nodes.
                xp1 = xn + 0.8 * sfn * xx2
                yp1 = yn + 0.8 * sfn * yy2
                xp2 = xn2 + 0.8 * sfn * xx3
                yp2 = yn2 + 0.8 * sfn * yy3
                sxi = sx * xp1 + xoff : syi = sy * yp1 + yoff
                sxj = sx * xp2 + xoff : syj = sy * yp2 + yoff
                g.DrawLine(pen2, sxi, syi, sxj, syj)

            Next
        Next

        ' Enables nodedraw, which draws on the same graphics.
        nodeflag = 1

        g.DrawString("変形図(Deformed Shape)", myfont4, Brushes.Black, 0.01 * dxy, 0.01 * dxy)

    End Sub
    ' *******************************************
    Public Sub nodedraw()
        ' *****************************************************
        ' * nodedraw
        ' * 節点の描画及び番号表示をする
        ' *
        ' *****************************************************
        Dim x0 As Single, y0 As Single
        ' Draws node dots and numbers with the sx, sy mapping, but only after deformed has set
        ' nodeflag.
        Dim sx1 As Single, sy1 As Single
        Dim dota As Single

        dota = 0.01 * PictureBox1.Width
        ' Draws nothing until deformed has run.
        If nodeflag = 1 Then
            For ipn As Integer = 1 To np
                x0 = xx(ipn) : y0 = yy(ipn)

                sx1 = sx * x0 + xoff : sy1 = sy * y0 + yoff
                g.DrawString(Str(ipn), myfont2, Brushes.Black, sx1, sy1)

                g.FillEllipse(Brushes.Black, sx1 - dota / 2, sy1 - dota / 2, dota, dota)
            Next
        End If

    End Sub
    ' *******************************************
    Private Sub 終了EToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 終了EToolStripMenuItem.Click
        End
    End Sub


    ''' <summary>
    ''' Reachable only after inputdata has enabled the menu item. Disabling it afterwards means each
    ''' further analysis needs a fresh load.
    ''' </summary>
    Private Sub ＦＥＭ解析FToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ＦＥＭ解析FToolStripMenuItem.Click
        ' The order matters. band sets ibh, which fmtk uses to clear and assemble; fmtk returns
        ' False for an undefined material, and the analysis stops there. bound edits the
        ' assembled band. bandmatrix solves for tu. output1 reads tu and fills the force arrays
        ' that the diagrams draw.
        band() '**********   BAND   *************************
        If Not fmtk() Then Exit Sub '**********   FMTK   *************
        bound() '*********   BOUND   ************************
        bandmatrix() '***** BANDMATRIX   ********************
        '
        output1() '******** OUTPUT   *************************
        解析AToolStripMenuItem.Enabled = False
        表示PToolStripMenuItem.Enabled = True

        MessageBox.Show("－FEM解析終了－")

        ' Shows the deformed shape first; the other diagrams are chosen from the display menu.
        DrawMode = "DrawDeformedShape"
        PictureBox1.Invalidate()
    End Sub


    ''' <summary>
    ''' The diagram menu items only set DrawMode and repaint; the data comes from the last analysis.
    ''' </summary>
    Private Sub 変形図DToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 変形図DToolStripMenuItem.Click
        DrawMode = "DrawDeformedShape"
        PictureBox1.Invalidate()
    End Sub

    ''' <summary>
    ''' Shows end moments from the last output1 run.
    ''' </summary>
    Private Sub MomentToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MomentToolStripMenuItem.Click
        DrawMode = "DrawFrame2DMoment"
        PictureBox1.Invalidate()
    End Sub

    ''' <summary>
    ''' The axial view also lays the deformed shape over the coloured elements.
    ''' </summary>
    Private Sub 軸力ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 軸力ToolStripMenuItem.Click
        DrawMode = "DrawFrameAxialForce"
        PictureBox1.Invalidate()
    End Sub

    Private Sub Version表示VToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Version表示VToolStripMenuItem.Click

        MessageBox.Show("平面ラーメンのFEM解析プログラム Ver.1.05" & vbCr & "        CopyRight (C) by K. M. 2025 ")
    End Sub

    ''' <summary>
    ''' Shows the constant shear band per element from its start-end shear.
    ''' </summary>
    Private Sub ShearForceToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShearForceToolStripMenuItem.Click
        DrawMode = "DrawFrame2DShearForce"
        PictureBox1.Invalidate()
    End Sub
    ' *************************************************************
    '
    Private Sub コピーToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles コピーToolStripMenuItem.Click
        ' 現在表示中のPictureBox1内容を画像としてクリップボードへコピー

        Dim screenPoint As Point = PictureBox1.PointToScreen(Point.Empty)

        ' ビットマップ生成＆Graphicsで画面キャプチャ
        Dim bmp As New Bitmap(PictureBox1.Width, PictureBox1.Height)
        ' Copies the picture box's area from the screen, so anything covering that area at the
        ' time is copied too.
        Using g As Graphics = Graphics.FromImage(bmp)
            g.CopyFromScreen(screenPoint, Point.Empty, PictureBox1.Size)
        End Using

        ' クリップボードへコピー
        Clipboard.SetImage(bmp)

        MessageBox.Show("画面をコピーしました。")
    End Sub

End Class
