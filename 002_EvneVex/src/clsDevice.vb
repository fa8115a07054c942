''' <summary>
''' Holds two plain data records: clsCounter, one counter reading tied to a serial number, counter
''' class and IP, and clsDevice, a snapshot of a device found on the network. Neither class calls
''' other code. Properties are typed Object, and most setters convert with CLng, CStr or CBool, so a
''' value that can't be converted throws InvalidCastException when it is assigned rather than later.
''' </summary>
Public Class clsCounter
    ''' <summary>
    ''' Read from My.Settings each time an instance is built, so a changed setting affects only
    ''' counters created afterwards.
    ''' </summary>
    Private _idGrupoEmpresario As Long = My.Settings.idGrupoEmpresario
    Private _idEmpresa As Long = 0
    ''' <summary>
    ''' "(desconocido)" stays as a placeholder until a serial is assigned.
    ''' </summary>
    Private _SN As String = "(desconocido)"
    ''' <summary>
    ''' -1 in the class and counter fields marks a value that has not been set; the parameterless
    ''' constructor leaves them that way.
    ''' </summary>
    Private _idClaseContador As Long = -1
    Private _Counter As Long = -1
    Private _IP As String = "(desconocido)"

    Public Property idGrupoEmpresario()
        Get
            Return _idGrupoEmpresario
        End Get
        Set(value)
            _idGrupoEmpresario = CLng(value)
        End Set
    End Property
    Public Property IdEmpresa()
        Get
            Return _idEmpresa
        End Get
        Set(value)
            _idEmpresa = CLng(value)
        End Set
    End Property
    Public Property SN()
        Get
            Return _SN
        End Get
        Set(value)
            _SN = CStr(value)
        End Set
    End Property
    Public Property IdClaseContador()
        Get
            Return _idClaseContador
        End Get
        Set(value)
            _idClaseContador = CLng(value)
        End Set
    End Property
    ''' <summary>
    ''' CLng rounds a fractional value to the nearest even integer, so 2.5 is stored as 2 and 3.5 as
    ''' 4.
    ''' </summary>
    Public Property Counter()
        Get
            Return _Counter
        End Get
        Set(value)
            _Counter = CLng(value)
        End Set
    End Property
    Public Property IP()
        Get
            Return _IP
        End Get
        Set(value)
            _IP = CStr(value)
        End Set
    End Property

    Sub New()
    End Sub

    ''' <summary>
    ''' Sets only the serial, class, counter and IP; the group still comes from settings and
    ''' IdEmpresa stays 0.
    ''' </summary>
    Sub New(sSN As String, lIdClaseContador As Long, lCounter As Long, sIP As String)
        _SN = sSN
        _idClaseContador = lIdClaseContador
        _Counter = lCounter
        _IP = sIP
    End Sub
End Class

''' <summary>
''' Snapshot of a device as seen on the network.
''' </summary>
Public Class clsDevice
    Private _SN As String
    Private _IP As String
    Private _Model As String
    Private _Proveedor As String
    Private _IdEstado As Long
    Private _Accesible As Boolean
    Private _TPC As Long
    Private _idTrabajo As Long
    Private _Posicion As Long
    Private _Observaciones As String

    Public Property SN()
        Get
            Return _SN
        End Get
        Set(value)
            _SN = CStr(value)
        End Set
    End Property
    Public Property IP()
        Get
            Return _IP
        End Get
        Set(value)
            _IP = CStr(value)
        End Set
    End Property
    Public Property Model()
        Get
            Return _Model
        End Get
        Set(value)
            _Model = CStr(value)
        End Set
    End Property
    Public Property Proveedor()
        Get
            Return _Proveedor
        End Get
        Set(value)
            _Proveedor = CStr(value)
        End Set
    End Property
    Public Property Accesible()
        Get
            Return _Accesible
        End Get
        Set(value)
            _Accesible = CBool(value)
        End Set
    End Property
    Public Property IdEstado()
        Get
            Return _IdEstado
        End Get
        Set(value)
            _IdEstado = value
        End Set
    End Property
    Public Property TPC()
        Get
            Return _TPC
        End Get
        Set(value)
            _TPC = CLng(value)
        End Set
    End Property
    Public Property Observaciones()
        Get
            Return _Observaciones
        End Get
        Set(value)
            _Observaciones = CStr(value)
        End Set
    End Property

    ''' <summary>
    ''' Optional arguments default to empty strings, so New() gives a device with blank SN, IP and
    ''' model, IdEstado 2, not accessible and TPC 0.
    ''' </summary>
    Sub New(Optional sSN As String = "", Optional sIP As String = "", Optional sModel As String = "")
        _IP = sIP
        _Model = sModel
        _SN = sSN
        _Proveedor = ""
        _IdEstado = 2
        _Accesible = False
        _TPC = 0
        _Observaciones = ""
    End Sub

End Class
