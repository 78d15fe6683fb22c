Option Strict On
Option Explicit On 

''' <summary>
''' Read-only COM view of one rated domestic package. Its fields are Friend so the request
''' processor can fill them in.
''' </summary>
<System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class Package

#Region "Member Variables"
  Friend _ratingData As PackageRatingData
  Friend _zone As Integer
  Friend _processedSuccessfully As Boolean
  Friend _errorMessage As String
  Friend _ratingDetails() As DomesticRatingDetail
#End Region

#Region "Constructors"    
  Public Sub New()
    MyBase.New()
    _ratingData = New PackageRatingData
    _zone = 0
    ' Defaults to success with an empty message, so a package never marked as failed reports
    ' success.
    _processedSuccessfully = True
    _errorMessage = ""
    ' ReDim to -1 gives an empty array instead of Nothing, so callers can read a length of 0.
    ReDim _ratingDetails(-1)
  End Sub
#End Region

#Region "Public Accessors"

  ''' <summary>
  ''' Returns the internal array itself, so changing its elements changes this package.
  ''' </summary>
  Public ReadOnly Property RatingDetails() As DomesticRatingDetail()
    Get
      Return _ratingDetails
    End Get
  End Property

  Public ReadOnly Property PackageErrorMessage() As String
    Get
      Return _errorMessage
    End Get
  End Property

  Public ReadOnly Property PackageProcessedSuccessfully() As Boolean
    Get
      Return _processedSuccessfully
    End Get
  End Property

  Public ReadOnly Property Zone() As Integer
    Get
      Return _zone
    End Get
  End Property

  Public ReadOnly Property ContainerType() As USPSRatingService.ContainerTypes
    Get
      Return _ratingData.ContainerType
    End Get
  End Property

  Public ReadOnly Property Service() As USPSRatingService.Services
    Get
      Return _ratingData.Service
    End Get
  End Property

  Public ReadOnly Property MachinableFlag() As Boolean
    Get
      Return _ratingData.MachinableFlag
    End Get
  End Property

  Public ReadOnly Property PackageSize() As USPSRatingService.PackageSizes
    Get
      Return _ratingData.PackageSize
    End Get
  End Property

  Public ReadOnly Property ConsigneeZip() As String
    Get
      Return _ratingData.ConsigneeZip
    End Get
  End Property

  Public ReadOnly Property ShipFromZip() As String
    Get
      Return _ratingData.ShipFromZip
    End Get
  End Property

  Public ReadOnly Property WeightInOunces() As Integer
    Get
      Return _ratingData.WeightInOunces
    End Get
  End Property

  Public ReadOnly Property WeightInPounds() As Integer
    Get
      Return _ratingData.WeightInPounds
    End Get
  End Property
#End Region

End Class
