' Stand-in for StringTable, where the shipped build hides this library's strings.
' They stay hidden: each id gives its own text.
Friend Module StringTable

    Friend Function ai(ByVal id As Integer) As String
        Return id.ToString()
    End Function

End Module
