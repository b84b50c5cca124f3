Option Strict On
Option Explicit On

Imports System.Text

Module Module1

    Public Sub SetClipText(ByVal txt As String)
        My.Application.DoEvents()
        ' A clipboard failure only beeps, and the caller cannot tell the copy failed.
        Try
            Clipboard.SetText(txt)
        Catch ex As System.Exception
            Beep()
        End Try
    End Sub

    Public Function GetClipText() As String
        If Clipboard.ContainsText Then
            Return Clipboard.GetText()
        ElseIf Clipboard.ContainsFileDropList Then
            Dim SC As System.Collections.Specialized.StringCollection = Clipboard.GetFileDropList
            Dim rsb As New StringBuilder
            Dim Loopx As Integer
            For Loopx = 0 To SC.Count - 1
                ' Every path ends with CRLF, the last one too, so two files give two
                ' CRLF-terminated lines.
                rsb.Append(SC.Item(Loopx) & vbCrLf)
            Next
            Return rsb.ToString
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Line number, from 0, of the character at index in a text box that does not wrap words.
    ''' Mono's TextBoxBase.GetLineFromCharIndex counts from 1, so the line feeds before index are
    ''' counted instead.
    ''' </summary>
    Public Function GetLineFromCharIndex(ByVal tb As TextBoxBase, ByVal index As Integer) As Integer
        Return tb.Text.Take(index).Count(Function(c) c = ControlChars.Lf)
    End Function

    Public Sub ProcessStart(ByVal FileName As String)
        Try
            ' FileName is resolved against the program's folder. A missing file or a failed launch
            ' only beeps.
            Process.Start(System.IO.Path.Combine(My.Application.Info.DirectoryPath, FileName))
        Catch ex As System.Exception
            Beep()
        End Try
    End Sub

End Module
