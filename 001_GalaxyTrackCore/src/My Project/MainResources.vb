Namespace My
''' <summary>
''' The station manager's log texts. Their wording is not part of this source: each text is its key,
''' with {0} where a station name is formatted in.
''' </summary>
Friend Module MainResources
    Friend Const T2 As String = "T2 {0}"
    Friend Const T5 As String = "T5 {0}"
    Friend Const T8 As String = "T8 {0}"
    Friend Const T11 As String = "T11 {0}"
    Friend Const T14 As String = "T14 {0}"
    Friend Const T17 As String = "T17 {0}"
    Friend Const T20 As String = "T20 {0}"
    Friend Const T23 As String = "T23 {0}"
    Friend Const T635 As String = "T635"
    Friend Const T636 As String = "T636"
    Friend Const T637 As String = "T637"
    Friend Const T638 As String = "T638"
    Friend Const T639 As String = "T639 {0}"
    Friend Const T640 As String = "T640"
    Friend Const T641 As String = "T641"
    Friend Const T642 As String = "T642"
End Module
End Namespace
