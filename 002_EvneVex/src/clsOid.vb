''' <summary>
''' Describes one SNMP object identifier with an id, a description, a multiplier and a tipoOid
''' category. clsIPCheck asks ModImpresiones for the OIDs of one category and queries each OID
''' string, and RegisterCounters multiplies readings by Factor.
''' </summary>
Public Class clsOid
    Private _ID As Long
    Private _OID As String
    Private _Descripcion As String
    Private _Factor As Long
    Enum tipoOid
        toGenerico
        toNroDeSerie
        toModelo
        toDuplex
        toTPC
        toColores
        toMarca
    End Enum
    Private _Tipo As tipoOid

    Public ReadOnly Property ID()
        Get
            Return _ID
        End Get
    End Property

    Public ReadOnly Property OID()
        Get
            Return _OID
        End Get
    End Property

    Public Property Factor()
        Get
            Return _Factor
        End Get
        Set(value)
            _Factor = CLng(value)
        End Set
    End Property
    Public Property Tipo()
        Get
            Return _Tipo
        End Get
        Set(value)
            ' CInt converts to an Integer before the value is stored as a tipoOid, so a number
            ' outside the enum is stored unchanged.
            _Tipo = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' Factor defaults to 1, so a reading is counted as it arrives unless a weight is given.
    ''' </summary>
    Public Sub New(Optional lID As Long = 0, Optional sOID As String = "", Optional sDescripcion As String = "", Optional lFactor As Long = 1, Optional eTipo As tipoOid = tipoOid.toGenerico)
        _ID = lID
        _OID = sOID
        _Descripcion = sDescripcion
        _Factor = lFactor
        _Tipo = eTipo
    End Sub

End Class
