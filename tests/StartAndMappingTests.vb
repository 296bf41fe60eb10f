<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test switches the process's current folder and console output, so test parallelization is
''' turned off for the assembly.
''' </summary>
Public Class StartAndMappingTests
    <Fact>
    Sub MapsFastqReadsOntoFastaReference()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        WriteStandard(cuts, randoms)

        ' No -S or -E is given, so the log shows the default seed length of 14 and 3 allowed
        ' errors.
        RunMapper("-Rref.fa", "-Dreads.fq")

        AssertHits(ReadHits("reads-ref.fanse3"), cuts, RefHeaders)
        Assert.Equal(randoms.Select(Function(r) r.Name), UnmappedNames("reads-ref.unmapped"))
        Dim log As String = File.ReadAllText("reads-ref.log")
        Assert.Contains("Reference sequence (-R): ref.fa", log)
        Assert.Contains("Errors allowed (-E): 3", log)
        Assert.Contains("Seed length (-S): 14", log)
    End Sub

    ''' <summary>
    ''' Hits are kept from the first base of a reference to its last, on both strands.
    ''' </summary>
    <Fact>
    Sub ReadsAtReferenceEndsMap()
        Dim refs() As String = StandardRefs()
        NewFolder()
        WriteFastaRef("ref.fa", {"r1", "r2"}, refs)
        ' The reads touch both ends of both references on both strands. startF begins at base 0
        ' and endF ends on base 29999. The 53-base reads, not a multiple of the 10-base seed,
        ' cover 0 to 52 and 29947 to 29999.
        Dim reads As New List(Of Cut) From {
            CutRead("startF", refs, 0, 0, 50, False, 1), CutRead("startR", refs, 1, 0, 53, True, 51),
            CutRead("endF", refs, 1, 29950, 50, False, 49), CutRead("endR", refs, 0, 29947, 53, True, 0)}
        WriteReads("reads.fq", "FASTQ", reads)

        RunMapper("-Rref.fa", "-Dreads.fq", "-S10")

        AssertHits(ReadHits("reads-ref.fanse3"), reads, {"r1", "r2"})
    End Sub

    ''' <summary>
    ''' A letter other than A, C, G and T (here the gap sign) counts as a mismatch, whether the read
    ''' length is a multiple of the seed length or not.
    ''' </summary>
    <Fact>
    Sub ReadsWithOtherLettersMap()
        Dim refs() As String = StandardRefs()
        NewFolder()
        WriteFastaRef("ref.fa", {"r1", "r2"}, refs)
        Dim reads As New List(Of Cut) From {CutRead("tiled", refs, 0, 5000, 50, False, 9), CutRead("overlap", refs, 1, 7000, 53, False, 9)}
        For Each r In reads
            ' CutRead already counted one substitution at index 9, so putting a dash there keeps
            ' the expected mismatch count at 1. The tiled read is five whole seeds long; the
            ' overlap read is not.
            r.Seq = r.Seq.Remove(9, 1).Insert(9, "-")
        Next
        WriteReads("reads.fq", "FASTQ", reads)

        RunMapper("-Rref.fa", "-Dreads.fq", "-S10")

        AssertHits(ReadHits("reads-ref.fanse3"), reads, {"r1", "r2"})
    End Sub

    <Fact>
    Sub StartShowsBannerThenExpiryEndsRun()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        Dim d As String = WriteStandard(cuts, randoms)
        ' Starts the built assembly under mono through the real start path, not through RunMapper.
        ' It reads all output before waiting, so a full pipe cannot block the child process.
        Dim psi As New ProcessStartInfo("mono", """" & GetType(Bioinfo).Assembly.Location & """ -Rref.fa -Dreads.fq") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = d}
        Dim p As Process = Process.Start(psi)
        Dim output As String = p.StandardOutput.ReadToEnd
        Assert.True(p.WaitForExit(60000))

        Assert.Contains("Fast and Accurate mapping algorithm for Nucleotide SEquencing", output)
        ' The banner is printed, but the run stops before listing parameters or writing any hit
        ' file.
        Assert.DoesNotContain("Parameters", output)
        Assert.Empty(Directory.GetFiles(d, "*.fanse3"))
    End Sub

    <Fact>
    Sub MissingDatasetIsReportedAndNothingWritten()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        Dim d As String = WriteStandard(cuts, randoms)

        Dim output As String = RunMapper("-Rref.fa", "-Dnone.fq", "-S10")

        Assert.Contains("File doesn't exist!", output)
        ' Only the two input files remain: no log, hit or unmapped file was made.
        Assert.Equal({"reads.fq", "ref.fa"}, Directory.GetFiles(d).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub
End Class
