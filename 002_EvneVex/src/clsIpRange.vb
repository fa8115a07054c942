''' <summary>
''' Describes an IPv4 scan range as a prefix plus first and last host numbers, defaulting to 1
''' through 255. The constructor appends a trailing dot when it is missing, so "10.0.0" and
''' "10.0.0." yield the same prefix.
''' </summary>
Public Class clsIpRange
    Private _Prefijo As String
    Private _Desde As Long
    Private _Hasta As Long

    Public ReadOnly Property Prefijo()
        Get
            Return _Prefijo
        End Get
    End Property
    Public ReadOnly Property Desde()
        Get
            Return _Desde
        End Get
    End Property
    Public ReadOnly Property Hasta()
        Get
            Return _Hasta
        End Get
    End Property

    Public Sub New(sPrefijo As String, Optional Desde As Long = 1, Optional Hasta As Long = 255)
        _Prefijo = sPrefijo
        _Desde = Desde
        _Hasta = Hasta

        If Not _Prefijo.EndsWith(".") Then
            _Prefijo &= "."
        End If
    End Sub
End Class
