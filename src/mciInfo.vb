' Plays sound files through the winmm mciSendString interface, each file opened once under an
' alias and then played or stopped by that alias. AddFile must run before PlayFile or StopFile
' name an alias, and Dispose closes every alias. Looping files are played with notify to the
' form's handle; when built with subclassing, WindowProc takes over the form's window procedure so
' MM_MCINOTIFY reaches CheckRepeat, which restarts the matching looping file. SetExtensionEnabled
' mutes or resumes every file of one extension.
Imports System.Runtime.InteropServices

Namespace Rpg

Public Class mciInfo : Implements IDisposable
    Private Declare Auto Function mciSendString Lib "winmm.dll" (ByVal command As String, ByVal buffer As System.Text.StringBuilder, ByVal bufferSize As Integer, ByVal hwndCallback As IntPtr) As Integer
    Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewInteger As WindowProcDelegate) As Integer
    Declare Auto Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewInteger As Integer) As Integer
    Declare Auto Function CallWindowProc Lib "user32.dll" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As Integer, ByVal hWnd As Integer, ByVal MSG As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Const GWL_WNDPROC As Integer = (-4)
    Const MM_MCINOTIFY As Integer = &H3B9

    Dim wnd_prc_prev As Integer
    Dim wnd_prc_delegate As WindowProcDelegate
    Dim frm As Form
    Dim use_subclass As Boolean
    ''' <summary>
    ''' Starts empty, so loops over it run no times before the first AddFile.
    ''' </summary>
    Dim list_media(-1) As MediaFile
    ''' <summary>
    ''' AddFile gives each file the current value as its device_id and then increments it, so files
    ''' get 1, 2, 3 in the order added; CheckRepeat compares notification lParam with these numbers.
    ''' </summary>
    Dim device_id_cnt As Integer = 1

    ''' <summary>
    ''' A Structure kept in list_media whose methods change its own fields; the changes last only
    ''' because callers invoke them directly on list_media(i), while a copy in a local variable
    ''' would lose them.
    ''' </summary>
    Private Structure MediaFile
        'メンバー変数
        Public aliasName As String
        Public device_id As Integer

        Private fileName As String
        Private flagLoop As Boolean
        Private flagFromStart As Boolean
        Private playing As Boolean
        Private extension As String
        Private enabled As Boolean
        Private mci As mciInfo

        'コンストラクタ
        Public Sub New(ByVal imci As mciInfo, ByVal iFileName As String, ByVal iAliasName As String, _
                      ByVal iFlagLoop As Boolean, ByVal iFlagFromStart As Boolean)
            mci = imci
            fileName = iFileName
            aliasName = iAliasName
            flagLoop = iFlagLoop
            flagFromStart = iFlagFromStart
            playing = False
            extension = System.IO.Path.GetExtension(fileName)
            enabled = True
        End Sub

        'メソッド
        Public Sub PlayFile()
            If playing = False Then
                PlayFileFromStart()
            End If
        End Sub
        Private Sub PlayFileFromStart()
            'ふつう
            PlayFileMCI()
            ' A looping file is marked playing even while its extension is disabled, so a later
            ' SetExtensionEnabled(..., True) starts it; a disabled non-looping file stays not
            ' playing.
            If enabled = True Or flagLoop = True Then
                playing = True
            End If
        End Sub
        Private Sub PlayFileMCI()
            If enabled = True Then
                ' Seeking first makes each play begin at the start instead of resuming where the
                ' file was stopped.
                If flagFromStart = True Then
                    mci.mciSendStringShort("seek " & aliasName & " to start")
                End If
                If flagLoop = True Then
                    ' Only looping files ask for notify, so only they raise MM_MCINOTIFY when
                    ' playback ends.
                    mci.mciSendStringNotify("play " & aliasName & " notify")
                Else
                    mci.mciSendStringNotify("play " & aliasName)
                End If
            End If
        End Sub
        Public Sub StopFile()
            playing = False
            StopFileMCI()
        End Sub
        Private Sub StopFileMCI()
            mci.mciSendStringShort("stop " & aliasName)
        End Sub
        Public Sub RepeatFile()
            If flagLoop = True Then
                If playing = True And enabled = True Then
                    ' A finished file stands at its end, so a repeat always starts over.
                    If flagFromStart = False Then mci.mciSendStringShort("seek " & aliasName & " to start")
                    PlayFileFromStart()
                End If
            End If
        End Sub
        Public Sub SetExtensionEnabled(ByVal iextension As String, ByVal ienabled As Boolean)
            ' Extensions compare case-insensitively, so ".MID" matches ".mid"; Path.GetExtension
            ' keeps the leading dot, so iextension needs it too.
            If extension.ToLower = iextension.ToLower Then
                Dim enabled_old As Boolean
                enabled_old = enabled
                enabled = ienabled
                If playing = True Then
                    If enabled = True Then
                        If enabled_old = False Then
                            PlayFileMCI()
                        End If
                    Else
                        If enabled_old = True Then
                            ' Disabling stops every matching file, but only non-looping ones lose
                            ' playing, so looping files resume when re-enabled.
                            If flagLoop = False Then
                                playing = False
                            End If
                            StopFileMCI()
                        End If
                    End If
                End If
            End If
        End Sub

    End Structure

    Public Sub New()
    End Sub

    Public Sub New(ByVal ifrm As Form, ByVal iuse_subclass As Boolean)
        MyClass.New()
        frm = ifrm
        use_subclass = iuse_subclass
        If use_subclass = True Then
            ' The delegate is kept in a field so it is not garbage-collected while the window
            ' still calls it through the pointer SetWindowLong stores.
            wnd_prc_delegate = AddressOf WindowProc
            ' SetWindowLong returns the previous window procedure, kept so WindowProc can forward
            ' to it and Dispose can put it back.
            wnd_prc_prev = SetWindowLong(frm.Handle.ToInt32, GWL_WNDPROC, wnd_prc_delegate)
        End If
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        If use_subclass = True Then
            wnd_prc_prev = SetWindowLong(frm.Handle.ToInt32, GWL_WNDPROC, wnd_prc_prev)
        End If
        For i As Integer = 0 To list_media.Length - 1
            mciSendStringShort("close " & list_media(i).aliasName)
        Next
    End Sub

    Private Function mciSendStringShort(ByVal command As String) As String
        Dim ret_value As Integer
        Dim result_str As String
        Dim buffer As New System.Text.StringBuilder(256)
        ' A nonzero return is an MCI error; the buffer is then ignored and an empty string
        ' returned.
        ret_value = mciSendString(command, buffer, 256, IntPtr.Zero)
        If ret_value = 0 Then
            result_str = buffer.ToString
        Else
            result_str = ""
        End If
        Return (result_str)
    End Function

    Private Function mciSendStringNotify(ByVal command As String) As String
        Dim ret_value As Integer
        Dim result_str As String
        If frm Is Nothing Then
            ret_value = mciSendString(command, Nothing, 0, IntPtr.Zero)
        Else
            ' With a form, its handle is the callback window that receives notify messages; the
            ' result is an empty string either way.
            ret_value = mciSendString(command, Nothing, 0, frm.Handle)
        End If
        If ret_value = 0 Then
            result_str = ""
        Else
            result_str = ""
        End If
        Return (result_str)
    End Function

    Public Function WindowProc(ByVal hWnd As Integer, ByVal uMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Select Case uMsg
            Case MM_MCINOTIFY
                CheckRepeat(lParam)
        End Select
        ' Every message, MM_MCINOTIFY included, goes on to the previous procedure so the form
        ' keeps its normal behaviour.
        Return CallWindowProc(wnd_prc_prev, hWnd, uMsg, wParam, lParam)
    End Function

    Public Delegate Function WindowProcDelegate(ByVal hWnd As Integer, ByVal uMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Public Sub AddFile(ByVal fileName As String, ByVal aliasName As String, ByVal flagLoop As Boolean, ByVal flagFromStart As Boolean)
        ' Grows the list by copying into an array one longer; the new MediaFile goes at index
        ' list_media.Length.
        Dim list_media_new(list_media.Length) As MediaFile
        For i As Integer = 0 To list_media.Length - 1
            list_media_new(i) = list_media(i)
        Next
        list_media_new(list_media.Length) = _
            New MediaFile(Me, fileName, aliasName, flagLoop, flagFromStart)
        list_media_new(list_media.Length).device_id = device_id_cnt
        list_media = list_media_new

        ' The file name is quoted so a path with spaces stays one MCI argument.
        mciSendStringShort("open """ & fileName & """ alias " & aliasName)
        device_id_cnt += 1
    End Sub

    Public Sub PlayFile(ByVal aliasName As String, Optional ByVal isExclusive As Boolean = False)
        Dim i As Integer = SearchIndexFromAlias(aliasName)
        ' With isExclusive every other file is stopped first, leaving this alias the only one
        ' playing.
        If isExclusive = True Then
            For j As Integer = 0 To list_media.Length - 1
                If j <> i Then
                    list_media(j).StopFile()
                End If
            Next
        End If
        list_media(i).PlayFile()
    End Sub

    Public Sub StopFile(ByVal aliasName As String)
        list_media(SearchIndexFromAlias(aliasName)).StopFile()
    End Sub
    Public Sub StopFile()
        For i As Integer = 0 To list_media.Length - 1
            list_media(i).StopFile()
        Next
    End Sub

    Private Sub CheckRepeat(ByVal dev_id As Integer)
        For i As Integer = 0 To list_media.Length - 1
            If list_media(i).device_id = dev_id Then
                list_media(i).RepeatFile()
            End If
        Next
    End Sub

    Private Function SearchIndexFromAlias(ByVal aliasName As String) As Integer
        Dim index As Integer
        ' Returns the first matching index. An alias never added leaves index at 0, so the first
        ' file is used, and with an empty list the caller's indexing throws.
        For i As Integer = 0 To list_media.Length - 1
            If aliasName = list_media(i).aliasName Then
                index = i
                Exit For
            End If
        Next
        Return index
    End Function

    Public Sub SetExtensionEnabled(ByVal iextension As String, ByVal ienabled As Boolean)
        For i As Integer = 0 To list_media.Length - 1
            list_media(i).SetExtensionEnabled(iextension, ienabled)
        Next
    End Sub

End Class
End Namespace
