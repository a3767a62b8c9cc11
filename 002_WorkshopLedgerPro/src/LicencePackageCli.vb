Imports System.IO
Imports System.Text
Imports Syrara.Licensing
Imports Newtonsoft.Json.Linq

''' <summary>
''' A read-only, hidden debugging entry point for the signed-licence package —
''' <c>WorkshopLedgerPro.exe --verify-package "&lt;file&gt;"</c>.
'''
''' <para>When a signed package is refused at activation, the operator's question is WHY. This
''' routine prints the wrapper field by field, what this build expects, and then runs the SHIPPED
''' <see cref="LicenseVerifier"/> verbatim — there is no second verification path.</para>
'''
''' <para>It does file inspection and signature checks only. It opens no database and touches no
''' licence store.</para>
''' </summary>
Public NotInheritable Class LicencePackageCli

   ''' <summary>
   ''' Every member is shared, so the constructor is private to stop instances being made.
   ''' </summary>
   Private Sub New()
   End Sub

   ''' <summary>
   ''' Runs the verification dump. Returns the process exit code: 0 = the package verified VALID;
   ''' 1 = the package was READ but REFUSED; 2 = usage / could-not-read (the package itself was
   ''' not classified, so the exit code does not imply it is "invalid data").
   ''' </summary>
   Public Shared Function Run(args As String()) As Integer
      ' The flag is matched case-insensitively anywhere in args, and the path must be the very
      ' next argument. Args from Environment.GetCommandLineArgs start with the executable, so for
      ' {exe, "--verify-package"} idx is 1, which is not below Length - 1 = 1, and usage is
      ' printed.
      Dim idx = Array.FindIndex(args, Function(a) String.Equals(a, "--verify-package", StringComparison.OrdinalIgnoreCase))
      If idx < 0 OrElse idx >= args.Length - 1 Then
         Console.WriteLine("usage: WorkshopLedgerPro.exe --verify-package ""<file>""")
         Console.WriteLine("       the file may be a .wlplic package OR a raw activate response containing licence_package")
         Return 2
      End If

      ' Only the single argument after the flag is taken, so a path containing spaces must arrive
      ' as one quoted argument.
      Dim path As String = args(idx + 1)
      If Not File.Exists(path) Then
         Console.WriteLine("not found: " & path)
         Return 2
      End If

      Dim input As String
      Try
         ' The file is read as UTF-8 text, and the length printed next counts characters, not
         ' bytes.
         input = File.ReadAllText(path, Encoding.UTF8)
      Catch ex As Exception
         Console.WriteLine("could not read: " & ex.Message)
         Return 2
      End Try

      Console.WriteLine("=== WorkshopLedger Pro — licence package inspection ===")
      Console.WriteLine("file: " & path & "  (" & input.Length & " chars)")
      Console.WriteLine()

      ' A raw activate response has the signed package nested under "licence_package". Detect and
      ' unwrap it here, so the response the server returned can be handed in as it is.
      Dim packageText As String = input
      ' There are three outcomes. An object with a non-null licence_package is unwrapped. An
      ' object without it is used whole, with no message. Anything that does not parse as an
      ' object falls to the catch.
      Try
         Dim whole As JObject = JObject.Parse(input)
         Dim inner As JToken = whole("licence_package")
         If inner IsNot Nothing AndAlso inner.Type <> JTokenType.Null Then
            ' The nested token is re-serialised compactly, so packageText holds JSON text again,
            ' which is the form ParsePackage takes below.
            packageText = inner.ToString(Newtonsoft.Json.Formatting.None)
            Console.WriteLine("input was a RAW ACTIVATE RESPONSE — unwrapped licence_package (" &
                              packageText.Length & " chars)")
            ' The success and error_code values are echoed only for context; they play no part in
            ' the result or the exit code.
            Console.WriteLine("  server success flag : " & If(whole("success") Is Nothing, "(absent)", whole("success").ToString()))
            Console.WriteLine("  server error_code   : " & If(whole("error_code") Is Nothing, "(absent)", whole("error_code").ToString()))
            Console.WriteLine()
         End If
      Catch
         ' Not a JSON object at the top level — treat the whole file as the package.
         Console.WriteLine("(input is not a JSON object at the top level — passing it through as-is)")
         Console.WriteLine()
      End Try

      Console.WriteLine("--- wrapper fields, as received ---")
      Try
         ' This section only prints. Any exception inside it, including one from the CType below
         ' when header is not a JSON object, is caught, and the run continues to the shipped
         ' verifier.
         Dim wrapper As JObject = JObject.Parse(packageText)
         Console.WriteLine("  top-level keys      : " & String.Join(", ", wrapper.Properties().Select(Function(p) p.Name)))
         Dim header As JToken = wrapper("header")
         If header Is Nothing Then
            Console.WriteLine("  header              : (ABSENT)")
         Else
            Console.WriteLine("  header keys         : " & String.Join(", ", CType(header, JObject).Properties().Select(Function(p) p.Name)))
            Console.WriteLine("  header.product_code : " & Tok(header, "product_code"))
            Console.WriteLine("  header.key_id       : " & Tok(header, "key_id"))
            Console.WriteLine("  header.signing_algorithm : " & Tok(header, "signing_algorithm"))
            Console.WriteLine("  header.payload_encoding  : " & Tok(header, "payload_encoding"))
         End If
         ' The length shown is the character count of the base64url text, not of the decoded
         ' payload.
         Console.WriteLine("  payload_b64 present : " & If(wrapper("payload_b64") Is Nothing, "NO", "yes (" & wrapper("payload_b64").ToString().Length & " chars)"))
         Console.WriteLine("  payload (object)    : " & If(wrapper("payload") Is Nothing, "absent", "PRESENT — legacy form; this client reads payload_b64 only"))
         Console.WriteLine("  payload_sha256      : " & If(wrapper("payload_sha256") Is Nothing, "(absent)", wrapper("payload_sha256").ToString()))
         Console.WriteLine("  signature.value     : " & If(wrapper("signature") Is Nothing, "(absent)", If(wrapper("signature")("value") Is Nothing, "(absent)", "present")))
      Catch ex As Exception
         Console.WriteLine("  (wrapper is not parseable JSON: " & ex.Message & ")")
      End Try
      Console.WriteLine()

      ' The encoding and algorithm lines are fixed strings rather than values read from the
      ' profile. A missing profile is shown rather than treated as an error.
      Dim profile As LicenseProductProfile = LicenseProductProfile.Current
      Console.WriteLine("--- what this build expects ---")
      Console.WriteLine("  expected product_code : " & If(profile Is Nothing, "(no profile installed)", profile.ProductCode))
      Console.WriteLine("  expected encoding     : base64url-utf8-json")
      Console.WriteLine("  expected algorithm    : RSA-SHA256")
      Console.WriteLine()

      Console.WriteLine("--- shipped verifier ---")
      ' Parsing and verification are separate calls. A parse exception ends the run with exit code
      ' 1; otherwise VerifyPackage's result alone decides between 0 and 1.
      Dim verifier As New LicenseVerifier(Nothing, Nothing)
      Dim package As LicensePackage
      Try
         package = verifier.ParsePackage(packageText)
      Catch ex As Exception
         Console.WriteLine("  ParsePackage THREW: " & ex.Message)
         Console.WriteLine()
         Console.WriteLine("RESULT: REFUSED (the wrapper could not be parsed)")
         Return 1
      End Try

      ' A refused result exposes one ErrorCode and one Message, so only one refusal is printed;
      ' StepFor turns that pair into a step label.
      Dim result = verifier.VerifyPackage(package)
      If result.IsValid Then
         Console.WriteLine("  all 10 steps PASSED")
         Console.WriteLine()
         Console.WriteLine("RESULT: VALID")
         Return 0
      End If

      Console.WriteLine("  first refusal:")
      Console.WriteLine("    error_code : " & result.ErrorCode)
      Console.WriteLine("    message    : " & result.Message)
      Console.WriteLine("    step       : " & StepFor(result.ErrorCode, result.Message))
      Console.WriteLine()
      Console.WriteLine("RESULT: REFUSED")
      Return 1
   End Function

   ''' <summary>
   ''' Maps a verifier error_code (and, for the collapsed INVALID_LICENCE_PACKAGE code, the message)
   ''' to the LIC-1.3 §10 step at which it is raised.
   ''' </summary>
   Private Shared Function StepFor(code As String, message As String) As String
      ' Most codes map straight to one step. INVALID_PRODUCT and INVALID_LICENCE_PACKAGE can come
      ' from more than one step, so a case-insensitive search of the message text picks the step.
      ' For example, INVALID_PRODUCT with a message mentioning header gives step 2; any other
      ' message gives step 8.
      Select Case code
         Case "INVALID_PRODUCT"
            If message.IndexOf("HEADER", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "2 (header.product_code, before any decode)"
            Return "8 (payload.product.product_code, from verified bytes)"
         Case "SIGNING_KEY_NOT_FOUND"
            Return "3 (key_id not in this build's trusted keys)"
         Case "SIGNATURE_VERIFICATION_FAILED"
            Return "6 (RSA-SHA256 over the decoded bytes)"
         Case "LICENCE_SUSPENDED", "LICENCE_REVOKED", "LICENCE_NOT_ACTIVE"
            Return "9 (licence.status)"
         Case "LICENCE_EXPIRED"
            Return "10 (licence.expires_at)"
         Case "INVALID_LICENCE_PACKAGE"
            ' The checks run in this order and the first substring found wins, so a message
            ' containing both encoding and checksum reports step 2. A message matching none of
            ' them gives unclassified, as does any unknown code.
            If message.IndexOf("encoding", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "2 (header.payload_encoding)"
            If message.IndexOf("algorithm", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "2 (header.signing_algorithm)"
            If message.IndexOf("missing required", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "2 (a wrapper field is absent)"
            If message.IndexOf("decoded", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "4 (base64url decode of payload_b64)"
            If message.IndexOf("checksum", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "5 (payload_sha256 precheck)"
            Return "unclassified"
         Case Else
            Return "unclassified"
      End Select
   End Function

   ''' <summary>
   ''' Renders one header field for display. A missing key or JSON null becomes (absent), a blank or
   ''' whitespace-only value becomes (empty), and anything else becomes its ToString text.
   ''' </summary>
   Private Shared Function Tok(t As JToken, key As String) As String
      Dim value = t(key)
      If value Is Nothing OrElse value.Type = JTokenType.Null Then Return "(absent)"
      Dim s As String = value.ToString()
      If s.Trim().Length = 0 Then Return "(empty)"
      Return s
   End Function

End Class
