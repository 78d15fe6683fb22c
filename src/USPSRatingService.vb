Option Strict On
Option Explicit On 

''' <summary>
''' COM-visible entry point for rating requests. AutoDual exposes the class interface to both
''' early- and late-bound COM clients. Every request shares this instance's user account and
''' license manager.
''' </summary>
<System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class USPSRatingService

#Region "Enumerations"    
  ''' <summary>
  ''' COM clients pass these enum values as plain integers, so renumbering members breaks existing
  ''' callers.
  ''' </summary>
  Public Enum ContainerTypes
    Other = 0
    FlatRateEnvelope = 1
    FlatRateBox = 2
  End Enum

  Public Enum MailTypes
    Envelope = 0
    Package = 1
    MatterForTheBlind = 2
    PostcardsOrAerogrammes = 3
  End Enum

  Public Enum PackageSizes
    REGULAR = 0
    LARGE = 1
    OVERSIZE = 2
  End Enum

  ''' <summary>
  ''' All asks for every service in one request. It is also the default service of a new domestic
  ''' record.
  ''' </summary>
  Public Enum Services
    ExpressMail = 0
    FirstClassMail = 1
    PriorityMail = 2
    ParcelPost = 3
    BoundPrintedMatter = 4
    LibraryMail = 5
    MediaMail = 6
    All = 7
  End Enum
#End Region

#Region "Member Variables"
  Private objUSPSLicense As UserAccount
  Private objLicenseManager As LicenseManager
  Private objDomesticService As RateRequestProcessor
  Private objInternationalService As InternationalRatingClient
  Private mstrVersion As String

  Private Const strRegistryPath As String = "SOFTWARE\USPSRatingTool\Settings"
  Private Const Key As String = "UExBQ0VIT0xERVI="
#End Region

  ''' <summary>
  ''' Until UnlockComponent succeeds, the license manager starts locked.
  ''' </summary>
  Public Sub New()
    MyBase.New()

    objUSPSLicense = New UserAccount
    objLicenseManager = New LicenseManager(Key, strRegistryPath)
    objDomesticService = New RateRequestProcessor
    mstrVersion = ShippingUtilities.GetAssemblyVersion()
    objInternationalService = New InternationalRatingClient
  End Sub

#Region "Public Methods"    
  ''' <summary>
  ''' A single record is wrapped in a one-element array so both overloads share one code path. The
  ''' final False separates real requests from the predefined tests, which pass True.
  ''' </summary>
  Public Function DomesticRateRequest(ByVal TheRatingRecord As DomesticRatingRecord) As DomesticRatingResponse
    Return objDomesticService.GetDomesticRates(objUSPSLicense, New DomesticRatingRecord() {TheRatingRecord}, objLicenseManager, False)
  End Function

  Public Function DomesticRateRequest(ByVal TheRatingRecords() As DomesticRatingRecord) As DomesticRatingResponse
    Return objDomesticService.GetDomesticRates(objUSPSLicense, TheRatingRecords, objLicenseManager, False)
  End Function

  Public Function InternationalRateRequest(ByVal TheRatingRecord As InternationalRatingRecord) As InternationalRatingResponse
    Return objInternationalService.RequestInternationalRates(objUSPSLicense, New InternationalRatingRecord() {TheRatingRecord}, objLicenseManager, False)
  End Function

  Public Function InternationalRateRequest(ByVal TheRatingRecords() As InternationalRatingRecord) As InternationalRatingResponse
    Return objInternationalService.RequestInternationalRates(objUSPSLicense, TheRatingRecords, objLicenseManager, False)
  End Function

