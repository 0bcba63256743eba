Option Strict Off
Option Explicit On
Namespace IQADemo
''' <summary>
''' Declare statements bind the clipboard calls of user32. Handles and results travel as 32-bit
''' Integer values. GetClipboardData answers the handle of the data in the given format, which stays
''' valid until CloseClipboard.
''' </summary>
Public Class Clipbrd
    Public Declare Function OpenClipboard Lib "user32" (ByVal hwnd As Integer) As Integer
    Public Declare Function GetClipboardData Lib "user32" (ByVal wFormat As Integer) As Integer
    Public Declare Function CloseClipboard Lib "user32" () As Integer
End Class
End Namespace
