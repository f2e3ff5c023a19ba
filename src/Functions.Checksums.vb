' Converts a Pokemon record between its stored form and its plain form. Encrypting runs three
' steps in order: it sums the plaintext words at offsets 8–135 into offset 6, it reorders the four
' 32-byte blocks by a PID-derived order, and it XORs the words with a keystream. Bytes 0–7 sit
' outside both the shuffle and the first XOR range, so the PID and checksum read the same before
' and after. Both directions therefore derive the same block order and seed, and UnShuffleBytes
' reverses the reorder. Every step works on the caller's array in place.
Partial Public Class PokemonLib

    ''' <summary>
    ''' XOR with the same keystream undoes itself, so this routine both scrambles and unscrambles.
    ''' The seed is the 16-bit checksum at offset 6. Words at offsets 8–135 (64 words) each take the
    ''' high 16 bits of one NextNum value; in a 236-byte party Pokemon the words from offset 136 on
    ''' do the same with the seed starting again at the PID. Data is changed in place and returned.
    ''' </summary>
    Private Shared Function Decrypt_Data(ByVal Data As Byte()) As Byte()
        ' Offset 6 lies before the XOR range, which starts at 8, so this seed reads the same in
        ' both directions. EncryptPokemon must store the checksum before calling this.
        Dim Checksum As UInt32 = BitConverter.ToUInt16(Data, 6)
        Dim PRNG As New PokePRNG
        PRNG.Seed = Checksum
        Dim Decrypted, Encrypted As UInt16
        ' The loop steps over 16-bit words. For a 136-byte record it ends at the word at 134, so
        ' only longer records reach the PID-seeded branch.
        For i As Integer = 8 To Data.Length - 1 Step 2
            If i = 136 Then PRNG.Seed = BitConverter.ToUInt32(Data, 0)
            Encrypted = BitConverter.ToUInt16(Data, i)
            ' XORing a UInt16 with the top half of a UInt32 leaves only 16 significant bits, so
            ' CUShort cannot overflow. For example, a keystream value of 0xABCD1234 XORs the word
            ' with 0xABCD.
            Decrypted = CUShort(Encrypted Xor (PRNG.NextNum() >> 16))
            ' The result is written back low byte first, matching the little-endian read above.
            Data(i + 1) = CByte(Decrypted >> 8)
            Data(i) = CByte(Decrypted And 255)
        Next
        Return Data
    End Function

    ''' <summary>
    ''' Encrypts in place and returns the same array. The checksum is taken before shuffling, but
    ''' shuffling would not change it, since it adds the same 64 words in any order. It must be
    ''' stored at 6–7 before Decrypt_Data reads that spot as its seed.
    ''' </summary>
    Private Shared Function EncryptPokemon(ByVal PKM As Byte()) As Byte()
        Dim ChkSum As Integer = Calculate_Checksum(PKM)
        Dim ChkSumBytes(2) As Byte
        ' Splits the sum into little-endian bytes. For 0x1234 (4660), the high byte is 18 (0x12)
        ' and the low byte is 52 (0x34).
        ChkSumBytes(1) = Math.Floor(ChkSum / 256)
        ChkSumBytes(0) = ChkSum Mod 256

        PKM(6) = ChkSumBytes(0)
        PKM(7) = ChkSumBytes(1)

        ' ShuffleBytes and Decrypt_Data each return the array they were given, so Ret and PKM are
        ' one array.
        Dim Ret As Byte() = ShuffleBytes(PKM)
        Ret = Decrypt_Data(Ret)

        Return Ret

    End Function


    ''' <summary>
    ''' Adds the 64 little-endian words at 8–135, the last being the word at 134–135, and keeps the
    ''' low 16 bits. The UInt32 total stays below 64 × 65535, so only the final mask wraps it. For
    ''' example, words 0x0001 and 0xFFFF add to 0x10000 and give 0.
    ''' </summary>
    Public Shared Function Calculate_Checksum(ByVal PKM As Byte()) As UInt16
        Dim NewCheckSum As UInt32 = 0

        For x As Integer = 8 To 134 Step 2
            NewCheckSum += PKM(x) + (PKM(x + 1) * 256)
        Next

        Return CUShort(NewCheckSum And &HFFFFUI)

    End Function

    ''' <summary>
    ''' Slot n, of 8–39, 40–71, 72–103 and 104–135, receives the block named by the n-th letter of
    ''' the order, read from that block's unshuffled position.
    ''' </summary>
    Private Shared Function ShuffleBytes(ByVal UnencryptedData As Byte()) As Byte()
        Dim BlockA(), BlockB(), BlockC(), BlockD() As Byte
        Dim PID As UInt32 = BitConverter.ToUInt32(UnencryptedData, 0)
        Dim BlockOrder As String
        ' Takes PID bits 13–17 (0–31) and folds them into the 24 orders. PID 0x00006000 gives 3,
        ' which is ACDB. A 5-bit value of 29 gives 29 Mod 24 = 5, which is ADCB.
        Dim ShiftValue As UInt16 = ((PID >> 13) And 31) Mod 24
        BlockOrder = ""
        ' This list and the Select Case in UnShuffleBytes must keep the same order, or a shuffled
        ' record will not unshuffle back.
        Dim BlockOrders As String() = {"ABCD", "ABDC", "ACBD", "ACDB", "ADBC", "ADCB", "BACD", "BADC", "BCAD", "BCDA", "BDAC", "BDCA", "CABD", "CADB", "CBAD", "CBDA", "CDAB", "CDBA", "DABC", "DACB", "DBAC", "DBCA", "DCAB", "DCBA"}
        BlockOrder = BlockOrders(ShiftValue)

        ' Each array has 33 elements, but only indexes 0–31 are filled and copied back.
        BlockA = New Byte(32) {}
        BlockB = New Byte(32) {}
        BlockC = New Byte(32) {}
        BlockD = New Byte(32) {}

        Select Case BlockOrder.Substring(0, 1)
            Case "A"
                For i As Integer = 8 To 39
                    BlockA(i - 8) = UnencryptedData(i)
                Next
            Case "B"
                For i As Integer = 40 To 71
                    BlockA(i - 40) = UnencryptedData(i)
                Next
            Case "C"
                For i As Integer = 72 To 103
                    BlockA(i - 72) = UnencryptedData(i)
                Next
            Case "D"
                For i As Integer = 104 To 135
                    BlockA(i - 104) = UnencryptedData(i)
                Next
        End Select

        Select Case BlockOrder.Substring(1, 1)
            Case "A"
                For i As Integer = 8 To 39
                    BlockB(i - 8) = UnencryptedData(i)
                Next
            Case "B"
                For i As Integer = 40 To 71
                    BlockB(i - 40) = UnencryptedData(i)
                Next
            Case "C"
                For i As Integer = 72 To 103
                    BlockB(i - 72) = UnencryptedData(i)
                Next
            Case "D"
                For i As Integer = 104 To 135
                    BlockB(i - 104) = UnencryptedData(i)
                Next
        End Select

        Select Case BlockOrder.Substring(2, 1)
            Case "A"
                For i As Integer = 8 To 39
                    BlockC(i - 8) = UnencryptedData(i)
                Next
            Case "B"
                For i As Integer = 40 To 71
                    BlockC(i - 40) = UnencryptedData(i)
                Next
            Case "C"
                For i As Integer = 72 To 103
                    BlockC(i - 72) = UnencryptedData(i)
                Next
            Case "D"
                For i As Integer = 104 To 135
                    BlockC(i - 104) = UnencryptedData(i)
                Next
        End Select

        Select Case BlockOrder.Substring(3, 1)
            Case "A"
                For i As Integer = 8 To 39
                    BlockD(i - 8) = UnencryptedData(i)
                Next
            Case "B"
                For i As Integer = 40 To 71
                    BlockD(i - 40) = UnencryptedData(i)
                Next
            Case "C"
                For i As Integer = 72 To 103
                    BlockD(i - 72) = UnencryptedData(i)
                Next
            Case "D"
                For i As Integer = 104 To 135
                    BlockD(i - 104) = UnencryptedData(i)
                Next
        End Select

        ' Write-back starts only after all four blocks are copied out, because the source and
        ' target ranges lie in the same array.
        For i As Integer = 8 To 39
            UnencryptedData(i) = BlockA(i - 8)
        Next
        For i As Integer = 40 To 71
            UnencryptedData(i) = BlockB(i - 40)
        Next
        For i As Integer = 72 To 103
            UnencryptedData(i) = BlockC(i - 72)
        Next
        For i As Integer = 104 To 135
            UnencryptedData(i) = BlockD(i - 104)
        Next

        Return UnencryptedData
    End Function

    ''' <summary>
    ''' Reverses ShuffleBytes for the same PID. Slot n is copied into the array of the block named
    ''' by the n-th letter, and A, B, C, D are then written back in that order. With ACDB, 40–71
    ''' goes to C, 72–103 goes to D and 104–135 goes to B.
    ''' </summary>
    Private Shared Function UnShuffleBytes(ByVal UnencryptedData As Byte()) As Byte()
        Dim BlockA(), BlockB(), BlockC(), BlockD() As Byte
        Dim PID As UInt32 = BitConverter.ToUInt32(UnencryptedData, 0)
        Dim BlockOrder As String
        Dim ShiftValue As UInt16 = ((PID >> 13) And 31) Mod 24
        BlockOrder = ""

        ' ShiftValue is always 0–23, so exactly one case sets BlockOrder.
        Select Case ShiftValue
            Case 0
                BlockOrder = "ABCD"
            Case 1
                BlockOrder = "ABDC"
            Case 2
                BlockOrder = "ACBD"
            Case 3
                BlockOrder = "ACDB"
            Case 4
                BlockOrder = "ADBC"
            Case 5
                BlockOrder = "ADCB"
            Case 6
                BlockOrder = "BACD"
            Case 7
                BlockOrder = "BADC"
            Case 8
                BlockOrder = "BCAD"
            Case 9
                BlockOrder = "BCDA"
            Case 10
                BlockOrder = "BDAC"
            Case 11
                BlockOrder = "BDCA"
            Case 12
                BlockOrder = "CABD"
            Case 13
                BlockOrder = "CADB"
            Case 14
                BlockOrder = "CBAD"
            Case 15
                BlockOrder = "CBDA"
            Case 16
                BlockOrder = "CDAB"
            Case 17
                BlockOrder = "CDBA"
            Case 18
                BlockOrder = "DABC"
            Case 19
                BlockOrder = "DACB"
            Case 20
                BlockOrder = "DBAC"
            Case 21
                BlockOrder = "DBCA"
            Case 22
                BlockOrder = "DCAB"
            Case 23
                BlockOrder = "DCBA"
        End Select

        BlockA = New Byte(32) {}
        BlockB = New Byte(32) {}
        BlockC = New Byte(32) {}
        BlockD = New Byte(32) {}

        Select Case BlockOrder.Substring(0, 1)
            Case "A"
                For i As Integer = 8 To 39
                    BlockA(i - 8) = UnencryptedData(i)
                Next
            Case "B"
                For i As Integer = 8 To 39
                    BlockB(i - 8) = UnencryptedData(i)
                Next
            Case "C"
                For i As Integer = 8 To 39
                    BlockC(i - 8) = UnencryptedData(i)
                Next
            Case "D"
                For i As Integer = 8 To 39
                    BlockD(i - 8) = UnencryptedData(i)
                Next
        End Select

        Select Case BlockOrder.Substring(1, 1)
            Case "A"
                For i As Integer = 40 To 71
                    BlockA(i - 40) = UnencryptedData(i)
                Next
            Case "B"
                For i As Integer = 40 To 71
                    BlockB(i - 40) = UnencryptedData(i)
                Next
            Case "C"
                For i As Integer = 40 To 71
                    BlockC(i - 40) = UnencryptedData(i)
                Next
            Case "D"
                For i As Integer = 40 To 71
                    BlockD(i - 40) = UnencryptedData(i)
                Next
        End Select

        Select Case BlockOrder.Substring(2, 1)
            Case "A"
                For i As Integer = 72 To 103
                    BlockA(i - 72) = UnencryptedData(i)
                Next
            Case "B"
                For i As Integer = 72 To 103
                    BlockB(i - 72) = UnencryptedData(i)
                Next
            Case "C"
                For i As Integer = 72 To 103
                    BlockC(i - 72) = UnencryptedData(i)
                Next
            Case "D"
                For i As Integer = 72 To 103
                    BlockD(i - 72) = UnencryptedData(i)
                Next
        End Select

        Select Case BlockOrder.Substring(3, 1)
            Case "A"
                For i As Integer = 104 To 135
                    BlockA(i - 104) = UnencryptedData(i)
                Next
            Case "B"
                For i As Integer = 104 To 135
                    BlockB(i - 104) = UnencryptedData(i)
                Next
            Case "C"
                For i As Integer = 104 To 135
                    BlockC(i - 104) = UnencryptedData(i)
                Next
            Case "D"
                For i As Integer = 104 To 135
                    BlockD(i - 104) = UnencryptedData(i)
                Next
        End Select

        For i As Integer = 8 To 39
            UnencryptedData(i) = BlockA(i - 8)
        Next
        For i As Integer = 40 To 71
            UnencryptedData(i) = BlockB(i - 40)
        Next
        For i As Integer = 72 To 103
            UnencryptedData(i) = BlockC(i - 72)
        Next
        For i As Integer = 104 To 135
            UnencryptedData(i) = BlockD(i - 104)
        Next

        Return UnencryptedData
    End Function

End Class
