' Defines the binary layouts that save data is mapped onto, plus small value types built from
' dictionary lookups. mStorageBlock holds raw box storage with each slot as an encoded 136-byte
' record. AddPokemon and RemovePokemon locate slots by box and slot number, decode them with
' Decrypt_Data and UnShuffleBytes, and convert with RawSerialize and RawDeserialize. Pokemon's
' field order and array sizes fix its byte layout, and its properties decode names, gender, IVs,
' level and dates from those raw fields. mBaseStats, mWallpaper and several Pokemon properties
' call InitializeDictionaries before reading the lookup tables.
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class PokemonLib
    ''' <summary>
    ''' Declaration order and SizeConst values set the serialized layout, so reordering or resizing
    ''' a field shifts every later byte, including the footer.
    ''' </summary>
    <Serializable()> Public Structure mStorageBlock
        Private mCurBox As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)> Private Data1() As Byte
        ''' <summary>
        ''' Box slots are addressed from the start of this array, at 30 slots of 136 bytes per box.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=74160)> Private StorageBlockData() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=24)> Private WallpaperData() As Byte
        ''' <summary>
        ''' 16 bytes at the end of the storage block
        ''' </summary>
        Public Footer As GeneralFooter

        ''' <summary>
        ''' Adds a Pokemon to the specified box
        ''' </summary>
        Public Function AddPokemon(ByVal BoxNum As Byte, ByVal PKM As Pokemon) As Boolean
            ' Boxes are numbered from 1, so box 1 covers bytes 0 to 4079 and box 2 starts at 4080.
            ' BoxEnd is the start of the 30th slot, 29 * 136 = 3944 bytes past BoxStart. Because
            ' mStorageBlock is a value type, this method and RemovePokemon change only the copy
            ' they are called on. A caller holding a copy must store it back wherever the block is
            ' kept.
            Dim BoxStart As Integer = (BoxNum - 1) * 30 * 136
            Dim BoxEnd As Integer = BoxStart + 3944 'last possible pokemon slot for this box
            Dim temparray(135) As Byte
            Dim tempPkmn As New Pokemon
            ' Slots are scanned in order, and the first whose decoded species ID falls outside 1
            ' to 493 is overwritten, so the lowest free slot is filled. False means all 30 slots
            ' held a species in that range.
            For i = BoxStart To BoxEnd Step 136
                Array.Copy(StorageBlockData, i, temparray, 0, 136)
                tempPkmn = RawDeserialize(UnShuffleBytes(Decrypt_Data(temparray)), tempPkmn.GetType)
                If tempPkmn.Species.ID <= 0 Or tempPkmn.Species.ID > 493 Then 'slot is empty
                    ' PKM is serialized and passed through EncryptPokemon, and 136 bytes of the
                    ' result are written into the slot.
                    temparray = EncryptPokemon(RawSerialize(PKM))
                    Array.Copy(temparray, 0, StorageBlockData, i, 136)
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Removes a Pokemon from the specified box
        ''' </summary>
        Public Function RemovePokemon(ByVal BoxNum As Byte, ByVal SlotNum As Byte) As Pokemon
            Dim PKMData As New Pokemon
            ' Box and slot are both 1-based; for box 2, slot 3, the record starts at 4080 + 272 =
            ' 4352.
            Dim StartingIndex As Integer = ((BoxNum - 1) * 30 * 136) + ((SlotNum - 1) * 136)
            Dim temparray(135) As Byte
            Array.Copy(StorageBlockData, StartingIndex, temparray, 0, 136)
            ' The record is copied out before its 136 bytes (0 to &H87) are zeroed, so the
            ' returned Pokemon is the one that was removed.
            For index = 0 To &H87
                StorageBlockData(StartingIndex + index) = &H0
            Next
            Return RawDeserialize(UnShuffleBytes(Decrypt_Data(temparray)), PKMData.GetType)
        End Function

        Public ReadOnly Property CurrentBoxNumber() As Byte
            Get
                Return mCurBox
            End Get
        End Property
    End Structure
    ''' <summary>
    ''' Block Footer used by General Data Blocks and by Storage Blocks
    ''' </summary>
    <Serializable()> Public Structure GeneralFooter
        ''' <value>Should be equal to "Block 1", "Block 2"</value>
        Public Property ID() As UInteger
            Get
                Return mID
            End Get
            Set(ByVal value As UInteger)
                mID = value
            End Set
        End Property
        ''' <summary>
        ''' Fields serialize in declaration order (mID, mIndex, Size, RunTime1, RunTime2, mChecksum)
        ''' wherever the properties sit, so moving a backing field changes the footer layout.
        ''' </summary>
        Private mID As UInteger
        ''' <value>Should be equal to 0x00 0x00 0x00 0x00 , 0x00 0x00 0x00 0x01</value>
        Public Property Index() As UInteger
            Get
                Return mIndex
            End Get
            Set(ByVal value As UInteger)
                mIndex = value
            End Set
        End Property
        Private mIndex As UInteger
        ''' <summary> Byte length of the entire block </summary>
        ''' <remarks>Should be <see cref="PokemonLib.SaveFileSize"/> /2</remarks>
        Public Size As UInteger
        Private RunTime1 As UInteger
        Private RunTime2 As UShort
        ''' <summary>
        ''' Sum of all block bytes except footer
        ''' </summary>
        Public Property Checksum() As UShort
            Get
                Return mChecksum
            End Get
            Set(ByVal value As UShort)
                mChecksum = value
            End Set
        End Property
        ''' <value>
        ''' Sum of all block bytes except footer
        ''' </value>
        Private mChecksum As UShort
    End Structure
