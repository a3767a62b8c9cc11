''' <summary>
''' The grammar of a USEFUL email address in this shop -- the one question
''' every cashier-facing surface must answer the same way [D-59].
'''
''' [D-76]. THE decision is not the regex. Email is, like CustomerType, an
''' APPLICATION-OWNED vocabulary -- there is no database grammar for an
''' address, so the VALIDATOR is the whole contract: one function, called
''' from every surface that captures or confirms an address, so that the
''' shop cannot be promised something a surface will quietly not deliver.
'''
''' THE GRAMMAR is deliberately LOOSER than full RFC 5322 and stricter than
''' "contains an @". A shop cashier's honest question is "would this mail
''' reach someone" -- an apostrophe in a surname is lawful in a mailbox,
''' so it is ACCEPTED, never "corrected" or refused for looking unusual.
''' A real domain needs at least two labels and an alphabetic TLD.
''' This is NOT a deliverability check and does not pretend to be one.
''' Usefulness, not truth, is the syntax's job ([D-48] P1's long arm, restated).
''' </summary>
Public NotInheritable Class InputRules

    ''' <summary>The one confirm-message every surface uses for a failure.</summary>
    Public Const EmailMessage As String =
        "Enter a valid email address (for example ada@example.com), or leave it blank."

    ''' <summary>
    ''' A private constructor means the class cannot be instantiated. It is used only through
    ''' its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Whether the text is a useful email address. Surrounding whitespace is
    ''' ignored (clerks key it); an interior space, or zero/two-plus "@"s,
    ''' never is.  The domain is "a.b.c" -- label characters are letters,
    ''' digits and "-" (never at a label's edge), the final label is ALPHA.
    ''' A blank text is NOT "an email" -- presence is [D-59]'s question
    ''' (entry address fields are OPTIONALLY EMPTY), and it is answered by
    ''' IsEmailOrBlank below.
    ''' </summary>
    Public Shared Function IsEmail(text As String) As Boolean
        ' Null, empty and all-whitespace input all return False here. Blank acceptance belongs
        ' only to IsEmailOrBlank.
        If String.IsNullOrWhiteSpace(text) Then Return False
        Dim value = text.Trim()

        ' An interior space means this cannot be an address at all.
        If value.Any(Function(c) Char.IsWhiteSpace(c)) Then Return False

        ' An at of -1 (no "@") or 0 (leading "@") is rejected. The second search starts after
        ' the first "@", so "a@@b.com" fails because a second one is found at 2.
        Dim at = value.IndexOf("@"c)
        If at <= 0 OrElse value.IndexOf("@"c, at + 1) >= 0 Then Return False
        Dim mailbox = value.Substring(0, at)
        Dim domain = value.Substring(at + 1)
        ' The mailbox cannot be empty once at > 0. The domain is empty when "@" is last, as in
        ' "ada@".
        If mailbox.Length = 0 OrElse domain.Length = 0 Then Return False

        ' A dot may not lead or end the mailbox, and a real address never
        ' wants it twice running.
        If mailbox.StartsWith(".") OrElse
           mailbox.EndsWith(".") OrElse
           mailbox.Contains("..") Then Return False

        ' Split keeps empty entries, so "example..com", ".com" or a trailing dot yields an
        ' empty label, which the loop rejects.
        Dim labels = domain.Split("."c)
        ' "at least two labels" is what keeps this reading as an address,
        ' not a LAN name (or "gmail"): a recipient address with no dot has
        ' no delivery surface on the shop's side of the wire.
        If labels.Length < 2 Then Return False
        For Each label In labels
            If label.Length = 0 Then Return False

            ' Whether a label may be a domain label is a syntactic
            ' question only: this test never consults DNS. A label may not
            ' begin or end in "-"; letters of any script, digits and "-"
            ' are allowed.
            If label.StartsWith("-") OrElse
               label.EndsWith("-") Then Return False
            ' IsLetterOrDigit accepts letters and digits of any script. Underscores,
            ' apostrophes and other punctuation are refused in the domain even though the
            ' mailbox allows them.
            If label.Any(Function(c) Not (Char.IsLetterOrDigit(c) OrElse c = "-"c)) _
                Then Return False
        Next

        ' A USEFUL recipient address names a TLD of at least two letters
        ' and no digits: a@b.c is not one.
        Dim tld = labels(labels.Length - 1)
        If tld.Length < 2 Then Return False
        ' A TLD such as "c0" or "123" fails here, even though it passed the per-label check
        ' above.
        If tld.Any(Function(c) Not Char.IsLetter(c)) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' The FIELD test: Blank is "Optional to give". Only a NON-blank string's
    ''' grammar is this module's question.
    ''' </summary>
    Public Shared Function IsEmailOrBlank(text As String) As Boolean
        ' Blank or whitespace-only text short-circuits to True. Anything else must pass the
        ' full IsEmail grammar, untrimmed input included.
        Return String.IsNullOrWhiteSpace(text) OrElse IsEmail(text)
    End Function
End Class
