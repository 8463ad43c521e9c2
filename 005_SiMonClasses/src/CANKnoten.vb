''' <summary>
''' Holds the state of one CAN node: its number, an address string, 32 byte-wide digital values and
''' 32 integer analog values, each paired with a flag array, plus send timestamps. Writers store a
''' value and raise its flag as a separate step. valueString reports only flagged entries, so a
''' value written without its flag never shows there. Index setters quietly drop indexes outside the
''' array range, while most getters index the arrays directly.
''' </summary>
Public Class CANKnoten
    Private _Knoten As Byte
    Public Property Knoten() As Byte
        Get
            Return _Knoten
        End Get
        Set(ByVal value As Byte)
            _Knoten = value
        End Set
    End Property

    Private _ipadresse As String
    Public Property ipadresse() As String
        Get
            Return _ipadresse
        End Get
        Set(ByVal value As String)
            _ipadresse = value
        End Set
    End Property

    Private _digital(31) As Byte
    Private _digitalSet(31) As Boolean
    ''' <summary>
    ''' This is the default property, so node(5) = 1 writes digital slot 5. A write with an index
    ''' below 0 or above 31 is ignored. A read needs an index from 0 to 31 because the getter has no
    ''' range check.
    ''' </summary>
    Default Public Property digital(ByVal _orderNR As Integer) As Byte
        Get
            Return _digital(_orderNR)
        End Get
        Set(ByVal value As Byte)
            If _orderNR >= 0 And _orderNR <= 31 Then
                _digital(_orderNR) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Marks a digital slot for valueString. Writing the value through digital does not set this
    ''' flag.
    ''' </summary>
    Public Property digitalSet(ByVal _orderNR As Integer) As Boolean
        Get
            Return _digitalSet(_orderNR)
        End Get
        Set(ByVal value As Boolean)
            If Not _orderNR < 0 AndAlso Not _orderNR > 31 Then
                _digitalSet(_orderNR) = value
            End If
        End Set
    End Property


    Private _analog(31) As Integer
    Private _analogSet(31) As Boolean
    Public Property analog(ByVal _orderNR As Integer) As Integer
        Get
            Return _analog(_orderNR)
        End Get
        Set(ByVal value As Integer)
            If Not _orderNR < 0 AndAlso Not _orderNR > 31 Then
                _analog(_orderNR) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other indexed getters, this one returns False for an out-of-range index and does
    ''' not touch the array.
    ''' </summary>
    Public Property analogSet(ByVal _orderNR As Integer) As Boolean
        Get
            If _orderNR >= 0 AndAlso Not _orderNR > 31 Then
                Return _analogSet(_orderNR)
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If _orderNR < 0 OrElse _orderNR > 31 Then
            Else
                _analogSet(_orderNR) = value
            End If
        End Set
    End Property

    Private _lastDigitalSent As Date
    Public Property lastDigitalSent() As Date
        Get
            Return _lastDigitalSent
        End Get
        Set(ByVal value As Date)
            _lastDigitalSent = value
        End Set
    End Property

    Private _lastDigitalSent2 As Date
    Public Property lastDigitalSent2() As Date
        Get
            Return _lastDigitalSent2
        End Get
        Set(ByVal value As Date)
            _lastDigitalSent2 = value
        End Set
    End Property

    ''' <summary>
    ''' The array has indexes 0 to 8, but the setter accepts only block numbers 1 to 8, so slot 0 is
    ''' never written here.
    ''' </summary>
    Private _lastBlockSent(8) As Date
    Public Property lastBlockSent(ByVal _BlockNR As Integer) As Date
        Get
            Return _lastBlockSent(_BlockNR)
        End Get
        Set(ByVal value As Date)
            If Not _BlockNR < 1 AndAlso Not _BlockNR > 8 Then
                _lastBlockSent(_BlockNR) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds a text report of the node number and each flagged value, numbered from 1. With Knoten
    ''' 3 and only analog slot 0 flagged, holding 250, the result is "Knoten:3" then "analog 1:250",
    ''' each followed by a newline. All analog lines come before the digital lines.
    ''' </summary>
    Public ReadOnly Property valueString() As String
        Get
            Dim tmpString As String = "Knoten:" & _Knoten.ToString & vbNewLine

            For ii = 0 To 31
                If _analogSet(ii) Then
                    tmpString &= "analog " & (ii + 1).ToString & ":" & _analog(ii).ToString & vbNewLine
                End If
            Next

            For ii = 0 To 31
                If _digitalSet(ii) Then
                    tmpString &= "digital " & (ii + 1).ToString & ":" & digital(ii).ToString & vbNewLine
                End If
            Next

            Return tmpString
        End Get
    End Property

    ''' <summary>
    ''' Clears every flag and starts both digital send times and block slots 1 to 4 at one fixed
    ''' timestamp.
    ''' </summary>
    Public Sub New()
        Try
            For ii As Integer = 0 To 31
                _analogSet(ii) = False
                _digitalSet(ii) = False
            Next
            _lastDigitalSent = New Date(2016, 1, 1, 0, 0, 0)
            _lastDigitalSent2 = New Date(2016, 1, 1, 0, 0, 0)
            For ii As Integer = 1 To 4
                _lastBlockSent(ii) = New Date(2016, 1, 1, 0, 0, 0)
            Next
        Catch ex As Exception
        End Try
    End Sub

End Class
