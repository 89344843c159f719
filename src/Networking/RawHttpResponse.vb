Namespace Networking
    ''' <summary>
    ''' A tiny struct-like container describing what an HTTP response looks like after we talk raw to the wire.
    ''' </summary>
    Public NotInheritable Class RawHttpResponse
        Public Property StatusCode As Integer
        Public Property ReasonPhrase As String
        ''' <summary>
        ''' Headers are kept in order and duplicates are not merged.
        ''' </summary>
        Public ReadOnly Headers As List(Of KeyValuePair(Of String, String))
        Public Property Body As Byte()

        Public Sub New()
            StatusCode = 0
            ReasonPhrase = String.Empty
            Headers = New List(Of KeyValuePair(Of String, String))
            Body = Nothing
        End Sub

        ''' <summary>
        ''' The name is matched case-insensitively and the first match wins. Returns Nothing when no
        ''' header has that name.
        ''' </summary>
        Public Function FindHeader(name As String) As String
            For Each pair In Headers
                If String.Equals(pair.Key, name, StringComparison.OrdinalIgnoreCase) Then
                    Return pair.Value
                End If
            Next
            Return Nothing
        End Function
    End Class
End Namespace
