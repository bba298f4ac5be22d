Imports System.Globalization

''' <summary>
''' Fails an empty or blank value. The error content is an exception, so a view shows its Message
''' (ContactInfoWindow reads ErrorContent.Message).
''' </summary>
Public Class TextBoxNotEmptyValidationRule
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        If String.IsNullOrWhiteSpace(If(value?.ToString, String.Empty)) Then
            Return New ValidationResult(False, New ArgumentException("This field cannot be empty."))
        End If
        Return ValidationResult.ValidResult
    End Function
End Class
