' Stand-in for the maker's NorthernApex.GalaxyTrack.TagStructure library, which cannot be had.
Imports System.Text.RegularExpressions

Namespace GalaxyTrack.TagStructure

    ''' <summary>
    ''' An EPC as the reader read it, of any length.
    ''' </summary>
    Public Class EPC
        Private ReadOnly mHex As String

        Public Sub New(Hex As String)
            mHex = Hex.ToUpperInvariant()
        End Sub

        Public Function GetHexStringFull() As String
            Return mHex
        End Function
    End Class

    Public Class Tag96
        Inherits EPC

        Private Sub New(Hex As String)
            MyBase.New(Hex)
        End Sub

        ''' <summary>
        ''' A Tag96 for exactly 24 hex digits, Nothing otherwise. Throws until Tag96Factory.Register.
        ''' </summary>
        Public Shared Function TryConvertTagHexToTag96(Hex As String) As Tag96
            If Not Tag96Factory.IsRegistered Then Throw New InvalidOperationException("The 96-bit tag format is not registered")
            If Hex Is Nothing OrElse Not Regex.IsMatch(Hex, "^[0-9A-Fa-f]{24}$") Then Return Nothing
            Return New Tag96(Hex)
        End Function
    End Class

    Public Class Tag96Factory
        Friend Shared IsRegistered As Boolean

        ''' <summary>
        ''' Adds the 96-bit format to the formats that can be decoded.
        ''' </summary>
        Public Shared Sub Register()
            IsRegistered = True
        End Sub
    End Class

End Namespace
