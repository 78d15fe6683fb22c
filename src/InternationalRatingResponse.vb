Option Strict On
Option Explicit On 

''' <summary>
''' Result of an international rating request. It starts unsuccessful, with empty XML strings and
''' no packages.
''' </summary>
<System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class InternationalRatingResponse

#Region "Member Variables"
  Friend _transactionErrorMessage As String
  Friend _transactionSuccessful As Boolean
  Friend _packages() As InternationalPackage
  Friend _requestXml As String
  Friend _responseXml As String
#End Region

#Region "Constructors"    
  Public Sub New()
    MyBase.New()
    _transactionErrorMessage = ""
    _transactionSuccessful = False
    ' An empty array rather than Nothing, so callers can always read the length.
    ReDim _packages(-1)
    _requestXml = ""
    _responseXml = ""
  End Sub
#End Region

#Region "Public Accessors"    
  Public ReadOnly Property ResponseXMLDoc() As String
    Get
      Return _responseXml
    End Get
  End Property

  Public ReadOnly Property RequestXMLDoc() As String
    Get
      Return _requestXml
    End Get
  End Property

  Public ReadOnly Property PackageData() As InternationalPackage()
    Get
      Return _packages
    End Get
  End Property

  Public ReadOnly Property TransactionSuccessful() As Boolean
    Get
      Return _transactionSuccessful
    End Get
  End Property

  Public ReadOnly Property TransactionErrorMessage() As String
    Get
      Return _transactionErrorMessage
    End Get
  End Property
#End Region

End Class