#Region "Predefined Defined Test Method Calls"

  ''' <summary>
  ''' Each predefined test builds a fixed record and passes True as the last argument, so it runs
  ''' through the same processor as a real request.
  ''' </summary>
  Public Function PreDefinedTestRequestInternationalRate1() As InternationalRatingResponse

    Dim objInternationalRatingRecord As New InternationalRatingRecord
    objInternationalRatingRecord.WeightInPounds = 2
    objInternationalRatingRecord.MailType = MailTypes.Package
    'Countries for International Rating Information can be found online in the USPS UserID Development Guide in the rate calculators section
    'http://www.uspswebtools.com/USeTools/welcome.do
    objInternationalRatingRecord.Country = "albania"

    Return objInternationalService.RequestInternationalRates(objUSPSLicense, New InternationalRatingRecord() {objInternationalRatingRecord}, objLicenseManager, True)

  End Function

  Public Function PreDefinedTestRequestInternationalRate2() As InternationalRatingResponse

    Dim objInternationalRatingRecord As New InternationalRatingRecord
    objInternationalRatingRecord.WeightInOunces = 1
    objInternationalRatingRecord.MailType = MailTypes.PostcardsOrAerogrammes
    'Countries for International Rating Information can be found online in the USPS UserID Development Guide in the rate calculators section
    'http://www.uspswebtools.com/USeTools/welcome.do
    objInternationalRatingRecord.Country = "algeria"

    Return objInternationalService.RequestInternationalRates(objUSPSLicense, New InternationalRatingRecord() {objInternationalRatingRecord}, objLicenseManager, True)

  End Function

  Public Function PreDefinedTestRequestDomesticRate1() As DomesticRatingResponse

    Dim objDomesticRatingRecord1 As New DomesticRatingRecord
    objDomesticRatingRecord1.Service = Services.PriorityMail
    objDomesticRatingRecord1.ShipFromZip = "10022"
    objDomesticRatingRecord1.ConsigneeZip = "20008"
    objDomesticRatingRecord1.WeightInPounds = 10
    objDomesticRatingRecord1.WeightInOunces = 5
    objDomesticRatingRecord1.PackageSize = PackageSizes.REGULAR
    ' Priority Mail in a flat-rate box.
    objDomesticRatingRecord1.ContainerType = ContainerTypes.FlatRateBox

    Return objDomesticService.GetDomesticRates(objUSPSLicense, New DomesticRatingRecord() {objDomesticRatingRecord1}, objLicenseManager, True)

  End Function

  Public Function PreDefinedTestRequestDomesticRate2() As DomesticRatingResponse

    Dim objDomesticRatingRecord2 As New DomesticRatingRecord
    objDomesticRatingRecord2.ShipFromZip = "10022"
    objDomesticRatingRecord2.ConsigneeZip = "20008"
    objDomesticRatingRecord2.WeightInPounds = 10
    objDomesticRatingRecord2.WeightInOunces = 5
    objDomesticRatingRecord2.PackageSize = PackageSizes.LARGE
    objDomesticRatingRecord2.MachinableFlag = True
    ' Asks for every service for a LARGE, machinable package.
    objDomesticRatingRecord2.Service = Services.All

    Return objDomesticService.GetDomesticRates(objUSPSLicense, New DomesticRatingRecord() {objDomesticRatingRecord2}, objLicenseManager, True)

  End Function

#End Region

#End Region

#Region "Public Accessors"    
  Public ReadOnly Property Version() As String
    Get
      Return mstrVersion
    End Get
  End Property

  ''' <summary>
  ''' The result mirrors the manager's state after the attempt. A failed attempt leaves the
  ''' component locked even if it was unlocked before.
  ''' </summary>
  Public Function UnlockComponent(ByVal Key As String) As Boolean
    Return objLicenseManager.Unlock(Key)
  End Function

  Public ReadOnly Property IsUnlocked() As Boolean
    Get
      Return objLicenseManager.IsDLLUnlocked
    End Get
  End Property

  ''' <summary>
  ''' The property is in seconds but the shared setting is in milliseconds, so 30 stores 30000.
  ''' Values outside 5 to 100 are ignored and the previous timeout stays.
  ''' </summary>
  Public Property ConnectionTimeout() As Integer
    Get
      ' The division yields a Double, and Option Strict needs the explicit CInt to return an
      ' Integer.
      Return CInt(ShippingUtilities.TimeoutMilliseconds / 1000)
    End Get
    Set(ByVal Value As Integer)
      If Not IsNothing(Value) Then
        If Value >= 5 AndAlso Value <= 100 Then
          ShippingUtilities.TimeoutMilliseconds = Value * 1000
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' The proxy properties read and write ShippingUtilities.Proxy rather than fields of this
  ''' object, so every instance sees the same proxy settings.
  ''' </summary>
  Public Property ProxyPort() As Integer
    Get
      Return ShippingUtilities.Proxy.ProxyPort
    End Get
    Set(ByVal Value As Integer)
      ' ProxySettings ignores negative ports, so the previous port stays.
      ShippingUtilities.Proxy.ProxyPort = Value
    End Set
  End Property

  Public Property ProxyPassword() As String
    Get
      Return ShippingUtilities.Proxy.ProxyPassword
    End Get
    Set(ByVal Value As String)
      ShippingUtilities.Proxy.ProxyPassword = Value
    End Set
  End Property

  Public Property ProxyID() As String
    Get
      Return ShippingUtilities.Proxy.ProxyID
    End Get
    Set(ByVal Value As String)
      ShippingUtilities.Proxy.ProxyID = Value
    End Set
  End Property

  Public Property ProxyEnabled() As Boolean
    Get
      Return ShippingUtilities.Proxy.ProxyEnabled
    End Get
    Set(ByVal Value As Boolean)
      ShippingUtilities.Proxy.ProxyEnabled = Value
    End Set
  End Property

  Public Property ProxyDomain() As String
    Get
      Return ShippingUtilities.Proxy.ProxyDomain
    End Get
    Set(ByVal Value As String)
      ShippingUtilities.Proxy.ProxyDomain = Value
    End Set
  End Property

  Public Property ProxyAddress() As String
    Get
      Return ShippingUtilities.Proxy.ProxyAddress
    End Get
    Set(ByVal Value As String)
      ShippingUtilities.Proxy.ProxyAddress = Value
    End Set
  End Property

  ''' <summary>
  ''' The ID is stored trimmed, and Nothing is ignored.
  ''' </summary>
  Public Property USPSUserID() As String
    Get
      Return objUSPSLicense.USPSUserID
    End Get
    Set(ByVal Value As String)
      objUSPSLicense.USPSUserID = Value
    End Set
  End Property
#End Region
End Class
