Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.IO
Imports System.Threading.Tasks

''' <summary>
''' Module members are shared and callable without the module name; with no fields, the module holds
''' no data between calls.
''' </summary>
Module VBFunction

#Region "vb-like"
    ''' <summary>
    ''' c char n 個を含む文字列
    ''' </summary>
    ''' <param name="c"></param>
    ''' <param name="n"></param>
    ''' <returns></returns>
    Public Function VBstring(ByVal c As Char, ByVal n As Integer) As String
        Dim i As Integer
        Dim bc(0 To n - 1) As Byte
        Dim bcc As Byte = Asc(c)
        For i = 0 To n - 1
            bc(i) = bcc
        Next
        Return System.Text.Encoding.ASCII.GetString(bc)
    End Function
    ''' <summary>
    ''' 文字列sをn回反復
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="n"></param>
    ''' <returns></returns>
    Public Function VBstring(ByRef s As String, ByVal n As Integer) As String
        Dim i As Integer, sb As StringBuilder
        sb = New StringBuilder
        For i = 1 To n
            sb.Append(s)
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Delegates to the Visual Basic Left function, which returns the whole string when n exceeds
    ''' its length and throws for a negative n.
    ''' </summary>
    Public Function VBLeft(ByVal s As String, ByVal n As Integer) As String
        Return Left(s, n)
    End Function
    ''' <summary>
    ''' Returns s itself when it is no longer than n, otherwise Mid from the 1-based position L - n
    ''' + 1, so ("abcdef", 2) takes Mid(s, 5) = "ef".
    ''' </summary>
    Public Function VBRight(ByVal s As String, ByVal n As Integer) As String
        Dim L As Integer = s.Length
        If L <= n Then Return s
        Return Mid(s, L - n + 1)
    End Function
    ''' <summary>
    ''' Each swap overload exchanges the caller's two variables through a temporary; both parameters
    ''' are ByRef, so the exchange is visible to the caller, and the Object overload exchanges
    ''' references, not the objects' contents.
    ''' </summary>
    Public Sub swap(ByRef a As Integer, ByRef b As Integer)
        Dim t As Integer = a : a = b : b = t
    End Sub
    Public Sub swap(ByRef a As Int64, ByRef b As Int64)
        Dim t As Int64 = a : a = b : b = t
    End Sub
    Public Sub swap(ByRef a As Single, ByRef b As Single)
        Dim t As Single = a : a = b : b = t
    End Sub
    Public Sub swap(ByRef a As Double, ByRef b As Double)
        Dim t As Double = a : a = b : b = t
    End Sub
    Public Sub swap(ByRef a As String, ByRef b As String)
        Dim t As String = a : a = b : b = t
    End Sub
    Public Sub swap(ByRef a As Object, ByRef b As Object)
        Dim t As Object = a : a = b : b = t
    End Sub
    ''' <summary>
    ''' 利用できるCPU（コア）の数
    ''' </summary>
    ''' <returns></returns>
    Public Function GetCPUcores() As Integer
        ' ProcessorCount reports the logical processors visible to the process; GetLineStart and
        ' ParallelQuickSort read the same property directly to size their work.
        Return Environment.ProcessorCount
    End Function
    ''' <summary>
    ''' コマンドライン引数の取得
    ''' </summary>
    ''' <returns></returns>
    Public Function GetCMDargs() As String()
        ' Element 0 of the returned array is the program's own file name, so user arguments start
        ' at index 1.
        Return Environment.GetCommandLineArgs()
    End Function
    ''' <summary>
    ''' バイト配列を逆順にする
    ''' </summary>
    ''' <param name="a">バイト配列</param>
    ''' <returns></returns>
    Public Function ReverseByteArray(ByRef a() As Byte) As Byte()
        ' Copies into a new array by writing a(i) to t(L - i), so {1, 2, 3} returns {3, 2, 1} and
        ' the input keeps its order; an empty input has upper bound -1 and yields an empty array.
        Dim L As Integer = a.GetUpperBound(0), t(0 To L) As Byte
        For i As Integer = 0 To L
            t(L - i) = a(i)
        Next
        Return t
    End Function
    ''' <summary>
    ''' Returns the index of the first character that is neither a letter nor a digit, or -1 when
    ''' there is none, e.g. "ab_c" gives 2. Char.IsLetterOrDigit counts Unicode letters, so kana or
    ''' accented letters do not stop the scan.
    ''' </summary>
    Public Function FindFirstNonCharDigit(ByVal s As String) As Integer
        Dim i As Integer
        For i = 0 To s.Length - 1
            If Char.IsLetterOrDigit(s(i)) = False Then Exit For
        Next
        ' A For loop that runs to completion leaves its counter one past the limit, at s.Length,
        ' which marks "not found"; an empty string reaches this with i = 0 and returns -1.
        If i = s.Length Then Return -1
        Return i
    End Function
    ''' <summary>
    ''' 冗長な配列を排除する
    ''' </summary>
    ''' <param name="a">対象の配列</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NonRedundantArray(ByRef a() As String) As String()
        Dim L As Integer = a.GetUpperBound(0)
        If L < 0 Then Return {""}
        Dim m As Integer, flg(0 To L) As Boolean, j As Integer, i As Integer
        m = 0
        ' The outer loop stops before the last index, so a(L) is never tested for being empty
        ' itself; it is dropped only when an earlier kept string equals it.
        For i = 0 To L - 1
            If flg(i) = False Then
                If IsNothing(a(i)) OrElse a(i).Length < 1 Then
                    flg(i) = True
                Else
                    m += 1
                    For j = i + 1 To L
                        If flg(j) = False AndAlso IsNothing(a(j)) = False AndAlso a(j).Length > 0 AndAlso a(j) = a(i) Then
                            flg(j) = True
                        End If
                    Next
                End If
            End If
        Next
        ' m counts the kept strings among indices 0 to L - 1, and aout(0 To m) has m + 1 slots,
        ' one spare for a(L); when a(L) was flagged as a repeat, that spare slot is removed.
        If flg(L) = True Then m -= 1
        If m < 0 Then m = 0
        ' With a single element (L = 0) the first loop does nothing and aout gets one slot holding
        ' a(0) as it is.
        Dim aout(0 To m) As String, k As Integer = 0
        For i = 0 To L
            If flg(i) = False Then
                aout(k) = a(i)
                k += 1
            End If
        Next
        Return aout
    End Function
    ''' <summary>
    ''' 文字列のタイプを判断
    ''' </summary>
    ''' <param name="s">文字列</param>
    ''' <returns>1:文字　2:整数　3:実数（小数）</returns>
    ''' <remarks></remarks>
    Public Function JudgeStringType(ByRef s As String) As Integer
        Dim k As Integer = s.Length
        Dim nn As Integer = 0, nf As Integer = 0
        For i As Integer = 0 To k - 1
            If Char.IsLetter(s.Chars(i)) Then Return 1 ' 文字列内に文字がある
            ' Char.IsDigit accepts any Unicode decimal digit, so full-width digits count toward nn
            ' like ASCII ones.
            If Char.IsDigit(s.Chars(i)) Then
                nn += 1
            ElseIf s.Chars(i) = "."c Then
                nf += 1
            Else
                Return 1 ' 文字列内に英数字と'.'でない記号がある
            End If
        Next
        If nn > 0 Then
            If nf = 0 Then
                Return 2
            ElseIf nf = 1 Then
                Return 3
            Else
                Return 1
            End If
        Else
            Return 1
        End If
    End Function
    ''' <summary>
    ''' Javaライクなバイト配列indexOfメソッド．queryの最初のインデックスを返す
    ''' </summary>
    ''' <param name="b">対象のバイト列</param>
    ''' <param name="query">検索バイト</param>
    ''' <param name="start">開始インデックス</param>
    ''' <returns></returns>
    Public Function ByteIndexOf(ByRef b() As Byte, ByVal query As Byte, ByVal start As Integer) As Integer
        Dim maxb As Integer = b.GetUpperBound(0)
        If start > maxb Then Return -1
        For i As Integer = start To maxb
            If b(i) = query Then Return i
        Next
        Return -1
    End Function
    ''' <summary>
    ''' 配列を反転する
    ''' </summary>
    ''' <param name="a">配列</param>
    ''' <param name="L">開始アドレス</param>
    ''' <param name="R">終端アドレス</param>
    Public Sub ReverseArray(ByRef a() As Integer, Optional ByVal L As Integer = 0, Optional ByVal R As Integer = 0)
        If R = 0 Then R = a.GetUpperBound(0)
        If L >= R Then Exit Sub
        Dim t As Integer
        For i As Integer = 0 To CInt(Math.Floor((R - L) / 2))
            t = a(L + i) : a(L + i) = a(R - i) : a(R - i) = t
        Next
    End Sub
    ''' <summary>
    ''' UInt32 form of the same in-place reversal, with the same reading of R = 0.
    ''' </summary>
    Public Sub ReverseArray(ByRef a() As UInt32, Optional ByVal L As Integer = 0, Optional ByVal R As Integer = 0)
        If R = 0 Then R = a.GetUpperBound(0)
        If L >= R Then Exit Sub
        Dim t As UInt32
        For i As Integer = 0 To CInt(Math.Floor((R - L) / 2))
            t = a(L + i) : a(L + i) = a(R - i) : a(R - i) = t
        Next
    End Sub
    ''' <summary>
    ''' Long form of the same reversal; the Long MergeSortIP rotates its blocks through it.
    ''' </summary>
    Public Sub ReverseArray(ByRef a() As Long, Optional ByVal L As Integer = 0, Optional ByVal R As Integer = 0)
        If R = 0 Then R = a.GetUpperBound(0)
        If L >= R Then Exit Sub
        Dim t As Long
        For i As Integer = 0 To CInt(Math.Floor((R - L) / 2))
            t = a(L + i) : a(L + i) = a(R - i) : a(R - i) = t
        Next
    End Sub

    ''' <summary>
    ''' LastIndexOf gives a 0-based k and Mid is 1-based, so Mid(fn, k + 2) starts just past the
    ''' last dot: "a.tar.gz" gives "gz", "name." gives "" because Mid past the end returns an empty
    ''' string, and a name with no dot gives "".
    ''' </summary>
    Public Function GetFileExtension(ByVal fn As String) As String
        Dim k As Integer = fn.LastIndexOf(".")
        If k >= 0 Then
            Return Mid(fn, k + 2)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Uses the same k + 2 offset as GetFileExtension to return the text after the last separator,
    ''' so on Windows "C:\x\a.txt" gives "a.txt", a path ending in the separator gives "", and a
    ''' name with no separator is returned unchanged.
    ''' </summary>
    Public Function GetFileNameWithoutPath(ByVal fn As String) As String
        If IsNothing(fn) Then Return ""
        ' IO.Path.DirectorySeparatorChar ('\' on Windows, '/' on Linux) is the separator.
        Dim k As Integer = fn.LastIndexOf(IO.Path.DirectorySeparatorChar)
        If k >= 0 Then
            Return Mid(fn, k + 2)
        Else
            Return fn
        End If
    End Function
    ''' <summary>
    ''' Strips from the last '.' of the bare file name, after the folder part is removed, so
    ''' "C:\x\arch.tar.gz" gives "arch.tar" and dots in folder names play no part. A name whose only
    ''' dot is its first character, like ".bashrc", gives "" because k = 0 and VBLeft(s, 0) is
    ''' empty.
    ''' </summary>
    Public Function GetFileNameWithoutPathExt(ByVal fn As String) As String
        Dim s As String = GetFileNameWithoutPath(fn)
        Dim k As Integer = s.LastIndexOf(".")
        If k >= 0 Then
            Return VBLeft(s, k)
        Else
            Return s
        End If
    End Function
    ''' <summary>
    ''' Nothing and names with no separator both give ""; a separator at index 0 also gives "",
    ''' since VBLeft(fn, 0) is empty.
    ''' </summary>
    Public Function GetFilePath(ByVal fn As String) As String
        If IsNothing(fn) Then Return ""
        Dim k As Integer = fn.LastIndexOf(IO.Path.DirectorySeparatorChar)
        If k >= 0 Then
            ' The returned folder has no trailing separator: "C:\x\a.txt" gives "C:\x".
            Return VBLeft(fn, k)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Rebuilds the folder plus the name without its extension, e.g. "C:\x\a.b.txt" becomes "C:\x"
    ''' &amp; "\" &amp; "a.b" = "C:\x\a.b"; TSV2CSV appends ".csv" to this result to name its
    ''' output.
    ''' </summary>
    Public Function GetFileNameWithPathWOExt(ByVal fn As String) As String
        Dim s As String = GetFilePath(fn)
        ' Without a folder part, the result is the bare name rather than one starting with a separator.
        If s = "" Then Return GetFileNameWithoutPathExt(fn)
        Return s & IO.Path.DirectorySeparatorChar & GetFileNameWithoutPathExt(fn)
    End Function
    ''' <summary>
    ''' Leaves path as an existing, empty folder: a missing folder is created, and an existing one
    ''' has every file and subfolder removed while the folder itself stays, so anything already
    ''' inside is lost.
    ''' </summary>
    Public Sub PrepareDir(ByVal path As String)
        If My.Computer.FileSystem.DirectoryExists(path) = False Then
            ' Creation is repeated, with a 500 ms pause before each check, until DirectoryExists
            ' reports the folder, so the call does not return before the new folder is visible; an
            ' exception from CreateDirectory leaves the loop and reaches the caller.
            Do
10:             My.Computer.FileSystem.CreateDirectory(path)
                Threading.Thread.Sleep(500)
            Loop Until My.Computer.FileSystem.DirectoryExists(path)
        Else
            ' Files in every subfolder are deleted first, with read-only ones reset to Normal, so
            ' the recursive directory delete below meets no read-only files. A file that still
            ' cannot be deleted makes the call throw.
            For Each s As String In My.Computer.FileSystem.GetFiles(path, FileIO.SearchOption.SearchAllSubDirectories, "*.*")
                Try
                    File.Delete(s)
                Catch ex As Exception
                    ' ファイルが読み取り専用に設定されている場合を想定し,書き込み可能にしてから再度削除を試みる
                    Try
                        File.SetAttributes(s, FileAttributes.Normal)
                        File.Delete(s)
                    Catch ex2 As Exception
                        Throw
                    End Try
                End Try
            Next
            ' Only top-level subfolders are listed; Directory.Delete with recursive set to True
            ' removes each one with everything below it, and by now those trees hold only folders
            ' because every file was deleted in the loop before.
            For Each s As String In My.Computer.FileSystem.GetDirectories(path, FileIO.SearchOption.SearchTopLevelOnly)
                IO.Directory.Delete(s, True)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Leading separators stay, later empty segments are dropped and a '\' is appended, so
    ''' "C:\\data" is checked as "C:\data\" and "\\srv\share" as "\\srv\share\".
    ''' </summary>
    Public Function isDirExist(ByVal strPath As String) As Boolean
        '各部ごとに配列に格納
        Dim strDir As String() = strPath.Split("\"c)
        '末尾に\マークをつける
        strPath = strPath.Substring(0, strPath.Length - strPath.TrimStart("\"c).Length)
        ' Rebuilds the path from its non-empty parts after the leading run of '\' kept by the
        ' Substring step; only '\' splits the path, so a '/' inside a part passes through
        ' unchanged.
        For i As Integer = 0 To strDir.Length - 1
            If strDir(i) <> "" Then
                strPath &= strDir(i) & "\"
            End If
        Next
        'チェック開始
        Return Directory.Exists(strPath)
    End Function
    ''' <summary>
    ''' Reads the whole file into memory, turns every tab into a comma with no other change to the
    ''' text, and writes the result beside the input with a ".csv" extension, e.g. "C:\d\t.tsv"
    ''' produces "C:\d\t.csv"; an input already named with ".csv" is overwritten by its own
    ''' conversion.
    ''' </summary>
    Public Sub TSV2CSV(ByVal fn As String)
        Dim s As String = System.IO.File.ReadAllText(fn)
        s = s.Replace(vbTab, ",")
        System.IO.File.WriteAllText(GetFileNameWithPathWOExt(fn) & ".csv", s)
    End Sub
    ''' <summary>
    ''' The FileInfo constructor does not check the disk; reading Length returns the size in bytes
    ''' and throws FileNotFoundException when fn does not exist.
    ''' </summary>
    Public Function GetFileSize(ByVal fn As String) As Long
        Dim fi As New System.IO.FileInfo(fn)
        Return fi.Length
    End Function
    ''' <summary>
    ''' 指定されたパスにあるファイル名を取得する
    ''' </summary>
    ''' <param name="dir">ディレクトリのパス</param>
    ''' <param name="filter">"*.txt"とか入れる</param>
    ''' <returns></returns>
    Public Function GetFilesInDir(ByVal dir As String, Optional ByVal filter As String = "", Optional ByVal sortmode As Integer = 0) As String()
        Dim di As New System.IO.DirectoryInfo(dir)
        Dim fi() As System.IO.FileInfo
        If filter = "" Then
            fi = di.GetFiles()
        Else
            fi = di.GetFiles(filter)
        End If
        Dim m As Integer = fi.GetUpperBound(0), s(0 To m) As String
        For i As Integer = 0 To m
            s(i) = fi(i).FullName
        Next
        Select Case sortmode
            Case 0
            Case 1 ' 名前
                Array.Sort(s)
            Case 2 ' 時刻
                Dim t(0 To m) As Date
                For i As Integer = 0 To m
                    t(i) = fi(i).LastWriteTime
                Next
                ' Array.Sort with keys and items reorders s exactly as it reorders the times, so
                ' each path stays paired with its own LastWriteTime.
                Array.Sort(t, s)
        End Select
        Return s
    End Function
    ''' <summary>
    ''' １列に１数字で記されたファイルから配列へ
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadLinesToStringArray(ByVal filename As String) As String()
        Dim file As New IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Dim sr As New System.IO.StreamReader(file)
        Dim i As Integer = 0
        Do
            sr.ReadLine()
            i += 1
        Loop Until sr.EndOfStream = True
        sr.Close()
        file.Close()
        Dim a(0 To i) As String
        file = New IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        sr = New StreamReader(file)
        ' Only the i lines counted in the first pass are read, so lines added to the file between
        ' the passes are not included.
        For j As Integer = 1 To i
            a(j) = sr.ReadLine
        Next
        sr.Close()
        file.Close()
        Return a
    End Function
    ''' <summary>
    ''' 数値に変換
    ''' </summary>
    ''' <param name="filename">ファイル名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadLinesToIntegerArray(ByVal filename As String) As Integer()
        Dim s() As String = ReadLinesToStringArray(filename)
        Dim m As Integer = s.GetUpperBound(0), a(0 To m) As Integer
        For i As Integer = 1 To m
            a(i) = s(i)
        Next
        Return a
    End Function
    ''' <summary>
    ''' 数値に変換
    ''' </summary>
    ''' <param name="filename">ファイル名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadLinesToLongArray(ByVal filename As String) As Long()
        Dim s() As String = ReadLinesToStringArray(filename)
        Dim m As Integer = s.GetUpperBound(0), a(0 To m) As Long
        For i As Integer = 1 To m
            a(i) = s(i)
        Next
        Return a
    End Function
    ''' <summary>
    ''' 数値に変換
    ''' </summary>
    ''' <param name="filename">ファイル名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadLinesToSingleArray(ByVal filename As String) As Single()
        Dim s() As String = ReadLinesToStringArray(filename)
        Dim m As Integer = s.GetUpperBound(0), a(0 To m) As Single
        For i As Integer = 1 To m
            a(i) = s(i)
        Next
        Return a
    End Function
    ''' <summary>
    ''' 数値に変換
    ''' </summary>
    ''' <param name="filename">ファイル名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadLinesToDoubleArray(ByVal filename As String) As Double()
        Dim s() As String = ReadLinesToStringArray(filename)
        Dim m As Integer = s.GetUpperBound(0), a(0 To m) As Double
        For i As Integer = 1 To m
            a(i) = s(i)
        Next
        Return a
    End Function
    ''' <summary>
    ''' 行数をカウント
    ''' </summary>
    ''' <param name="fname">ファイル名</param>
    ''' <returns></returns>
    ''' <remarks>Integerは21億（LF文字だとその1/2）を超えるデータは扱えないから</remarks>
    Public Function CountLines(ByRef fname As String) As Integer
        Dim chunkSize As Integer = 100000000
        If FileLen(fname) <= chunkSize Then
            Dim b() As Byte = System.IO.File.ReadAllBytes(fname), maxb As Integer = b.GetUpperBound(0), n As Integer = 0
            For i As Integer = 0 To maxb
                If b(i) = 10 Then n += 1 '改行コード
            Next
            Return n
        End If
        ' In the streamed path StreamReader decodes the bytes, as UTF-8 unless a byte order mark
        ' says otherwise; in UTF-8 each '\n' character is exactly one LF byte, so both paths give
        ' the same count for such files.
        Dim fs As New System.IO.FileStream(fname, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
        Dim sr As New System.IO.StreamReader(fs), m As Integer = 0
        Dim c(0 To chunkSize - 1) As Char
        Do Until sr.EndOfStream
            ' Read returns how many characters it placed in c, which can be fewer than chunkSize,
            ' so k limits the scan to the freshly read part and characters left from an earlier
            ' block are not counted again.
            Dim k As Integer = sr.Read(c, 0, chunkSize) - 1
            For i As Integer = 0 To k
                If CStr(c(i)) = vbLf Then m += 1 '改行コード
            Next
        Loop
        sr.Close() : fs.Close()
        Return m
    End Function
    ''' <summary>
    ''' 行数をカウント　非常に高速：for RNAseq
    ''' </summary>
    ''' <param name="fn"></param>
    ''' <returns></returns>
    Public Function CountLineFast(ByVal fn As String) As Integer
        Dim b() As Byte = System.IO.File.ReadAllBytes(fn), maxb As Integer = b.GetUpperBound(0), n As Integer = 0
        For i As Integer = 0 To maxb
            If b(i) = 10 Then n += 1 '改行コード
        Next
        Return n
    End Function
    ''' <summary>
    ''' ファイル内に特定のバイトが出現するバイト位置（バイトカウント０スタート）の一覧を返す
    ''' </summary>
    ''' <param name="fn">ファイル名</param>
    ''' <param name="symbol">バイト（例：改行文字 10）</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSymbolPosInFile(ByVal fn As String, ByVal symbol As Byte, Optional ByVal verboseMode As Integer = 1) As Long()
        Dim Nperblock As Long = 1000000000, fl As Long = FileLen(fn)
        Dim Nblock As Integer
        ' Nblock is the ceiling of fl / Nperblock: 2,500,000,000 bytes leave a remainder and give
        ' floor(2.5) + 1 = 3 blocks, 2,000,000,000 give exactly 2, and an empty file gives 0
        ' blocks and an empty result.
        If fl Mod Nperblock > 0 Then
            Nblock = CInt(Math.Floor(fl / Nperblock) + 1)
        Else
            Nblock = CInt(fl / Nperblock)
        End If
        Dim fs As New System.IO.FileStream(fn, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
        Dim br As New BinaryReader(fs), bmax As Integer, v As ArrayList = New ArrayList(10000)
        ZMath.tic()
        For iblock As Integer = 1 To Nblock
            ' ReadBytes returns fewer bytes for the last block, and bmax follows the array
            ' actually returned, so only bytes read from the file are scanned.
            Dim b() As Byte = br.ReadBytes(Nperblock)
            If verboseMode >= 1 Then Console.Write("block #" & iblock.ToString & " read. time=" & ZMath.toc_second(2))
            bmax = b.GetUpperBound(0)
            For j As Integer = 0 To bmax
                ' v is an ArrayList, so each Long offset is boxed here and converted back to Long
                ' when copied into vout.
                If b(j) = symbol Then v.Add((iblock - 1) * Nperblock + j)
            Next
            If verboseMode >= 1 Then Console.WriteLine("   symbol found=" & v.Count.ToString & ", time=" & ZMath.toc_second(2))
        Next
        br.Close() : fs.Close()
        Dim vout(0 To v.Count - 1) As Long
        For i As Integer = 0 To v.Count - 1
            vout(i) = v(i)
            If verboseMode >= 2 Then Console.Write(vout(i).ToString & " ")
        Next
        If verboseMode >= 2 Then Console.WriteLine()
        Return vout
    End Function

    ''' <summary>
    ''' Reads TargetSize characters and, when that many were available, keeps reading one character
    ''' at a time until the next one is LF (10) or the stream ends, so each chunk ends at a line
    ''' boundary and the LF is left for the next call. The characters are turned into bytes with
    ''' ASCII encoding, so any character above 127 becomes '?'. With TargetSize 5 on "abcdefg\nxyz"
    ''' the result is the bytes of "abcdefg" and the next call starts at the LF.
    ''' </summary>
    Public Function ReadBytesToLF(ByRef sr As System.IO.StreamReader, ByVal TargetSize As System.UInt32) As Byte()
        Dim BufferSize As System.UInt32
        '必要な場合、サイズを大幅に(本実装では Max 2GBのとき 2GB)
        If TargetSize > 1000000000 Then
            BufferSize = 2000000000
        Else
            BufferSize = TargetSize * 2
            If TargetSize < 1000000 Then BufferSize = 2000000
        End If

        Dim buf(0 To CInt(BufferSize)) As Char

        Dim reads As System.UInt32 = sr.ReadBlock(buf, 0, TargetSize)

        ' A short read means the stream ended, so there is no line to complete and only the
        ' characters actually read are returned.
        If reads < TargetSize Then
            Return System.Text.Encoding.ASCII.GetBytes(buf, 0, reads)
        Else
            ' □を追加していく

            Dim tarnum As System.UInt32 = TargetSize

            Dim nextchar As Integer

            While True
                nextchar = sr.Peek()

                If (nextchar < 0) Then
                    Exit While
                End If

                ' Only LF stops the extension, so with CRLF line endings the CR is appended and
                ' the chunk ends with it.
                If (nextchar = 10) Then
                    Exit While
                End If

                ' Peek does not consume the character, so this Read takes it into buf at tarnum,
                ' the next free slot.
                sr.Read(buf, tarnum, 1)
                '余分に読んでるので進める。
                tarnum = tarnum + 1
            End While

            Return System.Text.Encoding.ASCII.GetBytes(buf, 0, tarnum)
        End If

    End Function

    ''' <summary>
    ''' Returns the 0-based offset where each line starts: 0 when the first byte is not LF, plus i +
    ''' 1 for each LF at an index i before the last byte, so no offset points past the array. For
    ''' "ab\ncd\n" (maxb = 5) the result is {0, 3}; the LF at index 5 adds nothing. A leading LF
    ''' leaves out offset 0, and its own i + 1 adds offset 1 instead.
    ''' </summary>
    Public Function GetLineStart(ByVal b() As Byte) As Integer()
        Dim n As Integer = Environment.ProcessorCount, maxb As Integer = b.GetUpperBound(0)
        ' The serial scan is used when the array has fewer than about 1,000 bytes per processor or
        ' there is only one processor; otherwise the scan is split across ProcessorCount tasks.
        If maxb < n * 1000 Or n = 1 Then
            Dim v As New ArrayList(10000)
            If b(0) <> 10 Then v.Add(0) '1バイトめでない場合追加
            For i As Integer = 0 To maxb - 1
                If b(i) = 10 Then v.Add(i + 1) 'LFなら，次のバイトは行頭を示す
            Next
            Dim vout(0 To v.Count - 1) As Integer
            For i As Integer = 0 To v.Count - 1
                vout(i) = v(i)
            Next
            Return vout
        End If
        ' Per-task state: ista and iend bound the byte range of task i, iv(i) collects its
        ' offsets, jj(i) counts them and nj(i) is the current capacity of iv(i).
        Dim ista(0 To n - 1) As Integer, iend(0 To n - 1) As Integer, jj(0 To n - 1) As Integer, nj(0 To n - 1) As Integer, iv(0 To n - 1)() As Integer
        Dim nt As Integer = CInt(maxb / n)
        For i As Integer = 0 To n - 1
            ista(i) = CInt(maxb / nt * i)
            jj(i) = 0
            nj(i) = 1000000
            ReDim iv(i)(0 To nj(i))
        Next
        ' Each range ends one before the next one starts and the last ends at maxb - 1, so
        ' together the ranges cover 0 to maxb - 1 exactly once and in ascending order.
        For i As Integer = 0 To n - 2
            iend(i) = ista(i + 1) - 1
        Next
        iend(n - 1) = maxb - 1
        ' Each task reads the shared b but writes only its own element ii of iv, jj and nj, so no
        ' two tasks write the same element; Parallel.For returns only after every task has
        ' finished, which the merge below depends on.
        Parallel.For(0, n, _
        Sub(ii As Integer)
            Dim jstart As Integer = ista(ii), jend As Integer = iend(ii)
            For j As Integer = jstart To jend
                If b(j) = 10 Then '改行コードだったら
                    iv(ii)(jj(ii)) = j + 1
                    jj(ii) += 1
                    ' When a task's list is full its capacity doubles, and ReDim Preserve copies
                    ' the offsets found so far into the larger array stored back in iv(ii).
                    If jj(ii) >= nj(ii) Then
                        nj(ii) *= 2
                        ReDim Preserve iv(ii)(0 To nj(ii))
                    End If
                End If
            Next
        End Sub)
        ' The total is the sum of the per-task counts plus one for offset 0 when the first byte is
        ' not LF.
        Dim m As Integer = 0
        For i As Integer = 0 To n - 1
            m += jj(i)
        Next
        If b(0) <> 10 Then m += 1 'B1がLFでなければ
        Dim vout2(0 To m - 1) As Integer
        Dim k As Integer
        If b(0) <> 10 Then
            vout2(0) = 0
            k = 1
        Else
            k = 0
        End If
        ' Per-task lists are copied in task order; because the ranges ascend, the combined offsets
        ' come out ascending without any sort.
        For i As Integer = 0 To n - 1
            For j As Integer = 0 To jj(i) - 1
                vout2(k) = iv(i)(j) : k += 1
            Next
        Next
        Return vout2
    End Function
