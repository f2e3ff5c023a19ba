Partial Public Class PKMFontConverter

#Region "Fields"
#End Region

#Region "Methods"

    ''' <summary>
    ''' Fills both tables from Charset.tsv, embedded in the library: game code, character and
    ''' Unicode value, in hex, one character a line.
    ''' </summary>
    Private Sub DictionaryInitialize()
        For Each Line In PokemonLib.ReadDataFile("Charset.tsv").Skip(1)
            Dim Fields As String() = Line.Split(ControlChars.Tab)
            Dim Code As Int32 = Convert.ToInt32(Fields(0), 16)
            Dim Unicode As Int32 = Convert.ToInt32(Fields(2), 16)
            mPKMFontConverter(Code) = Unicode
            mRevPKMFont(Unicode) = Code
        Next
    End Sub

    Private Sub DictionaryDispose()
        ' ToList snapshots the entries, since removing from a Dictionary during enumeration throws
        ' InvalidOperationException.
        For Each value In mPKMFontConverter.ToList()
            mPKMFontConverter.Remove(value.Key)
        Next

        For Each value In mRevPKMFont.ToList()
            mRevPKMFont.Remove(value.Key)
        Next

    End Sub
#End Region

End Class
