Imports System.Runtime.InteropServices

''' <summary>
''' Result of a domestic rating call. Fields are Friend, so only this assembly sets them and callers
''' see read-only properties.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class DomesticRatingResponse

    'Declared separately so they cannot be set as publics
    Friend TransactionErrorText As String
    Friend SuccessFlag As Boolean
    Friend PackageList() As Package
    Friend RequestXmlText As String
    Friend ResponseXmlText As String

    Public Sub New()

        TransactionErrorText = ""
        SuccessFlag = False
        ' A zero-length array rather than Nothing, so callers can loop over PackageData. With
        ' SuccessFlag False, a new response counts as unsuccessful until it is marked otherwise.
        ReDim PackageList(-1)

        RequestXmlText = ""
        ResponseXmlText = ""

    End Sub

    ''' <summary>
    ''' returns the response XML
    ''' </summary>
    Public ReadOnly Property ResponseXMLDoc() As String
        Get
            Return ResponseXmlText
        End Get
    End Property
    ''' <summary>
    ''' returns the reqesting XML
    ''' </summary>
    Public ReadOnly Property RequestXMLDoc() As String
        Get
            Return RequestXmlText
        End Get
    End Property

    Public ReadOnly Property PackageData() As Package()
        Get
            Return PackageList
        End Get
    End Property

    ''' <summary>
    ''' Sets forth whether or not the transaction was successful.  If error message is blank
    ''' transaction has been successful
    ''' </summary>
    Public ReadOnly Property TransactionSuccessful() As Boolean
        Get
            Return SuccessFlag
        End Get
    End Property

    ''' <summary>
    ''' Returns any error that occurred during the transaction
    ''' </summary>
    Public ReadOnly Property TransactionErrorMessage() As String
        Get
            Return TransactionErrorText
        End Get
    End Property


End Class
