Option Strict On
Option Explicit On 

''' <summary>
''' Proxy settings for outgoing requests. Strings are stored trimmed and Nothing is ignored, so no
''' field is ever Nothing.
''' </summary>
Friend Class ProxySettings

#Region "Member Variables"
  Private mblnProxyEnabled As Boolean
  Private mstrProxyID As String
  Private mstrProxyPassword As String
  Private mstrProxyDomain As String
  Private mstrProxyAddress As String
  Private mintProxyPort As Integer
#End Region

  Public Sub New()
    MyBase.New()
    mblnProxyEnabled = False
    mstrProxyID = ""
    mstrProxyPassword = ""
    mstrProxyDomain = ""
    mstrProxyAddress = ""
    mintProxyPort = 0
  End Sub

#Region "Public Accessors"
  Public Property ProxyPort() As Integer
    Get
      Return mintProxyPort
    End Get
    Set(ByVal Value As Integer)
      ' Negative ports are ignored. The port starts at 0.
      If Not IsNothing(Value) AndAlso Value >= 0 Then
        mintProxyPort = Value
      End If
    End Set
  End Property

  Public Property ProxyAddress() As String
    Get
      Return mstrProxyAddress
    End Get
    Set(ByVal Value As String)
      If Not IsNothing(Value) Then
        mstrProxyAddress = Value.Trim
      End If
    End Set
  End Property

  Public Property ProxyDomain() As String
    Get
      Return mstrProxyDomain
    End Get
    Set(ByVal Value As String)
      If Not IsNothing(Value) Then
        mstrProxyDomain = Value.Trim
      End If
    End Set
  End Property

  Public Property ProxyPassword() As String
    Get
      Return mstrProxyPassword
    End Get
    Set(ByVal Value As String)
      If Not IsNothing(Value) Then
        mstrProxyPassword = Value.Trim
      End If
    End Set
  End Property

  Public Property ProxyID() As String
    Get
      Return mstrProxyID
    End Get
    Set(ByVal Value As String)
      If Not IsNothing(Value) Then
        mstrProxyID = Value.Trim
      End If
    End Set
  End Property

  Public Property ProxyEnabled() As Boolean
    Get
      Return mblnProxyEnabled
    End Get
    Set(ByVal Value As Boolean)
      If Not IsNothing(Value) Then
        mblnProxyEnabled = Value
      End If
    End Set
  End Property
#End Region

#Region "Friend Methods"
  ''' <summary>
  ''' A disabled proxy always passes. Otherwise ID, password and address are checked in that
  ''' order, and only the first missing one is reported. Domain and port are not checked. Message
  ''' is set only on failure.
  ''' </summary>
  Friend Function Validate(ByRef Message As String) As Boolean
    If Not mblnProxyEnabled Then Return True

    If mstrProxyID = "" Then
      Message = "Proxy ID is required when proxy is enabled"
    ElseIf mstrProxyPassword = "" Then
      Message = "Proxy Password is required when proxy is enabled"
    ElseIf mstrProxyAddress = "" Then
      Message = "Proxy Address is required"
    Else
      Return True
    End If

    Return False
  End Function
#End Region

End Class
