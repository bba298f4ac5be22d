' Maps letters to telephone keypad digits. A single character is uppercased and matched to its key
' group, and anything else passes through unchanged. A whole string is converted character by
' character, so "Hi5!" becomes "445!".
Imports System.Text

Module ConvertLetterToDTMF
    Function ConvertSingleLetterToDTMFNumber(ByVal character As String) As String
        Dim returnChar As String = String.Empty

        ' Uppercasing lets lowercase letters match, so "k" yields "5".
        Select Case character.ToUpper()
            Case "A", "B", "C"
                returnChar = "2"

            Case "D", "E", "F"
                returnChar = "3"

            Case "G", "H", "I"
                returnChar = "4"

            Case "J", "K", "L"
                returnChar = "5"

            Case "M", "N", "O"
                returnChar = "6"

            ' The P–S and W–Z groups hold four letters each, as on a standard keypad.
            Case "P", "Q", "R", "S"
                returnChar = "7"

            Case "T", "U", "V"
                returnChar = "8"

            Case "W", "X", "Y", "Z"
                returnChar = "9"
            Case Else
                ' Digits, punctuation and strings longer than one character are returned
                ' unchanged.
                returnChar = character
        End Select

        Return returnChar
    End Function
    Function ConvertSingleLetterToDTMFNumber(ByVal character As Char) As String
        Return ConvertSingleLetterToDTMFNumber(character.ToString)
    End Function
    Function ConvertLettersToDTMFString(ByVal letters As String) As String
        Dim returnVal As StringBuilder = New StringBuilder

        For Each character As Char In letters
            returnVal.Append(ConvertSingleLetterToDTMFNumber(character))
        Next
        Return returnVal.ToString()
    End Function

End Module