#End Region

#Region "Quicksort"

#Region "parallel"
    ''' <summary>
    ''' Sorts the whole array with the task-based quicksort: partitioning may start new tasks down
    ''' to depth ProcessorCount - 1, and ranges of at most 2 ^ 11 = 2048 elements go straight to
    ''' Array.Sort. An empty array has upper bound -1 and returns at once.
    ''' </summary>
    Public Sub ParallelQuickSort(ByVal input() As Integer)
        ParallelQuickSort(input, 0, input.GetUpperBound(0), 0, Environment.ProcessorCount - 1, 2 ^ 11)
    End Sub
    ''' <summary>
    ''' Sorts input and reorders b in step, so each b(i) stays with the key it started beside; b
    ''' needs at least as many elements as input.
    ''' </summary>
    Public Sub ParallelQuickSort(ByVal input() As Integer, ByVal b() As Integer)
        ParallelQuickSort(input, b, 0, input.GetUpperBound(0), 0, Environment.ProcessorCount - 1, 2 ^ 11)
    End Sub
    ''' <summary>
    ''' Same as the paired overload with a UInt32 companion array.
    ''' </summary>
    Public Sub ParallelQuickSort(ByVal input() As Integer, ByVal b() As UInt32)
        ParallelQuickSort(input, b, 0, input.GetUpperBound(0), 0, Environment.ProcessorCount - 1, 2 ^ 11)
    End Sub
    ''' <summary>
    ''' Sorts input(start..end) inclusive. A range goes to Array.Sort when it holds at most
    ''' minBlockSize elements or depth exceeds maxDepth; otherwise PartitionBlock puts one pivot at
    ''' its final index and the two sides, which exclude the pivot and do not overlap, are sorted by
    ''' two new tasks while this call blocks in Task.WaitAll. Each partitioning level doubles the
    ''' ranges, so with maxDepth = 3 at most 2 ^ 4 = 16 ranges end up in Array.Sort.
    ''' </summary>
    Public Sub ParallelQuickSort(ByVal input() As Integer, ByVal start As Integer, ByVal [end] As Integer, ByVal depth As Integer, ByVal maxDepth As Integer, ByVal minBlockSize As Integer)
        If (start >= [end]) Then Exit Sub
        If (depth > maxDepth OrElse [end] - start < minBlockSize) Then
            Array.Sort(input, start, [end] - start + 1)
        Else
            Dim partition As Integer = PartitionBlock(input, start, [end])
            Task.WaitAll(New Task() {
                Task.Factory.StartNew(Function()
                                          ParallelQuickSort(input, start, partition - 1, depth + 1, maxDepth, minBlockSize)
                                          Return Nothing
                                      End Function),
                Task.Factory.StartNew(Function()
                                          ParallelQuickSort(input, partition + 1, [end], depth + 1, maxDepth, minBlockSize)
                                          Return Nothing
                                      End Function)})
        End If
    End Sub
    ''' <summary>
    ''' Paired form: Array.Sort with keys and items and the paired PartitionBlock move b's elements
    ''' wherever input's move.
    ''' </summary>
    Public Sub ParallelQuickSort(ByVal input() As Integer, ByVal b() As Integer, ByVal start As Integer, ByVal [end] As Integer, ByVal depth As Integer, ByVal maxDepth As Integer, ByVal minBlockSize As Integer)
        If (start >= [end]) Then Exit Sub
        If (depth > maxDepth OrElse [end] - start < minBlockSize) Then
            Array.Sort(input, b, start, [end] - start + 1)
        Else
            Dim partition As Integer = PartitionBlock(input, b, start, [end])
            Task.WaitAll(New Task() {
                Task.Factory.StartNew(Function()
                                          ParallelQuickSort(input, b, start, partition - 1, depth + 1, maxDepth, minBlockSize)
                                          Return Nothing
                                      End Function),
                Task.Factory.StartNew(Function()
                                          ParallelQuickSort(input, b, partition + 1, [end], depth + 1, maxDepth, minBlockSize)
                                          Return Nothing
                                      End Function)})
        End If
    End Sub
    ''' <summary>
    ''' UInt32 companion form of the paired quicksort, with the same depth and size limits.
    ''' </summary>
    Public Sub ParallelQuickSort(ByVal input() As Integer, ByVal b() As UInt32, ByVal start As Integer, ByVal [end] As Integer, ByVal depth As Integer, ByVal maxDepth As Integer, ByVal minBlockSize As Integer)
        If (start >= [end]) Then Exit Sub
        If (depth > maxDepth OrElse [end] - start < minBlockSize) Then
            Array.Sort(input, b, start, [end] - start + 1)
        Else
            Dim partition As Integer = PartitionBlock(input, b, start, [end])
            Task.WaitAll(New Task() {
                Task.Factory.StartNew(Function()
                                          ParallelQuickSort(input, b, start, partition - 1, depth + 1, maxDepth, minBlockSize)
                                          Return Nothing
                                      End Function),
                Task.Factory.StartNew(Function()
                                          ParallelQuickSort(input, b, partition + 1, [end], depth + 1, maxDepth, minBlockSize)
                                          Return Nothing
                                      End Function)})
        End If
    End Sub
    ''' <summary>
    ''' Partitions around the value at start: the pivot is parked at end, every element not above it
    ''' is swapped into a growing front block, and the pivot is then swapped into the slot after
    ''' that block, whose index is returned. For {3, 1, 4, 2}, parking gives {2, 1, 4, 3}, 2 and 1
    ''' join the front block, 4 does not, and the last swap yields {2, 1, 3, 4} with result 2.
    ''' Elements before the result are at most the pivot and those after it are greater.
    ''' </summary>
    Private Function PartitionBlock(ByVal input() As Integer, ByVal start As Integer, ByVal [end] As Integer) As Integer
        Dim pivot As Integer = input(start)

        swap(input, start, [end])

        Dim partition As Integer = start
        For i As Integer = start To [end] - 1
            If input(i) <= pivot Then
                swap(input, i, partition)
                partition += 1
            End If
        Next
        swap(input, partition, [end])
        Return partition
    End Function
    ''' <summary>
    ''' Same partition, applying every swap to b at the same indices so the pairs stay aligned.
    ''' </summary>
    Private Function PartitionBlock(ByVal input() As Integer, ByVal b() As Integer, ByVal start As Integer, ByVal [end] As Integer) As Integer
        Dim pivot As Integer = input(start)
        swap(input, start, [end]) : swap(b, start, [end])
        Dim partition As Integer = start
        For i As Integer = start To [end] - 1
            If input(i) <= pivot Then
                swap(input, i, partition) : swap(b, i, partition)
                partition += 1
            End If
        Next
        swap(input, partition, [end]) : swap(b, partition, [end])
        Return partition
    End Function
    ''' <summary>
    ''' UInt32 companion form of the paired partition.
    ''' </summary>
    Private Function PartitionBlock(ByVal input() As Integer, ByVal b() As UInt32, ByVal start As Integer, ByVal [end] As Integer) As Integer
        Dim pivot As Integer = input(start)
        swap(input, start, [end]) : swap(b, start, [end])
        Dim partition As Integer = start
        For i As Integer = start To [end] - 1
            If input(i) <= pivot Then
                swap(input, i, partition) : swap(b, i, partition)
                partition += 1
            End If
        Next
        swap(input, partition, [end]) : swap(b, partition, [end])
        Return partition
    End Function
    ''' <summary>
    ''' Index-based swap used by PartitionBlock; its array-plus-two-indices signature keeps it apart
    ''' from the public ByRef swaps, which take two variables.
    ''' </summary>
    Private Sub swap(ByVal input() As Integer, ByVal first As Integer, ByVal second As Integer)
        Dim temp As Integer = input(first)
        input(first) = input(second)
        input(second) = temp
    End Sub
    ''' <summary>
    ''' UInt32 form of the index-based swap, used on the companion arrays.
    ''' </summary>
    Private Sub swap(ByVal input() As UInt32, ByVal first As Integer, ByVal second As Integer)
        Dim temp As UInt32 = input(first)
        input(first) = input(second)
        input(second) = temp
    End Sub
