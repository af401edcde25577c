#Region "列挙型"
''' <summary>
''' 入力ファイル種別
''' </summary>
''' <remarks></remarks>
Public Enum InTypeEnum
    IN_SHP
    IN_GDB
    IN_FGDB
    IN_SDE
End Enum

''' <summary>
''' 出力ファイル種別
''' </summary>
''' <remarks></remarks>
Public Enum OutTypeEnum
    ''' <summary>
    ''' RepairGeometry maps only OUT_SHP, OUT_GDB and OUT_FGDB to workspace factories.
    ''' </summary>
    OUT_SHP
    OUT_GDB
    OUT_FGDB
    OUT_SDE
End Enum
#End Region
