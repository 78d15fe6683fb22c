Option Strict On
Option Explicit On 

''' <summary>
''' Holds the postal service user ID sent with every request. It starts as an empty string and is
''' never Nothing.
''' </summary>
Friend Class UserAccount

#Region "Member Variables"
  Private mstrUSPSUserId As String
#End Region

  Public Sub New()
    MyBase.New()
    mstrUSPSUserId = ""
  End Sub

  ''' <summary>
  ''' The ID goes through RemoveXmlSpecialChars before the empty check. Message is set only when
  ''' validation fails.
  ''' </summary>
  Friend Function ValidateUserId(ByRef Message As String) As Boolean
    ShippingUtilities.RemoveXmlSpecialChars(mstrUSPSUserId)

    If mstrUSPSUserId = "" Then
      Message = "INVALID USPS USER ID IN LICENSE OBJECT"
    Else
      Return True
    End If

    Return False
  End Function

#Region "Public Accessors"    

  Public Property USPSUserID() As String
    Get
      Return mstrUSPSUserId
    End Get
    Set(ByVal Value As String)
      If Not IsNothing(Value) Then
        mstrUSPSUserId = Value.Trim
      End If
    End Set
  End Property

#End Region

End Class
