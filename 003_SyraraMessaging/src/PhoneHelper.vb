Imports System.Text.RegularExpressions

Public NotInheritable Class PhoneHelper

    ''' <summary>
    ''' Only whitespace, parentheses, dots and dashes are removed; any other character, such as a
    ''' letter or slash, survives and fails the final digits-only check.
    ''' </summary>
    Private Shared ReadOnly SeparatorRegex As New Regex("[\s\(\)\.\-]", RegexOptions.Compiled)
    Private Shared ReadOnly DigitsOnlyRegex As New Regex("^\d+$", RegexOptions.Compiled)

    ''' <summary>
    ''' The private constructor allows no instances; the class keeps no state.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns 8 to 15 digits with no leading '+', or throws ArgumentException; a null raw is
    ''' treated as empty and so always throws.
    ''' </summary>
    Public Shared Function NormalizeToE164(raw As String, defaultCountryCode As String) As String
        ' This is checked before raw is looked at, so a bad country code throws for any input.
        If String.IsNullOrEmpty(defaultCountryCode) OrElse Not DigitsOnlyRegex.IsMatch(defaultCountryCode) Then
            Throw New ArgumentException(
                "defaultCountryCode is required and must be digits only, no '+'.",
                NameOf(defaultCountryCode))
        End If

        ' Step 1: strip spaces, parentheses, dots, dashes.
        Dim stripped As String = SeparatorRegex.Replace(If(raw, String.Empty), String.Empty)

        ' Step 2: normalise to digits-only string without leading '+'.
        Dim digits As String

        ' Order matters: "00" is tested before a single "0", and 8 to 15 digit numbers already
        ' starting with the code are kept before the 7 to 11 digit national case would prepend it.
        ' With code "44", "020 1234 5678" strips to "02012345678" and becomes "442012345678".
        If stripped.StartsWith("+", StringComparison.Ordinal) Then
            ' Step 3: leading '+', keep digits after '+'.
            digits = stripped.Substring(1)
        ElseIf stripped.StartsWith("00", StringComparison.Ordinal) Then
            ' Step 4: '00' international prefix.
            digits = stripped.Substring(2)
        ElseIf stripped.StartsWith("0", StringComparison.Ordinal) Then
            ' Step 5: trunk prefix, replace leading '0' with country code.
            digits = defaultCountryCode & stripped.Substring(1)
        ElseIf DigitsOnlyRegex.IsMatch(stripped) AndAlso stripped.Length >= 8 AndAlso stripped.Length <= 15 AndAlso
               stripped.StartsWith(defaultCountryCode, StringComparison.Ordinal) Then
            ' Already have country code (no '+').
            digits = stripped
        ElseIf DigitsOnlyRegex.IsMatch(stripped) AndAlso stripped.Length >= 7 AndAlso stripped.Length <= 11 Then
            ' National number without trunk prefix: prepend country code.
            digits = defaultCountryCode & stripped
        Else
            ' Step 8: unknown — fall through to final validation.
            digits = stripped
        End If

        ' Step 9: validate final digits.
        If DigitsOnlyRegex.IsMatch(digits) AndAlso digits.Length >= 8 AndAlso digits.Length <= 15 Then
            ' The '+', "00" and fall-through branches rely on this check alone, so "+12" or "abc"
            ' reaches the throw below.
            Return digits
        End If

        Throw New ArgumentException(
            "Cannot normalise '" & (If(raw, String.Empty)) & "' to a valid E.164 number.",
            NameOf(raw))
    End Function

    ''' <summary>
    ''' Turns the ArgumentException from NormalizeToE164 into False, with e164 set to Nothing; other
    ''' exception types still propagate.
    ''' </summary>
    Public Shared Function TryNormalize(raw As String, defaultCountryCode As String, ByRef e164 As String) As Boolean
        Try
            e164 = NormalizeToE164(raw, defaultCountryCode)
            Return True
        Catch ex As ArgumentException
            e164 = Nothing
            Return False
        End Try
    End Function

End Class