#Region "Wallpapers"
    Structure mWallpaper
        Public Name As String
        Public Value As Byte
        Public Sub New(ByVal _Value As Byte)
            ' The dictionaries are loaded before the wallpaper name is looked up by its byte
            ' value.
            InitializeDictionaries()
            Value = _Value
            Name = dpWallpapers(_Value)
        End Sub
    End Structure
#End Region
    <Serializable()> Structure StorageBox
        Public Name As String
        Public StoredPokemon() As Pokemon
        Public ReadOnly Property PokemonCount() As Byte
            Get
                ' Counts entries whose species ID is 1 to 493, the same occupied range AddPokemon
                ' uses. StoredPokemon must be assigned first, because For Each over Nothing
                ' throws.
                Dim _num As Byte = 0
                For Each pokemon In StoredPokemon
                    If pokemon.Species.ID > 0 And pokemon.Species.ID < 494 Then
                        _num += 1
                    End If
                Next
                Return _num
            End Get
        End Property
        Public Wallpaper As mWallpaper
    End Structure
    Public Structure mMap
        Public ID As Integer
        Public Name As String
        Public X, Y, Z As Integer
        ''' <summary>
        ''' Name is not set here and stays Nothing.
        ''' </summary>
        Public Sub New(ByVal _ID As Integer, ByVal _X As Integer, ByVal _Y As Integer, ByVal _Z As Integer)
            ID = _ID
            X = _X
            Y = _Y
            Z = _Z
        End Sub
    End Structure
    Structure mBaseStats
        Public HP As UShort
        Public Attack As UShort
        Public Defense As UShort
        Public Speed As UShort
        Public SpAttack As UShort
        Public SpDefense As UShort
        Public Type1 As UShort
        Public Type2 As UShort
        Public CatchRate As UShort
        Public BaseEXP As UShort
        Public HPEffort As UShort
        Public AtkEffort As UShort
        Public DefEffort As UShort
        Public SpdEffort As UShort
        Public SpAtkEffort As UShort
        Public SpDefEffort As UShort
        Public Gender As UShort
        Public BaseEggSteps As UShort
        Public BaseTameness As UShort
        ''' <summary>
        ''' 0=Erratic
        ''' 1=Fast
        ''' 2=Medium-Fast
        ''' 3=Medium-Slow
        ''' 4=Slow
        ''' 5=Fluctuating
        ''' </summary>
        Public GrowthGroup As UShort
        Public EggGroup1 As UShort
        Public EggGroup2 As UShort
        Public Ability1 As UShort
        Public Ability2 As UShort
        Private mColor As UShort
        Public Color As System.Drawing.Color
        Private DP As UShort
        Private DPITEM5 As UShort
        Private SAFARIFLAG As UShort
        Public Sub New(ByVal DexNum As UShort)
            InitializeDictionaries()
            ' SpeciesData is read by position, indexes 0 to 24, in the same order as the fields
            ' above, so each table row needs at least 25 entries. DexNum must be a key of
            ' dPKMBaseStats.
            Dim SpeciesData() As UShort = dPKMBaseStats(DexNum)
            With Me
                .HP = SpeciesData(0)
                .Attack = SpeciesData(1)
                .Defense = SpeciesData(2)
                .Speed = SpeciesData(3)
                .SpAttack = SpeciesData(4)
                .SpDefense = SpeciesData(5)
                .Type1 = SpeciesData(6)
                .Type2 = SpeciesData(7)
                .CatchRate = SpeciesData(8)
                .BaseEXP = SpeciesData(9)
                .HPEffort = SpeciesData(10)
                .AtkEffort = SpeciesData(11)
                .DefEffort = SpeciesData(12)
                .SpdEffort = SpeciesData(13)
                .SpAtkEffort = SpeciesData(14)
                .SpDefEffort = SpeciesData(15)
                .Gender = SpeciesData(16)
                .BaseEggSteps = SpeciesData(17)
                .BaseTameness = SpeciesData(18)
                ' The table's growth code is remapped to the order listed on GrowthGroup; for
                ' example, code 0 becomes 2 (Medium-Fast). Codes outside 0-5 leave GrowthGroup at 0.
                Select Case SpeciesData(19)
                    Case 0
                        .GrowthGroup = 2
                    Case 1
                        .GrowthGroup = 0
                    Case 2
                        .GrowthGroup = 5
                    Case 3
                        .GrowthGroup = 3
                    Case 4
                        .GrowthGroup = 1
                    Case 5
                        .GrowthGroup = 4
                End Select
                .EggGroup1 = SpeciesData(20)
                .EggGroup2 = SpeciesData(21)
                .Ability1 = SpeciesData(22)
                .Ability2 = SpeciesData(23)
                .mColor = SpeciesData(24)
                ' The color code is narrowed to Byte before the dpColors lookup, and a code above
                ' 255 makes CByte throw.
                .Color = dpColors(CByte(mColor))

            End With
        End Sub
    End Structure
    ''' <summary>
    ''' The declared sizes add up to 136 bytes through Unused5, the size of a boxed record. The
    ''' party fields bring the total to 236, the size PartyPokemon reads. Field order and SizeConst
    ''' values must stay as they are for RawDeserialize to line up.
    ''' </summary>
    <Serializable()> Public Structure Pokemon
        Public PID As UInteger
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=2)> Private Unused1() As Byte
        Private Checksum As UShort
