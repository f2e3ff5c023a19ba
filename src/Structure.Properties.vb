' Small value types that wrap raw record fields and give them readable names. They store only the
' raw value. Nature and gender names come from the Natures and Genders enums. Species and item
' names come from lookup tables, and the trainer name from the text decoder, each resolved at read
' time.
Partial Public Class PokemonLib

    Public Structure mNatures
        Private mValue As Byte

        Public Sub New(ByVal Index As UInt32)
            ' Any UInt32 folds into 0–24, the range of Natures, so the result always fits the Byte
            ' field. For example, 27 gives 2 (Brave) and 100 gives 0 (Hardy).
            mValue = Index Mod 25
        End Sub

        Public ReadOnly Property Value() As UInt32
            Get
                Return mValue
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                ' GetName matches Value against the enum's implicit numbers, so the Natures
                ' members must keep their listed order.
                Return [Enum].GetName(GetType(Natures), Value)
            End Get
        End Property
    End Structure

    Public Structure mSpecies
        Private mID As Integer

        Public Sub New(ByVal NationalID As Integer)
            mID = NationalID
        End Sub

        Public ReadOnly Property ID() As Integer
            Get
                Return mID
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                InitializeDictionaries()
                ' CUShort raises OverflowException for an ID below 0 or above 65535 before the
                ' dictionary is consulted.
                Return dPKMSpecies(CUShort(ID))
            End Get
        End Property
    End Structure

    Public Structure mItems
        Private mValue As UInt16

        Public Sub New(ByVal Index As UInt16)
            mValue = Index
        End Sub

        Public ReadOnly Property Value() As UInt16
            Get
                Return mValue
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                InitializeDictionaries()
                Return dPKMItems(Value)
            End Get
        End Property
    End Structure

    Public Structure mGender
        Private mName As String
        Private mValue As Byte

        Public Sub New(ByVal Index As Byte)
            mValue = Index
        End Sub

        ''' <summary>
        ''' The stored byte is returned as a Genders value. Bytes other than 0–2 still convert, but
        ''' Name then finds no member and returns Nothing.
        ''' </summary>
        Public ReadOnly Property Value() As Genders
            Get
                Return mValue
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return [Enum].GetName(GetType(Genders), Value)
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Holds the encoded name bytes and decodes them on each Name read. The array is kept by
    ''' reference, so later changes to the caller's array show in Name.
    ''' </summary>
    Public Structure mTrainer
        Private mTrName As Byte()
        Private mTrGender As mGender
        Private mTrID As UInt16
        Private mTrSID As UInt16

        Public Sub New(ByVal TrNameData As Byte(), ByVal TrGender As mGender, ByVal TrID As UInt16, ByVal TrSID As UInt16)
            mTrName = TrNameData
            mTrGender = TrGender
            mTrID = TrID
            mTrSID = TrSID
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return PKMBytesToString(mTrName)
            End Get
        End Property

        Public ReadOnly Property Gender() As mGender
            Get
                Return mTrGender
            End Get
        End Property

        Public ReadOnly Property ID() As UInt16
            Get
                Return mTrID
            End Get
        End Property

        Public ReadOnly Property SID() As UInt16
            Get
                Return mTrSID
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Six byte-sized contest values set together through the constructor; the fields stay public
    ''' and writable.
    ''' </summary>
    Public Structure mContestStats
        Public Cool As Byte
        Public Beauty As Byte
        Public Cute As Byte
        Public Smart As Byte
        Public Tough As Byte
        Public Sheen As Byte

        Public Sub New(ByVal mCool As Byte, ByVal mBeauty As Byte, ByVal mCute As Byte, ByVal mSmart As Byte, ByVal mTough As Byte, ByVal mSheen As Byte)
            Cool = mCool
            Beauty = mBeauty
            Cute = mCute
            Smart = mSmart
            Tough = mTough
            Sheen = mSheen
        End Sub
    End Structure

    Public Enum Genders
        Male = 0
        Female = 1
        Genderless = 2
    End Enum

    ''' <summary>
    ''' The 25 natures in the game's order; a Pokemon's nature is its PID Mod 25.
    ''' </summary>
    Public Enum Natures
        Hardy
        Lonely
        Brave
        Adamant
        Naughty
        Bold
        Docile
        Relaxed
        Impish
        Lax
        Timid
        Hasty
        Serious
        Jolly
        Naive
        Modest
        Mild
        Quiet
        Bashful
        Rash
        Calm
        Gentle
        Sassy
        Careful
        Quirky
    End Enum

    Public Structure mMoves
        Public Name As String
        Public CurrentPP As Byte
    End Structure

    Public Structure mIVs
        Public HP, Attack, Defense, Speed, SpAttack, SpDefense As Byte
    End Structure

    Public Structure mBattleStats
        Public Level As Byte
        Public CurrentHP, MaxHP, Attack, Defense, Speed, SpAttack, SpDefense As UShort
    End Structure

End Class
