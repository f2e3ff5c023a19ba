' Turns raw game bytes into .NET values and back. It decodes encoded text, converts a seconds
' count to a DateTime, builds binary digit strings for bit slicing, and marshals structures to and
' from byte arrays through an unmanaged buffer.
Imports System.Runtime.InteropServices

Partial Public Class PokemonLib

    ''' <summary>
    ''' Reads 16-bit little-endian codes, maps each through TextConverter.PKMToUnicode, and stops at
    ''' the first 0xFFFF pair, which is not added. The array is expected to hold an even number of
    ''' bytes.
    ''' </summary>
    Private Shared Function PKMBytesToString(ByVal Byte_Array As Byte()) As String
        InitializeDictionaries()
        Dim Result As String = ""
        Dim CharValue As Integer
        For i As Integer = 0 To Byte_Array.Length - 1 Step 2
            Dim CharBytes(1) As Byte
            CharBytes(0) = Byte_Array(i)
            CharBytes(1) = Byte_Array(i + 1)
            CharValue = BitConverter.ToUInt16(CharBytes, 0)
            If CharValue >= 0 AndAlso CharValue <> 65535 Then
                Result &= Char.ConvertFromUtf32(TextConverter.PKMToUnicode(CharValue))
            End If
            If Byte_Array(i + 0) = 255 And Byte_Array(i + 1) = 255 Then
                Return Result
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Counts seconds from the base moment parsed below. For example, 86400 gives one day after it,
    ''' and any negative value gives the base itself.
    ''' </summary>
    Private Shared Function EpochToDateTime(ByVal EpochValue As Integer) As DateTime
        If EpochValue >= 0 Then
            Return CDate("1.1.2000 00:00:00").AddSeconds(EpochValue)
        End If
        Return CDate("1.1.2000 00:00:00")
    End Function

    Public Shared Function RawDeserialize(ByVal rawData As Byte(), ByVal anyType As Type) As Object
        Dim buffer As IntPtr
        Dim rawsize As Integer = Marshal.SizeOf(anyType)
        ' Data shorter than the structure is padded with zeros, so the marshaller reads only this buffer.
        If rawData.Length < rawsize Then ReDim Preserve rawData(rawsize - 1)
        rawsize = rawData.Length
        buffer = Marshal.AllocHGlobal(rawsize)
        Marshal.Copy(rawData, 0, buffer, rawsize)
        Dim retobj As Object = Marshal.PtrToStructure(buffer, anyType)
        Marshal.FreeHGlobal(buffer)
        Return retobj
    End Function

    Public Shared Function RawSerialize(ByVal anything As Object) As Byte()
        Dim buffer As IntPtr
        Dim rawdatas As Byte()
        Dim rawsize As Integer = Marshal.SizeOf(anything)
        buffer = Marshal.AllocHGlobal(rawsize)
        ' False because the new buffer holds no earlier structure whose contents would need
        ' releasing.
        Marshal.StructureToPtr(anything, buffer, False)
        rawdatas = New Byte(rawsize - 1) {}
        Marshal.Copy(buffer, rawdatas, 0, rawsize)
        Marshal.FreeHGlobal(buffer)
        Return rawdatas
    End Function

    ''' <summary>
    ''' Widens the width by 8 bits until the value fits, then writes the bits most significant
    ''' first. For example, 5 gives 00000101 and 300 gives 16 digits. A UInt32 with width 32 always
    ''' yields exactly 32 digits.
    ''' </summary>
    Private Shared Function DecToBin(ByVal DeciValue As Long, Optional ByVal NoOfBits As Integer = 8) As String
        Do While DeciValue > (2 ^ NoOfBits) - 1
            NoOfBits += 8
        Loop
        Dim Result As String = Nothing
        For i As Integer = 0 To NoOfBits - 1
            Result = CStr((DeciValue And 2 ^ i) / 2 ^ i) & Result
        Next
        Return Result
    End Function

End Class
