' Tests change the library's module-wide proxy and timeout settings, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the rate API stand-in once, in-process on a free loopback port, and hands out services
''' whose proxy settings reach it.
''' </summary>
Friend Module StandIn

  Friend ReadOnly Port As Integer = UspsRateServer.RateServer.Start(0)

  ''' <summary>
  ''' The test's own reach behind the licence: reflection on the service's private license
  ''' manager turns its unlock flag on and its validation flag off. No key is computed.
  ''' </summary>
  Friend Function UnlockedService(Optional ByVal userId As String = "tester") As USPSRatingService
    Dim service As New USPSRatingService With {.USPSUserID = userId, .ProxyEnabled = True, .ProxyAddress = "127.0.0.1", .ProxyPort = Port}
    Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    Dim license As Object = GetType(USPSRatingService).GetField("objLicenseManager", flags).GetValue(service)
    license.GetType().GetField("mblnUnlocked", flags).SetValue(license, True)
    license.GetType().GetField("mblnValidationOn", flags).SetValue(license, False)
    Return service
  End Function

  ''' <summary>
  ''' Runs a request under a culture whose decimal separator is a comma, as a caller's process may.
  ''' </summary>
  Friend Function UnderCommaCulture(Of T)(ByVal request As Func(Of T)) As T
    Dim original As CultureInfo = CultureInfo.CurrentCulture
    CultureInfo.CurrentCulture = New CultureInfo("de-DE")
    Try
      Return request()
    Finally
      CultureInfo.CurrentCulture = original
    End Try
  End Function

  Friend Function Domestic(ByVal fromZip As String, ByVal toZip As String, Optional ByVal pounds As Integer = 2) As DomesticRatingRecord
    Return New DomesticRatingRecord With {.ShipFromZip = fromZip, .ConsigneeZip = toZip, .WeightInPounds = pounds}
  End Function

  Friend Function International(ByVal country As String, Optional ByVal mailType As USPSRatingService.MailTypes = USPSRatingService.MailTypes.Package) As InternationalRatingRecord
    Return New InternationalRatingRecord With {.Country = country, .WeightInPounds = 2, .WeightInOunces = 3, .MailType = mailType}
  End Function

End Module
