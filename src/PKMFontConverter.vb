Imports System.Collections.Generic
''' <summary>
''' Converts Western Character Code to the standard font used by Pokemon Generation 4
''' </summary>
Partial Public Class PKMFontConverter
    ''' <summary>
    ''' Both tables are Shared, so every instance reads the same lookups.
    ''' </summary>
    ''' <value>
    ''' PKM Raw {Key} = Unicode {Value}
    ''' </value>
    Shared mPKMFontConverter As New Dictionary(Of Int32, Int32)
    ''' <summary>
    ''' This is the reverse of mPKMFontConverter: Unicode {Key} = PKM raw {Value}.
    ''' </summary>
    Shared mRevPKMFont As New Dictionary(Of Int32, Int32)

    ''' <summary>
    ''' Converts Unicode value to a PokemonCharCode
    ''' </summary>
    Public Function UnicodeToPKM(ByVal _Unicode As Int32) As Int32

        Dim Result As Int32
        ' TryGetValue leaves Result at zero when the key is missing, so unmapped codes return 0.
        mRevPKMFont.TryGetValue(_Unicode, Result)
        Return Result
    End Function
    ''' <summary>
    ''' Converts PokemonCharCode to the Unicode Value
    ''' </summary>
    Public Function PKMToUnicode(ByVal _PKM As Int32) As Int32

        Dim Result As Int32
        ' An unknown character code likewise returns 0.
        mPKMFontConverter.TryGetValue(_PKM, Result)
        Return Result
    End Function

    Public Sub New()
        DictionaryInitialize()
    End Sub
End Class
