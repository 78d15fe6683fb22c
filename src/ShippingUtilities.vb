Imports System.IO
Imports system.Text.RegularExpressions

''' <summary>
''' Proxy and TimeoutMilliseconds are module-wide and apply to every web call made after they are
''' set.
''' </summary>
Module ShippingUtilities

    ''' <summary>
    ''' There is no end anchor, so "12345-6789" and "123456" also match, and ExtractFiveDigitZip
    ''' returns their first five digits.
    ''' </summary>
    Private Const ZIP_CODE_PATTERN As String = "^(\d{5})(?x)"
    Private Const ZIP4_PATTERN As String = "^(\d{4})(?x)$"
    Private Const ZIP_PLUS4_HYPHENATED_PATTERN As String = "^(\d{5})-(\d{4})(?x)$"
    Private Const ZIP_PLUS4_PATTERN As String = "^(\d{9})(?x)$"
    ''' <summary>
    ''' Unanchored: IsEmailAddress is True when an address appears anywhere in the text, and
    ''' ExtractEmail returns the first match or "". Only top-level parts of 2 to 4 letters match.
    ''' The classes are upper case, so matching depends on the callers passing IgnoreCase.
    ''' </summary>
    Private Const EMAIL_PATTERN As String = "[A-Z0-9._%-]+@[A-Z0-9._%-]+\.[A-Z]{2,4}"
    Private Const PHONE_NUMBER_PATTERN As String = "^(\d{10})(?x)$"

    Friend Proxy As ProxySettings = New ProxySettings
    ''' <summary>
    ''' Per-request timeout in milliseconds: 60000 is 60 seconds.
    ''' </summary>
    Friend TimeoutMilliseconds As Integer = 60000

