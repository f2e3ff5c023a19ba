' Loads lookup tables from embedded text resources into shared dictionaries and a level table,
' once per process. ReadDataFile turns a resource into lines, and FillNames keys each line by its
' position. InitializeDictionaries fills the species, move, item, base-stat and EXP tables plus
' the short color, avatar and wallpaper lists, then sets the flag that makes later calls return at
' once.
Option Explicit On
Option Strict On

Imports System
Imports System.Security.Cryptography

Partial Public Class PokemonLib

    ''' <summary>
    ''' Stays Nothing until InitializeDictionaries builds it as 100 rows by 6 columns.
    ''' </summary>
    Private Shared LevelTable(,) As Integer

#Region "Private Declarations"
    Private Shared mDictionariesInitialized As Boolean = False

    Private Shared dPKMMoves As New Dictionary(Of UInt16, String)
    Private Shared dPKMSpecies As New Dictionary(Of UInt16, String)
    Private Shared dPKMBaseStats As New Dictionary(Of UInt16, UInt16())
    Private Shared dPKMItems As New Dictionary(Of UInt16, String)
    Private Shared dpAvatars As New Dictionary(Of Byte, String)
    Private Shared dpColors As New Dictionary(Of Byte, Color)
    Private Shared dpWallpapers As New Dictionary(Of Byte, String)

    Private Shared TextConverter As New PKMFontConverter

#End Region

    ''' <summary>
    ''' The lines of a data file embedded in the library (the project's Data folder).
    ''' </summary>
    Friend Shared Function ReadDataFile(ByVal FileName As String) As String()
        Using Reader As New IO.StreamReader(GetType(PokemonLib).Assembly.GetManifestResourceStream(FileName))
            ' TrimEnd drops trailing line feeds so a file ending in a newline gives no empty last
            ' entry; splitting on Lf alone leaves any carriage return at the end of each line.
            Return Reader.ReadToEnd().TrimEnd(ControlChars.Lf).Split(ControlChars.Lf)
        End Using
    End Function

    ''' <summary>
    ''' Line N of the file is the name of index N.
    ''' </summary>
    Private Shared Sub FillNames(ByVal Names As Dictionary(Of UInt16, String), ByVal FileName As String)
        Dim Lines As String() = ReadDataFile(FileName)
        For i As Integer = 0 To Lines.Length - 1
            ' CUShort throws OverflowException past 65,535, so a file may hold at most 65,536
            ' lines.
            Names(CUShort(i)) = Lines(i)
        Next
    End Sub

    ''' <summary>
    ''' Fills the shared tables once: the big ones from the embedded data files, the short lists
    ''' from the save format.
    ''' </summary>
    Private Shared Sub InitializeDictionaries()
        If mDictionariesInitialized Then Return
        FillNames(dPKMSpecies, "Species.txt")
        FillNames(dPKMMoves, "Moves.txt")
        FillNames(dPKMItems, "Items.txt")
        Dim Lines As String() = ReadDataFile("BaseStats.txt")
        For i As Integer = 0 To Lines.Length - 1
            ' Each line is a list of comma-separated unsigned values; a blank or non-numeric field
            ' makes UShort.Parse throw, leaving the flag false so the next call starts over and
            ' overwrites entries already set.
            dPKMBaseStats(CUShort(i)) = Array.ConvertAll(Lines(i).Split(","c), Function(v) UShort.Parse(v))
        Next
        ' Row i holds the EXP needed for level i + 1, one column per growth group.
        Lines = ReadDataFile("LevelTable.txt")
        ' Bounds 99 and 5 give 100 rows and 6 columns, so the file needs at least 100 lines of at
        ' least 6 fields each or the reads below throw.
        LevelTable = New Integer(99, 5) {}
        For i As Integer = 0 To 99
            Dim Row As String() = Lines(i).Split(","c)
            For g As Integer = 0 To 5
                LevelTable(i, g) = Integer.Parse(Row(g))
            Next
        Next
        Dim ColorList As Color() = {Color.Red, Color.Blue, Color.Yellow, Color.Green, Color.Black, Color.Brown, Color.Purple, Color.Gray, Color.White, Color.Pink}
        For i As Integer = 0 To ColorList.Length - 1
            dpColors(CByte(i)) = ColorList(i)
        Next
        ' Codes and names pair by position, so both arrays must keep the same length and order.
        Dim AvatarCodes As Byte() = {&H3, &H5, &H6, &H7, &HB, &HD, &HE, &H1F, &H23, &H25, &H2A, &H32, &H33, &H3E, &H3F, &H46}
        Dim AvatarNames As String() = {"School Kid", "Bug Catcher", "Lass", "Battle Girl", "Ace Trainer ♂", "Beauty", "Ace Trainer ♀", "Roughneck", "Idol", "Socialite", "Cowgirl", "Ruin Maniac", "Black Belt", "Rich Boy", "Lady", "Psychic"}
        For i As Integer = 0 To AvatarCodes.Length - 1
            dpAvatars(AvatarCodes(i)) = AvatarNames(i)
        Next
        Dim WallpaperNames As String() = {"Forest", "City", "Desert", "Savanna", "Crag", "Volcano", "Snow", "Cave", "Beach", "Seafloor", "River", "Sky", "Poké Center", "Machine", "Checks", "Simple", "Space", "Backyard", "Nostalgic", "Torchic", "Trio", "PikaPika", "Legend", "Team Galactic"}
        For i As Integer = 0 To WallpaperNames.Length - 1
            ' The key is the list position, 0 through 23.
            dpWallpapers(CByte(i)) = WallpaperNames(i)
        Next
        ' Set only after every table is filled, so any earlier exception leaves it false.
        mDictionariesInitialized = True
    End Sub

End Class
