' Holds one domestic rating request as a COM-visible object. Every public property reads and
' writes straight through to a PackageRatingData instance, so the record itself keeps only a
' validity flag beside that data. Friend members let the library normalize the zip codes, decide
' whether the record can be rated and copy it before use.
Imports System.Runtime.InteropServices
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class DomesticRatingRecord

    ''' <summary>
    ''' Created by the constructor. CloneRecord gives a copy the result of RatingData.Clone instead
    ''' of this reference.
    ''' </summary>
    Friend RatingData As PackageRatingData

    Private _bolValidityFlag As Boolean

    Public Sub New()
        RatingData = New PackageRatingData
        ' New records start valid. The flag changes only through the ValidityFlag setter or when
        ' CloneRecord copies it.
        _bolValidityFlag = True
    End Sub

    Friend Property ValidityFlag() As Boolean
        Get
            Return _bolValidityFlag
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                _bolValidityFlag = Value
            End If
        End Set
    End Property

    Friend Sub NormalizeZips()
        RatingData.NormalizeZips()
    End Sub

    Public Property ContainerType() As USPSRatingService.ContainerTypes
        Get
            Return RatingData.ContainerType
        End Get
        Set(ByVal Value As USPSRatingService.ContainerTypes)
            RatingData.ContainerType = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the copy's private field directly, not through the property. It replaces the fresh
    ''' RatingData made by the copy's constructor with RatingData.Clone.
    ''' </summary>
    Friend Function CloneRecord() As DomesticRatingRecord

        'Creates an exact copy of the rating record - please ensure that any new properties 
        ' and variables declared above are incorporated here
        Dim lclRatingRecord As New DomesticRatingRecord

        lclRatingRecord.RatingData = RatingData.Clone
        lclRatingRecord._bolValidityFlag = _bolValidityFlag

        Return lclRatingRecord

    End Function
    Public Property Service() As USPSRatingService.Services
        Get
            Return RatingData.Service
        End Get
        Set(ByVal Value As USPSRatingService.Services)
            RatingData.Service = Value
        End Set
    End Property

    ''' <summary>
    ''' Ratability depends only on the rating data reporting its required zip codes. Weights,
    ''' service and container are not checked here.
    ''' </summary>
    Friend Function IsRatable() As Boolean
        Return RatingData.HasRequiredZips()
    End Function

    Public Property MachinableFlag() As Boolean
        Get
            Return RatingData.MachinableFlag
        End Get
        Set(ByVal Value As Boolean)
            RatingData.MachinableFlag = Value
        End Set
    End Property

    Public Property PackageSize() As USPSRatingService.PackageSizes
        Get
            Return RatingData.PackageSize
        End Get
        Set(ByVal Value As USPSRatingService.PackageSizes)
            RatingData.PackageSize = Value
        End Set
    End Property

    Public Property ConsigneeZip() As String
        Get
            Return RatingData.ConsigneeZip
        End Get
        Set(ByVal Value As String)
            RatingData.ConsigneeZip = Value
        End Set
    End Property

    Public Property ShipFromZip() As String
        Get
            Return RatingData.ShipFromZip
        End Get
        Set(ByVal Value As String)
            RatingData.ShipFromZip = Value
        End Set
    End Property

    ''' <summary>
    ''' Ounces and pounds are separate fields of the rating data. Neither setter converts a value or
    ''' carries it over into the other.
    ''' </summary>
    Public Property WeightInOunces() As Integer
        Get
            Return RatingData.WeightInOunces
        End Get
        Set(ByVal Value As Integer)
            RatingData.WeightInOunces = Value
        End Set
    End Property

    Public Property WeightInPounds() As Integer
        Get
            Return RatingData.WeightInPounds
        End Get
        Set(ByVal Value As Integer)
            RatingData.WeightInPounds = Value
        End Set
    End Property

End Class
