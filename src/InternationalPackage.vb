' Returns one international package's rating result to the caller as read-only COM-visible
' properties over Friend fields, which the rating client fills in. Fields start at neutral
' defaults: processed true, empty texts, zero weights, mail type Package and an empty detail
' array. A consumer can therefore read any property even when the reply left that element out.
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class InternationalPackage

    ''' <summary>
    ''' Defaults to True. The client sets it to False when echoing packages after a failed
    ''' transaction, for placeholders that replaced invalid records and for packages the reply
    ''' returned with an error.
    ''' </summary>
    Friend ProcessedFlag As Boolean = True
    Friend PackageErrorText As String = ""
    Friend PoundsValue As Integer = 0
    Friend OuncesValue As Integer = 0
    Friend ProhibitionsText As String = ""
    Friend RestrictionsText As String = ""
    Friend ObservationsText As String = ""
    Friend CustomFormsText As String = ""
    Friend ExpressMailText As String = ""
    Friend AreasServedText As String = ""
    Friend MailTypeValue As USPSRatingService.MailTypes = USPSRatingService.MailTypes.Package
    ''' <summary>
    ''' Starts as an empty array, not Nothing, so RatingDetails has length zero when a reply lists
    ''' no Service elements. The client resizes it only when at least one is present.
    ''' </summary>
    Friend RatingDetailList() As InternationalRatingDetail = New InternationalRatingDetail() {}
    ''' <summary>
    ''' On a successful reply this stays empty unless a Service element carries a Country child, and
    ''' the first such child is used. The error and echo paths copy it from the request record.
    ''' </summary>
    Friend CountryName As String = ""


    Public ReadOnly Property Country() As String
        Get
            Return CountryName
        End Get
    End Property

    Public ReadOnly Property RatingDetails() As InternationalRatingDetail()
        Get
            Return RatingDetailList
        End Get
    End Property

    Public ReadOnly Property MailType() As USPSRatingService.MailTypes
        Get
            Return MailTypeValue
        End Get
    End Property

    Public ReadOnly Property AreasServed() As String
        Get
            Return AreasServedText
        End Get
    End Property

    Public ReadOnly Property ExpressMailInformation() As String
        Get
            Return ExpressMailText
        End Get
    End Property

    Public ReadOnly Property CustomForms() As String
        Get
            Return CustomFormsText
        End Get
    End Property

    Public ReadOnly Property Observations() As String
        Get
            Return ObservationsText
        End Get
    End Property

    Public ReadOnly Property Restrictions() As String
        Get
            Return RestrictionsText
        End Get
    End Property

    Public ReadOnly Property Prohibitions() As String
        Get
            Return ProhibitionsText
        End Get
    End Property

    ''' <summary>
    ''' Echoes the request record's weight, copied by the client and not read from the reply.
    ''' </summary>
    Public ReadOnly Property WeightInOunces() As Integer
        Get
            Return OuncesValue
        End Get
    End Property

    Public ReadOnly Property WeightInPounds() As Integer
        Get
            Return PoundsValue
        End Get
    End Property

    Public ReadOnly Property PackageErrorMessage() As String
        Get
            Return PackageErrorText
        End Get
    End Property

    Public ReadOnly Property PackageProcessedSuccessfully() As Boolean
        Get
            Return ProcessedFlag
        End Get
    End Property

End Class
