Imports System.Text.RegularExpressions

''' <summary>
''' 半角化された算術式を計算する計算装置です。
''' 数値、"+", "-", "*", "/", 括弧、先頭の符号と空白を読み、"*" と "/" を "+" と "-" より先に、
''' それぞれ左から順に計算します。
''' </summary>
Public Class mcCalc

    ''' <summary>
    ''' 直前の evaluate に渡された文字列が式として読めた時に True です。
    ''' </summary>
    Public ok As Boolean

    ''' <summary>
    ''' Shared cursor for one evaluate call: every parsing method reads at 位置 and moves it past what
    ''' it consumed, so calls on one instance must not overlap.
    ''' </summary>
    Dim 計算式 As String
    Dim 位置 As Integer

    ' "1E+20" のように CStr が書く指数表記も一つの数値として読みます。
    Dim 数値pat As New Regex("\G(\d+\.?\d*|\.\d+)(E[+-]?\d+)?", RegexOptions.IgnoreCase)

    Public Function evaluate(ByVal s As String) As Double
        Dim 値 As Double

        計算式 = s
        位置 = 0
        ' ok is set True only here and afterwards only ever set to False, so a failure anywhere
        ' sticks; the partial value is still returned, e.g. "3+" reads 3, finds no number after
        ' "+", adds 0 and returns 3 with ok False.
        ok = True

        値 = 加減算()

        '式の後に読めない文字が残っていれば式ではない
        If 次の文字() <> "" Then ok = False

        Return 値
    End Function

    Private Function 加減算() As Double
        Dim 値 As Double
        Dim c As String

        値 = 乗除算()
        ' Folding into 値 on each pass makes same-level operators left-associative: "10-4-3"
        ' becomes 6, then 3.
        Do
            c = 次の文字()
            If c = "+" Then
                位置 += 1
                値 = 値 + 乗除算()
            ElseIf c = "-" Then
                位置 += 1
                値 = 値 - 乗除算()
            Else
                Return 値
            End If
        Loop
    End Function

    Private Function 乗除算() As Double
        Dim 値 As Double
        Dim c As String

        値 = 因子()
        ' Each right operand comes from 因子, so "8/4/2" becomes 2, then 1.
        Do
            c = 次の文字()
            If c = "*" Then
                位置 += 1
                値 = 値 * 因子()
            ElseIf c = "/" Then
                位置 += 1
                値 = 値 / 因子()
            Else
                Return 値
            End If
        Loop
    End Function

    Private Function 因子() As Double
        Dim 値 As Double
        Dim m As Match

        ' Signs recurse into 因子 and bind only to the next factor, so "100--4" reads -(-4) and
        ' gives 104, and "2*-3" gives -6.
        Select Case 次の文字()
            Case "+"
                位置 += 1
                Return 因子()
            Case "-"
                位置 += 1
                Return -因子()
            Case "("
                位置 += 1
                値 = 加減算()
                ' A missing ")" clears ok but keeps the inner value, so "(1+2" returns 3 with ok
                ' False.
                If 次の文字() = ")" Then
                    位置 += 1
                Else
                    ok = False
                End If
                Return 値
        End Select

        ' \G anchors the match exactly at 位置, so the number must start there; 次の文字 in the Select
        ' has already skipped leading spaces.
        m = 数値pat.Match(計算式, 位置)
        If Not m.Success Then
            '数値がなければ式ではない
            ok = False
            Return 0
        End If
        位置 += m.Length
        ' Val reads the matched text with "." as the decimal point, including the exponent part.
        Return Val(m.Value)
    End Function

    ''' <summary>
    ''' 空白を読み飛ばし、次の文字を返します。式の終わりでは "" を返します。
    ''' </summary>
    Private Function 次の文字() As String
        ' Skipping spaces moves 位置 even on a peek, so callers can step past the returned character
        ' with 位置 += 1.
        Do While 位置 < 計算式.Length AndAlso Char.IsWhiteSpace(計算式(位置))
            位置 += 1
        Loop
        If 位置 >= 計算式.Length Then Return ""
        Return 計算式(位置)
    End Function

End Class
