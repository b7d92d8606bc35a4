' Plain stand-in for Mac2, the licence component, which is not part of this code base. It answers
' 3 (not licensed) for every year and flag, always: nothing makes it answer otherwise.
Friend Class Mac2

    Public Shared Function status(ByVal year As Integer, ByVal flag As Boolean) As Integer
        Return 3
    End Function

End Class
