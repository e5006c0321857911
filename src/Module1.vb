''' <summary>
''' Holds the state every form shares: the trial flag and the title suffix for it, the ini settings
''' kept as strings, the open block file's path, and the 20-by-20 block sheet as five parallel
''' arrays indexed (x, y), each from 0 to 19.
''' </summary>
Module Module1

    '評価版フラグ（1:評価版 0:製品版）とタイトルに付ける評価版表示
    Public evaluation As Integer
    Public evaluationstring As String

    'ini設定（右最大回転数％、左最大回転数％、ライン色 "0"白 それ以外黒、スリープ倍率）
    Public sRUN_PWM_R As String
    Public sRUN_PWM_L As String
    Public sSENSOR_NOT As String
    Public sTimer_mul As String

    '開いているブロックファイル
    Public sFilename As String

    'ブロックシート 20×20（x, y）
    Public iType(19, 19) As Integer
    Public iYes(19, 19) As Integer
    Public iNo(19, 19) As Integer
    Public iData1(19, 19) As Integer
    Public iData2(19, 19) As Integer

End Module
