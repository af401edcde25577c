' Cuts strings by Shift_JIS byte counts instead of by characters, so full-width characters count
' as two bytes. LeftB delegates to the three-argument MidB. Positions are 1-based.
Imports System.Text
''' <summary>
''' 文字列関係のユーティリティ
''' </summary>
''' <remarks></remarks>
Public Class UtlString
#Region "文字列操作系"

    ''' <summary>
    ''' 先頭より指定バイト数切り出し
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function LeftB(stTarget As String, iByteSize As Integer) As String
        Return MidB(stTarget, 1, iByteSize)
    End Function

    ''' <summary>
    ''' 指定バイト数目より最後まで切り出し
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function MidB(stTarget As String, iStart As Integer) As String
        ' Takes every byte from iStart to the end, so iStart = 1 returns the whole string.
        Dim stc As Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")

        Dim b() As Byte = stc.GetBytes(stTarget)
        Return stc.GetString(b, iStart - 1, b.Length - iStart + 1)
    End Function

    ''' <summary>
    ''' 指定バイト数目より指定バイト数切り出し
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function MidB(stTarget As String, iStart As Integer, iByteSize As Integer) As String

        Dim stc As Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")

        ' Padding with spaces to iStart + iByteSize characters makes the byte array at least that
        ' long. For example, MidB("ab", 2, 3) pads to "ab   ", takes bytes 2 to 4 as "b  ", and
        ' then trims them to "b". The trim also strips any trailing spaces that were in the
        ' original text.
        Dim b() As Byte = stc.GetBytes(stTarget.PadRight(iStart + iByteSize)) 'バイト配列に変換
        Return stc.GetString(b, iStart - 1, iByteSize).TrimEnd()
    End Function

    ''' <summary>
    ''' 後ろから指定バイト数切り出し
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function RightB(stTarget As String, iByteSize As Integer) As String
        Dim stc As Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")

        ' Left padding to iByteSize characters guarantees enough bytes to take the last iByteSize
        ' of them. TrimStart then removes that padding, along with any leading spaces that were in
        ' the original text.
        Dim b() As Byte = stc.GetBytes(stTarget.PadLeft(iByteSize)) 'バイト配列に変換
        Return stc.GetString(b, b.Length - iByteSize, iByteSize).TrimStart()
    End Function
#End Region

End Class
