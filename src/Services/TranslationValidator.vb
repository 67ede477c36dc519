' Flags translated regions whose translations lost content that must survive translation, such as
' numbers with units, URLs, emails, model codes and phone-like digit runs. It also flags missing
' protected terms, missing fixed-dictionary translations and empty translations. Regions marked to
' keep their original text, or excluded, are skipped. Each problem sets ReviewRequired and adds a
' message to the region's Warning, separated by "; ". Tokens come from one shared regex and have
' their whitespace removed before they are compared.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports ShoppingImageAiPro.Models

Namespace Services
    Public Class TranslationValidator
        ''' <summary>
        ''' The alternatives match a URL, an email, a number with a unit not followed by a letter, a
        ''' USB- code, a code of three or more characters with at least one letter and one digit, a
        ''' phone-like run of eight or more characters, or a bare number. Alternatives are tried in
        ''' that order at each position, so in "3000 mAh" the unit form wins over the bare number
        ''' "3000".
        ''' </summary>
        Private Shared ReadOnly CriticalPattern As New Regex("(?ix)(https?://\S+|[\w.\-+]+@[\w.\-]+\.\w+|(?<![A-Z0-9])\d+(?:[.,]\d+)?\s*(?:mAh|Ah|[kmg]?Hz|[kmg]?Pa|psi|bar|GB|MB|TB|KB|cm|mm|kg|mg|ml|g|L|kV|V|kW|W|℃|°C|%)(?![A-Z])|(?<![A-Z0-9])USB-[A-Z0-9]+(?![A-Z0-9])|(?<![A-Z0-9])(?=[A-Z0-9/_-]*[A-Z])(?=[A-Z0-9/_-]*\d)[A-Z0-9][A-Z0-9/_-]{2,}(?![A-Z0-9])|(?<![A-Z0-9])\+?\d[\d\-\s()]{6,}\d|(?<![\d.,])\d+(?:[.,]\d+)?(?![\d.,]))",
                                                                 RegexOptions.Compiled Or RegexOptions.CultureInvariant)

        Public Sub Validate(result As ImageTranslationResult, settings As AppSettings)
            If result Is Nothing Then Throw New ArgumentNullException(NameOf(result))
            If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))

            For Each region In result.Regions
                If region.PreserveOriginal OrElse region.Excluded Then Continue For

                Dim originalTokens = ExtractCriticalTokens(region.OriginalText)
                Dim translatedTokens = ExtractCriticalTokens(region.TranslatedText)
                For Each token In originalTokens
                    ' The check is one-way and ignores case: only values that disappeared are
                    ' flagged, and values added by the translation are not.
                    If Not translatedTokens.Contains(token, StringComparer.OrdinalIgnoreCase) Then
                        region.ReviewRequired = True
                        region.Warning = AppendWarning(region.Warning, "중요 값이 번역문에서 누락/변경됨: " & token)
                    End If
                Next

                For Each term In settings.ProtectedTerms
                    If String.IsNullOrWhiteSpace(term) Then Continue For
                    ' This is a plain substring test, so a term found inside a longer word still
                    ' counts. A missing translation is treated as empty.
                    If region.OriginalText.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                       If(region.TranslatedText, String.Empty).IndexOf(term, StringComparison.OrdinalIgnoreCase) < 0 Then
                        region.ReviewRequired = True
                        region.Warning = AppendWarning(region.Warning, "번역 금지어가 변경됨: " & term)
                    End If
                Next

                For Each pair In settings.FixedDictionary
                    If String.IsNullOrWhiteSpace(pair.Key) OrElse String.IsNullOrWhiteSpace(pair.Value) Then Continue For
                    ' If the original contains the key, the translation must contain the mapped
                    ' value somewhere.
                    If region.OriginalText.IndexOf(pair.Key, StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                       If(region.TranslatedText, String.Empty).IndexOf(pair.Value, StringComparison.OrdinalIgnoreCase) < 0 Then
                        region.ReviewRequired = True
                        region.Warning = AppendWarning(region.Warning, "고정번역 누락/변경: " & pair.Key & " → " & pair.Value)
                    End If
                Next

                ' An empty translation gets this warning as well as any token warnings above,
                ' since every original token counts as missing.
                If String.IsNullOrWhiteSpace(region.TranslatedText) Then
                    region.ReviewRequired = True
                    region.Warning = AppendWarning(region.Warning, "번역문이 비어 있습니다.")
                End If
            Next
        End Sub

        Private Shared Function ExtractCriticalTokens(value As String) As List(Of String)
            Dim tokens As New List(Of String)()
            ' Empty or blank text yields no tokens, so it never causes a missing-value warning.
            If String.IsNullOrWhiteSpace(value) Then Return tokens
            For Each m As Match In CriticalPattern.Matches(value)
                Dim t = NormalizeToken(m.Value)
                ' Duplicates are dropped without regard to case, so a value repeated in the text
                ' is reported once.
                If t.Length > 0 AndAlso Not tokens.Contains(t, StringComparer.OrdinalIgnoreCase) Then tokens.Add(t)
            Next
            Return tokens
        End Function

        Private Shared Function NormalizeToken(value As String) As String
            ' Removing all whitespace makes "3000 mAh" and "3000mAh" compare as equal.
            Return Regex.Replace(value.Trim(), "\s+", "")
        End Function

        Private Shared Function AppendWarning(existing As String, message As String) As String
            If String.IsNullOrWhiteSpace(existing) Then Return message
            Return existing & "; " & message
        End Function
    End Class
End Namespace
