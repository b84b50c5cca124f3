' Evaluates each line of TextBox1 as arithmetic and shows the answers, row for row, beside the
' visible lines in TextBoxA, with their sum in TextBox合計. A line of the form "name = expr" stores
' a variable, and later lines have that name replaced by its value before they are evaluated.
' Timer1 polls for a change of the top visible line or a key-set flag, then reruns 一括計算処理, which
' fills the result arrays and calls 答えデータ表示. Buttons convert characters between full and half
' width for a chosen target and copy a tab-separated listing to the clipboard.
Imports System.Text.RegularExpressions

Public Class Form計算式

    ''' <summary>
    ''' With an empty TextBox1 this is -1, so the arrays below become empty and the line loop does
    ''' not run.
    ''' </summary>
    Dim LineMax As Integer '文字列の最終行番号です：０始まり

    Dim 計算装置 As New mcCalc

    ''' <summary>
    ''' Indexed by line number and resized on every full recalculation; an entry is shown only when
    ''' 正常計算 holds True for the same line.
    ''' </summary>
    Dim 計算結果() As Double
    Dim 正常計算() As Boolean
    Dim A行頭位置 As New ArrayList

    ''' <summary>
    ''' Set from TextBox1's font at the start of 答えデータ表示, before yから行番号 reads it to aim at the
    ''' middle of a text row.
    ''' </summary>
    Dim Font高 As Integer

    ''' <summary>
    ''' Set by the key handlers and polled by Timer1_Tick.
    ''' </summary>
    Dim 答欄の再表示指令 As Boolean = False
    ''' <summary>
    ''' Top visible line as last seen by 表示領域が変わった; 出力用文字列作成 also uses it as the line number of
    ''' TextBoxA's first row.
    ''' </summary>
    Dim 表示先頭行メモ As Integer

    ''' <summary>
    ''' Parallel lists of the same length, filled in line order and cleared per recalculation, so a
    ''' variable affects only lines below its assignment. A name may appear more than once.
    ''' </summary>
    Dim 変数名List As New ArrayList
    Dim 変数値list As New ArrayList

    ''' <summary>
    ''' Conversion targets for 全角化 and 半角化, chosen from ComboBox処理対象 by get処理対象.
    ''' </summary>
    Const 全て As Integer = 0
    Const 数字 As Integer = 1
    Const 算術記号 As Integer = 2
    Const 数式 As Integer = 3
    Const 英数字 As Integer = 4
    '処理対象を表す数値
    Private Sub Form計算式_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Size = My.Settings.計算式windowSize

        一括計算処理()
        ' Started only after the first calculation, so ticks always find sized result arrays.
        Timer1.Start()

        TextBox1.Select()
    End Sub

    Private Sub Form計算式_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If My.Settings.計算式windowSize <> Me.Size Then
            My.Settings.計算式windowSize = Me.Size
        End If
    End Sub

    ''' <summary>
    ''' Delete, Back and Enter flag a recalculation here; typed digits do so in KeyPress, and other
    ''' characters wait for another trigger.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Delete, Keys.Back, Keys.Enter
                答欄の再表示指令 = True
        End Select
    End Sub
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        '数字が入力された時の処理
        If Char.IsDigit(e.KeyChar) Then
            答欄の再表示指令 = True
        End If

    End Sub
    Private Sub TextBox1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TextBox1.MouseDoubleClick

    End Sub


    Function 現在の先頭行() As Integer

        Return yから行番号(0)
    End Function

    ''' <summary>
    ''' Probes at x=4 and half a font height below y, so the point lands inside a text row rather
    ''' than on a row boundary.
    ''' </summary>
    Function yから行番号(ByVal y As Integer) As Integer
        '現在画面上部からyまでの距離にあるテキスト先頭文字の行番号を返す
        Dim I As Integer
        Dim p As New Point(4, CInt(y + Font高 * 0.5))
        ' Mono's GetCharIndexFromPosition leaves out how far the text has scrolled, which its
        ' GetPositionFromCharIndex adds to every position.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then p.Y += TextBox1.GetPositionFromCharIndex(0).Y
        I = TextBox1.GetCharIndexFromPosition(p)

        Return GetLineFromCharIndex(TextBox1, I)
    End Function

    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged

    End Sub

    ''' <summary>
    ''' Lines are evaluated top to bottom. For example, "a=2" then "a*3" gives a blank row, then 6.
    ''' </summary>
    Private Sub 一括計算処理()
        Dim i As Integer

        LineMax = TextBox1.Lines.Length - 1

        ReDim 計算結果(LineMax)
        ReDim 正常計算(LineMax)

        変数名List.Clear()
        変数値list.Clear()

        For i = 0 To LineMax
            行計算(i)
        Next

        答えデータ表示()

    End Sub

    ''' <summary>
    ''' The assignment line "x = 3" records x=3 and leaves slot i at 0 and False, which shows as a
    ''' blank row.
    ''' </summary>
    Private Sub 行計算(ByVal i As Integer)

        Dim 計算式 As String
        Dim f As Boolean
        Dim m As Match
        '変数が使われている場合に、それを規制する正規表現パターン

        Dim vf As Boolean
        Dim 変数名 As String
        Dim pat As Regex
        Dim 計算値 As Double

        ' Guards against an index past the current lines.
        If i >= TextBox1.Lines.Length Then Return

        計算式 = TextBox1.Lines(i)

        '全角化された内容を半角化する。
        計算式 = 半角化(計算式, 数式)
        '変数が使われている場合


        ' Everything after the first "=" becomes the expression, e.g. "x = 3*2" gives name "x" and
        ' expression "3*2". The name is all that stands before the "=" and does not start with a
        ' digit, so "3*2=" assigns nothing. Assignment lines leave their result slot empty, so
        ' they show no answer.
        pat = New Regex("^\s*([^\W\d]\w*)\s*=(.*)", RegexOptions.IgnoreCase)

        m = pat.Match(計算式)

        vf = m.Success
        変数名 = ""
        If vf Then
            変数名 = m.Groups(1).Value
            計算式 = m.Groups(2).Value
        End If
        計算式 = 計算式の変数置換(計算式)

        計算値 = 計算装置.evaluate(計算式)
        ' An assignment stores 計算値 whether or not this flag is True.
        f = 計算装置.ok

        '変数への代入だった場合は、変数名と値を記録する。
        If vf Then
            変数名List.Add(変数名)
            変数値list.Add(計算値)
        Else
            計算結果(i) = 計算値
            正常計算(i) = f
            'もし、計算時にエラーが発生していたなら
            If f <> True Then
                '先頭の文字が数字なら
                If Char.IsDigit(CChar(Mid(Trim(計算式), 1, 1))) Then
                    計算結果(i) = Val(計算式)
                    正常計算(i) = True
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reassignment works through order. With "a=1", "a=a+1", "a", the second line evaluates "1+1";
    ''' the third sees a=1 and a=2, and the later 2 is replaced first.
    ''' </summary>
    Public Function 計算式の変数置換(ByVal s As String) As String
        Dim i As Integer
        Dim 変数名 As String
        Dim 変数値 As String

        ' The latest assignment is replaced first, and only whole names, so "a" leaves "ab" alone.
        For i = 変数名List.Count - 1 To 0 Step -1
            変数名 = CStr(変数名List.Item(i))
            変数値 = CStr(変数値list.Item(i))
            s = Regex.Replace(s, "\b" & 変数名 & "\b", 変数値)
        Next
        Return s
    End Function


    ''' <summary>
    ''' Only visible lines get rows, and the total sums only those rows whose result is valid, so
    ''' scrolling can change it.
    ''' </summary>
    Public Sub 答えデータ表示()
        Dim i As Integer

        Dim 一画面行数 As Integer
        Dim 文字列 As String

        Dim i先頭行 As Integer

        Dim sb As New System.Text.StringBuilder

        Dim 合計 As Double

        Dim HorizontalScrollBar_Height As Integer   '水平スクロールバーの高さを取得します


        With TextBox1
            Font高 = .Font.Height
            '水平スクロールバーの高さを取得します
            HorizontalScrollBar_Height = System.Windows.Forms.SystemInformation.HorizontalScrollBarHeight
            一画面行数 = (.Height - HorizontalScrollBar_Height) \ Font高
        End With

        文字列 = ComboBox書式.Text

        i先頭行 = yから行番号(0)

        合計 = 0

        For i = i先頭行 To i先頭行 + 一画面行数 - 1
            ' The window may extend past the last line.
            If i > LineMax Then Exit For
            If 正常計算(i) Then
                If 文字列 = "" Then
                    sb.Append(CStr(計算結果(i)) + ControlChars.NewLine)
                Else
                    sb.Append(Format(計算結果(i), 文字列) + ControlChars.NewLine)
                End If
                合計 = 合計 + 計算結果(i)
            Else
                ' An empty row keeps later answers aligned with their lines.
                sb.Append("" + ControlChars.NewLine)
            End If
        Next

        TextBoxA.Text = sb.ToString

        If 文字列 = "" Then
            TextBox合計.Text = CStr(合計)
        Else
            TextBox合計.Text = Format(合計, 文字列)
        End If

    End Sub


    Private Sub Button半角化_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button半角化.Click
        ' Converts the whole text and then copies the tab-separated listing.
        TextBox1.Text = 半角化(TextBox1.Text, get処理対象())
        ClipMsg(出力用文字列作成())
    End Sub

    Private Sub Button全角化_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button全角化.Click
        TextBox1.Text = 全角化(TextBox1.Text, get処理対象())
        ClipMsg(出力用文字列作成())
    End Sub

    Private Function get処理対象() As Integer

        Select Case ComboBox処理対象.Text
            Case "全ての文字を"
                Return 全て
            Case "英数字を"
                Return 英数字
            Case "算術式を"
                Return 数式
            Case "算術記号を"
                Return 算術記号
            Case "数字だけを"
                Return 数字
        End Select

        ' Any unlisted combo text falls back to digits only.
        Return 数字

    End Function

    Private Function 全角化(ByVal s As String, ByVal 処理対象 As Integer) As String
        Dim i As Integer
        Dim c, zenkaku As Char
        Dim sb As New System.Text.StringBuilder

        ' The whole string is widened at once; the wide ＊ and ／ then become × and ÷.
        If 処理対象 = 全て Then
            s = StrConv(s, vbWide, 0)
            s = s.Replace("＊", "×")
            s = s.Replace("／", "÷")


            Return s
        End If

        For i = 1 To Len(s)

            c = CChar(Mid(s, i, 1))
            ' The wide form is computed for every character but is kept only when the target class
            ' below matches.
            zenkaku = CChar(StrConv(c, vbWide))

            Select Case 処理対象
                Case 算術記号, 数式
                    If c = "/" Then zenkaku = "÷"c
                    If c = "*" Then zenkaku = "×"c
            End Select

            Select Case 処理対象
                Case 算術記号
                    If InStr("/*+-", c) > 0 Then
                        c = zenkaku
                    End If
                Case 数式
                    If InStr("/*+-=", c) > 0 Then
                        c = zenkaku
                    End If
                    If 数字類である(c) Then
                        c = zenkaku
                    End If
                Case 英数字
                    ' Only ASCII letters and digits are widened.
                    If Char.IsLetterOrDigit(c) And Asc(c) < 128 Then
                        c = zenkaku
                    End If
                Case 数字
                    If 数字類である(c) Then
                        c = zenkaku
                    End If
            End Select

            sb.Append(c)
        Next

        Return sb.ToString

    End Function

    Private Function 半角化(ByVal s As String, ByVal 処理対象 As Integer) As String
        Dim i As Integer
        Dim c, h As Char
        Dim sb As New System.Text.StringBuilder

        ' × and ÷ are first turned into the wide ＊ and ／ so that the narrowing makes them * and /.
        If 処理対象 = 全て Then
            s = s.Replace("×", "＊")
            s = s.Replace("÷", "／")
            s = StrConv(s, vbNarrow, 0)

            Return s
        End If

        For i = 1 To Len(s)

            h = CChar(Mid(s, i, 1))
            c = CChar(StrConv(h, vbNarrow))
            ' When narrowing gives no single-byte character, the original character is kept.
            If Asc(c) > 128 Then c = h
            Select Case 処理対象
                Case 算術記号
                    If InStr("/*+-", c) > 0 Then
                        h = c
                    End If
                Case 数式

                    ' × and ÷ stay as they are here and become * and / in the next Select.
                    If InStr(".=/*+-()÷×", c) > 0 Then
                        h = c
                    End If
                    If 数字類である(c) Then
                        h = c
                    End If
                Case 英数字
                    If Asc(c) < 128 Then
                        h = c
                    End If
                Case 数字
                    If 数字類である(c) Then
                        h = c
                    End If
            End Select
            Select Case 処理対象
                Case 算術記号, 数式
                    If h = "÷" Then h = "/"c
                    If h = "×" Then h = "*"c
            End Select

            sb.Append(h)
        Next

        Return sb.ToString

    End Function
    ''' <summary>
    ''' True only for characters in the single-byte range, so full-width digits test False; 半角化
    ''' passes the narrowed character, 全角化 the original.
    ''' </summary>
    Function 数字類である(ByVal c As Char) As Boolean
        If Asc(c) > 128 Then Return False
        If Char.IsNumber(c) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' It updates 表示先頭行メモ whenever it reports a change.
    ''' </summary>
    Function 表示領域が変わった() As Boolean

        Dim 今の先頭行 As Integer

        今の先頭行 = 現在の先頭行()

        If 今の先頭行 <> 表示先頭行メモ Then
            表示先頭行メモ = 今の先頭行
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Or, unlike OrElse, always runs 表示領域が変わった, so the memo is updated even when the flag
        ' alone triggers.
        If 表示領域が変わった() Or 答欄の再表示指令 Then
            ' The timer is paused during recalculation and restarted afterwards, which also
            ' restarts its interval.
            Timer1.Stop()

            一括計算処理()
            Timer1.Start()
        End If
    End Sub

    ''' <summary>
    ''' Entry point that reruns the full calculation and display.
    ''' </summary>
    Sub 計算列設定()

        一括計算処理()

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        With FontDialog1
            .Font = TextBox1.Font
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                TextBox1.Font = .Font
            End If
        End With

    End Sub


    Private Sub TextBox合計_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TextBox合計.MouseClick
        ' One click copies the shown total.
        ClipMsg(TextBox合計.Text)

    End Sub

    Private Sub ClipMsg(ByVal s As String)
        'クリップボードにコピーする
        Call SetClipText(s)
    End Sub

    Private Sub TextBoxA_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TextBoxA.MouseClick

        'TextBoxAはクリックされた位置に関係なくフォーカスしないため
        '自己選択による反転表示が起こらない。
        'その代わり、同一行付近に対応するメモの行がある。
        '転記のため、クリック行のメモをクリップボードにコピーする。

        Dim i先頭文字位置 As Integer
        Dim Line_no As Integer
        Dim メモ As String

        Dim tb = TextBoxA

        i先頭文字位置 = tb.GetFirstCharIndexOfCurrentLine
        Line_no = GetLineFromCharIndex(tb, i先頭文字位置)
        ' An empty answer box has no rows to copy.
        If Line_no >= tb.Lines.Length Then Return

        メモ = tb.Lines(Line_no)

        ClipMsg(メモ)

    End Sub

    Private Sub Button全選択_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button全選択.Click
        TextBox1.SelectAll()
        ClipMsg(出力用文字列作成())

    End Sub

    ''' <summary>
    ''' Each line becomes "answer&lt;Tab&gt;=&lt;Tab&gt;line", or "&lt;Tab&gt;&lt;Tab&gt;line" when
    ''' no answer is shown, and a final row carries the total. Only lines in the last displayed
    ''' window can have answers.
    ''' </summary>
    Private Function 出力用文字列作成() As String
        Dim sb As New System.Text.StringBuilder
        Dim s As String
        Dim i As Integer
        With TextBox1
            For i = 0 To .Lines.Length - 1
                s = ""    '計算結果が記録されたテキストボックス
                ' TextBoxA's rows start at the top visible line that it was last filled for.
                If i >= 表示先頭行メモ AndAlso TextBoxA.Lines.Length > i - 表示先頭行メモ Then
                    s = TextBoxA.Lines(i - 表示先頭行メモ)
                End If
                sb.Append(s + ControlChars.Tab)
                If s <> "" Then
                    sb.Append("=")
                End If
                sb.Append(ControlChars.Tab + .Lines(i) + ControlChars.NewLine)
            Next
        End With
        ' The total row mirrors the line format, with 合計 in place of the expression.
        sb.Append(TextBox合計.Text + ControlChars.Tab + "=" + ControlChars.Tab + "合計" + ControlChars.NewLine)

        Return sb.ToString

    End Function
    Private Sub Button説明_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ProcessStart("Calculator.html")
    End Sub


    ''' <summary>
    ''' A new format reformats the shown rows and the total without re-evaluating any line.
    ''' </summary>
    Private Sub ComboBox書式_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox書式.TextChanged
        答えデータ表示()
    End Sub

    Private Sub ButtonFont設定_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonFont設定.Click
        With FontDialog1
            .Font = TextBox1.Font
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                ' The same font goes to all three boxes so that answer rows stay level with their
                ' lines.
                TextBox1.Font = .Font
                ' Mono's bindings do not pass My.Settings' change on to the other bound boxes.
                TextBoxA.Font = .Font
                TextBox合計.Font = .Font
            End If
        End With
    End Sub

End Class
