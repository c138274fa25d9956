Namespace NClassifier
    ''' <summary>
    ''' IProgressListener is implemented by clients interested in notification of 
    ''' classification, training, or summary progress.
    ''' </summary>
    Public Interface IProgressListener
        ''' <summary>The maximum number of progress words, for example the number of words in an input text.</summary>
        ''' <param name="maximum">New maximum value.</param>
        Sub SetMaximum(ByVal maximum As Integer)

        ''' <summary>Progress indicator that moves the progress forward one by one.</summary>
        Sub ProgressWord()
    End Interface
End Namespace
