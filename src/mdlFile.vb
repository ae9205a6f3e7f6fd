' Holds path string helpers, byte-level helpers that read and write a FileStream opened by FOpen,
' and a recursive file search. Most path helpers first turn every backslash into a slash, so their
' results use "/". FOpen returns Nothing on failure and, when File.Open fails, leaves the reason
' in StErrMdlFile. The string, array and Long FWrite overloads all write through the single-byte
' FWrite, one byte at a time.
Imports System.IO

Module MdlFile

#Region "Public Name"
    Friend StErrMdlFile As String                   'Errore 


    Friend Function AggiustaPath(ByVal St As String) As String
        St = St.Replace("\", "/")
        If Right(St, 1) <> "/" Then St &= "/"
        Return St
    End Function

    Friend Function AppPath() As String
        Return AggiustaPath(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location))
    End Function

    ''' <summary>
    ''' Returns the text up to and including the last slash, e.g. "C:\a\b.txt" gives "C:/a/". An
    ''' existing folder comes back whole with its trailing slash, and a bare name gives "".
    ''' </summary>
    Friend Function GetFilePath(ByVal St As String) As String
        St = St.Replace("\", "/")
        'se v e una directory chiudo con "/" 
        If Directory.Exists(St) Then St = AggiustaPath(St)
        Dim Pos As Integer = InStrRev(St, "/", St.Length)
        If Pos > 0 Then Return Left(St, Pos)
        Return ""
    End Function

    Friend Function GetFileExtension(ByVal St As String) As String
        Dim Pos As Integer = InStrRev(St, ".", St.Length)
        If Pos > 0 Then Return Mid(St, Pos + 1)
        Return ""
    End Function

    Friend Function GetFileNameExtension(ByVal St As String) As String
        St = St.Replace("\", "/")
        Dim Pos As Integer = InStrRev(St, "/", St.Length)
        If Pos > 0 Then Return Mid(St, Pos + 1)
        Return St
    End Function


    ''' <summary>
    ''' "C:\a\b.tar.gz" gives "b.tar", because only the last extension is removed.
    ''' </summary>
    Friend Function GetFileName(ByVal St As String) As String
        St = St.Replace("\", "/")
        Dim Pos As Integer = InStrRev(St, "/", St.Length)
        Dim tmp As String
        If Pos > 0 Then
            tmp = Mid(St, Pos + 1)
        Else
            tmp = St
        End If

        Pos = InStrRev(tmp, ".", tmp.Length)
        If Pos > 0 Then Return Left(tmp, Pos - 1)
        Return tmp
    End Function

    ''' <summary>
    ''' Splits off the first folder through the ByRef argument: "a/b/c" returns "a" and leaves st as
    ''' "b/c". With no slash it returns "" and st is unchanged. Backslashes are not converted here.
    ''' </summary>
    Friend Function GetFirstWordDirectory(ByRef st As String) As String
        GetFirstWordDirectory = ""
        Dim pos As Integer = InStr(1, st, "/")
        If pos > 0 Then
            GetFirstWordDirectory = Left(st, pos - 1)
            st = Mid(st, pos + 1)
        End If
    End Function


    Friend Function CleanFileName(ByVal StFileName As String) As String
        StFileName = StFileName.Replace("\", "_")
        StFileName = StFileName.Replace("/", "_")
        StFileName = StFileName.Replace(":", "_")
        StFileName = StFileName.Replace("?", "_")
        StFileName = StFileName.Replace("""", "_")
        StFileName = StFileName.Replace("*", "_")
        StFileName = StFileName.Replace("<", "_")
        StFileName = StFileName.Replace(">", "_")
        Return StFileName
    End Function

#End Region

#Region "Lettura/Scrittura File"

    Friend Function FOpen(ByVal FileName As String, _
                         ByVal CreateNewFile As Boolean, _
                         ByVal Append As Boolean, _
                         ByVal BlReadOnly As Boolean) As FileStream
        ' With CreateNewFile an existing file is deleted first; if that fails, Nothing is returned
        ' and StErrMdlFile is left untouched.
        Try
            If CreateNewFile And (Dir(FileName) <> "") Then
                Kill(FileName)
            End If
        Catch
            Return Nothing
        End Try

        Dim FileAc As FileAccess
        Dim FileSh As FileShare = FileShare.Read

        FileAc = FileAccess.ReadWrite
        If BlReadOnly Then
            FileSh = FileShare.Read
            FileAc = FileAccess.Read
        End If

        ' FileMode.Append is only accepted with write-only access, so Append overrides BlReadOnly.
        If Append Then
            FileAc = FileAccess.Write
        End If


        Try
            If Append Then
                Return File.Open(FileName, FileMode.Append, FileAc, FileSh)
            Else
                Return File.Open(FileName, FileMode.OpenOrCreate, FileAc, FileSh)
            End If

        Catch
            StErrMdlFile = "Err " & Err.Number & ": " & Err.Description
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Always writes two uppercase digits: 10 is written as "0A" and 200 as "C8".
    ''' </summary>
    Friend Sub FWriteHex(ByVal ObjFile As FileStream, ByVal Dato As Byte)
        If Dato < 16 Then
            FWrite(ObjFile, "0" & Hex(Dato))
        Else
            FWrite(ObjFile, Hex(Dato))
        End If
    End Sub

    Friend Sub FWrite(ByVal ObjFile As FileStream, ByVal Dato As Byte)
        Dim Buffer(1) As Byte
        Buffer(0) = Dato
        ' A failed write reaches the caller.
        ObjFile.Write(Buffer, 0, 1)
    End Sub


    Friend Sub FWrite(ByVal ObjFile As FileStream, ByVal St As String)
        Dim buf() As Byte

        ' Writes St.Length bytes, so the conversion is expected to give one byte per character.
        buf = UtilString.String2ByteArray(St)

        For I As Long = 0 To St.Length - 1
            FWrite(ObjFile, buf(I))
        Next
    End Sub

    Friend Sub FWrite(ByVal ObjFile As FileStream, ByVal VtByte() As Byte)
        For I As Long = 0 To VtByte.Length - 1
            FWrite(ObjFile, VtByte(I))
        Next
    End Sub


    ''' <summary>
    ''' Writes the low four bytes of Dato, most significant first. Pow steps through 16777216,
    ''' 65536, 256 and 1, so 258 is written as 00 00 01 02 and any higher bits are dropped.
    ''' </summary>
    Friend Sub FWrite(ByVal ObjFile As FileStream, ByVal Dato As Long)
        Dim Pow As Long = 4294967296 '256^4

        Do
            Pow = Pow \ 256
            Dim B As Byte = (Dato \ Pow) And &HFF
            FWrite(ObjFile, B)
        Loop Until Pow = 1
    End Sub


    Friend Function FRead(ByVal ObjFile As FileStream, ByVal NumByte As Integer) As String
        Dim Byte_Read As Integer

        ' VB array bounds make the buffer NumByte + 1 long. Only the bytes actually read are kept,
        ' so end of file gives "".
        Dim Buffer(NumByte) As Byte
        Byte_Read = ObjFile.Read(Buffer, 0, NumByte)

        Return UtilString.ByteArray2String(Buffer, -1).Substring(0, Byte_Read)

    End Function

    Friend Function FRead1(ByVal ObjFile As FileStream, ByRef Dato As Byte) As Integer
        Dim Num_Read As Integer

        Dim Buffer(1) As Byte
        Num_Read = ObjFile.Read(Buffer, 0, 1)
        Dato = Buffer(0)

        Return Num_Read

    End Function

    Friend Function FReadLine(ByVal ObjFile As FileStream, ByRef St As String) As Integer
        St = ""
        Dim byte_letto As Integer

        Dim Buffer As Byte

        byte_letto = FRead1(ObjFile, Buffer)

        ' End of file also stops the loop, because byte_letto is then 0; a zero byte read from the
        ' file is kept. Chr maps each byte through the current ANSI code page.
        While Not (Buffer = 13 Or Buffer = 10 Or byte_letto = 0)
            St &= Chr(Buffer)
            byte_letto = FRead1(ObjFile, Buffer)
        End While

        ' A CR takes the LF of a CRLF with it; any other byte after the CR is left for the next line.
        If Buffer = 13 And byte_letto > 0 Then
            If FRead1(ObjFile, Buffer) > 0 And Buffer <> 10 Then ObjFile.Seek(-1, SeekOrigin.Current)
        End If

        ' Returns 0 when the file ended before a line break, so the last line may arrive in St
        ' together with a 0 result.
        Return byte_letto

    End Function

#End Region


#Region "Search"

    ''' <summary>
    ''' Appends the full paths of matching files, depth first, with each folder's own files before
    ''' its subfolders. A folder that cannot be listed is skipped silently.
    ''' </summary>
    Friend Sub IndexSearchFolder(ByVal VtFileName As ArrayList, _
                                ByVal Path As String, _
                                ByVal SearchFilter As String)


        Try
            Dim FileName As String


            For Each FileName In Directory.GetFiles(Path, SearchFilter)
                VtFileName.Add(FileName)
            Next
        Catch
        End Try


        ' A separate Try, so a failed file listing still lets the subfolders be searched.
        Try
            Dim DirName As String
            For Each DirName In Directory.GetDirectories(Path)
                IndexSearchFolder(VtFileName, DirName, SearchFilter)
            Next
        Catch
        End Try


    End Sub
#End Region

End Module
