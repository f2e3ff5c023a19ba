' Paints a spotted sprite from a PID. GetPKMSpindaSpots slices the PID into eight 4-bit fields
' that place four spot masks. RenderSpindaSprite then lays each mask over the blank sprite in
' turn. It recolours only cream and yellow pixels, and only where the mask pixel matches the
' sprite's mouth colour. Outline, the other body colours and any unrecognised colour stay
' unchanged.
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Array

Partial Public Class PokemonLib


#Region "Spinda Spot Locator Functions"
    ''' <summary>
    ''' DecToBin returns 32 digits with bit 31 first, so Substring(28, 4) is the lowest nibble, and
    ''' each earlier slice is the next higher one. Each field is 0–15 before its offset. For PID
    ''' 0x12345678, spot 1 lands at (8, 7), spot 2 at (30, 7), spot 3 at (7, 21) and spot 4 at (17,
    ''' 19).
    ''' </summary>
    Private Function GetPKMSpindaSpots(ByVal PID As UInt32) As Integer(,)
        Dim SpotLocations(3, 1) As Integer
        Dim TempString As String = DecToBin(PID, 32)

        'Spot 1 X
        SpotLocations(0, 0) = Convert.ToInt16(TempString.Substring(28, 4), 2)
        'Spot 1 Y
        SpotLocations(0, 1) = Convert.ToInt16(TempString.Substring(24, 4), 2)
        'Spot 2 X
        SpotLocations(1, 0) = Convert.ToInt16(TempString.Substring(20, 4), 2) + 24
        'Spot 2 Y
        SpotLocations(1, 1) = Convert.ToInt16(TempString.Substring(16, 4), 2) + 2
        'Spot 3 X
        SpotLocations(2, 0) = Convert.ToInt16(TempString.Substring(12, 4), 2) + 3
        'Spot 3 Y
        SpotLocations(2, 1) = Convert.ToInt16(TempString.Substring(8, 4), 2) + 18
        'Spot 4 X
        SpotLocations(3, 0) = Convert.ToInt16(TempString.Substring(4, 4), 2) + 15
        'Spot 4 Y
        SpotLocations(3, 1) = Convert.ToInt16(TempString.Substring(0, 4), 2) + 18

        Return SpotLocations
    End Function

#End Region

#Region "Spinda Imaging Functions"
    Public Function RenderSpindaSprite(ByVal BlankSprite As Bitmap, _
                                ByVal Spot1 As Bitmap, ByVal Spot2 As Bitmap, _
                                ByVal Spot3 As Bitmap, ByVal Spot4 As Bitmap, _
                                ByVal PID As UInt32, Optional ByVal Shiny As Boolean = False) As Image

        ' A pixel is recognised only by an exact ARGB match with these constants, alpha included.
        Dim Outline As Color = Color.FromArgb(255, 16, 16, 16)
        Dim Black As Color = Color.FromArgb(255, 0, 0, 0)
        Dim DarkBrown As Color = Color.FromArgb(255, 115, 82, 65)
        Dim Brown As Color = Color.FromArgb(255, 123, 65, 49)
        Dim Cream As Color = Color.FromArgb(255, 230, 213, 164)
        Dim Yellow As Color = Color.FromArgb(255, 205, 164, 115)
        Dim Pink As Color = Color.FromArgb(255, 230, 98, 115)

        ' Both colours are sampled before any painting, so they come from the unmodified sprite.
        Dim MouthColor As Color = BlankSprite.GetPixel(7, 37)
        Dim NoseColor As Color = BlankSprite.GetPixel(30, 45)

        ' Rows 0–3 are spots 1–4, with column 0 as X and column 1 as Y. Mask pixel (0, 0) lands on
        ' that point.
        Dim SpotLocations As Integer(,) = GetPKMSpindaSpots(PID)

        'Render Backsprite for Spot 1
        ' The caller's bitmap itself is painted and returned, not a copy, so later spots read
        ' pixels already painted by earlier ones. BlankSprite must cover every spot start plus
        ' the spot size; spot 2 can start at x = 39.
        For i As Integer = 0 To Spot1.Width - 1
            For a As Integer = 0 To Spot1.Height - 1
                ' Select Case takes the first case that matches. A pixel equal to MouthColor is
                ' therefore left alone, even if it also equals Cream or Yellow, and the empty
                ' cases leave their colours unchanged.
                Select Case BlankSprite.GetPixel(i + SpotLocations(0, 0), a + SpotLocations(0, 1))
                    Case Outline
                    Case Black
                    Case DarkBrown
                    Case Brown
                    Case MouthColor
                    Case Cream
                        ' The mask marks its spot with pixels of the mouth colour; a mask pixel of
                        ' any other colour paints nothing.
                        If Spot1.GetPixel(i, a) = MouthColor Then
                            BlankSprite.SetPixel(i + SpotLocations(0, 0), a + SpotLocations(0, 1), MouthColor)
                        End If
                    Case Yellow
                        If Spot1.GetPixel(i, a) = MouthColor Then
                            BlankSprite.SetPixel(i + SpotLocations(0, 0), a + SpotLocations(0, 1), NoseColor)
                        End If
                    Case Pink
                End Select
            Next
        Next

        'Render Backsprite for Spot 2
        For i As Integer = 0 To Spot2.Width - 1
            For a As Integer = 0 To Spot2.Height - 1
                Select Case BlankSprite.GetPixel(i + SpotLocations(1, 0), a + SpotLocations(1, 1))
                    Case Outline
                    Case Black
                    Case DarkBrown
                    Case Brown
                    Case MouthColor
                    Case Cream
                        If Spot2.GetPixel(i, a) = MouthColor Then
                            BlankSprite.SetPixel(i + SpotLocations(1, 0), a + SpotLocations(1, 1), MouthColor)
                        End If
                    Case Yellow
                        If Spot2.GetPixel(i, a) = MouthColor Then
                            BlankSprite.SetPixel(i + SpotLocations(1, 0), a + SpotLocations(1, 1), NoseColor)
                        End If
                    Case Pink
                End Select
            Next
        Next

        'Render Backsprite for Spot 3
        For i As Integer = 0 To Spot3.Width - 1
            For a As Integer = 0 To Spot3.Height - 1
                ' Spots 3 and 4 paint only rows up to 40, and on row 40 only at x above 17. For
                ' example, spot 3 starting at y 33 with an 8-row mask reaches row 40. There, pixel
                ' (15, 40) is skipped and (18, 40) is painted, and rows 41 and below never change.
                Select Case BlankSprite.GetPixel(i + SpotLocations(2, 0), a + SpotLocations(2, 1))
                    Case Outline
                    Case Black
                    Case DarkBrown
                    Case Brown
                    Case MouthColor
                    Case Cream
                        If a + SpotLocations(2, 1) <= 40 Then
                            If a + SpotLocations(2, 1) = 40 And i + SpotLocations(2, 0) <= 17 Then
                                'wala ka nang gawin
                            ElseIf Spot3.GetPixel(i, a) = MouthColor Then
                                BlankSprite.SetPixel(i + SpotLocations(2, 0), a + SpotLocations(2, 1), MouthColor)
                            End If
                        End If

                    Case Yellow
                        If a + SpotLocations(2, 1) <= 40 Then
                            If a + SpotLocations(2, 1) = 40 And i + SpotLocations(2, 0) <= 17 Then
                                'wala ka nang gawin
                            ElseIf Spot3.GetPixel(i, a) = MouthColor Then
                                BlankSprite.SetPixel(i + SpotLocations(2, 0), a + SpotLocations(2, 1), NoseColor)
                            End If
                        End If

                    Case Pink
                End Select
            Next
        Next

        'Render Backsprite for Spot 4
        For i As Integer = 0 To Spot4.Width - 1
            For a As Integer = 0 To Spot4.Height - 1
                ' The row limits are the same as for spot 3. Spot 4 starts at x 15–30 and y 18–33.
                Select Case BlankSprite.GetPixel(i + SpotLocations(3, 0), a + SpotLocations(3, 1))
                    Case Outline
                    Case Black
                    Case DarkBrown
                    Case Brown
                    Case MouthColor
                    Case Cream
                        If a + SpotLocations(3, 1) <= 40 Then
                            If a + SpotLocations(3, 1) = 40 And i + SpotLocations(3, 0) <= 17 Then
                                'wala ka nang gawin
                            ElseIf Spot4.GetPixel(i, a) = MouthColor Then
                                BlankSprite.SetPixel(i + SpotLocations(3, 0), a + SpotLocations(3, 1), MouthColor)
                            End If
                        End If

                    Case Yellow
                        If a + SpotLocations(3, 1) <= 40 Then
                            If a + SpotLocations(3, 1) = 40 And i + SpotLocations(3, 0) <= 17 Then
                                'wala ka nang gawin
                            ElseIf Spot4.GetPixel(i, a) = MouthColor Then
                                BlankSprite.SetPixel(i + SpotLocations(3, 0), a + SpotLocations(3, 1), NoseColor)
                            End If
                        End If
                    Case Pink
                End Select
            Next
        Next

        Return BlankSprite
    End Function
#End Region

End Class
