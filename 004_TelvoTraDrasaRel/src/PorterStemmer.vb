Imports System.Text

Public NotInheritable Class PorterStemmer
    Implements ITextNormalizer

    Private _word As StringBuilder
    ''' <summary>
    ''' Region text kept as a suffix of _word. Truncate recovers each region's start index from the
    ''' length of this string.
    ''' </summary>
    Private _r1 As String
    Private _r2 As String
    ''' <summary>
    ''' Set by Step2 when it strips an ending; only the last branch of Step3b reads it.
    ''' </summary>
    Private _eRemoved As Boolean

    Public Sub New()
    End Sub

    Private Function IsVowel(ByVal index As Integer) As Boolean
        Select Case _word(index)
            Case "a"c, "e"c, "i"c, "o"c, "u"c, "y"c, "è"c
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Sub Prepare()
        _word.Replace("ä"c, "a"c)
        _word.Replace("á"c, "a"c)
        _word.Replace("ë"c, "e"c)
        _word.Replace("é"c, "e"c)
        _word.Replace("ï"c, "i"c)
        _word.Replace("í"c, "i"c)
        _word.Replace("ö"c, "o"c)
        _word.Replace("ó"c, "o"c)
        _word.Replace("ü"c, "u"c)
        _word.Replace("ú"c, "u"c)
        If _word.Length > 0 AndAlso _word(0) = "y"c Then
            _word(0) = "Y"c
        End If
        ' An i between two vowels becomes I. This pass runs before the y pass, so a neighbouring y
        ' is still lower case here and counts as a vowel. Example: 'baies' becomes 'baIes'.
        Dim position As Integer = _word.ToString().IndexOf("i"c)
        Do While position >= 0
            If position > 0 AndAlso position + 1 < _word.Length AndAlso IsVowel(position - 1) AndAlso IsVowel(position + 1) Then
                _word(position) = "I"c
            End If
            position = _word.ToString().IndexOf("i"c, position + 1)
        Loop
        ' A y after a vowel becomes Y. The search resumes one position later, so each y is checked
        ' once.
        position = _word.ToString().IndexOf("y"c)
        Do While position >= 0
            If position > 0 AndAlso IsVowel(position - 1) Then
                _word(position) = "Y"c
            End If
            position = _word.ToString().IndexOf("y"c, position + 1)
        Loop
    End Sub

    ''' <summary>
    ''' R1 begins right after the first consonant that follows a vowel, but never before the fourth
    ''' letter; R2 applies the same rule starting where that unmoved R1 begins. Example: "lopen"
    ''' gives R1 "en" and an empty R2.
    ''' </summary>
    Private Sub FindRegions()
        Dim index As Integer = 0
        Dim r1Start As Integer = -1
        Dim r2Start As Integer = -1
        Dim foundVowel As Boolean = False
        Dim foundConsonant As Boolean = False

        Do While index < _word.Length
            If Not foundVowel Then
                If IsVowel(index) Then
                    foundVowel = True
                End If
            ElseIf Not foundConsonant Then
                If Not IsVowel(index) Then
                    foundConsonant = True
                End If
            Else
                ' The loop exits here without advancing index, so the R2 search starts from this
                ' same position.
                r1Start = index
                Exit Do
            End If
            index += 1
        Loop

        foundVowel = False
        foundConsonant = False

        Do While index < _word.Length
            If Not foundVowel Then
                If IsVowel(index) Then
                    foundVowel = True
                End If
            ElseIf Not foundConsonant Then
                If Not IsVowel(index) Then
                    foundConsonant = True
                End If
            Else
                r2Start = index
                Exit Do
            End If
            index += 1
        Loop

        ' The shift applies only to R1, and a start of -1 means no region. Example: 'ober' finds
        ' R1 at index 2, which is moved to 3, so R1 is 'r'. R2 is searched from index 2 and stays
        ' empty.
        If r1Start > 0 AndAlso r1Start < 3 Then
            r1Start = 3
        End If
        If r1Start > 0 Then
            _r1 = _word.ToString().Substring(r1Start)
        Else
            _r1 = String.Empty
        End If
        If r2Start > 0 Then
            _r2 = _word.ToString().Substring(r2Start)
        Else
            _r2 = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' index is the last character that would be kept. The ending is refused when that character is
    ''' a vowel, or when the three characters ending at it equal a fixed resource string; the index
    ''' &gt;= 2 test keeps Substring in range.
    ''' </summary>
    Private Function IsValidEnEnding(ByVal index As Integer) As Boolean
        If index >= 2 AndAlso _word.ToString().Substring(index - 2, 3).Equals(StringResources.crv(264873484)) Then
            Return False
        End If
        If IsVowel(index) Then
            Return False
        End If
        Return True
    End Function

    Private Sub UndoubleEnding()
        ' When the word ends in one of three fixed endings, Truncate(Length - 2) drops only the
        ' final character.
        If _word.ToString().EndsWith(StringResources.crv(264873494)) OrElse _word.ToString().EndsWith(StringResources.crv(264873497)) OrElse _word.ToString().EndsWith(StringResources.crv(264873504)) Then
            Truncate(_word.ToString().Length - 2)
        End If
    End Sub

    Private Sub RemoveEnEnding(ByVal index As Integer)
        If IsValidEnEnding(index) Then
            Truncate(index)
            UndoubleEnding()
        End If
    End Sub

    ''' <summary>
    ''' An ending of this kind is removed only after a consonant other than j.
    ''' </summary>
    Private Function IsValidSEnding(ByVal index As Integer) As Boolean
        If IsVowel(index) Then
            Return False
        End If
        If _word(index) = "j"c Then
            Return False
        End If
        Return True
    End Function

    Private Sub RemoveSEnding(ByVal index As Integer)
        If IsValidSEnding(index) Then
            Truncate(index)
        End If
    End Sub

    ''' <summary>
    ''' Only the first matching ending in this chain is handled. Truncate keeps the character at the
    ''' index it is given, so Length - 4 removes three characters, Length - 3 removes two and Length
    ''' - 2 removes one.
    ''' </summary>
    Private Sub Step1()
        If _r1.EndsWith(StringResources.crv(264873515)) Then
            _word.Replace(StringResources.crv(264873515), StringResources.crv(264873535))
            _r2 = _r2.Replace(StringResources.crv(264873515), StringResources.crv(264873535))
        ElseIf _r1.EndsWith(StringResources.crv(264873536)) Then
            Dim index As Integer = _word.Length - 4
            RemoveEnEnding(index)
        ElseIf _r1.EndsWith(StringResources.crv(264873546)) Then
            Dim index As Integer = _word.Length - 3
            RemoveEnEnding(index)
        ElseIf _r1.EndsWith(StringResources.crv(264873565)) Then
            Dim index As Integer = _word.Length - 3
            RemoveSEnding(index)
        ElseIf _r1.EndsWith(StringResources.crv(264873572)) Then
            Dim index As Integer = _word.Length - 2
            RemoveSEnding(index)
        End If
    End Sub

    Private Sub Step2()
        ' Cleared first so the flag reflects only this pass; Step3b calls Step2 again, which
        ' resets it once more.
        _eRemoved = False
        If _r1.EndsWith(StringResources.crv(264870896)) Then
            Dim index As Integer = _word.Length - 2
            If IsValidEnEnding(index) Then
                _eRemoved = True
                Truncate(index)
                UndoubleEnding()
            End If
        End If
    End Sub

    Private Sub Step3a()
        If _r2.EndsWith(StringResources.crv(264873535)) Then
            ' Removes the last four characters unless the character just before them is c. It then
            ' runs RemoveEnEnding when the shortened word ends as in Step1's third branch.
            Dim index As Integer = _word.Length - 5
            If _word(index) <> "c"c Then
                Truncate(index)
                If _word.ToString().EndsWith(StringResources.crv(264873546)) Then
                    index = _word.Length - 3
                    RemoveEnEnding(index)
                End If
            End If
        End If
    End Sub

    Private Sub Step3b()
        ' The branches remove three, two, four, four and three characters in turn. The first
        ' branch re-tests _r2 after Truncate has shortened it. The third branch runs Step2 again,
        ' and the last branch needs _eRemoved from the Step2 pass.
        If _r2.EndsWith(StringResources.crv(264873580)) OrElse _r2.EndsWith(StringResources.crv(264870839)) Then
            Dim index As Integer = _word.Length - 4
            Truncate(index)
            If _r2.EndsWith(StringResources.crv(264873590)) AndAlso Not _r2.EndsWith(StringResources.crv(264873593)) Then
                index = _word.Length - 3
                Truncate(index)
            Else
                UndoubleEnding()
            End If
        ElseIf _r2.EndsWith(StringResources.crv(264873590)) AndAlso Not _r2.EndsWith(StringResources.crv(264873593)) Then
            Dim index As Integer = _word.Length - 3
            Truncate(index)
        ElseIf _r2.EndsWith(StringResources.crv(264873859)) Then
            Dim index As Integer = _word.Length - 5
            Truncate(index)
            Step2()
        ElseIf _r2.EndsWith(StringResources.crv(264873876)) Then
            Dim index As Integer = _word.Length - 5
            Truncate(index)
        ElseIf _r2.EndsWith(StringResources.crv(264873881)) AndAlso _eRemoved Then
            Dim index As Integer = _word.Length - 4
            Truncate(index)
        End If
    End Sub

    ''' <summary>
    ''' Keeps characters 0 through index and trims each region to the part that survives; r1Start is
    ''' the index just before R1. Example: 'abcdef' with R1 'ef' gives r1Start 3. Truncate(4) leaves
    ''' 'abcde' with R1 'e', while Truncate(2) leaves 'abc' with an empty R1.
    ''' </summary>
    Private Sub Truncate(ByVal index As Integer)
        Dim r1Start As Integer = _word.Length - _r1.Length - 1
        Dim r2Start As Integer = _word.Length - _r2.Length - 1
        _word.Remove(index + 1, _word.Length - index - 1)
        If index > r1Start Then
            _r1 = _r1.Substring(0, index - r1Start)
        Else
            _r1 = String.Empty
        End If
        If index > r2Start Then
            _r2 = _r2.Substring(0, index - r2Start)
        Else
            _r2 = String.Empty
        End If
    End Sub

    Private Sub Step4()
        Dim length As Integer = _word.Length
        ' Drops one of a pair of equal letters at the third-last and second-last positions when
        ' the fourth-last and last letters are consonants and the last is not I. Example: 'straat'
        ' has r and t as consonants with 'aa' between them, so it becomes 'strat'.
        If length > 4 AndAlso Not IsVowel(length - 4) AndAlso Not IsVowel(length - 1) AndAlso _word(length - 1) <> "I"c AndAlso _word(length - 3) = _word(length - 2) Then
            _word.Remove(length - 2, 1)
        End If
    End Sub

    Private Sub Finish()
        _word.Replace("I"c, "i"c)
        _word.Replace("Y"c, "y"c)
    End Sub

    Public Function Normalize(ByVal word As String) As String Implements ITextNormalizer.Normalize
        ' A new builder per call replaces the previous word, and FindRegions and Step2 reset _r1,
        ' _r2 and _eRemoved.
        _word = New StringBuilder(word)
        Prepare()
        FindRegions()
        Step1()
        Step2()
        Step3a()
        Step3b()
        Step4()
        Finish()
        Return _word.ToString()
    End Function

End Class
