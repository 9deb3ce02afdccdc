Public Module Tools

    'splits on whole-string separators and keeps the empty parts
    Public Function Split(text As String, separators As String()) As String()
        Return text.Split(separators, StringSplitOptions.None)
    End Function

End Module
