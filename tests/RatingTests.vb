''' <summary>
''' Jobs 1 to 5 and the error paths they rest on, through the stand-in reached by the library's
''' own proxy settings.
''' </summary>
Public Class RatingTests

  <Fact>
  Public Sub DomesticRecordIsFilledFromTheReply()
    Dim record As DomesticRatingRecord = Domestic("10022", "20008-1234")
    record.Service = USPSRatingService.Services.PriorityMail
    Dim response As DomesticRatingResponse = UnlockedService().DomesticRateRequest(record)

    Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
    Assert.Contains("<ZipDestination>20008</ZipDestination>", response.RequestXMLDoc)
    Dim reply As XElement = XElement.Parse(response.ResponseXMLDoc).<Package>.Single()
    Dim package As Package = Assert.Single(response.PackageData)
    Assert.Equal(CInt(reply.<Zone>.Value), package.Zone)
    Assert.Equal(("10022", "20008"), (package.ShipFromZip, package.ConsigneeZip))
    Dim detail As DomesticRatingDetail = Assert.Single(package.RatingDetails)
    Assert.Equal(reply.<Postage>.<MailService>.Value.ToUpper, detail.ServiceDescription)
    Assert.Equal(CDbl(reply.<Postage>.<Rate>.Value), detail.Postage)
    Assert.Equal(detail.Postage, UnderCommaCulture(Function() UnlockedService().DomesticRateRequest(record)).PackageData(0).RatingDetails(0).Postage)
  End Sub

  <Fact>
  Public Sub DomesticRecordsKeepTheirPositions()
    Dim service As USPSRatingService = UnlockedService()
    Dim response As DomesticRatingResponse = service.DomesticRateRequest({Domestic("10022", "20008"), Domestic("", "20008"), Domestic("10022", "90210", pounds:=80), Domestic("10022", "90210")})

    Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
    Dim packages As Package() = response.PackageData
    Assert.Equal(4, packages.Length)
    Assert.Equal("INVALID RATING INFORMATION", packages(1).PackageErrorMessage)
    Dim rejected As XElement = XElement.Parse(response.ResponseXMLDoc).<Package>(1)
    Assert.Equal(rejected.<Error>.<Description>.Value, packages(2).PackageErrorMessage)
    Assert.Equal(80, packages(2).WeightInPounds)
    Assert.Equal({True, False, False, True}, packages.Select(Function(p) p.PackageProcessedSuccessfully))
    Assert.Equal("90210", packages(3).ConsigneeZip)
    Assert.NotEmpty(packages(3).RatingDetails)

    Dim thirty As DomesticRatingRecord() = Enumerable.Range(0, 30).Select(Function(i) Domestic("10022", "20008")).ToArray()
    Assert.Equal(25, service.DomesticRateRequest(thirty).PackageData.Length)
  End Sub

  <Fact>
  Public Sub InternationalRecordGetsOneDetailPerService()
    Dim response As InternationalRatingResponse = UnlockedService().InternationalRateRequest(International("albania"))

    Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
    Dim reply As XElement = XElement.Parse(response.ResponseXMLDoc).<Package>.Single()
    Dim package As InternationalPackage = Assert.Single(response.PackageData)
    Assert.Equal(reply.<Service>.First().<Country>.Value, package.Country)
    Assert.Equal(reply.<Prohibitions>.Value, package.Prohibitions)
    Assert.Equal(reply.<Service>.Select(Function(s) s.<SvcDescription>.Value), package.RatingDetails.Select(Function(d) d.ServiceDescription))
    Assert.Equal(reply.<Service>.Select(Function(s) CDbl(s.<Postage>.Value)), package.RatingDetails.Select(Function(d) d.Postage))
    Dim commaReply As InternationalRatingResponse = UnderCommaCulture(Function() UnlockedService().InternationalRateRequest(International("albania")))
    Assert.Equal(package.RatingDetails.Select(Function(d) d.Postage), commaReply.PackageData(0).RatingDetails.Select(Function(d) d.Postage))
  End Sub

  <Fact>
  Public Sub InternationalRecordsKeepTheirPositions()
    Dim response As InternationalRatingResponse = UnlockedService().InternationalRateRequest({International("CANADA"), Nothing, International("ATLANTIS"), International("JAPAN", USPSRatingService.MailTypes.Envelope)})

    Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
    Dim packages As InternationalPackage() = response.PackageData
    Assert.Equal({"Canada", "", "ATLANTIS", "Japan"}, packages.Select(Function(p) p.Country))
    Assert.Equal({True, False, False, True}, packages.Select(Function(p) p.PackageProcessedSuccessfully))
    Assert.Equal("INVALID RATING INFORMATION", packages(1).PackageErrorMessage)
    Dim unknown As XElement = XElement.Parse(response.ResponseXMLDoc).<Package>(1)
    Assert.Equal(unknown.<Error>.<Description>.Value, packages(2).PackageErrorMessage)
    Assert.Single(packages(3).RatingDetails)
  End Sub

  <Fact>
  Public Sub PredefinedRequestsGoToTheTestingEndpoint()
    Dim service As USPSRatingService = UnlockedService()
    For Each response As DomesticRatingResponse In {service.PreDefinedTestRequestDomesticRate1(), service.PreDefinedTestRequestDomesticRate2()}
      Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
      Assert.StartsWith("http://testing.shippingapis.com/ShippingAPITest.dll?API=RateV2&XML=", response.RequestXMLDoc)
    Next
    For Each response As InternationalRatingResponse In {service.PreDefinedTestRequestInternationalRate1(), service.PreDefinedTestRequestInternationalRate2()}
      Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
      Assert.StartsWith("http://testing.shippingapis.com/ShippingAPITest.dll?API=IntlRate&XML=", response.RequestXMLDoc)
    Next
  End Sub

  <Fact>
  Public Sub MissingUserIdOrRecordsAreRefusedBeforeSending()
    Dim anonymous As USPSRatingService = UnlockedService("")
    Assert.Equal("INVALID USPS USER ID IN LICENSE OBJECT", anonymous.DomesticRateRequest(Domestic("10022", "20008")).TransactionErrorMessage)
    Assert.Equal("INVALID USPS USER ID IN LICENSE OBJECT", anonymous.InternationalRateRequest(International("CANADA")).TransactionErrorMessage)

    Dim service As USPSRatingService = UnlockedService()
    For Each records As DomesticRatingRecord() In {Nothing, New DomesticRatingRecord() {}}
      Assert.Equal("INVALID RATING RECORD(S) DETECTED", service.DomesticRateRequest(records).TransactionErrorMessage)
    Next
    For Each records As InternationalRatingRecord() In {Nothing, New InternationalRatingRecord() {}}
      Assert.Equal("INVALID RATING RECORD(S) DETECTED", service.InternationalRateRequest(records).TransactionErrorMessage)
    Next
  End Sub

  <Fact>
  Public Sub UnreachableServerIsACommunicationError()
    Dim probe As New TcpListener(IPAddress.Loopback, 0)
    probe.Start()
    Dim unused As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
    probe.Stop()
    Dim service As USPSRatingService = UnlockedService()
    service.ProxyPort = unused

    Dim domesticReply As DomesticRatingResponse = service.DomesticRateRequest(Domestic("10022", "20008"))
    Assert.Equal(("ERROR COMMUNICATING WITH USPS", False), (domesticReply.TransactionErrorMessage, domesticReply.PackageData(0).PackageProcessedSuccessfully))
    Assert.Equal("ERROR COMMUNICATING WITH USPS", service.InternationalRateRequest(International("CANADA")).TransactionErrorMessage)
  End Sub

  <Fact>
  Public Sub WholeRequestErrorDescriptionIsTheTransactionError()
    Dim service As USPSRatingService = UnlockedService("quote""breaks")

    Dim domesticReply As DomesticRatingResponse = service.DomesticRateRequest(Domestic("10022", "20008"))
    Assert.False(domesticReply.TransactionSuccessful)
    Assert.Equal(XElement.Parse(domesticReply.ResponseXMLDoc).<Description>.Value.Trim.ToUpper, domesticReply.TransactionErrorMessage)
    Dim internationalReply As InternationalRatingResponse = service.InternationalRateRequest(International("CANADA"))
    Assert.False(internationalReply.TransactionSuccessful)
    Assert.Equal(XElement.Parse(internationalReply.ResponseXMLDoc).<Description>.Value.Trim.ToUpper, internationalReply.TransactionErrorMessage)
  End Sub

End Class
