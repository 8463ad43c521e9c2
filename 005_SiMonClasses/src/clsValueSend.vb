''' <summary>
''' Einzelner Send-Wert für Widgets
''' </summary>
<Serializable>
Public Class clsValueSend

    ''' <summary>
    ''' Plain pass-through property over m_w, with no checks or conversion; d and r below follow the
    ''' same pattern.
    ''' </summary>
    Public Property w As String
        Get
            Return m_w
        End Get
        Set(value As String)
            m_w = value
        End Set
    End Property
    ''' <summary>
    ''' Because the class is marked Serializable, field-based serializers store these private
    ''' backing fields, not the public properties.
    ''' </summary>
    Private m_w As String
    Public Property d As String
        Get
            Return m_d
        End Get
        Set(value As String)
            m_d = value
        End Set
    End Property
    Private m_d As String
    Public Property r As String
        Get
            Return m_r
        End Get
        Set(value As String)
            m_r = value
        End Set
    End Property
    Private m_r As String
End Class

''' <summary>
''' Einzelner Send-Wert für Widgets - Version 4, kennt Bytes.
''' </summary>
<Serializable>
Public Class clsValueSend_v4
    Inherits clsValueSend

    ''' <summary>
    ''' Byte-array counterparts of the string properties. The setter keeps the array reference it is
    ''' given, so later changes the caller makes to that array show through here.
    ''' </summary>
    Public Property bw As Byte()
        Get
            Return bm_w
        End Get
        Set(value As Byte())
            bm_w = value
        End Set
    End Property
    ''' <summary>
    ''' Backing field for bw; like the other fields, it is what field-based serialization of the
    ''' subclass stores.
    ''' </summary>
    Private bm_w As Byte()
    Public Property bd As Byte()
        Get
            Return bm_d
        End Get
        Set(value As Byte())
            bm_d = value
        End Set
    End Property
    Private bm_d As Byte()
    Public Property br As Byte()
        Get
            Return bm_r
        End Get
        Set(value As Byte())
            bm_r = value
        End Set
    End Property
    Private bm_r As Byte()
End Class
