Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Array

Partial Public Class PokemonLib
    ''' <summary>
    ''' The game's generator: Seed = Seed * 0x41C64E6D + 0x6073 (mod 2^32). Computed in 64 bits and
    ''' masked, since Visual Basic checks integer overflow.
    ''' </summary>
    Public Class PokePRNG
        Public Property Seed As UInt32

        ''' <summary>
        ''' Advances the seed and returns the new one.
        ''' </summary>
        Public Function NextNum() As UInt32
            Seed = CUInt((CULng(Seed) * &H41C64E6DUL + &H6073UL) And &HFFFFFFFFUL)
            Return Seed
        End Function
    End Class
End Class
