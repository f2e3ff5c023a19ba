Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Array

Partial Public Class PokemonLib
End Class