#End Region

#Region "non-parallel"

    ''' <summary>
    ''' Sorts list(min..max) inclusive in place. Ranges where max - min is below 21, that is up to
    ''' 21 elements, use insertion sort; larger ones take the median of list(min), list(mid) and
    ''' list(max) as pivot, partition, and recurse on the two sides.
    ''' </summary>
    Public Sub Quicksort(ByRef list() As Int32, ByVal min As Int32, ByVal max As Int32)
        ' The insertion shift stops at list(j) <= temp, so equal values keep their order within
        ' these small ranges.
        If max - min < 21 Then ' use insertion sort on 20 or less
            For i As Integer = min + 1 To max
                Dim temp As Int32 = list(i)
                Dim j As Integer = i - 1
                While j >= min
                    If list(j) <= temp Then Exit While
                    list(j + 1) = list(j)
                    j -= 1
                End While
                list(j + 1) = temp
            Next
        Else
            Dim mid As Int32, mval As Int32, pval As Int32, i As Int32, j As Int32
            ' CInt rounds .5 to the nearest even integer, so mid always lies between min and max;
            ' for min = 0 and max = 21 it gives 10.
            mid = CInt((min + max) / 2)
            ' Each branch picks the index holding the middle of the three values. For list(min) =
            ' 7, list(mid) = 2 and list(max) = 5, 7 > 2 holds but neither 5 > 7 nor 2 > 5 does, so
            ' pval = max and the pivot is 5.
            If list(min) > list(mid) Then
                If list(max) > list(min) Then
                    pval = min
                ElseIf list(mid) > list(max) Then
                    pval = mid
                Else
                    pval = max
                End If
            Else
                If list(max) < list(min) Then
                    pval = min
                ElseIf list(mid) < list(max) Then
                    pval = mid
                Else
                    pval = max
                End If
            End If
            mval = list(pval)
            ' The pivot value is moved into list(min) so that slot can serve as the first hole of
            ' the partition; mid is reused here as a plain temporary.
            If pval <> min Then
                mid = list(pval)
                list(pval) = list(min)
                list(min) = mid
            End If
            i = min
            j = max
            ' Hole-filling partition. j scans down for a value not above mval and moves it into the
            ' hole at i. i then scans up for a value not below mval and moves it into the hole at
            ' j, and j steps past it. Both scans stop at values equal to mval, so a run of equal
            ' values is split near its middle. When the scans meet, the pivot fills the last hole,
            ' with values up to mval to its left and values from mval up to its right.
            Do
                While list(j) > mval
                    j -= 1
                    If j <= i Then Exit While
                End While
                If j <= i Then
                    list(i) = mval
                    Exit Do
                Else
                    list(i) = list(j)
                    i += 1
                    While list(i) < mval
                        i += 1
                        If i >= j Then Exit While
                    End While
                    If i >= j Then
                        i = j : list(j) = mval
                        Exit Do
                    Else
                        list(j) = list(i)
                        j -= 1
                    End If
                End If
            Loop
            ' The pivot at i is already in its final place, so neither recursive call includes it,
            ' and each side is shorter than the range, which ends the recursion.
            Quicksort(list, min, i - 1)
            Quicksort(list, i + 1, max)
        End If
    End Sub
#End Region

#End Region

#Region "insertion sort"
    ''' <summary>
    ''' バブルソート
    ''' </summary>
    ''' <param name="a">配列</param>
    ''' <remarks>おおよそ800行目で挿入ソートよりも遅くなる</remarks>
    Public Sub BubbleSort(ByRef a() As Integer)
        ' Moves each a(i) leftward by adjacent swaps until the element before it is not larger,
        ' which sorts ascending in place; the <= test stops at equal values, so equal elements
        ' keep their order. Arrays with fewer than two elements are left as they are.
        Dim l As Integer = a.GetUpperBound(0), t As Integer
        For i As Integer = 1 To l
            For j As Integer = i - 1 To 0 Step -1
                If a(j) <= a(j + 1) Then Exit For
                t = a(j) : a(j) = a(j + 1) : a(j + 1) = t
            Next
        Next
    End Sub
    ''' <summary>
    ''' 挿入ソートIN
    ''' </summary>
    ''' <param name="a">整列させる配列</param>
    ''' <remarks>クイックソートと近い速度で動作する</remarks>
    Public Sub InsertSort(ByRef a() As Integer)
        ' Larger elements shift right by one and s drops into the gap; the <= stop keeps equal
        ' elements in their order, and an empty or one-element array is left unchanged.
        Dim l As Integer = a.GetUpperBound(0), s As Integer, i As Integer, j As Integer
        For i = 1 To l
            s = a(i) : j = i - 1
            While j >= 0
                If a(j) <= s Then Exit While
                a(j + 1) = a(j) : j -= 1
            End While
            a(j + 1) = s
        Next
    End Sub
    Public Sub InsertSort(ByRef a() As UInt32)
        ' UInt32 form of the same insertion sort.
        Dim l As Integer = a.GetUpperBound(0), s As UInt32, i As Integer, j As Integer
        For i = 1 To l
            s = a(i) : j = i - 1
            While j >= 0
                If a(j) <= s Then Exit While
                a(j + 1) = a(j) : j -= 1
            End While
            a(j + 1) = s
        Next
    End Sub
    Public Sub InsertSort(ByRef a() As Long)
        ' Long form of the same insertion sort; the Long MergeSortIterative uses it for arrays
        ' under 30 elements.
        Dim l As Integer = a.GetUpperBound(0), s As Long, i As Integer, j As Integer
        For i = 1 To l
            s = a(i) : j = i - 1
            While j >= 0
                If a(j) <= s Then Exit While
                a(j + 1) = a(j) : j -= 1
            End While
            a(j + 1) = s
        Next
    End Sub
    ''' <summary>
    ''' 挿入ソートIN
    ''' </summary>
    ''' <param name="a">整列させる配列</param>
    ''' <param name="b">整列させる配列</param>
    ''' <remarks></remarks>
    Public Sub InsertSort(ByRef a() As Integer, ByRef b() As Integer)
        ' Sorts a ascending and moves b(j) with every shift of a(j), so b ends up in the order of
        ' its keys; b must be at least as long as a.
        Dim l As Integer = a.GetUpperBound(0), s As Integer, t As Integer, i As Integer, j As Integer
        For i = 1 To l
            s = a(i) : t = b(i) : j = i - 1
            While j >= 0
                If a(j) <= s Then Exit While
                a(j + 1) = a(j) : b(j + 1) = b(j) : j -= 1
            End While
            a(j + 1) = s : b(j + 1) = t
        Next
    End Sub
    Public Sub InsertSort(ByRef a() As Integer, ByRef b() As UInt32)
        ' Same paired insertion sort with a UInt32 companion; MergeSortIterative uses it for small
        ' arrays.
        Dim l As Integer = a.GetUpperBound(0), s As Integer, t As UInt32, i As Integer, j As Integer
        For i = 1 To l
            s = a(i) : t = b(i) : j = i - 1
            While j >= 0
                If a(j) <= s Then Exit While
                a(j + 1) = a(j) : b(j + 1) = b(j) : j -= 1
            End While
            a(j + 1) = s : b(j + 1) = t
        Next
    End Sub
    Public Sub InsertSort(ByRef a() As UInt32, ByRef b() As UInt32)
        ' Paired insertion sort with UInt32 keys and a UInt32 companion.
        Dim l As Integer = a.GetUpperBound(0), s As UInt32, t As UInt32, i As Integer, j As Integer
        For i = 1 To l
            s = a(i) : t = b(i) : j = i - 1
            While j >= 0
                If a(j) <= s Then Exit While
                a(j + 1) = a(j) : b(j + 1) = b(j) : j -= 1
            End While
            a(j + 1) = s : b(j + 1) = t
        Next
    End Sub
    ''' <summary>
    ''' Sorts a(min..max) with b and c moved in step. A negative min or max stands for 0 or the
    ''' upper bound, so the defaults cover the whole array. descending stops the shift at a(j) &gt;=
    ''' si instead: {1, 3, 2} becomes {3, 1, 2} after i = 1 and {3, 2, 1} after i = 2. In both
    ''' directions equal keys keep their order.
    ''' </summary>
    Public Sub InsertSort(ByRef a() As Integer, ByRef b() As Long, ByRef c() As Integer, Optional ByVal min As Integer = -1, Optional ByVal max As Integer = -1, Optional ByVal descending As Boolean = False)
        If min < 0 Then min = 0
        If max < 0 Then max = a.GetUpperBound(0)
        If descending Then
            For i As Integer = min + 1 To max
                Dim si As Integer = a(i), sl As Long = b(i), sc As Integer = c(i)
                Dim j As Integer = i - 1
                While j >= min
                    If a(j) >= si Then Exit While
                    a(j + 1) = a(j) : b(j + 1) = b(j) : c(j + 1) = c(j)
                    j -= 1
                End While
                a(j + 1) = si : b(j + 1) = sl : c(j + 1) = sc
            Next
        Else
            For i As Integer = min + 1 To max
                Dim si As Integer = a(i), sl As Long = b(i), sc As Integer = c(i)
                Dim j As Integer = i - 1
                While j >= min
                    If a(j) <= si Then Exit While
                    a(j + 1) = a(j) : b(j + 1) = b(j) : c(j + 1) = c(j)
                    j -= 1
                End While
                a(j + 1) = si : b(j + 1) = sl : c(j + 1) = sc
            Next
        End If
    End Sub
    ''' <summary>
    ''' Two-array form of the same routine, with b following a and the same defaults for min, max
    ''' and descending.
    ''' </summary>
    Public Sub InsertSort(ByRef a() As Integer, ByRef b() As Long, Optional ByVal min As Integer = -1, Optional ByVal max As Integer = -1, Optional ByVal descending As Boolean = False)
        If min < 0 Then min = 0
        If max < 0 Then max = a.GetUpperBound(0)
        If descending Then
            For i As Integer = min + 1 To max
                Dim si As Integer = a(i), sl As Long = b(i)
                Dim j As Integer = i - 1
                While j >= min
                    If a(j) >= si Then Exit While
                    a(j + 1) = a(j) : b(j + 1) = b(j)
                    j -= 1
                End While
                a(j + 1) = si : b(j + 1) = sl
            Next
        Else
            For i As Integer = min + 1 To max
                Dim si As Integer = a(i), sl As Long = b(i)
                Dim j As Integer = i - 1
                While j >= min
                    If a(j) <= si Then Exit While
                    a(j + 1) = a(j) : b(j + 1) = b(j)
                    j -= 1
                End While
                a(j + 1) = si : b(j + 1) = sl
            Next
        End If
    End Sub
    ''' <summary>
    ''' 挿入ソート
    ''' </summary>
    ''' <param name="a">整列させる配列</param>
    ''' <param name="min">開始インデックス（整列に影響されず）</param>
    ''' <param name="max">終端インデックス（整列に影響されず）</param>
    ''' <remarks></remarks>
    Public Sub InsertSort(ByRef a() As Integer, ByVal min As Integer, ByVal max As Integer)
        ' Sorts only a(min..max) inclusive; elements outside the range are neither read nor moved.
        ' MergeSortIP uses the Integer and Long range overloads for its small ranges.
        For i As Integer = min + 1 To max
            Dim s As Integer = a(i), j As Integer = i - 1
            While j >= min
                If a(j) <= s Then Exit While
                a(j + 1) = a(j) : j -= 1
            End While
            a(j + 1) = s
        Next
    End Sub
    Public Sub InsertSort(ByRef a() As UInt32, ByVal min As Integer, ByVal max As Integer)
        ' UInt32 form of the range insertion sort.
        For i As Integer = min + 1 To max
            Dim s As UInt32 = a(i), j As Integer = i - 1
            While j >= min
                If a(j) <= s Then Exit While
                a(j + 1) = a(j) : j -= 1
            End While
            a(j + 1) = s
        Next
    End Sub
    Public Sub InsertSort(ByRef a() As Long, ByVal min As Integer, ByVal max As Integer)
        ' Long form of the range insertion sort.
        For i As Integer = min + 1 To max
            Dim s As Long = a(i), j As Integer = i - 1
            While j >= min
                If a(j) <= s Then Exit While
                a(j + 1) = a(j) : j -= 1
            End While
            a(j + 1) = s
        Next
    End Sub
