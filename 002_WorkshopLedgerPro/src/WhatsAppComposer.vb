Imports Syrara.Messaging

''' <summary>
'''     Puts together a WhatsApp message to send.  Composing and building a
'''     <c>wa.me</c> link is the only part automated; the user still taps Send
'''     inside WhatsApp.  This class just produces the draft and logs it,
'''     using Syrara.Messaging (PhoneHelper + WaLinkBuilder).
''' </summary>
Public Class WhatsAppComposer

    ''' <summary>
    ''' Audit log writer; every Compose call records one row through it before the draft is
    ''' returned.
    ''' </summary>
    Private ReadOnly _log As MessageLogRepository
    Private ReadOnly _countryCode As String

    Public Sub New(provider As IDbProvider)
        _log = New MessageLogRepository(provider)
        ' The profile is read once, at construction, so this instance keeps the country code it
        ' found then. A missing profile or a blank code falls back to the code a freshly
        ' constructed WorkshopProfile carries.
        Dim prof = New WorkshopProfileRepository(provider).GetProfile()
        _countryCode = If(prof Is Nothing OrElse String.IsNullOrWhiteSpace(prof.DefaultCountryCode),
                          New WorkshopProfile().DefaultCountryCode,
                          prof.DefaultCountryCode)
    End Sub

    ''' <summary>Substitute {Token} placeholders into a template body.</summary>
    Public Shared Function Fill(templateBody As String,
                                tokens As IDictionary(Of String, String)) As String
        ' A null template becomes empty text, and a null token value becomes an empty replacement.
        ' Example: "Hi {Name}" with Name = "Ann" gives "Hi Ann". Keys that are not in the body are
        ' ignored, and placeholders with no key stay as written.
        Dim body = If(templateBody, "")
        If tokens IsNot Nothing Then
            For Each kvp In tokens
                body = body.Replace("{" & kvp.Key & "}", If(kvp.Value, ""))
            Next
        End If
        Return body
    End Function

    ''' <summary>
    '''   Guarded template fill.  Substitutes the tokens like
    '''   <see cref="Fill"/>, but first substitutes a defined fallback word for
    '''   a token the caller left blank where one exists (eg {VehicleDesc} to
    '''   "vehicle" when no car details were recorded).  It scans the template
    '''   body for braced placeholders and, if any cannot be resolved (a token
    '''   with no supplied value and no fallback), reports the first one's name
    '''   in <paramref name="unresolvedToken" /> so the caller can abort the
    '''   send rather than ship a message bearing a literal "{Token}".
    '''   <paramref name="unresolvedToken" /> is Nothing when the body is clean.
    '''   Filled values are not scanned for placeholders, so a "{word}" inside a
    '''   value (a remark, a name) is never flagged.
    ''' </summary>
    ''' <param name="templateBody">The raw template body.</param>
    ''' <param name="tokens">The token name to value map (e.g. VehicleDesc).</param>
    ''' <param name="unresolvedToken">Receives the name of the first
    '''   unresolved placeholder, or stays Nothing.</param>
    Public Shared Function FillGuarded(templateBody As String,
                                       tokens As IDictionary(Of String, String),
                                       ByRef unresolvedToken As String) As String
        unresolvedToken = Nothing
        Dim body  = If(templateBody, "")
        ' This map is case-insensitive, so the step 2 lookup for a placeholder written "{name}"
        ' finds a token supplied as "Name".
        Dim toks  = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' Step 1: copy the supplied tokens, substituting the fallback word for
        ' any supplied value that is blank (eg VehicleDesc when no car details
        ' were recorded).
        If tokens IsNot Nothing Then
            For Each kvp In tokens
                Dim v As String = If(kvp.Value, "")
                ' A fallback only applies to keys the caller supplied. An omitted VehicleDesc key
                ' is not filled in, so step 2 reports it as unresolved.
                If v.Length = 0 AndAlso _fallbacks.ContainsKey(kvp.Key) Then v = _fallbacks(kvp.Key)
                toks(kvp.Key) = v
            Next
        End If

        ' Step 2: detect a token still naming a braced placeholder but with no
        ' value - it has no fallback mapping and the caller did not supply it.
        ' Only the template body is scanned, never substituted text.
        For Each m As System.Text.RegularExpressions.Match In _placeholder.Matches(body)
            Dim name As String = m.Groups(1).Value
            ' Only the first unresolved name is kept; later matches are still looped over but left
            ' alone. Example: "Your {VehicleDesc} is ready, {Name}" with VehicleDesc blank and no
            ' Name gives unresolvedToken "Name" and the body "Your vehicle is ready, {Name}".
            If unresolvedToken Is Nothing Then
                If Not toks.ContainsKey(name) OrElse toks(name).Length = 0 Then
                    unresolvedToken = name
                End If
            End If
        Next

        ' Step 3: build the final body, substituting every collected token.
        Dim outBody As String = body
        For Each kvp In toks
            ' Substitution runs even when a token is unresolved, so the returned body can still
            ' hold a literal placeholder. The caller decides from unresolvedToken whether to send.
            outBody = System.Text.RegularExpressions.Regex.Replace(outBody,
                "\{" & System.Text.RegularExpressions.Regex.Escape(kvp.Key) & "\}",
                Function(mm) kvp.Value,
                System.Text.RegularExpressions.RegexOptions.IgnoreCase Or
                System.Text.RegularExpressions.RegexOptions.CultureInvariant)
        Next
        Return outBody
    End Function

    ''' <summary>
    ''' Names may only be letters, digits and underscores, so "{Vehicle Desc}" or "{}" is never
    ''' treated as a placeholder.
    ''' </summary>
    Private Shared ReadOnly _placeholder As New System.Text.RegularExpressions.Regex(
        "\{([A-Za-z0-9_]+)\}", System.Text.RegularExpressions.RegexOptions.Compiled)

    ' The single defined fallback word when a template placeholder's source
    ' field is blank. e.g. {VehicleDesc} -> "vehicle" when no car is recorded.
    Private Shared ReadOnly _fallbacks As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"VehicleDesc", "vehicle"}
    }

    ''' <summary>
    '''   Fill the template, normalise the number, build the wa.me link and
    '''   write the audit row.  Returns the ready-to-launch link and body for
    '''   the UI to open in WhatsApp on the user's tap.
    ''' </summary>
    Public Function Compose(templateKey As String, templateBody As String,
                            rawNumber As String, tokens As IDictionary(Of String, String),
                            customerId As Long?, jobCardId As Long?,
                            sentByUserId As Long?, actorName As String) As Composed
        ' This uses plain Fill, so no placeholder check happens here; any leftover "{Token}" ends
        ' up in both the link and the logged body.
        Dim body  = Fill(templateBody, tokens)
        ' The same normalised number feeds both the wa.me link and the log row, so the audit
        ' records exactly the number the link targets.
        Dim e164  = PhoneHelper.NormalizeToE164(rawNumber, _countryCode)
        Dim link  = WaLinkBuilder.Build(e164, body)
        ' The log row is written before returning, so if Log throws, the caller gets no link.
        _log.Log(templateKey, "WhatsApp", customerId, jobCardId, e164, body, "Composed",
                 sentByUserId, actorName, "Sent", Nothing)
        Return New Composed With {.E164 = e164, .Body = body, .Url = link}
    End Function

    ''' <summary>
    ''' Value returned to the UI: Url is the link to launch, and E164 and Body are the parts it was
    ''' built from.
    ''' </summary>
    Public Structure Composed
        Public E164 As String
        Public Body As String
        Public Url  As String
    End Structure

End Class
