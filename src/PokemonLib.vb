Option Explicit On
Option Strict On

Imports System
Imports System.Security.Cryptography

Partial Public Class PokemonLib

    Private Shared LevelTable(,) As Integer

#Region "Private Declarations"
    ''' <summary>
    ''' Starts False while the shared tables below are still empty; every instance of this class
    ''' sees the same flag and tables.
    ''' </summary>
    Private Shared mDictionariesInitialized As Boolean = False

    Private Shared dPKMMoves As New Dictionary(Of UInt16, String)
    Private Shared dPKMSpecies As New Dictionary(Of UInt16, String)
    Private Shared dPKMBaseStats As New Dictionary(Of UInt16, UInt16())
    Private Shared dPKMItems As New Dictionary(Of UInt16, String)
    Private Shared dpAvatars As New Dictionary(Of Byte, String)
    Private Shared dpColors As New Dictionary(Of Byte, Color)
    Private Shared dpWallpapers As New Dictionary(Of Byte, String)

    ''' <summary>
    ''' One text-encoding converter shared by all instances.
    ''' </summary>
    Private Shared CNVRT As New PKMFontConverter

#End Region

End Class
