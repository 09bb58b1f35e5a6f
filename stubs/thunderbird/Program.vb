' Stand-in for Thunderbird, which cannot be had here: built as thunderbird.exe, it prints the
' arguments that it got, one to a line, as the compose window would receive them.

Module Program

    Sub Main(ByVal args As String())
        For Each argomento As String In args
            Console.WriteLine("thunderbird " & argomento)
        Next
    End Sub

End Module