#End Region

#Region "merge sort"

    Public Sub MergeSort(ByRef a() As Integer)
        ' Sorts the whole array; an empty array gives low = 0 and high = -1, and the recursive
        ' call returns at once.
        MergeSort(a, 0, a.GetUpperBound(0))
    End Sub
    Public Sub MergeSort(ByRef a() As UInt32)
        MergeSort(a, 0, a.GetUpperBound(0))
    End Sub

    Public Sub MergeSort(ByRef a() As Integer, ByRef b() As Integer)
        ' Sorts a and moves b in step over the whole array.
        MergeSort(a, b, 0, a.GetUpperBound(0))
    End Sub
    Public Sub MergeSort(ByRef a() As Integer, ByRef b() As UInt32)
        MergeSort(a, b, 0, a.GetUpperBound(0))
    End Sub

    Public Sub MergeSort(ByRef ar() As Integer, ByVal low As Integer, ByVal high As Integer)
        ' Recursive, stable merge sort of ar(low..high). Ranges where high - low is below 100, up
        ' to 100 elements, are insertion-sorted in place; larger ones are split at mid, both
        ' halves sorted, and the halves merged through a copy of the range.
        If (low < high) Then
            Dim n As Integer = high - low + 1

            If high - low < 100 Then
                'スタート位置から順番にソート
                For i As Integer = low + 1 To high
                    Dim current As Integer = ar(i)
                    Dim j As Integer = i - 1
                    While j >= low
                        If ar(j) <= current Then Exit While
                        ar(j + 1) = ar(j)
                        j -= 1
                    End While
                    ar(j + 1) = current
                Next i

                Exit Sub
            End If

            Dim mid As Integer = CInt(Math.Floor((low + high) / 2))

            '再帰的にマージソート
            MergeSort(ar, low, mid)
            MergeSort(ar, mid + 1, high)

            ' work receives the range at indices 0 to n - 1, with the left half at 0 to mid - low
            ' and the right half at mid - low + 1 to high - low; only these first n slots are
            ' used.
            Dim work(0 To ar.Length - 1) As Integer
            'ソート対象の配列を作業用配列にコピー
            For i As Integer = 0 To n - 1
                work(i) = ar(low + i)
            Next

            Dim j2 As Integer = 0
            Dim k As Integer = mid - low + 1
            ' j2 walks the left half and k the right; a right element is taken only when strictly
            ' smaller, so on ties the left one goes first and the sort stays stable. Once k passes
            ' high - low the rest comes from the left, and once j2 passes mid - low the rest comes
            ' from the right. Merging runs {1, 4} and {2, 3} gives 1, 2, 3, then 4 from the left
            ' once k is used up.
            For i As Integer = 0 To n - 1
                If k <= high - low Then
                    If j2 <= mid - low Then '作業用配列#1
                        'YES
                        If work(j2) > work(k) Then
                            ar(i + low) = work(k)
                            k += 1
                        Else
                            ar(i + low) = work(j2)
                            j2 += 1
                        End If
                    Else
                        'NO, end
                        ar(i + low) = work(k)
                        k += 1
                    End If
                Else
                    'NO, over
                    ar(i + low) = work(j2)
                    j2 += 1
                End If
            Next
        End If
    End Sub
    Public Sub MergeSort(ByRef ar() As UInt32, ByVal low As Integer, ByVal high As Integer)
        ' UInt32 form of the same recursive merge sort, with the same 100-element threshold.
        If (low < high) Then
            Dim n As Integer = high - low + 1

            If high - low < 100 Then
                'スタート位置から順番にソート
                For i As Integer = low + 1 To high
                    Dim current As UInt32 = ar(i)
                    Dim j As Integer = i - 1
                    While j >= low
                        If ar(j) <= current Then Exit While
                        ar(j + 1) = ar(j)
                        j -= 1
                    End While
                    ar(j + 1) = current
                Next i

                Exit Sub
            End If

            Dim mid As Integer = CInt(Math.Floor((low + high) / 2))

            '再帰的にマージソート
            MergeSort(ar, low, mid)
            MergeSort(ar, mid + 1, high)

            Dim work(0 To ar.Length - 1) As UInt32
            'ソート対象の配列を作業用配列にコピー
            For i As Integer = 0 To n - 1
                work(i) = ar(low + i)
            Next

            Dim j2 As Integer = 0
            Dim k As Integer = mid - low + 1
            For i As Integer = 0 To n - 1
                If k <= high - low Then
                    If j2 <= mid - low Then '作業用配列#1
                        'YES
                        If work(j2) > work(k) Then
                            ar(i + low) = work(k)
                            k += 1
                        Else
                            ar(i + low) = work(j2)
                            j2 += 1
                        End If
                    Else
                        'NO, end
                        ar(i + low) = work(k)
                        k += 1
                    End If
                Else
                    'NO, over
                    ar(i + low) = work(j2)
                    j2 += 1
                End If
            Next
        End If
    End Sub

    Public Sub MergeSort(ByRef ar() As Integer, ByRef b() As Integer, ByVal low As Integer, ByVal high As Integer)
        ' Paired form: b's elements are copied to workb and placed with exactly the same choices
        ' as ar's, so each b(i) keeps its key.
        If (low < high) Then
            Dim n As Integer = high - low + 1

            If high - low < 100 Then
                'スタート位置から順番にソート
                For i As Integer = low + 1 To high
                    Dim cura As Integer = ar(i), curb As Integer = b(i)
                    Dim j As Integer = i - 1
                    While j >= low
                        If ar(j) <= cura Then Exit While
                        ar(j + 1) = ar(j) : b(j + 1) = b(j)
                        j -= 1
                    End While
                    ar(j + 1) = cura : b(j + 1) = curb
                Next i

                Exit Sub
            End If

            Dim mid As Integer = CInt(Math.Floor((low + high) / 2))

            '再帰的にマージソート
            MergeSort(ar, b, low, mid)
            MergeSort(ar, b, mid + 1, high)

            Dim worka(0 To ar.Length - 1) As Integer, workb(0 To ar.Length - 1) As Integer
            'ソート対象の配列を作業用配列にコピー
            For i As Integer = 0 To n - 1
                worka(i) = ar(low + i)
                workb(i) = b(low + i)
            Next

            Dim j2 As Integer = 0
            Dim k As Integer = mid - low + 1
            For i As Integer = 0 To n - 1
                If k <= high - low Then
                    If j2 <= mid - low Then '作業用配列#1
                        'YES
                        If worka(j2) > worka(k) Then
                            ar(i + low) = worka(k) : b(i + low) = workb(k)
                            k += 1
                        Else
                            ar(i + low) = worka(j2) : b(i + low) = workb(j2)
                            j2 += 1
                        End If
                    Else
                        'NO, end
                        ar(i + low) = worka(k) : b(i + low) = workb(k)
                        k += 1
                    End If
                Else
                    'NO, over
                    ar(i + low) = worka(j2) : b(i + low) = workb(j2)
                    j2 += 1
                End If
            Next
        End If
    End Sub
    Public Sub MergeSort(ByRef ar() As Integer, ByRef b() As UInt32, ByVal low As Integer, ByVal high As Integer)
        ' Paired form with a UInt32 companion, following the same copy and merge steps.
        If (low < high) Then
            Dim n As Integer = high - low + 1

            If high - low < 100 Then
                'スタート位置から順番にソート
                For i As Integer = low + 1 To high
                    Dim cura As Integer = ar(i), curb As UInt32 = b(i)
                    Dim j As Integer = i - 1
                    While j >= low
                        If ar(j) <= cura Then Exit While
                        ar(j + 1) = ar(j) : b(j + 1) = b(j)
                        j -= 1
                    End While
                    ar(j + 1) = cura : b(j + 1) = curb
                Next i

                Exit Sub
            End If

            Dim mid As Integer = CInt(Math.Floor((low + high) / 2))

            '再帰的にマージソート
            MergeSort(ar, b, low, mid)
            MergeSort(ar, b, mid + 1, high)

            Dim worka(0 To ar.Length - 1) As Integer, workb(0 To ar.Length - 1) As UInt32
            'ソート対象の配列を作業用配列にコピー
            For i As Integer = 0 To n - 1
                worka(i) = ar(low + i)
                workb(i) = b(low + i)
            Next

            Dim j2 As Integer = 0
            Dim k As Integer = mid - low + 1
            For i As Integer = 0 To n - 1
                If k <= high - low Then
                    If j2 <= mid - low Then '作業用配列#1
                        'YES
                        If worka(j2) > worka(k) Then
                            ar(i + low) = worka(k) : b(i + low) = workb(k)
                            k += 1
                        Else
                            ar(i + low) = worka(j2) : b(i + low) = workb(j2)
                            j2 += 1
                        End If
                    Else
                        'NO, end
                        ar(i + low) = worka(k) : b(i + low) = workb(k)
                        k += 1
                    End If
                Else
                    'NO, over
                    ar(i + low) = worka(j2) : b(i + low) = workb(j2)
                    j2 += 1
                End If
            Next
        End If
    End Sub

    Public Sub MergeSortIterative(ByRef data() As Integer)
        ' Bottom-up merge sort: runs of width 1, 2, 4 and so on are merged pairwise across the
        ' array until one run covers it. Arrays with fewer than 30 elements go to InsertSort
        ' instead. tmpArray and dataR are allocated once at full length and reused for every
        ' merge, and taking the left element on ties keeps the sort stable.
        Dim n As Integer = data.Length
        If n < 30 Then
            InsertSort(data)
            Exit Sub
        End If

        Dim width As Integer

        Dim i As Integer, j As Integer, k As Integer, l As Integer, m As Integer, mr As Integer, endL As Integer, endR As Integer
        Dim tmpArray(0 To n - 1) As Integer, dataR(0 To n - 1) As Integer

        ' 反復するステップ数の管理
        width = 1
        While width <= n - 1
            ' L, Rの分割単位
            i = 0
            While i < n - 1
                ' 分割領域外参照対策
                endL = i + width - 1
                ' endR is clipped to the last index. When the left run already reaches past the
                ' end, endL > endR and that tail, already a sorted run, waits for a wider pass:
                ' with n = 35 and width = 16, i = 32 gives endL = 47 and endR = 34, so indices 32
                ' to 34 are skipped, and at width 32 they merge with the run before them.
                endR = Math.Min(i + width * 2 - 1, data.Length - 1)

                ' マージ対象があるときだけ実行
                If endL <= endR Then

                    ' m and mr are the run lengths; mr is 0 when endL is the last index, and the
                    ' copy-back then rewrites the left run unchanged.
                    m = endL - i + 1 'Left, 配列の要素数
                    mr = endR - endL 'Right, 配列の要素数

                    ' Left側の配列の作成
                    For k = 0 To m - 1
                        tmpArray(k) = data(i + k)
                    Next k

                    ' Right側の配列の作成
                    For l = 0 To mr - 1
                        dataR(l) = data(endL + 1 + l)
                    Next l

                    ' マージ
                    k = 0 : l = 0 : j = i
                    ' 片方の配列がなくなると残った側の配列をそのまま追加
                    While k < m AndAlso l < mr
                        If tmpArray(k) <= dataR(l) Then
                            ' 左の方が桁上昇かイコールのとき
                            data(j) = tmpArray(k)
                            k += 1
                        Else
                            ' 右のが小さいとき
                            data(j) = dataR(l)
                            l += 1
                        End If
                        j += 1
                    End While

                    ' Left側の残りを追加
                    While k < m
                        data(j) = tmpArray(k)
                        k += 1 : j += 1
                    End While
                    ' Right側の残りを追加
                    While l < mr
                        data(j) = dataR(l)
                        l += 1 : j += 1
                    End While
                End If
                i += 2 * width
            End While
            ' The width doubles after each pass, and the loop ends once it reaches n, so n = 35
            ' runs passes of width 1, 2, 4, 8, 16 and 32.
            width = 2 * width
        End While
    End Sub
    Public Sub MergeSortIterative(ByRef data() As Long)
        ' Long form of the bottom-up merge sort, falling back to the Long InsertSort for arrays
        ' under 30 elements.
        Dim n As Integer = data.Length
        If n < 30 Then
            InsertSort(data)
            Exit Sub
        End If

        Dim width As Integer

        Dim i As Integer, j As Integer, k As Integer, l As Integer, m As Integer, mr As Integer, endL As Integer, endR As Integer
        Dim tmpArray(0 To n - 1) As Long, dataR(0 To n - 1) As Long

        ' 反復するステップ数の管理
        width = 1
        While width <= n - 1
            ' L, Rの分割単位
            i = 0
            While i < n - 1
                ' 分割領域外参照対策
                endL = i + width - 1
                endR = Math.Min(i + width * 2 - 1, data.Length - 1)

                ' マージ対象があるときだけ実行
                If endL <= endR Then

                    m = endL - i + 1 'Left, 配列の要素数
                    mr = endR - endL 'Right, 配列の要素数

                    ' Left側の配列の作成
                    For k = 0 To m - 1
                        tmpArray(k) = data(i + k)
                    Next k

                    ' Right側の配列の作成
                    For l = 0 To mr - 1
                        dataR(l) = data(endL + 1 + l)
                    Next l

                    ' マージ
                    k = 0 : l = 0 : j = i
                    ' 片方の配列がなくなると残った側の配列をそのまま追加
                    While k < m AndAlso l < mr
                        If tmpArray(k) <= dataR(l) Then
                            ' 左の方が桁上昇かイコールのとき
                            data(j) = tmpArray(k)
                            k += 1
                        Else
                            ' 右のが小さいとき
                            data(j) = dataR(l)
                            l += 1
                        End If
                        j += 1
                    End While

                    ' Left側の残りを追加
                    While k < m
                        data(j) = tmpArray(k)
                        k += 1 : j += 1
                    End While
                    ' Right側の残りを追加
                    While l < mr
                        data(j) = dataR(l)
                        l += 1 : j += 1
                    End While
                End If
                i += 2 * width
            End While
            width = 2 * width
        End While
    End Sub
    Public Sub MergeSortIterative(ByRef data() As UInt32)
        ' UInt32 form of the bottom-up merge sort, falling back to the UInt32 InsertSort.
        Dim n As Integer = data.Length
        If n < 30 Then
            InsertSort(data)
            Exit Sub
        End If

        Dim width As Integer

        Dim i As Integer, j As Integer, k As Integer, l As Integer, m As Integer, mr As Integer, endL As Integer, endR As Integer
        Dim tmpArray(0 To n - 1) As UInt32, dataR(0 To n - 1) As UInt32

        ' 反復するステップ数の管理
        width = 1
        While width <= n - 1
            ' L, Rの分割単位
            i = 0
            While i < n - 1
                ' 分割領域外参照対策
                endL = i + width - 1
                endR = Math.Min(i + width * 2 - 1, data.Length - 1)

                ' マージ対象があるときだけ実行
                If endL <= endR Then

                    m = endL - i + 1 'Left, 配列の要素数
                    mr = endR - endL 'Right, 配列の要素数

                    ' Left側の配列の作成
                    For k = 0 To m - 1
                        tmpArray(k) = data(i + k)
                    Next k

                    ' Right側の配列の作成
                    For l = 0 To mr - 1
                        dataR(l) = data(endL + 1 + l)
                    Next l

                    ' マージ
                    k = 0 : l = 0 : j = i
                    ' 片方の配列がなくなると残った側の配列をそのまま追加
                    While k < m AndAlso l < mr
                        If tmpArray(k) <= dataR(l) Then
                            ' 左の方が桁上昇かイコールのとき
                            data(j) = tmpArray(k)
                            k += 1
                        Else
                            ' 右のが小さいとき
                            data(j) = dataR(l)
                            l += 1
                        End If
                        j += 1
                    End While

                    ' Left側の残りを追加
                    While k < m
                        data(j) = tmpArray(k)
                        k += 1 : j += 1
                    End While
                    ' Right側の残りを追加
                    While l < mr
                        data(j) = dataR(l)
                        l += 1 : j += 1
                    End While
                End If
                i += 2 * width
            End While
            width = 2 * width
        End While
    End Sub

    Public Sub MergeSortIterative(ByRef data() As Integer, ByRef b() As Integer)
        ' Paired form: b's elements go into tmpArrayB and dataRB and are written back with the
        ' same choices as data's, so each b(i) keeps its key; small arrays go to the paired
        ' InsertSort.
        Dim n As Integer = data.Length
        If n < 30 Then
            InsertSort(data, b)
            Exit Sub
        End If

        Dim width As Integer

        Dim i As Integer, j As Integer, k As Integer, l As Integer, m As Integer, mr As Integer, endL As Integer, endR As Integer
        Dim tmpArray(0 To n - 1) As Integer, dataR(0 To n - 1) As Integer, tmpArrayB(0 To n - 1) As Integer, dataRB(0 To n - 1) As Integer

        ' 反復するステップ数の管理
        width = 1
        While width <= n - 1
            ' L, Rの分割単位
            i = 0
            While i < n - 1
                ' 分割領域外参照対策
                endL = i + width - 1
                endR = Math.Min(i + width * 2 - 1, data.Length - 1)

                ' マージ対象があるときだけ実行
                If endL <= endR Then

                    m = endL - i + 1 'Left, 配列の要素数
                    mr = endR - endL 'Right, 配列の要素数

                    ' Left側の配列の作成
                    For k = 0 To m - 1
                        tmpArray(k) = data(i + k) : tmpArrayB(k) = b(i + k)
                    Next k

                    ' Right側の配列の作成
                    For l = 0 To mr - 1
                        dataR(l) = data(endL + 1 + l) : dataRB(l) = b(endL + 1 + l)
                    Next l

                    ' マージ
                    k = 0 : l = 0 : j = i
                    ' 片方の配列がなくなると残った側の配列をそのまま追加
                    While k < m AndAlso l < mr
                        If tmpArray(k) <= dataR(l) Then
                            ' 左の方が桁上昇かイコールのとき
                            data(j) = tmpArray(k) : b(j) = tmpArrayB(k)
                            k += 1
                        Else
                            ' 右のが小さいとき
                            data(j) = dataR(l) : b(j) = dataRB(l)
                            l += 1
                        End If
                        j += 1
                    End While

                    ' Left側の残りを追加
                    While k < m
                        data(j) = tmpArray(k) : b(j) = tmpArrayB(k)
                        k += 1 : j += 1
                    End While
                    ' Right側の残りを追加
                    While l < mr
                        data(j) = dataR(l) : b(j) = dataRB(l)
                        l += 1 : j += 1
                    End While
                End If
                i += 2 * width
            End While
            width = 2 * width
        End While
    End Sub
    Public Sub MergeSortIterative(ByRef data() As Integer, ByRef b() As UInt32)
        ' Same paired bottom-up merge sort with a UInt32 companion array.
        Dim n As Integer = data.Length
        If n < 30 Then
            InsertSort(data, b)
            Exit Sub
        End If

        Dim width As Integer

        Dim i As Integer, j As Integer, k As Integer, l As Integer, m As Integer, mr As Integer, endL As Integer, endR As Integer
        Dim tmpArray(0 To n - 1) As Integer, dataR(0 To n - 1) As Integer, tmpArrayB(0 To n - 1) As UInt32, dataRB(0 To n - 1) As UInt32

        ' 反復するステップ数の管理
        width = 1
        While width <= n - 1
            ' L, Rの分割単位
            i = 0
            While i < n - 1
                ' 分割領域外参照対策
                endL = i + width - 1
                endR = Math.Min(i + width * 2 - 1, data.Length - 1)

                ' マージ対象があるときだけ実行
                If endL <= endR Then

                    m = endL - i + 1 'Left, 配列の要素数
                    mr = endR - endL 'Right, 配列の要素数

                    ' Left側の配列の作成
                    For k = 0 To m - 1
                        tmpArray(k) = data(i + k) : tmpArrayB(k) = b(i + k)
                    Next k

                    ' Right側の配列の作成
                    For l = 0 To mr - 1
                        dataR(l) = data(endL + 1 + l) : dataRB(l) = b(endL + 1 + l)
                    Next l

                    ' マージ
                    k = 0 : l = 0 : j = i
                    ' 片方の配列がなくなると残った側の配列をそのまま追加
                    While k < m AndAlso l < mr
                        If tmpArray(k) <= dataR(l) Then
                            ' 左の方が桁上昇かイコールのとき
                            data(j) = tmpArray(k) : b(j) = tmpArrayB(k)
                            k += 1
                        Else
                            ' 右のが小さいとき
                            data(j) = dataR(l) : b(j) = dataRB(l)
                            l += 1
                        End If
                        j += 1
                    End While

                    ' Left側の残りを追加
                    While k < m
                        data(j) = tmpArray(k) : b(j) = tmpArrayB(k)
                        k += 1 : j += 1
                    End While
                    ' Right側の残りを追加
                    While l < mr
                        data(j) = dataR(l) : b(j) = dataRB(l)
                        l += 1 : j += 1
                    End While
                End If
                i += 2 * width
            End While
            width = 2 * width
        End While
    End Sub
    Public Sub MergeSortIterative(ByRef data() As UInt32, ByRef b() As UInt32)
        ' Paired bottom-up merge sort with UInt32 keys and a UInt32 companion array.
        Dim n As Integer = data.Length
        If n < 30 Then
            InsertSort(data, b)
            Exit Sub
        End If

        Dim width As Integer

        Dim i As Integer, j As Integer, k As Integer, l As Integer, m As Integer, mr As Integer, endL As Integer, endR As Integer
        Dim tmpArray(0 To n - 1) As UInt32, dataR(0 To n - 1) As UInt32, tmpArrayB(0 To n - 1) As UInt32, dataRB(0 To n - 1) As UInt32

        ' 反復するステップ数の管理
        width = 1
        While width <= n - 1
            ' L, Rの分割単位
            i = 0
            While i < n - 1
                ' 分割領域外参照対策
                endL = i + width - 1
                endR = Math.Min(i + width * 2 - 1, data.Length - 1)

                ' マージ対象があるときだけ実行
                If endL <= endR Then

                    m = endL - i + 1 'Left, 配列の要素数
                    mr = endR - endL 'Right, 配列の要素数

                    ' Left側の配列の作成
                    For k = 0 To m - 1
                        tmpArray(k) = data(i + k) : tmpArrayB(k) = b(i + k)
                    Next k

                    ' Right側の配列の作成
                    For l = 0 To mr - 1
                        dataR(l) = data(endL + 1 + l) : dataRB(l) = b(endL + 1 + l)
                    Next l

                    ' マージ
                    k = 0 : l = 0 : j = i
                    ' 片方の配列がなくなると残った側の配列をそのまま追加
                    While k < m AndAlso l < mr
                        If tmpArray(k) <= dataR(l) Then
                            ' 左の方が桁上昇かイコールのとき
                            data(j) = tmpArray(k) : b(j) = tmpArrayB(k)
                            k += 1
                        Else
                            ' 右のが小さいとき
                            data(j) = dataR(l) : b(j) = dataRB(l)
                            l += 1
                        End If
                        j += 1
                    End While

                    ' Left側の残りを追加
                    While k < m
                        data(j) = tmpArray(k) : b(j) = tmpArrayB(k)
                        k += 1 : j += 1
                    End While
                    ' Right側の残りを追加
                    While l < mr
                        data(j) = dataR(l) : b(j) = dataRB(l)
                        l += 1 : j += 1
                    End While
                End If
                i += 2 * width
            End While
            width = 2 * width
        End While
    End Sub

    ''' <summary>
    ''' マージソートIP：Inplace
    ''' </summary>
    ''' <param name="a">整列させる配列</param>
    ''' <param name="L">開始アドレス</param>
    ''' <param name="R">終端アドレス</param>
    ''' <remarks></remarks>
    Public Sub MergeSortIP(ByRef a() As Integer, Optional ByVal L As Integer = 0, Optional ByVal R As Integer = 0)
        ' In-place merge sort with no work array: ranges where R - L is above 30 are split at M,
        ' both halves sorted, and the halves merged by block rotations; smaller ranges go to the
        ' range InsertSort. R = 0 stands for the upper bound, so the default call sorts the whole
        ' array.
        If R = 0 Then R = a.GetUpperBound(0)
        If R - L > 30 Then
            Dim M As Integer = CInt((R + L) / 2)
            MergeSortIP(a, L, M)
            MergeSortIP(a, M + 1, R)
            Dim I As Integer = L, J As Integer = M + 1
            While I < J AndAlso J <= R
                Do While I < J And a(I) <= a(J)
                    I += 1
                Loop
                Dim K As Integer = J
                Do While J <= R AndAlso a(J) < a(I)
                    J += 1
                Loop
                ReverseArray(a, I, K - 1)
                ReverseArray(a, K, J - 1)
                ReverseArray(a, I, J - 1)
                I += J - K
            End While
        Else
            InsertSort(a, L, R)
        End If
    End Sub
    Public Sub MergeSortIP(ByRef a() As Long, Optional ByVal L As Integer = 0, Optional ByVal R As Integer = 0)
        ' Long form of the in-place merge sort, rotating with the Long ReverseArray and finishing
        ' small ranges with the Long range InsertSort.
        If R = 0 Then R = a.GetUpperBound(0)
        If R - L > 30 Then
            Dim M As Integer = CInt((R + L) / 2)
            MergeSortIP(a, L, M)
            MergeSortIP(a, M + 1, R)
            Dim I As Integer = L, J As Integer = M + 1
            While I < J AndAlso J <= R
                Do While I < J And a(I) <= a(J)
                    I += 1
                Loop
                Dim K As Integer = J
                Do While J <= R AndAlso a(J) < a(I)
                    J += 1
                Loop
                ReverseArray(a, I, K - 1)
                ReverseArray(a, K, J - 1)
                ReverseArray(a, I, J - 1)
                I += J - K
            End While
        Else
            InsertSort(a, L, R)
        End If
    End Sub

    Public Sub ShellSort(ByRef a() As Integer, Optional ByVal n As Integer = 0)
        ' Sorts a(0..n), where n is the last index to sort and 0 stands for the upper bound;
        ' elements after n are not moved. The gap starts at CInt(n / 3 + 1) and each pass divides
        ' it by 3 with CInt rounding, so n = 99 gives gaps 34, 11, 4 and 1. From any gap of 2 or
        ' more the next one is at least 1, so the last pass always has gap 1, a plain insertion
        ' sort that leaves the range sorted.
        If n = 0 Then n = a.GetUpperBound(0)
        Dim gap As Integer, i As Integer, j As Integer
        Dim tmp As Integer
        gap = CInt(n / 3 + 1)
        While 1 <= gap
            For i = gap To n
                tmp = a(i) : j = i - gap
                ' Each pass is an insertion sort over elements gap apart, and the shift stops at
                ' a(j) <= tmp, so equal values keep their order within one pass.
                While 0 <= j AndAlso a(j) > tmp
                    a(j + gap) = a(j)
                    j -= gap
                End While
                a(j + gap) = tmp
            Next i
            gap = CInt(gap / 3)
        End While
    End Sub
    Public Sub ShellSort(ByRef a() As Long, Optional ByVal n As Integer = 0)
        ' Long form with the same gap sequence and passes.
        If n = 0 Then n = a.GetUpperBound(0)
        Dim gap As Integer, i As Integer, j As Integer
        Dim tmp As Long
        gap = CInt(n / 3 + 1)
        While 1 <= gap
            For i = gap To n
                tmp = a(i) : j = i - gap
                While 0 <= j AndAlso a(j) > tmp
                    a(j + gap) = a(j)
                    j -= gap
                End While
                a(j + gap) = tmp
            Next i
            gap = CInt(gap / 3)
        End While
    End Sub
#End Region

End Module
