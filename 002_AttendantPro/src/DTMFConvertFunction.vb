' Shared helper that decides whether an element tied to a KeypadModeEnum shows or collapses;
' shouldShowDTMF picks which mode makes it visible, so a pair of elements can swap when the keypad
' enters or leaves DTMF mode.
Imports System.Windows

Friend Class DTMFConvertFunction

    Friend Shared Function GetVisibility(value As Object, targetType As Type, shouldShowDTMF As Boolean) As Visibility

        If TypeOf value Is KeypadModeEnum AndAlso targetType Is GetType(Visibility) Then
            If CType(value, KeypadModeEnum) = KeypadModeEnum.DTMF Then
                Return If(shouldShowDTMF, Visibility.Visible, Visibility.Collapsed)
            Else
                Return If(shouldShowDTMF, Visibility.Collapsed, Visibility.Visible)
            End If
        Else
            Throw New InvalidOperationException($"The target must be a {NameOf(Visibility)}")
        End If

    End Function

End Class
