' Maps short DNA reads against a reference by seed voting. Run parses switches into module-level
' fields, loads the reference through ReadFA or ReadFAFolder, builds a seed index with
' PrepareIndexArray then GenerateIndex2, and calls Mapping once per dataset file. Each index entry
' is a Long with the reference number in its upper 32 bits and the position in its lower 32 bits,
' and indexP holds per-seed counts that both index builders and the mapper consult. Mapping loads
' reads in batches, runs Mapping_th on one or two threads, then writes the per-read text in
' fanseResultCollect to the result, unmapped and multimap files. Mapping_th turns each read's
' seeds into candidate start positions, counts votes, verifies the best-voted positions by
' mismatch count or banded alignment, and formats the lowest-error hits.
Imports System.Threading.Tasks
Imports System.Threading
Imports System.Text

Module FANSe3free
    ''' <summary>
    ''' 2^32. Multiplying a reference number by it moves that number into the upper 32 bits of a
    ''' packed index entry, leaving the lower 32 bits for the position.
    ''' </summary>
    Const High4Base As Long = 4294967296
    ''' <summary>
    ''' Keeps the lower 32 bits of a packed entry, which is the position within the reference.
    ''' </summary>
    Const Low4Mask As Long = 4294967295
    ''' <summary>
    ''' -2^32 in two's complement keeps the upper 32 bits; dividing the result by High4Base gives
    ''' the reference number. Example: ref 2, position 5 packs to 8589934597; And High4Mask gives
    ''' 8589934592, / High4Base gives 2, and And Low4Mask gives 5.
    ''' </summary>
    Const High4Mask As Long = -4294967296
    Const Byte0 As Byte = 0

    ''' <summary>
    ''' Run fills these from the switches, and per dataset when in batch mode. refonlyFN is derived
    ''' from outputFN, and fidFN is the target when the index counts are written.
    ''' </summary>
    Dim refFN, datasetFN, outputFN, logFN, configFN, fidFN, refonlyFN As String
    ''' <summary>
    ''' Per-dataset log. Run opens it before calling Mapping, and Mapping appends batch progress to
    ''' it.
    ''' </summary>
    Dim fslog As IO.FileStream
    Dim swlog As IO.StreamWriter


    ''' <summary>
    ''' Unidirction selects the strands that are searched: 0 means both, 1 forward only, 2 reverse
    ''' only (see the Uforward/Ureverse setup in Run). paramE is the fixed error budget used when
    ''' EpercentMode is off.
    ''' </summary>
    Dim Unidirction, paramE As Integer
    ''' <summary>
    ''' Fraction of the read length allowed as errors when EpercentMode is on, for example 0.05 for
    ''' 5%.
    ''' </summary>
    Dim Epercent As Double
    ''' <summary>
    ''' Every index array has 4^seedlen buckets, so the default 14 gives 268,435,456. The bounds go
    ''' through CInt, so 4^seedlen − 1 has to fit in an Integer. maxReadLength sizes the per-thread
    ''' buffers in Mapping_th.
    ''' </summary>
    Dim seedlen, maxReadLength As Integer
    Dim EpercentMode, renameToggle, ExportAllToggle, UniqueToggle, ShowAlignToggle, TestMode, TrimToggle,
        OneBatch, MaskToggle, BatchModeToggle, ReadIndexMode, WriteIndexMode As Boolean
    Dim AllocateParallelism, IndexingParallelism As Integer
    Dim deartifactToggle, nooutToggle, rpkmToggle, GCtoggle As Boolean
    Dim Uforward, Ureverse, indelToggle, exonConvertToggle, refonlyToggle As Boolean
    ''' <summary>
    ''' TrimA is the number of leading bases dropped and TrimB the number of bases kept after them;
    ''' TrimAB is their sum and is used to detect reads too short to keep TrimB bases.
    ''' </summary>
    Dim TrimA, TrimB, TrimAB As Integer
    ''' <summary>
    ''' Selects how hit lists are sorted: 0 uses Array.Sort over the filled prefix, 1 uses
    ''' ShellSort, 2 uses MergeSortIterative.
    ''' </summary>
    Dim sortMode As Integer
    Dim fastqBatchSize, fastqN As Integer
    Dim fastqname() As String
    ''' <summary>
    ''' fastqseq_r(i) is the reverse-strand copy of fastqseq(i) and shares its index, so both
    ''' strands of read i are found at the same slot.
    ''' </summary>
    Dim fastqseq()(), fastqseq_r()() As Byte
    Dim InputFormat As String

    ''' <summary>
    ''' Expected hits per seed, ceil(refLenTotal / 4^seedlen) with a minimum of 1. Mapping_th scales
    ''' it to cap how many hits a read may gather.
    ''' </summary>
    Dim AvgSeedMatchNumber As Integer
    ''' <summary>
    ''' Four(k) = 4^k is the weight of the k-th base of a seed, so the first base is the least
    ''' significant base-4 digit of the seed code.
    ''' </summary>
    Dim Four() As Integer
    Dim refLen() As Integer
    Dim refN As Integer
    Dim refLenTotal As Long
    Dim refname() As String
    Dim refb()() As Byte
    ''' <summary>
    ''' index(code) holds every packed entry (reference number × 2^32 + position) for one seed code.
    ''' Its length equals indexP(code).
    ''' </summary>
    Dim index()() As Long
    ''' <summary>
    ''' Per seed code, the occurrence count from PrepareIndexArray. Over-represented codes are set
    ''' to −1 and get no array, so every reader tests indexP(code) &gt; 0 before touching
    ''' index(code).
    ''' </summary>
    Dim indexP() As Integer
    ''' <summary>
    ''' Average hits per bucket. Buckets with more than 1000 × initSize hits are dropped from the
    ''' index.
    ''' </summary>
    Dim initSize As Integer
    ''' <summary>
    ''' Masks for the four 2-bit fields of a byte: 3, 12, 48, 192.
    ''' </summary>
    Dim bitmask(3) As Byte
    Dim bytefour(3) As Byte

    ''' <summary>
    ''' Starts as the logical processor count and may be overridden by -C. Run caps it at 2, and
    ''' Mapping resets it before mapping because Mapping_th uses it as the read stride.
    ''' </summary>
    Dim CoreNumber As Integer
    ''' <summary>
    ''' Number of reads handled in earlier batches of the current dataset.
    ''' </summary>
    Dim batchOffset As Integer
    ''' <summary>
    ''' One formatted result per read of the current batch. A slot left Nothing means the read is
    ''' unmapped.
    ''' </summary>
    Dim fanseResultCollect() As String
    ''' <summary>
    ''' Per read, the number of equally good candidate positions found in the accepted vote tier.
    ''' Mapping uses it to route a result to the main or the multimap file.
    ''' </summary>
    Dim MultiMapping() As Integer
    Dim fanseResultSammlung()() As Byte
    Dim fanseResultLen() As Integer

    Dim LockThis As New Object
    Dim TotalReadCount As Long
    ''' <summary>
    ''' One counter per worker thread, so the threads never write the same element. Mapping sums
    ''' them for its reports.
    ''' </summary>
    Dim MappedReadCount() As Long
    Dim ReadCount() As Long

    ''' <summary>
    ''' Inverse of DNA2code: index 1..5 returns the byte that DNA2code maps to that code, and index
    ''' 0 yields 0. code2DNA uses it to rebuild FQC reads.
    ''' </summary>
    Dim c2d(5) As Byte

    Dim fsF3m, fsF3i, fsF3r As IO.FileStream
    Dim bwF3m, bwF3i, bwF3r As IO.BinaryWriter
    Dim F3mFN, F3iFN, F3rFN As String

    Dim F3mcollect() As F3m_stru
    Dim F3icollect() As F3i_stru
    Dim F3rcollect() As F3r_stru
    Dim F3m_max, F3i_max As Integer
    Dim F3mp, F3ip As Integer
    ''' <summary>
    ''' Set in Run to maxReadLength × Epercent capped at 255 so it fits a Byte, or to 2 × paramE in
    ''' fixed-count mode.
    ''' </summary>
    Dim F3i_insmaxlen As Byte

    Structure F3m_stru
        Dim readID As Integer
        Dim refID As Integer
        Dim mutPos As Integer
        Dim mutNT As Byte
    End Structure

    Structure F3i_stru
        Dim readID As Integer
        Dim refID As Integer
        Dim insPos As Integer
        Dim inslen As Byte
        Dim insNT As String
    End Structure

    Structure F3r_stru
        Dim readID As Integer
        Dim refID As Integer
        Dim StartPos As Integer
        Dim readcovlen As Short
    End Structure

    ''' <summary>
    ''' GetCommandLineArgs puts the program path in element 0, which is why Run starts parsing at
    ''' index 1.
    ''' </summary>
    Sub Main()
        ShowWelcomeMessage()
        DetectExpire()
        'check whether the time has expire on this build

        Run(Environment.GetCommandLineArgs)
    End Sub

    ''' <summary>
    ''' Sets defaults, applies switches, builds the list of dataset files, prints the parameter
    ''' summary, loads and indexes the reference once, then maps each dataset in turn with its own
    ''' output and log files.
    ''' </summary>
    Sub Run(ByVal argv() As String)
        Dim fastaname As String
        Dim i As Integer
        Dim fn As String
        Dim path As String
        Dim batchInfo As String

        ' Table used by code2DNA; it must be filled before any FQC input is decoded.
        c2d(0) = &H0
        c2d(1) = &H41
        c2d(2) = &H54
        c2d(3) = &H43
        c2d(4) = &H47
        c2d(5) = &H4E

        BioinfoStartUp()
        ZMathStartUp()
        CoreNumber = Environment.ProcessorCount
        ' 2-bit masks, binary 00000011, 00001100, 00110000 and 11000000.
        bitmask(0) = 3
        bitmask(1) = 12
        bitmask(2) = 48
        bitmask(3) = 192

        ' Upper bound of argv, so the switches sit at 1..argc.
        Dim argc As Integer = argv.GetUpperBound(0)


        seedlen = 14 'Default seed length
        maxReadLength = 1000
        fastqBatchSize = 1000000 'how many reads to load for each batch processing
        paramE = 3
        outputFN = ""
        renameToggle = False 'default is to keep name
        ExportAllToggle = False
        UniqueToggle = False 'by default, to export multiple-mapping reads
        TestMode = False 'default: not in test mode
        ShowAlignToggle = False
        EpercentMode = False
        indelToggle = False
        TrimToggle = False
        OneBatch = False
        MaskToggle = False '20181225 deprecated
        sortMode = 0
        Unidirction = 0
        Uforward = False
        Ureverse = False
        BatchModeToggle = False '20190818
        deartifactToggle = False '20190730
        nooutToggle = False '20190708 if nooutToggle = ture then "--nout" switch is on.
        rpkmToggle = False 'if rpkmToggle, then rpkm analysis
        AllocateParallelism = CoreNumber
        IndexingParallelism = CoreNumber
        configFN = ""
        ReadIndexMode = False 'whether to read a pre-calculated index file
        WriteIndexMode = False 'whether to write a pre-calculated index file
        refonlyToggle = False
        GCtoggle = False

        ' Each short switch is a two-character prefix, compared case-insensitively, followed
        ' directly by its value, for example "-S12" sets seedlen to 12. Long "--" switches must
        ' match the whole argument in lower case; unrecognised ones are ignored. Later switches
        ' override earlier ones.
        For i = 1 To argc
            Select Case VBLeft(argv(i), 2).ToUpper
                Case "-R"
                    refFN = argv(i).Substring(2)
                Case "-D"
                    datasetFN = argv(i).Substring(2)
                Case "-O"
                    outputFN = argv(i).Substring(2)
                Case "-L"
                    maxReadLength = CInt(Val(argv(i).Substring(2)))
                Case "-E"
                    ' "-E5%" or "-E5p" gives Val("5%") = 5, which becomes Epercent 0.05. "-E0.05"
                    ' is taken as the fraction itself. "-E3" without a dot sets a fixed count of 3
                    ' errors. Val stops at the first non-numeric character.
                    If VBRight(argv(i), 1) = "%" Or VBRight(argv(i), 1) = "p" Then
                        EpercentMode = True
                        Epercent = Val(argv(i).Substring(2)) / 100
                    Else
                        If argv(i).Contains(".") Then
                            EpercentMode = True
                            Epercent = Val(argv(i).Substring(2))
                        Else
                            paramE = CInt(Val(argv(i).Substring(2)))
                            EpercentMode = False
                        End If
                    End If
                Case "-S"
                    seedlen = CInt(Val(argv(i).Substring(2)))
                Case "-I"
                    ' Only "-I1" turns indels on; any other digit leaves the current setting.
                    If argv(i)(2) = "1" Then
                        indelToggle = True
                    End If
                Case "-C"
                    CoreNumber = CInt(Val(argv(i).Substring(2)))
                Case "-H"
                    ' The value is in millions of reads, so "-H0.5" gives batches of 500,000.
                    fastqBatchSize = CInt(Val(argv(i).Substring(2)) * 1000000)
                Case "-T"
                    TrimToggle = True
                    ' Expects "-TA,B". For example "-T3,50" drops 3 leading bases and keeps the
                    ' next 50; a value without a comma has no second element.
                    path = argv(i).Substring(2)
                    Dim values() As String = path.Split(","c)
                    TrimA = CInt(Val(values(0)))
                    TrimB = CInt(Val(values(1)))
                    TrimAB = TrimA + TrimB
                Case "-M"
                    If VBRight(argv(i), 1) = "1" Then
                        MaskToggle = True
                    Else
                        MaskToggle = False
                    End If
                Case "-U"
                    Unidirction = CInt(Val(argv(i).Substring(2)))
                Case "-G"
                    configFN = argv(i).Substring(2)
                Case "--"
                    Select Case argv(i).ToLower '20181225 commandline change
                        Case "--rename"
                            renameToggle = True
                        Case "--all"
                            ExportAllToggle = True
                        Case "--unique"
                            UniqueToggle = True
                        Case "--showalign"
                            ShowAlignToggle = True
                        Case "--test"
                            TestMode = True
                        Case "--indel"
                            indelToggle = True
                        Case "--onebatch"
                            OneBatch = True
                        Case "--mask"
                            MaskToggle = True
                        Case "--batchmode"
                            BatchModeToggle = True

                    End Select
            End Select
        Next

        ' Any Unidirction other than 0, 1 or 2 enables neither strand, and then no seeds are
        ' looked up.
        If Unidirction = 0 Or Unidirction = 1 Then Uforward = True
        If Unidirction = 0 Or Unidirction = 2 Then Ureverse = True

        ' A single core forces TestMode, in which Mapping runs Mapping_th on the calling thread.
        If CoreNumber = 1 Then TestMode = True

        Dim config() As String
        Dim configN As Integer
        Dim outputPath As String
        outputPath = ""
        ' In batch mode -D names a list file with one dataset per line. A first line "path=/d" is
        ' prefixed to every later line and the list shifts down by one. Example: "path=/d",
        ' "a.fq", "b.fq" become config(0) = "/d/a.fq", config(1) = "/d/b.fq" and configN = 1, so
        ' the stale last slot is never visited.
        If BatchModeToggle Then
            config = IO.File.ReadAllLines(datasetFN, Encoding.Default) 'Load all lines here
            configN = config.GetUpperBound(0)
            If config(0).ToLower.StartsWith("path=") Then
                path = config(0).Substring(5)
                If path.EndsWith(IO.Path.DirectorySeparatorChar) = False Then path += IO.Path.DirectorySeparatorChar
                For i = 1 To configN
                    config(i - 1) = path & config(i)
                Next
                configN -= 1
            Else
                ' Entries with no folder separator are taken as relative to the folder of the list file.
                path = GetFilePath(datasetFN)
                For i = 0 To configN
                    If config(i).Contains(IO.Path.DirectorySeparatorChar) = False Then config(i) = IO.Path.Combine(path, config(i))
                Next
            End If

            For i = 0 To configN
                Console.WriteLine(config(i))
            Next

            ' In batch mode -O names an output folder; a separator is appended so that file names
            ' can be concatenated to it.
            If outputFN <> "" Then
                outputPath = outputFN
                If outputPath.EndsWith(IO.Path.DirectorySeparatorChar) = False Then outputPath += IO.Path.DirectorySeparatorChar
            End If

        Else 'single file mode
            ' Single-file mode: the one dataset is -D itself, and -O, if given, is the exact
            ' output file name.
            configN = 0
            ReDim config(0)
            config(0) = datasetFN
        End If

        ' Built once and written at the top of every dataset's log as well as to the console.
        batchInfo = "Analysis datetime: " & Format(Now, "yy-MM-dd hh:mm ") & vbCrLf
        batchInfo &= CoreNumber.ToString & " CPU logical cores detected/set." & vbCrLf
        batchInfo &= vbCrLf
        batchInfo &= "-------------- Parameters -----------------" & vbCrLf
        batchInfo &= "    Reference sequence (-R): " & refFN & vbCrLf
        batchInfo &= "    Batch mode (--batchmode): " & BatchModeToggle.ToString & vbCrLf
        batchInfo &= "    Dataset file (-D): " & datasetFN & vbCrLf
        batchInfo &= "            file count: " & (configN + 1).ToString & vbCrLf
        batchInfo &= "    Max read length (-L): " & maxReadLength & vbCrLf
        If EpercentMode Then
            batchInfo &= "    Errors allowed (-E): " & Epercent & vbCrLf
        Else
            batchInfo &= "    Errors allowed (-E): " & paramE & vbCrLf
        End If
        batchInfo &= "    Seed length (-S): " & seedlen & vbCrLf
        batchInfo &= "    Batch size (-H): " & fastqBatchSize & vbCrLf
        batchInfo &= "    Use CPU core number (-C): " & CoreNumber & vbCrLf

        ' The requested core count is printed first and then capped at 2.
        If CoreNumber > 2 Then
            batchInfo &= "   <<< CAUTION: free-version supports up to 2 cores. To unleash all cores, please contact Northwind Genomics for commercial version. >>>"
            CoreNumber = 2
        End If

        batchInfo &= "    Trim Reads (-T): "
        If TrimToggle Then
            batchInfo &= TrimA.ToString & " , " & TrimB.ToString
        Else
            batchInfo &= "No"
        End If
        batchInfo &= vbCrLf
        batchInfo &= "    Unidirectional (-U): " & Unidirction.ToString & vbCrLf
        batchInfo &= vbCrLf
        batchInfo &= "    Rename fastq reads (--rename): " & renameToggle.ToString & vbCrLf
        batchInfo &= "    Unique reads only (--unique): " & UniqueToggle.ToString & vbCrLf
        batchInfo &= "    Indel detection (--indel/-I1): " & indelToggle.ToString & vbCrLf
        batchInfo &= "    Masked genome (--mask): " & MaskToggle.ToString & vbCrLf
        batchInfo &= "-------------------------------------------" & vbCrLf
        Console.WriteLine(batchInfo)

        ' Four must be built before any seed code is computed. With seedlen 14, Four(13) =
        ' 67,108,864.
        ReDim Four(seedlen - 1)
        For i = 0 To seedlen - 1
            Four(i) = CInt(4 ^ i)
        Next i
        For i = 0 To 3
            bytefour(i) = CByte(4 ^ i)
        Next i

        ' An existing file is parsed as FASTA; anything else is treated as a folder holding one
        ' reference per file.
        If IO.File.Exists(refFN) Then
            Console.WriteLine("Loading reference in FASTA format.")
            ReadFA(refFN) 'load reference
        Else
            Console.WriteLine("Loading reference in folder form.")
            ReadFAFolder(refFN)
        End If


        If rpkmToggle Then ReDim ReadCount(refN)

        ' Example: refLenTotal 3,000,000,000 with seedlen 14 gives 3e9 / 268,435,456 ≈ 11.18,
        ' rounded up to 12.
        AvgSeedMatchNumber = CInt(Math.Ceiling(refLenTotal / (4 ^ seedlen)))
        If AvgSeedMatchNumber = 0 Then AvgSeedMatchNumber = 1

        ' Counting and allocation must precede GenerateIndex2, which scatters entries into the
        ' arrays sized here and reuses indexP to skip dropped buckets.
        If ReadIndexMode = False Then PrepareIndexArray() 'prepare index

        GenerateIndex2()

        ' Forces a collection after indexing so memory is reclaimed before the per-batch read
        ' arrays are allocated.
        GC.Collect()
        Dim chr(255) As Byte
        ' Example: maxReadLength 1000 with Epercent 0.05 gives 50; paramE 3 gives 6.
        If EpercentMode Then
            If maxReadLength * Epercent > 255 Then
                F3i_insmaxlen = 255
            Else
                F3i_insmaxlen = CByte(maxReadLength * Epercent)
            End If
        Else
            F3i_insmaxlen = CByte(paramE * 2)
        End If

        For i = 0 To configN
            Console.WriteLine()
            Console.WriteLine("===========================================================")
            Console.WriteLine("Now processing file #" & (i + 1).ToString & ": " & config(i))

            ' A missing dataset is reported and skipped without stopping the remaining files.
            If IO.File.Exists(config(i)) Then
                datasetFN = config(i)
                InputFormat = JudgeSeqFormat(datasetFN)
                ' The output base name keeps the full FQB file name, but drops the extension for
                ' other formats. The reference name without path or extension is appended: reads
                ' "/x/s1.fq" with reference "hg.fa" give "/x/s1-hg.fanse3".
                If InputFormat = "FQB" Then
                    fastaname = datasetFN
                Else
                    fastaname = GetFileNameWithPathWOExt(datasetFN)
                End If

                fn = "-" & GetFileNameWithoutPathExt(refFN) & ".fanse3"

                ' With an output folder, only the dataset's bare file name goes into it. Without
                ' one, results sit beside each dataset.
                If BatchModeToggle = True Then
                    If outputPath = "" Then
                        outputFN = fastaname & fn
                    Else
                        If GetFilePath(fastaname) = "" Then
                            outputFN = outputPath & fastaname & fn
                        Else
                            outputFN = outputPath & GetFileNameWithoutPath(fastaname) & fn
                        End If
                    End If
                Else
                    If outputFN = "" Then
                        outputFN = fastaname & fn
                    End If
                End If

                ' The log shares the output's path and stem with a .log extension, and is created
                ' afresh for every dataset.
                logFN = GetFileNameWithPathWOExt(outputFN) & ".log"
                fslog = New IO.FileStream(logFN, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.ReadWrite)
                swlog = New IO.StreamWriter(fslog, Encoding.Default)
                swlog.WriteLine(batchInfo)
                swlog.WriteLine(fastaname)
                Console.WriteLine("   Format:" & InputFormat)
                swlog.WriteLine("   Format:" & InputFormat)
                Console.WriteLine("Output filenmae: " & outputFN)
                swlog.WriteLine("Output filenmae: " & outputFN)
                If refonlyToggle Then refonlyFN = GetFileNameWithPathWOExt(outputFN) & ".refonly"

                ' Mapping reads datasetFN, InputFormat and outputFN as set above, and writes to
                ' swlog, so these must be assigned before the call.
                Mapping()

                swlog.Close()
                fslog.Close()
            Else
                Console.WriteLine("    File doesn't exist!")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Prints the banner between two rules of 60 "=" characters.
    ''' </summary>
    Sub ShowWelcomeMessage()
        Dim s As String
        s = "FANSe3:" & vbCrLf &
            "Fast and Accurate mapping algorithm for Nucleotide SEquencing" & vbCrLf &
            "      -- the 3rd generation, FREE version" & vbCrLf &
            "Release version 3.11.3 free (2020-4-9)" & vbCrLf

        s = s & VBstring("=", 60) & vbCrLf
        s = s & "No public or commercial use!" & vbCrLf
        s = s & "Northwind Genomics, all rights reserved.  http://www.northwind-genomics.example/fanse3/" & vbCrLf
        Console.WriteLine(s & VBstring("=", 60) & vbCrLf)
    End Sub

    ''' <summary>
    ''' Compares today's date with a fixed due date. Once the date has passed, DateDiff is negative,
    ''' and the process waits two seconds and ends through End; otherwise the call simply returns.
    ''' </summary>
    Sub DetectExpire()
        Dim dt As DateTime
        Dim DueDate As DateTime

        dt = Today
        DueDate = CType("2021-6-30", DateTime)

        If DateDiff(DateInterval.Day, dt, DueDate) < 0 Then
            System.Threading.Thread.Sleep(2000)
            End
        End If
    End Sub

    ''' <summary>
    ''' Reads every FASTA record into its own byte array, takes the header text as refname, then
    ''' compacts each record in place to its letter bytes, filling refb, refLen, refN and
    ''' refLenTotal.
    ''' </summary>
    Sub ReadFA(ByVal fn As String)
        Dim fl As Long

        fl = FileLen(fn)

        Console.WriteLine("Reading reference sequences:")
        ' Offsets of the header symbol. Record j spans pfna(j) up to pfna(j+1), and the last
        ' record runs to the end of the file. Records are read back to back from byte 0, so the
        ' file has to begin with a header.
        Dim pfna() As Long = GetSymbolPosInFile(fn, 62, 1) 'Asc(">")=62
        refN = pfna.GetUpperBound(0)

        Dim RR(refN)() As Byte
        ReDim refname(refN), refb(refN), refLen(refN)
        Dim pos2ann(refN) As Integer

        tic()
        Dim fs As New IO.FileStream(fn, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Dim br As New IO.BinaryReader(fs)
        Dim j, k As Integer
        For j = 0 To refN
            If j < refN Then
                RR(j) = br.ReadBytes(CInt(pfna(j + 1) - pfna(j)))
            Else
                RR(j) = br.ReadBytes(CInt(fl - pfna(j)))
            End If
            ' The header ends at the first byte below 32, such as a line break. pos2ann(j) keeps
            ' that index, and the sequence scan starts there.
            For k = 0 To RR(j).Length - 1
                If RR(j)(k) < 32 Then 'end of annotation line
                    pos2ann(j) = k
                    Exit For
                End If
            Next
            ' Skips the header symbol at byte 0. Example: ">chr1\nACGT" gives pos2ann 5 and the
            ' name "chr1".
            refname(j) = Encoding.ASCII.GetString(RR(j), 1, pos2ann(j) - 1)
        Next j
        br.Close()
        fs.Close()
        Console.WriteLine((refN + 1).ToString & " ref seq. separately reloaded.")

        tic()
        ' References are compacted in parallel, each in its own array. Only bytes above 64 are
        ' kept. Lower-case letters (above 96) are shifted up by 32, or replaced with byte 78 when
        ' MaskToggle is on. Because offset never exceeds jj, in-place writes never overwrite bytes
        ' still to be read. Example: "\nacGT\n" becomes "ACGT" with refLen 4.
        Parallel.For(0, refN + 1,
            Sub(ii)
                Dim offset As Integer = 0
                refLen(ii) = 0
                If MaskToggle Then
                    For jj As Integer = pos2ann(ii) To RR(ii).Length - 1
                        If RR(ii)(jj) > 96 Then
                            refLen(ii) += 1
                            RR(ii)(offset) = 78
                            offset += 1
                        ElseIf RR(ii)(jj) > 64 Then 'capital
                            refLen(ii) += 1
                            RR(ii)(offset) = RR(ii)(jj)
                            offset += 1
                        End If
                    Next jj
                Else
                    For jj As Integer = pos2ann(ii) To RR(ii).Length - 1
                        If RR(ii)(jj) > 96 Then
                            refLen(ii) += 1
                            RR(ii)(offset) = CByte(RR(ii)(jj) - 32)
                            offset += 1
                        ElseIf RR(ii)(jj) > 64 Then 'capital
                            refLen(ii) += 1
                            RR(ii)(offset) = RR(ii)(jj)
                            offset += 1
                        End If
                    Next jj
                End If
            End Sub)

        refLenTotal = 0
        For j = 0 To refN
            If refN <= 10 Then Console.WriteLine((j + 1).ToString & vbTab & refname(j) & vbTab & CStr(refLen(j)))
            refLenTotal += refLen(j)
        Next
        Console.WriteLine("time=" & CStr(toc_second(2)))
        ' The compacted arrays keep their original length, with leftover bytes after refLen, so
        ' every consumer bounds its loops by refLen rather than Length.
        refb = RR
    End Sub

    ''' <summary>
    ''' Each file in the folder becomes one reference named after the file. The whole file is used
    ''' as sequence without stripping a header or changing case, so the files must hold bare
    ''' sequence bytes. Directory.GetFiles does not guarantee any ordering, so reference numbers
    ''' follow whatever order it returns.
    ''' </summary>
    Sub ReadFAFolder(ByVal folder As String) 'each file is a chromosome/ref genome
        If IO.Directory.Exists(folder) = False Then
            Console.WriteLine("Folder " & folder & " does not exist. Abort mission.")
            End
        End If

        Dim ffn() As String = IO.Directory.GetFiles(folder)
        Dim i As Integer

        refN = ffn.GetUpperBound(0)
        Dim RR(refN)() As Byte
        ReDim refname(refN), refb(refN), refLen(refN)

        tic()
        refLenTotal = 0
        For i = 0 To refN
            refname(i) = GetFileNameWithoutPath(ffn(i))
            refb(i) = IO.File.ReadAllBytes(ffn(i))
            refLen(i) = refb(i).Length
            refLenTotal += refLen(i)
            Console.Write(refname(i) & " ")
        Next i
        Console.WriteLine()
        Console.WriteLine("time=" & toc.ToString)
    End Sub

    ''' <summary>
    ''' Counts how often each seed code occurs across all references, then allocates each bucket to
    ''' exactly that size. The seed code is the sum of ntIndex(base k) × 4^k. For seedlen 3 with
    ''' ntIndex values 2, 0, 1 it is 2 + 0 + 16 = 18. A seed containing an ntIndex above 3 is not
    ''' counted.
    ''' </summary>
    Sub PrepareIndexArray()
        Dim i As Integer
        ReDim indexP(CInt(4 ^ seedlen - 1))
        ReDim index(CInt(4 ^ seedlen - 1))
        ' Example: refLenTotal 3e9 with seedlen 14 gives initSize 12, so buckets with more than
        ' 12,000 hits are dropped below.
        initSize = CInt(Math.Ceiling(refLenTotal / (4 ^ seedlen)))
        Console.WriteLine("initSize=" & initSize.ToString)
        tic()
        Console.Write("Index counting, ")
        ' Mode 1 parallelises over positions inside each reference, which suits a few long
        ' sequences. Mode 2 parallelises over references and scans each one sequentially. Both
        ' modes use Interlocked increments because many positions can share a code.
        If refLenTotal > 2000000000 Or refN <= 100 Then 'required for Paramecium mRNA reference
            Console.WriteLine("parallelization mode 1 (genome mode)")
            For i = 0 To refN
                If refN <= 100 Then Console.Write(refname(i) & vbTab)
                Parallel.For(0, refLen(i) - seedlen + 1,
                   Sub(jj)
                       Dim seedcode, k As Integer
                       seedcode = 0
                       For k = 0 To seedlen - 1
                           If ntIndex(refb(i)(jj + k)) > 3 Then '>3 has the values of N or any unknow letters
                               seedcode = -1
                               Exit For
                           Else
                               seedcode += ntIndex(refb(i)(jj + k)) * Four(k)
                           End If
                       Next k
                       If seedcode >= 0 Then
                           Interlocked.Increment(indexP(seedcode))
                       End If
                   End Sub)
            Next i
        Else
            Console.WriteLine("parallelization mode 2 (transcriptome mode)")
            ' References shorter than seedlen are skipped, since they contain no complete seed.
            Parallel.For(0, refN + 1,
                    Sub(ii)
                        If refLen(ii) >= seedlen Then
                            Dim seedcode, k As Integer
                            For jj As Integer = 0 To refLen(ii) - seedlen
                                seedcode = 0
                                For k = 0 To seedlen - 1
                                    If ntIndex(refb(ii)(jj + k)) > 3 Then '>3 has the values of N or any unknow letters
                                        seedcode = -1
                                        Exit For
                                    Else
                                        seedcode += ntIndex(refb(ii)(jj + k)) * Four(k)
                                    End If
                                Next k
                                If seedcode >= 0 Then
                                    Interlocked.Increment(indexP(seedcode))
                                End If
                            Next jj
                        End If
                    End Sub)
        End If
        Console.WriteLine("   ---Done. time=" & toc_second(2))
        tic()
        Dim options As ParallelOptions = New ParallelOptions()
        options.MaxDegreeOfParallelism = AllocateParallelism
        If AllocateParallelism < CoreNumber Then Console.WriteLine("Allocating arrays, restricting to " & options.MaxDegreeOfParallelism.ToString & " threads.")
        ' Allocation runs with at most AllocateParallelism threads. A bucket marked −1 gets no
        ' array, and GenerateIndex2 and Mapping_th skip it through their indexP > 0 tests.
        Parallel.For(0, CInt(4 ^ seedlen), options,
                Sub(ii)
                    If indexP(ii) > 0 Then
                        If indexP(ii) > initSize * 1000 Then
                            indexP(ii) = -1
                        Else
                            ReDim index(ii)(0 To indexP(ii) - 1)
                        End If
                    End If
                End Sub)
        Console.WriteLine("Index array allocated. time=" & toc_second(2))
        ' Layout: one byte holding seedlen, then one Int32 count per seed code in code order, with
        ' dropped buckets stored as −1.
        If WriteIndexMode Then
            Console.Write("Writing index...")
            Dim fs As New IO.FileStream(fidFN, IO.FileMode.Create)
            Dim bw As New IO.BinaryWriter(fs)
            bw.Write(CByte(seedlen))
            For i = 0 To 4 ^ seedlen - 1
                bw.Write(indexP(i))
            Next i
            bw.Close()
            fs.Close()
            Console.WriteLine(" Part 1 done.")
        End If
    End Sub

    ''' <summary>
    ''' Fills the buckets allocated by PrepareIndexArray. For each reference it first computes the
    ''' seed code at every start into b, then scatters packed entries into index. Buckets are filled
    ''' in thread scheduling order, so entries within a bucket are unsorted; Mapping_th sorts hits
    ''' itself.
    ''' </summary>
    Sub GenerateIndex2()
        Dim ParallelMode As Integer
        Dim options As ParallelOptions = New ParallelOptions()
        options.MaxDegreeOfParallelism = IndexingParallelism
        If IndexingParallelism < CoreNumber Then Console.WriteLine("Indexing restricted to " & options.MaxDegreeOfParallelism.ToString & " threads.")
        Dim i, j, k As Integer
        ' w(code) is the fill cursor of each bucket. Interlocked.Increment returns the new value,
        ' so slot = old count gives every thread a distinct slot, and the cursor never passes
        ' indexP(code) because the counts came from the same seeds.
        Dim w(CInt(4 ^ seedlen - 1)) As Integer
        Dim b(0) As Integer

        Dim k8 As Long
        Dim Found() As Integer
        Dim FF() As Long
        ' The threshold here is 200 references, against 100 in PrepareIndexArray. Mode 2 only
        ' resets w, sizes Found and FF, and switches back to mode 1 for the next pass of the Do
        ' loop, so the mode-1 code is what actually fills the index in both modes.
        If refLenTotal > 2000000000 Or refN <= 200 Then
            ParallelMode = 1
        Else
            ParallelMode = 2
        End If

        Do 'later for "parallel for loop" 2
            If ParallelMode = 1 Then 'parallel-loop! ref loop
                Console.WriteLine("id generation: (parallization mode 1: genome mode) ")
                For i = 0 To refN
                    If refN <= 100 Then Console.Write(refname(i) & " ")
                    ' j is the last seed start. A reference shorter than seedlen gives j < 0 and
                    ' is skipped entirely.
                    j = refLen(i) - seedlen
                    If j < 0 Then
                        j = 0
                    Else
                        ' b(jj) is accumulated with +=, so it must start at zero: a fresh ReDim
                        ' supplies zeros, and a reused b is cleared over the 0..j range this
                        ' reference uses.
                        If b.GetUpperBound(0) < j Then
                            ReDim b(j)
                        Else
                            Parallel.For(0, j + 1, Sub(jj) b(jj) = 0)
                        End If
                        ' Packs the reference number into the upper 32 bits. Adding the position
                        ' jj then completes the entry, for example reference 1, position 7 gives
                        ' 4294967303.
                        k8 = i * High4Base
                        Parallel.For(0, refLen(i) - seedlen + 1,
                                     Sub(jj)
                                         Dim kk, b1 As Integer
                                         For kk = 0 To seedlen - 1
                                             b1 = refb(i)(jj + kk)
                                             If ntIndex(b1) > 3 Then '>3 has the values of N or any unknow letters
                                                 b(jj) = -1
                                                 Exit For
                                             Else
                                                 b(jj) += ntIndex(b1) * Four(kk)
                                             End If
                                         Next kk
                                     End Sub)
                        ' This second pass needs b complete for the whole reference, which the
                        ' earlier Parallel.For guarantees on return. Its thread count is limited
                        ' by IndexingParallelism.
                        Parallel.For(0, refLen(i) - seedlen + 1, options,
                                     Sub(jj)
                                         Dim seedcode As Integer = b(jj)
                                         If seedcode >= 0 Then
                                             ' Skips dropped buckets (−1), which have no array.
                                             If indexP(seedcode) > 0 Then
                                                 Dim slot As Integer = Interlocked.Increment(w(seedcode)) - 1
                                                 index(seedcode)(slot) = k8 + jj
                                             End If
                                         End If
                                     End Sub)
                        If refN > 100 Then
                            If i > 0 And i Mod 1000 = 0 Then Console.Write(".")
                            If i > 0 And i Mod 10000 = 0 Then Console.Write(i.ToString)
                        End If
                    End If
                Next i
                If refN > 100 Then Console.WriteLine()
            End If

            ' Builds per-reference start offsets in tp and sizes Found and FF to the total length,
            ' then returns to mode 1 as noted above.
            If ParallelMode = 2 Then
                Dim tp(refN) As Integer
                ReDim Found(refLenTotal), FF(refLenTotal)
                For i = 1 To refN
                    tp(i) = tp(i - 1) + refLen(i - 1)
                Next i

                For i = 0 To 4 ^ seedlen - 1
                    w(i) = 0
                Next i

                Console.WriteLine("id generation: (parallization mode 2: transcriptome mode) ")
                Console.WriteLine("<<< CAUTION: Free-version of FANSe3 does not support this transcriptome mode to accelerate >>>")
                ParallelMode = 1
            Else
                Exit Do
            End If
        Loop
        Console.WriteLine(" All index rearranged. Done. time=" & toc_second(2))
    End Sub


    ''' <summary>
    ''' Opens the dataset with a text or binary reader according to InputFormat and creates the
    ''' output files. It then repeats until the input is exhausted: load a batch, build reverse
    ''' strands, map on worker threads, write results in read order and report running totals. Read
    ''' names come from the input or are numbered from idbase.
    ''' </summary>
    Sub Mapping()
        Dim i, j As Integer
        Dim fs7 As IO.FileStream
        Dim sr As IO.StreamReader
        Dim br As IO.BinaryReader
        Dim sw4, sw5 As IO.StreamWriter

        Dim fastqHeader(3) As String
        ' Holds one FQC line, up to 100,001 bytes.
        Dim c1(100000) As Byte
        Dim c2(), c3() As Byte
        Dim b2, b3 As Byte
        Dim k, k1 As Integer
        Dim threads(CoreNumber - 1) As Thread

        TotalReadCount = 0
        batchOffset = 0
        ' One slot per worker index, cleared per dataset. Mapping_th(th) only increments slot th.
        ReDim MappedReadCount(CoreNumber - 1)
        If rpkmToggle Then Array.Clear(ReadCount, 0, ReadCount.Length)
        Dim fs As IO.FileStream
        Dim sw As IO.StreamWriter
        Dim sw2 As IO.StreamWriter
        Dim sw3 As IO.StreamWriter
        Dim fs4, FS5, FS6, fs8 As IO.FileStream
        k = 0
        fs = New IO.FileStream(datasetFN, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        ' Text formats get a StreamReader and binary formats a BinaryReader; the other reader
        ' stays Nothing, so later code has to branch on InputFormat before using either.
        Select Case InputFormat
            Case "FASTQ", "FASTA", "NUC", "NAMENUC"
                sr = New IO.StreamReader(fs)
            Case "FQC", "FQB"
                br = New IO.BinaryReader(fs)
        End Select

        fs4 = New IO.FileStream(outputFN, IO.FileMode.Create)
        sw = New IO.StreamWriter(fs4)
        FS5 = New IO.FileStream(GetFileNameWithPathWOExt(outputFN) & ".unmapped", IO.FileMode.Create)
        sw3 = New IO.StreamWriter(FS5)
        If UniqueToggle Then
            fs7 = New IO.FileStream(GetFileNameWithPathWOExt(outputFN) & "-multimap" & ".fanse3", IO.FileMode.Create)
            sw4 = New IO.StreamWriter(fs7)
        End If

        If rpkmToggle Then
            FS6 = New IO.FileStream(GetFileNameWithPathWOExt(outputFN) & ".rpkm", IO.FileMode.Create)
            sw2 = New IO.StreamWriter(FS6)
        End If
        If refonlyToggle Then
            fs8 = New IO.FileStream(refonlyFN, IO.FileMode.Create)
            sw5 = New IO.StreamWriter(fs8)
        End If

        k = 0
        Dim batchN As Integer = 0
        Dim idbase As Long
        idbase = 1

        tic()
        ' For text formats the loop ends at EndOfStream; AndAlso keeps sr, which is Nothing for
        ' binary formats, from being touched. FQC leaves through GoTo RedoSR once a batch starts
        ' with an empty record, and FQB through the Exit Do at the end of its first pass.
        Do Until (InputFormat <> "FQC" And InputFormat <> "FQB") AndAlso sr.EndOfStream

            batchN += 1
            ' The console and the log get one marker per stage: this one before loading,
            ' "mapping." before mapping and another marker before writing.
            Console.Write("Batch #" & batchN.ToString & " 读.") 'loading...
            swlog.Write("Batch #" & batchN.ToString & " 读.")

            If InputFormat <> "FQB" Then 'NOT Binary format, i.e. text formats
                ' The name, sequence and reverse arrays are recreated for every batch, so no read
                ' from an earlier batch survives.
                ReDim fastqname(fastqBatchSize - 1), fastqseq(fastqBatchSize - 1), fastqseq_r(fastqBatchSize - 1)
                Dim N As Integer = 0 'count for valid fastq records
                ' Reading past the end makes ReadLine return Nothing, and the next string
                ' operation throws. The Catch then shrinks the arrays to the i reads completed.
                ' Example: batch size 1,000,000 and 2,500,000 FASTQ reads give batches of
                ' 1,000,000, 1,000,000 and 500,000.
                Try 'introduced on 20190706
                    Select Case InputFormat
                        Case "FASTQ"
                            For i = 0 To fastqBatchSize - 1
                                For j = 0 To 3
                                    fastqHeader(j) = sr.ReadLine()
                                Next j
                                If TrimToggle Then
                                    ' Trimming rule, with TrimA = 3 and TrimB = 50: a 2-base read
                                    ' keeps only its last base, a 40-base read keeps bases 3..39,
                                    ' and a 100-base read keeps bases 3..52. The same rule is
                                    ' repeated for every text format and for FQC.
                                    If fastqHeader(1).Length <= TrimA Then
                                        fastqHeader(1) = fastqHeader(1)(fastqHeader(1).Length - 1)
                                    ElseIf TrimAB > fastqHeader(1).Length Then
                                        fastqHeader(1) = fastqHeader(1).Substring(TrimA)
                                    Else
                                        fastqHeader(1) = fastqHeader(1).Substring(TrimA, TrimB)
                                    End If
                                End If
                                If renameToggle Then
                                    fastqname(N) = idbase.ToString
                                    idbase += 1
                                Else
                                    ' Mid is 1-based, so this drops the leading marker character
                                    ' and keeps the rest of the header line, including any
                                    ' description.
                                    fastqname(N) = Mid(fastqHeader(0), 2)
                                End If
                                fastqseq(N) = Encoding.ASCII.GetBytes(fastqHeader(1))
                                N += 1
                                k += 1
                            Next i
                        Case "FASTA"
                            For i = 0 To fastqBatchSize - 1
                                For j = 0 To 1
                                    fastqHeader(j) = sr.ReadLine()
                                Next
                                If TrimToggle Then
                                    If fastqHeader(1).Length <= TrimA Then
                                        fastqHeader(1) = fastqHeader(1)(fastqHeader(1).Length - 1)
                                    ElseIf TrimAB > fastqHeader(1).Length Then
                                        fastqHeader(1) = fastqHeader(1).Substring(TrimA)
                                    Else
                                        fastqHeader(1) = fastqHeader(1).Substring(TrimA, TrimB)
                                    End If
                                End If
                                If renameToggle Then
                                    fastqname(N) = idbase.ToString
                                    idbase += 1
                                Else
                                    fastqname(N) = Mid(fastqHeader(0), 2)
                                End If
                                fastqseq(N) = Encoding.ASCII.GetBytes(fastqHeader(1))
                                N += 1
                                k += 1
                            Next i
                        Case "NAMENUC"
                            For i = 0 To fastqBatchSize - 1
                                fastqHeader(0) = sr.ReadLine()
                                ' The name is the text before the first tab and the sequence is
                                ' everything after it.
                                j = fastqHeader(0).IndexOf(vbTab)
                                If renameToggle Then
                                    fastqname(N) = idbase.ToString
                                    idbase += 1
                                Else
                                    fastqname(N) = VBLeft(fastqHeader(0), j)
                                End If
                                fastqHeader(1) = fastqHeader(0).Substring(j + 1)
                                If TrimToggle Then
                                    If fastqHeader(1).Length <= TrimA Then
                                        fastqHeader(1) = fastqHeader(1)(fastqHeader(1).Length - 1)
                                    ElseIf TrimAB > fastqHeader(1).Length Then
                                        fastqHeader(1) = fastqHeader(1).Substring(TrimA)
                                    Else
                                        fastqHeader(1) = fastqHeader(1).Substring(TrimA, TrimB)
                                    End If
                                End If

                                fastqseq(N) = Encoding.ASCII.GetBytes(fastqHeader(1))
                                N += 1
                                k += 1
                            Next i
                        Case "NUC"
                            For i = 0 To fastqBatchSize - 1
                                fastqHeader(0) = sr.ReadLine()
                                ' NUC lines carry no names, so reads are always numbered from
                                ' idbase whatever renameToggle says.
                                fastqname(N) = idbase.ToString
                                idbase += 1
                                If TrimToggle Then
                                    If fastqHeader(0).Length <= TrimA Then
                                        fastqHeader(0) = fastqHeader(0)(fastqHeader(0).Length - 1)
                                    ElseIf TrimAB > fastqHeader(0).Length Then
                                        fastqHeader(0) = fastqHeader(0).Substring(TrimA)
                                    Else
                                        fastqHeader(0) = fastqHeader(0).Substring(TrimA, TrimB)
                                    End If
                                End If
                                fastqseq(N) = Encoding.ASCII.GetBytes(fastqHeader(0))
                                N += 1
                                k += 1
                            Next i
                        ' Each FQC record is one line ended by byte 10. Every byte minus 32 packs
                        ' three base codes 0..5 in base 6, lowest digit first. Byte 77 gives v =
                        ' 45, then codes 45 mod 6 = 3, (45 − 36 − 3) \ 6 = 1 and 45 \ 36 = 1.
                        ' Trailing zero codes are padding and are cut off through k1 before
                        ' code2DNA rebuilds the bases.
                        Case "FQC"
                            For i = 0 To fastqBatchSize - 1
                                j = 0
                                Dim c As Byte
                                Do
                                    Try
                                        ' End of file is treated like an empty record.
                                        c = br.ReadByte
                                    Catch ex As Exception ' EndOfStreamException
                                        j = 0
                                        Exit Do
                                    End Try
                                    If c = 10 Then Exit Do
                                    c1(j) = c - 32
                                    j += 1
                                Loop
                                Dim cl As Integer = j
                                ' An empty record at the start of a batch ends all input through
                                ' RedoSR. Later in a batch it cuts the batch short at i reads and
                                ' jumps to RedoFastq. The next batch then resumes reading after
                                ' that line.
                                If cl = 0 Then
                                    If i = 0 Then GoTo RedoSR
                                    ReDim Preserve fastqname(i - 1)
                                    ReDim Preserve fastqseq(i - 1)
                                    fastqN = i
                                    GoTo RedoFastq
                                End If
                                ReDim c2(cl - 1)
                                Array.Copy(c1, c2, cl)
                                ReDim c3(cl * 3 - 1)
                                For j = 0 To cl - 1
                                    b3 = CByte(c2(j) \ 6)
                                    b2 = CByte(c2(j) \ 36)
                                    c3(j * 3) = CByte(c2(j) - 6 * b3)
                                    c3(j * 3 + 1) = CByte((c2(j) - b2 * 36 - c3(j * 3)) \ 6)
                                    c3(j * 3 + 2) = b2
                                Next j
                                For j = cl * 3 - 1 To 0 Step -1
                                    If c3(j) > 0 Then
                                        k1 = j + 1
                                        Exit For
                                    End If
                                Next j
                                ' FQC reads are named by their running 1-based number across the
                                ' whole file, taken from k.
                                fastqname(N) = (k + 1).ToString
                                If TrimToggle Then
                                    c3 = code2DNA(c3, k1)
                                    If c3.Length <= TrimA Then
                                        fastqseq(N) = New Byte() {c3(c3.Length - 1)}
                                    ElseIf TrimAB > c3.Length Then
                                        ReDim fastqseq(N)(0 To c3.Length - TrimA - 1)
                                        Array.Copy(c3, TrimA, fastqseq(N), 0, c3.Length - TrimA)
                                    Else
                                        ReDim fastqseq(N)(0 To TrimB - 1)
                                        Array.Copy(c3, TrimA, fastqseq(N), 0, TrimB)
                                    End If
                                Else
                                    fastqseq(N) = code2DNA(c3, k1)
                                End If
                                N += 1
                                k += 1
                            Next i
                    End Select
                    ' Reached only when the batch filled without an exception, so it holds exactly
                    ' fastqBatchSize reads.
                    fastqN = fastqBatchSize
                Catch e As Exception
                    ReDim Preserve fastqname(i - 1)
                    ReDim Preserve fastqseq(i - 1)
                    fastqN = i
                    Console.WriteLine("fastqN=" & fastqN.ToString)
                End Try
RedoFastq:
                TotalReadCount += fastqN
                ' Builds fastqseq_r(ii) from fastqseq(ii) for every loaded read in parallel.
                ' Mapping_th reads it at the same index for reverse-strand seeds and comparisons.
                Parallel.For(0, fastqN,
                       Sub(ii)
                           Dim jj = fastqseq(ii).Length
                           If IsNothing(fastqseq_r(ii)) OrElse fastqseq_r(ii).Length < jj Then fastqseq_r(ii) = New Byte(jj) {}
                           fastqseq_r(ii) = ReverseCompliment(fastqseq(ii))
                           Bioinfo.ReverseCompliment(fastqseq(ii), fastqseq_r(ii), 0, jj)
                       End Sub)
            End If 'endof #If FQB Then Else

10:
            Console.Write("mapping.")
            swlog.Write("mapping.")

            ' Result slots start as Nothing for each batch, and Mapping_th only fills the slots of
            ' reads it accepts.
            ReDim fanseResultCollect(fastqN - 1)
            ReDim MultiMapping(fastqN - 1)

            ' TestMode maps every read on the calling thread. Otherwise two threads take reads th,
            ' th + 2, th + 4 and so on. CoreNumber is set before they start because Mapping_th
            ' uses it as the stride, and both are joined before any result is written.
            If TestMode Then
                CoreNumber = 1
                Mapping_th(0)
            Else
                CoreNumber = 2
                threads(0) = New Thread(AddressOf Mapping_th)
                threads(0).Start(0)
                threads(1) = New Thread(AddressOf Mapping_th)
                threads(1).Start(1)
                threads(0).Join()
                threads(1).Join()
            End If

            ' Advances by the number of reads actually loaded.
            batchOffset += fastqN

            Console.Write("写.")
            swlog.Write("写.")

            ' With --unique, results with exactly one best position go to the main file and the
            ' rest to the -multimap file. A Nothing result goes to the unmapped file with its
            ' sequence, unless nooutToggle is set.
            If UniqueToggle Then
                For i = 0 To fastqN - 1
                    If (nooutToggle = False AndAlso IsNothing(fanseResultCollect(i))) Then
                        sw3.WriteLine(fastqname(i) & vbTab & Encoding.ASCII.GetString(fastqseq(i)))
                    Else
                        If MultiMapping(i) = 1 Then
                            sw.Write(fanseResultCollect(i))
                        Else
                            sw4.Write(fanseResultCollect(i))
                        End If
                    End If
                Next i
            Else
                ' Without --unique, every result with at least one position goes to the main file.
                ' With refonlyToggle, a name-and-reference line is also written: the result text
                ' itself when nooutToggle leaves only names in it, or the names extracted from the
                ' full result otherwise.
                For i = 0 To fastqN - 1
                    If (nooutToggle = False AndAlso IsNothing(fanseResultCollect(i))) Then
                        sw3.WriteLine(fastqname(i) & vbTab & Encoding.ASCII.GetString(fastqseq(i)))
                    Else
                        If MultiMapping(i) >= 1 Then
                            sw.Write(fanseResultCollect(i))
                            If refonlyToggle Then
                                If nooutToggle = True Then
                                    sw5.WriteLine(fastqname(i) & vbTab & fanseResultCollect(i))
                                Else
                                    sw5.WriteLine(fastqname(i) & vbTab & ExtractRefFromFANSeCollect(fanseResultCollect(i))) 'bug found and fixed 20200409
                                End If
                            End If
                        Else
                            sw4.Write(fanseResultCollect(i))
                        End If
                    End If
                Next i
            End If

            ' Totals accumulate over all batches of this dataset. Example for speed: 2,000,000
            ' reads in 120 s give 2e6 / 120 × 60 / 1e6 = 1.00 M reads/min.
            Console.Write(" reads=" & TotalReadCount & " mapped=" & MappedReadCount.Sum & " (" & Format(MappedReadCount.Sum / TotalReadCount, "0.0%") & ") " & toc().ToString) 'Mapping finished.
            Console.WriteLine(" Speed=" & Format(TotalReadCount / toc_second() * 60 / 1000000, "0.00") & "M reads/min") 'Mapping finished.

            swlog.Write(" reads=" & TotalReadCount & " mapped=" & MappedReadCount.Sum & " (" & Format(MappedReadCount.Sum / TotalReadCount, "0.0%") & ") " & toc().ToString) 'Mapping finished.
            swlog.WriteLine(" Speed=" & Int(TotalReadCount / toc_second() * 60) & " reads/min")
            If InputFormat = "FQB" Then Exit Do
        Loop
' Shared exit for the normal end and for FQC input that is exhausted at a batch start; it closes
' the reader that was opened and the output files.
RedoSR:
        Select Case InputFormat
            Case "FQC", "FQB"
                br.Close()
            Case Else
                sr.Close()
        End Select
        fs.Close()
        sw.Close()
        fs4.Close()
        sw3.Close()
        FS5.Close()
        If UniqueToggle Then
            sw4.Close()
            fs7.Close()
        End If

        Console.WriteLine("Finish mapping. Time=" & toc().ToString)
        swlog.WriteLine("Finish mapping. Time=" & toc().ToString)
        swlog.Close()
        fslog.Close()
    End Sub

    ''' <summary>
    ''' The result text has two lines, and the second starts with the strand list, a tab and the
    ''' comma-separated reference names. The function takes the text between the first and second
    ''' tab after the first line feed. Example: "r1\tACGT\t....\r\nF\tchr2\t0\t100\t1\r\n" gives
    ''' "chr2". Fewer than two tabs after the line feed make Substring throw.
    ''' </summary>
    Function ExtractRefFromFANSeCollect(ByRef s As String) As String
        Dim p1, p2 As Integer

        p1 = s.IndexOf(vbLf)
        p1 = s.IndexOf(vbTab, p1 + 1)
        p2 = s.IndexOf(vbTab, p1 + 1)
        ExtractRefFromFANSeCollect = s.Substring(p1 + 1, p2 - p1 - 1)
    End Function

    ''' <summary>
    ''' Maps reads th, th + CoreNumber and so on. For each read it cuts seedlen windows on each
    ''' enabled strand, looks them up, turns hits into implied read starts, sorts and counts them
    ''' into voted peaks, then checks peak tiers in falling vote order. The first tier whose best
    ''' candidate has at most err errors is formatted into fanseResultCollect(K). Each thread writes
    ''' only its own read slots and MappedReadCount(th), so no locking is needed.
    ''' </summary>
    Sub Mapping_th(ByVal th As Integer)
        Dim ss() As Byte
        Dim indelOffset, alignLen, trimStart, trimEnd As Integer
        Dim K, i, j, k1, k2, k3, kk, L As Integer
        Dim L1, errtimes2, m0, windowN, J1 As Integer
        Dim n0, n1, n2, n3, n4, peakN, SeedN, d7 As Integer
        Dim c1 As Byte
        Dim cand As Long
        Dim refIdx, refPos, refStart, refEnd, insCount As Integer
        Dim k7, k8, k9 As Integer

        ' Largest window count any read up to maxReadLength can need, for example 1000 / 14 gives
        ' 71 + 1 = 72.
        windowN = CInt(Math.Floor(maxReadLength / seedlen) + 1)
        ' Starting size for the hit and peak buffers: expected hits per seed × windows × 1.5. For
        ' 3e9 bases with seedlen 14 that is 11 × 72 × 1.5 = 1188. They are grown later if a read
        ' needs more.
        Dim psize As Integer = CInt(refLenTotal / (4 ^ seedlen)) 'test area: estimating size
        If psize < 1 Then psize = 1 'for those too short seqences, to avoid error
        psize = CInt(psize * windowN * 1.5)

        Dim Seedid0(psize), SeedPosition(psize), Seedid4(psize), SeedPosition_r(psize) As Integer
        Dim p1(psize), p2(psize) As Boolean
        Dim Peak0(psize), Peak1(psize) As Long
        Dim But0(psize), But1(psize) As Integer
        Dim p3(psize), p4(psize) As Boolean
        Dim Peak(psize * 2) As Long
        Dim PeakBut(psize * 2), SeedError(psize * 2) As Integer
        Dim p6(psize * 2), p5(psize * 2), d(psize * 2) As Integer
        Dim SeedCover(psize * 2), ChoiCover(psize * 2) As Boolean
        Dim p7(psize * 2) As Integer

        ' Room for up to 100 equally good candidate positions per read.
        Dim psize_Multimap As Integer = 100
        Dim EChoi0(psize_Multimap) As Byte
        Dim EChoi(psize_Multimap) As Integer
        Dim RefNameChoi(psize_Multimap) As String
        Dim PosChoi(psize_Multimap) As Integer
        Dim gChoi(psize_Multimap) As Long
        Dim IndelStartChoi(psize_Multimap) As Boolean

        Dim sb As New StringBuilder(10000)
        Dim err As Integer
        ' This err only sizes buffers; a per-read value is computed inside the loop.
        If EpercentMode Then
            err = CInt(maxReadLength * Epercent)
        Else
            err = paramE
        End If
        ' F1 receives reference windows up to L1 + 2 × err long, which is what the indel checks
        ' copy.
        Dim F1(maxReadLength + 2 * err - 1), F2(maxReadLength + 2 * err - 1) As Byte ' Pointer to the sequence DNA origin data of the reference
        'The maximal DNA sequence length is 2x of maxreadlen (due to orientation) + 2*err 'For small region search on the ref-genome
        Dim SW1(maxReadLength)() As Integer    '_
        Dim SW2(maxReadLength)() As Integer    '  _-for the small region search on the ref-genome

        ' The alignment tables are only allocated in indel mode. Row i belongs to read base i and
        ' each row is k9 + 1 wide. Example: maxReadLength 1000 gives 1000 × 1.1 + 1 = 1101 at 5%,
        ' or 1000 + 6 + 1 = 1007 with paramE 3.
        If indelToggle Then
            If EpercentMode Then
                k9 = CInt(maxReadLength * (1.0 + 2.0 * Epercent) + 1)
            Else
                k9 = maxReadLength + 2 * paramE + 1
            End If
            For K = 0 To maxReadLength
                ReDim SW1(K)(k9), SW2(K)(k9)
            Next
        End If

        ' Hit buffers for forward (B5) and reverse (B6) lists. With AvgSeedMatchNumber 12,
        ' maxReadLength 1000 and seedlen 14: 12 × (72 + 1) × 200 = 175,200.
        Dim TotalSeedMatchLength As Integer = CInt(AvgSeedMatchNumber * (Math.Ceiling(maxReadLength / seedlen) + 1) * 200)
        Dim B5(TotalSeedMatchLength), B6(TotalSeedMatchLength) As Long

        ' The stride gives each thread a disjoint set of reads.
        For K = th To fastqN - 1 Step CoreNumber 'the reads
            'time-consuming part starts
            L1 = fastqseq(K).GetUpperBound(0) + 1
            ' Reads shorter than one seed are skipped and stay unmapped.
            If L1 >= seedlen Then   '20190706
                If EpercentMode Then
                    ' CInt rounds half to even: L1 150 at 0.05 gives 7.5, which becomes 8.
                    err = CInt(L1 * Epercent)
                Else
                    err = paramE
                End If
                errtimes2 = 2 * err
                '''' -------- Positioning section ------- '''' positioning & Probes button plot, pick-up peaks
                If L1 Mod seedlen = 0 Then
                    ' When L1 is a multiple of seedlen the windows tile the read exactly.
                    ' Otherwise one extra window aligned to the read's end overlaps its neighbour.
                    ' Example: L1 100 and seedlen 14 give windows at 0, 14, …, 84 plus one at 86,
                    ' so windowN is 8.
                    m0 = 0
                    windowN = CInt(L1 / seedlen)
                Else  'The sub-reads-based seeding strategy
                    m0 = 1
                    windowN = CInt((Math.Floor(L1 / seedlen)) + 1)
                End If

                If Uforward Then
                    If m0 = 0 Then
                        For i = 0 To windowN - 1
                            Seedid0(i) = 0
                            For j = 0 To seedlen - 1
                                ' Unknown bases become code 0 here, while index building skips
                                ' such seeds, so a read seed with an unknown base can still hit
                                ' the index.
                                c1 = CByte(ntIndex(fastqseq(K)(i * seedlen + j)))
                                If c1 > 3 Then c1 = 0
                                Seedid0(i) += Four(j) * c1
                            Next j
                            SeedPosition(i) = i * seedlen
                        Next i
                    Else
                        For i = 0 To windowN - 2
                            Seedid0(i) = 0
                            For j = 0 To seedlen - 1
                                c1 = CByte(ntIndex(fastqseq(K)(i * seedlen + j))) 'get the current byte of the DNA string, need to be transformed into numeric code
                                If c1 > 3 Then c1 = 0 'transform the unknown letters into A, this is indeed not good, need a better design!!!
                                Seedid0(i) += Four(j) * c1 ' pow(4,k) '((int) (c)) * pow(4,k)
                            Next j
                            SeedPosition(i) = i * seedlen
                        Next i
                        Seedid0(windowN - 1) = 0
                        For j = 0 To seedlen - 1
                            c1 = CByte(ntIndex(fastqseq(K)(L1 - seedlen + j))) 'get the current byte of the DNA string, need to be transformed into numeric code
                            If c1 > 3 Then c1 = 0 'transform the unknown letters into A, this is indeed not good, need a better design!!!
                            Seedid0(windowN - 1) += Four(j) * c1 ' pow(4,k) '((int) (c)) * pow(4,k)
                        Next j
                        SeedPosition(windowN - 1) = L1 - seedlen
                    End If
                End If

                ' Same windowing on the reverse strand, with offsets measured along fastqseq_r.
                If Ureverse Then
                    If m0 = 0 Then
                        For i = 0 To windowN - 1
                            Seedid4(i) = 0
                            For j = 0 To seedlen - 1
                                c1 = CByte(ntIndex(fastqseq_r(K)(i * seedlen + j)))
                                If c1 > 3 Then c1 = 0
                                Seedid4(i) += Four(j) * c1
                            Next j
                            SeedPosition_r(i) = i * seedlen
                        Next i
                    Else
                        For i = 0 To windowN - 2
                            Seedid4(i) = 0
                            For j = 0 To seedlen - 1
                                c1 = CByte(ntIndex(fastqseq_r(K)(i * seedlen + j))) 'get the current byte of the DNA string, need to be transformed into numeric code
                                If c1 > 3 Then c1 = 0 'transform the unknown letters into A, this is indeed not good, need a better design!!!
                                Seedid4(i) += Four(j) * c1 ' pow(4,k) '((int) (c)) * pow(4,k)
                            Next j
                            SeedPosition_r(i) = i * seedlen
                        Next i
                        Seedid4(windowN - 1) = 0
                        For j = 0 To seedlen - 1
                            c1 = CByte(ntIndex(fastqseq_r(K)(L1 - seedlen + j))) 'get the current byte of the DNA string, need to be transformed into numeric code
                            If c1 > 3 Then c1 = 0 'transform the unknown letters into A, this is indeed not good, need a better design!!!
                            Seedid4(windowN - 1) += Four(j) * c1 ' pow(4,k) '((int) (c)) * pow(4,k)
                        Next j
                        SeedPosition_r(windowN - 1) = L1 - seedlen
                    End If
                End If

                ' Remove duplicate seeds --- which happened frequently in paired-end sequencing (identical sequences, then adapter sequences attached, then dual barcode + PCR amplification produce exactly the same sequences), so the duplicate seeds have to be removed
                For i = 0 To windowN - 1
                    ' Flags start true for every window. The loop below clears the flag of any
                    ' later window whose seed code repeats an earlier one, per strand, so only the
                    ' first occurrence of a code contributes hits.
                    p1(i) = True
                    p2(i) = True
                Next i

                If windowN > 1 Then
                    For i = 0 To windowN - 2
                        If Uforward AndAlso p1(i) Then 'Alread removed seeds will not need to be judged again.
                            For j = i + 1 To windowN - 1
                                If Seedid0(i) = Seedid0(j) Then p1(j) = False
                            Next j '3 comparison to 2 does not work, like when 3-read = 2-read, But 2-read != 1-read, but 3-read vs 1 read, should be 0
                        End If
                        If Ureverse AndAlso p2(i) Then
                            For j = i + 1 To windowN - 1
                                If Seedid4(i) = Seedid4(j) Then p2(j) = False
                            Next j
                        End If
                    Next i
                End If

                ' Per-read cap on total hits, using this read's window count. For reads up to
                ' maxReadLength it stays within the B5 and B6 sizes. SeedN is the same value and
                ' also caps the number of peaks.
                TotalSeedMatchLength = AvgSeedMatchNumber * windowN * 200
                SeedN = AvgSeedMatchNumber * windowN * 200
                n1 = 0 : n2 = 0

                ' Sums the bucket sizes of the enabled, unique seeds; dropped buckets (−1) add
                ' nothing.
                For i = 0 To windowN - 1
                    If Uforward AndAlso p1(i) AndAlso indexP(Seedid0(i)) > 0 Then n1 += indexP(Seedid0(i))
                    If Ureverse AndAlso p2(i) AndAlso indexP(Seedid4(i)) > 0 Then n2 += indexP(Seedid4(i))
                Next i
                ' No hits on either strand leaves the read unmapped.
                If n1 = 0 AndAlso n2 = 0 Then GoTo LastStep
                ' Too many hits on either strand marks the read as too repetitive and leaves it
                ' unmapped.
                If n1 > TotalSeedMatchLength OrElse n2 > TotalSeedMatchLength Then GoTo LastStep

                If Uforward AndAlso n1 > 0 Then
                    ' Grows every per-read buffer to 1.5 × the hit count. Seed arrays keep their
                    ' contents through Preserve because their first windowN entries are still
                    ' needed.
                    If n1 > psize Then
                        'Resize array as needed
                        psize = CInt(n1 * 1.5)
                        ReDim Preserve Seedid0(psize)
                        ReDim Preserve SeedPosition(psize)
                        ReDim Preserve Seedid4(psize)
                        ReDim Preserve SeedPosition_r(psize)
                        ReDim Preserve p1(psize)
                        ReDim Preserve p2(psize)
                        ReDim Preserve Peak0(psize)
                        ReDim Preserve Peak1(psize)
                        ReDim Preserve But0(psize)
                        ReDim Preserve But1(psize)
                        ReDim Preserve p3(psize)
                        ReDim Preserve p4(psize)
                        ReDim Preserve Peak(psize * 2)
                        ReDim Preserve PeakBut(psize * 2)
                        ReDim Preserve p6(psize * 2)
                        ReDim Preserve p5(psize * 2)
                        ReDim Preserve d(psize * 2)
                        ReDim SeedCover(psize * 2)
                        ReDim ChoiCover(psize * 2)
                        ReDim p7(psize * 2)
                    End If

                    ' Fills B5 with implied read starts; j counts the hits kept.
                    j = 0
                    For i = 0 To windowN - 1
                        If p1(i) AndAlso indexP(Seedid0(i)) > 0 Then 'ForwardMatch 
                            For k2 = 0 To indexP(Seedid0(i)) - 1 'Read from the hash array
                                ' A hit's implied start is its packed entry minus the seed's
                                ' offset in the read. Requiring the position part to be at least
                                ' that offset keeps the start non-negative and stops the
                                ' subtraction from borrowing from the reference number. Example:
                                ' position 20 with offset 28 is rejected, while position 50 gives
                                ' start 22 in the same reference.
                                If (index(Seedid0(i))(k2) And Low4Mask) >= SeedPosition(i) Then
                                    B5(j) = index(Seedid0(i))(k2) - SeedPosition(i)
                                    j += 1
                                End If
                            Next 'k2
                        End If
                    Next i
                    ' Only the j hits kept by the filter are sorted and counted.
                    n1 = j

                    'Sort the list of B5
                    Select Case sortMode
                        ' Sorting brings all seeds that agree on a start together. Because the
                        ' reference number is in the upper bits, the order is by reference first
                        ' and then by position.
                        Case 0
                            Array.Sort(B5, 0, n1) '(Sorting the seeds according to their Reference positions.)
                        Case 1
                            ShellSort(B5, n1 - 1)
                        Case 2
                            MergeSortIterative(B5)
                    End Select

                End If ' Uforward = True AndAlso n1 > 0 Then
                '---- End forward ---- sort

                '---- Reverse the sequence ---- sort
                If Ureverse AndAlso n2 > 0 Then
                    If n2 > psize Then
                        psize = CInt(n2 * 1.5)
                        ' Dynamic Memory Allocation
                        ReDim Preserve Seedid0(psize)
                        ReDim Preserve SeedPosition(psize)
                        ReDim Preserve Seedid4(psize)
                        ReDim Preserve SeedPosition_r(psize)
                        ReDim Preserve p1(psize)
                        ReDim Preserve p2(psize)
                        ReDim Preserve Peak0(psize)
                        ReDim Preserve Peak1(psize)
                        ReDim Preserve But0(psize)
                        ReDim Preserve But1(psize)
                        ReDim Preserve p3(psize)
                        ReDim Preserve p4(psize)
                        ReDim Preserve Peak(psize * 2)
                        ReDim Preserve PeakBut(psize * 2)
                        ReDim Preserve p6(psize * 2)
                        ReDim Preserve p5(psize * 2)
                        ReDim Preserve d(psize * 2)
                        ReDim SeedCover(psize * 2)
                        ReDim ChoiCover(psize * 2)
                        ReDim p7(psize * 2)
                    End If

                    j = 0
                    For i = 0 To windowN - 1
                        If p2(i) AndAlso indexP(Seedid4(i)) > 0 Then 'ReverseMatch 
                            For k2 = 0 To indexP(Seedid4(i)) - 1
                                If (index(Seedid4(i))(k2) And Low4Mask) >= SeedPosition_r(i) Then
                                    B6(j) = index(Seedid4(i))(k2) - SeedPosition_r(i)
                                    j += 1
                                End If
                            Next 'k2
                        End If 'p2(i)
                    Next i
                    n2 = j
                    'Sort the list of B6
                    Select Case sortMode
                        Case 0
                            Array.Sort(B6, 0, n2) '(Sorting the seeds according to their Reference positions.)
                        Case 1
                            ShellSort(B6, n2 - 1)
                        Case 2
                            MergeSortIterative(B6)
                    End Select
                End If 'Ureverse
                '---- End reverse -----

                n0 = 0
                n4 = 0 'Count the peaks from [forward] section
                ' Collapses runs of equal starts into peaks. Peak0 holds the start, But0 the
                ' number of seeds voting for it, and n0 ends as the last index. Example: [7, 7, 7,
                ' 19, 19] gives Peak0 = [7, 19], But0 = [3, 2] and n0 = 1. The reverse list is
                ' handled the same way into Peak1 and But1.
                If Uforward AndAlso n1 > 0 Then
                    Peak0(n0) = B5(0)
                    But0(n0) = 1
                    For i = 1 To n1 - 1
                        If B5(i) = B5(i - 1) Then
                            But0(n0) += 1
                        Else
                            n0 += 1
                            Peak0(n0) = B5(i)
                            But0(n0) = 1
                        End If
                    Next i
                End If
                'Count the peaks from [reverse] section
                If Ureverse = True AndAlso n2 > 0 Then
                    Peak1(n4) = B6(0)
                    But1(n4) = 1
                    For i = 1 To n2 - 1
                        If B6(i) = B6(i - 1) Then
                            But1(n4) += 1
                        Else
                            n4 += 1
                            Peak1(n4) = B6(i)
                            But1(n4) = 1
                        End If
                    Next i
                End If
                '---- End Count the peaks -----

                If indelToggle Then
                    ' In indel mode, starts within errtimes2 of the current group's first peak are
                    ' merged, because an indel shifts the implied start of later seeds. Starts in
                    ' different references differ by at least 2^32 and never merge.
                    If Uforward AndAlso n0 >= 1 Then
                        'p3, 0-based
                        p3(0) = True '0-based position
                        n3 = 1
                        J1 = 0
                        ' Each peak is compared with the group head J1, not with its neighbour, so
                        ' a group spans at most errtimes2 from its first start.
                        For i = 1 To n0
                            If Peak0(i) - Peak0(J1) <= errtimes2 Then
                                p3(i) = False
                            Else
                                p3(i) = True '0-based position
                                n3 += 1 'conunt
                                J1 = i 'the previous position
                            End If
                        Next i
                        ' A merged group gets the summed votes and the rounded midpoint of its
                        ' first and last start. Example: errtimes2 6 and peaks 100, 103, 104, 120
                        ' give 102 (with the three vote counts summed) and 120.
                        If n0 + 1 > n3 Then 'shrink array!
                            n3 = -1
                            For i = 0 To n0
                                If p3(i) Then
                                    n3 += 1
                                    Peak0(n3) = Peak0(i)
                                    But0(n3) = But0(i)
                                    If Not p3(i + 1) Then 'combining consecutive peaks
                                        For kk = i + 1 To n0 'which mean cannot find the next break-point yet
                                            If p3(kk) Then Exit For
                                            But0(n3) += But0(kk)
                                        Next kk
                                        Peak0(n3) = CLng((Peak0(n3) + Peak0(kk - 1)) / 2) 'to record the mid-position
                                    End If
                                End If
                            Next i
                            n0 = n3
                        End If
                    End If

                    If Ureverse AndAlso n4 >= 1 Then
                        p4(0) = True 'Start new peak!
                        n3 = 1
                        J1 = 0
                        For i = 1 To n4
                            If Peak1(i) - Peak1(J1) <= errtimes2 Then
                                p4(i) = False
                            Else
                                p4(i) = True
                                n3 += 1
                                J1 = i
                            End If
                        Next i
                        If n4 + 1 > n3 Then 'shrink array!
                            n3 = -1
                            For i = 0 To n4
                                If p4(i) Then
                                    n3 += 1
                                    Peak1(n3) = Peak1(i)
                                    But1(n3) = But1(i)
                                    If Not p4(i + 1) Then
                                        For kk = i + 1 To n4
                                            If p4(kk) Then Exit For
                                            But1(n3) += But1(kk)
                                        Next kk
                                        Peak1(n3) = CLng((Peak1(n3) + Peak1(kk - 1)) / 2)
                                    End If
                                End If
                            Next i
                            n4 = n3
                        End If
                    End If
                End If
                ' Minimum votes for a peak. Each mismatch falls in at most one tiled window, and
                ' the extra end window can lose one more, hence windowN − err − m0, with a floor
                ' of 1. Example: windowN 8, err 3 and m0 1 give 4.
                d7 = windowN - err - m0
                If d7 < 1 Then d7 = 1
                peakN = 0
                ' Peaks from both strands go into one list, and only those with at least d7 votes
                ' are kept.
                If Uforward AndAlso n1 > 0 Then
                    For i = 0 To n0
                        If But0(i) >= d7 Then
                            Peak(peakN) = Peak0(i)
                            PeakBut(peakN) = But0(i)
                            peakN += 1
                        End If
                    Next i
                End If

                If Ureverse AndAlso n2 > 0 Then
                    For i = 0 To n4
                        If But1(i) >= d7 Then
                            ' Reverse-strand peaks are stored bitwise negated (-1 - value), so the
                            ' sign carries the strand even at position 0 of the first reference.
                            ' Downstream code tests for >= 0 to choose between the forward and
                            ' reverse read.
                            Peak(peakN) = Not Peak1(i)
                            PeakBut(peakN) = But1(i)
                            peakN += 1
                        End If
                    Next i
                End If
                '---- End Record the peak positions ----

                If peakN <> 0 AndAlso peakN <= SeedN Then

                    ' The tier grouping below assumes PeakBut ends up in falling vote order with
                    ' Peak permuted alongside it.
                    InsertSort(PeakBut, Peak, 0, peakN - 1, True) '0-based

                    ' Groups the sorted peaks into tiers of equal vote count: tier k1 starts at
                    ' Peak index p5(k1) and holds d(k1) peaks. p5(0) is never assigned, so it
                    ' keeps its initial 0, which is where the first tier starts.
                    k1 = 0
                    If PeakBut(0) >= d7 Then
                        p6(0) = PeakBut(0) 'Number of Seeds in a peak
                        d(0) = 1
                        If peakN > 0 Then
                            For i = 1 To peakN - 1
                                If PeakBut(i) = PeakBut(i - 1) Then
                                    d(k1) += 1
                                Else
                                    If PeakBut(i) < d7 Then GoTo OutForPeak 'Jump out from the (For Loop) for reducing time cost
                                    k1 += 1
                                    p6(k1) = PeakBut(i)
                                    p5(k1) = i 'Change to the peak head seed (start position)
                                    d(k1) = 1
                                End If
                            Next i
                        End If
OutForPeak:
                        ' Tiers are tried from most to fewest votes. The first tier whose best
                        ' candidate has at most err errors is reported, and Exit For skips the
                        ' rest, so lower tiers are only examined when higher ones fail.
                        For i = 0 To k1
                            'd(i) is the # of seeds on (peak i), p5(i) is the first seed of the peak
                            For L = p5(i) To p5(i) + d(i) - 1 'For Every seed lie on each peak
                                j = L - p5(i) 'For each seed
                                Try
                                    ' A negative entry is a reverse-strand peak, and Not recovers
                                    ' the packed value. Example: reference 2, position 5 is stored
                                    ' as −8589934598, and Not gives back 8589934597.
                                    If Peak(L) >= 0 Then
                                        refIdx = CInt((Peak(L) And High4Mask) / High4Base)   'RefID
                                        refPos = CInt(Peak(L) And Low4Mask)  'SeedPosition in the ref
                                    Else
                                        refIdx = CInt((Not Peak(L) And High4Mask) / High4Base)    'RefID
                                        refPos = CInt(Not Peak(L) And Low4Mask)  'SeedPosition in the ref
                                    End If
                                Catch ex As Exception
                                    Console.WriteLine("Error:" & K.ToString & "   k=" & L.ToString)
                                    p7(j) = err + 1
                                    GoTo nexts
                                End Try
                                ' A candidate whose read would run past the reference end scores
                                ' err + 1, which is outside the budget.
                                If refPos + L1 > refLen(refIdx) Then ' SeedPosition in the ref + length = the last base position in the ref
                                    p7(j) = err + 1
                                Else
                                    ' Copies the reference bases under the read so they can be
                                    ' compared base by base.
                                    For k2 = 0 To L1 - 1
                                        F1(k2) = refb(refIdx)(k2 + refPos) 'Fetch a small region on the reference seq. in order to the mismatches.
                                    Next k2

                                    If Peak(L) >= 0 Then
                                        p7(j) = MismatchDirect(F1, fastqseq(K), L1, err)
                                    Else
                                        p7(j) = MismatchDirect(F1, fastqseq_r(K), L1, err)
                                    End If

                                    ' In indel mode, a candidate with more than 2 mismatches is
                                    ' rescored by banded alignment over a window widened by err on
                                    ' each side. SeedCover marks it so that reporting uses the
                                    ' traceback path.
                                    If indelToggle Then
                                        SeedCover(j) = False
                                        If p7(j) > 2 Then
                                            SeedCover(j) = True
                                            If refPos < err Then refStart = 0 Else refStart = refPos - err
                                            refEnd = refPos + L1 + err  'L1 is the length of the reads (querying sequence). Just to make it a bit longer to consider the insertions themselves.
                                            ' Clamps the window end to the reference length.
                                            If refEnd >= refLen(refIdx) - 1 Then refEnd = refLen(refIdx)
                                            For k2 = 0 To refEnd - refStart - 1
                                                F1(k2) = refb(refIdx)(k2 + refStart)
                                            Next k2
                                            If Peak(L) >= 0 Then
                                                p7(j) = SW_accelerated(F1, fastqseq(K), SW1, err, refEnd - refStart, L1)
                                            Else
                                                p7(j) = SW_accelerated(F1, fastqseq_r(K), SW1, err, refEnd - refStart, L1)
                                            End If

                                        End If
                                    End If
                                End If
nexts:
                            Next ' L seed loop
                            'Except Mismatch, there is no depend to each other in looping!
                            k7 = L1

                            ' Keeps the candidates with the lowest error count in this tier. An
                            ' equal count is appended, and a new minimum restarts the list.
                            ' Example: p7 = [3, 1, 1, 4] gives k7 = 1 and the second and third
                            ' peaks as candidates.
                            k8 = 0 'index for Choice()
                            For j = 0 To d(i) - 1 'p7() is the array of the mismatch# of the seeds on the current peak
                                If p7(j) = k7 Then ' candidate region (peak position) found
                                    cand = Peak(j + p5(i))
                                    gChoi(k8) = cand
                                    ChoiCover(k8) = SeedCover(j)
                                    k8 += 1
                                ElseIf p7(j) < k7 Then
                                    k7 = p7(j)
                                    cand = Peak(j + p5(i))
                                    gChoi(0) = cand
                                    ChoiCover(0) = SeedCover(j)
                                    k8 = 1
                                End If
                                ' More ties than gChoi can hold abandons the read through OutOfk8,
                                ' leaving it unmapped.
                                If k8 > psize_Multimap Then GoTo OutOfk8
                            Next j  ' the seed loop

                            ' Recorded even when k7 exceeds err. The result slot then stays
                            ' Nothing, and Mapping sends the read to the unmapped file.
                            MultiMapping(K) = k8
                            If k8 > psize_Multimap Then
                                psize_Multimap = CInt(k8 * 1.5)
                                ReDim Preserve EChoi0(psize_Multimap)
                                ReDim Preserve EChoi(psize_Multimap)
                                ReDim Preserve RefNameChoi(psize_Multimap)
                                ReDim Preserve PosChoi(psize_Multimap)
                                ReDim Preserve gChoi(psize_Multimap)
                                ReDim Preserve IndelStartChoi(psize_Multimap)
                            End If
                            ' Accepted only when the best error count is within the per-read
                            ' budget.
                            If k7 <= err Then

                                ' "=" binds tighter than Or, so the builder is cleared whenever it
                                ' is about to be filled below, whether for the full result or for
                                ' the reference-only text.
                                If refonlyToggle Or nooutToggle = refonlyToggle Then
                                    sb.Clear()
                                End If

                                ' Every tied candidate is reported, each with its strand,
                                ' reference, position and alignment string.
                                For j = 0 To k8 - 1 'All multi-mapping is reported here
                                    If gChoi(j) >= 0 Then
                                        refIdx = CInt((gChoi(j) And High4Mask) / High4Base) 'RefID
                                        refPos = CInt(gChoi(j) And Low4Mask)  'SeedPosition in the ref
                                        k3 = 0
                                    Else
                                        refIdx = CInt((Not gChoi(j) And High4Mask) / High4Base)    'RefID
                                        refPos = CInt(Not gChoi(j) And Low4Mask)  'SeedPosition in the ref
                                        k3 = 1
                                    End If

                                    ' The backtracking alignment returns the alignment string and
                                    ' the start offset of the read within the widened window, so
                                    ' the position becomes window start + offset.
                                    If indelToggle AndAlso ChoiCover(j) Then 'IF Indeltoggle and the mapped reads contain deletions
                                        insCount = 0
                                        If refPos < err Then refStart = 0 Else refStart = refPos - err
                                        refEnd = refPos + L1 + err  'L1 is the length of the reads (querying sequence). Just to make it a bit longer to consider the insertions themselves.
                                        If refEnd >= refLen(refIdx) - 1 Then refEnd = refLen(refIdx)
                                        For k2 = 0 To refEnd - refStart - 1
                                            F1(k2) = refb(refIdx)(k2 + refStart)
                                        Next k2
                                        If k3 = 0 Then
                                            ss = SW_backtrack(F1, fastqseq(K), err, indelOffset, alignLen, refEnd - refStart + 1, L1, SW1, SW2)
                                            EChoi0(j) = 0
                                        Else
                                            ss = SW_backtrack(F1, fastqseq_r(K), err, indelOffset, alignLen, refEnd - refStart + 1, L1, SW1, SW2)
                                            EChoi0(j) = 1
                                        End If

                                        ' A window clamped at 0 starts err − refPos later than
                                        ' assumed, so that difference is added back. Example:
                                        ' refPos 2, err 5 and traceback offset 3 give indelOffset
                                        ' 6 and position 2 − 5 + 6 = 3.
                                        If refPos < err Then indelOffset -= refPos - err
                                        'count the inserted bases in the extended alignment string

                                        For k2 = 0 To ss.Length - 1
                                            ' Bytes strictly between 64 and 90 in the alignment
                                            ' string are read bases that the traceback copied in
                                            ' as insertions.
                                            If ss(k2) > 64 And ss(k2) < 90 Then insCount += 1
                                        Next k2
                                        ' The alignment string for a reverse-strand hit is run
                                        ' through ReverseComplimentInPlace before it is stored.
                                        If k3 = 1 Then ReverseComplimentInPlace(ss)

                                        RefNameChoi(j) = Encoding.ASCII.GetString(ss)
                                        EChoi(j) = refIdx
                                        PosChoi(j) = refPos - err + indelOffset
                                    Else
80:                                     For k2 = 0 To L1 - 1
                                            F1(k2) = refb(refIdx)(k2 + refPos)
                                        Next k2
                                        ' Without indel rescoring, the reported position is the
                                        ' seed-implied start itself.
                                        EChoi(j) = refIdx
                                        PosChoi(j) = refPos
                                        If k3 = 0 Then
                                            If deartifactToggle AndAlso k8 = 1 Then
                                                RefNameChoi(j) = MakeAlign(F1, fastqseq(K), L1, 0, ss)
                                            Else
                                                RefNameChoi(j) = MakeAlign(F1, fastqseq(K), L1, 0)
                                            End If
                                            EChoi0(j) = 0
                                        Else
                                            If deartifactToggle AndAlso k8 = 1 Then
                                                RefNameChoi(j) = MakeAlign(F1, fastqseq_r(K), L1, 1, ss)
                                            Else
                                                RefNameChoi(j) = MakeAlign(F1, fastqseq_r(K), L1, 1)
                                            End If
                                            EChoi0(j) = 1
                                        End If
                                    End If
                                Next j

                                If nooutToggle = False Then
                                    sb.Append(fastqname(K) & vbTab)
                                    If deartifactToggle AndAlso k8 = 1 Then
                                        For j = trimStart To trimEnd - 1
                                            sb.Append(Chr(fastqseq(K)(j)))
                                        Next
                                    Else
                                        For j = 0 To L1 - 1
                                            sb.Append(Chr(fastqseq(K)(j)))
                                        Next
                                    End If
                                    sb.Append(vbTab)

                                    For j = 0 To k8 - 1
                                        sb.Append(RefNameChoi(j))
                                        If j < k8 - 1 Then sb.Append(",")
                                    Next
                                    sb.AppendLine()

                                    ' Uses EChoi0, which records for each candidate whether the
                                    ' reverse read was used, so the strand shown matches the
                                    ' alignment.
                                    For j = 0 To k8 - 1
                                        If EChoi0(j) = 1 Then
                                            sb.Append("R")
                                        Else
                                            sb.Append("F")
                                        End If
                                        If j < k8 - 1 Then sb.Append(",")
                                    Next
                                    sb.Append(vbTab)

                                    For j = 0 To k8 - 1
                                        sb.Append(refname(EChoi(j)))
                                        If j < k8 - 1 Then sb.Append(",")
                                    Next

                                    sb.Append(vbTab)
                                    sb.Append(k7)
                                    sb.Append(vbTab)

                                    For j = 0 To k8 - 1
                                        sb.Append(PosChoi(j))
                                        If j < k8 - 1 Then sb.Append(",")
                                    Next

                                    sb.Append(vbTab)
                                    sb.AppendLine(CStr(k8)) 'eliminating string manipulation
                                    fanseResultCollect(K) = sb.ToString
                                End If

                                ' With both refonly and noout set, the result is only the
                                ' comma-separated reference names, and Mapping prefixes the read
                                ' name when writing it.
                                If refonlyToggle = True And nooutToggle = True Then
                                    For j = 0 To k8 - 1
                                        sb.Append(refname(EChoi(j)))
                                        If j < k8 - 1 Then sb.Append(",")
                                    Next
                                    fanseResultCollect(K) = sb.ToString
                                End If

                                ' Counted once per accepted read, then the tier loop stops.
                                MappedReadCount(th) += 1
                                Exit For

                            End If 'k7<=err then
                        Next i
' Reached when a read has more tied candidates than the buffers hold; the read keeps no result.
OutOfk8:
100:
                    End If
                End If ' peakN > 0
' Every rejection jumps here and leaves fanseResultCollect(K) as Nothing.
LastStep:
                'time-consuming part ends  --20170525
            End If '20190706
        Next K
    End Sub

    ''' <summary>
    ''' Returns 1 for s(anfang) itself, which is not checked, plus the run of upper-case characters
    ''' right after it. Example: "..ACg" with anfang 2 gives 2.
    ''' </summary>
    Function GetInsLength(ByRef s As String, ByVal anfang As Integer) As Byte
        Dim i As Integer
        GetInsLength = 1
        For i = anfang + 1 To s.Length - 1
            If Char.IsUpper(s(i)) = False Then Exit For
            GetInsLength += 1
        Next i
    End Function

    ''' <summary>
    ''' Builds a per-base match string ("." or "x") over the first readlen bytes; refhot must hold
    ''' at least readlen bytes. Direction 1 passes the bytes through ReverseCompliment before they
    ''' become text.
    ''' </summary>
    Function MakeAlign(ByRef refhot() As Byte, ByRef read() As Byte, ByRef readlen As Integer, ByVal direction As Integer) As String
        Dim i As Integer
        Dim align(readlen - 1) As Byte

        For i = 0 To readlen - 1
            If refhot(i) = read(i) Then
                align(i) = 46 '"."
            Else
                align(i) = 120 '"x"
            End If
        Next i

        If direction = 0 Then
            MakeAlign = Encoding.ASCII.GetString(align)
        Else
            MakeAlign = Encoding.ASCII.GetString(ReverseCompliment(align))
        End If
    End Function

    ''' <summary>
    ''' Same as the four-argument overload, but the match bytes are left in the caller's b, which is
    ''' replaced with a new array of readlen bytes. The reverse case is processed in place.
    ''' </summary>
    Function MakeAlign(ByRef refhot() As Byte, ByRef read() As Byte, ByRef readlen As Integer, ByVal direction As Integer, ByRef b() As Byte) As String
        Dim i As Integer
        ReDim b(readlen - 1)

        For i = 0 To readlen - 1
            If refhot(i) = read(i) Then
                b(i) = 46 '"."
            Else
                b(i) = 120 '"x"
            End If
        Next i

        If direction = 1 Then ReverseComplimentInPlace(b)
        MakeAlign = Encoding.ASCII.GetString(b)
    End Function

    'Looping for the seed-extended sequence, then comparing for missmatch( included the deling sequence region)
    Function MismatchDirect(ByRef refhot() As Byte, ByRef read() As Byte, ByRef readlen As Integer, ByRef maxmm As Integer) As Integer

        ' Counts differing bytes and stops as soon as the count passes maxmm, returning maxmm + 1.
        ' Callers therefore read any value above the budget as "too many". Example: maxmm 2 and
        ' four differences return 3 at the third one.
        Dim c, i As Integer
        c = 0
        For i = 0 To readlen - 1
            If refhot(i) <> read(i) Then c += 1
            If c > maxmm Then
                Return maxmm + 1
            End If
        Next i
        Return c
    End Function

    ''' <summary>
    ''' Maps bytes 65, 84, 67 and 71 to codes 1..4 and every other byte to 5. The output is sized by
    ''' character count, so it assumes one byte per character.
    ''' </summary>
    Function DNA2code(ByRef s As String) As Byte()
        Dim k As Integer
        Dim c() As Byte = Encoding.Default.GetBytes(s)
        Dim b(s.Length - 1) As Byte

        For k = 0 To s.Length - 1
            Select Case c(k)
                Case 65
                    b(k) = 1
                Case 84
                    b(k) = 2
                Case 67
                    b(k) = 3
                Case 71
                    b(k) = 4
                Case Else
                    b(k) = 5
            End Select
        Next
        Return b
    End Function

    ''' <summary>
    ''' Maps the first l codes through c2d; every code must lie in 0..5.
    ''' </summary>
    Function code2DNA(ByRef c() As Byte, ByRef l As Integer) As Byte()
        Dim i As Integer
        Dim s(l - 1) As Byte
        For i = 0 To l - 1
            s(i) = c2d(c(i))
        Next i
        Return s
    End Function

    ''' <summary>
    ''' Banded alignment score. A match scores +1, a mismatch −1 and a gap −1, with a floor of 0.
    ''' Row i + 1 is filled from row i over columns i..i + 2·err. The error estimate is ceil((read
    ''' length − best last-row score) / 2), since each error costs 2 against a perfect score.
    ''' Example: length 100 and best score 94 give 3.
    ''' </summary>
    Function SW_accelerated(ByRef r() As Byte, ByRef q() As Byte, ByRef s()() As Integer, ByVal err As Integer, ByVal nr As Integer, ByVal nq As Integer) As Integer
        Dim i, j, bestscore As Integer
        Dim l, k, match, _delete, insert As Integer
        Dim failed As Boolean

        l = 2 * err

        If nq > maxReadLength Then nq = maxReadLength
        For i = 1 To nq
            ' Zeroes the cell just past each row's band so the insert lookup at the band edge
            ' reads 0, even when rows were left dirty by an earlier call.
            s(i)(i + l + 1) = 0
        Next i
        nr -= 1
        nq -= 1

        'compute table
        For i = 0 To nq
            ' k = i − 2·err is the lowest score a row can have while the read stays within budget.
            failed = False
            k = i - l
            For j = i To Math.Min(nr, i + l)
                match = s(i)(j) + If(q(i) = r(j), 1, -1)
                _delete = s(i + 1)(j) - 1
                insert = s(i)(j + 1) - 1
                If match < 0 Then match = 0
                If match < _delete Then match = _delete
                If match < insert Then match = insert
                s(i + 1)(j + 1) = match
                failed = failed OrElse match >= k
            Next j

            ' If no cell in a row reaches k, the read cannot fit the budget, so the function
            ' returns the read length minus 1, which callers treat as too many errors.
            If Not failed Then
                Return nq
            End If
        Next i
        'find best score
        bestscore = 0

        ' The best score is taken over the banded part of the last row, so the alignment covers
        ' the whole read but may end anywhere in the band.
        For j = nq + 1 To Math.Min(nr, nq + l) + 1
            If s(nq + 1)(j) > bestscore Then bestscore = s(nq + 1)(j)
        Next j

        Return CInt(Math.Ceiling((nq + 1 - bestscore) / 2))
    End Function

    ''' <summary>
    ''' Fills a banded table (match +1, mismatch −1, gap −2, diagonal floored at 0) together with a
    ''' direction table: 1 diagonal, 2 reference base skipped, 3 read base inserted. It then traces
    ''' back from the best last-row cell to the table edge, so the alignment covers the whole read.
    ''' It returns the alignment string and sets offset to the start column and ActualReadlen to the
    ''' read length plus deletions.
    ''' </summary>
    Function SW_backtrack(ByRef r() As Byte, ByRef q() As Byte, ByRef err As Integer, ByRef offset As Integer, ByRef ActualReadlen As Integer, ByVal nr As Integer, ByVal nq As Integer, ByRef s()() As Integer, ByRef dir()() As Integer) As Byte()
        Dim i, j As Integer

        Dim match, delete, insert, bestscore, bestcol, Dj, Dk As Integer
        Dim p, k, l As Integer, LenInDel As Integer

        Dim align(nr + nq + 2) As Byte

        l = 2 * err

        ' assume nq>0

        For i = 1 To nq
            ' Clears the cells at each row's band edge in both tables before filling.
            s(i)(i + l) = 0
            dir(i)(i + l) = 0
        Next i
        nr -= 1
        nq -= 1

        ' A tie between the diagonal and a gap goes to the diagonal, and a tie between the two
        ' gaps goes to insertion.
        For i = 0 To nq
            For j = i To Math.Min(nr, i + l)
                'match score
                match = s(i)(j) + If(q(i) = r(j), 1, -1)
                delete = s(i + 1)(j) - 2
                insert = s(i)(j + 1) - 2
                '
                If match > 0 Then
                    Dj = match
                Else
                    Dj = 0
                End If
                If delete > insert Then
                    Dk = delete
                    p = 2
                Else
                    Dk = insert
                    p = 3
                End If

                If Dj >= Dk Then
                    s(i + 1)(j + 1) = Dj
                    dir(i + 1)(j + 1) = 1
                Else
                    s(i + 1)(j + 1) = Dk
                    dir(i + 1)(j + 1) = p
                End If
            Next j
        Next i

        'find best scorecol
        bestscore = 0

        For j = nq + 1 To Math.Min(nr, nq + l) + 1
            If s(nq + 1)(j) > bestscore Then
                bestscore = s(nq + 1)(j)
                bestcol = j
            End If
        Next j

        j = bestcol
        i = nq + 1
        ' offset always equals j − i during traceback. A deletion lowers j and an insertion lowers
        ' i, and each updates offset to match, so at the end it is the window column where the
        ' read starts.
        offset = j - i

        k = 0 'Length
        LenInDel = 0 'InDel length
        ' Builds the alignment backwards: "-" for a skipped reference base, the read base itself
        ' for an insertion, and "." or "x" for a diagonal step. Example: a 5-base read with one
        ' deletion yields six characters such as "..-...".
        Do
            If j <= 0 Then Exit Do
            p = dir(i)(j)

            If p = 2 Then 'Deleted_Base
                align(k) = 45 '"-"
                j -= 1
                offset -= 1
                LenInDel += 1
            ElseIf p = 3 Then 'InsertedBase
                align(k) = q(i - 1)
                i -= 1
                offset += 1
            Else
                align(k) = If(q(i - 1) = r(j - 1), 46, 120) '"." "x"
                i -= 1
                j -= 1
            End If
            k += 1
        Loop While i <> 0 And j <> 0
        k -= 1

        ' Read length plus the number of deleted reference bases, which is the reference span
        ' covered.
        ActualReadlen = nq + 1 + LenInDel

        ' Reverses the collected bytes into reference order; k was reduced to the last index
        ' written.
        Dim align2(k) As Byte
        For i = 0 To k
            align2(i) = align(k - i)
        Next i
        Return align2
    End Function

    ''' <summary>
    ''' Dumps a jagged array as tab-separated text, one row per line. The column count comes from
    ''' row 0, so every row must be at least that long.
    ''' </summary>
    Sub TestWriteArray(ByVal fn As String, ByRef a()() As Integer)
        Dim fs As New IO.FileStream(fn, IO.FileMode.Create)
        Dim sw As New IO.StreamWriter(fs)
        Dim i, j As Integer
        For i = 0 To a.GetUpperBound(0)
            For j = 0 To a(0).GetUpperBound(0)
                sw.Write(a(i)(j))
                sw.Write(vbTab)
            Next j
            sw.WriteLine()
        Next i
        sw.Close()
        fs.Close()
    End Sub

End Module
