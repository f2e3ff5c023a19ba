' Tests through the library's own code. Saves are built here in code: zeros, with the footers and
' fields that each test needs at the offsets of the save format.
<TestFixture>
Public Class PokemonLibTests
    ' FORMAT.md's known-answer party Pokemon, as stored (shuffled and encrypted).
    Const KnownAnswer As String = "785634120000964e0ef6d17fa5db07702dc1b62809e0ddcf4e899aae6b0672b35a21245367999b39aff6867ecad664fed553a76ce885e9813fc3d0d0729a0765eca7da9fe49868b436cbd8cf55d8c975b6e23cce6863420a2092b056ccce1224988e000cd1eca254fbfa3f557a278677d319145c608c3a793538280660f77f4d994024b5eecbc0fe710bea8480d9f9f49a262598a39199050d731f6252c4e81087765a9822243ab5cdbf1840e1ba75ae4ce65d2a265c0c8584dd9b3d508fc3822fb2270fba24da119504f5902cea70ea1dd4a6d7933226b22670c43cf42403f217a24b619e069786b4646bd4"
    ''' <summary>
    ''' PutName encodes names through this shared converter, and TextEncoding checks it directly.
    ''' </summary>
    Shared ReadOnly Font As New PKMFontConverter

    ' Each half's general, storage and Hall of Fame footers, with that copy's save count.
    Private Shared Function NewSave(ByVal Index1 As UInteger, ByVal Index2 As UInteger) As Byte()
        ' The 0x80000 bytes form two 0x40000 halves. Each half holds a general, a storage and a
        ' Hall of Fame copy.
        Dim Sav(&H7FFFF) As Byte
        For Each Half In {0, &H40000}
            Dim Index As UInteger = If(Half = 0, Index1, Index2)
            ' The general footer starts at 0xC0EC, so Index is at 0xC0F0 and Size, 0xC100, is at
            ' 0xC0F4.
            PutU32(Sav, Half + &HC0F0, Index) : PutU32(Sav, Half + &HC0F4, &HC100)
            ' The storage block runs from 0xC100 to 0x1E2E0. Its footer starts at 0x1E2CC.
            PutU32(Sav, Half + &H1E2D0, Index) : PutU32(Sav, Half + &H1E2D4, &H121E0)
            ' The Hall of Fame block starts at 0x20000 in each half.
            PutU32(Sav, Half + &H22AAC, Index) : PutU32(Sav, Half + &H22AB8, &H2AC0)
        Next
        Return Sav
    End Function

    Private Shared Sub PutU32(ByVal Sav As Byte(), ByVal Offset As Integer, ByVal Value As UInteger)
        BitConverter.GetBytes(Value).CopyTo(Sav, Offset)
    End Sub

    Private Shared Sub PutName(ByVal Sav As Byte(), ByVal Offset As Integer, ByVal Name As String)
        For i = 0 To Name.Length - 1
            ' Each character becomes a two-byte little-endian game code.
            BitConverter.GetBytes(CUShort(Font.UnicodeToPKM(AscW(Name(i))))).CopyTo(Sav, Offset + 2 * i)
        Next
        ' 0xFFFF after the last character ends the name.
        BitConverter.GetBytes(&HFFFFUS).CopyTo(Sav, Offset + 2 * Name.Length)
    End Sub

    Private Shared Function Load(ByVal Sav As Byte()) As PokemonLib.SaveFile
        Dim Save As PokemonLib.SaveFile = PokemonLib.RawDeserialize(Sav, GetType(PokemonLib.SaveFile))
        Save.GetBlocks()
        Return Save
    End Function

    ' A save whose newer copy, the second, holds the known-answer Pokemon in its party.
    Private Shared Function KnownSave() As PokemonLib.SaveFile
        Dim Sav = NewSave(1, 2)
        ' In the second half, 0x40094 is the party count and 0x40098 the first party slot. The 236
        ' bytes come from the hex string, two digits per byte.
        Sav(&H40094) = 1
        For i = 0 To 235
            Sav(&H40098 + i) = Convert.ToByte(KnownAnswer.Substring(2 * i, 2), 16)
        Next
        Return Load(Sav)
    End Function

    <Test>
    Public Sub LoadPicksTheCurrentCopies()
        Dim Sav = NewSave(1, 2)
        PutName(Sav, &H64, "Old")
        PutName(Sav, &H40064, "New")
        Dim Save = Load(Sav)
        ' GetBlocks returns the chosen copy for the general and storage blocks, where 1 means the
        ' second half. Here the second half's save count of 2 beats 1.
        Assert.AreEqual(New Byte() {1, 1}, Save.GetBlocks())
        Assert.AreEqual("New", Save.Name)

        ' With counts 3 and 2, the first half is current.
        Sav = NewSave(3, 2)
        PutName(Sav, &H64, "Old")
        Save = Load(Sav)
        Assert.AreEqual(New Byte() {0, 0}, Save.GetBlocks())
        Assert.AreEqual("Old", Save.Name)

        ' Storage copies of different IDs: the one whose ID matches the current general block wins.
        PutU32(Sav, &HC0EC, 7) : PutU32(Sav, &H4C0EC, 7)
        PutU32(Sav, &H1E2CC, 8) : PutU32(Sav, &H5E2CC, 7)
        Assert.AreEqual(New Byte() {0, 1}, Load(Sav).GetBlocks())
    End Sub

    <Test>
    Public Sub TrainerData()
        ' With counts 2 and 1 the first half is current, so the offsets below need no 0x40000.
        Dim Sav = NewSave(2, 1)
        PutU32(Sav, &H34, 86400)
        PutName(Sav, &H64, "Lucas")
        BitConverter.GetBytes(12345US).CopyTo(Sav, &H74)
        BitConverter.GetBytes(54321US).CopyTo(Sav, &H76)
        PutU32(Sav, &H78, 999999)
        ' A gender byte of 1 reads back as Female.
        Sav(&H7C) = 1
        BitConverter.GetBytes(100US).CopyTo(Sav, &H86)
        Sav(&H88) = 59 : Sav(&H89) = 7
        ' The starter number goes to 0xDFC and the map ID to 0x1238.
        BitConverter.GetBytes(390US).CopyTo(Sav, &HDFC)
        BitConverter.GetBytes(415US).CopyTo(Sav, &H1238)
        PutName(Sav, &H25A8, "Barry")
        ' The Y coordinate sits four bytes after X.
        BitConverter.GetBytes(17US).CopyTo(Sav, &H25FE)
        Dim Save = Load(Sav)
        Assert.AreEqual("Lucas", Save.Name)
        Assert.AreEqual(12345, Save.TrainerID)
        Assert.AreEqual(54321, Save.TrainerSID)
        Assert.AreEqual(999999, Save.Money)
        Assert.AreEqual("Female", Save.Gender.Name)
        Assert.AreEqual(New TimeSpan(100, 59, 7), Save.Playtime)
        Assert.AreEqual("Chimchar", Save.StarterPokemon)
        Assert.AreEqual(415, Save.Map.ID)
        Assert.AreEqual(17, Save.Map.Y)
        Assert.AreEqual("Barry", Save.RivalName)
        Assert.AreEqual(New DateTime(2000, 1, 2), Save.AdventureStarted)
    End Sub

    <Test>
    Public Sub PartyPokemonIsDecoded()
        ' Only the first party slot is filled, from the known-answer bytes.
        Dim Party = KnownSave().PartyPokemon
        Dim Pkm = Party(0)
        Assert.AreEqual(&H12345678UI, Pkm.PID)
        Assert.AreEqual("Pikachu", Pkm.Species.Name)
        Assert.AreEqual("Sparky", Pkm.Nickname)
        Assert.AreEqual("Master Ball", Pkm.Item.Name)
        Assert.AreEqual("Poké Ball", Pkm.Ball.Name)
        Assert.AreEqual(1000, Pkm.EXP)
        Assert.AreEqual("Female", Pkm.Gender.Name)
        Assert.AreEqual("Lucas", Pkm.Trainer.Name)
        Assert.AreEqual("Male", Pkm.Trainer.Gender.Name)
        Assert.AreEqual(54321, Pkm.Trainer.SID)
        Assert.AreEqual("Thunder Shock", Pkm.Moves(0).Name)
        Assert.AreEqual(20, Pkm.Moves(1).CurrentPP)
        Assert.AreEqual("None", Pkm.Moves(2).Name)
        Assert.AreEqual(New DateTime(2008, 6, 15), Pkm.DateMet)
        Assert.AreEqual(6, Pkm.ContestStats.Sheen)
        ' Marks 0 and 2 are set and mark 1 is clear.
        Assert.IsTrue(Pkm.Markings(0) And Pkm.Markings(2) And Not Pkm.Markings(1))
        ' The slots past the party count stay empty.
        Assert.AreEqual(0, Party(1).Species.ID)
    End Sub

    <Test>
    Public Sub GameDataLookups()
        Dim Pkm = KnownSave().PartyPokemon(0)
        Assert.AreEqual("Gentle", Pkm.Nature.Name)
        Assert.AreEqual("Hardy", New PokemonLib.mNatures(25).Name)
        ' These are the species values that come from the base-stats table.
        Dim Stats = Pkm.BaseStats
        Assert.AreEqual(New UShort() {35, 55, 30, 90, 50, 40}, New UShort() {Stats.HP, Stats.Attack, Stats.Defense, Stats.Speed, Stats.SpAttack, Stats.SpDefense})
        Assert.AreEqual(Color.Yellow, Stats.Color)
        ' Pikachu grows Medium Fast: level 10 at 1000 EXP, level 11 at 1331.
        Assert.AreEqual(10, Pkm.Level)
        ' Pkm is a structure copy, so changing EXP affects only this local value.
        Pkm.EXP = 999
        ' 999 falls one short of the level-10 threshold, so Level drops to 9. 1000000 passes every
        ' row, so the loop ends and returns 100.
        Assert.AreEqual(9, Pkm.Level)
        Pkm.EXP = 1331
        Assert.AreEqual(11, Pkm.Level)
        Pkm.EXP = 1000000
        Assert.AreEqual(100, Pkm.Level)
    End Sub

    <Test>
    Public Sub DepositIntoAndWithdrawFromABox()
        Dim Save = KnownSave()
        Dim Pkm = Save.PartyPokemon(0)
        ' Storage is a copy, but its slot array is shared. A later call through Save.StorageBlock
        ' sees both deposits.
        Dim Storage = Save.StorageBlock
        ' The first deposit takes slot 1 of box 2, and the second takes slot 2.
        Assert.IsTrue(Storage.AddPokemon(2, Pkm))
        Assert.IsTrue(Storage.AddPokemon(2, Pkm))
        Dim Back = Save.StorageBlock.RemovePokemon(2, 2)
        Assert.AreEqual("Sparky", Back.Nickname)
        Assert.AreEqual(1000, Back.EXP)
        ' A box slot holds no party data, so what the 136 bytes don't cover comes back zero.
        Assert.AreEqual(New Byte(99) {}, PokemonLib.RawSerialize(Back).Skip(136).ToArray())
        ' The slot was already cleared, so removing it again gives species 0.
        Assert.AreEqual(0, Storage.RemovePokemon(2, 2).Species.ID)
        Assert.AreEqual(25, Storage.RemovePokemon(2, 1).Species.ID)
        ' Thirty deposits fill every slot of box 3, so the next one returns False.
        For i = 1 To 30
            Assert.IsTrue(Storage.AddPokemon(3, Pkm))
        Next
        Assert.IsFalse(Storage.AddPokemon(3, Pkm))
    End Sub

    <Test>
    Public Sub SaveDataWritesFreshChecksums()
        ' The newer copy here is the second half. Its general and storage checksums, at 0x4C0FE
        ' and 0x5E2DE, are recomputed.
        Dim Out = Load(NewSave(1, 2)).SaveData()
        Assert.AreEqual(&H80000, Out.Length)
        Assert.AreEqual(&H216, BitConverter.ToUInt16(Out, &H4C0FE))
        Assert.AreEqual(&HF71C, BitConverter.ToUInt16(Out, &H5E2DE))
        ' The backup copies keep what they had.
        Assert.AreEqual(0, BitConverter.ToUInt16(Out, &HC0FE))
        Assert.AreEqual(0, BitConverter.ToUInt16(Out, &H1E2DE))
    End Sub

    <Test>
    Public Sub SignaturePixels()
        Dim Sav = NewSave(1, 0)
        ' Each 8×8 tile uses 8 bytes, one per row, and bit 0 is the leftmost pixel. A band of 24
        ' tiles covers 192 bytes, so byte 194 is the next band's row 2.
        Sav(&H5904) = &H1           ' tile 0, row 0, bit 0: x 0, y 0
        Sav(&H5904 + 9) = &H80      ' tile 1, row 1, bit 7: x 15, y 1
        Sav(&H5904 + 194) = &H2     ' second band, tile 0, row 2, bit 1: x 1, y 10
        Dim Bmp = Load(Sav).Signature
        Assert.AreEqual(New Size(192, 64), Bmp.Size)
        For Each P In {New Point(0, 0), New Point(15, 1), New Point(1, 10)}
            Assert.AreEqual(Color.Black.ToArgb(), Bmp.GetPixel(P.X, P.Y).ToArgb(), P.ToString())
        Next
        ' The neighbours stay non-black, which shows that each bit sets exactly one pixel.
        For Each P In {New Point(1, 0), New Point(0, 1), New Point(15, 0), New Point(1, 2)}
            Assert.AreNotEqual(Color.Black.ToArgb(), Bmp.GetPixel(P.X, P.Y).ToArgb(), P.ToString())
        Next
    End Sub

    <Test>
    Public Sub ExportWritesThePlainPokemon()
        ' GetTempFileName creates an empty file, and Export's FileMode.Create replaces it.
        Dim File = IO.Path.GetTempFileName()
        KnownSave().PartyPokemon(0).Export(File)
        Dim Bytes = IO.File.ReadAllBytes(File)
        IO.File.Delete(File)
        ' The export is the whole plain structure. PID is at offset 0, species at 8 and EXP at
        ' 0x10.
        Assert.AreEqual(236, Bytes.Length)
        Assert.AreEqual(&H12345678UI, BitConverter.ToUInt32(Bytes, 0))
        Assert.AreEqual(25, BitConverter.ToUInt16(Bytes, 8))
        Assert.AreEqual(1000, BitConverter.ToUInt32(Bytes, &H10))
        ' The FileStream fails on the missing folder, and the exception reaches the caller
        ' unchanged.
        Assert.Throws(Of IO.DirectoryNotFoundException)(Sub() KnownSave().PartyPokemon(0).Export(File & ".missing/x.pkm"))
    End Sub

    <Test>
    Public Sub CalculateChecksum()
        ' The checksum is computed over the decrypted structure.
        Assert.AreEqual(&H4E96, PokemonLib.Calculate_Checksum(PokemonLib.RawSerialize(KnownSave().PartyPokemon(0))))
        ' The sum keeps its low 16 bits: 0xFFFF + 0x0002 gives 0x0001.
        Dim Data(135) As Byte
        Data(8) = &HFF : Data(9) = &HFF : Data(134) = 2
        Assert.AreEqual(1, PokemonLib.Calculate_Checksum(Data))
    End Sub

    <Test>
    Public Sub TextEncoding()
        ' Game code 0x12B maps to "A" and back. "é" also survives a round trip.
        Assert.AreEqual(AscW("A"c), Font.PKMToUnicode(&H12B))
        Assert.AreEqual(&H12B, Font.UnicodeToPKM(AscW("A"c)))
        Assert.AreEqual(AscW("é"c), Font.PKMToUnicode(Font.UnicodeToPKM(AscW("é"c))))
        ' Codes with no Western character give 0 both ways.
        Assert.AreEqual(0, Font.PKMToUnicode(&HFFFF))
        Assert.AreEqual(0, Font.UnicodeToPKM(&H3042))
    End Sub

    ' Runs first, so that no other lookup has filled the name tables before Avatar reads them.
    <Test, Order(1)>
    Public Sub AvatarReadFirst()
        Dim Sav = NewSave(1, 0)
        ' 0x7F is the avatar byte in the first half, which is the current copy here.
        Sav(&H7F) = &H46
        Assert.AreEqual("Psychic", Load(Sav).Avatar)
    End Sub

    <Test>
    Public Sub HallOfFameCopyIsPickedByIndex()
        Dim Sav = NewSave(1, 2)
        ' Index 9 in the first half beats 2. With 0 there, the second half wins.
        PutU32(Sav, &H22AAC, 9)
        Assert.AreEqual(9, Load(Sav).HallOfFameBlock.Footer.Index)
        PutU32(Sav, &H22AAC, 0)
        Assert.AreEqual(2, Load(Sav).HallOfFameBlock.Footer.Index)
    End Sub

    <Test>
    Public Sub IVs()
        Dim IVs = KnownSave().PartyPokemon(0).IVs
        ' Each IV is a 5-bit field, so each value falls in 0 to 31.
        Assert.AreEqual(New Byte() {31, 0, 15, 20, 25, 30}, New Byte() {IVs.HP, IVs.Attack, IVs.Defense, IVs.Speed, IVs.SpAttack, IVs.SpDefense})
    End Sub

    <Test>
    Public Sub BattleStatsFromStoredPartyBytes()
        ' These are the stored party bytes from offset 136 on, not values computed from base
        ' stats.
        Dim Stats = KnownSave().PartyPokemon(0).BattleStats
        Assert.AreEqual(10, Stats.Level)
        Assert.AreEqual(New UShort() {25, 30, 18, 15, 28, 17, 16}, New UShort() {Stats.CurrentHP, Stats.MaxHP, Stats.Attack, Stats.Defense, Stats.Speed, Stats.SpAttack, Stats.SpDefense})
    End Sub

    <Test>
    Public Sub RenderSpindaSpritePaintsSpotsOnTheBodyOnly()
        Dim Cream = Color.FromArgb(230, 213, 164), Mouth = Color.FromArgb(238, 82, 74), Outline = Color.FromArgb(16, 16, 16)
        Dim Blank As New Bitmap(48, 48)
        Using G = Graphics.FromImage(Blank)
            G.Clear(Cream)
        End Using
        ' The blank sprite is cream, with one mouth-coloured pixel and one outline pixel.
        Blank.SetPixel(7, 37, Mouth)
        Blank.SetPixel(1, 1, Outline)
        Dim Spot As New Bitmap(2, 2)
        Using G = Graphics.FromImage(Spot)
            G.Clear(Mouth)
        End Using
        ' PID 0 puts the first spot at (0, 0).
        Dim Sprite As Bitmap = New PokemonLib().RenderSpindaSprite(Blank, Spot, Spot, Spot, Spot, 0)
        ' The 2×2 spot covers (0,0) to (1,1). It paints cream at (0,0) and leaves the outline at
        ' (1,1) alone, and (2,2), outside the spot, stays cream.
        Assert.AreEqual(Mouth.ToArgb(), Sprite.GetPixel(0, 0).ToArgb())
        Assert.AreEqual(Outline.ToArgb(), Sprite.GetPixel(1, 1).ToArgb())
        Assert.AreEqual(Cream.ToArgb(), Sprite.GetPixel(2, 2).ToArgb())
    End Sub
End Class