#Region "GENERIC UTILITY FUNCTIONS"

    ''' <summary>
    ''' Gives a two-digit month followed by a four-digit year, six characters in all.
    ''' </summary>
    Friend Function FormatMonthYear(ByVal StandardDate As Date) As String

        'CONVERTS THE DATE TO MMYYYY FORMAT


        If IsNothing(StandardDate) Then

            Return ""

        End If

        Return Format(StandardDate, "MMyyyy")

    End Function

    ''' <summary>
    ''' Eight zero-padded characters. Upper-case MM is the month; lower-case mm would be minutes.
    ''' </summary>
    Friend Function FormatCompactDate(ByVal StandardDate As Date) As String

        'CONVERTS THE DATE STRUCTURE TO USPS 
        '  FORMAT - FOR GENERIC USE
        'FORMAT is:  yyyymmdd - leading zeros are important

        If IsNothing(StandardDate) Then

            Return ""

        End If

        Return Format(StandardDate, "yyyyMMdd")

    End Function

    ''' <summary>
    ''' Char.IsDigit accepts any Unicode decimal digit, not only 0-9. For example, "(12) 3-4"
    ''' becomes "1234". Nothing gives "".
    ''' </summary>
    Friend Function ExtractDigits(ByVal Data As String) As String

        'KEEPS THE DIGITS OF A STRING AND REMOVES ALL OTHER CHARACTERS


        Dim lclIndex As Integer
        Dim lclTmpString As String

        lclTmpString = ""

        If IsNothing(Data) Then
            Return lclTmpString
        End If

        For lclIndex = 0 To Data.Length - 1
            If Char.IsDigit(Data.Chars(lclIndex)) Then
                lclTmpString = lclTmpString & Data.Chars(lclIndex)
            End If
        Next

        Return lclTmpString

    End Function

    ''' <summary>
    ''' True only for exactly ten digits and nothing else, so punctuation fails; run ExtractDigits
    ''' first. Regex.IsMatch throws on Nothing.
    ''' </summary>
    Friend Function IsTenDigit(ByVal PhoneNumber As String) As Boolean

        'verifies the format of the phone number

        Return Regex.IsMatch(PhoneNumber, PHONE_NUMBER_PATTERN)


    End Function
    Friend Function ExtractEmail(ByVal Data As String) As String
        'pulls an email address out of a string - various pattern checking
        Return Regex.Match(Data, EMAIL_PATTERN, RegexOptions.IgnoreCase).ToString()
    End Function
    Friend Function IsEmailAddress(ByVal Data As String) As Boolean
        'checks to see if a string value is actually an email address
        Return Regex.IsMatch(Data, EMAIL_PATTERN, RegexOptions.IgnoreCase)
    End Function
    ''' <summary>
    ''' Anchored at both ends, so the result is either the whole input or "". The same holds for the
    ''' hyphenated and four-digit extracts.
    ''' </summary>
    Friend Function ExtractNineDigit(ByVal Data As String) As String
        'pulls a zip plus 4 value out of a string
        Return Regex.Match(Data, ZIP_PLUS4_PATTERN).ToString()
    End Function
    Friend Function IsZipPlus4(ByVal Data As String) As Boolean
        'checks to see if a string value is actually an zip plus 4
        Return Regex.IsMatch(Data, ZIP_PLUS4_PATTERN)
    End Function
    Friend Function ExtractZipPlusFour(ByVal Data As String) As String
        'pulls a zip plus 4 hyphenated value out of a string
        Return Regex.Match(Data, ZIP_PLUS4_HYPHENATED_PATTERN).ToString()
    End Function
    Friend Function IsZipPlus4Hyphenated(ByVal Data As String) As Boolean
        'checks to see if a string value is actually an zip plus 4 with a hyphen
        Return Regex.IsMatch(Data, ZIP_PLUS4_HYPHENATED_PATTERN)
    End Function
    ''' <summary>
    ''' Only the start is checked, so "12345abc" passes.
    ''' </summary>
    Friend Function IsValidFormatBasicZipCode(ByVal Data As String) As Boolean
        'validates a Zip Code
        Return Regex.IsMatch(Data, ZIP_CODE_PATTERN)
    End Function
    Friend Function ExtractFiveDigitZip(ByVal Data As String) As String
        'pulls a zip code out of a string
        Return Regex.Match(Data, ZIP_CODE_PATTERN).ToString()
    End Function
    Friend Function ExtractFourDigit(ByVal Data As String) As String
        'pulls a zip4 value out of a string
        Return Regex.Match(Data, ZIP4_PATTERN).ToString()
    End Function
    Friend Function IsZip4(ByVal Data As String) As Boolean
        'checks to see if a string value is actually an zip4
        Return Regex.IsMatch(Data, ZIP4_PATTERN)
    End Function

    ''' <summary>
    ''' Sends RequestBuilder's text as the request URL, so the request XML travels in the query
    ''' string. Any failure sets IsError and replaces XMLResponse with an empty document. Such
    ''' failures include a timeout, an HTTP error status (GetResponse throws) or a reply that is not
    ''' XML. Does nothing if IsError is already set.
    ''' </summary>
    Friend Sub FetchUspsResponse(ByVal TransactionObject As TransactionStatus)
        'performs a request to USPS - returning either a response or an Error Message

        Dim lclWebRequest As System.Net.WebRequest
        Dim lclWebResponseStream As IO.StreamReader
        Dim lclProxy As System.Net.WebProxy
        Dim lclNetworkCredential As System.Net.NetworkCredential

        If Not (TransactionObject.IsError) Then
            Try


                lclWebRequest = System.Net.WebRequest.Create(TransactionObject.RequestBuilder.ToString)
                lclWebRequest.Timeout = TimeoutMilliseconds

                ' When the proxy is enabled, credentials are always attached, even with an empty
                ' ID. A port of 0 means the address is used as given.
                If Proxy.ProxyEnabled Then
                    If Proxy.ProxyDomain <> "" Then
                        lclNetworkCredential = New Net.NetworkCredential(Proxy.ProxyID, _
                                                                         Proxy.ProxyPassword, _
                                                                         Proxy.ProxyDomain)
                    Else
                        lclNetworkCredential = New Net.NetworkCredential(Proxy.ProxyID, _
                                                                         Proxy.ProxyPassword)
                    End If
                    If Proxy.ProxyPort <> 0 Then
                        lclProxy = New System.Net.WebProxy(Proxy.ProxyAddress, _
                                                           Proxy.ProxyPort)
                    Else
                        lclProxy = New System.Net.WebProxy(Proxy.ProxyAddress)
                    End If
                    lclProxy.Credentials = lclNetworkCredential
                    lclWebRequest.Proxy = lclProxy
                End If

                lclWebResponseStream = New IO.StreamReader(lclWebRequest.GetResponse.GetResponseStream)
                ' With no resolver, LoadXml does not fetch external DTDs or entities named in the
                ' reply.
                TransactionObject.XMLResponse.XmlResolver = Nothing
                Using lclWebResponseStream
                    TransactionObject.XMLResponse.LoadXml(lclWebResponseStream.ReadToEnd)
                End Using

            Catch lclException As Exception

                TransactionObject.IsError = True
                TransactionObject.TransactionErrorMessage = "ERROR COMMUNICATING WITH USPS"
                TransactionObject.XMLResponse = New Xml.XmlDocument

            End Try
        End If
    End Sub

    ''' <summary>
    ''' POSTs RequestBuilder's text to URL as form data. ContentLength is the count of the UTF-8
    ''' bytes the StreamWriter writes.
    ''' </summary>
    Friend Sub PostUpsRequest(ByVal TransactionObject As TransactionStatus, ByVal URL As String)
        'performs a POST to UPS - returning either a response or an Error Message
        If Not (TransactionObject.IsError) Then

            Dim lclWebRequest As System.Net.WebRequest
            Dim lclWebResponseStream As IO.StreamReader
            Dim lclStreamWriter As IO.StreamWriter
            Dim lclProxy As System.Net.WebProxy
            Dim lclNetworkCredential As System.Net.NetworkCredential

            Try

                lclWebRequest = System.Net.WebRequest.Create(URL)
                lclWebRequest.Timeout = TimeoutMilliseconds
                lclWebRequest.Method = "POST"
                lclWebRequest.ContentLength = Text.Encoding.UTF8.GetByteCount(TransactionObject.RequestBuilder.ToString)
                lclWebRequest.ContentType = "application/x-www-form-urlencoded"

                If Proxy.ProxyEnabled Then
                    If Proxy.ProxyDomain <> "" Then
                        lclNetworkCredential = New Net.NetworkCredential(Proxy.ProxyID, _
                                                                         Proxy.ProxyPassword, _
                                                                         Proxy.ProxyDomain)
                    Else
                        lclNetworkCredential = New Net.NetworkCredential(Proxy.ProxyID, _
                                                                         Proxy.ProxyPassword)
                    End If
                    If Proxy.ProxyPort <> 0 Then
                        lclProxy = New System.Net.WebProxy(Proxy.ProxyAddress, _
                                                           Proxy.ProxyPort)
                    Else
                        lclProxy = New System.Net.WebProxy(Proxy.ProxyAddress)
                    End If
                    lclProxy.Credentials = lclNetworkCredential
                    lclWebRequest.Proxy = lclProxy
                End If

                lclStreamWriter = New System.IO.StreamWriter(lclWebRequest.GetRequestStream())
                Using lclStreamWriter
                    lclStreamWriter.Write(TransactionObject.RequestBuilder.ToString)
                End Using

                lclWebResponseStream = New System.IO.StreamReader(lclWebRequest.GetResponse.GetResponseStream)
                TransactionObject.XMLResponse.XmlResolver = Nothing
                Using lclWebResponseStream
                    TransactionObject.XMLResponse.LoadXml(lclWebResponseStream.ReadToEnd)
                End Using

            Catch lclException As Exception

                TransactionObject.IsError = True
                TransactionObject.TransactionErrorMessage = "ERROR COMMUNICATING WITH UPS"
                TransactionObject.XMLResponse = New Xml.XmlDocument

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Same steps as PostUpsRequest except for the error text; keep the two in step when changing
    ''' either one.
    ''' </summary>
    Friend Sub PostDhlRequest(ByVal TransactionObject As TransactionStatus, ByVal URL As String)
        'performs a POST to DHL - returning either a response or an Error Message
        If Not (TransactionObject.IsError) Then

            Dim lclWebRequest As System.Net.WebRequest
            Dim lclWebResponseStream As IO.StreamReader
            Dim lclStreamWriter As IO.StreamWriter
            Dim lclProxy As System.Net.WebProxy
            Dim lclNetworkCredential As System.Net.NetworkCredential

            Try

                lclWebRequest = System.Net.WebRequest.Create(URL)
                lclWebRequest.Timeout = TimeoutMilliseconds
                lclWebRequest.Method = "POST"
                lclWebRequest.ContentLength = Text.Encoding.UTF8.GetByteCount(TransactionObject.RequestBuilder.ToString)
                lclWebRequest.ContentType = "application/x-www-form-urlencoded"

                If Proxy.ProxyEnabled Then
                    If Proxy.ProxyDomain <> "" Then
                        lclNetworkCredential = New Net.NetworkCredential(Proxy.ProxyID, _
                                                                         Proxy.ProxyPassword, _
                                                                         Proxy.ProxyDomain)
                    Else
                        lclNetworkCredential = New Net.NetworkCredential(Proxy.ProxyID, _
                                                                         Proxy.ProxyPassword)
                    End If
                    If Proxy.ProxyPort <> 0 Then
                        lclProxy = New System.Net.WebProxy(Proxy.ProxyAddress, _
                                                           Proxy.ProxyPort)
                    Else
                        lclProxy = New System.Net.WebProxy(Proxy.ProxyAddress)
                    End If
                    lclProxy.Credentials = lclNetworkCredential
                    lclWebRequest.Proxy = lclProxy
                End If

                lclStreamWriter = New System.IO.StreamWriter(lclWebRequest.GetRequestStream())
                Using lclStreamWriter
                    lclStreamWriter.Write(TransactionObject.RequestBuilder.ToString)
                End Using

                lclWebResponseStream = New System.IO.StreamReader(lclWebRequest.GetResponse.GetResponseStream)
                TransactionObject.XMLResponse.XmlResolver = Nothing
                Using lclWebResponseStream
                    TransactionObject.XMLResponse.LoadXml(lclWebResponseStream.ReadToEnd)
                End Using

            Catch lclException As Exception

                TransactionObject.IsError = True
                TransactionObject.TransactionErrorMessage = "ERROR COMMUNICATING WITH DHL"
                TransactionObject.XMLResponse = New Xml.XmlDocument

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Product major and minor parts of the executing assembly's file, for example "2.1".
    ''' </summary>
    Friend Function GetAssemblyVersion() As String
        'used to return the version number of the dll

        Return FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).ProductMajorPart.ToString + "." + FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).ProductMinorPart.ToString

    End Function
    ''' <summary>
    ''' Only these five named entities are decoded; numeric ones such as &amp;#38; are left as they
    ''' are. Nothing gives "".
    ''' </summary>
    Friend Function UnescapeXml(ByVal Data As String) As String
        'changes  &xxx; into its proper equivilant
        If IsNothing(Data) Then
            Return ""
        End If

        Data = Data.Replace("&lt;", "<")
        Data = Data.Replace("&gt;", ">")
        Data = Data.Replace("&apos;", "'")
        Data = Data.Replace("&quot;", """")
        Data = Data.Replace("&amp;", "&")

        Return Data

    End Function
    ''' <summary>
    ''' Replaces &amp; with a space and drops &lt; and &gt;, so "A&amp;B&lt;C&gt;" becomes "A BC".
    ''' Quotes are kept. RemoveXmlDelimiters does the same.
    ''' </summary>
    Friend Sub RemoveXmlSpecialChars(ByRef Data As String)
        'takes out any tokens
        If Not (IsNothing(Data)) Then
            Data = Data.Replace("&", " ")
            Data = Data.Replace("<", "")
            Data = Data.Replace(">", "")
        End If
    End Sub
    Friend Sub RemoveXmlDelimiters(ByRef Data As String)
        'takes out any tokens
        If Not (IsNothing(Data)) Then
            Data = Data.Replace("&", " ")
            Data = Data.Replace("<", "")
            Data = Data.Replace(">", "")
        End If
    End Sub
    ''' <summary>
    ''' &amp; must be replaced first. Otherwise the &amp; in entities added by later replacements
    ''' would be escaped again, and "&lt;" would end up as "&amp;amp;lt;".
    ''' </summary>
    Friend Sub EscapeXml(ByRef Data As String)
        'replaces any tokens with their entities
        If Not (IsNothing(Data)) Then
            Data = Data.Replace("&", "&amp;")
            Data = Data.Replace("<", "&lt;")
            Data = Data.Replace(">", "&gt;")
            Data = Data.Replace("'", "&apos;")
            Data = Data.Replace("""", "&quot;")
        End If
    End Sub
#End Region


End Module
