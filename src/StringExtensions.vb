''' <summary>
''' Left truncates a string to at most the given length and returns "" for null or empty input,
''' while Join wraps String.Join with its arguments reordered.
''' </summary>
Module StringExtensions
    Public Function Left(s As String, length As Integer) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Return If(s.Length <= length, s, s.Substring(0, length))
    End Function

    Public Function Join(parts As IEnumerable(Of String), sep As String) As String
        Return String.Join(sep, parts)
    End Function
End Module
