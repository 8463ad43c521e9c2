' Converts between raw Modbus register words and the typed values of a clsDataKonfig, and writes
' changed values into the host cache. BytesToValue turns a run of 16-bit registers into a Boolean,
' integer, floating-point or ASCII value. DKValueToBytes does the reverse for a DK's last value,
' scaled by a factor. WriteValue2DB scales an incoming value and hands it to the cache's database
' writer. Two format settings steer both conversions in matching ways: one swaps the two bytes
' inside each register, the other reverses the order of whole registers; errors are logged, not
' rethrown, so callers get a default or partial result instead of an exception.
Imports SiMon_Classes
Imports System.Threading
Imports System.BitConverter

''' <summary>
''' Host module registered under IO_NModbusConverter; it declares no fields of its own, so its
''' conversion methods can be called in any order.
''' </summary>
Public Class IO_NModbus_ConverterModule : Inherits SiMonModuleBase
    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.IO_NModbusConverter
    Public Overrides Property SystemName As String = "[ModbusConverter]"

    Public Sub New(cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)
    End Sub

    ''' <summary>
    ''' Runs on the thread pool from LoadModuleAsync; with no body, loading does no work.
    ''' </summary>
    Private Sub CopiedLoad()

    End Sub

    ''' <summary>
    ''' Runs on the thread pool from UnloadModuleAsync; with no body, unloading does no work.
    ''' </summary>
    Private Sub CopiedUnLoad()

    End Sub
    ''' <summary>
    ''' Constructs the Data in a byte array of the register values and convert the data into the correct datatype settings
    ''' </summary>
    ''' <param name="Values">Register Values</param>
    ''' <param name="regdataformat">Regdataformat</param>
    ''' <param name="crossregdataformat">Change the order of register values, which are used for Int32(8), Int64 (16) and Single and Double (4). Check the device specs, IntelFormat is most used</param>
    Function BytesToValue(Values As UShort(), regdataformat As ModbusDataFormat, crossregdataformat As ModbusDataFormat, datatype As ModbusDataType, NumberOfWords As Integer, Optional startbyte As Integer = 0) As Object
        ' Result stays Nothing whenever a step throws, for example when Values holds fewer than
        ' startbyte + NumberOfWords entries, or when the buffer is too short for the type (UInt32
        ' needs two words, Int64 and Float64 four); the caller then gets Nothing rather than an
        ' exception.
        Dim result As Object = Nothing
        Dim resultbyte() As Byte = {}
        ' Buffer of exactly two bytes per requested word; NumberOfWords 0 gives an empty buffer,
        ' on which every numeric conversion fails.
        Dim neubyte(2 * NumberOfWords - 1) As Byte
        Try
            '"Schiebe die Registerwerte rum damit das passt -> z.B. für den INPUT "
            If crossregdataformat = ModbusDataFormat.littleendian Then Values = Enumerable.Reverse(Values).ToArray()
            For i = 0 To NumberOfWords - 1
                ' Each register is split in the host's byte order, and the condition below swaps
                ' the pair only when the wanted order differs from the host's. Example on a
                ' little-endian host: registers 0x1122 and 0x3344 with bigendian give the buffer
                ' 11 22 33 44, which UInt32 reads as 0x44332211; with littleendian the buffer is
                ' 22 11 44 33 and reads 0x33441122.
                resultbyte = BitConverter.GetBytes(Values(startbyte + i))
                '"Sometimes the registers are bundled in wrong order. Change wordwise"
                If (regdataformat = ModbusDataFormat.littleendian And Not BitConverter.IsLittleEndian) Or (regdataformat = ModbusDataFormat.bigendian And BitConverter.IsLittleEndian) Then Array.Reverse(resultbyte)
                resultbyte.CopyTo(neubyte, i * 2)
            Next
            startbyte += NumberOfWords
            ' Every conversion reads from offset 0 of the assembled buffer, so surplus words
            ' beyond a type's width are ignored, except by ASCII, which decodes all of them.
            Select Case datatype
                Case ModbusDataType.Bool
                    ' Any nonzero first word, such as 0x0001 or 0xFFFF, counts as True.
                    result = BitConverter.ToInt16(neubyte, 0) <> 0
                Case ModbusDataType.UInt16
                    result = BitConverter.ToUInt16(neubyte, 0)
                Case ModbusDataType.int16
                    result = BitConverter.ToInt16(neubyte, 0)
                Case ModbusDataType.UInt32
                    result = BitConverter.ToUInt32(neubyte, 0)
                Case ModbusDataType.int32
                    result = BitConverter.ToInt32(neubyte, 0)
                Case ModbusDataType.float
                    ' On a little-endian host, registers 0x3F80 and 0x0000 decode to 1.0 only when
                    ' both format settings are littleendian, because the register reversal puts
                    ' 0x3F80 in the high half.
                    result = BitConverter.ToSingle(neubyte, 0)

                Case ModbusDataType.ASCII
                    Dim enc As New System.Text.ASCIIEncoding()
                    ' Every byte becomes a character, so zero padding in the last register shows
                    ' up as a NUL character, and bytes above 127 decode to '?'.
                    result = enc.GetString(neubyte)
                Case ModbusDataType.int64
                    result = BitConverter.ToInt64(neubyte, 0)
                Case ModbusDataType.UInt64
                    result = BitConverter.ToUInt64(neubyte, 0)
                Case ModbusDataType.Float64
                    result = BitConverter.ToDouble(neubyte, 0)
                Case Else
                    ' An unlisted type yields an empty string, which differs from the Nothing
                    ' returned after a failed conversion.
                    result = ""
            End Select

        Catch ex As Exception
            LogError(ex)
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Format and convert the IO_Signal value to a Register Value
    ''' </summary>
    ''' <param name="regdataformat">Regdataformat</param>
    ''' <param name="crossregdataformat">Change the order of register values, which are used for Int32(8), Int64 (16) and Single and Double (4). Check the device specs, IntelFormat is most used</param>
    Function DKValueToBytes(ByRef DK As clsDataKonfig, regdataformat As ModbusDataFormat, crossregdataformat As ModbusDataFormat, datatype As ModbusDataType, Faktor As Double, IsMaster As Boolean) As UShort()
        ' Starts as one zero register, the size used by Bool, UInt16 and int16; the wider types
        ' resize it before converting, so if their conversion throws, the caller still gets a
        ' zero-filled array of the right length.
        Dim result_Convert() As UShort = Array.CreateInstance(GetType(UShort), 1)
        ' A single zero byte is the fallback when no branch assigns resultByte, for example Bool
        ' or UInt16 with a text valuetyp; it is padded to one zero register.
        Dim resultByte() As Byte = Array.CreateInstance(GetType(Byte), 1)
        Dim ModbusDebugInfoString As String = ""

        Try
            ' The stored value is multiplied by Faktor before conversion; Convert rounds the
            ' double to the nearest integer, halves to even, and throws OverflowException when it
            ' does not fit. Example: numeric 12.34 with Faktor 100 gives 1234 and register 0x04D2,
            ' while numeric -1 into UInt16 throws and leaves the single zero register.
            Select Case datatype
                Case ModbusDataType.Bool
                    If DK.valuetyp = clsDataKonfig.DataKonfigTyp._Bool Then
                        ' Any nonzero value becomes all one-bits, so the register carries 0xFFFF
                        ' rather than 1, and Faktor is not applied here.
                        If DK.lastvaluebool <> 0 Then resultByte = BitConverter.GetBytes(-1) Else resultByte = BitConverter.GetBytes(0)
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluebool.ToString
                    ElseIf DK.valuetyp = clsDataKonfig.DataKonfigTyp._Integer Then
                        If DK.lastvalueint <> 0 Then resultByte = BitConverter.GetBytes(-1) Else resultByte = BitConverter.GetBytes(0)
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvalueint.ToString
                    End If


                Case ModbusDataType.UInt16
                    If DK.valuetyp = clsDataKonfig.DataKonfigTyp._Bool Then
                        ' Only bool, int and numeric value types are handled for UInt16; any other
                        ' type leaves the zero fallback.
                        resultByte = BitConverter.GetBytes(Convert.ToUInt16(DK.lastvaluebool * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluebool.ToString
                    ElseIf DK.valuetyp = clsDataKonfig.DataKonfigTyp._Integer Then
                        resultByte = BitConverter.GetBytes(Convert.ToUInt16(DK.lastvalueint * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvalueint.ToString
                    ElseIf DK.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric Then
                        resultByte = BitConverter.GetBytes(Convert.ToUInt16(DK.lastvaluenumeric * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluenumeric.ToString
                    End If
                Case ModbusDataType.int16
                    If DK.valuetyp = clsDataKonfig.DataKonfigTyp._Bool Then
                        resultByte = BitConverter.GetBytes(Convert.ToInt16(DK.lastvaluebool * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluebool.ToString
                    ElseIf DK.valuetyp = clsDataKonfig.DataKonfigTyp._Integer Then
                        resultByte = BitConverter.GetBytes(Convert.ToInt16(DK.lastvalueint * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvalueint.ToString
                    Else
                        ' Unlike UInt16, this branch and those of the wider types read
                        ' lastvaluenumeric for every valuetyp other than bool and int,
                        ' text included.
                        resultByte = BitConverter.GetBytes(Convert.ToInt16(DK.lastvaluenumeric * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluenumeric.ToString
                    End If

                Case ModbusDataType.UInt32
                    result_Convert = Array.CreateInstance(GetType(UShort), 2)
                    If DK.valuetyp = clsDataKonfig.DataKonfigTyp._Bool Then
                        resultByte = BitConverter.GetBytes(Convert.ToUInt32(DK.lastvaluebool * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluebool.ToString
                    ElseIf DK.valuetyp = clsDataKonfig.DataKonfigTyp._Integer Then
                        resultByte = BitConverter.GetBytes(Convert.ToUInt32(DK.lastvalueint * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvalueint.ToString
                    Else
                        resultByte = BitConverter.GetBytes(Convert.ToUInt32(DK.lastvaluenumeric * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluenumeric.ToString
                    End If

                Case ModbusDataType.int32
                    result_Convert = Array.CreateInstance(GetType(UShort), 2)
                    If DK.valuetyp = clsDataKonfig.DataKonfigTyp._Bool Then
                        resultByte = BitConverter.GetBytes(Convert.ToInt32(DK.lastvaluebool * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluebool.ToString
                    ElseIf DK.valuetyp = clsDataKonfig.DataKonfigTyp._Integer Then
                        resultByte = BitConverter.GetBytes(Convert.ToInt32(DK.lastvalueint * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvalueint.ToString
                    Else
                        resultByte = BitConverter.GetBytes(Convert.ToInt32(DK.lastvaluenumeric * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluenumeric.ToString
                    End If

                Case ModbusDataType.int64
                    result_Convert = Array.CreateInstance(GetType(UShort), 4)
                    If DK.valuetyp = clsDataKonfig.DataKonfigTyp._Bool Then
                        resultByte = BitConverter.GetBytes(Convert.ToInt64(DK.lastvaluebool * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluebool.ToString
                    ElseIf DK.valuetyp = clsDataKonfig.DataKonfigTyp._Integer Then
                        resultByte = BitConverter.GetBytes(Convert.ToInt64(DK.lastvalueint * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvalueint.ToString
                    Else
                        resultByte = BitConverter.GetBytes(Convert.ToInt64(DK.lastvaluenumeric * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluenumeric.ToString
                    End If

                Case ModbusDataType.UInt64
                    result_Convert = Array.CreateInstance(GetType(UShort), 4)
                    If DK.valuetyp = clsDataKonfig.DataKonfigTyp._Bool Then
                        resultByte = BitConverter.GetBytes(Convert.ToUInt64(DK.lastvaluebool * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluebool.ToString
                    ElseIf DK.valuetyp = clsDataKonfig.DataKonfigTyp._Integer Then
                        resultByte = BitConverter.GetBytes(Convert.ToUInt64(DK.lastvalueint * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvalueint.ToString
                    Else
                        resultByte = BitConverter.GetBytes(Convert.ToUInt64(DK.lastvaluenumeric * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluenumeric.ToString
                    End If

                Case ModbusDataType.float
                    result_Convert = Array.CreateInstance(GetType(UShort), 2)
                    If DK.valuetyp = clsDataKonfig.DataKonfigTyp._Bool Then
                        resultByte = BitConverter.GetBytes(Convert.ToSingle(DK.lastvaluebool * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluebool.ToString
                    ElseIf DK.valuetyp = clsDataKonfig.DataKonfigTyp._Integer Then
                        resultByte = BitConverter.GetBytes(Convert.ToSingle(DK.lastvalueint * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvalueint.ToString
                    Else
                        resultByte = BitConverter.GetBytes(Convert.ToSingle(DK.lastvaluenumeric * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluenumeric.ToString
                    End If

                Case ModbusDataType.Float64
                    result_Convert = Array.CreateInstance(GetType(UShort), 4)
                    If DK.valuetyp = clsDataKonfig.DataKonfigTyp._Bool Then
                        resultByte = BitConverter.GetBytes(Convert.ToDouble(DK.lastvaluebool * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluebool.ToString
                    ElseIf DK.valuetyp = clsDataKonfig.DataKonfigTyp._Integer Then
                        resultByte = BitConverter.GetBytes(Convert.ToDouble(DK.lastvalueint * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvalueint.ToString
                    Else
                        resultByte = BitConverter.GetBytes(Convert.ToDouble(DK.lastvaluenumeric * Faktor))
                        If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluenumeric.ToString
                    End If

                Case ModbusDataType.ASCII
                    '(2 chars into one register)
                    result_Convert = Array.CreateInstance(GetType(UShort), DK.lastvaluetext.Length \ 2 + DK.lastvaluetext.Length Mod 2)
                    ' The string passes through its UTF-16 bytes and is re-encoded as ASCII, one
                    ' byte per character, and characters outside ASCII become '?'.
                    resultByte = System.Text.Encoding.Convert(System.Text.Encoding.Unicode, System.Text.Encoding.ASCII, System.Text.Encoding.Unicode.GetBytes(DK.lastvaluetext))
                    If HostSettings.DebugModBus Then ModbusDebugInfoString = DK.lastvaluetext.ToString
                Case Else
                    ' An unlisted type returns Nothing to the caller, after the Catch below logs
                    ' the error raised when the later loop reaches it.
                    result_Convert = Nothing
            End Select
            ' IsMaster only picks the log prefix; the conversion is the same for both roles.
            If IsMaster Then
                If HostSettings.DebugModBus Then LogInfo($"[Modbus master] write to IO {DK.sName}, value: {ModbusDebugInfoString}")

            Else
                If HostSettings.DebugModBus Then LogInfo($"[Modbus slave] is requested {DK.sName}, value: {ModbusDebugInfoString}")
            End If


            'Sometimes the registers are bundled in wrong order. Change wordwise.
            Dim neubyte((resultByte.Length \ 2 + resultByte.Length Mod 2) * 2 - 1) As Byte
            ' resultByte fills the buffer from byte 0, and the buffer is rounded up to whole
            ' words, so three ASCII bytes get a four-byte buffer whose last byte stays zero.
            resultByte.CopyTo(neubyte, 0)
            ' As in BytesToValue, the bytes are swapped inside each word. For example, UInt32
            ' 0x11223344 with bigendian on a little-endian host becomes the words 0x4433 and
            ' 0x2211 before the cross swap.
            If (regdataformat = ModbusDataFormat.littleendian And Not BitConverter.IsLittleEndian) Or (regdataformat = ModbusDataFormat.bigendian And BitConverter.IsLittleEndian) Then
                ' Each step swaps a complete pair, and because the buffer length is even, no byte
                ' is left unswapped.
                For i = 0 To neubyte.Length - 2 Step 2
                    Array.Reverse(neubyte, i, 2)
                Next
            End If
            ' Min caps the output at the register count sized above and drops surplus bytes.
            ' Digital produces the four bytes of Integer -1 or 0, so it yields one register of
            ' 0xFFFF or 0. An odd byte count is padded with a zero byte to a whole word.
            For i = 0 To Math.Min(neubyte.Length \ 2 - 1, result_Convert.Length - 1)
                result_Convert(i) = BitConverter.ToUInt16(neubyte, i * 2)
            Next
            ' Whole registers are reversed last, matching the reversal BytesToValue applies before
            ' decoding; with littleendian here, the UInt32 example above goes out as 0x2211
            ' followed by 0x4433.
            If crossregdataformat = ModbusDataFormat.littleendian Then Array.Reverse(result_Convert)

        Catch ex As Exception
            LogError(ex)
        End Try

        ' The array length follows the data type, not any register count of the device.
        Return result_Convert
    End Function
    ''' <summary>
    ''' Passt die neuen Werte an den Datenkonfigtyp an und schreibt sie in die DB.Cache
    ''' </summary>
    Public Sub WriteValue2DB(ByRef DK As clsDataKonfig, ByRef _newValue As Object, Faktor As Double)

        Try
            ' Values go through the cache's xNetDB writer; each call passes the new value in the
            ' slot matching its type, with zero or an empty string in the other slots, and stamps
            ' it with local time.
            Dim DBC As clsCache = HostCacheInstance
            Dim NewIntValue As Integer
            Dim NewBoolValue As Integer
            Dim NewNumericValue As Double
            ' Value types outside the four cases below are ignored, with no write and no log.
            Select Case DK.valuetyp
                ' The raw value is scaled first and only the product is rounded when assigned to
                ' the Integer.
                Case clsDataKonfig.DataKonfigTyp._Integer
                    ' The raw value is scaled as it is, and only the product is rounded on
                    ' assignment, with halves going to even. For example, raw 2.6 with Faktor 0.5
                    ' gives 1.3, which becomes 1.
                    NewIntValue = CType(_newValue, Double) * Faktor
                    ' A write happens only when the scaled value differs from the cached last
                    ' value, so repeated identical readings cause no write.
                    If DK.lastvalueint <> NewIntValue Then
                        DBC.xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, CInt(DK.valuetyp), DateTime.Now, NewIntValue, 0, 0, "", False, False, Nothing, DateTime.MinValue)
                        If HostSettings.DebugModBus Then LogInfo($"[Modbus master] Writing to DB: {DK.sName} : {NewIntValue}")
                    End If
                    NewIntValue = 0
                Case clsDataKonfig.DataKonfigTyp._Bool
                    ' Faktor is not applied to bools, and any nonzero input, including a Boolean
                    ' True that CType turns into -1, is stored as 1; NewBoolValue starts at 0 on
                    ' each call, so zero input stores 0.
                    If CType(_newValue, Integer) <> 0 Then
                        NewBoolValue = 1
                    End If
                    If DK.lastvaluebool <> NewBoolValue Then
                        DBC.xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, CInt(DK.valuetyp), DateTime.Now, 0, NewBoolValue, 0, "", False, False, Nothing, DateTime.MinValue)
                        If HostSettings.DebugModBus Then LogInfo($"[Modbus master] Writing to DB: {DK.sName} : {NewBoolValue}")
                    End If
                    NewBoolValue = 0
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    ' Numeric values are scaled like integers, raw 235 with Faktor 0.1 giving
                    ' 23.5, but they are written on every call without comparing to the last
                    ' value.
                    NewNumericValue = CType(_newValue, Double) * Faktor
                    DBC.xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, CInt(DK.valuetyp), DateTime.Now, 0, 0, NewNumericValue, "", False, False, Nothing, DateTime.MinValue)
                    If HostSettings.DebugModBus Then LogInfo($"[Modbus master] Writing to DB: {DK.sName} :{NewNumericValue}")
                    NewNumericValue = 0.0
                Case clsDataKonfig.DataKonfigTyp._String
                    ' Text is compared and written unscaled; a value that cannot be converted to
                    ' String raises an error that is logged, and nothing is written.
                    If DK.lastvaluetext <> CType(_newValue, String) Then
                        DBC.xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, CInt(DK.valuetyp), DateTime.Now, 0, 0, 0, CStr(_newValue), False, False, Nothing, DateTime.MinValue)
                        If HostSettings.DebugModBus Then LogInfo($"[Modbus master] Writing to DB:{DK.sName} : {_newValue}")
                    End If
            End Select
        Catch ex As Exception
            ' A failed cast or a failing write is logged and the Sub returns normally.
            LogError(ex)
        End Try

    End Sub
    Private Sub LogInfo(info As String)
        ' Both helpers forward to the host log wrapper, passing the same False flag for every
        ' message from this module.
        modLogWrapperHost.LogInfoAndPush(info, False)
    End Sub
    Private Sub LogError(ex As Exception)
        modLogWrapperHost.LogErrorAndPush(ex, False)
    End Sub

    ''' <summary>
    ''' Called from Host as Unload single Module
    ''' </summary>
    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        ' Runs the empty unload routine on the thread pool; the cancellation token is not passed
        ' on, and success is reported unconditionally.
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function
    ''' <summary>
    ''' Called from Host as Load single Module
    ''' </summary>
    Public Overrides Async Function LoadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        ' Mirrors unloading: the empty load routine runs on the thread pool, the token is not
        ' passed on, and success is always reported.
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function
End Class
