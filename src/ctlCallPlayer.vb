Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports UCClient
Imports System
Imports System.Windows.Forms

Public Class ctlCallPlayer

    ''' <summary>
    ''' Loads the recording described by the packet into the embedded player and starts it. Returns
    ''' SUCCESS, or FAILURE with NOTAVAILABLE when the file is missing or its name is rejected, and
    ''' UNDERLYING for decryption or runtime errors.
    ''' </summary>
    Public Function Play(ByVal dbpConnection As dbPacket) As dbResult
        On Error GoTo ErrorHandler

        ' Current playback is stopped and the player cleared before the new source is resolved. A
        ' failure below therefore leaves the player empty rather than still playing the previous
        ' recording.
        If wmp.playState > WMPLib.WMPPlayState.wmppsStopped Then wmp.Ctlcontrols.stop()
        wmp.close()
        wmp.URL = ""

        Dim sPath As String = dbpConnection.Value("Path", "\\127.0.0.1\Recordings")
        Dim sFile As String = dbpConnection.Value("Filename")

        ' The #DEMO# marker, matched case-insensitively, swaps in Demo.wav from the application
        ' folder.
        If UCase(sFile) = "#DEMO#" Then
            sPath = My.Application.Info.DirectoryPath
            sFile = "Demo.wav"
        End If

        If Not IO.File.Exists(IO.Path.Combine(sPath, sFile)) Then

            ' Fallback lookup in a subfolder: format and filename are both split on "- ". The
            ' filename part at the position of the "%1T %2T " field is cut at its first space and
            ' prefixed with D. For example, format "%1T %2T - x" with file "abc def - 1.vaw" gives
            ' part "abc def ", so the folder becomes Path\Dabc.
            Dim sFormatParts As String() = dbpConnection.Value("FilenameFormat").ToString().Split(New String() {"- "}, StringSplitOptions.None)
            Dim sFileParts As String() = sFile.Split(New String() {"- "}, StringSplitOptions.None)
            Dim sYYYYMMDD As String = sFileParts(Array.IndexOf(sFormatParts, "%1T %2T "))
            sPath = IO.Path.Combine(sPath, "D" + sYYYYMMDD.Remove(sYYYYMMDD.IndexOf(" ")))

            If Not IO.File.Exists(IO.Path.Combine(sPath, sFile)) Then
                Return New dbResult("FAILURE", "NOTAVAILABLE", "File '" & sFile & "' cannot be found in '" & sPath & "'")
            End If

        End If

        sPath = IO.Path.Combine(sPath, sFile)
        ' A .vaw file is decrypted into the Recordings folder under LocalApplicationData, named as
        ' the file plus .wav. The player is given that copy instead of the original.
        If sPath.EndsWith(".vaw", StringComparison.CurrentCultureIgnoreCase) Then
            ' Only one decrypted copy is kept. The previous one is deleted unless it is the very
            ' copy this call would use.
            If sLastFile <> "" AndAlso sLastFile <> IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Recordings", sFile & ".wav") Then If IO.File.Exists(sLastFile) Then IO.File.Delete(sLastFile)

            Dim sVawPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Recordings")
            ' Rejects names whose combined path leaves the Recordings folder, such as ones with
            ' ..\ segments.
            If Not IsInsideFolder(sVawPath, IO.Path.Combine(sVawPath, sFile & ".wav")) Then
                Return New dbResult("FAILURE", "NOTAVAILABLE", "File '" & sFile & "' is not a valid recording name")
            End If
            ' An existing decrypted copy is reused without decrypting again. The password comes
            ' from the packet, or the built-in default when the packet has none.
            If Not IO.File.Exists(IO.Path.Combine(sVawPath, sFile) & ".wav") Then
                Dim result As Integer = vawDecrypt(sPath, IO.Path.Combine(sVawPath, sFile) & ".wav", dbpConnection.Value("Password", "passwordpasswordpasswordpassword"))
                If result <> 0 Then
                    Return New dbResult("FAILURE", "UNDERLYING", "Decryption error: " & result)
                End If
            End If
            sPath = IO.Path.Combine(sVawPath, sFile & ".wav")
            ' Remembered so that the next .vaw playback can delete this copy.
            sLastFile = sPath
        End If

        wmp.URL = sPath
        wmp.Ctlcontrols.play()

        Return New dbResult("SUCCESS")

' Under On Error GoTo, any exception above lands here and becomes an UNDERLYING failure. This
' includes Convert.ToByte in vawDecrypt rejecting a password character above 255, which sits
' outside its Try.
ErrorHandler:

        Call DealError(Err.Description + " @ ctlCallPlayer.Play")
        Return New dbResult("FAILURE", "UNDERLYING", Err.Description)
    End Function

    ''' <summary>
    ''' Both paths are normalized by GetFullPath, and the base gets a trailing separator. A sibling
    ''' such as Recordings2 therefore does not count as inside Recordings. Paths that make
    ''' GetFullPath throw count as outside.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal sBase As String, ByVal sTarget As String) As Boolean
        Try
            Dim sRoot As String = Path.GetFullPath(sBase).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Return Path.GetFullPath(sTarget).StartsWith(sRoot, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 on success or a negative code. -100 means empty password, -99 a short RIFF header
    ''' or incomplete chunk header, and -98 a missing input file or folder. -97 means not RIFF, -96
    ''' not WAVE.
    ''' </summary>
    Private Function vawDecrypt(ByVal sVaw As String, ByVal sWav As String, ByVal sPwd As String) As Integer
        ' The basic operation is to read the file in blocks, check each block from the RIFF file for the 'data' chunk, and modify
        ' its content. Anything else is copied byte-by-byte.

        Dim sChunkid As String = ""
        Dim sz As Integer = 0
        Dim dataloc As Long = 0
        Dim arBuf As Byte() = New Byte(4095) {}

        Dim i As Integer
        Dim key As Byte() = New Byte(sPwd.Length - 1) {}

        If sPwd.Length < 1 Then
            ' Can't decrypt with empty password
            Return -100
        End If

        ' Each password character becomes one key byte, taken from its character code.
        For i = 0 To sPwd.Length - 1
            key(i) = Convert.ToByte(sPwd(i))
        Next

        ' Open the input file and check its format as valid RIFF WAVE
        Dim br As BinaryReader
        Dim bw As BinaryWriter

        Dim cnt As Integer

        Try
            br = New BinaryReader(File.OpenRead(sVaw))
            bw = Nothing

            Dim decryptor As New Rc4
            ' The 12-byte RIFF header is checked and then copied unchanged. Decryption keeps every
            ' size, so all headers in the output stay valid.
            cnt = br.Read(arBuf, 0, 12)
            If cnt <> 12 Then
                br.Close()
                Return -99
            End If
            If Encoding.UTF8.GetString(arBuf, 0, 4) <> "RIFF" Then
                br.Close()
                Return -97
            End If
            If Encoding.UTF8.GetString(arBuf, 8, 4) <> "WAVE" Then
                br.Close()
                Return -96
            End If
            Console.WriteLine("File format check OK, file is a RIFF WAVE")

            ' Create output directory if it does not exist, and open the output file for 
            ' writing. If present, remove the old file.

            Directory.CreateDirectory(Path.GetDirectoryName(sWav))
            If File.Exists(sWav) Then File.Delete(sWav)
            bw = New BinaryWriter(File.OpenWrite(sWav))
            If bw IsNot Nothing Then bw.Write(arBuf, 0, 12)

            ' Main loop, read the input file in 4k blocks
            Do While br.BaseStream.Position < br.BaseStream.Length
                cnt = br.Read(arBuf, 0, 8)
                If cnt <> 8 Then
                    Console.WriteLine("Incomplete chunk header")
                    br.Close()
                    bw.Close()
                    Return -99
                End If
                sChunkid = Encoding.UTF8.GetString(arBuf, 0, 4)
                ' Chunk size is read from header bytes 4 to 7 as a little-endian 32-bit value.
                sz = arBuf(4) + arBuf(5) * 256 + arBuf(6) * 65536 + arBuf(7) * 16777216
                Console.WriteLine("'" & sChunkid & "' chunk, " & sz & " bytes")

                Dim bIsData As Boolean
                If sChunkid = "data" Then
                    ' We are in the data chunk of the file, and it has to be decrypted
                    bIsData = True
                    ' dataloc marks the first byte of the data chunk body. Block numbers are
                    ' counted from this point.
                    dataloc = br.BaseStream.Position
                Else
                    ' Not in the data chunk, just copy the next bytes
                    bIsData = False
                End If

                ' Every 8-byte chunk header is written in plain form before its body.
                bw.Write(arBuf, 0, 8)

                Do While sz > 0
                    ' Check for end-of-file
                    cnt = br.Read(arBuf, 0, IIf(sz > 4096, 4096, sz))
                    ' A zero-byte read means the file ended before the declared chunk size. The
                    ' partial chunk is kept, and the outer loop stops at the end of the stream.
                    If cnt = 0 Then
                        Console.WriteLine("Warning: Failed to read '" + sChunkid + "' chunk. Processing will continue, but file may be corrupt")
                        Exit Do
                    End If
                    sz -= cnt

                    If bIsData Then
                        ' Decrypt one 4096-byte block
                        Console.WriteLine("Decrypting block " & Convert.ToInt32((br.BaseStream.Position - dataloc) / 4096))
                        ' The cipher is re-keyed for every block, so each 4096-byte block decrypts
                        ' on its own. On the first read, position - dataloc - cnt is 0, giving
                        ' block 0; after a second full read it is 4096, giving block 1.
                        decryptor.Rc4InitKey(key, Convert.ToInt32((br.BaseStream.Position - dataloc - cnt) / 4096))
                        Dim ptr As Integer
                        For ptr = 0 To cnt - 1
                            arBuf(ptr) = decryptor.Rc4Crypt(arBuf(ptr))
                        Next
                    End If

                    bw.Write(arBuf, 0, cnt)
                Loop

            Loop
            If bw IsNot Nothing Then bw.Close()
            br.Close()

        Catch ex As FileNotFoundException
            Return -98
        Catch ex As DirectoryNotFoundException
            Return -98
        Finally
            If bw IsNot Nothing Then bw.Close()
            If br IsNot Nothing Then br.Close()
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Decrypted .wav handed to the player on the last .vaw playback. Play deletes it when a
    ''' different recording is decrypted.
    ''' </summary>
    Private sLastFile As String

    Public Sub New()
        InitializeComponent()

        Dim p As String
        ' Creates the Recordings folder if needed and deletes leftover decrypted .wav copies. Any
        ' file that cannot be deleted, for instance one still in use, is skipped silently.
        For Each p In System.IO.Directory.GetFiles(System.IO.Directory.CreateDirectory(System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "Recordings")).FullName, "*.wav")
            Try
                System.IO.File.Delete(p)
            Catch
            End Try
        Next p
    End Sub

