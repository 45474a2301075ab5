' Stand-in for the store that SensorProbe's code hides its strings behind (g.bp(number)). It
' holds none of them and decodes nothing: bp returns a placeholder that names the number. With it
' the program starts and shows its help; its parameters, WMI paths, queries and channel names
' need the real strings.
Friend Module g
    Public Function bp(number As Integer) As String
        Return "[" & number & "]"
    End Function
End Module
