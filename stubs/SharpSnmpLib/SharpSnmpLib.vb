' Stand-in for Lextm.SharpSnmpLib, which NuGet does not serve here: only the members that
' EvneVex calls. SNMP v1 and v2c GetRequest / GetResponse over UDP, BER encoded.

Public Enum VersionCode
    V1 = 0
    V2 = 1
    V3 = 3
End Enum

Public Enum SnmpType
    Integer32 = &H2
    OctetString = &H4
    Null = &H5
    ObjectIdentifier = &H6
    Sequence = &H30
    IPAddress = &H40
    Counter32 = &H41
    Gauge32 = &H42
    TimeTicks = &H43
    Opaque = &H44
    Counter64 = &H46
    NoSuchObject = &H80
    NoSuchInstance = &H81
    EndOfMibView = &H82
    GetRequestPdu = &HA0
    ResponsePdu = &HA2
End Enum

Public Class SnmpException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>A value as it came in the answer: its BER type and its text.</summary>
Public Class SnmpData
    ''' <summary>
    ''' The library gives values as typed objects behind ISnmpData, such as Integer32 and Counter32.
    ''' Here every value is this one class, holding its BER tag and its decoded text.
    ''' </summary>
    Public ReadOnly TypeCode As SnmpType
    Private ReadOnly _text As String

    Public Sub New(type As SnmpType, text As String)
        TypeCode = type
        _text = text
    End Sub

    Public Overrides Function ToString() As String
        Return _text
    End Function
End Class

''' <summary>
''' ToString is not overridden here, so it gives the type name rather than the text that the
''' library's OctetString returns.
''' </summary>
Public Class OctetString
    Friend ReadOnly Bytes As Byte()

    Public Sub New(text As String)
        Bytes = System.Text.Encoding.UTF8.GetBytes(text)
    End Sub
End Class

''' <summary>
''' ToString is not overridden here, so it gives the type name rather than the dotted form that the
''' library's ObjectIdentifier returns.
''' </summary>
Public Class ObjectIdentifier
    Friend ReadOnly Arcs As UInteger()

    Public Sub New(dotted As String)
        Arcs = Array.ConvertAll(dotted.Trim(".").Split("."c), Function(s) UInteger.Parse(s))
        If Arcs.Length < 2 Then Throw New ArgumentException("OID needs at least two arcs: " & dotted)
    End Sub
End Class

Public Class Variable
    Public ReadOnly Id As ObjectIdentifier
    Public ReadOnly Data As SnmpData

    Public Sub New(id As ObjectIdentifier)
        Me.New(id, New SnmpData(SnmpType.Null, ""))
    End Sub

    Public Sub New(id As ObjectIdentifier, data As SnmpData)
        Me.Id = id
        Me.Data = data
    End Sub
End Class

