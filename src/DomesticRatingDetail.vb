#Region " Public Classes "
''' ------------------------------------------------------------------------------------------------------------------
''' <summary>
''' Contains a single rate quote returned from the USPS
''' </summary>
''' ------------------------------------------------------------------------------------------------------------------
<System.Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
 Public Class DomesticRatingDetail
#End Region

#Region " Class Fields "
	''' <summary>
	''' These fields are filled only by RateRequestProcessor. They stay at 0 and an empty string
	''' when a Postage node has no Rate or MailService.
	''' </summary>
	Friend Rate As Decimal = 0D
	Friend MailService As String = ""
#End Region

#Region " Constructors "
	''' ------------------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Constructor
	''' </summary>
	''' ------------------------------------------------------------------------------------------------------------------
	Public Sub New()

	End Sub
#End Region

#Region " Public Properties "
	''' ------------------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Returns the service that is associated with the rate quote from the USPS
	''' </summary>
	''' <value>String</value>
	''' ------------------------------------------------------------------------------------------------------------------
	Public ReadOnly Property ServiceDescription() As String
		Get
			' The stored value is already trimmed and upper-cased by ExtractResponse.
			Return MailService
		End Get
	End Property

	''' ------------------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Returns the postage rate
	''' </summary>
	''' <value>Double</value>
	''' ------------------------------------------------------------------------------------------------------------------
	Public ReadOnly Property Postage() As Double
		Get
			' The Decimal rate is converted to Double on the way out, so callers get a binary
			' floating-point value rather than the exact decimal.
			Return Rate
		End Get
	End Property
#End Region

End Class
