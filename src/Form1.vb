Imports System.Runtime.InteropServices
Imports System.Text

Public Class Form1

    ''' <summary>
    ''' Holds the session from IQA_Init. A new session is opened on each click and ended by
    ''' IQA_Done.
    ''' </summary>
    Dim IQASession As Integer 'dll Session, needed for all operations

    ''' <summary>
    ''' Set to 8 on each click before GetClipboardData reads it. 8 is the Win32 clipboard format
    ''' number for a DIB.
    ''' </summary>
    Private Property vbCFDIB As Integer


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ' i first holds the IQA_Execute result and is later reused as the index counter.
        Dim i, BackDIBHandle As Integer
        ' One buffer of 65536 characters is reused for every name the library returns.
        Dim strRecord As New StringBuilder(65536)
        Dim strFlag As String
        Dim intValue, j As Integer
        '
        ' Note, alpha or number lockout can be acheived by using the IQA_SetParameter
        ' function parameter parNumberLockout or parAlphaLockout. For example, if only
        ' numbers are to be submitted, set the parNumberLockout parameter to true, using:
        '	rv = IQA_SetParameter (IQASession, parNumberLockout, INT32_TRUE);
        '
        '
        ' bitmap format, could also be vbCFDIB or vbCDIB, other value:
        vbCFDIB = 8
        '
        '
        ' Init IQA dll, request Session
        IQASession = IQADemo.IQADemo.IQA_Init("demo", "demo")

        ' Get the image from the clipboard. The GetClipBoardData method returns a handle to a memory block
        ' containing a global memory object. The CloseClipboard releases the clipboard.
        '
        ' Check to see if we can get data in DIB format
        '
        If Clipboard.ContainsData(DataFormats.Dib) Then

            IQADemo.Clipbrd.OpenClipboard(0)

            '
            ' Read clipboard DIB data
            '
            BackDIBHandle = IQADemo.Clipbrd.GetClipboardData(vbCFDIB)

            strFlag = ""

            '
            ' Submit data
            '
            i = IQADemo.IQADemo.IQA_Execute(IQASession, BackDIBHandle, 0, "")

            ' Comes after IQA_Execute so the clipboard handle is used only while the clipboard is
            ' open.
            IQADemo.Clipbrd.CloseClipboard()

            ' A nonzero result is an error: the engine has no measures to show.
            If i <> 0 Then
                MessageBox.Show("Unable to assess DIB from clipboard, error " + CStr(i))
                IQADemo.IQADemo.IQA_Done(IQASession)
                Exit Sub
            End If

            '
            ' Get measures, first to get identifiers, then to get values. Current measures are
            ' identifiers 1 - 11. Flags are 1 - 16
            '
            '
            ' Collect all 16 flags
            '
            strFlag = strFlag + "*** FLAGS *** " + Chr(13)
            For j = 1 To 16 ' check all 16 pairs (1...16) finished
                IQADemo.IQADemo.IQA_GetMeasureName(IQASession, j, 0, strRecord)
                intValue = IQADemo.IQADemo.IQA_GetMeasure(IQASession, j, 0)
                strFlag = strFlag + strRecord.ToString() + " = " + CStr(intValue) + Chr(13)
            Next j

            strFlag = strFlag + Chr(13) + "*** MEASURES ***" + Chr(13)

            For j = 100 To 100 + 40 - 1 ' check all measures (100...139) finished
                IQADemo.IQADemo.IQA_GetMeasureName(IQASession, j, 0, strRecord)
                intValue = IQADemo.IQADemo.IQA_GetMeasure(IQASession, j, 0)
                strFlag = strFlag + strRecord.ToString() + " = " + CStr(intValue) + Chr(13)
                ' For these four ids the value is a count. The four ids after each one are read
                ' once per index, from 0 to count - 1. For example, a count of 3 at 114 reads 115
                ' to 118 at indices 0, 1 and 2.
                If j = 114 Or j = 119 Or j = 124 Or j = 129 Then ' chaeck just first 32 angels (n*4: 114, 119,124,129)
                    ' The upper bound is fixed when the loop starts, so reassigning intValue
                    ' inside it does not change the count.
                    For i = 0 To intValue - 1
                        IQADemo.IQADemo.IQA_GetMeasureName(IQASession, j + 1, i, strRecord)
                        intValue = IQADemo.IQADemo.IQA_GetMeasure(IQASession, j + 1, i)
                        strFlag = strFlag + strRecord.ToString() + " = " + CStr(intValue) + Chr(13)
                        IQADemo.IQADemo.IQA_GetMeasureName(IQASession, j + 2, i, strRecord)
                        intValue = IQADemo.IQADemo.IQA_GetMeasure(IQASession, j + 2, i)
                        strFlag = strFlag + strRecord.ToString() + " = " + CStr(intValue) + Chr(13)
                        IQADemo.IQADemo.IQA_GetMeasureName(IQASession, j + 3, i, strRecord)
                        intValue = IQADemo.IQADemo.IQA_GetMeasure(IQASession, j + 3, i)
                        strFlag = strFlag + strRecord.ToString() + " = " + CStr(intValue) + Chr(13)
                        IQADemo.IQADemo.IQA_GetMeasureName(IQASession, j + 4, i, strRecord)
                        intValue = IQADemo.IQADemo.IQA_GetMeasure(IQASession, j + 4, i)
                        strFlag = strFlag + strRecord.ToString() + " = " + CStr(intValue) + Chr(13)
                    Next i
                    ' Skips the four ids just read. With Next, the loop resumes at j + 5, so 114
                    ' moves on to 119.
                    j = j + 4
                End If
            Next j

            MessageBox.Show(strFlag)
        Else
            MessageBox.Show("Unable to paste DIB from clipboard")
        End If
        ' Runs on both branches, so the session ends whether or not a DIB was present.
        IQADemo.IQADemo.IQA_Done(IQASession)

    End Sub
End Class
