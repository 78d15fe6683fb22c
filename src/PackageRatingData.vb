Option Strict On
Option Explicit On 

''' <summary>
''' Input for one domestic rate. Defaults are all services, REGULAR size, Other container, not
''' machinable and zero weight.
''' </summary>
Friend Class PackageRatingData

#Region "Member Variables"
  Private mintWeightInPounds As Integer
  Private mintWeightInOunces As Integer
  Private mstrShipFromZip As String
  Private mstrConsigneeZip As String
  Private menmPackageSize As USPSRatingService.PackageSizes
  Private mblnMachinableFlag As Boolean
  Private menmService As USPSRatingService.Services
  Private menmContainerType As USPSRatingService.ContainerTypes
#End Region

#Region "Constructors"    
  Public Sub New()
    MyBase.New()
    mintWeightInPounds = 0
    mintWeightInOunces = 0
    mstrShipFromZip = ""
    mstrConsigneeZip = ""
    menmPackageSize = USPSRatingService.PackageSizes.REGULAR
    mblnMachinableFlag = False
    menmService = USPSRatingService.Services.All
    menmContainerType = USPSRatingService.ContainerTypes.Other
  End Sub
#End Region

#Region "Friend Methods"
  ''' <summary>
  ''' Both zips are passed through RemoveXmlSpecialChars before they are sent.
  ''' </summary>
  Friend Sub NormalizeZips()
    ShippingUtilities.RemoveXmlSpecialChars(mstrShipFromZip)
    ShippingUtilities.RemoveXmlSpecialChars(mstrConsigneeZip)
  End Sub

  ''' <summary>
  ''' Copies every field one by one. A field added to the class must also be copied here, or
  ''' clones lose it.
  ''' </summary>
  Public Function Clone() As PackageRatingData
    Dim cInformation As New PackageRatingData
    cInformation.mintWeightInPounds = mintWeightInPounds
    cInformation.mintWeightInOunces = mintWeightInOunces
    cInformation.mstrShipFromZip = mstrShipFromZip
    cInformation.mstrConsigneeZip = mstrConsigneeZip
    cInformation.menmPackageSize = menmPackageSize
    cInformation.mblnMachinableFlag = mblnMachinableFlag
    cInformation.menmService = menmService
    cInformation.menmContainerType = menmContainerType
    Clone = cInformation
  End Function


  ''' <summary>
  ''' Only an empty zip counts as missing. A malformed but non-empty zip passes.
  ''' </summary>
  Friend Function HasRequiredZips() As Boolean
    If mstrShipFromZip = "" OrElse mstrConsigneeZip = "" Then Return False
    Return True
  End Function

#End Region

#Region "Private Methods"
  ''' <summary>
  ''' ZIP+4, nine-digit and five-digit forms all go through ExtractFiveDigitZip. Any other text is
  ''' stored trimmed as it is.
  ''' </summary>
  Private Sub FormatZip(ByRef Value As String, ByRef Target As String)
    If ShippingUtilities.IsZipPlus4Hyphenated(Value) Then
      Target = ShippingUtilities.ExtractFiveDigitZip(Value)
    ElseIf ShippingUtilities.IsZipPlus4(Value) Then
      Target = ShippingUtilities.ExtractFiveDigitZip(Value)
    ElseIf ShippingUtilities.IsValidFormatBasicZipCode(Value) Then
      Target = ShippingUtilities.ExtractFiveDigitZip(Value)
    Else
      Target = Value.Trim
    End If
  End Sub
#End Region

#Region "Public Accessors"
  Public Property ContainerType() As USPSRatingService.ContainerTypes
    Get
      Return menmContainerType
    End Get
    Set(ByVal Value As USPSRatingService.ContainerTypes)
      If Not IsNothing(Value) Then
        menmContainerType = Value
      End If
    End Set
  End Property

  Public Property Service() As USPSRatingService.Services
    Get
      Return menmService
    End Get
    Set(ByVal Value As USPSRatingService.Services)
      If Not IsNothing(Value) Then
        menmService = Value
      End If
    End Set
  End Property

  Public Property MachinableFlag() As Boolean
    Get
      Return mblnMachinableFlag
    End Get
    Set(ByVal Value As Boolean)
      If Not IsNothing(Value) Then
        mblnMachinableFlag = Value
      End If
    End Set
  End Property

  Public Property PackageSize() As USPSRatingService.PackageSizes
    Get
      Return menmPackageSize
    End Get
    Set(ByVal Value As USPSRatingService.PackageSizes)
      If Not IsNothing(Value) Then
        menmPackageSize = Value
      End If
    End Set
  End Property

  Public Property ConsigneeZip() As String
    Get
      Return mstrConsigneeZip
    End Get
    Set(ByVal Value As String)
      If Not IsNothing(Value) Then
        ' The value is trimmed before the format checks, so surrounding spaces do not stop a zip
        ' from being recognised.
        FormatZip(Value.Trim, mstrConsigneeZip)
      End If
    End Set
  End Property

  Public Property ShipFromZip() As String
    Get
      Return mstrShipFromZip
    End Get
    Set(ByVal Value As String)
      If Not IsNothing(Value) Then
        FormatZip(Value.Trim, mstrShipFromZip)
      End If
    End Set
  End Property

  Public Property WeightInOunces() As Integer
    Get
      Return mintWeightInOunces
    End Get
    Set(ByVal Value As Integer)
      ' Negative weights are clamped to 0 instead of being rejected.
      If IsNothing(Value) OrElse Value < 0 Then
        mintWeightInOunces = 0
      Else
        mintWeightInOunces = Value
      End If
    End Set
  End Property

  Public Property WeightInPounds() As Integer
    Get
      Return mintWeightInPounds
    End Get
    Set(ByVal Value As Integer)
      If IsNothing(Value) OrElse Value < 0 Then
        mintWeightInPounds = 0
      Else
        mintWeightInPounds = Value
      End If
    End Set
  End Property

#End Region

End Class
