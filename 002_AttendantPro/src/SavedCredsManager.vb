Imports CredentialManagement

''' <summary>
''' The alternate credentials for EWS, UCWA and CRM, kept in the Windows credential store, one entry per type.
''' </summary>
Public NotInheritable Class SavedCredsManager

    Public Enum CredType
        EWS
        UCWA
        CRM
    End Enum

    Public Shared ReadOnly Property Current As New SavedCredsManager

    Private Sub New()
    End Sub

    Private Shared Function TargetName(type As CredType) As String
        Return $"AttendantPro_Alternate{type}Credential"
    End Function

    ''' <summary>
    ''' The stored credential, which the caller disposes; Nothing when none is stored.
    ''' </summary>
    Public Function RetrieveCredential(type As CredType) As Credential
        Dim cred As New Credential With {.Target = TargetName(type)}
        If cred.Load() Then Return cred
        cred.Dispose()
        Return Nothing
    End Function

    Public Function IsCredentialSet(type As CredType) As Boolean
        Using cred As New Credential With {.Target = TargetName(type)}
            Return cred.Exists()
        End Using
    End Function

    Public Sub DeleteCredential(type As CredType)
        Using cred As New Credential With {.Target = TargetName(type)}
            cred.Delete()
        End Using
    End Sub

    ''' <summary>
    ''' Asks for a user name and password and stores them; nothing is stored when the prompt is cancelled or the
    ''' user name left empty.
    ''' </summary>
    Public Sub SetCredential(type As CredType)
        Dim userName As New TextBox With {.MinWidth = 250, .Margin = New Thickness(0, 2, 0, 8)}
        Dim password As New PasswordBox With {.Margin = New Thickness(0, 2, 0, 8)}
        Dim okButton As New Button With {.Content = LocalizedResources.LocalizedStrings._OK, .IsDefault = True, .MinWidth = 75, .HorizontalAlignment = HorizontalAlignment.Right}
        Dim panel As New StackPanel With {.Margin = New Thickness(12)}
        panel.Children.Add(New TextBlock With {.Text = "User name"})
        panel.Children.Add(userName)
        panel.Children.Add(New TextBlock With {.Text = "Password"})
        panel.Children.Add(password)
        panel.Children.Add(okButton)
        Dim prompt As New Window With {.Title = $"{type} credentials", .Content = panel, .SizeToContent = SizeToContent.WidthAndHeight,
                                       .ResizeMode = ResizeMode.NoResize, .WindowStartupLocation = WindowStartupLocation.CenterScreen}
        AddHandler okButton.Click, Sub() prompt.DialogResult = True
        userName.Focus()
        If prompt.ShowDialog() = True AndAlso Not String.IsNullOrWhiteSpace(userName.Text) Then
            Using cred As New Credential(userName.Text.Trim(), password.Password, TargetName(type))
                cred.Save()
            End Using
        End If
    End Sub
End Class
