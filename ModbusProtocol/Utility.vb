Namespace Utility
    ''' <summary>
    ''' Conversions of register bytes (big-endian, high word first) into numbers and dates.
    ''' A namespace holding a module, so that ModbusProtocol.Utility.convertToLong(...) works and
    ''' Utility never clashes with Common.Utility where both namespaces are imported.
    ''' </summary>
    Public Module Conversions
        Private ReadOnly _date1990 As New Date(1990, 1, 1, 0, 0, 0)

        ''' <summary>
        ''' The unsigned big-endian number of length bytes from offset.
        ''' </summary>
        Public Function convertToLong(offset As Integer, buffer As Byte(), length As Integer) As Long
            Dim result As Long = 0
            For i As Integer = offset To offset + length - 1
                result = (result << 8) Or buffer(i)
            Next
            Return result
        End Function

        ''' <summary>
        ''' The signed big-endian number of length bytes from offset (2 bytes: Int16 range,
        ''' 4 bytes: Int32 range).
        ''' </summary>
        Public Function convertToInteger(offset As Integer, buffer As Byte(), length As Integer) As Integer
            Dim result As Long = convertToLong(offset, buffer, length)
            If length < 8 AndAlso (buffer(offset) And &H80) <> 0 Then result = result - (1L << (8 * length))
            Return CInt(result)
        End Function

        ''' <summary>
        ''' A date of 6 registers from offset: year, month, day, hour, minute, second.
        ''' </summary>
        Public Function convertToDate(offset As Integer, buffer As Byte(), length As Integer) As Date
            Return New Date(CInt(convertToLong(offset, buffer, 2)),
                            CInt(convertToLong(offset + 2, buffer, 2)),
                            CInt(convertToLong(offset + 4, buffer, 2)),
                            CInt(convertToLong(offset + 6, buffer, 2)),
                            CInt(convertToLong(offset + 8, buffer, 2)),
                            CInt(convertToLong(offset + 10, buffer, 2)))
        End Function

        ''' <summary>
        ''' The date of an unsigned big-endian count of seconds since 1 January 1990 00:00:00.
        ''' </summary>
        Public Function fromS1990ToDate(buffer As Byte(), offset As Integer, length As Integer) As Date
            Return _date1990.AddSeconds(convertToLong(offset, buffer, length))
        End Function

        ''' <summary>
        ''' The date of a waveform header: length bytes of registers whose low byte (the second
        ''' byte) alone carries data; those bytes, high first, are the seconds since 1990.
        ''' </summary>
        Public Function fromS1990ToDateWaveForm(buffer As Byte(), offset As Integer, length As Integer) As Date
            Dim seconds As Long = 0
            For i As Integer = offset + 1 To offset + length - 1 Step 2
                seconds = (seconds << 8) Or buffer(i)
            Next
            Return _date1990.AddSeconds(seconds)
        End Function

        ''' <summary>
        ''' A bit field of a 32-bit unsigned value: shifted left by mask1Shift (keeping 32 bits),
        ''' then right by mask2Shift.
        ''' </summary>
        Public Function applyMask(value As Double, mask1Shift As Short, mask2Shift As Short) As Double
            Dim bits As Long = CLng(value) And &HFFFFFFFFL
            bits = (bits << mask1Shift) And &HFFFFFFFFL
            Return bits >> mask2Shift
        End Function

        ''' <summary>
        ''' The seconds since 1 January 1990 00:00:00 of a date (the reverse of fromS1990ToDate).
        ''' </summary>
        Public Function toS1990(d As Date) As Long
            Return CLng(Math.Floor((d - _date1990).TotalSeconds))
        End Function
    End Module
End Namespace
