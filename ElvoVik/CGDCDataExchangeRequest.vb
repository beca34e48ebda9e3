' Holds one acyclic request for the GDC communication layer: message type, object number, sub
' number, control byte and payload bytes. It is built either from separate values or from a HART
' data exchange request whose hex communication data packs the same fields. Both constructors
' leave the object read-only.
Imports SYSALIXCommDrv.CGDCComm

Public Class CGDCDataExchangeRequest
    Dim m_Control As Integer
    Dim m_MessageType As TAcyclicRequestType

    Dim m_NoOfBytes As Integer
    Dim m_SubNo As Integer
    Dim m_ObjectNo As Integer
    Dim m_CommunicationData As Byte()

    Public Sub New(ByVal a_MessageType As TAcyclicRequestType, ByVal a_ObjectNo As Integer, ByVal a_SubNo As Integer, ByVal a_controlByte As Integer, ByVal a_NoOfBytes As Integer, ByVal a_CommunicationData As String)
        m_MessageType = a_MessageType
        m_ObjectNo = a_ObjectNo
        m_SubNo = a_SubNo
        m_Control = a_controlByte
        m_NoOfBytes = a_NoOfBytes
        ' The byte count only decides whether the hex string is parsed at all; with 0 the string
        ' is ignored and the payload is empty.
        If a_NoOfBytes = 0 Then
            m_CommunicationData = New Byte() {}
        Else
            m_CommunicationData = HexStringToByteArray(a_CommunicationData)
        End If

    End Sub
    Public Sub New(ByVal a_HARTGDCTelegram As CHARTDataExchangeRequest)
        'Assume 80 means read
        Select Case a_HARTGDCTelegram.CommandNo
            Case 128
                m_MessageType = TAcyclicRequestType.STANDARD_REQUEST
            Case 129
                m_MessageType = TAcyclicRequestType.BROADCAST
        End Select

        ' The hex header has a fixed width: 4 digits for the object, 2 digits each for sub number,
        ' control byte and count, then the payload. The &H prefix makes the string conversion
        ' parse hex, so "1A2B030402..." gives ObjectNo 6699, SubNo 3, ControlByte 4 and a count of
        ' 2.
        m_ObjectNo = CType("&H0000" & a_HARTGDCTelegram.CommunicationData.Substring(0, 4), Integer)
        m_SubNo = CType("&H000000" & a_HARTGDCTelegram.CommunicationData.Substring(4, 2), Integer)
        m_Control = CType("&H000000" & a_HARTGDCTelegram.CommunicationData.Substring(6, 2), Integer)
        m_NoOfBytes = CType("&H000000" & a_HARTGDCTelegram.CommunicationData.Substring(8, 2), Integer)
        If m_NoOfBytes = 0 Then
            m_CommunicationData = New Byte() {}
        Else
            ' Everything from hex digit 10 onward is payload, whatever count the header gives.
            m_CommunicationData = HexStringToByteArray(a_HARTGDCTelegram.CommunicationData.Substring(10, (a_HARTGDCTelegram.CommunicationData.Length - 10)))
        End If
    End Sub
    Public ReadOnly Property ControlByte() As Integer
        Get
            Return m_Control
        End Get

    End Property
    Public ReadOnly Property MessageType() As TAcyclicRequestType
        Get
            Return m_MessageType
        End Get
    End Property

    Public ReadOnly Property SubNo() As Integer
        Get
            Return m_SubNo
        End Get

    End Property
    Public ReadOnly Property NoOfBytes() As Integer
        Get
            ' Reports the length of the parsed payload, not the count that was passed in or read
            ' from the header.
            If Not m_CommunicationData Is Nothing Then
                Return m_CommunicationData.Length
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property ObjectNo() As Integer
        Get
            Return m_ObjectNo
        End Get
    End Property
    ''' <summary>
    ''' The communication data is sent back as it was send. Any data that was send to a device
    ''' will be sended back by the device. Transparency is the main mode.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CommunicationData() As Byte()
        Get
            Return m_CommunicationData
        End Get
    End Property

 
End Class
