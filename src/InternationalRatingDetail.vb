' Exposes one service option from an international rating reply as read-only values, which the
' client fills from a Service node. Both Decimal fields stay zero when that node has no Postage or
' MaxWeight.
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class InternationalRatingDetail

    Friend PostageValue As Decimal = 0
    Friend ServiceDescriptionText As String = ""
    Friend ServiceCommitmentsText As String = ""
    Friend MaxDimensionsText As String = ""
    Friend MaxWeightValue As Decimal = 0

    Public ReadOnly Property MaxWeight() As String
        Get
            ' CStr formats with the current culture, so the decimal separator can differ by
            ' machine even though the value was parsed invariantly.
            Return CStr(MaxWeightValue)
        End Get
    End Property

    Public ReadOnly Property MaxDimensions() As String
        Get
            Return MaxDimensionsText
        End Get
    End Property

    Public ReadOnly Property ServiceCommitments() As String
        Get
            Return ServiceCommitmentsText
        End Get
    End Property

    Public ReadOnly Property ServiceDescription() As String
        Get
            Return ServiceDescriptionText
        End Get
    End Property

    ''' <summary>
    ''' Returns Double, converted implicitly from the Decimal field.
    ''' </summary>
    Public ReadOnly Property Postage() As Double
        Get
            Return PostageValue
        End Get
    End Property

End Class
