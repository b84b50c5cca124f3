Imports System.Reflection

''' <summary>
''' Form計算式 の仕事を、プログラムと同じように開いた窓で確かめます。
''' 前の実行が保存した設定に頼らないよう、どのテストも My.Settings を既定値に戻してから始めます。
''' </summary>
Public Class Form計算式Tests

    ''' <summary>
    ''' Reset clears values saved by earlier runs. The memo is put into My.Settings before the form
    ''' is built, because the tests read the answer column right after opening.
    ''' </summary>
    Private Function 開く(ByVal メモ As String) As Form計算式
        My.Settings.Reset()
        My.Settings.計算式 = メモ
        Dim f As New Form計算式
        f.Show()
        ' Lets Show's queued messages run before the caller inspects the controls.
        Application.DoEvents()
        Return f
    End Function

    Private Sub 待つ(ByVal ミリ秒 As Integer)
        ' Pumps messages while waiting so the form's timers can tick on this thread; Thread.Sleep
        ' alone would block them.
        Dim 終わり As Date = Now.AddMilliseconds(ミリ秒)
        Do While Now < 終わり
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' 利用者の操作と同じイベントを、コントロールの On… メソッドから起こします。
    ''' </summary>
    Private Sub 起こす(ByVal c As Control, ByVal 名前 As String, ByVal e As EventArgs)
        ' The On… methods are protected, hence NonPublic; a mistyped name makes GetMethod return
        ' Nothing and Invoke throw.
        c.GetType().GetMethod(名前, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, New Object() {e})
    End Sub

    ''' <summary>
    ''' メモを 1 から 100 までの 100 行にし、最後の行まで巻いて Timer1 が計算し直すのを待ちます。
    ''' </summary>
    Private Sub 百行を書いて末尾まで巻く(ByVal f As Form計算式)
        f.TextBox1.Text = String.Join(vbCrLf, Enumerable.Range(1, 100))
        f.TextBox1.Select(f.TextBox1.TextLength, 0)
        f.TextBox1.ScrollToCaret()
        待つ(500)
    End Sub

    Private Function 表(ByVal ParamArray 行() As String) As String
        ' The trailing vbCrLf matches the form's table, where every row ends with a line break.
        Return String.Join(vbCrLf, 行) & vbCrLf
    End Function

    <Fact>
    Public Sub 起動するとMySettingsのメモと窓の大きさで開く()
        Dim メモ As String = Nothing
        Dim 大きさ As Size
        ' The timer fires inside the message loop that My.Application.Run starts, and that loop is
        ' the only way to reach the startup form here; closing the form ends Run and returns to
        ' the asserts.
        Dim t As New Timer With {.Interval = 300}

        My.Settings.Reset()
        My.Settings.計算式 = "1+2"
        My.Settings.計算式windowSize = New Size(600, 300)
        AddHandler t.Tick, Sub()
                               t.Stop()
                               Dim f As Form計算式 = My.Forms.Form計算式
                               メモ = f.TextBox1.Text & "=" & f.TextBoxA.Lines(0)
                               大きさ = f.Size
                               f.Close()
                           End Sub
        t.Start()
        My.Application.Run(New String() {})

        ' The first answer line must be 3 for the saved memo "1+2".
        Assert.Equal("1+2=3", メモ)
        Assert.Equal(New Size(600, 300), 大きさ)
    End Sub

    <Fact>
    Public Sub 各行の答えが行の横に出て式でない行は空になる()
        Using f = 開く(表("(１＋２)×６", "１２０÷４", "12 apples", "hello", ""))
            ' Full-width digits and ×, ÷ are computed: (1+2)*6 = 18, 120/4 = 30; "12 apples" still
            ' shows 12, and text or blank lines get an empty answer.
            Assert.Equal({"18", "30", "12", "", ""}, f.TextBoxA.Lines.Take(5))
        End Using
    End Sub

    <Fact>
    Public Sub 変数に代入した値を後の行で使う()
        Using f = 開く(表("x = 10-14", "100-x", "2*2=", "2+1", "a = 2", "ab = 5", "ab*10", "x = x*2", "x"))
            ' Assignment lines show nothing but store a value: x = -4 makes 100-x give 104, "ab"
            ' is read as one name (ab*10 = 50), and x = x*2 turns -4 into -8.
            Assert.Equal({"", "104", "2", "3", "", "", "50", "", "-8"}, f.TextBoxA.Lines.Take(9))
        End Using
    End Sub

    <Fact>
    Public Sub 合計は見えている行の答えの和()
        Using f = 開く(String.Join(vbCrLf, Enumerable.Repeat("2", 100)))
            Dim 行数 As Integer = f.TextBoxA.Lines.Count(Function(s) s = "2")

            ' Only visible lines get answers, so with 100 lines of "2" the count must fall between
            ' 1 and 99, and the total is twice that count.
            Assert.InRange(行数, 1, 99)
            Assert.Equal(CStr(2 * 行数), f.TextBox合計.Text)
        End Using
    End Sub

    <Fact>
    Public Sub 数字やBackSpaceを打つかメモを巻くと計算し直す()
        Using f = 開く(表("1+1"))
            ' Setting Text alone is not enough; the key event starts the recalculation, and 待つ
            ' gives the timer time to finish it.
            f.TextBox1.Text = "2+2"
            起こす(f.TextBox1, "OnKeyPress", New KeyPressEventArgs("2"c))
            待つ(500)
            Assert.Equal("4", f.TextBoxA.Lines(0))

            f.TextBox1.Text = "3+3"
            起こす(f.TextBox1, "OnKeyDown", New KeyEventArgs(Keys.Back))
            待つ(500)
            Assert.Equal("6", f.TextBoxA.Lines(0))

            百行を書いて末尾まで巻く(f)
            Assert.NotEqual("1", f.TextBoxA.Lines(0))
            Assert.Contains("100", f.TextBoxA.Lines)
        End Using
    End Sub

    <Fact>
    Public Sub 書式で答えと合計を書き設定に残す()
        Using f = 開く(表("1234.5", "1"))
            f.ComboBox書式.Text = "#,##0.00"

            Assert.Equal({"1,234.50", "1.00"}, f.TextBoxA.Lines.Take(2))
            ' The total 1234.5 + 1 = 1235.5 uses the same format.
            Assert.Equal("1,235.50", f.TextBox合計.Text)
            Assert.Equal("#,##0.00", My.Settings.計算結果書式)
        End Using
    End Sub

    <Theory>
    <InlineData("全角化", "全ての文字を", "a1+2*3/4=x", "ａ１＋２×３÷４＝ｘ")>
    <InlineData("全角化", "英数字を", "a1+2*3/4=x", "ａ１+２*３/４=ｘ")>
    <InlineData("全角化", "算術式を", "a1+2*3/4=x", "a１＋２×３÷４＝x")>
    <InlineData("全角化", "算術記号を", "a1+2*3/4=x", "a1＋2×3÷4=x")>
    <InlineData("全角化", "数字だけを", "a1+2*3/4=x", "a１+２*３/４=x")>
    <InlineData("全角化", "ほか", "a1+2*3/4=x", "a１+２*３/４=x")>
    <InlineData("半角化", "全ての文字を", "ａ１＋２×３÷４＝ｘ", "a1+2*3/4=x")>
    <InlineData("半角化", "英数字を", "ａ１＋２×３÷４＝ｘ", "a1+2×3÷4=x")>
    <InlineData("半角化", "算術式を", "ａ１＋２×３÷４＝ｘ", "ａ1+2*3/4=ｘ")>
    <InlineData("半角化", "算術記号を", "ａ１＋２×３÷４＝ｘ", "ａ１+２*３/４＝ｘ")>
    <InlineData("半角化", "数字だけを", "ａ１＋２×３÷４＝ｘ", "ａ1＋2×3÷4＝ｘ")>
    <InlineData("半角化", "ほか", "ａ１＋２×３÷４＝ｘ", "ａ1＋2×3÷4＝ｘ")>
    Public Sub 半角化と全角化は処理対象の文字を変えて答えの表をコピーする(ByVal ボタン As String, ByVal 処理対象 As String, ByVal メモ As String, ByVal 結果 As String)
        Using f = 開く(メモ)
            f.ComboBox処理対象.Text = 処理対象
            If ボタン = "全角化" Then f.Button全角化.PerformClick() Else f.Button半角化.PerformClick()

            Assert.Equal(結果, f.TextBox1.Text)
            ' Each table row is answer, tab, "=", tab, memo line; these memos are not expressions,
            ' so the answer column is blank and the total row shows 0.
            Assert.Equal(表(vbTab & vbTab & 結果, "0" & vbTab & "=" & vbTab & "合計"), Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub 全選択はメモを選び答えの表をコピーする()
        Using f = 開く("3*2" & vbCrLf & "hello")
            f.Button全選択.PerformClick()

            Assert.Equal(f.TextBox1.Text, f.TextBox1.SelectedText)
            ' Row "hello" has an empty answer and no "=", while the total row sums 6.
            Assert.Equal(表("6" & vbTab & "=" & vbTab & "3*2", vbTab & vbTab & "hello", "6" & vbTab & "=" & vbTab & "合計"), Clipboard.GetText())

            百行を書いて末尾まで巻く(f)
            f.Button全選択.PerformClick()
            ' After scrolling, the copy includes the last line, whose answer is 100.
            Assert.Contains(表("100" & vbTab & "=" & vbTab & "100"), Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub 合計をクリックするとコピーする()
        Using f = 開く(表("3*2", "4"))
            起こす(f.TextBox合計, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))

            ' 3*2 + 4 = 10.
            Assert.Equal("10", Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub 答えの行をクリックするとその行をコピーする()
        Using f = 開く(表("1", "2*3", "3"))
            ' Places the caret inside line index 1, "2*3", so the click copies that line's answer.
            f.TextBoxA.Select(f.TextBoxA.GetFirstCharIndexFromLine(1) + 1, 0)
            起こす(f.TextBoxA, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 20, 0))

            Assert.Equal("6", Clipboard.GetText())
        End Using
        Using f = 開く("")
            起こす(f.TextBoxA, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
            ' With an empty memo, the click leaves the clipboard holding the earlier "6".
            Assert.Equal("6", Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub 選んだフォントがメモと答えと合計に付き設定に残る()
        Using f = 開く(表("1"))
            ' ShowDialog blocks until the dialog closes, so this timer, pumped by the dialog, sets
            ' the font and clicks the AcceptButton of the last open form.
            Dim t As New Timer With {.Interval = 300}
            AddHandler t.Tick, Sub()
                                   t.Stop()
                                   f.FontDialog1.Font = New Font(f.TextBox1.Font.FontFamily, 20)
                                   CType(Application.OpenForms(Application.OpenForms.Count - 1).AcceptButton, Button).PerformClick()
                               End Sub
            t.Start()
            f.ButtonFont設定.PerformClick()

            Assert.Equal(20, f.TextBox1.Font.Size)
            Assert.Equal(20, f.TextBoxA.Font.Size)
            Assert.Equal(20, f.TextBox合計.Font.Size)
            Assert.Equal(20, My.Settings.テキストフォント.Size)
        End Using
    End Sub

    <Fact>
    Public Sub 閉じるとメモと窓の大きさが設定に残る()
        ' Not in Using, because Close itself is under test and must write the settings.
        Dim f As Form計算式 = 開く("1")
        f.TextBox1.Text = "7*6"
        f.Size = New Size(640, 360)
        Dim 大きさ As Size = f.Size
        f.Close()

        Assert.Equal("7*6", My.Settings.計算式)
        Assert.Equal(大きさ, My.Settings.計算式windowSize)
    End Sub

End Class
