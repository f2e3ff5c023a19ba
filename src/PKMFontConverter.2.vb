Partial Public Class PKMFontConverter

#Region "Fields"
#End Region

#Region "Methods"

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
