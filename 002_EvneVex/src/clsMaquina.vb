''' <summary>
''' Carries one printer record between ModImpresiones and clsIPCheck. ModImpresiones.GetDevice
''' returns it by serial, and Procesar overwrites IP, duplex, model, brand, TPC and color data with
''' fresh SNMP readings before RegisterCounters saves counters for it. Properties are typed Object
''' and convert on assignment with CLng, CStr or CBool, so an unconvertible value throws when it is
''' set.
''' </summary>
Public Class clsMaquina
    Private _ID As Long
    Private _SN As String
    Private _idArticulo As Long
    Private _idGrupoEmpresario As Long
    Private _idEmpresa As Long
    Private _idSucursal As Long
    Private _idSector As Long
    Private _IP As String
    Private _Mask As String
    Private _Gateway As String
    Private _Marca As String
    Private _Model As String
    Private _Observaciones As String
    Private _Estado As Long
    Private _TPC As Long
    Private _Colores As Long
    Private _Duplex As Boolean


    ''' <summary>
    ''' Procesar treats 0 as a serial with no stored record.
    ''' </summary>
    Public Property ID()
        Get
            Return _ID
        End Get
        Set(value)
            _ID = CLng(value)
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
    ''' <summary>
    ''' A value of 0 or less makes RegisterCounters save TPC under counter class 40 instead of
    ''' asking for the article's classes.
    ''' </summary>
    Public Property idArticulo()
        Get
            Return _idArticulo
        End Get
        Set(value)
            _idArticulo = CLng(value)
        End Set
    End Property
    ''' <summary>
    ''' Procesar compares this with ModImpresiones.GetIdGrupoEmpresario and only logs when they
    ''' differ.
    ''' </summary>
    Public Property idGrupoEmpresario()
        Get
            Return _idGrupoEmpresario
        End Get
        Set(value)
            _idGrupoEmpresario = CLng(value)
        End Set
    End Property
    Public Property idEmpresa()
        Get
            Return _idEmpresa
        End Get
        Set(value)
            _idEmpresa = CLng(value)
        End Set
    End Property
    Public Property idSucursal()
        Get
            Return _idSucursal
        End Get
        Set(value)
            _idSucursal = CLng(value)
        End Set
    End Property
    Public Property idSector()
        Get
            Return _idSector
        End Get
        Set(value)
            _idSector = CLng(value)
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
    Public Property Mask()
        Get
            Return _Mask
        End Get
        Set(value)
            _Mask = CStr(value)
        End Set
    End Property
    Public Property Gateway()
        Get
            Return _Gateway
        End Get
        Set(value)
            _Gateway = CStr(value)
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
    Public Property Observaciones()
        Get
            Return _Observaciones
        End Get
        Set(value)
            _Observaciones = CStr(value)
        End Set
    End Property
    Public Property Estado()
        Get
            Return _Estado
        End Get
        Set(value)
            _Estado = CLng(value)
        End Set
    End Property
    Public Property Marca()
        Get
            Return _Marca
        End Get
        Set(value)
            _Marca = CStr(value)
        End Set
    End Property
    ''' <summary>
    ''' Filled from the first OID that answers; 0 when none does, and then saved as the counter for
    ''' class 40 or for a single class.
    ''' </summary>
    Public Property TPC()
        Get
            Return _TPC
        End Get
        Set(value)
            _TPC = CLng(value)
        End Set
    End Property
    ''' <summary>
    ''' Taken from Val of the first answer, so a reply with no leading digits stores 0.
    ''' </summary>
    Public Property Colores()
        Get
            Return _Colores
        End Get
        Set(value)
            _Colores = CLng(value)
        End Set
    End Property
    ''' <summary>
    ''' True only when some duplex OID answered 3 or 4.
    ''' </summary>
    Public Property Duplex()
        Get
            Return _Duplex
        End Get
        Set(value)
            _Duplex = CBool(value)
        End Set
    End Property

    ''' <summary>
    ''' The group is taken from ModImpresiones.GetIdGrupoEmpresario when the instance is built. The
    ''' other ids start at 0 and the strings start empty.
    ''' </summary>
    Public Sub New(Optional lID As Long = 0, Optional sSN As String = "")
        _ID = lID
        _SN = sSN
        _idArticulo = 0
        _idGrupoEmpresario = ModImpresiones.GetIdGrupoEmpresario()
        _idEmpresa = 0
        _idSucursal = 0
        _idSector = 0
        _IP = ""
        _Mask = ""
        _Gateway = ""
        _Model = ""
        _Marca = ""
        _Observaciones = ""
        _TPC = 0
        _Colores = 0
        _Estado = 0
        _Duplex = False
    End Sub
End Class
