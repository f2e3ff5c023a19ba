Imports System.Runtime.InteropServices

Partial Public Class PokemonLib
    ''' <summary>
    ''' The general block, 0xC100 bytes, marshalled in declaration order. The private arrays fill
    ''' the bytes between the fields that are read; the footer is at 0xC0EC.
    ''' </summary>
    <Serializable()> Public Structure mGeneralBlock
        ''' <summary>
        ''' Data1 puts adStartDate at block offset 0x34.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=&H34)> Private Data1() As Byte
        ''' <summary>
        ''' The tests store 86400 here and read it back as 2 January 2000.
        ''' </summary>
        Public adStartDate As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Private Data2() As Byte
        Public leagueBeatDate As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=&H24)> Private Data3() As Byte
        ''' <summary>
        ''' trName begins at 0x64. It holds two-byte game character codes, ended by 0xFFFF in the
        ''' saves the tests build.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public trName() As Byte
        ''' <summary>
        ''' trID is at 0x74, trSID at 0x76 and trMoney at 0x78.
        ''' </summary>
        Public trID As UShort
        Public trSID As UShort
        Public trMoney As UInteger
        Public trGender As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Private Data4() As Byte
        ''' <summary>
        ''' The two Data4 bytes put trAvatar at 0x7F.
        ''' </summary>
        Public trAvatar As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)> Private Data5() As Byte
        ''' <summary>
        ''' Hours, minutes and seconds sit at 0x86, 0x88 and 0x89. Stored values 100, 59 and 7 read
        ''' as a TimeSpan of 100:59:07.
        ''' </summary>
        Public mPlayHrs As UShort
        Public mPlayMin As Byte
        Public mPlaySec As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=10)> Private Data6() As Byte
        ''' <summary>
        ''' numPtPKM is at 0x94, and ptPKM follows at 0x98. The 1416 party bytes are six 236-byte
        ''' Pokemon structures.
        ''' </summary>
        Public numPtPKM As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)> Private Data7() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1416)> Public ptPKM() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=&H7DC)> Private Data8() As Byte
        ''' <summary>
        ''' Data8 ends where the party data ends plus 0x7DC, so trStarter lands at 0xDFC. trMapID
        ''' follows at 0x1238.
        ''' </summary>
        Public trStarter As UShort
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=&H43A)> Private Data9() As Byte
        Public trMapID As UShort
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=&H136E)> Private Data10() As Byte
        ''' <summary>
        ''' trRivalName is at 0x25A8.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public trRivalName() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=&H42)> Private Data11() As Byte
        ''' <summary>
        ''' trMapX is at 0x25FA. The two-byte gaps put Y at 0x25FE and Z at 0x2602.
        ''' </summary>
        Public trMapX As UShort
        Private Data12 As UShort
        Public trMapY As UShort
        Private Data13 As UShort
        Public trMapZ As UShort
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=&H3300)> Private Data14() As Byte
        ''' <summary>
        ''' TCardSig is at 0x5904. Its 1536 bytes are 192 × 64 pixels at one bit each.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1536)> Public TCardSig() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=&H14E4)> Private Data15() As Byte
        ''' <summary>
        ''' This is the size of one full 236-byte Pokemon structure.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=236)> Public trUnknownPKM() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=&H4C18)> Private Data16() As Byte
        ''' <summary>
        ''' The last filler ends at 0xC0EC. The 20-byte footer then ends the block at 0xC100, with
        ''' its checksum at 0xC0FE.
        ''' </summary>
        Public Footer As GeneralFooter
    End Structure

    ''' <summary>
    ''' The Hall of Fame block, 0x2AC0 bytes: its data, then the 24-byte footer.
    ''' </summary>
    <Serializable()> Public Structure mHallOfFameBlock
        ''' <summary>
        ''' 0x2AA8 data bytes plus the 24-byte footer make 0x2AC0.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=&H2AA8)> Private Data() As Byte
        Public Footer As HallOfFameFooter
    End Structure

    ''' <summary>
    ''' Footer of the Hall of Fame block, 24 bytes.
    ''' </summary>
    <Serializable()> Public Structure HallOfFameFooter
        Private mID As UInteger
        ''' <summary>
        ''' Index is at footer offset 4. In the tests, the copy with the larger Index is the one
        ''' loaded.
        ''' </summary>
        Public Index As UInteger
        Private Unknown1, Unknown2 As UInteger
        ''' <summary> Byte length of the entire block </summary>
        Public Size As UInteger
        Private Unknown3 As UShort
        ''' <summary>
        ''' The checksum fills the last two bytes, block offset 0x2ABE.
        ''' </summary>
        Private mChecksum As UShort
    End Structure
End Class
