Imports System.Collections.Generic
Partial Public Class PKMFontConverter
    ''' <summary>
    ''' Both tables are Shared, so every instance reads the same lookups.
    ''' </summary>
    Shared mPKMFontConverter As New Dictionary(Of Int32, Int32)
    Shared mRevPKMFont As New Dictionary(Of Int32, Int32)

    Public Function UnicodeToPKM(ByVal _Unicode As Int32) As Int32

        Dim REsult As Int32
        ' TryGetValue leaves REsult at zero when the key is missing, so unmapped codes return 0.
        mRevPKMFont.TryGetValue(_Unicode, REsult)
        Return REsult
    End Function
    Public Function PKMToUnicode(ByVal _PKM As Int32) As Int32

        Dim REsult As Int32
        mPKMFontConverter.TryGetValue(_PKM, REsult)
        Return REsult
    End Function

    Public Sub New()
        DictionaryInitialize()
    End Sub
End Class
