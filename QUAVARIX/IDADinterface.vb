''' <summary>
''' Three holder classes carry results outward through read-only interface properties, while Friend
''' properties let code in the same assembly fill them in. DADResponse pairs a CommunicationResult
''' with a payload of type T. ModePIDResponse pairs a CommunicationResult with an array of IECUData,
''' and each ECUData holds address bytes, data bytes, a mode and a PID. Nothing is validated or
''' copied: each getter returns the stored field as it is.
''' </summary>
Public Class DADResponse(Of T)
    Implements SGS.Testcom.IDADResponse(Of T)

    Private m_CommResult As SGS.Testcom.CommunicationResult
    ''' <summary>
    ''' Until DataSet is assigned, this holds T's default value: Nothing for reference types, or
    ''' zero or empty fields for value types.
    ''' </summary>
    Private m_Data As T

    Public ReadOnly Property CommResult As SGS.Testcom.CommunicationResult Implements SGS.Testcom.IDADResponse(Of T).CommResult
        Get
            Return m_CommResult
        End Get
    End Property
    Public ReadOnly Property Data As T Implements SGS.Testcom.IDADResponse(Of T).Data
        Get
            Return m_Data
        End Get
    End Property

    ''' <summary>
    ''' This and the public CommResult share one backing field, so a value set here is what
    ''' interface callers read.
    ''' </summary>
    Friend Property CommResultSet As SGS.Testcom.CommunicationResult
        Get
            Return m_CommResult
        End Get
        Set(value As SGS.Testcom.CommunicationResult)
            m_CommResult = value
        End Set
    End Property
    Friend Property DataSet As T
        Get
            Return m_Data
        End Get
        Set(value As T)
            m_Data = value
        End Set
    End Property
End Class

''' <summary>
''' The Address and Data arrays are kept by reference, so changing an array after assigning it also
''' changes what readers of this object see.
''' </summary>
Public Class ECUData
    Implements SGS.Testcom.IECUData

    Private m_Address As Byte()
    Private m_Data As Byte()
    Private m_Mode As Byte
    Private m_PID As Byte
    Public ReadOnly Property Address As Byte() Implements SGS.Testcom.IECUData.Address
        Get
            Return m_Address
        End Get
    End Property
    Public ReadOnly Property Data As Byte() Implements SGS.Testcom.IECUData.Data
        Get
            Return m_Data
        End Get
    End Property
    Public ReadOnly Property Mode As Byte Implements SGS.Testcom.IECUData.Mode
        Get
            Return m_Mode
        End Get
    End Property
    Public ReadOnly Property PID As Byte Implements SGS.Testcom.IECUData.PID
        Get
            Return m_PID
        End Get
    End Property

    Friend Property AddressSet As Byte()
        Get
            Return m_Address
        End Get
        Set(value As Byte())
            m_Address = value
        End Set
    End Property
    Friend Property DataSet As Byte()
        Get
            Return m_Data
        End Get
        Set(value As Byte())
            m_Data = value
        End Set
    End Property
    Friend Property ModeSet As Byte
        Get
            Return m_Mode
        End Get
        Set(value As Byte)
            m_Mode = value
        End Set
    End Property
    Friend Property PIDSet As Byte
        Get
            Return m_PID
        End Get
        Set(value As Byte)
            m_PID = value
        End Set
    End Property
End Class

''' <summary>
''' Data stays Nothing until DataSet is assigned, so callers cannot rely on an empty array meaning
''' no entries.
''' </summary>
Public Class ModePIDResponse
    Implements SGS.Testcom.IModePIDResponse

    Public ReadOnly Property Data As SGS.Testcom.IECUData() Implements SGS.Testcom.IModePIDResponse.Data
        Get
            Return m_Data
        End Get
    End Property

    Public ReadOnly Property CommResult As SGS.Testcom.CommunicationResult Implements SGS.Testcom.IModePIDResponse.CommResult
        Get
            Return m_CommResult
        End Get
    End Property

    Friend Property CommResultSet As SGS.Testcom.CommunicationResult
        Get
            Return m_CommResult
        End Get
        Set(value As SGS.Testcom.CommunicationResult)
            m_CommResult = value
        End Set
    End Property

    Friend Property DataSet As SGS.Testcom.IECUData()
        Get
            Return m_Data
        End Get
        Set(value As SGS.Testcom.IECUData())
            m_Data = value
        End Set
    End Property

    ''' <summary>
    ''' The backing fields come after the properties, which Visual Basic allows because member order
    ''' does not matter.
    ''' </summary>
    Private m_CommResult As SGS.Testcom.CommunicationResult
    Private m_Data As SGS.Testcom.IECUData()

End Class
