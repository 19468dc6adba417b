' Drives Form1 as a user would: menu items clicked, modal windows answered by a timer that
' ticks inside their modal loop, mouse events delivered to the picture box itself.
Friend Module Ui
    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rm2d-tests")).FullName

    ' A new main window, shown, with the report written into the test folder; the windows of
    ' earlier tests are closed first.
    Function NewForm() As Form1
        For Each o In Application.OpenForms.Cast(Of Form)().ToList()
            o.Close()
        Next
        Environment.CurrentDirectory = Folder
        Dim f As New Form1()
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ' Writes a .da file into the test folder and returns its path.
    Function Model(name As String, ParamArray lines() As String) As String
        Dim p = Path.Combine(Folder, name)
        File.WriteAllLines(p, lines)
        Return p
    End Function

    ' Clicks item; each modal window that opens is accepted (or closed when accept is False).
    ' Returns the texts of the windows answered.
    Function Click(f As Form1, item As ToolStripMenuItem, Optional accept As Boolean = True) As String
        Dim seen As New Text.StringBuilder()
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick,
            Sub()
                Dim w = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(o) TypeOf o IsNot Form1 AndAlso o.Visible)
                If w Is Nothing Then Return
                seen.AppendLine(Texts(w))
                If accept AndAlso w.AcceptButton IsNot Nothing Then w.AcceptButton.PerformClick() Else w.Close()
            End Sub
        t.Start()
        Try
            item.PerformClick()
        Finally
            t.Dispose()
        End Try
        Application.DoEvents()
        Return seen.ToString()
    End Function

    ' Opens file through ファイル > 読み込み.
    Function Load(f As Form1, file As String) As String
        f.OpenFileDialog1.FileName = file
        Return Click(f, f.読み込みRToolStripMenuItem)
    End Function

    ' Loads file and runs 解析 > FEM解析.
    Function Solve(file As String) As Form1
        Dim f = NewForm()
        Load(f, file)
        Click(f, f.ＦＥＭ解析FToolStripMenuItem)
        Return f
    End Function

    Function Portal() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "portal.da")
    End Function

    ' The caption and the message of a window (Mono keeps a message box's text in a field).
    Private Function Texts(w As Form) As String
        Dim s = w.Text
        Dim t = w.GetType()
        Do While t IsNot GetType(Form)
            For Each fi In t.GetFields(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                If fi.FieldType Is GetType(String) Then s &= " " & CStr(fi.GetValue(w))
            Next
            t = t.BaseType
        Loop
        Return s
    End Function

    ' Form1's own state and routines, read as they are.
    Function Member(f As Form1, name As String) As Object
        Return GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
    End Function

    Function Screen(f As Form1, name As String, v As Double) As Single
        Return CSng(GetType(Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {v}))
    End Function

    ' Raises OnMouseDown, OnMouseMove, OnMouseUp or OnMouseWheel on the picture box.
    Sub Mouse(f As Form1, kind As String, button As MouseButtons, x As Integer, y As Integer, Optional delta As Integer = 0)
        GetType(Control).GetMethod("OnMouse" & kind, BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(f.PictureBox1, {New MouseEventArgs(button, 0, x, y, delta)})
    End Sub

    ' The picture box drawn into a bitmap through its Paint handler.
    Function Picture(f As Form1) As Bitmap
        Dim b As New Bitmap(f.PictureBox1.Width, f.PictureBox1.Height)
        f.PictureBox1.DrawToBitmap(b, New Rectangle(0, 0, b.Width, b.Height))
        Return b
    End Function
End Module
