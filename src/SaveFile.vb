' Exposes a save file's current general, storage and hall of fame blocks, and reads trainer data
' out of the current general block. The six block fields are Shared, so every SaveFile value reads
' and writes the same current and backup copies, and they must be filled before any property here
' is read. SaveData puts fresh checksums in the general and storage footers and writes both blocks
' back into the slots GetBlocks marks as current. It then serializes the whole structure and keeps
' the first 524,288 bytes. Party entries and the signature are decoded from raw byte arrays held
' in the general block.
Partial Public Class PokemonLib
    Partial Public Structure SaveFile
        <NonSerialized()> Private Shared mGenCur As mGeneralBlock
        <NonSerialized()> Private Shared mGenBack As mGeneralBlock
        <NonSerialized()> Private Shared mStoCur As mStorageBlock
        <NonSerialized()> Private Shared mStoBack As mStorageBlock
        <NonSerialized()> Private Shared mHoFCur As mHallOfFameBlock
        <NonSerialized()> Private Shared mHoFBack As mHallOfFameBlock
#Region "Initializers"
        ''' <summary> Gets the serialized bytes for the savefile </summary>
        Public Function SaveData() As Byte()
            ' Byte 0 picks the general slot and byte 1 the storage slot. A value of 0 means the
            ' first copy and 1 the second; any other value leaves both copies unchanged.
            Dim CurrentBlocks As Byte() = Me.GetBlocks
            Dim General As mGeneralBlock = Me.GeneralBlock
            Dim Storage As mStorageBlock = Me.StorageBlock
            ' Footers are structures, so the checksum is set on a copy. That copy is assigned back
            ' to the block, and the block back to the shared field; skipping either assignment
            ' drops the new checksum.
            Dim fgen As GeneralFooter = Me.GeneralBlock.Footer
            Dim fstor As GeneralFooter = Me.StorageBlock.Footer

            fgen.Checksum = SaveBlockChecksums(General)
            General.Footer = fgen
            mGenCur = General

            fstor.Checksum = SaveBlockChecksums(Storage)
            Storage.Footer = fstor
            mStoCur = Storage

            ' Only the slot marked current is overwritten, so the other copy keeps its earlier
            ' contents. For example, CurrentBlocks = {1, 0} updates General2 and Storage1.
            If CurrentBlocks(0) = 0 Then General1 = mGenCur
            If CurrentBlocks(0) = 1 Then General2 = mGenCur
            If CurrentBlocks(1) = 0 Then Storage1 = mStoCur
            If CurrentBlocks(1) = 1 Then Storage2 = mStoCur

            ' The serialized structure is copied into a fixed array of 524,288 bytes, so
            ' RawSerialize must return at least that many bytes, and anything beyond is dropped.
            Dim rsave As Byte() = RawSerialize(Me)
            Dim SaveBytes(524287) As Byte
            For s = 0 To 524287
                SaveBytes(s) = rsave(s)
            Next
            Return SaveBytes
        End Function
        Public ReadOnly Property GeneralBlock() As mGeneralBlock
            Get
                Return mGenCur
            End Get
        End Property
        Public ReadOnly Property StorageBlock() As mStorageBlock
            Get
                Return mStoCur
            End Get
        End Property
        Public ReadOnly Property HallOfFameBlock() As mHallOfFameBlock
            Get
                Return mHoFCur
            End Get
        End Property
        Private ReadOnly Property GeneralBlockCurrent() As mGeneralBlock
            Get
                Return mGenCur
            End Get
        End Property
        Private ReadOnly Property GeneralBlockBackup() As mGeneralBlock
            Get
                Return mGenBack
            End Get
        End Property
        Private Property StorageBlockCurrent() As mStorageBlock
            Get
                Return mStoCur
            End Get
            Set(ByVal value As mStorageBlock)
                mStoCur = value
            End Set
        End Property
        Private Property StorageBlockBackup() As mStorageBlock
            Get
                Return mStoBack
            End Get
            Set(ByVal value As mStorageBlock)
                mStoBack = value
            End Set
        End Property
        Private ReadOnly Property HallOfFameBlockCurrent() As mHallOfFameBlock
            Get
                Return mHoFCur
            End Get
        End Property
        Private ReadOnly Property HallOfFameBlockBackup() As mHallOfFameBlock
            Get
                Return mHoFBack
            End Get
        End Property
#End Region
#Region "GENERAL BLOCK"
        Public ReadOnly Property AdventureStarted() As DateTime
            Get
                Return EpochToDateTime(CInt(GeneralBlockCurrent.adStartDate))
            End Get
        End Property
        Public ReadOnly Property LeagueChampDate() As DateTime
            Get
                Return EpochToDateTime(CInt(GeneralBlockCurrent.leagueBeatDate))
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return PKMBytesToString(GeneralBlockCurrent.trName)
            End Get
        End Property
        Public ReadOnly Property TrainerID() As UShort
            Get
                Return GeneralBlockCurrent.trID
            End Get
        End Property
        Public ReadOnly Property TrainerSID() As UShort
            Get
                Return GeneralBlockCurrent.trSID
            End Get
        End Property
        Public ReadOnly Property Money() As UInteger
            Get
                Return GeneralBlockCurrent.trMoney
            End Get
        End Property
        Public ReadOnly Property Gender() As mGender
            Get
                With GeneralBlockCurrent
                    Return New mGender(.trGender)
                End With

            End Get
        End Property
        Public ReadOnly Property PartyPokemon() As Pokemon()
            Get
                ' Party records are 236 bytes each, stored back to back in ptPKM, so the third
                ' record starts at 472.
                Dim PartylstIndex As Integer = 0
                Dim Party(5) As Pokemon
                With GeneralBlockCurrent
                    ' numPtPKM sets how many records are decoded, and a count of zero skips the
                    ' loop. Party always has six entries, so slots past the count keep default
                    ' Pokemon values.
                    For Count = 0 To .numPtPKM - 1
                        Dim pkm(235) As Byte
                        Array.Copy(.ptPKM, PartylstIndex, pkm, 0, 236)
                        ' Decrypt_Data runs before UnShuffleBytes. Party(0) only supplies the
                        ' target type for RawDeserialize.
                        pkm = UnShuffleBytes(Decrypt_Data(pkm))
                        Party(Count) = RawDeserialize(pkm, Party(0).GetType)
                        pkm = Nothing
                        PartylstIndex += 236
                    Next
                End With
                Return Party
            End Get
        End Property
        Public ReadOnly Property RivalName() As String
            Get
                Return PKMBytesToString(GeneralBlockCurrent.trRivalName)
            End Get
        End Property
        Public ReadOnly Property Avatar() As String
            Get
                ' Any exception from the avatar lookup makes this return an empty string.
                InitializeDictionaries()
                Try
                    Return dpAvatars(GeneralBlockCurrent.trAvatar)
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property
        Public ReadOnly Property StarterPokemon() As String
            Get
                InitializeDictionaries()
                ' Unlike Avatar, a failed species lookup is not caught here and reaches the
                ' caller.
                Return dPKMSpecies(GeneralBlockCurrent.trStarter)
            End Get
        End Property


        Private ReadOnly Property UnknownPokemon() As Pokemon
            Get
                ' trUnknownPKM is deserialized as stored, without the Decrypt_Data and
                ' UnShuffleBytes steps that PartyPokemon applies.
                Dim GPKM As New Pokemon()
                Return RawDeserialize(GeneralBlockCurrent.trUnknownPKM, GPKM.GetType())
            End Get
        End Property
        Public ReadOnly Property Map() As mMap
            Get
                With GeneralBlockCurrent
                    Return New mMap(.trMapID, .trMapX, .trMapY, .trMapZ)
                End With
            End Get
        End Property
        Public ReadOnly Property Playtime() As TimeSpan
            Get
                With GeneralBlockCurrent
                    Return New TimeSpan(.mPlayHrs, .mPlayMin, .mPlaySec)
                End With
            End Get
        End Property
    ''' <summary>
    ''' Creates a Trainer Card Signature Bitmap
    ''' </summary>
        Public ReadOnly Property Signature() As Bitmap
            Get
                ' The 192 by 64 image takes one bit per pixel from TCardSig, read as 8 bands of
                ' 192 bytes. Set bits become black, and clear bits leave the pixel at the bitmap's
                ' initial color.
                Dim Bmp As New Bitmap(192, 64)
                Dim x As Integer
                Dim y As Integer
                Dim yy As Integer
                Dim SigPixel As BitArray
                Dim currentByte As Integer = 0
                Dim currentBit As Integer = 0
                For yy = 0 To 7
                    ' Within a band, each byte is one 8-pixel row of an 8 by 8 tile. Eight
                    ' consecutive bytes fill a tile before moving right, giving 24 tiles across.
                    For currentIndex = (0 + (yy * 192)) To (191 + (yy * 192))
                        Dim mdata(0) As Byte
                        mdata(0) = GeneralBlock.TCardSig(currentIndex)
                        SigPixel = New BitArray(mdata)
                        ' BitArray puts the least significant bit first, so bit 0 is the leftmost
                        ' pixel of the row.
                        For bitIndex As Integer = 0 To 7 Step 1 'Byte
                            x = (currentByte * 8) + bitIndex
                            If SigPixel(bitIndex) Then Bmp.SetPixel(x, y + (8 * yy), Color.Black)
                        Next
                        ' currentBit counts bytes within the band; y is the row inside the tile
                        ' and currentByte is the tile column. Example: the byte at band index 9 is
                        ' drawn with y = 1 and currentByte = 1, covering pixels x 8 to 15 on row 1
                        ' of the band.
                        currentBit += 1
                        y = currentBit Mod 8
                        If (currentBit Mod 8 = 0) Then currentByte += 1
                    Next
                    ' Resetting the counters starts each band at the left edge, and the 8 * yy
                    ' offset places it 8 rows lower.
                    currentBit = 0
                    currentByte = 0
                    y = 0
                Next
                Return Bmp
            End Get
        End Property
#End Region
    End Structure
End Class
