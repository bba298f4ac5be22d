Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions
Imports System.Globalization


Public Class EmailAddressValidator

    ''' <summary>
    ''' Set by DomainMapper inside the Replace callback to report a failed domain conversion;
    ''' IsValidEmail resets it before each check.
    ''' </summary>
    Private invalid As Boolean = False

    ''' <summary>
    ''' Returns True only when the domain converts to ASCII and the rewritten string then matches
    ''' the format pattern; for example, a local part with two dots in a row fails because a dot may
    ''' not be followed by another dot.
    ''' </summary>
    Public Function IsValidEmail(strIn As String) As Boolean

        invalid = False
        If String.IsNullOrEmpty(strIn) Then
            Return False
        End If

        ' Use IdnMapping class to convert Unicode domain names.
        Try
            ' Everything after the first @ is handed to DomainMapper, so a domain label such as
            ' bücher is rewritten as xn--bcher-kva; a timeout counts as invalid.
            strIn = Regex.Replace(strIn, _
                                   "(@)(.+)$", AddressOf Me.DomainMapper, RegexOptions.None, _
                                   TimeSpan.FromMilliseconds(200))
        Catch e As RegexMatchTimeoutException
            Return False
        End Try

        If invalid Then
            Return False
        End If

        ' Return true if strIn is in valid e-mail format.
        Try
            ' http://www.regular-expressions.info/email.html
            Return Regex.IsMatch(strIn, _
                   "^(?(" & Chr(34) & ")(" & Chr(34) & ".+?(?<!\\)" & Chr(34) & "@)|(([0-9a-z]((\.(?!\.))|[-!#\$%&'\*\+/=\?\^`\{\}\|~\w])*)(?<=[0-9a-z])@))" & _
                   "(?(\[)(\[(\d{1,3}\.){3}\d{1,3}\])|(([0-9a-z][-\w]*[0-9a-z]*\.)+[a-z0-9][\-a-z0-9]{0,22}[a-z0-9]))$", _
                    RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(250))
        Catch e As RegexMatchTimeoutException
            Return False
        End Try

    End Function

    Private Function DomainMapper(ByVal match As Match) As String
        ' IdnMapping class with default property values.
        Dim idn As IdnMapping = New IdnMapping

        Dim domainName As String = match.Groups(2).Value
        Try
            domainName = idn.GetAscii(domainName)
        Catch ex As ArgumentException
            ' GetAscii rejects, for instance, an empty label; the flag then makes IsValidEmail
            ' return False.
            invalid = True
        End Try
        Return match.Groups(1).Value + domainName

    End Function

End Class
