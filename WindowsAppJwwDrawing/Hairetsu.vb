' Holds shared settings state: the settings file path under the current directory, its lines, the
' three width values, the area flag and their defaults.
Option Explicit On
Option Strict On

Imports System.IO

Public Module Hairetsu
Public sFilePathD As String = System.IO.Directory.GetCurrentDirectory() + "\DATA4.ini"
Public sArrayD() As String

Public MaxWallWdth As Single
Public MaxClmnWdth As Single
Public MinWallWdth As Single
Public AreaFlg As Integer                   '範囲内部への制限有り無しフラグ
Public Const DFLTMAXWALLWDTH As Integer = 400  '最大線幅
Public Const DFLTMINWALLWDTH As Integer = 50  '最小線幅
Public Const DFLTMAXCLMNWDTH As Integer = 3000  '柱幅

End Module
