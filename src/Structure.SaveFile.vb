' Models a save image holding two copies of each data block, laid out for marshalling. The CRC
' functions serialize a block and hash it with a table rebuilt on every call. GetBlocks compares
' the footers of each pair and fills the current and backup fields. The storage copy is chosen
' after the general one, because a storage mismatch is settled by the chosen general block's ID.
Imports System.Runtime.InteropServices

Partial Public Class PokemonLib

    <Serializable()> _
    Partial Public Structure SaveFile
        ''' <summary>
        ''' Declaration order is the file layout: each half holds a general block, a storage block,
        ''' padding, the Hall of Fame block and padding; the second half holds the other copy of each.
        ''' </summary>
        Private General1 As mGeneralBlock
        Private Storage1 As mStorageBlock
        ''' <summary>
        ''' ByValArray with SizeConst marshals the array inline as exactly that many bytes, so the
        ''' blocks after it sit at fixed offsets.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=7456)> _
        Public Padding1 As Byte()
        Private HallOfFame1 As mHallOfFameBlock
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=120128)> _
        Public Padding2 As Byte()
        Private General2 As mGeneralBlock
        Private Storage2 As mStorageBlock
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=7456)> _
        Public Padding3 As Byte()
        Private HallOfFame2 As mHallOfFameBlock
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=120128)> _
        Public Padding4 As Byte()

        <NonSerialized()> _
        Private Shared seeds() As Integer

        ''' <summary>
        ''' Builds the table for an MSB-first CRC-16 with polynomial 0x1021 (4129). Over eight
        ''' steps, each byte, starting at bit 8, is doubled and XORed with the polynomial whenever
        ''' bit 15 was set, so entry 1 is 0x1021. The returned value is only the last entry, and the
        ''' callers here ignore it.
        ''' </summary>
        Private Function GetSeeds() As Integer
            seeds = New Integer(255) {}
            Dim Result As Integer
            For i As Integer = 0 To 255
                Dim Value As Integer = i << 8
                For j As Integer = 0 To 7
                    If ((Value >> 8) And 128) <> 0 Then
                        Value = 2 * Value Xor 4129
                    Else
                        Value *= 2
                    End If
                Next
                Result = Value And &HFFFF
                seeds(i) = Result
            Next
            Return Result
        End Function

        ''' <summary>
        ''' Hashes the first Footer.Size − 20 serialized bytes, starting from 0xFFFF; each byte XORs
        ''' with the CRC's high byte to index the table. Bits shifted above bit 15 never reach that
        ''' index and are cut by the final mask. For example, a Size of 100 hashes bytes 0–79.
        ''' </summary>
        Private Function SaveBlockChecksums(ByVal Block As mGeneralBlock) As UInt16
            GetSeeds()
            Dim Data As Byte() = RawSerialize(Block)
            Dim Position As Integer
            Dim Crc As Integer = 65535
            Dim Remaining As Integer = CInt(Block.Footer.Size - 20UL)
            Position = 0
            While Remaining > 0
                Remaining -= 1
                Dim TableIndex As Byte = Data(Position) Xor CByte((Crc >> 8) And &HFF)
                Crc = (Crc << 8) Xor seeds(TableIndex)
                Position += 1
            End While
            Return CUShort(Crc And &HFFFF)
        End Function

        Private Function SaveBlockChecksums(ByVal Block As mStorageBlock) As UInt16
            GetSeeds()
            Dim Data As Byte() = RawSerialize(Block)
            Dim Position As Integer
            Dim Crc As Integer = 65535
            Dim Remaining As Integer = CInt(Block.Footer.Size - 20UL)
            Position = 0
            While Remaining > 0
                Remaining -= 1
                Dim TableIndex As Byte = Data(Position) Xor CByte((Crc >> 8) And &HFF)
                Crc = (Crc << 8) Xor seeds(TableIndex)
                Position += 1
            End While
            Return CUShort(Crc And &HFFFF)
        End Function

        Private Function SaveBlockChecksums(ByVal Block As mHallOfFameBlock) As UInt16
            GetSeeds()
            Dim Data As Byte() = RawSerialize(Block)
            Dim Position As Integer
            Dim Crc As Integer = 65535
            ' Hall of Fame blocks leave out 24 trailing bytes instead of 20.
            Dim Remaining As Integer = CInt(Block.Footer.Size - 24UL)
            Position = 0
            While Remaining > 0
                Remaining -= 1
                Dim TableIndex As Byte = Data(Position) Xor CByte((Crc >> 8) And &HFF)
                Crc = (Crc << 8) Xor seeds(TableIndex)
                Position += 1
            End While
            Return CUShort(Crc And &HFFFF)
        End Function

        ''' <summary>
        ''' In the general and Hall of Fame pairs, the copy with the larger Footer.Index becomes
        ''' current, and a tie goes to the second copy. Element 0 of the result names the current
        ''' general copy and element 1 the current storage copy, with 0 for the first copy and 1 for
        ''' the second.
        ''' </summary>
        Public Function GetBlocks() As Byte()
            Dim CurrentBlocks(1) As Byte
            If General1.Footer.Index > General2.Footer.Index Then
                mGenCur = General1
                mGenBack = General2
                CurrentBlocks(0) = 0
            Else
                mGenCur = General2
                mGenBack = General1
                CurrentBlocks(0) = 1
            End If

            If HallOfFame1.Footer.Index > HallOfFame2.Footer.Index Then
                mHoFCur = HallOfFame1
                mHoFBack = HallOfFame2
            Else
                mHoFCur = HallOfFame2
                mHoFBack = HallOfFame1
            End If

            If Storage1.Footer.ID = Storage2.Footer.ID Then
                If Storage1.Footer.Index > Storage2.Footer.Index Then
                    mStoCur = Storage1
                    mStoBack = Storage2
                    CurrentBlocks(1) = 0
                Else
                    mStoCur = Storage2
                    mStoBack = Storage1
                    CurrentBlocks(1) = 1
                End If
            ElseIf mGenCur.Footer.ID = Storage1.Footer.ID Then
                mStoCur = Storage1
                mStoBack = Storage2
                CurrentBlocks(1) = 0
            Else
                mStoCur = Storage2
                mStoBack = Storage1
                CurrentBlocks(1) = 1
            End If

            Return CurrentBlocks
        End Function
    End Structure

End Class