#Region "Blocks A and B"
        Private mSpeciesID As UShort
        Private mItem As UShort
        Private mTID As UShort
        Private mSID As UShort
        Public EXP As UInteger
        Public Tameness As Byte
        Private mAbility As Byte
        Private mMarkings As Byte
        Private mCountry As Byte
        Public HPEV As Byte
        Public AtkEV As Byte
        Public DefEV As Byte
        Public SpdEV As Byte
        Public SPAtkEV As Byte
        Public SPDefEV As Byte
        Private mCool, mBeauty, mCute, mSmart, mTough, mSheen As Byte
        Private mSRibbon1, mSRibbon2 As UShort
        Private mMove1, mMove2, mMove3, mMove4 As UShort
        Private mM1PP, mM2PP, mM3PP, mM4PP As Byte
        Private mM1PPUp, mM2PPUp, mM3PPUp, mM4PPUp As Byte
        Private mIVsAndEtc As UInteger
        Private mHRibbon1, mHRibbon2 As UShort
        Private mFormes As UShort
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=2)> Private Unused2() As Byte
        Private mPlatEggMet, mPtMet As UShort
#End Region
#Region "Blocks C and D"
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=22)> Private mNickname() As Byte
        Private Unused3 As Byte
        Private mHometown As Byte
        Private mSRibbon3, mSRibbon4 As UShort
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=4)> Private Unused4() As Byte
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=16)> Private mOTName() As Byte
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=3)> Private mEggDate() As Byte
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=3)> Private mMetDate() As Byte
        Private mDPEggMet As UShort
        Private mDPMet As UShort
        Private mPKRS As Byte
        Private mBall As Byte
        Private mMetLevelEtc As Byte
        Private mEncounter As Byte
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=2)> Private Unused5() As Byte
#End Region
#Region "Party data"
        Private mAilment As Byte
        Private UnknownFlags As Byte
        Private Unknown As UShort
        Private mLevel As Byte
        Private Capsule As Byte
        Private mCurHP, mMaxHP As UShort
        Private mAtk, mDef, mSpd, mSpAtk, mSpDef As UShort
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=80)> Private UnknownS() As Byte
#End Region
        Public ReadOnly Property Nickname() As String
            Get
                InitializeDictionaries()
                Return PKMBytesToString(mNickname)
            End Get
        End Property
        Public ReadOnly Property Trainer() As mTrainer
            Get
                ' Bit 7 of mMetLevelEtc gives the trainer gender; for example, &H85 yields Female.
                Dim Gender As New BitArray(BitConverter.GetBytes(CShort(mMetLevelEtc)))
                Dim GenderValue As Byte = Genders.Male
                If Gender(7) = True Then GenderValue = Genders.Female
                Return New mTrainer(mOTName, New mGender(GenderValue), mTID, mSID)
            End Get
        End Property
        Public ReadOnly Property Gender() As mGender
            Get
                ' Bit 1 of mFormes wins over bit 2. For example, mFormes = 4 gives Genderless and
                ' mFormes = 6 gives Female.
                Dim _gen As New BitArray(BitConverter.GetBytes(mFormes))
                If _gen(1) = True Then Return New mGender(Genders.Female)
                If _gen(2) = True Then Return New mGender(Genders.Genderless)
                Return New mGender(Genders.Male)
            End Get
        End Property
        Public ReadOnly Property Species() As mSpecies
            Get
                Return New mSpecies(mSpeciesID)
            End Get
        End Property
        Public ReadOnly Property Moves() As mMoves()
            Get
                InitializeDictionaries()
                Dim KnownMoves(3) As mMoves
                ' Each move ID is looked up in dPKMMoves and paired with the PP byte in the same
                ' position.
                KnownMoves(0).Name = dPKMMoves.Item(mMove1)
                KnownMoves(0).CurrentPP = mM1PP
                KnownMoves(1).Name = dPKMMoves.Item(mMove2)
                KnownMoves(1).CurrentPP = mM2PP
                KnownMoves(2).Name = dPKMMoves.Item(mMove3)
                KnownMoves(2).CurrentPP = mM3PP
                KnownMoves(3).Name = dPKMMoves.Item(mMove4)
                KnownMoves(3).CurrentPP = mM4PP
                Return KnownMoves
            End Get
        End Property
        Public ReadOnly Property Level() As Byte
            Get
                Dim i As Byte
                InitializeDictionaries()
                ' Returns the first row i whose LevelTable threshold, in this species' growth
                ' column, exceeds EXP, or 100 if none does. For example, if EXP is at least the
                ' values in rows 0 to 4 but below row 5, the result is 5.
                For i = 0 To 99
                    ' BaseStats.GrowthGroup is the remapped group from mBaseStats and serves as
                    ' the table column, so each iteration also builds that species' base stats.
                    If EXP < LevelTable(i, BaseStats.GrowthGroup) Then
                        Return i
                    End If
                Next
                Return 100
            End Get
        End Property

        Public ReadOnly Property Nature() As mNatures
            Get
                ' The nature is built from the PID alone.
                Return New mNatures(PID)
            End Get
        End Property
        Public ReadOnly Property Item() As mItems
            Get
                InitializeDictionaries()
                Return New mItems(mItem)
            End Get
        End Property
        Public ReadOnly Property Ball() As mItems
            Get
                InitializeDictionaries()
                Return New mItems(mBall)
            End Get
        End Property
        Public ReadOnly Property Markings() As BitArray
            Get
                ' The byte is widened to 16 bits and cut down to the lowest 6, one bit per
                ' marking; for example, mMarkings = 5 sets markings 0 and 2.
                Dim _mark As New BitArray(BitConverter.GetBytes(CShort(mMarkings)))
                _mark.Length = 6 'only 6 markings
                Return _mark
            End Get
        End Property
        Public ReadOnly Property ContestStats() As mContestStats
            Get
                Return New mContestStats(mCool, mBeauty, mCute, mSmart, mTough, mSheen)
            End Get
        End Property
        Public ReadOnly Property DateMet() As DateTime
            Get
                ' The year byte is an offset added to 2000, while month and day are stored as
                ' plain values. A month or day outside the valid range makes the DateTime
                ' constructor throw.
                Return New DateTime(2000 + mMetDate(0), mMetDate(1), mMetDate(2))
            End Get
        End Property
        Public ReadOnly Property BaseStats() As mBaseStats
            Get
                Return New mBaseStats(Species.ID)
            End Get
        End Property
        Public ReadOnly Property IVs() As mIVs
            Get
                Dim newIVs As New mIVs
                ' For example, mIVsAndEtc = &H3E0 sets only bits 5 to 9, giving Attack 31 and
                ' every other IV 0. Bits 30 and 31 are not read here.
                For i = 2 To 7
                    ' IV number i - 2 is bits 5 * (i - 2) to 5 * (i - 2) + 4, HP first.
                    Dim IV As Byte = (mIVsAndEtc >> (5 * (i - 2))) And 31
                    Select Case i
                        Case 2 : newIVs.HP = IV
                        Case 3 : newIVs.Attack = IV
                        Case 4 : newIVs.Defense = IV
                        Case 5 : newIVs.Speed = IV
                        Case 6 : newIVs.SpAttack = IV
                        Case 7 : newIVs.SpDefense = IV
                    End Select
                Next
                Return newIVs
            End Get
        End Property
        Public ReadOnly Property BattleStats() As mBattleStats
            Get
                Dim stats As New mBattleStats
                ' These values come from the party-only fields after Unused5, not from base stats
                ' or IVs.
                stats.Level = mLevel
                stats.CurrentHP = mCurHP
                stats.MaxHP = mMaxHP
                stats.Attack = mAtk
                stats.Defense = mDef
                stats.Speed = mSpd
                stats.SpAttack = mSpAtk
                stats.SpDefense = mSpDef
                Return stats
            End Get
        End Property
        Public Sub Export(ByVal FileName As String)
            ' FileMode.Create replaces any existing file. A file that can't be written throws to the caller.
            Using fs As FileStream = New FileStream(FileName, FileMode.Create, FileAccess.Write)
                Using bw As BinaryWriter = New BinaryWriter(fs)
                    ' Writes the structure as RawSerialize returns it, without the EncryptPokemon
                    ' step that AddPokemon applies.
                    bw.Write(RawSerialize(Me))
                End Using
            End Using
        End Sub
    End Structure
End Class
