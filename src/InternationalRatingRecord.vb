Option Strict On
Option Explicit On 

''' <summary>
''' Input for one international rate. Weights are split into pounds and ounces, and negative
''' values become 0.
''' </summary>
<System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class InternationalRatingRecord

#Region "Member Variables"
  Private mblnValidityFlag As Boolean
  Private mintWeightInPounds As Integer
  Private mintWeightInOunces As Integer
  Private mstrCountry As String
  Private menmMailType As USPSRatingService.MailTypes
#End Region

#Region "Constructors"    
  Public Sub New()
    MyBase.New()
    mblnValidityFlag = True
    mintWeightInPounds = 0
    mintWeightInOunces = 0
    mstrCountry = ""
    menmMailType = USPSRatingService.MailTypes.Package
  End Sub
#End Region

#Region "Friend Methods"
  ''' <summary>
  ''' The country is passed through RemoveXmlSpecialChars before it is sent.
  ''' </summary>
  Friend Sub NormalizeCountry()
    ShippingUtilities.RemoveXmlSpecialChars(mstrCountry)
  End Sub

  ''' <summary>
  ''' Copies every field. String fields are immutable, so the copy stays independent of the
  ''' source.
  ''' </summary>
  Friend Function Clone() As Object
    Dim cClone As New InternationalRatingRecord
    cClone.mblnValidityFlag = mblnValidityFlag
    cClone.mstrCountry = mstrCountry
    cClone.menmMailType = menmMailType
    cClone.mintWeightInOunces = mintWeightInOunces
    cClone.mintWeightInPounds = mintWeightInPounds
    Clone = cClone
  End Function

  ''' <summary>
  ''' Only an empty country counts as missing.
  ''' </summary>
  Friend Function HasCountry() As Boolean
    If mstrCountry = "" Then Return False
    Return True
  End Function
#End Region

#Region "Public Accessors"
  Public Property MailType() As USPSRatingService.MailTypes
    Get
      Return menmMailType
    End Get
    Set(ByVal Value As USPSRatingService.MailTypes)
      If Not IsNothing(Value) Then
        menmMailType = Value
      End If
    End Set
  End Property

  Public Property Country() As String
    Get
      Return mstrCountry
    End Get
    Set(ByVal Value As String)
      If Not IsNothing(Value) Then
        ' Stored trimmed and upper-cased, so "albania" becomes "ALBANIA".
        mstrCountry = Value.Trim.ToUpper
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

  ''' <summary>
  ''' Starts True. Only code inside the assembly can change it.
  ''' </summary>
  Friend Property ValidityFlag() As Boolean
    Get
      Return mblnValidityFlag
    End Get
    Set(ByVal Value As Boolean)
      If Not IsNothing(Value) Then
        mblnValidityFlag = Value
      End If
    End Set
  End Property
#End Region

End Class