End Class

''' <summary>
''' RC4 stream cipher. Rc4Init builds the permutation s from a key. Each Rc4Crypt call advances the
''' shared i and j by one step and XORs one byte, so bytes must be fed in stream order after an
''' init.
''' </summary>
Public Class Rc4
    Public Const BOX_LENGTH As Integer = 256
    ' Current position, and current pointer
    Private i, j As Integer
    Private key As Byte() = New Byte(BOX_LENGTH - 1) {}
    Private s As Byte() = New Byte(BOX_LENGTH - 1) {}

    Public Sub New()
    End Sub

    Public Function Rc4Crypt(ByVal x As Byte) As Byte
        Return Convert.ToByte(x Xor get_next_k())
    End Function

    ''' <summary>
    ''' Keystream step: i advances by one, j adds s(i), the two entries swap. The byte at index
    ''' (s(i) + s(j)) mod 256 is returned.
    ''' </summary>
    Private Function get_next_k() As Byte
        Dim t As Byte

        ' Calculate next k value
        i = (i + 1) Mod BOX_LENGTH
        j = (j + s(i)) Mod BOX_LENGTH
        t = s(i)
        s(i) = s(j)
        s(j) = t
        Return s((Convert.ToInt32(s(i)) + s(j)) Mod BOX_LENGTH)
    End Function

    ''' <summary>
    ''' Key scheduling: the key is repeated to fill 256 bytes, so a 3-byte key gives k0 k1 k2 k0 k1
    ''' and so on. s starts as 0 to 255 and is shuffled with j = (j + s(i) + key(i)) mod 256.
    ''' </summary>
    Public Sub Rc4Init(ByVal key As Byte())
        ' Fill the key and state boxes
        i = 0
        While i < BOX_LENGTH
            Me.key(i) = key(i Mod key.Length)
            i += 1
        End While
        i = 0
        While i < BOX_LENGTH
            s(i) = Convert.ToByte(i)
            i += 1
        End While
        ' Shuffle the S box
        Dim t As Byte
        j = 0
        i = 0
        While i < BOX_LENGTH
            j = (j + s(i) + Me.key(i)) Mod BOX_LENGTH
            t = s(i)
            s(i) = s(j)
            s(j) = t
            i += 1
        End While
        ' At the end of Init, i and j are again set to 0
        j = 0
        i = 0
    End Sub

    ''' <summary>
    ''' Derives a per-block key before initializing the cipher. Each key byte is XORed with the
    ''' character code of one hex digit of blknum plus a fixed offset, cycling through the first six
    ''' digits.
    ''' </summary>
    Public Sub Rc4InitKey(ByVal key As Byte(), ByVal blknum As Integer)
        Dim rb As Byte() = New Byte(key.Length - 1) {}
        Dim i As Integer

        Dim idx As Integer = blknum + 1113765
        Dim xb As String = idx.ToString("x")
        For i = 0 To key.Length - 1
            rb(i) = Convert.ToByte(key(i) Xor Convert.ToByte(xb(i Mod 6)))
        Next
        ' xb should be 6 hex digits, but possibly 7. In any event, it's hex!

        Rc4Init(rb)
    End Sub

End Class
