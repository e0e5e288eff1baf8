''' <summary>
''' Holds the settings that Main fills from the command line before FormMain runs, user32 imports
''' for finding, messaging and raising windows, and a character test for keyboard input.
''' </summary>
Module ModuleShare

    Public FirebirdFile As String
    Public ExcelFile As String
    Public PrintMode As String

    Public Enum TKeiyakuKubun
        kkNone = 0
        kkKeiyaku = 1
        kkKaiyaku = 2
        kkStop = 3
        kkRestart = 4
        kkDead = 5
    End Enum

    Public Declare Function PostMessage Lib "user32" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Public Declare Function SendMessage Lib "user32" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Public Declare Auto Function FindWindow Lib "user32.dll" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    Public Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
    Public Const WM_SHOW As Integer = &H18

    ''' <summary>
    ''' Returns True for any character other than a digit, period, carriage return, tab or
    ''' backspace, so '5' or '.' gives False and 'a' gives True.
    ''' </summary>
    Public Function IsKeyNumeric(ByVal key As Char) As Boolean
        If (key < "0" Or key > "9") And _
            key <> ControlChars.Cr And _
            key <> ControlChars.Tab And _
            key <> "."c And _
            key <> ControlChars.Back Then
            Return True
        Else
            Return False
        End If
    End Function

End Module