''' <summary>BER encoding and decoding of the few SNMP structures used.</summary>
Friend Module Ber
    Private ReadOnly _random As New Random()

    Function Tlv(tag As Integer, content As Byte()) As Byte()
        Dim result As New List(Of Byte) From {CByte(tag)}
        If content.Length < &H80 Then
            result.Add(CByte(content.Length))
        Else
            Dim len As New List(Of Byte)
            Dim n As Integer = content.Length
            While n > 0
                len.Insert(0, CByte(n And &HFF))
                n >>= 8
            End While
            result.Add(CByte(&H80 Or len.Count))
            result.AddRange(len)
        End If
        result.AddRange(content)
        Return result.ToArray()
    End Function

    Function Concat(ParamArray parts As Byte()()) As Byte()
        Dim result As New List(Of Byte)
        For Each p In parts
            result.AddRange(p)
        Next
        Return result.ToArray()
    End Function

    Function EncodeInteger(value As Integer) As Byte()
        Dim bytes = BitConverter.GetBytes(value)
        Array.Reverse(bytes)
        Dim start = 0
        ' Leading bytes that only repeat the sign are dropped.
        While start < 3 AndAlso ((bytes(start) = 0 AndAlso bytes(start + 1) < &H80) OrElse (bytes(start) = &HFF AndAlso bytes(start + 1) >= &H80))
            start += 1
        End While
        Return Tlv(SnmpType.Integer32, bytes.Skip(start).ToArray())
    End Function

    Function EncodeOid(oid As ObjectIdentifier) As Byte()
        Dim content As New List(Of Byte) From {CByte(oid.Arcs(0) * 40 + oid.Arcs(1))}
        For i = 2 To oid.Arcs.Length - 1
            Dim arc = oid.Arcs(i)
            Dim chunk As New List(Of Byte) From {CByte(arc And &H7F)}
            arc >>= 7
            While arc > 0
                chunk.Insert(0, CByte((arc And &H7F) Or &H80))
                arc >>= 7
            End While
            content.AddRange(chunk)
        Next
        Return Tlv(SnmpType.ObjectIdentifier, content.ToArray())
    End Function

    ''' <summary>A GetRequest message for the given variables; requestId gets a fresh value.</summary>
    Function GetRequest(version As VersionCode, community As OctetString, variables As IList(Of Variable), ByRef requestId As Integer) As Byte()
        ' The library's Messenger.Get also refuses v3, but with a NotSupportedException rather
        ' than an SnmpException.
        If version = VersionCode.V3 Then Throw New SnmpException("SNMP v3 is not supported")
        requestId = _random.Next(1, Integer.MaxValue)
        Dim bindings As New List(Of Byte)
        For Each v In variables
            bindings.AddRange(Tlv(SnmpType.Sequence, Concat(EncodeOid(v.Id), Tlv(SnmpType.Null, {}))))
        Next
        Dim pdu = Tlv(SnmpType.GetRequestPdu, Concat(EncodeInteger(requestId), EncodeInteger(0), EncodeInteger(0), Tlv(SnmpType.Sequence, bindings.ToArray())))
        Return Tlv(SnmpType.Sequence, Concat(EncodeInteger(version), Tlv(SnmpType.OctetString, community.Bytes), pdu))
    End Function

    ''' <summary>Reads one TLV at pos; returns its tag and content and moves pos past it.</summary>
    Function Read(data As Byte(), ByRef pos As Integer, ByRef content As Byte()) As Integer
        Dim tag As Integer = data(pos)
        Dim len As Integer = data(pos + 1)
        pos += 2
        If len >= &H80 Then
            Dim count = len And &H7F
            len = 0
            For i = 1 To count
                len = (len << 8) Or data(pos)
                pos += 1
            Next
        End If
        If pos + len > data.Length Then Throw New SnmpException("Truncated SNMP message")
        content = New Byte(len - 1) {}
        Array.Copy(data, pos, content, 0, len)
        pos += len
        Return tag
    End Function

    Function DecodeInteger(content As Byte(), signed As Boolean) As Decimal
        Dim value As Decimal = 0
        For Each b In content
            value = value * 256 + b
        Next
        If signed AndAlso content.Length > 0 AndAlso content(0) >= &H80 Then value -= CDec(2 ^ (8 * content.Length))
        Return value
    End Function

    Function DecodeOid(content As Byte()) As String
        Dim arcs As New List(Of String) From {(content(0) \ 40).ToString(), (content(0) Mod 40).ToString()}
        Dim arc As ULong = 0
        For i = 1 To content.Length - 1
            arc = (arc << 7) Or CULng(content(i) And &H7F)
            If content(i) < &H80 Then
                arcs.Add(arc.ToString())
                arc = 0
            End If
        Next
        Return String.Join(".", arcs)
    End Function

    Function DecodeValue(tag As Integer, content As Byte()) As SnmpData
        Dim text As String
        Select Case CType(tag, SnmpType)
            Case SnmpType.Integer32
                text = DecodeInteger(content, True).ToString()
            Case SnmpType.Counter32, SnmpType.Gauge32, SnmpType.TimeTicks, SnmpType.Counter64
                text = DecodeInteger(content, False).ToString()
            Case SnmpType.ObjectIdentifier
                text = DecodeOid(content)
            Case SnmpType.IPAddress
                text = New IPAddress(content).ToString()
            Case SnmpType.Null, SnmpType.NoSuchObject, SnmpType.NoSuchInstance, SnmpType.EndOfMibView
                text = ""
            Case Else
                text = System.Text.Encoding.UTF8.GetString(content)
        End Select
        Return New SnmpData(CType(tag, SnmpType), text)
    End Function

    ''' <summary>
    ''' Decodes a GetResponse. Returns Nothing when it answers another request; throws on an
    ''' SNMP error status.
    ''' </summary>
    Function ParseResponse(data As Byte(), requestId As Integer) As IList(Of Variable)
        Dim pos = 0, message As Byte() = Nothing, part As Byte() = Nothing
        Read(data, pos, message)
        pos = 0
        Read(message, pos, part) ' version
        Read(message, pos, part) ' community
        Dim pdu As Byte() = Nothing
        If Read(message, pos, pdu) <> SnmpType.ResponsePdu Then Return Nothing
        pos = 0
        Read(pdu, pos, part)
        If DecodeInteger(part, True) <> requestId Then Return Nothing
        Read(pdu, pos, part)
        Dim status = DecodeInteger(part, True)
        Read(pdu, pos, part)
        If status <> 0 Then Throw New SnmpException("SNMP error status " & status.ToString() & " at index " & DecodeInteger(part, True).ToString())
        Dim bindings As Byte() = Nothing
        Read(pdu, pos, bindings)
        Dim result As New List(Of Variable)
        pos = 0
        While pos < bindings.Length
            Dim binding As Byte() = Nothing, oid As Byte() = Nothing, value As Byte() = Nothing
            Read(bindings, pos, binding)
            Dim bpos = 0
            Read(binding, bpos, oid)
            Dim tag = Read(binding, bpos, value)
            result.Add(New Variable(New ObjectIdentifier(DecodeOid(oid)), DecodeValue(tag, value)))
        End While
        Return result
    End Function
End Module
