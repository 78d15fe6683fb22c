Option Strict On
Option Explicit On 

Imports System.Xml

#Region "Response Class"
''' <summary>
''' Outcome of one service call: error flag, error code and message, the parsed response document,
''' and a builder for the request text.
''' </summary>
Friend Class TransactionStatus

#Region "Member Variables"
  Private mblnIsError As Boolean
  Private mxmlXMLResponse As XmlDocument
  Private mstrTransactionErrorMessage As String
  Private mstrTransactionErrorCode As String
  Private mobjSB As System.Text.StringBuilder
#End Region

#Region "Constructors"    
  Public Sub New()
    MyBase.New()
    mblnIsError = False
    mobjSB = New System.Text.StringBuilder
    mxmlXMLResponse = New XmlDocument
    mstrTransactionErrorMessage = ""
    mstrTransactionErrorCode = ""
  End Sub
#End Region

#Region "Public Accessors"
  Public Property TransactionErrorCode() As String
    Get
      Return mstrTransactionErrorCode
    End Get
    Set(ByVal Value As String)
      If Not IsNothing(Value) Then
        mstrTransactionErrorCode = Value.Trim
      End If
    End Set
  End Property

  Public Property TransactionErrorMessage() As String
    Get
      Return mstrTransactionErrorMessage
    End Get
    Set(ByVal Value As String)
      If Not IsNothing(Value) Then
        ' The message is stored trimmed and upper-cased, so any comparison against it must use
        ' upper case.
        mstrTransactionErrorMessage = Value.Trim.ToUpper
      End If
    End Set
  End Property

  Public Property XMLResponse() As XmlDocument
    Get
      Return mxmlXMLResponse
    End Get
    Set(ByVal Value As XmlDocument)
      ' Nothing is ignored. The response starts as an empty XmlDocument, so this never returns
      ' Nothing.
      If Not IsNothing(Value) Then
        mxmlXMLResponse = Value
      End If
    End Set
  End Property

  Public Property IsError() As Boolean
    Get
      Return mblnIsError
    End Get
    Set(ByVal Value As Boolean)
      If Not IsNothing(Value) Then
        mblnIsError = Value
      End If
    End Set
  End Property

  Public Property RequestBuilder() As System.Text.StringBuilder
    Get
      Return mobjSB
    End Get
    Set(ByVal Value As System.Text.StringBuilder)
      ' Unlike the other setters this one accepts Nothing, after which the getter returns
      ' Nothing.
      mobjSB = Value
    End Set
  End Property
#End Region

End Class
#End Region
