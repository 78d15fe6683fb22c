''' <summary>
''' Jobs 6 to 8: unlocking, connection settings and version, through USPSRatingService.
''' </summary>
Public Class LicenseAndSettingsTests

  <Fact>
  Public Sub WrongEmptyOrMissingKeyLeavesTheComponentLocked()
    Dim service As New USPSRatingService
    For Each key As String In {"abc_def", "", Nothing}
      Assert.False(service.UnlockComponent(key))
      Assert.False(service.IsUnlocked)
    Next
  End Sub

  <Fact>
  Public Sub RequestsWhileLockedAreRefusedAndEchoTheirPackages()
    Dim service As New USPSRatingService With {.USPSUserID = "tester"}

    Dim domestic As DomesticRatingResponse = service.DomesticRateRequest(New DomesticRatingRecord With {.ShipFromZip = "10022", .ConsigneeZip = "20008", .WeightInPounds = 3, .WeightInOunces = 4})
    Assert.False(domestic.TransactionSuccessful)
    Assert.Equal("DLL HAS NOT BEEN UNLOCKED", domestic.TransactionErrorMessage)
    Dim package As Package = Assert.Single(domestic.PackageData)
    Assert.False(package.PackageProcessedSuccessfully)
    Assert.Equal(("10022", "20008", 3, 4), (package.ShipFromZip, package.ConsigneeZip, package.WeightInPounds, package.WeightInOunces))

    Dim international As InternationalRatingResponse = service.InternationalRateRequest(New InternationalRatingRecord With {.Country = "Canada", .WeightInPounds = 2, .WeightInOunces = 1})
    Assert.False(international.TransactionSuccessful)
    Assert.Equal("DLL HAS NOT BEEN UNLOCKED", international.TransactionErrorMessage)
    Dim parcel As InternationalPackage = Assert.Single(international.PackageData)
    Assert.False(parcel.PackageProcessedSuccessfully)
    Assert.Equal(("CANADA", 2, 1), (parcel.Country, parcel.WeightInPounds, parcel.WeightInOunces))
  End Sub

  <Fact>
  Public Sub ConnectionTimeoutKeepsOnlyFiveToHundredSeconds()
    Dim service As New USPSRatingService With {.ConnectionTimeout = 30}
    Assert.Equal(30, service.ConnectionTimeout)
    service.ConnectionTimeout = 4
    Assert.Equal(30, service.ConnectionTimeout)
    service.ConnectionTimeout = 101
    Assert.Equal(30, service.ConnectionTimeout)
  End Sub

  <Fact>
  Public Sub VersionIsMajorDotMinorOfTheBuiltAssembly()
    Dim built As Version = GetType(USPSRatingService).Assembly.GetName().Version
    Assert.Equal(built.Major & "." & built.Minor, New USPSRatingService().Version)
  End Sub

End Class
