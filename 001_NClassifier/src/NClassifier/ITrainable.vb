Namespace NClassifier
    ''' <summary>
    ''' ITrainable accepts input and learns the input.
    ''' </summary>
    Public Interface ITrainable
        ''' <summary>
        ''' Learns that the input matches.
        ''' </summary>
        ''' <param name="input">Text to learn.</param>
        Sub TeachMatch(ByVal input As String)

        ''' <summary>
        ''' Learns that the input matches a specific category.
        ''' </summary>
        ''' <param name="category">Category to learn.</param>
        ''' <param name="input">Text to learn.</param>
        Sub TeachMatch(ByVal category As String, ByVal input As String)

        ''' <summary>
        ''' Learns that the input does NOT match.
        ''' </summary>
        ''' <param name="input">Text to learn.</param>
        Sub TeachNonMatch(ByVal input As String)

        ''' <summary>
        ''' Learns that the input is NOT in a specific category.
        ''' </summary>
        ''' <param name="category">Category to learn.</param>
        ''' <param name="input">Text to learn.</param>
        Sub TeachNonMatch(ByVal category As String, ByVal input As String)
    End Interface
End Namespace
