' Stand-in for the postal service's rate API (RateV2 and IntlRate), which can't be reached here.
' It listens on 127.0.0.1 only and is reached as the HTTP proxy named by the library's own proxy
' settings, so each request arrives as "GET http://<host>/ShippingAPI.dll?API=...&XML=... HTTP/1.1".
' It parses the request XML and computes its reply from the small tables below: the rates are its
' own and make no claim to match real postage.
Public Module RateServer

  ''' <summary>
  ''' Service asked for, MailService answered, price of the first pound, price of each further
  ''' pound, price of each zone past zone 1, heaviest weight taken in ounces.
  ''' </summary>
  Private ReadOnly DomesticServices As (Name As String, MailService As String, Base As Decimal, PerPound As Decimal, PerZone As Decimal, MaxOunces As Integer)() = {
    ("EXPRESS", "Express Mail", 13.65D, 3.1D, 1.2D, 70 * 16),
    ("FIRST CLASS", "First-Class Mail", 0.58D, 0D, 0D, 13),
    ("PRIORITY", "Priority Mail", 4.6D, 1.15D, 0.55D, 70 * 16),
    ("PARCEL", "Parcel Post", 4.9D, 0.8D, 0.45D, 70 * 16),
    ("BPM", "Bound Printed Matter", 2.45D, 0.35D, 0.1D, 15 * 16),
    ("LIBRARY", "Library Mail", 2.12D, 0.22D, 0D, 70 * 16),
    ("MEDIA", "Media Mail", 2.23D, 0.38D, 0D, 70 * 16)}

  ''' <summary>
  ''' SvcDescription, mail types carried, SvcCommitments, MaxDimensions, MaxWeight in pounds, price
  ''' of the first pound, of each further pound and of each rate group past group 1.
  ''' </summary>
  Private ReadOnly InternationalServices As (Description As String, MailTypes As String(), Commitments As String, MaxDimensions As String, MaxWeight As Integer, Base As Decimal, PerPound As Decimal, PerGroup As Decimal)() = {
    ("Global Express Guaranteed", {"Package", "Matter for the Blind"}, "1 - 3 business days", "Length 46 in., height 35 in., width 46 in.", 70, 52D, 4.5D, 6D),
    ("Express Mail International", {"Package", "Matter for the Blind"}, "3 - 5 business days", "Length 36 in., length and girth 79 in.", 66, 26D, 3.5D, 3D),
    ("Priority Mail International", {"Package", "Matter for the Blind"}, "6 - 10 business days", "Length 42 in., length and girth 79 in.", 66, 20D, 2.75D, 2.5D),
    ("First-Class Mail International", {"Envelope", "Postcards or Aerogrammes"}, "Varies by country", "Length 24 in., length, height and thickness 36 in.", 4, 0.98D, 0.8D, 0.1D)}

  ''' <summary>
  ''' Keyed by the upper-case name that the library sends.
  ''' </summary>
  Private ReadOnly Countries As New Dictionary(Of String, (Name As String, RateGroup As Integer, Prohibitions As String, Restrictions As String, Observations As String, CustomsForms As String, ExpressMail As String, AreasServed As String)) From {
    {"ALBANIA", ("Albania", 5, "Coins; bank notes; articles of gold or silver.", "Medicines need a prescription.", "Sender and addressee names must be in full.", "First-Class Mail International: form 2976 over 4 lb.", "Country code AL; no insurance.", "Tirana and Durres.")},
    {"ALGERIA", ("Algeria", 6, "Playing cards; perishable food.", "Printed matter is inspected.", "Addresses in French are advised.", "Packages: form 2976-A.", "Country code DZ; reimbursement limited.", "Algiers, Oran and Constantine.")},
    {"CANADA", ("Canada", 1, "Switchblade knives; lottery tickets.", "Plants need a permit.", "Postal codes are required.", "Packages: form 2976 for gifts.", "Country code CA; insurance to $5000.", "All addresses.")},
    {"JAPAN", ("Japan", 3, "Narcotics; counterfeit goods.", "Meat products are refused.", "Postal codes are required.", "Packages: form 2976-A.", "Country code JP; insurance to $5000.", "All addresses.")}}

  Public Sub Main(ByVal args As String())
    Dim port As Integer = Start(Integer.Parse(args(0)))
    Console.WriteLine("Rate API stand-in listening on 127.0.0.1:" & port)
    Thread.Sleep(Timeout.Infinite)
  End Sub

  ''' <summary>
  ''' Listens on the loopback address at Port (0 picks a free port) and returns the port in use.
  ''' Connections are answered on background threads until the process ends.
  ''' </summary>
  Public Function Start(ByVal port As Integer) As Integer
    Dim listener As New TcpListener(IPAddress.Loopback, port)
    listener.Start()
    Dim acceptLoop As New Thread(Sub()
                                   Do
                                     Dim client As TcpClient = listener.AcceptTcpClient()
                                     ThreadPool.QueueUserWorkItem(Sub(state) Answer(client))
                                   Loop
                                 End Sub)
    acceptLoop.IsBackground = True
    acceptLoop.Start()
    Return CType(listener.LocalEndpoint, IPEndPoint).Port
  End Function

  ''' <summary>
  ''' Reads the request line and headers, writes one XML reply and closes the connection.
  ''' </summary>
  Private Sub Answer(ByVal client As TcpClient)
    Try
      Using client
        Dim stream As NetworkStream = client.GetStream()
        Dim reader As New IO.StreamReader(stream, Encoding.ASCII)
        Dim requestLine As String = reader.ReadLine()
        Do While reader.ReadLine() <> ""
        Loop
        Dim body As Byte() = Encoding.UTF8.GetBytes(Reply(requestLine).ToString())
        Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf &
                                                     "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(head, 0, head.Length)
        stream.Write(body, 0, body.Length)
      End Using
    Catch ex As IO.IOException
      ' The caller went away; there is nobody left to answer.
    End Try
  End Sub

  ''' <summary>
  ''' Answers the request line "GET url HTTP/1.1" from the API and XML values of its query.
  ''' </summary>
  Private Function Reply(ByVal requestLine As String) As XElement
    Dim url As String = If(If(requestLine, "").Split(" "c).ElementAtOrDefault(1), "")
    Dim query = Web.HttpUtility.ParseQueryString(url.Substring(url.IndexOf("?"c) + 1))
    Dim api As String = query("API")
    If api <> "RateV2" AndAlso api <> "IntlRate" Then Return Fault("API " & api & " is not served here.")

    Dim request As XElement
    Try
      request = XElement.Parse(If(query("XML"), ""))
    Catch ex As Xml.XmlException
      Return Fault("The request XML does not parse: " & ex.Message)
    End Try
    If request.@USERID = "" Then Return Fault("Authorization failure: the request has no USERID.")

    If api = "RateV2" Then
      Return <RateV2Response><%= From package In request.<Package> Select RateDomestic(package) %></RateV2Response>
    End If
    Return <IntlRateResponse><%= From package In request.<Package> Select RateInternational(package) %></IntlRateResponse>
  End Function

  Private Function Fault(ByVal description As String) As XElement
    Return <Error><Description><%= description %></Description></Error>
  End Function

  Private Function PackageFault(ByVal package As XElement, ByVal description As String) As XElement
    Return <Package ID=<%= package.@ID %>><%= Fault(description) %></Package>
  End Function

  Private Function Ounces(ByVal package As XElement) As Integer
    Return CInt(Val(package.<Pounds>.Value)) * 16 + CInt(Val(package.<Ounces>.Value))
  End Function

  Private Function Money(ByVal amount As Decimal) As String
    Return amount.ToString("0.00", CultureInfo.InvariantCulture)
  End Function

  ''' <summary>
  ''' One RateV2 Package: its zone from the two ZIPs and a Postage for each service asked that
  ''' takes its weight (ALL asks for every service). A service asked for that can't take it,
  ''' such as FIRST CLASS over 13 oz, gets an Error.
  ''' </summary>
  Private Function RateDomestic(ByVal package As XElement) As XElement
    Dim fromZip As String = package.<ZipOrigination>.Value
    Dim toZip As String = package.<ZipDestination>.Value
    Dim service As String = package.<Service>.Value
    Dim weight As Integer = Ounces(package)
    If Not IsFiveDigits(fromZip) OrElse Not IsFiveDigits(toZip) Then Return PackageFault(package, "A ZIP Code must have five digits.")
    If weight <= 0 OrElse weight > 70 * 16 Then Return PackageFault(package, "The weight must be over 0 and at most 70 pounds.")

    Dim taken = DomesticServices.Where(Function(s) (service = "ALL" OrElse s.Name = service) AndAlso weight <= s.MaxOunces).ToArray()
    If taken.Length = 0 Then Return PackageFault(package, "No service " & service & " takes a package of " & weight & " ounces.")

    ' Zone 1 within one three-digit prefix, then one zone more per 100 between the prefixes, up to 8.
    Dim distance As Integer = Math.Abs(CInt(fromZip.Substring(0, 3)) - CInt(toZip.Substring(0, 3)))
    Dim zone As Integer = If(distance = 0, 1, Math.Min(8, 2 + distance \ 100))
    Dim pounds As Integer = (weight + 15) \ 16
    Dim surcharge As Decimal = If(package.<Size>.Value = "LARGE", 3D, If(package.<Size>.Value = "OVERSIZE", 8D, 0D))
    Dim flatRate As Decimal = If(package.<Container>.Value = "Flat Rate Box", 8.95D, If(package.<Container>.Value = "Flat Rate Envelope", 4.05D, 0D))

    Return <Package ID=<%= package.@ID %>>
             <ZipOrigination><%= fromZip %></ZipOrigination>
             <ZipDestination><%= toZip %></ZipDestination>
             <Pounds><%= package.<Pounds>.Value %></Pounds>
             <Ounces><%= package.<Ounces>.Value %></Ounces>
             <%= package.<Machinable> %>
             <Zone><%= zone %></Zone>
             <%= From s In taken
                 Let rate = If(s.Name = "PRIORITY" AndAlso flatRate <> 0D, flatRate, s.Base + s.PerPound * (pounds - 1) + s.PerZone * (zone - 1) + surcharge)
                 Select <Postage><MailService><%= s.MailService %></MailService><Rate><%= Money(rate) %></Rate></Postage> %>
           </Package>
  End Function

  Private Function IsFiveDigits(ByVal zip As String) As Boolean
    Return zip IsNot Nothing AndAlso zip.Length = 5 AndAlso zip.All(AddressOf Char.IsAsciiDigit)
  End Function

  ''' <summary>
  ''' One IntlRate Package: the country's texts and a Service for each service that carries the
  ''' mail type, priced by the country's rate group and the weight.
  ''' </summary>
  Private Function RateInternational(ByVal package As XElement) As XElement
    Dim key As String = If(package.<Country>.Value, "").ToUpperInvariant()
    If Not Countries.ContainsKey(key) Then Return PackageFault(package, "Country " & key & " is not served.")
    Dim country = Countries(key)
    Dim pounds As Integer = Math.Max(1, (Ounces(package) + 15) \ 16)

    Return <Package ID=<%= package.@ID %>>
             <Prohibitions><%= country.Prohibitions %></Prohibitions>
             <Restrictions><%= country.Restrictions %></Restrictions>
             <Observations><%= country.Observations %></Observations>
             <CustomsForms><%= country.CustomsForms %></CustomsForms>
             <ExpressMail><%= country.ExpressMail %></ExpressMail>
             <AreasServed><%= country.AreasServed %></AreasServed>
             <%= From s In InternationalServices Where s.MailTypes.Contains(package.<MailType>.Value)
                 Select <Service>
                          <Country><%= country.Name %></Country>
                          <Postage><%= Money(s.Base + s.PerPound * (pounds - 1) + s.PerGroup * (country.RateGroup - 1)) %></Postage>
                          <SvcCommitments><%= s.Commitments %></SvcCommitments>
                          <SvcDescription><%= s.Description %></SvcDescription>
                          <MaxDimensions><%= s.MaxDimensions %></MaxDimensions>
                          <MaxWeight><%= s.MaxWeight %></MaxWeight>
                        </Service> %>
           </Package>
  End Function

End Module
