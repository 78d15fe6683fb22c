''' <summary>
''' A caller's use of the library: unlock it, point its proxy settings at the rate API stand-in on
''' this machine, then ask for domestic and international rates and print the answers.
''' Usage: dotnet run --project example -- KEY USERID PORT
''' </summary>
Module Example

  Sub Main(ByVal args As String())
    If args.Length <> 3 Then
      Console.WriteLine("Usage: dotnet run --project example -- KEY USERID PORT")
      Return
    End If

    Dim service As New USPSRatingService
    service.UnlockComponent(args(0))
    Console.WriteLine("IsUnlocked: " & service.IsUnlocked & ", Version: " & service.Version)
    service.USPSUserID = args(1)
    service.ProxyEnabled = True
    service.ProxyAddress = "127.0.0.1"
    service.ProxyPort = CInt(args(2))

    Dim domestic As DomesticRatingResponse = service.DomesticRateRequest({
      New DomesticRatingRecord With {.ShipFromZip = "10022", .ConsigneeZip = "20008", .WeightInPounds = 3},
      New DomesticRatingRecord With {.ShipFromZip = "10022", .ConsigneeZip = "", .WeightInPounds = 1}})
    Console.WriteLine("Domestic: successful " & domestic.TransactionSuccessful & ", error """ & domestic.TransactionErrorMessage & """")
    For Each package As Package In domestic.PackageData
      If Not package.PackageProcessedSuccessfully Then
        Console.WriteLine("  package not rated: """ & package.PackageErrorMessage & """")
      Else
        Console.WriteLine("  zone " & package.Zone)
        For Each detail As DomesticRatingDetail In package.RatingDetails
          Console.WriteLine("    " & detail.ServiceDescription & ": " & detail.Postage)
        Next
      End If
    Next

    Dim international As InternationalRatingResponse = service.InternationalRateRequest(
      New InternationalRatingRecord With {.Country = "Canada", .WeightInPounds = 2, .MailType = USPSRatingService.MailTypes.Package})
    Console.WriteLine("International: successful " & international.TransactionSuccessful & ", error """ & international.TransactionErrorMessage & """")
    For Each package As InternationalPackage In international.PackageData
      If Not package.PackageProcessedSuccessfully Then
        Console.WriteLine("  package not rated: """ & package.PackageErrorMessage & """")
      Else
        Console.WriteLine("  country " & package.Country)
        For Each detail As InternationalRatingDetail In package.RatingDetails
          Console.WriteLine("    " & detail.ServiceDescription & ": " & detail.Postage)
        Next
      End If
    Next
  End Sub

End Module
