Namespace RenleTro
Public Class MiscHelper
    ''' <summary>
    ''' Letters, digits, underscore, dash and period.
    ''' </summary>
    Public Const ValidCharacters As String = "^[A-Za-z0-9_.-]+$"
    ''' <summary>
    ''' ValidCharacters plus spaces and common punctuation, for descriptions.
    ''' </summary>
    Public Const ValidExtendedCharacters As String = "^[A-Za-z0-9_.\- ,;:()/#&'+]+$"
End Class
End Namespace
