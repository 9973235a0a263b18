' Plays wave files through the Windows multimedia library, but only when the passed EditClass has
' SoundOn set. StopWave halts the current sound. Any exception from the native calls is caught and
' ignored.
Imports System.Text
Public Module SoundMod

    ' System API constants:
    Const SND_ASYNC As Integer = 1
    Const SND_LOOP As Integer = 8
    Public Declare Auto Function sndPlaySound Lib "WINMM.DLL" (ByVal FileName As String, ByVal Options As Integer) As Integer
    'wrapper for windows API function mciSendString. Used to play music.
    Public Declare Ansi Function mciSendStringA Lib "winmm.dll" (ByVal command As String, _
    ByVal buffer As StringBuilder, ByVal bufferSize As Integer, ByVal hwndCallback As IntPtr) As Integer

    Public Sub InitSound(ByVal FormHandle As Form)
    End Sub
    Public Sub PlayAWave(ByVal Soundfile As String, ByRef teditobj As EditClass)

        If teditobj.SoundOn Then
            Try
                ' SND_ASYNC makes the call return at once while the sound keeps playing.
                sndPlaySound(Soundfile, SND_ASYNC)
            Catch
            End Try
        End If

    End Sub

    Public Sub StopWave()
        Try
            ' A null file name makes sndPlaySound stop the sound that is playing.
            sndPlaySound(Nothing, SND_ASYNC)
        Catch
        End Try
    End Sub

End Module
